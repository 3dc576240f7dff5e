' Field-only data classes for an order. Order owns a list of OrderLine and one OrderDelivery,
' while EDIOrderTemplate owns a list of EDIOrderDetailTemplate entries. No member here copies data
' between the two shapes or computes a value, so callers fill and read every field. Order keeps
' its dates as strings, whereas EDIOrderTemplate uses Date fields, so moving data between them
' needs a conversion.
Namespace SMSWinForm.Models

  Public Class Order

    Public OrderID As String = ""
    Public ExternalOrderID As String = ""
    Public OrderNumber As String = ""
    ''' <summary>
    ''' These dates are held as text, so any format check or parsing happens wherever they are read.
    ''' </summary>
    Public OrderDate As String = ""
    Public OrderCheckoutDate As String = ""
    Public OrderDeliveryDate As String = ""
    Public OrderNotes As String = ""
    Public OrderInstructions As String = ""
    Public OrderInactive As Boolean = False

    Public CompanyCode As String = ""
    Public CompanyName As String = ""
    Public CompanyAccountName As String = ""

    Public VendorNo As String = ""
    Public VendorName As String = ""

    ''' <summary>
    ''' With no initializer this starts at 0D, like any Decimal field.
    ''' </summary>
    Public CompanyDiscountPercentage As Decimal

    Public DeliveryAddress As String = ""
    Public OrderSource As String = ""
    Public OrderCreatedSource As String = ""
    Public CreditNote As String = ""
    Public InvoiceNo As String = ""
    Public OrdersLocationID As Int64 = 0

    ''' <summary>
    ''' Both this and OrderDelivery start as Nothing, so callers must assign them before use, unlike
    ''' EDIOrderTemplate.OrderDetails, which is created with the object.
    ''' </summary>
    Public OrderLines As List(Of OrderLine)

    Public OrderDelivery As OrderDelivery

  End Class

  Public Class OrderLine

    ''' <summary>
    ''' This is nullable, so an unnumbered line reads as Nothing rather than 0, unlike LineNo in
    ''' EDIOrderDetailTemplate.
    ''' </summary>
    Public Line As Integer?
    Public ItemID As String = ""
    Public ItemCode As String = ""
    Public ItemDescription As String = ""
    Public CustomerCodeCode As String = ""
    Public Quantity As Decimal = 0D
    Public Weight As Decimal = 0D
    Public PriceExGST As Decimal = 0D
    Public PickedWeight As Decimal = 0D
    Public PickedQuantity As Decimal = 0D
    Public IsPicked As Boolean = False
    Public UOM As String = ""
    Public PriceChangeReason As String = ""
    Public Notes As String = ""
    Public OrderCreatedSource As String = ""

  End Class


  Public Class OrderDelivery

    ''' <summary>
    ''' No code links this to the parent Order's OrderID, so callers must keep the two values equal.
    ''' </summary>
    Public OrderID As String = ""
    Public OrderDeliveryCompanyName As String = ""
    Public OrderDeliveryAddress1 As String = ""
    Public OrderDeliveryAddress2 As String = ""
    Public OrderDeliveryCity As String = ""
    Public OrderDeliveryState As String = ""
    Public OrderDeliveryPostcode As String = ""

  End Class

  Public Class EDIOrderTemplate

    Public OrderNumber As String = ""
    ''' <summary>
    ''' These Date fields have no initializers, so they hold the default Date until set.
    ''' </summary>
    Public OrderDate As Date
    Public OrderNotes As String = ""
    Public ExternalOrderID As String = ""
    Public CompanyCode As String = ""
    Public CompanyName As String = ""
    Public CompanyAccountName As String = ""
    Public VendorNo As String = ""
    Public VendorName As String = ""

    Public ProcessingDate As Date
    Public DeliveryDate As Date
    Public DeliveryInstructions As String = ""

    Public OrderDetails As New List(Of EDIOrderDetailTemplate)

    ''' <summary>
    ''' No code sums OrderDetails, so this stays 0D until a caller assigns it.
    ''' </summary>
    Public TotalValue As Decimal = 0D

  End Class

  Public Class EDIOrderDetailTemplate

    Public LineNo As Integer = 0

    Public ItemCode As String = ""
    Public ItemDescription As String = ""

    Public CustomerCodeCode As String = ""
    Public PriceExGST As Decimal = 0D

    Public Quantity As Decimal = 0D
    Public Weight As Decimal = 0D
    Public PickedWeight As Decimal = 0D
    ''' <summary>
    ''' The picked amounts sit beside the ordered Quantity and Weight, so a single detail carries
    ''' both the ordered and the picked figures.
    ''' </summary>
    Public PickedQuantity As Decimal = 0D

    Public UOM As String = ""

    Public PriceChangeReason As String = ""
    Public Notes As String = ""

  End Class

End Namespace
