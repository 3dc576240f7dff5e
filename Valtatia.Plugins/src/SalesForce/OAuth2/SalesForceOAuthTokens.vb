' Holds the OAuth token response. JsonProperty attributes map the snake_case JSON keys to these
' properties when the key service reads or writes its token file.
Imports Newtonsoft.Json

Namespace SalesForce.OAuth2
    Public Class SalesForceOAuthTokens
        <JsonProperty("access_token")>
        Public Property AccessToken() As String
        <JsonProperty("instance_url")>
        Public Property InstanceUrl() As String
        <JsonProperty("id")>
        Public Property ID() As String
        <JsonProperty("token_type")>
        Public Property TokenType() As String
        ''' <summary>
        ''' Kept as the raw string; nothing here parses it into a time.
        ''' </summary>
        <JsonProperty("issued_at")>
        Public Property IssuedAt() As String
        <JsonProperty("signature")>
        Public Property Signature() As String
    End Class
End Namespace
