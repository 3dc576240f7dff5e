' Shapes orders for XML serialization. FreshoOrderContainer is the customer_orders root, and each
' FreshoOrder in its list is written as a repeated customer_order element holding its header
' fields and an order_lines block. Unlike FreshoInvoice, the invoice date here is a DateTime
' serialized directly, so it takes XmlSerializer's standard date-time format rather than
' yyyy-MM-dd.
Imports System.Xml.Serialization


#Region " FreshoOrderContainer "

<XmlRoot("customer_orders")> Public Class FreshoOrderContainer

  Public Sub New()
    ' Created here so callers can add orders straight away. Because XmlElement is on the list, the
    ' orders sit directly under the root with no wrapper element.
    Me.Orders = New List(Of FreshoOrder)
  End Sub

  <XmlElement("customer_order")> Public Property Orders() As List(Of FreshoOrder)

End Class
#End Region

#Region " FreshoOrder "

<XmlRoot("customer_order")> Public Class FreshoOrder

  Public Sub New()
    MyBase.New()
  End Sub


  <XmlElement("order_number")> Public Property OrderNumber() As String
  <XmlElement("invoice_date")> Public Property InvoiceDate() As DateTime
  <XmlElement("customer_id")> Public Property CustomerID() As String
  <XmlElement("ref")> Public Property Ref() As String
  <XmlElement("additional_notes")> Public Property AdditionalNotes() As String
  <XmlElement("picking_instructions")> Public Property PickingInstructions() As String
  <XmlElement("delivery_instructions")> Public Property DeliveryInstructions() As String
  <XmlElement("delivery_address")> Public Property DeliveryAddress() As String
  <XmlElement("delivery_contact_name")> Public Property DeliveryContactName() As String
  <XmlElement("delivery_contact_phone")> Public Property DeliveryContactPhone() As String
  <XmlElement("payment_term_option")> Public Property PaymentTermOption() As String
  <XmlElement("payment_term_days")> Public Property PaymentTermDays() As Integer?
  <XmlElement("customer_name")> Public Property CustomerName() As String
  <XmlElement("business_tax_number")> Public Property BusinessTaxNumber() As String
  <XmlElement("legal_entity_name")> Public Property LegalEntityName() As String
  <XmlElement("accounts_email")> Public Property AccountsEmail() As String
  <XmlElement("delivery_run")> Public Property DeliveryRun() As String
  ''' <summary>
  ''' Read-only and created with the order; the lines appear as order_line items inside order_lines.
  ''' </summary>
  <XmlArray("order_lines"), XmlArrayItem("order_line")> Public ReadOnly Property OrderLines() As New List(Of FreshoOrderLine)

End Class
#End Region
