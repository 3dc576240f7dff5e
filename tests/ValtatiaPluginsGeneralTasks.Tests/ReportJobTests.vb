Imports System.IO

''' <summary>One test a report job (related jobs that take one path with other values share a test): each task
''' run by its name through the PCS service stand-in; its report comes through the report renderer's stand-in
''' and is mailed to the SMTP stand-in.</summary>
Public Class ReportJobTests

    ''' <summary>
    ''' xUnit builds a new instance for each test, so this runs first every time. It sets the
    ''' recipient of each report mail, plus the company, site and sale account product the reports
    ''' use.
    ''' </summary>
    Public Sub New()
        For Each strKey In {"DefaulEmailShopSales", "DefaulEmailKillBuffer", "DefaulEmailPalletStock", "DefaulEmailShopProduction", "DefaulEmailProduction", "DefaultEmailEDITo"}
            SetConfig(strKey, "hq@localhost")
        Next
        SetConfig("LicensedCompany", "Licensed Co")
        SetConfig("SiteName", "Site1")
        SetConfig("DefaultSaleAccountProduct", "1")
    End Sub

    ''' <summary>The one mail received whose subject and reports hold both texts.</summary>
    Private Shared Function Mail(strSubject As String, strText As String) As String
        ' Single fails the test when no mail, or more than one, matches both texts.
        Return Mails(strText).Single(Function(m) m.Contains("Subject: " & strSubject))
    End Function

    ''' <summary>
    ''' Seeds a customer and an exported sale of 20 for it. The sale gets an item line only when an
    ''' EAN is given, and its shift is whatever is passed, 0 by default.
    ''' </summary>
    Private Shared Function SeedSale(strKey As String, dSale As Date, Optional lngEan As Long = 0, Optional lngShift As Long = 0) As Long
        ' A random customer ID, inserted explicitly and used to tie the sale to the customer.
        Dim lngCustomer As Long = New Random().Next(100000000, 999999999)
        Exec(PCS, "INSERT INTO Customer (fldCustomerID, fldCustomerName) VALUES (@p0, @p1)", lngCustomer, "C" & strKey)
        Dim lngSale = Exec(PCS, "INSERT INTO Sales (fldSaleDateTime, fldCustomerID, fldSaleInvoiceNumber, fldSaleGrandTotalEx, fldSaleMoneyReceived, fldSaleComputerName, fldSalesShiftID, fldSaleExported) VALUES (@p0, @p1, 'I1', 20, 20, @p2, @p3, 1); SELECT CAST(SCOPE_IDENTITY() AS bigint)",
                            dSale, lngCustomer, "PC" & strKey, lngShift)
        ' One item of quantity and weight 1 at price 20, matching the sale total.
        If lngEan <> 0 Then Exec(PCS, "INSERT INTO SalesProducts (fldSaleID, fldSaleProductCode, fldSaleProductDescription, fldSaleProductQuantity, fldSaleProductWeight, fldSaleProductPrice, fldSaleProductPriceOrg) VALUES (@p0, @p1, 'x', 1, 1, 20, 20)", lngSale, lngEan)
        Return lngSale
    End Function

    <Fact>
    Public Sub ClearKillBufferMailsTheBufferThenEmptiesIt()
        Dim strKey = NewKey()
        ' An unprocessed kill-buffer row whose ear tag carries the key, so the mail can be found
        ' by it.
        Exec(PCS, "INSERT INTO KnockingBox (fldKnockingBoxRFID, fldKnockingBoxEarTag, fldKnockingBoxProcessed) VALUES ('R', @p0, 0)", "K" & strKey)

        Run("Clear Kill Buffer")

        Dim strMail = Mail("Plant Control System Kill Buffer Report", "K" & strKey)
        ' The LicensedCompany setting from the constructor reaches the report as
        ' txtLicenseCompany.
        Assert.Contains("txtLicenseCompany: Licensed Co", strMail)
        ' The PDF goes out under its own name and is deleted once sent.
        Assert.Contains("filename=""Plant Control System Kill Buffer Report.pdf""", strMail)
        Assert.False(File.Exists(Path.Combine("C:/Plant Control System Reports", "Plant Control System Kill Buffer Report.pdf")))
        ' Emptying the buffer removes the row once the mail is sent.
        Assert.Equal(0, CInt(Exec(PCS, "SELECT COUNT(*) FROM KnockingBox WHERE fldKnockingBoxEarTag = @p0", "K" & strKey)))
    End Sub

    <Fact>
    Public Sub SalesSummaryReportsEachCoverTheirOwnDays()
        Dim strToday = NewKey(), strYesterday = NewKey()
        ' One sale a minute after midnight today.
        SeedSale(strToday, Date.Today.AddMinutes(1))
        ' Twelve hours before midnight is noon yesterday.
        SeedSale(strYesterday, Date.Today.AddHours(-12))

        ' Each task's mail is told apart by its subject.
        Run("Send To HQ Sales Weekly Report")
        Run("Send To HQ Sales Report")
        Run("Send To HQ Sales Monthly Report")

        ' The weekly report holds both days and the daily report only today. The monthly report is
        ' found by yesterday's sale and must leave out today's.
        Assert.Contains("C" & strYesterday, Mail("Plant Control System Remote Site Weekly Sales Summary Site1", "C" & strToday))
        Assert.DoesNotContain("C" & strYesterday, Mail("Plant Control System Remote Site Daily Sales Summary Site1", "C" & strToday))
        Assert.DoesNotContain("C" & strToday, Mail("Plant Control System Remote Site Monthly Sales Summary Site1", "C" & strYesterday))
    End Sub

    <Fact>
    Public Sub ShiftReportsMailTodaysProductSalesWithPricesFilledIn()
        Dim strKey = NewKey()
        ' SeedSpecieProduct returns the EAN that the sale line uses.
        SeedSale(strKey, Date.Today.AddMinutes(1), SeedSpecieProduct(strKey))

        Run("Sent To HQ Shift Reports")

        ' The mail is found by S plus the key and must name the product with H plus the key.
        Assert.Contains("H" & strKey, Mail("Plant Control System Remote Site Products Sales Site1", "S" & strKey))
        ' The product's price is filled in as 0.01.
        Assert.Equal(0.01D, CDec(Exec(PCS, "SELECT fldProductPrice FROM Product WHERE fldProductCode = @p0", "H" & strKey)))
    End Sub

    <Fact>
    Public Sub ProductSalesReportMailsEachShiftWithItsPaymentDifference()
        Dim strKey = NewKey()
        ' A random payment ID, inserted explicitly.
        Dim lngPayment As Long = New Random().Next(1000, 999999)
        Exec(PCS, "INSERT INTO Payments (fldPaymentID, fldPaymentDescription) VALUES (@p0, @p1)", lngPayment, "Card" & strKey)
        Dim lngShift = Exec(PCS, "INSERT INTO SalesShift (fldSalesShiftOpenDate, fldSalesShiftcomputerName) VALUES (@p0, 'Till'); SELECT CAST(SCOPE_IDENTITY() AS bigint)", Date.Today.AddMinutes(1))
        ' For this payment type the shift records takings of 50 and 45 counted.
        Exec(PCS, "INSERT INTO SalesShiftPayments (fldSalesShiftID, fldPaymentID, fldSalesShiftPaymentAmount, fldSalesShiftCountedAmount) VALUES (@p0, @p1, 50, 45)", lngShift, lngPayment)
        ' The sale belongs to the shift and is paid 20 with that payment type.
        Dim lngSale = SeedSale(strKey, Date.Today.AddMinutes(2), lngShift:=lngShift)
        Exec(PCS, "INSERT INTO SalesPayments (fldSaleID, fldPaymentID, fldPaymentAmount) VALUES (@p0, @p1, 20)", lngSale, lngPayment)

        Run("Send To HQ Product Sales Report")

        ' Takings 50 plus 20 paid by card in the shift, less 45 counted.
        Assert.Equal(25D, CDec(Exec(PCS, "SELECT fldSalesShiftPaymentDiffrence FROM SalesShiftPayments WHERE fldSalesShiftID = @p0", lngShift)))
        ' The shift mail is found by the sale's computer name and must list the payment
        ' description.
        Assert.Contains("Card" & strKey, Mail("Plant Control System Remote Site Sales Shifts Site1", "PC" & strKey))
    End Sub

    <Fact>
    Public Sub ReplenishReportListsProductsAtOrBelowTheirMinimum()
        Dim strKey = NewKey()
        ' The seeded product is expected at or below its minimum, so the report must list it.
        SeedSpecieProduct(strKey)

        Run("Send To HQ Replenish Report")

        Assert.Contains("S" & strKey, Mail("Plant Control System Remote Site Products Replenishment Site1", "H" & strKey))
    End Sub

    <Fact>
    Public Sub ProductionSummaryReportMailsTodaysCartons()
        Dim strKey = NewKey()
        SeedSpecieProduct(strKey)
        ' A fresh operator code from NextCode, inserted explicitly.
        Dim intOperator = NextCode(PCS, "Operator", "fldOperatorCode")
        Exec(PCS, "INSERT INTO Operator (fldOperatorCode, fldOperatorName) VALUES (@p0, @p1)", intOperator, "O" & strKey)
        ' One carton of 12.5 made today by that operator on the seeded product.
        Exec(PCS, "INSERT INTO [Transaction] (fldProductCode, fldOperatorCode, fldTransactionDateTime, fldTransactionNetWeight) VALUES (@p0, @p1, @p2, 12.5)", "H" & strKey, intOperator, Date.Today.AddMinutes(1))

        Run("Send Production Summary Report")

        Assert.Contains("O" & strKey, Mail("Plant Control System Production Summary Daily Report Site1", "H" & strKey))
    End Sub

    <Fact>
    Public Sub PalletStockReportsMailStoredPalletsAndProductLevels()
        Dim strKey = NewKey()
        SeedSpecieProduct(strKey)
        Dim intOperator = NextCode(PCS, "Operator", "fldOperatorCode")
        Exec(PCS, "INSERT INTO Operator (fldOperatorCode, fldOperatorName) VALUES (@p0, @p1)", intOperator, "O" & strKey)
        ' The reports list locations above ID 1 only, so a first location on a new database comes before the test's own.
        Exec(PCS, "INSERT INTO PalletLocation (fldPalletLocationDescription) VALUES ('Dispatch')")
        ' The test's own location, which therefore gets an ID above 1.
        Dim lngLocation = Exec(PCS, "INSERT INTO PalletLocation (fldPalletLocationDescription) VALUES (@p0); SELECT CAST(SCOPE_IDENTITY() AS bigint)", "L" & strKey)
        ' An open pallet (state 0) of the seeded product at that location.
        Exec(PCS, "INSERT INTO Pallet (fldPalletProductCode, fldPalletLocationID, fldOperatorCode, fldPalletState) VALUES (@p0, @p1, @p2, 0)", "H" & strKey, lngLocation, intOperator)

        Run("Email Pallet Stock")
        ' Both tasks must mail a report naming the location, under one shared subject.
        Run("Email SMS Reports")

        Dim lstMails = Mails("L" & strKey)
        ' Exactly one mail from each task holds the location.
        Assert.Equal(2, lstMails.Count)
        Assert.Contains(lstMails, Function(m) m.Contains("Sales Management System Stock Pallet By Loction Report") AndAlso m.Contains("S" & strKey))
        Assert.All(lstMails, Sub(m) Assert.Contains("Subject: Plant Control System  - Stock Pallet By Loction Report and Product Level Report Site1", m))
    End Sub

    <Fact>
    Public Sub EdiExportMailsLastWeeksOrdersOfTheGroupWithTax()
        Dim strKey = NewKey()
        Dim strFolder = Directory.CreateDirectory(Path.Combine(Folder, "edi" & strKey)).FullName
        ' [Group] is bracketed because GROUP is a reserved word in T-SQL.
        Dim intGroup = Exec(SMS, "INSERT INTO [Group] (GroupName) VALUES (@p0); SELECT CAST(SCOPE_IDENTITY() AS int)", "G" & strKey)
        ' Both settings are written to the SMS database through the host's config service.
        Dim csSms As New PcsServiceHost.ConfigService(New PcsServiceHost.HostSettings With {.SmsConnectionString = SMS})
        ' The export takes only orders of companies in this group.
        csSms.SmsConfigValue("DefaultEDIExportSMSGroupID") = CStr(intGroup)
        csSms.SmsConfigValue("InvoiceExportPath") = strFolder & Path.DirectorySeparatorChar
        Dim intCompany = Exec(SMS, "INSERT INTO Company (CompanyName, CompanyCustomText5, GroupID) VALUES (@p0, 'CT5', @p1); SELECT CAST(SCOPE_IDENTITY() AS int)", "E" & strKey, intGroup)
        Dim intProduct = Exec(SMS, "INSERT INTO Product (ProductPLUCode, ProductDescription, ProductTax) VALUES (@p0, @p0, 1); SELECT CAST(SCOPE_IDENTITY() AS int)", "P" & strKey)
        ' Checked out at noon yesterday, within last week.
        Dim intOrder = Exec(SMS, "INSERT INTO Orders (CompanyID, OrderCheckoutDate) VALUES (@p0, @p1); SELECT CAST(SCOPE_IDENTITY() AS int)", intCompany, Date.Today.AddHours(-12))
        ' Two units at 10.00 on a taxed product.
        Exec(SMS, "INSERT INTO OrdersDetails (OrderID, ProductID, OrderItemWeightBased, OrderItemQuantity, ItemUnitPrice) VALUES (@p0, @p1, 0, 2, 10)", intOrder, intProduct)

        Run("Email Export Group Sales EDI SMS")

        ' 2 at 10.00 with 10% tax: 2.00 tax, 20.00 before it, 22.00 in all.
        Dim strMail = Mail("Licensed Co SMS E-Invoice Export for G" & strKey, "E" & strKey)
        ' Header line: H, 1, the order ID, custom text 5, the company name, a date, then tax, net
        ' and gross to two decimals.
        Assert.Matches($"H  1\w*{intOrder} +CT5 +E{strKey} +[0-9/]+ +2\.00 +20\.00 +22\.00", strMail)
    End Sub

    <Fact>
    Public Sub EdiExportPassesOverAnOrderWithNoLinesAndAddsNoTaxToAnUntaxedLine()
        Dim strKey = NewKey()
        Dim intGroup = Exec(SMS, "INSERT INTO [Group] (GroupName) VALUES (@p0); SELECT CAST(SCOPE_IDENTITY() AS int)", "G" & strKey)
        Dim csSms As New PcsServiceHost.ConfigService(New PcsServiceHost.HostSettings With {.SmsConnectionString = SMS})
        csSms.SmsConfigValue("DefaultEDIExportSMSGroupID") = CStr(intGroup)
        csSms.SmsConfigValue("InvoiceExportPath") = Directory.CreateDirectory(Path.Combine(Folder, "edi" & strKey)).FullName & Path.DirectorySeparatorChar
        Dim intCompany = Exec(SMS, "INSERT INTO Company (CompanyName, CompanyCustomText5, GroupID) VALUES (@p0, 'CT5', @p1); SELECT CAST(SCOPE_IDENTITY() AS int)", "E" & strKey, intGroup)
        ' ProductTax 0 makes the product untaxed.
        Dim intProduct = Exec(SMS, "INSERT INTO Product (ProductPLUCode, ProductDescription, ProductTax) VALUES (@p0, @p0, 0); SELECT CAST(SCOPE_IDENTITY() AS int)", "U" & strKey)
        Dim strOrder = "INSERT INTO Orders (CompanyID, OrderCheckoutDate) VALUES (@p0, @p1); SELECT CAST(SCOPE_IDENTITY() AS int)"
        ' The first order gets no lines and must be passed over; the second is created inline
        ' below with the only line.
        Exec(SMS, strOrder, intCompany, Date.Today.AddHours(-12))
        Exec(SMS, "INSERT INTO OrdersDetails (OrderID, ProductID, OrderItemWeightBased, OrderItemQuantity, ItemUnitPrice) VALUES (@p0, @p1, 0, 2, 10)", Exec(SMS, strOrder, intCompany, Date.Today.AddHours(-12)), intProduct)

        ' Detail line as asserted: D with eight word characters, then quantity 2.00, unit price
        ' 10.00, tax 0.00 and total 20.00, followed by the product code. {{8}} is an escaped brace
        ' in the interpolated pattern.
        Run("Email Export Group Sales EDI SMS")

        ' 2 at 10.00 with no tax: 0.00 tax, 20.00 in all.
        Assert.Matches($"D\w{{8}} +2\.00 +10\.00 +0\.00 +20\.00U{strKey}", Mail("Licensed Co SMS E-Invoice Export for G" & strKey, "E" & strKey))
    End Sub

End Class
