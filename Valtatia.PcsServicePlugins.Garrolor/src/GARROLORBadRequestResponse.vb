''' <summary>
''' Holds the JSON "errors" array as a list of GARROLORBadRequest entries.
''' </summary>
Public Class GARROLORBadRequestResponse

    <Newtonsoft.Json.JsonProperty("errors")>
    Public Property Errors As Global.System.Collections.Generic.List(Of Global.Valtatia.PcsServicePlugins.Garrolor.GARROLORBadRequest)

End Class
