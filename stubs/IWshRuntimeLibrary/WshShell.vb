' Stand-in for Windows Script Host's shell object (WScript.Shell): Run starts a program, as the
' shell does, without waiting for it unless asked to.
Imports System.Runtime.InteropServices

<ProgId("WScript.Shell")>
Public Class WshShell

    ''' <summary>
    ''' Starts the command line: a program (quoted when its path holds spaces) and its arguments.
    ''' Returns 0, or the program's exit code when blnWaitOnReturn is True.
    ''' </summary>
    Public Function Run(strCommand As String, Optional intWindowStyle As Integer = 1, Optional blnWaitOnReturn As Boolean = False) As Integer
        Dim strFile As String, strArguments As String = ""
        strCommand = strCommand.Trim()
        If strCommand.StartsWith("""") Then
            Dim intEnd As Integer = strCommand.IndexOf(""""c, 1)
            strFile = strCommand.Substring(1, If(intEnd < 0, strCommand.Length, intEnd) - 1)
            If intEnd >= 0 Then strArguments = strCommand.Substring(intEnd + 1).Trim()
        Else
            Dim intSpace As Integer = strCommand.IndexOf(" "c)
            strFile = If(intSpace < 0, strCommand, strCommand.Substring(0, intSpace))
            If intSpace >= 0 Then strArguments = strCommand.Substring(intSpace + 1).Trim()
        End If
        Dim psiStart As New ProcessStartInfo(strFile, strArguments) With {.UseShellExecute = False,
            .WindowStyle = If(intWindowStyle = 0, ProcessWindowStyle.Hidden, If(intWindowStyle = 2 OrElse intWindowStyle = 6 OrElse intWindowStyle = 7, ProcessWindowStyle.Minimized, ProcessWindowStyle.Normal))}
        Using pProcess As Process = Process.Start(psiStart)
            If Not blnWaitOnReturn Then Return 0
            pProcess.WaitForExit()
            Return pProcess.ExitCode
        End Using
    End Function

End Class
