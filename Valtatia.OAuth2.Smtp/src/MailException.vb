''' <summary>
''' A mail could not be sent: the server refused a step or the connection failed.
''' </summary>
Public Class MailException
    Inherits Exception

    Public Sub New(message As String)
        MyBase.New(message)
    End Sub

    Public Sub New(message As String, innerException As Exception)
        MyBase.New(message, innerException)
    End Sub
End Class
