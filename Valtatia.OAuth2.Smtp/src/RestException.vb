Imports System.Net

''' <summary>
''' A REST call got a reply outside 2xx. The raw reply body is kept in ResponseBody.
''' </summary>
Public Class RestException
    Inherits Exception

    Public ReadOnly Property StatusCode As HttpStatusCode
    Public ReadOnly Property ResponseBody As String

    Public Sub New(message As String, statusCode As HttpStatusCode, responseBody As String)
        MyBase.New(message)
        _StatusCode = statusCode
        _ResponseBody = responseBody
    End Sub
End Class
