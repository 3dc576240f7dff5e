Imports System.Net

Public Class OAuth2HttpException
    Inherits OAuth2Exception

    Public ReadOnly Property StatusCode As HttpStatusCode
    Public ReadOnly Property ResponseBody As String

    Public Sub New(strMessage As String, hscStatusCode As HttpStatusCode, strResponseBody As String)
        ' Only the message goes to OAuth2Exception, so InnerException stays unset, while status
        ' code and response body are kept as read-only properties.
        MyBase.New(strMessage)
        _StatusCode = hscStatusCode
        _ResponseBody = strResponseBody
    End Sub
End Class
