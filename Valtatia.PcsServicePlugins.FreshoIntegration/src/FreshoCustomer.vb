' Describes one customer row for CSV exchange: each property is bound to a column header through
' CsvColumnName, and the nullable properties let a row leave price level, payment days or the
' negotiated-price flag unset. The delivery run header differs between format versions, so it is
' abstract here. FreshoCustomerV1 or FreshoCustomerV2 supplies that header, and only those
' subclasses can be created.
#Region " FreshoCustomer "

Friend MustInherit Class FreshoCustomer

  ''' <summary>
  ''' Protected, so instances come only through a versioned subclass.
  ''' </summary>
  Protected Sub New()
    'Nothing
  End Sub

  <CsvColumnName("customer_code")> Public Property CustomerCode() As String
  <CsvColumnName("customer_name")> Public Property CustomerName() As String
  <CsvColumnName("legal_entity_name")> Public Property LegalEntityName() As String
  <CsvColumnName("business_tax_number")> Public Property BusinessTaxNumber() As String
  <CsvColumnName("delivery_address")> Public Property DeliveryAddress() As String
  <CsvColumnName("active")> Public Property Active() As Boolean
  <CsvColumnName("price_level")> Public Property PriceLevel() As Integer?
  <CsvColumnName("payment_term_option")> Public Property PaymentTermOption() As String
  <CsvColumnName("payment_term_days")> Public Property PaymentTermDays() As Integer?
  <CsvColumnName("show_only_negotiated_prices")> Public Property ShowOnlyNegotiatedPrices() As Boolean?
  <CsvColumnName("accounts_name_1")> Public Property AccountsName1() As String
  <CsvColumnName("accounts_email_1")> Public Property AccountsEmail1() As String
  <CsvColumnName("accounts_phone_1")> Public Property AccountsPhone1() As String
  <CsvColumnName("orders_name_1")> Public Property OrdersName1() As String
  <CsvColumnName("orders_email_1")> Public Property OrdersEmail1() As String
  <CsvColumnName("orders_phone_1")> Public Property OrdersPhone1() As String
  Public MustOverride Property DeliveryRun() As String

End Class
#End Region
