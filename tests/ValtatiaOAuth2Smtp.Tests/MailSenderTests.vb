Imports System.IO
Imports System.Net
Imports System.Net.Mail
Imports Newtonsoft.Json.Linq
Imports Valtatia.OAuth2.Core
Imports Valtatia.OAuth2.Smtp

Public Class MailSenderTests

    ''' <summary>
    ''' msgraphapi: an expiring Microsoft token is refreshed and stored, then the message goes to
    ''' Graph's sendMail as JSON with the new token.
    ''' </summary>
    <Fact>
    Public Sub GraphApiRefreshesTheTokenAndPostsTheMessage()
        ' Answers the authorize redirect and the token requests. Every path other than sendMail
        ' below is passed to it.
        Dim tokenServer As New TestTokenServer()
        ' The server callback fills this when sendMail is hit. If it is never hit, Body stays
        ' Nothing and the asserts below fail on it.
        Dim graphCall As (Auth As String, Body As JObject)
        Dim folder = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))
        Using server As New LoopbackHttpServer(
            Function(request, body)
                If Not request.Url.AbsolutePath.EndsWith("/me/sendMail") Then Return tokenServer.Handle(request, body)
                graphCall = (request.Headers("Authorization"), JObject.Parse(body))
                Return (202, String.Empty)
            End Function)
            ' Both endpoints point at the loopback server, so sign-in, token refresh and the Graph
            ' post all reach the handler above.
            OAuth2Microsoft.LoginUri = server.BaseUri
            MailSender.GraphApiUri = New Uri(server.BaseUri, "v1.0/")
            Dim api As New OAuth2Microsoft With {.ClientID = TestTokenServer.ClientID, .ClientSecret = TestTokenServer.ClientSecret, .RedirectUri = "http://127.0.0.1/callback", .Scope = "Mail.Send offline_access"}
            Dim signIn = WebRequest.CreateHttp(api.WebAuthorizeGetUrl("s"))
            ' The authorize URL answers with a redirect. It is not followed, so the code can be
            ' read from the Location header.
            signIn.AllowAutoRedirect = False
            Dim store As New OAuth2KeyStoreFile(Path.Combine(folder, "ms.token")) With {.EncryptionCipher = OAuth2KeyStoreFile.CipherType.AES, .EncryptionKey = New Byte(31) {}, .EncryptionIV = New Byte(15) {}}
            Using response = signIn.GetResponse()
                Dim token = api.GetToken(OAuth2ApiBase.WebAuthorizeComplete(New Uri(response.Headers("Location"))).Code)
                ' Marking the token as expiring now makes SendMail refresh it before posting,
                ' which the first assert checks.
                token.ExpiryUtc = Date.UtcNow
                store.Token = token
            End Using
            ' Kept to show that the stored token is replaced.
            Dim expiredAccessToken = store.Token.AccessToken

            Dim message As New MailMessage("pcs@example.com", "a@example.com", "Stock", "<b>Low</b>") With {.IsBodyHtml = True}
            message.Attachments.Add(New Attachment(New MemoryStream({1, 2, 3}), "a.bin"))
            Dim sender As New MailSender With {.SmtpAuthMethod = SmtpAuthMethod.msgraphapi, .OAuth2ClientID = api.ClientID, .OAuth2ClientSecret = api.ClientSecret, .OAuth2Scope = api.Scope, .OAuth2KeyStore = store}
            sender.SendMail(message, False)

            Assert.NotEqual(expiredAccessToken, store.Token.AccessToken)
            Assert.Equal("Bearer " & store.Token.AccessToken, graphCall.Auth)
            Assert.Equal("a@example.com", graphCall.Body.SelectToken("message.toRecipients[0].emailAddress.address").ToString())
            Assert.Equal("HTML", graphCall.Body.SelectToken("message.body.contentType").ToString())
            ' The attachment's three bytes arrive Base64-encoded in contentBytes.
            Assert.Equal("AQID", graphCall.Body.SelectToken("message.attachments[0].contentBytes").ToString())
        End Using
        ' Runs once the server is disposed and removes the token file the store wrote.
        Directory.Delete(folder, True)
    End Sub
End Class
