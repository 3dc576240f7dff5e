''' <summary>
''' Base exception for OAuth2 errors, with message-only and message-plus-inner-exception
''' constructors that pass straight through to Exception.
''' </summary>
Public Class OAuth2Exception
    Inherits Exception

    Public Sub New(strMessage As String)
        MyBase.New(strMessage)
    End Sub

    Public Sub New(strMessage As String, eInnerException As Exception)
        MyBase.New(strMessage, eInnerException)
    End Sub
End Class
