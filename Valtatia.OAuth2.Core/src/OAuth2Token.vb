Imports Newtonsoft.Json

Public Class OAuth2Token
    ''' <summary>
    ''' The access token
    ''' </summary>
    <JsonProperty("access_token")>
    Public Property AccessToken As String

    ''' <summary>
    ''' The refresh token
    ''' </summary>
    <JsonProperty("refresh_token")>
    Public Property RefreshToken As String

    ''' <summary>
    ''' A signed JSON web token that contains user information
    ''' </summary>
    <JsonProperty("id_token")>
    Public Property IdentityToken As String

    ''' <summary>
    ''' The type of the access token
    ''' </summary>
    <JsonProperty("token_type")>
    Public Property TokenType As String

    ''' <summary>
    ''' The time at which the access token expires
    ''' </summary>
    <JsonProperty("expiry_utc")>
    Public Property ExpiryUtc As DateTime?

    ''' <summary>
    ''' Returns true when the token is about to expire
    ''' </summary>
    <JsonIgnore>
    Public ReadOnly Property IsExpiring As Boolean
        Get
            Return ExpiryUtc.HasValue AndAlso (ExpiryUtc.Value - Date.UtcNow).TotalMinutes < 1
        End Get
    End Property

    Public Shared Function Deserialize(strJson As String) As OAuth2Token
        Return JsonConvert.DeserializeObject(Of OAuth2Token)(strJson)
    End Function

    Public Function Serialize() As String
        Return JsonConvert.SerializeObject(Me)
    End Function
End Class
