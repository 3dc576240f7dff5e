' Stands in for Chilkat.Email: the message that MailMan is handed (MailMan never sends it, see MailMan.vb).
Public Class Email
    Public Property From As String
    Public Property Subject As String
    Public Property Body As String

    Public Function AddMultipleTo(strList As String) As Boolean
        Return True
    End Function

    Public Function AddMultipleCC(strList As String) As Boolean
        Return True
    End Function

    Public Function AddMultipleBcc(strList As String) As Boolean
        Return True
    End Function

    Public Function AddFileAttachment(strPath As String) As String
        Return "application/octet-stream"
    End Function
End Class
