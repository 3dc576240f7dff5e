Imports Newtonsoft.Json

''' <summary>
''' Talks to the Microsoft identity platform (v2.0) of one tenant. The client ID, and the secret when
''' the app has one, go in the form body; a desktop app has none.
''' </summary>
Public Class OAuth2Microsoft
    Inherits OAuth2ApiBase

    ''' <summary>
    ''' The trailing slash makes relative paths append to it, so Tenant "common" gives the path
    ''' common/oauth2/v2.0/token.
    ''' </summary>
    Public Shared LoginUri As Uri = New Uri("https://login.microsoftonline.com/")

    ''' <summary>
    ''' The tenant ID or domain, or "common", "organizations" or "consumers".
    ''' </summary>
    Public Property Tenant As String = "common"

    ''' <summary>
    ''' Built on every read, so a change to Tenant takes effect on the next request.
    ''' </summary>
    Private ReadOnly Property TokenUri As Uri
        Get
            Return New Uri(LoginUri, $"{Tenant}/oauth2/v2.0/token")
        End Get
    End Property

    ''' <summary>
    ''' response_mode=query returns the code and state as query parameters on the redirect.
    ''' </summary>
    Public Overrides Function WebAuthorizeGetUrl(ByVal state As String) As Uri
        Return BuildUri(New Uri(LoginUri, $"{Tenant}/oauth2/v2.0/authorize"), {
            New Param("client_id", ClientID),
            New Param("response_type", "code"),
            New Param("redirect_uri", RedirectUri),
            New Param("response_mode", "query"),
            New Param("scope", Scope),
            New Param("state", state)})
    End Function

    ''' <summary>
    ''' The v2.0 token endpoint takes the scope again, and redirect_uri must match the sign-in link.
    ''' The reply fills a fresh OAuth2Token.
    ''' </summary>
    Public Overrides Function GetToken(ByVal authCode As String) As OAuth2Token
        Dim content = PerformPost(TokenUri, TokenArgs("grant_type", "authorization_code", "code", authCode, "redirect_uri", RedirectUri, "scope", Scope), "Error retrieving token from Microsoft OAuth2 auth code.")
        Return UpdateToken(New OAuth2Token(), JsonConvert.DeserializeObject(Of GetTokenResponse)(content))
    End Function

    Public Overrides Async Function GetTokenAsync(ByVal authCode As String) As Task(Of OAuth2Token)
        Dim content = Await PerformPostAsync(TokenUri, TokenArgs("grant_type", "authorization_code", "code", authCode, "redirect_uri", RedirectUri, "scope", Scope), "Error retrieving token from Microsoft OAuth2 auth code.")
        Return UpdateToken(New OAuth2Token(), JsonConvert.DeserializeObject(Of GetTokenResponse)(content))
    End Function

    ''' <summary>
    ''' Sends the scope as well, unlike the Google refresh. The reply is applied to the token passed
    ''' in.
    ''' </summary>
    Public Overrides Function RefreshToken(ByVal token As OAuth2Token) As OAuth2Token
        CheckRefreshToken(token)
        Dim content = PerformPost(TokenUri, TokenArgs("grant_type", "refresh_token", "refresh_token", token.RefreshToken, "scope", Scope), "Error refreshing Microsoft OAuth2 token.")
        Return UpdateToken(token, JsonConvert.DeserializeObject(Of GetTokenResponse)(content))
    End Function

    ''' <summary>
    ''' The asynchronous twin of RefreshToken. The two must be kept in step.
    ''' </summary>
    Public Overrides Async Function RefreshTokenAsync(ByVal token As OAuth2Token) As Task(Of OAuth2Token)
        CheckRefreshToken(token)
        Dim content = Await PerformPostAsync(TokenUri, TokenArgs("grant_type", "refresh_token", "refresh_token", token.RefreshToken, "scope", Scope), "Error refreshing Microsoft OAuth2 token.")
        Return UpdateToken(token, JsonConvert.DeserializeObject(Of GetTokenResponse)(content))
    End Function

    ''' <summary>
    ''' Friend, so OAuth2Google uses it too. It throws ArgumentNullException for Nothing and
    ''' ArgumentException for a Nothing or empty refresh token, before any request is made.
    ''' </summary>
    Friend Shared Sub CheckRefreshToken(token As OAuth2Token)
        If token Is Nothing Then
            Throw New ArgumentNullException("token", "OAuth2Token cannot be null")
        End If

        If String.IsNullOrEmpty(token.RefreshToken) Then
            Throw New ArgumentException("OAuth2Token must have a valid RefreshToken to refresh the access token", "token")
        End If
    End Sub

End Class
