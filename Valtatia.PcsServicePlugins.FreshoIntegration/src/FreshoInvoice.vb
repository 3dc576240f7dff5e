' Shapes a single invoice for XML serialization. FreshoInvoiceContainer supplies the
' customer_orders root holding one customer_order, and FreshoInvoice carries the header fields and
' the lines. Dates are kept as DateTime but serialized through string proxies in yyyy-MM-dd form.
Imports System.Xml.Serialization


#Region " FreshoInvoiceContainer "

<XmlRoot("customer_orders")> Public Class FreshoInvoiceContainer

  Public Sub New()
    'Nothing
  End Sub

  Public Sub New(ByVal fiInvoice As FreshoInvoice)
    Me.Invoice = fiInvoice
  End Sub

  <XmlElement("customer_order")> Public Property Invoice() As FreshoInvoice

End Class
#End Region

#Region " FreshoInvoice "

<XmlRoot("customer_order")> Public Class FreshoInvoice

  Public Sub New()
    MyBase.New()
  End Sub


  ''' <summary>
  ''' Excluded from XML; Proxy_InvoiceDate and Proxy_DueDate carry these values.
  ''' </summary>
  <XmlIgnore()> Public Property InvoiceDate() As DateTime
  <XmlIgnore()> Public Property DueDate() As DateTime

  <XmlElement("customer_id")> Public Property CustomerID() As String
  <XmlElement("order_number")> Public Property OrderNumber() As String
  <XmlElement("ref")> Public Property Ref() As String
  <XmlElement("legal_entity_name")> Public Property LegalEntityName() As String
  ''' <summary>
  ''' Created with the instance and never replaced; XmlSerializer fills a read-only collection by
  ''' adding to it.
  ''' </summary>
  <XmlArray("order_lines"), XmlArrayItem("order_line")> Public ReadOnly Property InvoiceLines() As New List(Of FreshoInvoiceLine)

    ''' <summary>
    ''' A date that was never set serializes as 0001-01-01, the DateTime default.
    ''' </summary>
    <XmlElement("invoice_date")> Public Property Proxy_InvoiceDate() As String
      Get
      Return Me.InvoiceDate.ToString("yyyy-MM-dd")
      End Get
      Set(ByVal Value As String)
      Me.InvoiceDate = Date.Parse(Value)
      End Set
    End Property

    <XmlElement("due_date")> Public Property Proxy_DueDate() As String
    Get
      Return Me.DueDate.ToString("yyyy-MM-dd")
      End Get
    Set(ByVal value As String)
      Me.DueDate = Date.Parse(Value)
      End Set
    End Property

End Class
#End Region
