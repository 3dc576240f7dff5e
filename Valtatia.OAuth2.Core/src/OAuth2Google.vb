Imports Newtonsoft.Json

''' <summary>
''' Talks to the Google OAuth2 endpoints. The client ID and secret go in the form body. The sign-in
''' link asks for offline access, so the first token comes with a refresh token.
''' </summary>
Public Class OAuth2Google
    Inherits OAuth2ApiBase

    ''' <summary>
    ''' These are Shared, so a change to either URI applies to every OAuth2Google instance.
    ''' </summary>
    Public Shared AuthorizeUri As Uri = New Uri("https://accounts.google.com/o/oauth2/v2/auth")
    Public Shared TokenUri As Uri = New Uri("https://oauth2.googleapis.com/token")

    ''' <summary>
    ''' The state value goes out unchanged and comes back on the redirect, so the caller can match
    ''' the reply to its request. Offline access together with prompt=consent is what makes Google
    ''' return a refresh token.
    ''' </summary>
    Public Overrides Function WebAuthorizeGetUrl(ByVal state As String) As Uri
        Return BuildUri(AuthorizeUri, {
            New Param("client_id", ClientID),
            New Param("redirect_uri", RedirectUri),
            New Param("response_type", "code"),
            New Param("scope", Scope),
            New Param("access_type", "offline"),
            New Param("prompt", "consent"),
            New Param("state", state)})
    End Function

    ''' <summary>
    ''' The redirect_uri must be the same as the one in the sign-in link, or the code exchange is
    ''' refused. The reply fills a fresh OAuth2Token.
    ''' </summary>
    Public Overrides Function GetToken(ByVal authCode As String) As OAuth2Token
        Dim content = PerformPost(TokenUri, TokenArgs("grant_type", "authorization_code", "code", authCode, "redirect_uri", RedirectUri), "Error retrieving token from Google OAuth2 auth code.")
        Return UpdateToken(New OAuth2Token(), JsonConvert.DeserializeObject(Of GetTokenResponse)(content))
    End Function

    ''' <summary>
    ''' Sends the same request as GetToken. The two must be changed together.
    ''' </summary>
    Public Overrides Async Function GetTokenAsync(ByVal authCode As String) As Task(Of OAuth2Token)
        Dim content = Await PerformPostAsync(TokenUri, TokenArgs("grant_type", "authorization_code", "code", authCode, "redirect_uri", RedirectUri), "Error retrieving token from Google OAuth2 auth code.")
        Return UpdateToken(New OAuth2Token(), JsonConvert.DeserializeObject(Of GetTokenResponse)(content))
    End Function

    ''' <summary>
    ''' Throws before any request when the token is Nothing or has no refresh token. Unlike the
    ''' Microsoft refresh, no scope is sent. UpdateToken is given the existing token rather than a
    ''' new one.
    ''' </summary>
    Public Overrides Function RefreshToken(ByVal token As OAuth2Token) As OAuth2Token
        OAuth2Microsoft.CheckRefreshToken(token)
        Dim content = PerformPost(TokenUri, TokenArgs("grant_type", "refresh_token", "refresh_token", token.RefreshToken), "Error refreshing Google OAuth2 token.")
        Return UpdateToken(token, JsonConvert.DeserializeObject(Of GetTokenResponse)(content))
    End Function

    ''' <summary>
    ''' The asynchronous twin of RefreshToken, sending the same arguments.
    ''' </summary>
    Public Overrides Async Function RefreshTokenAsync(ByVal token As OAuth2Token) As Task(Of OAuth2Token)
        OAuth2Microsoft.CheckRefreshToken(token)
        Dim content = Await PerformPostAsync(TokenUri, TokenArgs("grant_type", "refresh_token", "refresh_token", token.RefreshToken), "Error refreshing Google OAuth2 token.")
        Return UpdateToken(token, JsonConvert.DeserializeObject(Of GetTokenResponse)(content))
    End Function

End Class
