' Newtonsoft.Json maps these classes to the nested payload the request class sends: each delivery
' carries its boxes, and each box carries its line items. The JsonProperty names set the
' camel-case keys, and no other logic runs.
Imports Newtonsoft.Json

Namespace GARROLOR_API.Requests
    Public Class GarrolorLineItem
        <JsonProperty("sku")>
        Public Property Sku As String
        <JsonProperty("barcode")>
        Public Property Barcode As String
        <JsonProperty("name")>
        Public Property Name As String
        ''' <summary>
        ''' Quantity is an Integer, so it serializes as a JSON number, not the quoted string shown
        ''' in the request sample.
        ''' </summary>
        <JsonProperty("quantity")>
        Public Property Quantity As Integer
        <JsonProperty("customField1")>
        Public Property CustomField1 As String
    End Class
    Public Class GarrolorBox
        <JsonProperty("barcode")>
        Public Property Barcode As String
        ''' <summary>
        ''' All four box measures are Integers, so only whole kilograms and centimetres can be sent,
        ''' e.g. 3 rather than 2.5.
        ''' </summary>
        <JsonProperty("weightKG")>
        Public Property WeightKG As Integer
        <JsonProperty("lengthCM")>
        Public Property LengthCM As Integer
        <JsonProperty("heightCM")>
        Public Property HeightCM As Integer
        <JsonProperty("widthCM")>
        Public Property WidthCM As Integer
        <JsonProperty("type")>
        Public Property Type As String
        ''' <summary>
        ''' This list has no initializer, so it stays Nothing until assigned and is written as
        ''' "lineItems": null under default settings.
        ''' </summary>
        <JsonProperty("lineItems")>
        Public Property GarrolorLineItems As List(Of GarrolorLineItem)
    End Class
    Public Class GarrolorDelivery
        <JsonProperty("deliveryIdentifier")>
        Public Property DeliveryIdentifier As String
        ''' <summary>
        ''' DeliveryDate is a public field, not a property; Newtonsoft still serializes it under
        ''' this attribute's name.
        ''' </summary>
        <JsonProperty("deliveryDate")>
        Public DeliveryDate As String '"yyyy-MM-dd",
        <JsonProperty("customerIdentifier")>
        Public Property CustomerIdentifier As String
        <JsonProperty("customerBusinessName")>
        Public Property CustomerBusinessName As String
        ''' <summary>
        ''' Unset customer strings are written as JSON null.
        ''' </summary>
        <JsonProperty("customerFullName")>
        Public Property CustomerFullName As String
        <JsonProperty("customerEmail")>
        Public Property CustomerEmail As String
        <JsonProperty("customerPhone")>
        Public Property CustomerPhone As String
        <JsonProperty("deliveryNotes")>
        Public Property DeliveryNotes As String
        <JsonProperty("addressLine1")>
        Public Property AddressLine1 As String
        <JsonProperty("addressLine2")>
        Public Property AddressLine2 As String
        <JsonProperty("addressLocality")>
        Public Property AddressLocality As String
        <JsonProperty("addressState")>
        Public Property AddressState As String
        ''' <summary>
        ''' Written as a JSON string, so a postcode's leading zero is kept.
        ''' </summary>
        <JsonProperty("addressPostcode")>
        Public Property AddressPostcode As String
        <JsonProperty("addressCountryAbbr")>
        Public Property AddressCountryAbbr As String
        <JsonProperty("deliveryWindow")>
        Public Property DeliveryWindow As String
        <JsonProperty("type")>
        Public Property Type As String
        <JsonProperty("service")>
        Public Property Service As String
        ''' <summary>
        ''' Like the box's line-item list, this starts as Nothing and must be assigned before boxes
        ''' can be added.
        ''' </summary>
        <JsonProperty("boxes")>
        Public Property GarrolorBoxes As List(Of GarrolorBox)
    End Class
End Namespace
