Imports System.Reflection
Imports Valtatia.PcsServicePlugins.FreshoIntegration
Imports Valtatia.SMSOrders.Data

Public Class FreshoRulesTests

    <Fact>
    Public Sub UploadedPricesReadBackFromTheirCsv()
        Dim lstPrices As New List(Of FreshoCustomerPriceV1) From {
            New FreshoCustomerPriceV1 With {.CustomerCode = "C1", .ProductCode = "P1", .ProductNote = "Beef, ""prime""", .PriceExTax = 12.5D, .UnitOfOrderCode = "KG"},
            New FreshoCustomerPriceV1 With {.CustomerCode = "C2", .ProductCode = "P2", .UnitOfOrderCode = "EA"}}
        Dim strCsv = New CsvGenerator(Of FreshoCustomerPriceV1) With {.DataSource = lstPrices}.Serialize()

        Dim lstRead = CsvParser.ParseModelString(Of FreshoCustomerPriceV1)(strCsv)

        Assert.Equal({"C1/P1/KG/Beef, ""prime""/12.5", "C2/P2/EA//"}, lstRead.Select(Function(p) $"{p.CustomerCode}/{p.ProductCode}/{p.UnitOfOrderCode}/{p.ProductNote}/{p.PriceExTax}"))
    End Sub

    <Fact>
    Public Sub ProductCsvDropsUnusedLevelsAndRenamesOverriddenOnes()
        Dim lstProducts As New List(Of FreshoProductV1) From {New FreshoProductV1 With {.ProductCode = "P1", .PriceLvl1 = 10D, .PriceLvl3 = 9D, .TaxApplicable = True}}
        Dim strCsv = New CsvGenerator(Of FreshoProductV1) With {.TrueValue = "TRUE", .FalseValue = "FALSE", .DataSource = lstProducts,
            .ColumnNameOverrides = New Dictionary(Of String, String) From {{"PriceLvl1", "Wholesale"}}}.Serialize()

        Dim astrHeader = strCsv.Split({vbCrLf, vbLf}, StringSplitOptions.None)(0).Split(","c)
        Assert.Contains("Wholesale", astrHeader)
        Assert.Contains("level_3", astrHeader)
        Assert.DoesNotContain("level_2", astrHeader)
        Assert.Contains(",TRUE,", strCsv)
    End Sub

    <Fact>
    Public Sub DeliveryAddressSplitsIntoItsParts()
        Dim arResult = AddressParser.Parse("12 Smith St, Parramatta NSW 2150")
        Assert.Equal({"12 Smith St", "Parramatta", "NSW", "2150"}, {arResult.Address, arResult.Suburb, arResult.State, arResult.PostCode})

        arResult = AddressParser.Parse("Unknown place")
        Assert.False(arResult.Success)
        Assert.Equal("Unknown place", arResult.Address)
    End Sub

    <Fact>
    Public Sub FreshoOrderXmlReadsOrdersAndLines()
        Dim strXml = "<customer_orders><customer_order><order_number>F100</order_number><invoice_date>2026-02-10T00:00:00</invoice_date><customer_id>42</customer_id>" &
            "<order_lines><order_line><product_code>P1</product_code><quantity>2.5</quantity><unit_price>11</unit_price></order_line>" &
            "<order_line><product_code>P2</product_code><quantity>1</quantity></order_line></order_lines></customer_order></customer_orders>"

        Dim ocOrders = ModelHandling.DeserializeXmlString(Of FreshoOrderContainer)(strXml)

        Dim foOrder = Assert.Single(ocOrders.Orders)
        Assert.Equal("F100/42/2026-02-10", $"{foOrder.OrderNumber}/{foOrder.CustomerID}/{foOrder.InvoiceDate:yyyy-MM-dd}")
        Assert.Equal({"P1 2.5 11", "P2 1 "}, foOrder.OrderLines.Select(Function(l) $"{l.ProductCode} {l.Quantity} {l.UnitPrice}"))
    End Sub

    <Fact>
    Public Sub DownloadedOrderTakesOverridesAndMergesRepeatedProducts()
        Dim soOrder As New SMSOrder
        soOrder.OrderItems.AddRange({New SMSOrderItem With {.ProductCode = "A", .Qty = 2D}, New SMSOrderItem With {.ProductCode = "B", .Qty = 1D}, New SMSOrderItem With {.ProductCode = "A", .Qty = 3D}})
        ModelHandling.ApplyOverrides("O.", soOrder, New Dictionary(Of String, String) From {{"O.OrderNote", "By van"}, {"O.OrderLocationID", "7"}, {"OI.ItemNotes", "not an order field"}})

        GetType(FreshoDownloadOrders).GetMethod("AggregateProducts", BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, {soOrder})

        Assert.Equal("By van/7", $"{soOrder.OrderNote}/{soOrder.OrderLocationID}")
        Assert.Equal({"A 5", "B 1"}, soOrder.OrderItems.Select(Function(i) $"{i.ProductCode} {i.Qty}"))
    End Sub

    <Theory>
    <InlineData("30 DAYS", "2026-03-12")>
    <InlineData("2 weeks", "2026-02-24")>
    <InlineData("1 MONTH", "2026-03-10")>
    <InlineData("EOM", "2026-02-28")>
    <InlineData("COD", "2026-02-10")>
    <InlineData("WEEKS NET 3", "2026-03-03")>
    <InlineData("unknown", "2026-02-15")>
    Public Sub InvoiceDueDateFollowsTheCompanyCreditTerm(strCreditDays As String, strExpectedDue As String)
        Dim paramsService As New PcsServiceHost.ParamsService()
        Dim fuiTask As New FreshoUploadInvoices(New PcsServiceHost.LoggerService("test"), Nothing, paramsService)
        Dim tdTaskData = TaskDataUploadInvoices.Load(New Dictionary(Of String, String) From {{"DefaultCredTime", "5"}}, paramsService)

        Dim dDue = GetType(FreshoUploadInvoices).GetMethod("GetCompanyInvoiceDue", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(fuiTask, {strCreditDays, New Date(2026, 2, 10), tdTaskData})

        Assert.Equal(Date.Parse(strExpectedDue), dDue)
    End Sub

End Class
