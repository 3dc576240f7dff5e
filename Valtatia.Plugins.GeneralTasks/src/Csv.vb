Imports System.IO

''' <summary>
''' Writes a CSV file one row at a time, as the Nexus sales export does. A value that holds a comma,
''' a quote or a line break is wrapped in quotes, with its quotes doubled.
''' </summary>
Public Class Csv
    Implements IDisposable

    Private ReadOnly m_swWriter As StreamWriter

    Public Sub New(ByVal strFileName As String)
        m_swWriter = New StreamWriter(strFileName, False)
    End Sub

    Public Sub AppendRow(ByVal ParamArray aobjValues() As Object)
        m_swWriter.WriteLine(String.Join(",", aobjValues.Select(Function(objValue) EscapeCsvEntry(Convert.ToString(objValue)))))
    End Sub

    Private Shared Function EscapeCsvEntry(ByVal strData As String) As String
        If strData.IndexOfAny(New Char() {","c, """"c, ControlChars.Cr, ControlChars.Lf}) < 0 Then Return strData
        Return """" & strData.Replace("""", """""") & """"
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        m_swWriter.Dispose()
    End Sub

End Class
