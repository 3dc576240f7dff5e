' Runs the same authorization-code and refresh flow for Xero on OAuth2ApiBase, and adds token
' revocation. The client id and secret are never put in a request body; every post to TokenUri or
' RevokeUri carries them as HTTP Basic credentials from CreateHttpBasicAuth. Exchange and refresh
' deserialize the reply into GetTokenResponse. A fresh exchange builds a new OAuth2Token with an
' expiry 15 seconds early, while a refresh runs the caller's token through UpdateToken.
Imports System.Threading.Tasks.Task

Public Class OAuth2Xero
    Inherits OAuth2ApiBase

    ''' <summary>
    ''' Authorization uses login.xero.com, while token and revocation calls use identity.xero.com;
    ''' all three are mutable shared fields.
    ''' </summary>
    Public Shared AuthorizeUri As Uri = New Uri("https://login.xero.com/identity/connect/authorize")
    Public Shared TokenUri As Uri = New Uri("https://identity.xero.com/connect/token")
    Public Shared RevokeUri As Uri = New Uri("https://identity.xero.com/connect/revocation")


    ''' <summary>
    ''' Sends the same six query parameters as the sign-in URL, with state returned on the redirect
    ''' so the caller can match it.
    ''' </summary>
    Public Overrides Function WebAuthorizeGetUrl(ByVal state As String) As Uri
        Dim params = New List(Of Param)()
        params.Add(New Param("response_type", "code"))
        params.Add(New Param("client_id", ClientID))
        params.Add(New Param("response_mode", "query"))
        params.Add(New Param("redirect_uri", RedirectUri))
        params.Add(New Param("scope", Scope))
        params.Add(New Param("state", state))

        Return BuildUri(AuthorizeUri, params.ToArray())
    End Function

    ''' <summary>
    ''' The body holds only the grant, code and redirect_uri. OAuth2 requires that redirect_uri
    ''' equal the one sent at authorization, and both methods read the same RedirectUri property.
    ''' </summary>
    Public Overrides Function GetToken(ByVal authCode As String) As OAuth2Token
        Dim args = New Dictionary(Of String, String)()
        args.Add("grant_type", "authorization_code")
        args.Add("code", authCode)
        args.Add("redirect_uri", RedirectUri)

        Dim response As GetTokenResponse = Newtonsoft.Json.JsonConvert.DeserializeObject(Of GetTokenResponse)(PerformPost(TokenUri, args, "Error retrieving token from Xero OAuth2 auth code.", CreateHttpBasicAuth(ClientID, ClientSecret)))

        ' ExpiresIn 1800 gives an expiry of now plus 1785 seconds; Math.Max clamps values of 15 or
        ' less to zero, so the token is already due.
        Return New OAuth2Token() With {
         .AccessToken = response.AccessToken,
         .RefreshToken = response.RefreshToken,
         .IdentityToken = response.IdentityToken,
         .ExpiryUtc = DateTime.UtcNow.AddSeconds(Math.Max(0, response.ExpiresIn - 15)),
         .TokenType = response.TokenType
        }
    End Function

    Public Overrides Function RefreshToken(ByVal token As OAuth2Token) As OAuth2Token
        Dim args = New Dictionary(Of String, String)()

        ' The checks run before any request, so a null token or a blank refresh token fails fast
        ' without contacting Xero.
        If token Is Nothing Then
            Throw New ArgumentNullException("token", "OAuth2Token cannot be null")
        End If

        If String.IsNullOrEmpty(token.RefreshToken) Then
            Throw New ArgumentException("OAuth2Token must have a valid RefreshToken to refresh the access token", "token")
        End If

        args.Add("grant_type", "refresh_token")
        args.Add("refresh_token", token.RefreshToken)

        ' The Basic auth header carries the client credentials, which is why the form holds only
        ' the grant type and the refresh token.
        Dim response As GetTokenResponse = Newtonsoft.Json.JsonConvert.DeserializeObject(Of GetTokenResponse)(PerformPost(TokenUri, args, "Error refreshing Xero OAuth2 token.", CreateHttpBasicAuth(ClientID, ClientSecret)))

        Return UpdateToken(token, response)
    End Function

    ''' <summary>
    ''' Revokes by posting the token's RefreshToken to RevokeUri and discarding the reply. The token
    ''' must be non-null because its RefreshToken is read directly, and an empty value is sent as
    ''' is.
    ''' </summary>
    Public Async Function RevokeTokenAsync(ByVal token As OAuth2Token) As Threading.Tasks.Task
        Dim args = New Dictionary(Of String, String) From {
         {"token", token.RefreshToken}
        }

        Await PerformPostAsync(RevokeUri, args, "Error revoking Xero OAuth2 token.", CreateHttpBasicAuth(ClientID, ClientSecret))
    End Function

    ''' <summary>
    ''' Awaits PerformPostAsync with the same body and Basic credentials as GetToken, then applies
    ''' the same 15-second-early expiry.
    ''' </summary>
    Public Overrides Async Function GetTokenAsync(ByVal authCode As String) As Threading.Tasks.Task(Of OAuth2Token)
        Dim args = New Dictionary(Of String, String)()
        args.Add("grant_type", "authorization_code")
        args.Add("code", authCode)
        args.Add("redirect_uri", RedirectUri)

        Dim content As String = Await PerformPostAsync(TokenUri, args, "Error retrieving token from Xero OAuth2 auth code.", CreateHttpBasicAuth(ClientID, ClientSecret))

        Dim response As GetTokenResponse = Newtonsoft.Json.JsonConvert.DeserializeObject(Of GetTokenResponse)(content)

        Return New OAuth2Token() With {
         .AccessToken = response.AccessToken,
         .RefreshToken = response.RefreshToken,
         .IdentityToken = response.IdentityToken,
         .ExpiryUtc = DateTime.UtcNow.AddSeconds(Math.Max(0, response.ExpiresIn - 15)),
         .TokenType = response.TokenType
        }
    End Function

    ''' <summary>
    ''' Since the method is Async, the argument checks reach the caller as a faulted task rather
    ''' than a synchronous throw; otherwise it matches RefreshToken.
    ''' </summary>
    Public Overrides Async Function RefreshTokenAsync(ByVal token As OAuth2Token) As Threading.Tasks.Task(Of OAuth2Token)
        Dim args = New Dictionary(Of String, String)()

        If token Is Nothing Then
            Throw New ArgumentNullException("token", "OAuth2Token cannot be null")
        End If

        If String.IsNullOrEmpty(token.RefreshToken) Then
            Throw New ArgumentException("OAuth2Token must have a valid RefreshToken to refresh the access token", "token")
        End If

        args.Add("grant_type", "refresh_token")
        args.Add("refresh_token", token.RefreshToken)

        Dim content As String = Await PerformPostAsync(TokenUri, args, "Error refreshing Xero OAuth2 token.", CreateHttpBasicAuth(ClientID, ClientSecret))

        Dim response As GetTokenResponse = Newtonsoft.Json.JsonConvert.DeserializeObject(Of GetTokenResponse)(content)

        Return UpdateToken(token, response)
    End Function

End Class
