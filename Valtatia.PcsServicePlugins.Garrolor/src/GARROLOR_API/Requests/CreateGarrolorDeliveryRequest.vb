Imports Newtonsoft.Json

Namespace GARROLOR_API.Requests

    ''' <summary>
    '''     {
    '''"shouldImportAnyValidDelivery": true,
    '''"shouldCreateShortUrlsDuringImport": true,
    '''"isDraft": false,
    '''"deliveries": [
    '''{
    '''"deliveryIdentifier": "1",
    '''"deliveryDate": "2024-10-4",
    '''"customerIdentifier": "C-1",
    '''"customerBusinessName": "C-1 Name",
    '''"deliveryNotes": "Please put it at the staff room on the 2nd floor",
    '''"addressLine2": "Building C",
    '''"addressLocality": "Footscray",
    '''"addressState": "VIC",
    '''"addressPostcode": "3011",
    '''"addressCountryAbbr": "AU",
    '''"deliveryWindow": "",
    '''"type": "region",
    '''"service": "standard",
    '''"boxes": [
    '''{
    '''"barcode": "1234567890",
    '''"weightKG": "3",
    '''"lengthCM": "50",
    '''"heightCM": "50",
    '''"widthCM": "50",
    '''"type": "PARCEL",
    '''"lineItems": [
    '''{
    '''"sku": "PBP2",
    '''"barcode": "1234567890",
    '''"name": "Steel Plates",
    '''"quantity": "2",
    '''"customField1": "Additional Info"
    '''}
    ''']
    '''}
    ''']
    '''}
    '''    ]
    '''}
    ''' </summary>
    Public Class CreateGarrolorDeliveryRequest
        ''' <summary>
        ''' All three flags default to False, so each option stays off unless the caller sets it.
        ''' </summary>
        <JsonProperty("shouldImportAnyValidDelivery")>
        Public Property ShouldImportAnyValidDelivery As Boolean
        <JsonProperty("shouldCreateShortUrlsDuringImport")>
        Public Property ShouldCreateShortUrlsDuringImport As Boolean
        <JsonProperty("isDraft")>
        Public Property IsDraft As Boolean
        ''' <summary>
        ''' The list is created with the request, so deliveries can be added without a Nothing
        ''' check. A request with no deliveries is sent as an empty array.
        ''' </summary>
        <JsonProperty("deliveries")>
        Public Property Deliveries As New List(Of GarrolorDelivery)
    End Class
End Namespace
