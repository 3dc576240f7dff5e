Imports System.Net
Imports System.Text
Imports System.Web

''' <summary>
''' The token server of the OAuth2 code flow, for the tests: it knows one client, gives out codes on
''' /authorize and trades a code or a refresh token for new tokens on /token, each once.
''' </summary>
Public Class TestTokenServer
    Public Const ClientID As String = "client-1"
    Public Const ClientSecret As String = "secret-1"

    Private ReadOnly _codes As New Dictionary(Of String, String)
    Private ReadOnly _refreshTokens As New HashSet(Of String)

    Public Function Handle(request As HttpListenerRequest, body As String) As (Integer, String)
        SyncLock Me
            If request.Url.AbsolutePath.EndsWith("/authorize") Then
                Dim query = request.QueryString
                If query("client_id") <> ClientID Then
                    Return (302, $"{query("redirect_uri")}?error=unauthorized_client&error_description=Unknown+client")
                End If
                Dim code = Guid.NewGuid().ToString("N")
                _codes(code) = query("redirect_uri")
                Return (302, $"{query("redirect_uri")}?code={code}&state={Uri.EscapeDataString(query("state"))}")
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
            Return (200, $"{{""access_token"":""{Guid.NewGuid():N}"",""refresh_token"":""{refreshToken}"",""expires_in"":1800,""token_type"":""Bearer""}}")
        End SyncLock
    End Function
End Class
