Imports System.Net
Imports Newtonsoft.Json.Linq
Imports Valtatia.OAuth2.Smtp

Public Class RestApiTests

    ''' <summary>
    ''' Adds up the numbers it is sent and answers with the method, the sum and the bearer token;
    ''' any path but /sum is not found.
    ''' </summary>
    Private Shared Function Sum(request As HttpListenerRequest, body As String) As (Integer, String)
        ' Any other path gets a 404 with a JSON error body, which the test reads back through
        ' RestException.ResponseBody.
        If request.Url.AbsolutePath <> "/sum" Then
            Return (404, "{""error"":""no such resource""}")
        End If
        ' A request with no body, such as the DELETE below, sums an empty object to 0.
        Dim numbers = If(body = String.Empty, New JObject(), JObject.Parse(body))
        Return (200, New JObject From {
            {"method", request.HttpMethod},
            {"sum", numbers.Properties().Sum(Function(p) CInt(p.Value))},
            {"auth", request.Headers("Authorization")}}.ToString())
    End Function

    <Fact>
    Public Sub SendsEachMethodAsJsonAndRaisesOnErrorStatus()
        Using server As New LoopbackHttpServer(AddressOf Sum)
            Dim uri As New Uri(server.BaseUri, "sum")
            ' Posting a = 2 and b = 3 gives a sum of 5. The Authorization header is echoed back so
            ' the bearer form can be checked.
            Dim reply = RestAPI.PerformPost(Of JObject)(uri, New With {.a = 2, .b = 3}, New Http.Headers.AuthenticationHeaderValue("Bearer", "t1"))
            Assert.Equal("POST", reply.Value(Of String)("method"))
            Assert.Equal(5, reply.Value(Of Integer)("sum"))
            Assert.Equal("Bearer t1", reply.Value(Of String)("auth"))
            ' The async call's Result gives 4 + 3 = 7.
            Assert.Equal(7, RestAPI.PerformPatchAsync(Of JObject)(uri, New With {.a = 4, .b = 3}).Result.Value(Of Integer)("sum"))
            Assert.Equal("DELETE", RestAPI.PerformDelete(Of JObject)(uri).Value(Of String)("method"))

            Dim missing = Assert.Throws(Of RestException)(Sub() RestAPI.PerformGet(Of JObject)(New Uri(server.BaseUri, "nothing")))
            Assert.Equal(HttpStatusCode.NotFound, missing.StatusCode)
            Assert.Contains("no such resource", missing.ResponseBody)
            ' Through Wait, an error from an async method arrives wrapped in an
            ' AggregateException, with the RestException as its inner exception.
            Dim missingAsync = Assert.Throws(Of AggregateException)(Sub() RestAPI.PerformPutAsync(New Uri(server.BaseUri, "nothing"), New With {.a = 1}).Wait())
            Assert.IsType(Of RestException)(missingAsync.InnerException)
        End Using

        ' A refused connection has no response: the WebException itself reaches the caller.
        Dim closed As New Sockets.TcpListener(IPAddress.Loopback, 0)
        ' Port 0 lets the OS pick a free port. Stopping the listener leaves that port closed, so
        ' the requests below are refused.
        closed.Start()
        Dim closedUri As New Uri($"http://127.0.0.1:{CType(closed.LocalEndpoint, IPEndPoint).Port}/sum")
        closed.Stop()
        Assert.Throws(Of WebException)(Sub() RestAPI.PerformGet(Of JObject)(closedUri))
        ' As with the 404, the async path wraps the WebException in an AggregateException.
        Dim refusedAsync = Assert.Throws(Of AggregateException)(Sub() RestAPI.PerformPutAsync(closedUri, Nothing).Wait())
        Assert.IsType(Of WebException)(refusedAsync.InnerException)
    End Sub
End Class
