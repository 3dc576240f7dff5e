' Plain data holders for an order and its lines in the Crown JSON shape, with string fields
' defaulting to empty text so unset values are never Nothing. The names Order and OrderLine also
' exist in SMSWinForm.Models, so code importing both namespaces must qualify them.
Namespace SMSWinForm.Models.Json.Crown
  Public Class Order

    Public OrderNumber As String = ""
    Public VendorNumber As String = ""
    Public VendorName As String = ""
    Public VenueNumber As String = ""
    Public VenueName As String = ""

    Public DeliveryName As String = ""
    Public DeliveryStreet As String = ""
    Public DeliverySuburb As String = ""
    Public DeliveryState As String = ""
    Public DeliveryPostcode As String = ""

    ''' <summary>
    ''' This has no initializer, so it is Nothing until a list is assigned, and lines can only be
    ''' added after that.
    ''' </summary>
    Public OrderLines As List(Of OrderLine)

  End Class

  Public Class OrderLine

    Public Line As Integer = 0
    ''' <summary>
    ''' With no initializer this holds the default Date (midnight, 1 January of year 1) until it is
    ''' set.
    ''' </summary>
    Public DueDate As DateTime
    Public ArticleNumber As String = ""
    Public ArticleDescription As String = ""
    Public Quantity As Decimal = 0
    Public UOM As String = ""
    Public VendorArticleNumber As String = ""

  End Class

End Namespace
