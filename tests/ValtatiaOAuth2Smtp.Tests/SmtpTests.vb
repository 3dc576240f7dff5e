Imports System.IO
Imports System.Net.Mail
Imports System.Text
Imports SmtpServerStandIn
Imports Valtatia.OAuth2.Smtp

Public Class SmtpTests
    Implements IDisposable

    Private Const User As String = "pcs@example.com"
    Private ReadOnly _folder As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))
    ''' <summary>
    ''' Port 2525 is also the port NewClient uses. xUnit builds a new instance for each test, so
    ''' each test gets its own folder and a server that the constructor starts and Dispose stops.
    ''' </summary>
    Private ReadOnly _server As New SmtpServer(2525, _folder)
    ''' <summary>
    ''' 300 bytes cycling through 0 to 255, so every byte value appears and the Base64 body runs to
    ''' two lines.
    ''' </summary>
    Private ReadOnly _data As Byte() = Enumerable.Range(0, 300).Select(Function(i) CByte(i Mod 256)).ToArray()

    Public Sub New()
        ' The only credentials the server accepts. The tests send both matching and mismatching
        ' values against them.
        _server.Passwords(User) = "secret"
        _server.AccessTokens(User) = "access-token"
        _server.Start()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _server.Stop()
        ' Removes the folder of written messages together with its contents.
        Directory.Delete(_folder, True)
    End Sub

    Private Function NewMessage() As MailMessage
        ' The second body line starts with a dot, to check that the client dot-stuffs it in DATA
        ' and the server restores it.
        Dim message As New MailMessage(User, "a@example.com", "Daily report", "Hello" & vbCrLf & ".hidden dot")
        message.CC.Add("b@example.com")
        message.Bcc.Add("a@example.com")
        message.Bcc.Add("c@example.com")
        message.Attachments.Add(New Attachment(New MemoryStream(_data), "data.bin", "application/octet-stream"))
        message.Attachments.Add(New Attachment(New MemoryStream(Encoding.UTF8.GetBytes("a;b")), "list.csv", "text/csv"))
        Return message
    End Function

    Private Function NewClient(provider As ISmtpAuthProvider) As ExtendedSmtpClient
        Return New ExtendedSmtpClient("127.0.0.1", 2525, EncryptionMethod.None, provider)
    End Function

    ''' <summary>
    ''' The Base64 lines of the named attachment in a written message, decoded.
    ''' </summary>
    Private Shared Function Attachment(lines As String(), name As String) As Byte()
        ' Start is the line after the part header that names the file. The first blank line after
        ' it ends the part headers, and the Base64 body runs to the next blank line.
        Dim start = Array.FindIndex(lines, Function(l) l.Contains($"name=""{name}""")) + 1
        Dim body = Array.IndexOf(lines, String.Empty, start) + 1
        Return Convert.FromBase64String(String.Concat(lines.Skip(body).TakeWhile(Function(l) l <> String.Empty)))
    End Function

    ''' <summary>
    ''' The client lines are the README's example for this library, as written there, against the
    ''' stand-in's default settings.
    ''' </summary>
    <Fact>
    Public Sub SendsWithAttachmentsByUserPassAndByXOAuth2()
        Dim message = NewMessage()

        Dim client As New ExtendedSmtpClient("127.0.0.1", 2525, EncryptionMethod.None, New SmtpAuthProviderUserPass("pcs@example.com", "secret"))
        ' The same message is sent twice, once for each auth method, so two files are expected.
        client.Send(message)
        client.AuthProvider = New SmtpAuthProviderXOAuth2("pcs@example.com", "access-token")
        client.SendAsync(message).Wait()

        Dim files = Directory.GetFiles(_folder)
        Assert.Equal(2, files.Length)
        For Each file In files
            Dim lines = IO.File.ReadAllLines(file)
            ' The Bcc addresses appear in the envelope list, and a appears only once although it
            ' is both To and Bcc.
            Assert.Contains("X-Envelope-To: <a@example.com>, <b@example.com>, <c@example.com>", lines)
            Assert.Contains("Subject: Daily report", lines)
            ' The stored line has its single dot again, so the extra dot the client added was
            ' removed on receipt.
            Assert.Contains(".hidden dot", lines)
            Assert.Equal(_data, Attachment(lines, "data.bin"))
            Assert.Equal("a;b", Encoding.UTF8.GetString(Attachment(lines, "list.csv")))
        Next
    End Sub

    <Fact>
    Public Sub MessageCompilerListsEachRecipientOnceAndEncodesForData()
        Dim compiler As New MessageCompiler()
        Dim message = NewMessage()
        ' Recipients come in order of first appearance across To, CC and Bcc, with a listed once.
        Assert.Equal({"a@example.com", "b@example.com", "c@example.com"}, compiler.GetRecipients(message))

        Dim lines = compiler.EncodeMessage(message)
        ' Bcc recipients go in the envelope only, never in the written headers.
        Assert.DoesNotContain(lines, Function(l) l.StartsWith("Bcc", StringComparison.OrdinalIgnoreCase))
        Assert.Contains("..hidden dot", lines)
        ' 300 bytes are 400 Base64 characters: one line of 256 and one of 144.
        Dim data = Convert.ToBase64String(_data)
        Assert.Contains(data.Substring(0, 256), lines)
        Assert.Contains(data.Substring(256), lines)
        ' The last line closes the multipart body.
        Assert.Matches("^--Boundary-.+--$", lines.Last())
    End Sub

    <Fact>
    Public Sub AuthPicksAMethodTheProviderAllowsAndRefusalsStopTheMail()
        ' PLAIN, which the provider calls BASIC, is the only method left on.
        NewClient(New SmtpAuthProviderUserPass(User, "secret") With {.EnableAuthMethodLogin = False}).Send(NewMessage())
        ' The folder starts empty for each test, so one file means this send got through.
        Assert.Single(Directory.GetFiles(_folder))

        NewClient(New SmtpAuthProviderUserPass(User, "secret") With {.EnableAuthMethodLogin = False, .EnableAuthMethodPlain = False, .EnableAuthMethodCramMd5 = True}).Send(NewMessage())
        Assert.Equal(2, Directory.GetFiles(_folder).Length)

        Dim cramMd5 As New SmtpAuthProviderUserPass(User, "wrong") With {.EnableAuthMethodLogin = False, .EnableAuthMethodPlain = False, .EnableAuthMethodCramMd5 = True}
        ' CRAM-MD5 with a wrong password gets 535 from the server, which is raised as a
        ' MailException.
        Assert.StartsWith("Server rejected authentication: 535", Assert.Throws(Of MailException)(Sub() NewClient(cramMd5).Send(NewMessage())).Message)
        ' This token differs from the one the server holds, so the async send fails with a
        ' MailException inside.
        Dim badToken = Assert.Throws(Of AggregateException)(Sub() NewClient(New SmtpAuthProviderXOAuth2(User, "token-2")).SendAsync(NewMessage()).Wait())
        Assert.IsType(Of MailException)(badToken.InnerException)
        ' With no provider, the client skips AUTH and the server refuses MAIL FROM with 530.
        Assert.StartsWith("Server rejected MAIL: 530", Assert.Throws(Of MailException)(Sub() NewClient(Nothing).Send(NewMessage())).Message)
        ' None of the three refused sends wrote a file.
        Assert.Equal(2, Directory.GetFiles(_folder).Length)
    End Sub
End Class
