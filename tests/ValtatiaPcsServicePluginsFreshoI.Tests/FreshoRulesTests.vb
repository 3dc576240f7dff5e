Imports System.Reflection
Imports Valtatia.PcsServicePlugins.FreshoIntegration
Imports Valtatia.SMSOrders.Data

Public Class FreshoRulesTests

    <Fact>
    Public Sub UploadedPricesReadBackFromTheirCsv()
        ' The first note holds a comma and quotes, so it needs CSV quoting. The second row leaves
        ' the note and price unset.
        Dim lstPrices As New List(Of FreshoCustomerPriceV1) From {
            New FreshoCustomerPriceV1 With {.CustomerCode = "C1", .ProductCode = "P1", .ProductNote = "Beef, ""prime""", .PriceExTax = 12.5D, .UnitOfOrderCode = "KG"},
            New FreshoCustomerPriceV1 With {.CustomerCode = "C2", .ProductCode = "P2", .UnitOfOrderCode = "EA"}}
        Dim strCsv = New CsvGenerator(Of FreshoCustomerPriceV1) With {.DataSource = lstPrices}.Serialize()

        Dim lstRead = CsvParser.ParseModelString(Of FreshoCustomerPriceV1)(strCsv)

        ' The second row's note and price both print empty, so neither was given a value on the
        ' round trip.
        Assert.Equal({"C1/P1/KG/Beef, ""prime""/12.5", "C2/P2/EA//"}, lstRead.Select(Function(p) $"{p.CustomerCode}/{p.ProductCode}/{p.UnitOfOrderCode}/{p.ProductNote}/{p.PriceExTax}"))
    End Sub

    <Fact>
    Public Sub CsvReadsTheOneLetterYesAsTrueForBothBooleanKinds()
        ' The header uses CSV column names rather than property names, and the lines are split on
        ' LF alone.
        Dim lstRead = CsvParser.ParseModelString(Of FreshoCustomerV1)("active,show_only_negotiated_prices" & vbLf & "y,y")

        Assert.True(lstRead(0).Active)
        Assert.Equal(True, lstRead(0).ShowOnlyNegotiatedPrices)
    End Sub

    <Fact>
    Public Sub ProductCsvDropsUnusedLevelsAndRenamesOverriddenOnes()
        ' Level 2 is left unset. Level 1 gets an override name and level 3 keeps its default
        ' column name.
        Dim lstProducts As New List(Of FreshoProductV1) From {New FreshoProductV1 With {.ProductCode = "P1", .PriceLvl1 = 10D, .PriceLvl3 = 9D, .TaxApplicable = True}}
        Dim strCsv = New CsvGenerator(Of FreshoProductV1) With {.TrueValue = "TRUE", .FalseValue = "FALSE", .DataSource = lstProducts,
            .ColumnNameOverrides = New Dictionary(Of String, String) From {{"PriceLvl1", "Wholesale"}}}.Serialize()

        ' The header is the first line whichever line ending is used.
        Dim astrHeader = strCsv.Split({vbCrLf, vbLf}, StringSplitOptions.None)(0).Split(","c)
        Assert.Contains("Wholesale", astrHeader)
        Assert.Contains("level_3", astrHeader)
        Assert.DoesNotContain("level_2", astrHeader)
        ' TaxApplicable is written with the TrueValue set above.
        Assert.Contains(",TRUE,", strCsv)
    End Sub

    <Fact>
    Public Sub DeliveryAddressSplitsIntoItsParts()
        ' Here the part before the comma becomes the address, and "Parramatta NSW 2150" splits
        ' into suburb, state and postcode.
        Dim arResult = AddressParser.Parse("12 Smith St, Parramatta NSW 2150")
        Assert.Equal({"12 Smith St", "Parramatta", "NSW", "2150"}, {arResult.Address, arResult.Suburb, arResult.State, arResult.PostCode})

        ' Input without that shape fails the parse but keeps the whole text as the address.
        arResult = AddressParser.Parse("Unknown place")
        Assert.False(arResult.Success)
        Assert.Equal("Unknown place", arResult.Address)
    End Sub

    <Fact>
    Public Sub DownloadedOrderTakesOverridesAndMergesRepeatedProducts()
        Dim soOrder As New SMSOrder
        soOrder.OrderItems.AddRange({New SMSOrderItem With {.ProductCode = "A", .Qty = 2D}, New SMSOrderItem With {.ProductCode = "B", .Qty = 1D}, New SMSOrderItem With {.ProductCode = "A", .Qty = 3D}})
        ' Only keys with the O. prefix are applied, so OI.ItemNotes is skipped. The string "7" is
        ' converted for OrderLocationID.
        ModelHandling.ApplyOverrides("O.", soOrder, New Dictionary(Of String, String) From {{"O.OrderNote", "By van"}, {"O.OrderLocationID", "7"}, {"OI.ItemNotes", "not an order field"}})

        ' The method is private and Shared, so it is reached by reflection. It changes the order
        ' in place.
        GetType(FreshoDownloadOrders).GetMethod("AggregateProducts", BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, {soOrder})

        Assert.Equal("By van/7", $"{soOrder.OrderNote}/{soOrder.OrderLocationID}")
        ' The two A lines merge into one line of 2 + 3 = 5, kept where the first A was.
        Assert.Equal({"A 5", "B 1"}, soOrder.OrderItems.Select(Function(i) $"{i.ProductCode} {i.Qty}"))
    End Sub

    ''' <summary>
    ''' Each case uses the same invoice date. "2 weeks" gives 14 days on, "1 MONTH" the same day of
    ''' the next month, EOM the month's last day, COD the invoice day itself, and "WEEKS NET 3" 21
    ''' days on. An unknown term falls back to DefaultCredTime, which is 5 days.
    ''' </summary>
    <Theory>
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

        ' The method is a private instance method, so it is reached by reflection. The task object
        ' is built only to call it.
        Dim dDue = GetType(FreshoUploadInvoices).GetMethod("GetCompanyInvoiceDue", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(fuiTask, {strCreditDays, New Date(2026, 2, 10), tdTaskData})

        Assert.Equal(Date.Parse(strExpectedDue), dDue)
    End Sub

End Class
