' Stand-in for Valtatia.EmailTemplate.TemplateProcessor of the maker's library: an XSLT template that turns
' report XML into an HTML e-mail; the subject is the text of the output's <title> element.
Imports System.IO
Imports System.Net.Mail
Imports System.Xml
Imports System.Xml.Xsl

Public Class TemplateProcessor

    Private ReadOnly m_xslTransform As New XslCompiledTransform
    Private m_strOutput As String

    Public Shared Function FromStream(stream As Stream) As TemplateProcessor
        Dim tp As New TemplateProcessor
        Using xr As XmlReader = XmlReader.Create(stream)
            tp.m_xslTransform.Load(xr)
        End Using
        Return tp
    End Function

    Public Sub Process(xdDocument As XDocument)
        Using sw As New StringWriter
            Using xr As XmlReader = xdDocument.CreateReader()
                m_xslTransform.Transform(xr, Nothing, sw)
            End Using
            m_strOutput = sw.ToString
        End Using
    End Sub

    ''' <summary>A mail of the processed output; strTo, strCc and strBcc hold addresses separated by commas or semicolons.</summary>
    Public Function AsMailMessage(strFrom As String, strTo As String, strCc As String, strBcc As String) As MailMessage
        Dim mm As New MailMessage With {.From = New MailAddress(strFrom), .Body = m_strOutput, .IsBodyHtml = True}
        Dim m As Text.RegularExpressions.Match = Text.RegularExpressions.Regex.Match(If(m_strOutput, ""), "<title>(.*?)</title>", Text.RegularExpressions.RegexOptions.IgnoreCase Or Text.RegularExpressions.RegexOptions.Singleline)
        If m.Success Then mm.Subject = Net.WebUtility.HtmlDecode(m.Groups(1).Value.Trim)
        AddAddresses(mm.To, strTo)
        AddAddresses(mm.CC, strCc)
        AddAddresses(mm.Bcc, strBcc)
        Return mm
    End Function

    Private Shared Sub AddAddresses(macList As MailAddressCollection, strAddresses As String)
        If String.IsNullOrWhiteSpace(strAddresses) Then Return
        For Each strAddress In strAddresses.Split({","c, ";"c}, StringSplitOptions.RemoveEmptyEntries)
            If strAddress.Trim <> "" Then macList.Add(strAddress.Trim)
        Next
    End Sub

End Class
