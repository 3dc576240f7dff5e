''' <summary>
''' One entry of the errors list in GARROLORBadRequestResponse, with separate display and developer
''' texts.
''' </summary>
Public Class GARROLORBadRequest

    <Newtonsoft.Json.JsonProperty("code")>
    Public Property Code As String

    <Newtonsoft.Json.JsonProperty("type")>
    Public Property Type As String

    <Newtonsoft.Json.JsonProperty("displayMessage")>
    Public Property DisplayMessage As String

    <Newtonsoft.Json.JsonProperty("developerMessage")>
    Public Property DeveloperMessage As String

End Class
