' Maps one invoice line in XML to typed properties through XmlSerializer, with each property bound
' to a fixed element name under an order_line root.
Imports System.Xml.Serialization

<XmlRoot("order_line")>
Public Class FreshoInvoiceLine


    <XmlElement("product_code")>
    Public Property ProductCode As String

    <XmlElement("unit_of_order")>
    Public Property UnitOfOrder As String

    <XmlElement("unit")>
    Public Property Unit As String

    ''' <summary>
    ''' Quantity, unit price, cost and tax are plain Decimal, so an absent element leaves zero
    ''' rather than Nothing.
    ''' </summary>
    <XmlElement("quantity")>
    Public Property Quantity As Decimal

    <XmlElement("unit_price")>
    Public Property UnitPrice As Decimal

    <XmlElement("cost")>
    Public Property Cost As Decimal

    <XmlElement("tax")>
    Public Property Tax As Decimal

    <XmlElement("product_name")>
    Public Property ProductName As String


    <XmlElement("supplier_notes")>
    Public Property SupplierNotes As String


    <XmlElement("customer_notes")>
    Public Property CustomerNotes As String


End Class
