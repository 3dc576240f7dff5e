Imports System.Text
Imports Newtonsoft.Json.Linq

''' <summary>
''' Reads the claims of a JSON web token (header.payload.signature, Base64Url). The signature is not
''' checked: the token came straight from the token endpoint.
''' </summary>
Public NotInheritable Class JwtParser

    Private Sub New()
    End Sub

    ''' <summary>
    ''' The claim's value as text, or Nothing when the token is empty, malformed or lacks the claim.
    ''' </summary>
    Public Shared Function GetClaimField(jwt As String, field As String) As String
        Dim parts = If(jwt, String.Empty).Split("."c)
        If parts.Length < 2 Then
            Return Nothing
        End If
        Try
            Dim payload = parts(1).Replace("-", "+").Replace("_", "/")
            payload &= New String("="c, (4 - payload.Length Mod 4) Mod 4)
            Return JObject.Parse(Encoding.UTF8.GetString(Convert.FromBase64String(payload))).Value(Of String)(field)
        Catch ex As Exception When TypeOf ex Is FormatException OrElse TypeOf ex Is Newtonsoft.Json.JsonException
            Return Nothing
        End Try
    End Function
End Class
