''' <summary>
''' Describes one product as a CSV row, with each property tagged with its column name. The default
''' indexed Price, which subclasses must supply, gives the price for a given level and is marked
''' CsvIgnore so it is not a column. The visibility_group and extra_product_details columns also
''' carry CsvIgnoreIfAllNulls.
''' </summary>
Friend MustInherit Class FreshoProduct

    <CsvColumnName("product_code")>
    Public Property ProductCode As String

    <CsvColumnName("unit_of_order_code")>
    Public Property UnitOfOrderCode As String

    <CsvColumnName("product_name")>
    Public Property ProductName As String

    <CsvColumnName("quantity_type")>
    Public Property QuantityType As String

    <CsvColumnName("product_group")>
    Public Property ProductGroup As String
    <CsvColumnName("tax_applicable")>
    Public Property TaxApplicable As Boolean

    <CsvColumnName("availability")>
    Public Property Availability As String

    <CsvColumnName("cost")>
    Public Property CostPrice As Decimal?

    <CsvIgnore()>
    Default Friend MustOverride Property Price(intLevel As Integer) As Decimal?

    <CsvColumnName("visibility_group"), CsvIgnoreIfAllNulls>
    Public Property VisibilityGroup As String

    <CsvColumnName("marketplace_category")>
    Public Property MarketplaceCategory As String

    <CsvColumnName("extra_product_details"), CsvIgnoreIfAllNulls>
    Public Property ExtraProductDetails As String

End Class
