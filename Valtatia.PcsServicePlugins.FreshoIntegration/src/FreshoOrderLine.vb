' Maps one order line in XML to typed properties through XmlSerializer, using the same order_line
' root name as the invoice line class and adding line number, discount and product group elements.
Imports System.Xml.Serialization

<XmlRoot("order_line")>
Public Class FreshoOrderLine

    ''' <summary>
    ''' Nullable, so a line without a line element keeps Nothing instead of reading as zero.
    ''' </summary>
    <XmlElement("line")>
    Public Property LineNum As Integer?

    <XmlElement("product_code")>
    Public Property ProductCode As String

    <XmlElement("unit_of_order")>
    Public Property UnitOfOrder As String

    <XmlElement("unit")>
    Public Property Unit As String

    <XmlElement("quantity")>
    Public Property Quantity As Decimal

    ''' <summary>
    ''' Unlike the invoice line, the amounts other than Quantity are nullable, so an absent price,
    ''' discount, total, tax or cost can be told apart from zero.
    ''' </summary>
    <XmlElement("unit_price")>
    Public Property UnitPrice As Decimal?

    <XmlElement("discount_percentage")>
    Public Property DiscountPercentage As Decimal?

    <XmlElement("discounted_line_total")>
    Public Property DiscountedLineTotal As Decimal?

    <XmlElement("tax")>
    Public Property Tax As Decimal?

    <XmlElement("supplier_notes")>
    Public Property SupplierNotes As String

    <XmlElement("customer_notes")>
    Public Property CustomerNotes As String

    <XmlElement("product_name")>
    Public Property ProductName As String

    <XmlElement("cost")>
    Public Property Cost As Decimal?

    <XmlElement("product_group")>
    Public Property ProductGroup As String
End Class
