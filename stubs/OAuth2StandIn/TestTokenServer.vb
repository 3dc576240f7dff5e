' Stand-in for the OAuth2 sign-in services (Xero, MYOB, Microsoft, Google) and for the two mail APIs that
' MailSender posts to (Microsoft Graph sendMail and messages, Gmail messages/send and drafts): a sign-in
' service, so a plain stand-in. It signs in without a page, and writes each mail it is handed to MailFolder.
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Web
Imports Newtonsoft.Json.Linq

''' <summary>
''' The token server of the OAuth2 code flow: it knows one client, gives out codes on /authorize and
''' trades a code or a refresh token for new tokens on any other POST, each once. The mail API paths take
''' a mail with a bearer token it gave out.
''' </summary>
Public Class TestTokenServer
    Public Shared ClientID As String = "client-1"
    Public Shared ClientSecret As String = "secret-1"

    Public Property MailFolder As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "mail")

    Private ReadOnly _codes As New Dictionary(Of String, String)
    Private ReadOnly _refreshTokens As New HashSet(Of String)
    Private ReadOnly _accessTokens As New Dictionary(Of String, Date)

    Public Function Handle(request As HttpListenerRequest, body As String) As (Integer, String)
        SyncLock Me
            If request.Url.AbsolutePath.EndsWith("/authorize") AndAlso request.HttpMethod = "GET" Then
                Dim query = request.QueryString
                If query("client_id") <> ClientID Then
                    Return (302, $"{query("redirect_uri")}?error=unauthorized_client&error_description=Unknown+client")
                End If
                Dim code = Guid.NewGuid().ToString("N")
                _codes(code) = query("redirect_uri")
                Return (302, $"{query("redirect_uri")}?code={code}&state={Uri.EscapeDataString(query("state"))}")
            End If
            Dim mailPath = {"/me/sendMail", "/me/messages", "/users/me/messages/send", "/users/me/drafts"}.FirstOrDefault(Function(p) request.Url.AbsolutePath.EndsWith(p))
            If mailPath IsNot Nothing Then
                Return TakeMail(request.Headers("Authorization"), mailPath, JObject.Parse(body))
            End If

            Dim form = HttpUtility.ParseQueryString(body)
            ' Xero sends the client in a Basic header, MYOB in the form.
            Dim basic = request.Headers("Authorization")
            Dim client = If(basic Is Nothing, form("client_id") & ":" & form("client_secret"),
                Encoding.UTF8.GetString(Convert.FromBase64String(basic.Substring(6))))
            If client <> ClientID & ":" & ClientSecret Then
                Return (401, "{""error"":""invalid_client""}")
            End If
            Dim redirectUri As String = Nothing
            Dim known = If(form("grant_type") = "refresh_token",
                _refreshTokens.Remove(form("refresh_token")),
                _codes.TryGetValue(form("code"), redirectUri) AndAlso redirectUri = form("redirect_uri") AndAlso _codes.Remove(form("code")))
            If Not known Then
                Return (400, "{""error"":""invalid_grant"",""error_description"":""Unknown code or refresh token""}")
            End If
            Dim refreshToken = Guid.NewGuid().ToString("N")
            _refreshTokens.Add(refreshToken)
            Dim accessToken = Guid.NewGuid().ToString("N")
            _accessTokens(accessToken) = Date.UtcNow.AddSeconds(1800)
            Return (200, $"{{""access_token"":""{accessToken}"",""refresh_token"":""{refreshToken}"",""expires_in"":1800,""token_type"":""Bearer""}}")
        End SyncLock
    End Function

    ''' <summary>
    ''' Writes a Graph message as JSON, a Gmail message (Base64Url RFC 822 text) as .eml; sendMail answers
    ''' 202 with no body, the others the new message's id.
    ''' </summary>
    Private Function TakeMail(authorization As String, mailPath As String, mail As JObject) As (Integer, String)
        Dim expiry As Date
        If authorization Is Nothing OrElse Not _accessTokens.TryGetValue(authorization.Replace("Bearer ", ""), expiry) OrElse expiry < Date.UtcNow Then
            Return (401, "{""error"":{""code"":""InvalidAuthenticationToken"",""message"":""Access token is unknown or expired.""}}")
        End If
        Directory.CreateDirectory(MailFolder)
        Dim id = Guid.NewGuid().ToString("N")
        Dim raw = If(mail.SelectToken("message.raw"), mail("raw"))
        If raw Is Nothing Then
            File.WriteAllText(Path.Combine(MailFolder, id & ".json"), mail.ToString())
        Else
            Dim text = raw.ToString().Replace("-", "+").Replace("_", "/")
            File.WriteAllBytes(Path.Combine(MailFolder, id & ".eml"), Convert.FromBase64String(text & New String("="c, (4 - text.Length Mod 4) Mod 4)))
        End If
        Console.WriteLine($"{mailPath}: mail written to {Path.Combine(MailFolder, id)}")
        Return If(mailPath = "/me/sendMail", (202, String.Empty), (201, $"{{""id"":""{id}""}}"))
    End Function
End Class
