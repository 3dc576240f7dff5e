' Plain data holders for one purchase order and its lines. The EDI import helper fills them and
' passes them to the purchase order importer.
Imports System.Collections.Generic
Namespace PlantControlSystem.Models
Public Class PurchaseOrder
    Public Property OrderNumber As String = ""
    Public Property OrderInvoiceNumber As String = ""
    Public Property SupplierCode As String = ""
    Public Property OrderDate As Date = DateTime.Now
    Public Property OrderRequiredDate As Date = DateTime.Now
    Public Property OrderReceivedDate As Date? = Nothing
    Public Property OrderBillTo As String = ""
    Public Property OrderShipTo As String = ""
    ''' <summary>
    ''' Starts as Nothing. The importer assigns a new list when it reads an order's first line, so
    ''' lines can only be added after that.
    ''' </summary>
    Public Property OrderLines As List(Of PurchaseOrderLine)
End Class

Public Class PurchaseOrderLine
    Public Property LineNo As Integer = 0
    Public Property ProductCode As String = ""
    Public Property ProductDescription As String = ""
    Public Property PriceExGST As Decimal = 0
    Public Property Quantity As Decimal = 0
    Public Property UOM As String = ""
    Public Property Notes As String = ""
End Class
End Namespace
