Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Text
Imports Newtonsoft.Json

''' <summary>
''' OAuth2 API wrapper abstract base class
''' </summary>
Public MustInherit Class OAuth2ApiBase

    ''' <summary>
    ''' Only the async methods use this client. The sync methods use HttpWebRequest with the
    ''' same error handling.
    ''' </summary>
    Private ReadOnly _httpClient As New Net.Http.HttpClient

    Public Property ClientID As String
    Public Property ClientSecret As String
    Public Property RedirectUri As String
    Public Property Scope As String

    ''' <summary>
    ''' Get URL for web based authorization.
    ''' The URL, when visited in browser, opens an authorization page.
    ''' When complete, the final page's URL contains an authorization code.
    ''' </summary>
    ''' <param name="state">Optional string value to be passed to the your callback URL
    ''' as is, without url encoding or any other escapes, when the authorization page
    ''' is redirected to the given redirect URL.</param>
    ''' <returns>The web page URL for authorization.</returns>
    Public MustOverride Function WebAuthorizeGetUrl(state As String) As Uri

    ''' <summary>
    ''' Parses final oauth2 authorization result box
    ''' obtained by opening WebAuthorizeGetUrl Uri in a browser.
    ''' </summary>
    ''' <param name="responseUri">Url the oauth2 server redirected to after the user
    ''' is done with authorization in browser-displayed page opened by
    ''' WebAuthorizeGetUrl function.</param>
    ''' <returns>Authorization code and state in oauth2 response uri</returns>
    Public Shared Function WebAuthorizeComplete(responseUri As Uri) As OAuth2AuthorizeResponse
        ' A null uri returns Nothing rather than throwing.
        If responseUri Is Nothing Then
            Return Nothing
        End If
        Dim queryParameters = GetUriParameters(responseUri)
        ' The description is checked before the error code so the readable text is preferred.
        ' Both are checked before "code", so an error reply never yields a response.
        If queryParameters.ContainsKey("error_description") Then
            Throw New OAuth2Exception(queryParameters("error_description"))
        End If
        If queryParameters.ContainsKey("error") Then
            Throw New OAuth2Exception(queryParameters("error")) ' oauth defined error code
        End If
        ' The state comes back URL-decoded by GetUriParameters. It is Nothing when absent.
        Dim state = If(queryParameters.ContainsKey("state"), queryParameters("state"), Nothing)
        If queryParameters.ContainsKey("code") Then
            Return New OAuth2AuthorizeResponse(queryParameters("code"), state)
        Else
            Throw New OAuth2Exception("Invalid response from server") ' something unknown to us
        End If
    End Function

    ''' <summary>
    ''' Gets the Oauth2 token.
    ''' </summary>
    ''' <param name="authCode">The authentication code, obtained by procedure outlined in WebAuthorizeGetUrl description.</param>
    ''' <returns>Descendant of OAuth2Token object with AccessToken, RefreshToken, IdentityToken and ExpiryUtc values set.</returns>
    Public MustOverride Function GetToken(authCode As String) As OAuth2Token

    ''' <summary>
    ''' Gets the Oauth2 token.
    ''' </summary>
    ''' <param name="authCode">The authentication code, obtained by procedure outlined in WebAuthorizeGetUrl description.</param>
    ''' <returns>Descendant of OAuth2Token object with AccessToken, RefreshToken, IdentityToken and ExpiryUtc values set.</returns>
    Public MustOverride Function GetTokenAsync(authCode As String) As Task(Of OAuth2Token)

    ''' <summary>
    ''' Refreshes the Oauth2 token
    ''' </summary>
    ''' <param name="token">The token obtained by previous call to GetToken.</param>
    ''' <returns>Updated token object.</returns>
    Public MustOverride Function RefreshToken(token As OAuth2Token) As OAuth2Token

    ''' <summary>
    ''' Refreshes the Oauth2 token.
    ''' </summary>
    ''' <param name="token">The token obtained by previous call to GetToken.</param>
    ''' <returns>Updated token object.</returns>
    Public MustOverride Function RefreshTokenAsync(token As OAuth2Token) As Task(Of OAuth2Token)

    ''' <summary>
    ''' A name/value pair for BuildUri. Pairs are emitted in array order.
    ''' </summary>
    Protected Class Param

        Public ReadOnly Name As String
        Public ReadOnly Value As String

        Public Sub New(name As String, value As String)
            Me.Name = name
            Me.Value = value
        End Sub
    End Class

    ''' <summary>
    ''' Token endpoint JSON reply. ExpiresIn is 0 when the field is missing.
    ''' </summary>
    Protected Class GetTokenResponse

        <JsonProperty("access_token")>
        Public Property AccessToken As String

        <JsonProperty("id_token")>
        Public Property IdentityToken As String

        <JsonProperty("expires_in")>
        Public Property ExpiresIn As Integer

        <JsonProperty("token_type")>
        Public Property TokenType As String

        <JsonProperty("refresh_token")>
        Public Property RefreshToken As String
    End Class

    ''' <summary>
    ''' Standard OAuth2 error body, used only to format failures.
    ''' </summary>
    Private Class OAuth2Error

        <JsonProperty("error")>
        Public Property ErrorCode As String

        <JsonProperty("error_description")>
        Public Property ErrorDescription As String
    End Class

#Region "Utility methods"

    ''' <summary>
    ''' Returns the response body text on success. Any non-success status throws from
    ''' CheckErrorsAsync.
    ''' </summary>
    Protected Async Function PerformPostAsync(uri As Uri,
                                               urlEncodedBody As Dictionary(Of String, String),
                                               onErrorMessage As String,
                                               Optional auth As AuthenticationHeaderValue = Nothing) As Task(Of String)

        Dim request As New HttpRequestMessage(HttpMethod.Post, uri)
        ' Required
        If urlEncodedBody IsNot Nothing Then
            request.Content = New FormUrlEncodedContent(urlEncodedBody)
        Else
            ' Even with no form fields, an empty body is attached.
            request.Content = New StringContent(String.Empty)
        End If
        ' Optional
        request.Headers.Authorization = auth

        Dim response = Await _httpClient.SendAsync(request)
        Await CheckErrorsAsync(response, onErrorMessage)

        Return Await response.Content.ReadAsStringAsync
    End Function

    Protected Async Function PerformDeleteAsync(uri As Uri,
                                                 onErrorMessage As String,
                                                 Optional auth As AuthenticationHeaderValue = Nothing) As Task(Of String)

        Dim request As New HttpRequestMessage(HttpMethod.Delete, uri)
        request.Headers.Authorization = auth

        Dim response = Await _httpClient.SendAsync(request)
        Await CheckErrorsAsync(response, onErrorMessage)

        Return Await response.Content.ReadAsStringAsync
    End Function

    ''' <summary>
    ''' Synchronous counterpart of PerformPostAsync, with the same body and error rules.
    ''' </summary>
    Protected Function PerformPost(uri As Uri,
                                   urlEncodedBody As Dictionary(Of String, String),
                                   onErrorMessage As String,
                                   Optional auth As AuthenticationHeaderValue = Nothing) As String

        Dim request = WebRequest.CreateHttp(uri)
        request.Method = "POST"
        Dim body As Byte()
        If urlEncodedBody IsNot Nothing Then
            ' Each key and value is escaped on its own, so '&' or '=' inside them cannot break
            ' the pair structure.
            body = Encoding.UTF8.GetBytes(String.Join("&", urlEncodedBody.Select(Function(kvp) $"{System.Uri.EscapeDataString(kvp.Key)}={System.Uri.EscapeDataString(kvp.Value)}")))
            request.ContentType = "application/x-www-form-urlencoded"
        Else
            body = {}
        End If
        ' ContentLength must be set before GetRequestStream. With no body it is 0.
        request.ContentLength = body.Length
        If auth IsNot Nothing Then
            request.Headers.Add("Authorization", $"{auth.Scheme} {auth.Parameter}")
        End If
        Using requestStream = request.GetRequestStream
            requestStream.Write(body, 0, body.Length)
        End Using
        Dim response As HttpWebResponse
        Try
            ' HttpWebRequest throws WebException on error statuses. Catching it and keeping
            ' ex.Response lets CheckErrors read the server's error body. Failures with no
            ' response at all, such as DNS or connection errors, still propagate.
            response = request.GetResponse
        Catch ex As WebException When ex.Response IsNot Nothing
            response = ex.Response
        End Try
        CheckErrors(response, onErrorMessage)
        Using stream = response.GetResponseStream
            Using reader As New StreamReader(stream)
                Return reader.ReadToEnd()
            End Using
        End Using
    End Function

    Protected Function PerformDelete(uri As Uri,
                                      onErrorMessage As String,
                                      Optional auth As AuthenticationHeaderValue = Nothing) As String

        Dim request = WebRequest.CreateHttp(uri)
        request.Method = "DELETE"
        request.ContentLength = 0
        If auth IsNot Nothing Then
            request.Headers.Add("Authorization", $"{auth.Scheme} {auth.Parameter}")
        End If
        Dim response As HttpWebResponse
        Try
            response = request.GetResponse
        Catch ex As WebException When ex.Response IsNot Nothing
            response = ex.Response
        End Try
        CheckErrors(response, onErrorMessage)
        Using stream = response.GetResponseStream
            Using reader As New StreamReader(stream)
                Return reader.ReadToEnd()
            End Using
        End Using
    End Function

    Private Shared Sub CheckErrors(response As HttpWebResponse, onErrorMessage As String)
        ' Any status of 300 or above is an error. The body is consumed here, so the caller
        ' never reads it.
        If response.StatusCode >= 300 Then
            Dim content As String
            Using stream = response.GetResponseStream
                Using reader As New StreamReader(stream)
                    content = reader.ReadToEnd()
                End Using
            End Using
            Dim er As OAuth2Error
            Try
                ' Non-JSON bodies, such as an HTML error page, make this throw and fall back
                ' to OAuth2HttpException with the raw text. An empty body deserializes to
                ' Nothing, which the check below covers.
                er = JsonConvert.DeserializeObject(Of OAuth2Error)(content)
            Catch
                Throw New OAuth2HttpException(onErrorMessage, response.StatusCode, content)
            End Try
            ' Only a non-empty "error" field marks a body as an OAuth2 error. Its description
            ' is optional and is added when present.
            If er IsNot Nothing AndAlso Not String.IsNullOrEmpty(er.ErrorCode) Then
                If Not String.IsNullOrEmpty(er.ErrorDescription) Then
                    Throw New OAuth2Exception($"{onErrorMessage}{vbCrLf}{vbCrLf}OAuth2 server returned status {CInt(response.StatusCode)} ({response.StatusCode}){vbCrLf}{vbCrLf}{er.ErrorCode}: {er.ErrorDescription}")
                Else
                    Throw New OAuth2Exception($"{onErrorMessage}{vbCrLf}{vbCrLf}OAuth2 server returned status {CInt(response.StatusCode)} ({response.StatusCode}){vbCrLf}{vbCrLf}Error code is: {er.ErrorCode}")
                End If
            Else
                ' Non-oauth2 error, e.g. internal server error
                Throw New OAuth2HttpException(onErrorMessage, response.StatusCode, content)
            End If
        End If
    End Sub

    ''' <summary>
    ''' IsSuccessStatusCode accepts only 200–299. The error classification matches CheckErrors.
    ''' </summary>
    Private Shared Async Function CheckErrorsAsync(response As HttpResponseMessage, onErrorMessage As String) As Task
        If Not response.IsSuccessStatusCode Then
            Dim content = Await response.Content.ReadAsStringAsync()
            Dim er As OAuth2Error
            Try
                er = JsonConvert.DeserializeObject(Of OAuth2Error)(content)
            Catch
                Throw New OAuth2HttpException(onErrorMessage, response.StatusCode, content)
            End Try
            If er IsNot Nothing AndAlso Not String.IsNullOrEmpty(er.ErrorCode) Then
                If Not String.IsNullOrEmpty(er.ErrorDescription) Then
                    Throw New OAuth2Exception($"{onErrorMessage}{vbCrLf}{vbCrLf}OAuth2 server returned status {CInt(response.StatusCode)} ({response.StatusCode}){vbCrLf}{vbCrLf}{er.ErrorCode}: {er.ErrorDescription}")
                Else
                    Throw New OAuth2Exception($"{onErrorMessage}{vbCrLf}{vbCrLf}OAuth2 server returned status {CInt(response.StatusCode)} ({response.StatusCode}){vbCrLf}{vbCrLf}Error code is: {er.ErrorCode}")
                End If
            Else
                ' Non-oauth2 error, e.g. internal server error
                Throw New OAuth2HttpException(onErrorMessage, response.StatusCode, content)
            End If
        End If
    End Function

    Protected Shared Function UpdateToken(token As OAuth2Token, response As GetTokenResponse) As OAuth2Token
        token.AccessToken = response.AccessToken
        ' When a reply omits a field, the value already stored is kept, so a refresh that
        ' returns no new refresh token keeps the old one. AccessToken is always overwritten.
        ' The passed token is changed in place and the same instance is returned.
        token.RefreshToken = If(response.RefreshToken, token.RefreshToken)
        token.IdentityToken = If(response.IdentityToken, token.IdentityToken)
        ' Expiry is set 15 seconds before the server's lifetime ends, so a token is renewed
        ' before it actually lapses. For example, expires_in 3600 gives now + 3585 s. Values
        ' of 15 or less, including 0 when expires_in is absent, clamp to 0, so the token
        ' counts as expired at once.
        token.ExpiryUtc = Date.UtcNow.AddSeconds(Math.Max(0, response.ExpiresIn - 15))
        token.TokenType = If(response.TokenType, token.TokenType)
        Return token
    End Function

    Protected Function CreateHttpBasicAuth(user As String, password As String) As AuthenticationHeaderValue
        ' Basic credentials are "user:password" in UTF-8, then Base64. For example, "a" and
        ' "b" give "Basic YTpi".
        Return New AuthenticationHeaderValue("Basic", Convert.ToBase64String(Encoding.UTF8.GetBytes(user & ":" & password)))
    End Function

    ''' <summary>
    ''' Form fields of a token request with the client ID, and the secret when there is one, in
    ''' the body: TokenArgs("grant_type", "refresh_token", ...).
    ''' </summary>
    Protected Function TokenArgs(ParamArray namesAndValues As String()) As Dictionary(Of String, String)
        Dim args As New Dictionary(Of String, String) From {{"client_id", ClientID}}
        If ClientSecret IsNot Nothing Then
            args.Add("client_secret", ClientSecret)
        End If
        For i = 0 To namesAndValues.Length - 2 Step 2
            args.Add(namesAndValues(i), namesAndValues(i + 1))
        Next
        Return args
    End Function

    Protected Shared Function BuildUri(uri As Uri, parameters As Param()) As Uri
        Dim builder As New UriBuilder(uri)
        Dim items As New List(Of String)
        For Each p In parameters
            ' Parameters whose value is Nothing are left out entirely, so optional ones can be
            ' passed as Nothing. Names are used unencoded.
            If p.Value IsNot Nothing Then
                items.Add(p.Name & "=" & WebUtility.UrlEncode(p.Value))
            End If
        Next
        ' Any query already on the uri is replaced, not extended.
        builder.Query = String.Join("&", items)
        Return builder.Uri
    End Function

    Protected Shared Function GetUriParameters(uri As Uri) As Dictionary(Of String, String)
        Dim res As New Dictionary(Of String, String)
        ' Uri.Query excludes the fragment, so parameters after '#' are not read.
        Dim query = uri.Query
        If query.StartsWith("?") Then
            query = query.Substring(1)
        End If
        For Each item In query.Split({"&"c}, StringSplitOptions.RemoveEmptyEntries)
            ' The split is made at the first '=' only, so values containing '=' stay whole.
            ' Keys are not decoded, and a later duplicate key replaces an earlier one.
            Dim keyValue = item.Split({"="c}, 2)
            If keyValue.Length = 2 Then
                res(keyValue(0)) = WebUtility.UrlDecode(keyValue(1))
            Else
                ' A bare key with no '=' maps to an empty string, not Nothing.
                res(keyValue(0)) = String.Empty
            End If
        Next
        Return res
    End Function

#End Region

End Class
