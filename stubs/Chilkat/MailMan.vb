' Stands in for Chilkat.MailMan: sends an Email through System.Net.Mail once unlocked (see Unlock.vb).
Imports System.Net.Mail

Public Class MailMan
    Private m_blnUnlocked As Boolean
    Public Property SmtpHost As String
    Public Property SmtpPort As Integer = 25
    Public Property SmtpUsername As String
    Public Property SmtpPassword As String
    Public Property SmtpAuthMethod As String
    Public Property SmtpSsl As Boolean
    Public Property StartTLS As Boolean
    Public Property LastErrorText As String = ""

    Public Function UnlockComponent(strCode As String) As Boolean
        LastErrorText = NotUnlocked
        Return m_blnUnlocked
    End Function

    Public Function SendEmail(objEmail As Email) As Boolean
        If Not m_blnUnlocked Then
            LastErrorText = NotUnlocked
            Return False
        End If
        Try
            Using objClient As New SmtpClient(SmtpHost, SmtpPort)
                objClient.EnableSsl = SmtpSsl OrElse StartTLS
                If Not String.IsNullOrEmpty(SmtpUsername) Then objClient.Credentials = New Net.NetworkCredential(SmtpUsername, SmtpPassword)
                Using msg As MailMessage = objEmail.ToMailMessage()
                    objClient.Send(msg)
                End Using
            End Using
            Return True
        Catch ex As Exception
            LastErrorText = ex.Message
            Return False
        End Try
    End Function
End Class
