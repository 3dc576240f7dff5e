Imports System.IO
Imports System.Net
Imports Valtatia.OAuth2.Core

''' <summary>
''' xUnit builds a new instance of this class for each test and disposes it afterwards, so every
''' test gets its own loopback server, its own temporary folder and a fresh setting of the OAuth2
''' endpoints.
''' </summary>
Public Class OAuth2Tests
    Implements IDisposable

    Private Const RedirectUri As String = "http://127.0.0.1/callback"
    Private ReadOnly _server As New LoopbackHttpServer(AddressOf New TestTokenServer().Handle)
    ''' <summary>
    ''' A new GUID in "N" format (32 hex digits, no hyphens) gives each test a folder name no other
    ''' run shares; the folder is created only if a test writes a token file into it.
    ''' </summary>
    Private ReadOnly _folder As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))

    ''' <summary>
    ''' The endpoint URIs are set on the OAuth2Xero and OAuth2Myob types, not on instances, so they
    ''' must be set before a test builds its clients; they point every sign-in and token call at the
    ''' loopback server.
    ''' </summary>
    Public Sub New()
        OAuth2Xero.AuthorizeUri = New Uri(_server.BaseUri, "xero/authorize")
        OAuth2Xero.TokenUri = New Uri(_server.BaseUri, "xero/token")
        OAuth2Myob.AuthorizeUri = New Uri(_server.BaseUri, "myob/authorize")
        OAuth2Myob.TokenUri = New Uri(_server.BaseUri, "myob/token")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _server.Dispose()
        ' The Exists check is needed because the second test never writes a token file, and
        ' Directory.Delete throws when the folder is missing.
        If Directory.Exists(_folder) Then Directory.Delete(_folder, True)
    End Sub

    ''' <summary>
    ''' Opens the sign-in link as a browser would and gives back where the server redirects it.
    ''' </summary>
    Private Shared Function Browse(url As Uri) As Uri
        Dim request = WebRequest.CreateHttp(url)
        ' With redirects followed automatically, the request would go on to the redirect URI and
        ' Browse could not return the redirect target; a reply without a Location header makes New
        ' Uri throw.
        request.AllowAutoRedirect = False
        Using response = request.GetResponse()
            Return New Uri(response.Headers("Location"))
        End Using
    End Function

    ''' <summary>
    ''' The first lines are the README's example for this library, as written there.
    ''' </summary>
    <Fact>
    Public Sub XeroAndMyobSignInGetAndRefreshTokensKeptInTheKeyStoreFile()
        Dim tokenFile = Path.Combine(_folder, "xero.token")
        Dim key32 = Enumerable.Range(1, 32).Select(Function(i) CByte(i)).ToArray()
        Dim iv16 = Enumerable.Range(1, 16).Select(Function(i) CByte(i)).ToArray()

        Dim xero As New OAuth2Xero With {.ClientID = "client-1", .ClientSecret = "secret-1", .RedirectUri = "http://127.0.0.1/callback", .Scope = "openid offline_access"}
        Dim signInUrl = xero.WebAuthorizeGetUrl("state & 1")
        Dim redirectedTo = Browse(signInUrl)
        Dim authorized = OAuth2ApiBase.WebAuthorizeComplete(redirectedTo)
        Dim store As New OAuth2KeyStoreFile(tokenFile) With {.EncryptionCipher = OAuth2KeyStoreFile.CipherType.AES, .EncryptionKey = key32, .EncryptionIV = iv16}
        store.Token = xero.GetToken(authorized.Code)
        store.Token = xero.RefreshToken(store.Token)

        Assert.Equal("state & 1", authorized.State)
        Dim firstAccessToken = store.Token.AccessToken
        store.Token = xero.RefreshToken(store.Token)
        ' Each refresh is expected to return a new access token, so the token from the first
        ' refresh must differ from the one from the second.
        Assert.NotEqual(firstAccessToken, store.Token.AccessToken)
        Dim reloaded As New OAuth2KeyStoreFile(tokenFile) With {.EncryptionCipher = OAuth2KeyStoreFile.CipherType.AES, .EncryptionKey = key32, .EncryptionIV = iv16}
        Assert.Equal(store.Token.AccessToken, reloaded.Token.AccessToken)
        Assert.Equal(store.Token.RefreshToken, reloaded.Token.RefreshToken)
        Assert.False(reloaded.IsExpired)

        Dim myob As New OAuth2Myob With {.ClientID = TestTokenServer.ClientID, .ClientSecret = TestTokenServer.ClientSecret, .RedirectUri = RedirectUri, .Scope = "CompanyFile"}
        ' This runs the same flow as the Xero sign-in through the async methods, with state "m",
        ' blocking on Result.
        Dim myobToken = myob.GetTokenAsync(OAuth2ApiBase.WebAuthorizeComplete(Browse(myob.WebAuthorizeGetUrl("m"))).Code).Result
        Dim myobAccessToken = myobToken.AccessToken
        Assert.NotEqual(myobAccessToken, myob.RefreshTokenAsync(myobToken).Result.AccessToken)
    End Sub

    <Fact>
    Public Sub ErrorRedirectAndRefusedCodeRaiseOAuth2Exceptions()
        ' This client ID is not known to the token server, and no secret is set, so the server
        ' redirects back with an error, which WebAuthorizeComplete must raise with the error text
        ' as its message.
        Dim stranger As New OAuth2Xero With {.ClientID = "someone-else", .RedirectUri = RedirectUri}
        Dim redirect = Browse(stranger.WebAuthorizeGetUrl("s"))
        Assert.Equal("Unknown client", Assert.Throws(Of OAuth2Exception)(Function() OAuth2ApiBase.WebAuthorizeComplete(redirect)).Message)

        Dim xero As New OAuth2Xero With {.ClientID = TestTokenServer.ClientID, .ClientSecret = TestTokenServer.ClientSecret, .RedirectUri = RedirectUri}
        ' An unknown code is refused at the token endpoint, and the message is expected to join
        ' the error code and its description with a colon.
        Dim refused = Assert.Throws(Of OAuth2Exception)(Function() xero.GetToken("no-such-code"))
        Assert.Contains("invalid_grant: Unknown code or refresh token", refused.Message)
    End Sub
End Class
