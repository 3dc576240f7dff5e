Imports System.IO
Imports System.Net
Imports System.Net.Sockets

''' <summary>
''' A web server on 127.0.0.1, at listenUri or on a free port: each request goes to the handler, which gets
''' the request and its body and gives back the status and the reply body (for a redirect, the Location).
''' </summary>
Public Class LoopbackHttpServer
    Implements IDisposable

    Private ReadOnly _listener As New HttpListener()

    Public ReadOnly Property BaseUri As Uri

    Public Sub New(handler As Func(Of HttpListenerRequest, String, (Status As Integer, Body As String)), Optional listenUri As Uri = Nothing)
        If listenUri Is Nothing Then
            Dim probe As New TcpListener(IPAddress.Loopback, 0)
            probe.Start()
            ' With no listenUri it takes a free loopback port and serves plain HTTP, whereas the
            ' real sign-in and mail services it stands in for are reached over HTTPS.
            listenUri = New Uri($"http://127.0.0.1:{CType(probe.LocalEndpoint, IPEndPoint).Port}/")
            probe.Stop()
        End If
        BaseUri = listenUri
        _listener.Prefixes.Add(BaseUri.ToString())
        _listener.Start()
        Task.Run(Sub() Serve(handler))
    End Sub

    Private Sub Serve(handler As Func(Of HttpListenerRequest, String, (Status As Integer, Body As String)))
        While _listener.IsListening
            Dim context As HttpListenerContext
            Try
                context = _listener.GetContext()
            Catch ex As Exception When TypeOf ex Is HttpListenerException OrElse TypeOf ex Is ObjectDisposedException
                Return
            End Try
            Dim body = New StreamReader(context.Request.InputStream).ReadToEnd()
            Dim reply As (Status As Integer, Body As String)
            Try
                reply = handler(context.Request, body)
            Catch ex As Exception
                reply = (500, ex.ToString())
            End Try
            context.Response.StatusCode = reply.Status
            If reply.Status = 302 Then
                context.Response.RedirectLocation = reply.Body
            Else
                Dim data = Text.Encoding.UTF8.GetBytes(reply.Body)
                context.Response.ContentType = "application/json"
                context.Response.OutputStream.Write(data, 0, data.Length)
            End If
            context.Response.Close()
        End While
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _listener.Close()
    End Sub
End Class
