' Holds one order's header fields and its line items as public fields, with strings starting empty
' rather than Nothing.
Namespace SMSWinForm.Models
Public Class EDIFileImportingOrder
    Public OrderNumber As String = ""
    ''' <summary>
    ''' Dates have no initializer, so they start at DateTime.MinValue until assigned.
    ''' </summary>
    Public OrderDate As DateTime
    Public OrderNotes As String = ""
    Public CompanyCode As String = ""
    Public CompanyName As String = ""
    Public VendorNo As String = ""
    Public VendorName As String = ""
    Public ProcessingDate As DateTime
    Public DeliveryDate As DateTime
    Public DeliveryInstructions As String = ""
    ''' <summary>
    ''' Each order gets its own new, empty list.
    ''' </summary>
    Public OrderDetails As New List(Of EDIFileImportingOrderDetail)
    ''' <summary>
    ''' Nothing here sums the details into this value, so it stays 0 until set.
    ''' </summary>
    Public TotalValue As Decimal = 0
End Class

Public Class EDIFileImportingOrderDetail
    Public LineNo As Integer = 0
    Public ItemCode As String = ""
    Public ItemDescription As String = ""
    Public CustomerCodeCode As String = ""
    Public Price As Decimal = 0
    Public Quantity As Decimal = 0
    Public Weight As Decimal = 0
    Public UOM As String = ""
    Public Notes As String = ""
End Class

End Namespace
