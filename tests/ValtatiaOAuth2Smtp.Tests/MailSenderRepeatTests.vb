Imports System.IO
Imports System.Net.Mail
Imports System.Threading
Imports Valtatia.OAuth2.Core
Imports Valtatia.OAuth2.Smtp

Public Class MailSenderRepeatTests

    ''' <summary>
    ''' Each Graph reply is closed, so the host's two connections are free again for a third mail,
    ''' sent or sent async.
    ''' </summary>
    <Fact>
    Public Sub GraphApiSendsAThirdMailInOneProcess()
        ' The handler may run on server threads other than the test's thread, so the counter is
        ' incremented with Interlocked.
        Dim sent = 0
        Dim folder = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))
        Using server As New LoopbackHttpServer(
            Function(request, body)
                Interlocked.Increment(sent)
                Return (202, "{}")
            End Function)
            MailSender.GraphApiUri = New Uri(server.BaseUri, "v1.0/")
            ' The key is 32 bytes and the IV 16 bytes, the sizes AES needs.
            Dim store As New OAuth2KeyStoreFile(Path.Combine(folder, "ms.token")) With {.EncryptionCipher = OAuth2KeyStoreFile.CipherType.AES, .EncryptionKey = New Byte(31) {}, .EncryptionIV = New Byte(15) {}}
            ' The expiry is an hour ahead, so the token is not expired while the six mails are
            ' sent.
            store.Token = New OAuth2Token With {.AccessToken = "a1", .ExpiryUtc = Date.UtcNow.AddHours(1)}
            Dim sender As New MailSender With {.SmtpAuthMethod = SmtpAuthMethod.msgraphapi, .OAuth2KeyStore = store}

            Dim sending = Task.Run(
                Sub()
                    For i = 1 To 3
                        sender.SendMail(New MailMessage("pcs@example.com", "a@example.com", "Mail " & i, "Body"), False)
                        sender.SendMailAsync(New MailMessage("pcs@example.com", "a@example.com", "Async mail " & i, "Body"), False).Wait()
                    Next
                End Sub)

            Assert.True(sending.Wait(TimeSpan.FromSeconds(30)), "the mails after the second were not sent")
            Assert.Equal(6, sent)
        End Using
        Directory.Delete(folder, True)
    End Sub
End Class
