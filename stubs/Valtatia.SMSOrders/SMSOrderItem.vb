' Stand-in for Valtatia.SMSOrders.Data.SMSOrderItem (maker's library, not available): one line of an SMS order.
Namespace Data
    Public Class SMSOrderItem
        Public Property ProductCode As String
        Public Property ProductDescription As String
        Public Property ItemType As String
        Public Property ItemNotes As String
        Public Property Qty As Decimal
        Public Property SuppliedQuantity As Decimal?
        Public Property PriceExTax As Decimal
        Public Property Taxable As Boolean?
        Public Property LineTotalExTax As Decimal?
        Public Property LineTotalTax As Decimal?
        Public Property LineTotalIncTax As Decimal?
        Public Property ProductID As Integer
        Public Property ExternalOrderLineID As String
        Public Property HasBeenPicked As Boolean
        Public Property PickedCount As Integer
        Public Property PickedWeight As Decimal
        ''' <summary>Decimal places the unit price is rounded to; 0 leaves it as it is.</summary>
        Public Property AccuracyDigits As Integer
        ''' <summary>Stored with the order line as its metadata XML.</summary>
        Public Property MetaData As XDocument
    End Class
End Namespace
