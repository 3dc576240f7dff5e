' Wraps one shared HttpClient around the REST API described by a SalesForceAPIConfiguration. It
' sends customers and products as JSON PUTs and reads the orders and customers changed since a
' given time. ConnectToSalesForce has to run before the data calls, because it is what puts the
' bearer token on the client's default headers. Tokens come from a SalesForceOAuthKeyService built
' over the tokens file. A new password-grant request is made only when that service holds no
' response or a re-login is asked for.
Imports System.Net
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports Valtatia.Plugins.SalesForce.Model
Imports System.Text
Imports Valtatia.Plugins.SalesForce.OAuth2
Imports Newtonsoft.Json

Namespace SalesForce
Public Class SalesForceWrapper
    Private m_strTokensFile As String = ""
    Private m_hcClient As HttpClient
    Private m_acConfig As SalesForceAPIConfiguration
    Private m_oAuthKeyService As SalesForceOAuthKeyService
    Public Sub New(objAPIConfig As SalesForceAPIConfiguration, Optional strTokenFile As String = "SalesForceOAuth20Tokens.json")
        Dim strURL = objAPIConfig.APIURL
        m_strTokensFile = strTokenFile
        m_acConfig = objAPIConfig

        m_hcClient = New HttpClient()
        ' The trailing slash makes relative paths such as "customers/" resolve beneath the API
        ' URL's last segment instead of replacing it.
        If Not strURL.EndsWith("/") Then
            strURL += "/"
        End If
        m_hcClient.BaseAddress = New Uri(strURL)
    End Sub

    Public Async Function ImportCustomers(objCustomers As Model.Customers, Optional intRetry As Integer = 5) As Task(Of String)
        Dim strRequestURL As String = "customers/"
        Return Await PutData(strRequestURL, objCustomers, intRetry)
    End Function
    Public Async Function ImportProducts(objProducts As Model.Products, Optional intRetry As Integer = 5) As Task(Of String)
        Dim strRequestURL As String = "products/"
        Return Await PutData(strRequestURL, objProducts, intRetry)
    End Function
    Public Async Function GetOrders(dtFrom As Date) As Task(Of List(Of Model.Order))
        Dim lstOrders As New List(Of Model.Order)
        ' The start time is converted to UTC and formatted with the invariant culture and zero
        ' milliseconds, so a local 14:30 at UTC+2 gives a path ending in "T12:30:00.000Z".
        Dim strRequestURL As String = "orders/" & dtFrom.ToUniversalTime.ToString("yyyy-MM-ddTHH:mm:ss.000Z", Globalization.CultureInfo.InvariantCulture)
        Dim strResult = Await GetData(strRequestURL)
        ' A body containing "no result" in any letter case means nothing matched, so the empty
        ' list is returned instead of parsing that text as JSON.
        If Not strResult.ToUpper.Contains("NO RESULT") Then
            lstOrders = JsonConvert.DeserializeObject(Of List(Of Model.Order))(strResult)
        End If
        Return lstOrders
    End Function
    Private Async Function GetAccessToken() As Task(Of OAuth2.SalesForceOAuthTokens)
        Dim strRequestURL As String = $"{m_acConfig.TokenURL}?client_id={m_acConfig.ClientId}&client_secret={m_acConfig.ClientSecret}&redirect_uri={m_acConfig.RedirectUrl}"
        Dim lstParams As New List(Of KeyValuePair(Of String, String))
        lstParams.Add(New KeyValuePair(Of String, String)("grant_type", "password"))
        lstParams.Add(New KeyValuePair(Of String, String)("username", m_acConfig.Username))
        ' The password sent is the account password followed directly by the password token, with
        ' nothing between them.
        lstParams.Add(New KeyValuePair(Of String, String)("password", m_acConfig.Password & m_acConfig.PasswordToken))
        Dim formbody As FormUrlEncodedContent = New FormUrlEncodedContent(lstParams)
        ' Pass in a request body and append it to query string.
        Dim httpResponse As HttpResponseMessage = Await m_hcClient.PostAsync(strRequestURL, formbody)
        Dim strResult As String = Await httpResponse.Content.ReadAsStringAsync
        ' A failed token request throws, with the server's response body as the exception message.
        If Not httpResponse.IsSuccessStatusCode Then
            Throw New HttpRequestException(strResult)
        End If

        Dim objKey As OAuth2.SalesForceOAuthTokens = JsonConvert.DeserializeObject(Of OAuth2.SalesForceOAuthTokens)(strResult)
        Return objKey
    End Function
    Private Async Function GetData(strRequestURL As String) As Task(Of String)
        Dim httpResponse As HttpResponseMessage = Await m_hcClient.GetAsync(strRequestURL)
        Dim strResult As String = Await httpResponse.Content.ReadAsStringAsync
        Return strResult
    End Function
    Private Async Function PutData(strRequestURL As String, obj As Object, Optional intRetry As Integer = 3) As Task(Of String)
        Dim strResult As String = ""
        Dim strBody = JsonConvert.SerializeObject(obj)
        Dim httpContent As HttpContent = New StringContent(strBody, Encoding.UTF8, "application/json")

        Dim httpResponse As HttpResponseMessage = Await m_hcClient.PutAsync(strRequestURL, httpContent)
        ' Callers get "OK" on success. On failure they get the response body, or an empty string
        ' when there is no content, so they must compare the result with "OK" rather than wait for
        ' an exception.
        If Not httpResponse.IsSuccessStatusCode Then
            If Not httpResponse.Content Is Nothing Then
                strResult = Await httpResponse.Content.ReadAsStringAsync
            End If
        Else
            strResult = "OK"
        End If
        Return strResult
    End Function

    Public Async Function ConnectToSalesForce(blnReLogin As Boolean) As Task(Of Boolean)
        'A. Create new OAuth2 Client
        Try
            m_oAuthKeyService = New SalesForceOAuthKeyService(m_strTokensFile)
            ' A response already loaded from the tokens file is reused unless it is missing or
            ' blnReLogin forces a new token request.
            If m_oAuthKeyService.OAuthResponse Is Nothing Or blnReLogin Then
                With m_oAuthKeyService
                    .OAuthResponse = Await GetAccessToken()
                End With
            End If

            ' Any earlier Authorization header is removed first, so calling this method again
            ' replaces the bearer token instead of adding a second value.
            m_hcClient.DefaultRequestHeaders.Remove("Authorization")
            m_hcClient.DefaultRequestHeaders.Add("Authorization", "Bearer " & m_oAuthKeyService.OAuthResponse.AccessToken)
            Return True
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    Public Async Function GetCustomers(dtFrom As Date) As Task(Of List(Of Model.Customer))
        Dim lstOrders As New List(Of Model.Customer)
        Dim strRequestURL As String = "customers/" & dtFrom.ToUniversalTime.ToString("yyyy-MM-ddTHH:mm:ss.000Z", Globalization.CultureInfo.InvariantCulture)
        Dim strResult = Await GetData(strRequestURL)
        ' This works like GetOrders: a "no result" body yields an empty customer list, and any
        ' other body is parsed as a JSON array of customers.
        If Not strResult.ToUpper.Contains("NO RESULT") Then
            lstOrders = JsonConvert.DeserializeObject(Of List(Of Model.Customer))(strResult)
        End If
        Return lstOrders
    End Function
End Class
End Namespace
