' Stand-in for the OAuth2 sign-in services and the Graph and Gmail mail APIs: serves TestTokenServer on the
' prefix in OAuth2StandIn.exe.config (App.config) until it is stopped (Ctrl+C).
Imports System.Configuration
Imports System.IO
Imports System.Threading

Public Module Program

    Public Sub Main()
        Dim settings = ConfigurationManager.AppSettings
        TestTokenServer.ClientID = settings("ClientID")
        TestTokenServer.ClientSecret = settings("ClientSecret")
        Dim tokenServer As New TestTokenServer With {.MailFolder = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, settings("MailFolder"))}
        Using server As New LoopbackHttpServer(Function(request, body)
                                                   Dim reply = tokenServer.Handle(request, body)
                                                   Console.WriteLine("{0} {1} -> {2}", request.HttpMethod, request.Url.AbsolutePath, reply.Item1)
                                                   Return reply
                                               End Function, New Uri(settings("Prefix")))
            Console.WriteLine($"OAuth2 stand-in on {server.BaseUri}, client {TestTokenServer.ClientID}, writing mail to {tokenServer.MailFolder}")
            Thread.Sleep(Timeout.Infinite)
        End Using
    End Sub
End Module
