' Describes one customer order-history row for CSV exchange, shared by two format versions that
' differ only in the unit column header. The delivery date is held as a nullable Date and mapped
' to CSV through a string proxy.
Imports System.Data.SqlClient


#Region " FreshoCustomerOrderHistory "

Friend MustInherit Class FreshoCustomerOrderHistory

  Protected Sub New()
  'Nothing
  End Sub
  <CsvColumnName("customer_code")> Public Property CustomerCode() As String
  <CsvColumnName("product_code")> Public Property ProductCode() As String
  ''' <summary>
  ''' Kept out of CSV mapping; Proxy_DeliveryDate carries this value instead.
  ''' </summary>
  <CsvIgnore()> Public Property DeliveryDate As Date?
  ''' <summary>
  ''' Writes the date as yyyy-MM-dd and maps Nothing to Nothing both ways. Any other text goes to
  ''' Date.Parse under the current culture, which throws FormatException if it cannot be parsed, an
  ''' empty string included.
  ''' </summary>
  <CsvColumnName("delivery_date")> Public Property Proxy_DeliveryDate() As String
    Get
      If Me.DeliveryDate Is Nothing Then Return Nothing
      Return Me.DeliveryDate.Value.ToString("yyyy-MM-dd")
    End Get
    Set(Value As String)
      If Value Is Nothing Then
        Me.DeliveryDate = Nothing
        Return
      End If
      Me.DeliveryDate = Date.Parse(Value)
    End Set
  End Property

  ''' <summary>
  ''' The header is unit_of_order in V1 and unit_code in V2.
  ''' </summary>
  Public MustOverride Property UnitOfOrder() As String


End Class
#End Region

#Region " FreshoCustomerOrderHistoryV1 "

Friend Class FreshoCustomerOrderHistoryV1
  Inherits FreshoCustomerOrderHistory

  Public Sub New()
    MyBase.New()
  End Sub

  <CsvColumnName("unit_of_order")> Public Overrides Property UnitOfOrder() As String

End Class
#End Region

#Region " FreshoCustomerOrderHistoryV2 "

Friend Class FreshoCustomerOrderHistoryV2
  Inherits FreshoCustomerOrderHistory

  Public Sub New()
    MyBase.New()
  End Sub

  <CsvColumnName("unit_code")> Public Overrides Property UnitOfOrder() As String

End Class
#End Region
