' Describes one customer-specific product price row for CSV exchange, with two format versions
' that differ only in the header for the unit code. The shared columns live on the abstract base,
' and each subclass binds UnitOfOrderCode to its own header.
Imports System.Data.SqlClient


#Region " FreshoCustomerPrice "

''' <summary>
''' In the debugger a row shows as customer/product/unit = price, for example C1/P9/KG = 4.50.
''' </summary>
<System.Diagnostics.DebuggerDisplay("{CustomerCode}/{ProductCode}/{UnitOfOrderCode} = {PriceExTax}")> Friend MustInherit Class FreshoCustomerPrice

  Protected Sub New()
    'Nothing
  End Sub


  <CsvColumnName("customer_code")> Public Property CustomerCode() As String
  <CsvColumnName("product_code")> Public Property ProductCode() As String
  <CsvColumnName("product_note")> Public Property ProductNote() As String
  <CsvColumnName("price_ex_tax")> Public Property PriceExTax() As Decimal?

  ''' <summary>
  ''' V1 reads unit_of_order_code, while V2 reads unit_of_order.
  ''' </summary>
  Public MustOverride Property UnitOfOrderCode() As String

End Class
#End Region

#Region " FreshoCustomerPriceV1 "

<System.Diagnostics.DebuggerDisplay("{CustomerCode}/{ProductCode}/{UnitOfOrderCode} = {PriceExTax}")> Friend Class FreshoCustomerPriceV1
  Inherits FreshoCustomerPrice

  Public Sub New()
    MyBase.New()
  End Sub

  <CsvColumnName("unit_of_order_code")> Public Overrides Property UnitOfOrderCode() As String

End Class
#End Region

#Region " FreshoCustomerPriceV2 "

<System.Diagnostics.DebuggerDisplay("{CustomerCode}/{ProductCode}/{UnitOfOrderCode} = {PriceExTax}")> Friend Class FreshoCustomerPriceV2
  Inherits FreshoCustomerPrice

  Public Sub New()
    MyBase.New()
  End Sub

  <CsvColumnName("unit_of_order")> Public Overrides Property UnitOfOrderCode() As String

End Class
#End Region
