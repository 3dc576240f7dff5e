' Stands in for Chilkat.MailMan. The licence check (see Unlock.vb) always refuses, so SendEmail fails as the
' real component does when it is not unlocked, with LastErrorText saying why.
Public Class MailMan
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
        Return False
    End Function

    Public Function SendEmail(objEmail As Email) As Boolean
        LastErrorText = NotUnlocked
        Return False
    End Function
End Class
