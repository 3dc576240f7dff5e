' Binds the JSON reply to a delivery validation request into five Boolean flags, a nested
' "requestDelivery" object and an "error" object. Flags whose keys are absent from the reply stay
' False, and the two nested objects stay Nothing.
Namespace GARROLOR_API.Responses

    Public Class GarrolorApiValidatedDelivery

#Region " Private Members "
        <Newtonsoft.Json.JsonProperty("isNewDelivery")>
        Public Property IsNewDelivery As Boolean

        <Newtonsoft.Json.JsonProperty("isNewAddress")>
        Public Property IsNewAddress As Boolean

        <Newtonsoft.Json.JsonProperty("isServiceable")>
        Public Property IsServiceable As Boolean

        <Newtonsoft.Json.JsonProperty("isServiceableOnDeliveryDate")>
        Public Property IsServiceableOnDeliveryDate As Boolean

        <Newtonsoft.Json.JsonProperty("isInvalidGeocode")>
        Public Property IsInvalidGeocode As Boolean

        <Newtonsoft.Json.JsonProperty("requestDelivery")>
        Public Property RequestDelivery As GarrolorRequestDelivery

        ''' <summary>
        ''' The JSON key "error" maps to a property named ApiErrorDelivery, so search by the JSON
        ''' name when tracing where it is read.
        ''' </summary>
        <Newtonsoft.Json.JsonProperty("error")>
        Public Property ApiErrorDelivery As GarrolorApiErrorDelivery
#End Region

    End Class


End Namespace
