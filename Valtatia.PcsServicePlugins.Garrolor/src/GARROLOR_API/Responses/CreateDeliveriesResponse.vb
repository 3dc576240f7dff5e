Imports Newtonsoft.Json

Namespace GARROLOR_API.Responses
    ''' <summary>
    ''' A box echoed back by the service. The sizes are Double here, so fractional values such as
    ''' 2.5 read without error.
    ''' </summary>
    Public Class GarrolorApiErrorBox

        <JsonProperty("barcode")>
        Public Property Barcode As String '": "1234567890",
        <JsonProperty("lengthCM")>
        Public Property LengthCM As Double '": 50,
        <JsonProperty("widthCM")>
        Public Property WidthCM As Double '": 50,
        <JsonProperty("heightCM")>
        Public Property HeightCM As Double '": 50,
        <JsonProperty("weightKG")>
        Public Property WeightKG As Double  ': 3
    End Class
    Public Class GarrolorApiErrorValidationError
        <JsonProperty("code")>
        Public Property Code As String
        <JsonProperty("type")>
        Public Property Type As String
        <JsonProperty("displayMessage")>
        Public Property DisplayMessage As String
        <JsonProperty("developerMessage")>
        Public Property DeveloperMessage As String
        <JsonProperty("reference")>
        Public Property Reference As String
        <JsonProperty("fieldReference")>
        Public Property FieldReference As String
        ''' <summary>
        ''' Nullable because nested errors can carry "position": null. Newtonsoft throws when it
        ''' reads null into a plain Integer.
        ''' </summary>
        <JsonProperty("position")>
        Public Property Position As Integer?
        <JsonProperty("itemReference")>
        Public Property ItemReference As String
    End Class
    Public Class GarrolorApiErrorDelivery
        '{ 
        '"code": "address_state_missing",
        '"type": "missing",
        '"displayMessage": "Please add a state value to the address.",
        '"reference": "1",
        '"position": 0,
        '"errors": []
        '}
        <JsonProperty("code")>
        Public Property Code As String
        <JsonProperty("type")>
        Public Property Type As String
        <JsonProperty("displayMessage")>
        Public Property DisplayMessage As String
        <JsonProperty("reference")>
        Public Property Reference As String
        ''' <summary>
        ''' In the sample this counts from 0 in request order: reference "1" sits at position 0. A
        ''' missing key or a null value also reads as 0.
        ''' </summary>
        <JsonProperty("position", NullValueHandling:=NullValueHandling.Ignore)>
        Public Property Position As Integer
        ''' <summary>
        ''' Empty when the service sends an empty array. It stays Nothing when the key is absent, as
        ''' in the last sample entry, so check it before looping.
        ''' </summary>
        <JsonProperty("errors")>
        Public Property ApiValidationErrors As List(Of GarrolorApiErrorValidationError)
    End Class
    ''' <summary>
    ''' The date stays text because the sample is day-first, 19-04-2023, unlike the request's
    ''' yyyy-MM-dd.
    ''' </summary>
    Public Class GarrolorRequestDelivery
        '{
        '"deliveryDate": "19-04-2023",
        '"deliveryIdentifier": "20230419-000001",
        '"customerBusinessName": "C-1 Name",
        '"addressLocality": "Footscray",
        '"addressState": "VIC",
        '"addressPostcode": "3011",
        '"addressCountryAbbr": "AU",
        '"boxes": [
        '    {
        '        "barcode": "1234567890",
        '        "lengthCM": 50,
        '        "widthCM": 50,
        '        "heightCM": 50,
        '        "weightKG": 3
        '    }'
        '}
        <JsonProperty("deliveryDate")>
        Public Property DeliveryDate As String '': "19-04-2023",
        <JsonProperty("deliveryIdentifier")>
        Public Property DeliveryIdentifier As String '': "20230419-000001",
        <JsonProperty("customerBusinessName")>
        Public Property CustomerBusinessName As String '": "C-1 Name",
        <JsonProperty("addressLine1")>
        Public Property AddressLine1 As String
        <JsonProperty("addressLocality")>
        Public Property AddressLocality As String '": "Footscray",
        <JsonProperty("addressState")>
        Public Property AddressState As String '": "VIC",
        ''' <summary>
        ''' A String here, while the request sends an Integer. Newtonsoft reads either a JSON number
        ''' or a quoted value into it.
        ''' </summary>
        <JsonProperty("addressPostcode")>
        Public Property AddressPostcode As String '": "3011",
        <JsonProperty("addressCountryAbbr")>
        Public Property AddressCountryAbbr As String '": "AU",
        <JsonProperty("boxes")>
        Public Property Boxes As List(Of GarrolorApiErrorBox)
    End Class
    Public Class GarrolorCreateDeliveriesResponse
        '"erroredDeliveries":[
        '{"code":"address_state_missing","type":"missing","displayMessage":"Please add a state value to the address.","reference":"1","position":0,"errors":[]},
        '{"code":"address_locality_missing","type":"missing","displayMessage":"Please add a locality value to the address.","reference":"2","position":1,"errors":[]},
        '{"code":"address_postcode_missing","type":"missing","displayMessage":"Please add a postcode value to the address.","reference":"3","position":2,"errors":[]},
        '{"code":"address_line1_missing","type":"missing","displayMessage":"Please add address line 1 value to the address.","reference":"4","position":3,"errors":[]},
        '{"code":"address_line1_missing","type":"missing","displayMessage":"Please add address line 1 value to the address.","reference":"5","position":4,"errors":[{"code":"error","type":"error","displayMessage":"message","developerMessage":null,"reference":null,"fieldReference":null,"position":null,"itemReference":null}]},
        '{"code":"address_countryAbbr_missing","type":"validation","displayMessage":"Please add a valid value for the addressCountryAbbr field.","developerMessage":null,"reference":null,"fieldReference":null,"position":null,"itemReference":null}],
        '"isValidate":true,
        '"importedDeliveryCount":2,
        '"importedDeliveries":[
        '{"id":1,"externalDeliveryId":239,"clientDeliveryIdentifier":"def","geocodeStatus":true},
        '{"id":2,"externalDeliveryId":240,"clientDeliveryIdentifier":"abmc","geocodeStatus":true}
        ']
        '}
        <JsonProperty("erroredDeliveries")>
        Public Property ErroredDeliveries As List(Of GarrolorApiErrorDelivery)
        <JsonProperty("isValidate")>
        Public Property IsValidate As Boolean
        ''' <summary>
        ''' Sent apart from the list. In the sample it is 2, matching the two importedDeliveries
        ''' entries.
        ''' </summary>
        <JsonProperty("importedDeliveryCount")>
        Public Property ImportedDeliveryCount As Integer
        ''' <summary>
        ''' Like the other lists, this is Nothing when its key is missing. The sample shows that for
        ''' validatedDeliveries.
        ''' </summary>
        <JsonProperty("importedDeliveries")>
        Public Property ImportedDeliveries As List(Of GarrolorImportedDelivery)
        <JsonProperty("validatedDeliveries")>
        Public Property ValidatedDeliveries As List(Of GarrolorApiValidatedDelivery)
    End Class
    Public Class GarrolorImportedDelivery
        ''' <summary>
        ''' Both ids are Integer, so Newtonsoft throws on a value beyond the Int32 range. In the
        ''' sample, id 1 maps to externalDeliveryId 239.
        ''' </summary>
        <JsonProperty("id")>
        Public Property Id As Integer
        <JsonProperty("externalDeliveryId")>
        Public Property ExternalDeliveryId As Integer
        <JsonProperty("clientDeliveryIdentifier")>
        Public Property ClientDeliveryIdentifier As String
        ''' <summary>
        ''' Absent from the sample entries, so it reads as Nothing unless the service sends it.
        ''' </summary>
        <JsonProperty("trackingUrl")>
        Public Property TrackingUrl As String
        ''' <summary>
        ''' False when the key is missing.
        ''' </summary>
        <JsonProperty("geocodeStatus")>
        Public Property GeocodeStatus As Boolean
    End Class
End Namespace
