' Runs the OAuth2 authorization-code flow against MYOB's endpoints, using OAuth2ApiBase for client
' settings, URI building and HTTP posting. The caller first sends the user to the URL from
' WebAuthorizeGetUrl, then trades the returned code through GetToken or GetTokenAsync, and later
' renews through RefreshToken or RefreshTokenAsync. Every token request puts the client id and
' secret in the form body and passes Nothing as the final PerformPost argument. Each JSON reply is
' deserialized into GetTokenResponse before becoming an OAuth2Token.
Imports System.Threading.Tasks.Task

Public Class OAuth2Myob
    Inherits OAuth2ApiBase

    ''' <summary>
    ''' Both endpoints are public shared fields that are not ReadOnly, so reassigning one changes it
    ''' for every instance; exchange and refresh both post to TokenUri.
    ''' </summary>
    Public Shared AuthorizeUri As Uri = New Uri("https://secure.myob.com/oauth2/account/authorize")
    Public Shared TokenUri As Uri = New Uri("https://secure.myob.com/oauth2/v1/authorize")

    ''' <summary>
    ''' Under OAuth2 the provider returns the state value unchanged on the redirect, and
    ''' response_mode query puts the code in that redirect's query string.
    ''' </summary>
    Public Overrides Function WebAuthorizeGetUrl(ByVal state As String) As Uri
        Dim params = New List(Of Param)()
        params.Add(New Param("client_id", ClientID))
        params.Add(New Param("redirect_uri", RedirectUri))
        params.Add(New Param("response_type", "code"))
        params.Add(New Param("response_mode", "query"))
        params.Add(New Param("scope", Scope))
        params.Add(New Param("state", state))

        Return BuildUri(AuthorizeUri, params.ToArray())
    End Function

    ''' <summary>
    ''' The code exchange sends the scope and redirect_uri again along with the client credentials,
    ''' and the reply text from PerformPost is parsed at once.
    ''' </summary>
    Public Overrides Function GetToken(ByVal authCode As String) As OAuth2Token
        Dim args = New Dictionary(Of String, String)()
        args.Add("client_id", ClientID)
        args.Add("client_secret", ClientSecret)
        args.Add("scope", Scope)
        args.Add("code", authCode)
        args.Add("redirect_uri", RedirectUri)
        args.Add("grant_type", "authorization_code")

        Dim response As GetTokenResponse = Newtonsoft.Json.JsonConvert.DeserializeObject(Of GetTokenResponse)(PerformPost(TokenUri, args, "Error retrieving token from MYOB OAuth2 auth code.", Nothing))

        ' Expiry is set 15 seconds short of the server's lifetime: ExpiresIn 1800 gives now plus
        ' 1785 seconds, while any ExpiresIn of 15 or less is clamped to zero, so the token is
        ' already due.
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

        ' Both checks run before anything is posted, so a null token or a blank refresh token
        ' fails without a server call.
        If token Is Nothing Then
            Throw New ArgumentNullException("token", "OAuth2Token cannot be null")
        End If

        If String.IsNullOrEmpty(token.RefreshToken) Then
            Throw New ArgumentException("OAuth2Token must have a valid RefreshToken to refresh the access token", "token")
        End If

        args.Add("client_id", ClientID)
        args.Add("client_secret", ClientSecret)
        args.Add("grant_type", "refresh_token")
        args.Add("refresh_token", token.RefreshToken)

        Dim response As GetTokenResponse = Newtonsoft.Json.JsonConvert.DeserializeObject(Of GetTokenResponse)(PerformPost(TokenUri, args, "Error refreshing MYOB OAuth2 token.", Nothing))

        ' A refresh does not build a new OAuth2Token here; it passes the caller's token and the
        ' reply to UpdateToken.
        Return UpdateToken(token, response)
    End Function

    ''' <summary>
    ''' Builds the same request and expiry as GetToken, but awaits PerformPostAsync instead of
    ''' blocking on the HTTP call.
    ''' </summary>
    Public Overrides Async Function GetTokenAsync(ByVal authCode As String) As Threading.Tasks.Task(Of OAuth2Token)
        Dim args = New Dictionary(Of String, String)()
        args.Add("client_id", ClientID)
        args.Add("client_secret", ClientSecret)
        args.Add("scope", Scope)
        args.Add("code", authCode)
        args.Add("redirect_uri", RedirectUri)
        args.Add("grant_type", "authorization_code")

        Dim content As String = Await PerformPostAsync(TokenUri, args, "Error retrieving token from MYOB OAuth2 auth code.", Nothing)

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
    ''' Because the method is Async, the two argument checks come back to the caller as a faulted
    ''' task rather than a synchronous throw.
    ''' </summary>
    Public Overrides Async Function RefreshTokenAsync(ByVal token As OAuth2Token) As Threading.Tasks.Task(Of OAuth2Token)
        Dim args = New Dictionary(Of String, String)()

        If token Is Nothing Then
            Throw New ArgumentNullException("token", "OAuth2Token cannot be null")
        End If

        If String.IsNullOrEmpty(token.RefreshToken) Then
            Throw New ArgumentException("OAuth2Token must have a valid RefreshToken to refresh the access token", "token")
        End If

        args.Add("client_id", ClientID)
        args.Add("client_secret", ClientSecret)
        args.Add("grant_type", "refresh_token")
        args.Add("refresh_token", token.RefreshToken)

        Dim content As String = Await PerformPostAsync(TokenUri, args, "Error refreshing MYOB OAuth2 token.", Nothing)

        Dim response As GetTokenResponse = Newtonsoft.Json.JsonConvert.DeserializeObject(Of GetTokenResponse)(content)

        Return UpdateToken(token, response)
    End Function

End Class
