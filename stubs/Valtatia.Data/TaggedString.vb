' Stand-in for Valtatia.Data.Strings.TaggedString (maker's library, not available): a text with
' "{Name}" or "{Object.Property}" tags, resolved from the named objects added to it.
Imports System.Text.RegularExpressions

Namespace Strings
    Public Class TaggedString
        Private Shared ReadOnly ms_rTag As New Regex("{([a-zA-Z0-9_.]+)}")
        Private ReadOnly m_strTemplate As String
        Private ReadOnly m_dicSources As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

        Public Sub New(strTaggedString As String)
            m_strTemplate = If(strTaggedString, String.Empty)
        End Sub

        ''' <summary>Names an object whose properties "{strName.Property}" tags read.</summary>
        Public Sub Add(strName As String, objSource As Object)
            m_dicSources(strName) = objSource
        End Sub

        ''' <summary>
        ''' Replaces each tag by its value (Nothing gives an empty text). A tag without a dot reads a
        ''' property of objDataSource. A tag that names nothing known keeps its "{...}" text.
        ''' </summary>
        Public Function ResolveTags(Optional objDataSource As Object = Nothing) As String
            Return ms_rTag.Replace(m_strTemplate, Function(m) ResolveTag(m.Groups(1).Value, objDataSource, m.Value))
        End Function

        Private Function ResolveTag(strTag As String, objDataSource As Object, strUnresolved As String) As String
            Dim astrParts As String() = strTag.Split("."c)
            Dim objValue As Object = objDataSource
            Dim intStart As Integer = 0
            If astrParts.Length > 1 Then
                If Not m_dicSources.TryGetValue(astrParts(0), objValue) Then Return strUnresolved
                intStart = 1
            End If
            For intIndex As Integer = intStart To astrParts.Length - 1
                If objValue Is Nothing Then Return String.Empty
                Dim piProperty = objValue.GetType().GetProperty(astrParts(intIndex))
                If piProperty Is Nothing OrElse piProperty.GetIndexParameters().Length > 0 Then Return strUnresolved
                objValue = piProperty.GetValue(objValue)
            Next
            Return If(objValue?.ToString(), String.Empty)
        End Function
    End Class
End Namespace
