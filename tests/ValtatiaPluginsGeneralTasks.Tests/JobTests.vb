Imports System.IO

''' <summary>One test a job: each task run by its name through the PCS service stand-in's catalog and runner.</summary>
Public Class JobTests

    <Fact>
    Public Sub PrintLabelTasksPrintTheConfiguredLabels()
        ' The key goes into each label name, so this run's files can be told from others in the
        ' shared labels folder.
        Dim strKey = NewKey()
        For Each strLabel In {"Pallet", "Batch", "Customer"}
            ' The same three settings for each label, built from its name, e.g.
            ' DefaultPalletLabel, DefaultPalletLabelQTY and DefaultPalletLabelParameterName.
            SetConfig("Default" & strLabel & "Label", strLabel & strKey)
            SetConfig("Default" & strLabel & "LabelQTY", "2")
            SetConfig("Default" & strLabel & "LabelParameterName", "P" & strLabel)
        Next

        Run("Print Pallet Label")
        ' The task name is used as registered; it prints the Batch label set above.
        Run("Print Batc Label")
        Run("Print Customer Label")

        ' Reads every file in the labels folder and keeps only those holding this run's key.
        Dim lstLabels = Directory.GetFiles(Path.Combine(Folder, "labels")).Select(AddressOf File.ReadAllText).Where(Function(l) l.Contains(strKey)).ToList()
        For Each strLabel In {"Pallet", "Batch", "Customer"}
            ' Expected file text, each line ending in CRLF: the label name, Copies from the QTY
            ' setting, and the ParameterName setting with value 1. For Pallet that is
            ' Label=Pallet<key>, Copies=2, PPallet=1.
            Assert.Contains($"Label={strLabel}{strKey}{vbCrLf}Copies=2{vbCrLf}P{strLabel}=1{vbCrLf}", lstLabels)
        Next
    End Sub

    <Fact>
    Public Sub ProcessEmailQueueSendsPendingMailsAndCountsFailedTries()
        Dim strKey = NewKey()
        ' A pending mail to two recipients split by a semicolon. SCOPE_IDENTITY returns its new ID
        ' for the attachment row and the checks below.
        Dim intMail = Exec(PCS, "INSERT INTO EmailQueue (EmailQueueFrom, EmailQueueTo, EmailQueueSubject, EmailQueueBody, EmailQueueSendTries) VALUES ('pcs@localhost', 'a@localhost;b@localhost', @p0, '<b>body</b>', 0); SELECT CAST(SCOPE_IDENTITY() AS int)", "Q" & strKey)
        Exec(PCS, "INSERT INTO EmailQueueAttachment (EmailQueueID, EmailQueueAttachmentFileName, EmailQueueAttachmentMimeType, EmailQueueAttachmentContent) VALUES (@p0, 'a.txt', 'text/plain', @p1)", intMail, Text.Encoding.UTF8.GetBytes("attached " & strKey))
        ' A second pending mail whose recipient list ends in a bare semicolon. The asserts expect
        ' it unsent, with its try count raised from 0 to 1.
        Dim intBad = Exec(PCS, "INSERT INTO EmailQueue (EmailQueueFrom, EmailQueueTo, EmailQueueSubject, EmailQueueBody, EmailQueueSendTries) VALUES ('pcs@localhost', 'a@localhost;', @p0, 'x', 0); SELECT CAST(SCOPE_IDENTITY() AS int)", "B" & strKey)

        ' MaxTries is passed as a task parameter, above the 0 tries both rows start with.
        Run("Process E-Mail Queue", New Dictionary(Of String, String) From {{"MaxTries", "5"}})

        ' Single needs exactly one received mail with this subject key, so a mail sent twice fails
        ' the test. It must carry the attachment's text and the second recipient.
        Dim strMail = Mails("Q" & strKey).Single()
        Assert.Contains("attached " & strKey, strMail)
        Assert.Contains("b@localhost", strMail)
        ' A sent row gets a date in EmailQueueSentUtc; a NULL would come back as DBNull and fail
        ' IsType.
        Assert.IsType(Of Date)(Exec(PCS, "SELECT EmailQueueSentUtc FROM EmailQueue WHERE EmailQueueID = @p0", intMail))
        Assert.Equal(1, CInt(Exec(PCS, "SELECT EmailQueueSendTries FROM EmailQueue WHERE EmailQueueID = @p0", intBad)))
        Assert.Empty(Mails("B" & strKey))
    End Sub

    <Fact>
    Public Sub SendErrorLogMailsTheLogBesideThePluginAndDeletesIt()
        Dim strKey = NewKey()
        SetConfig("ErrorLogSending", "True")
        SetConfig("SMTPEmailTo", "it@localhost")
        SetConfig("SMTPEmailSubject", "Error log")
        ' The log sits beside the plugin assembly under this fixed file name, which is where the
        ' job is expected to find it.
        Dim strLog = Path.Combine(Path.GetDirectoryName(GetType(SendErrorLog).Assembly.Location), "PlantControlSystemServiceErrorLog.txt")
        File.WriteAllText(strLog, "failure " & strKey)

        Run("Send Error Log")

        ' The log text must arrive in exactly one mail, under the subject from SMTPEmailSubject.
        Assert.Contains("Subject: Error log", Mails("failure " & strKey).Single())
        ' Sending removes the log, so a later run has nothing to send.
        Assert.False(File.Exists(strLog))
    End Sub

    <Fact>
    Public Sub ExportSalesNexusWritesUnexportedSalesAndMarksThem()
        Dim strKey = NewKey()
        ' The job exports every unexported sale: a database of its own holds only these.
        Dim strPcs = SiteDatabase("GT_NEXUS", "PCS")
        ' One unexported sale with two lines. One line is weight-based, 3 at weight 0.5 and price
        ' 12.5. The other is a unit line of 2 at 4.
        Dim lngSale = Exec(strPcs, "INSERT INTO Sales (fldSaleDateTime, fldSaleExported) VALUES (@p0, 0); SELECT CAST(SCOPE_IDENTITY() AS bigint)", New Date(2026, 3, 4))
        Exec(strPcs, "INSERT INTO SalesProducts (fldSaleID, ProductPLU, fldSaleProductQuantity, fldSaleProductWeight, fldSaleProductWeightBased, fldSaleProductPricePerUnit) VALUES (@p0, @p1, 3, 0.5, 1, 12.5)", lngSale, "W" & strKey)
        Exec(strPcs, "INSERT INTO SalesProducts (fldSaleID, ProductPLU, fldSaleProductQuantity, fldSaleProductWeight, fldSaleProductWeightBased, fldSaleProductPricePerUnit) VALUES (@p0, @p1, 2, 0.5, 0, 4)", lngSale, "U" & strKey)
        Dim strFolder = Directory.CreateDirectory(Path.Combine(Folder, "nexus" & strKey)).FullName

        ' ExportPath and DebitorCode are task parameters; strPcs points the run at the database of
        ' its own.
        Run("ExportSalesNexus", New Dictionary(Of String, String) From {{"ExportPath", strFolder}, {"DebitorCode", "D1"}}, strPcs:=strPcs)

        ' The folder is new for this key, so the export must be its only file.
        Dim arrLines = File.ReadAllLines(Directory.GetFiles(strFolder).Single())
        ' Asserted layout: debtor code, the sale date as day/month/two-digit year, sale ID, 1, 1,
        ' product code, then the amount. The weight-based line starts with 1.5, that is 3 × 0.5,
        ' and ends with the price to four decimals.
        Assert.Contains(arrLines, Function(l) l.StartsWith("D1,04/03/26," & lngSale & ",1,1,W" & strKey & ",1.5") AndAlso l.EndsWith(",12.5000"))
        ' The unit line shows its quantity 2 as 2.0000.
        Assert.Contains(arrLines, Function(l) l.StartsWith("D1,04/03/26," & lngSale & ",1,1,U" & strKey & ",2.0000,"))
        ' The sale is flagged exported, which marks it as handled for later runs.
        Assert.True(CBool(Exec(strPcs, "SELECT fldSaleExported FROM Sales WHERE fldSaleID = @p0", lngSale)))
    End Sub

    <Fact>
    Public Sub ExportAccountingFileWritesTodaysOrdersAndFlagsThem()
        Dim strKey = NewKey()
        ' The job exports and flags every order of the last days: a database of its own holds only these.
        Dim strSms = SiteDatabase("GT_SMS", "SMS")
        Dim strFolder = Directory.CreateDirectory(Path.Combine(Folder, "accounts" & strKey)).FullName
        ' The export path is the per-key folder with a trailing separator. The CSV is looked for
        ' there under the pattern SMS Export *.csv.
        SetConfig("InvoiceExportPath", strFolder & Path.DirectorySeparatorChar)
        SetConfig("InvoiceNoPrefix", "INV")
        Dim intEmployee = Exec(strSms, "INSERT INTO Employee (EmployeeFirstName) VALUES (@p0); SELECT CAST(SCOPE_IDENTITY() AS int)", "E" & strKey)
        Dim intCompany = Exec(strSms, "INSERT INTO Company (CompanyName, CompanyCode) VALUES (@p0, @p0); SELECT CAST(SCOPE_IDENTITY() AS int)", "C" & strKey)
        Dim intProduct = Exec(strSms, "INSERT INTO Product (ProductPLUCode) VALUES (@p0); SELECT CAST(SCOPE_IDENTITY() AS int)", "P" & strKey)
        ' Checkout at 23:00 today with OrderExported 0, so the order is pending and within the
        ' days the job exports.
        Dim intOrder = Exec(strSms, "INSERT INTO Orders (CompanyID, EmployeeID, OrderCheckoutDate, OrderExported) VALUES (@p0, @p1, @p2, 0); SELECT CAST(SCOPE_IDENTITY() AS int)", intCompany, intEmployee, Date.Today.AddHours(23))
        Exec(strSms, "INSERT INTO OrdersDetails (OrderID, ProductID, OrderItemWeightBased, OrderItemWeight, OrderItemQuantity) VALUES (@p0, @p1, 1, 2.5, 1)", intOrder, intProduct)

        Run("ExportAccountingFile", strSms:=strSms)

        Dim strCsv = File.ReadAllText(Directory.GetFiles(strFolder, "SMS Export *.csv").Single())
        ' The invoice number is InvoiceNoPrefix joined to the order ID, quoted. Order 42 would
        ' give "INV42". It is followed by the company ID and the quoted company name.
        Assert.Contains($"""INV{intOrder}"",{intCompany},""C{strKey}""", strCsv)
        Assert.Contains($"""P{strKey}""", strCsv)
        ' The same invoice number is written back to OrderAccountID, and the order is flagged
        ' exported.
        Assert.Equal("INV" & intOrder, Exec(strSms, "SELECT OrderAccountID FROM Orders WHERE OrderID = @p0 AND OrderExported = 1", intOrder))
    End Sub

    <Fact>
    Public Sub CopyProductLevelsKeepsTodaysLevelOfEachProduct()
        Dim strKey = NewKey()
        ' A product with level 7 and weight 3.5 in the shared PCS database.
        Exec(PCS, "INSERT INTO Product (fldProductCode, fldProductLevel, fldProductLevelWeight) VALUES (@p0, 7, 3.5)", "L" & strKey)

        Run("Copy Product Levels")

        ' Today's row in ProductLevels, found by product code and date, must keep the quantity 7.
        Assert.Equal(7, CInt(Exec(PCS, "SELECT fldProductLevelsQty FROM ProductLevels WHERE fldProductCode = @p0 AND fldProductLevelsDate = @p1", "L" & strKey, Date.Today)))
    End Sub

    <Fact>
    Public Sub CopyProductLevelsFromPalletsClosesAnEmptyPalletWithNoProduct()
        ' Levels come from every pallet: a database of its own holds only this one.
        Dim strPcs = SiteDatabase("GT_LEVELS", "PCS")
        ' The pallet route is switched on only in this database, through its own setting.
        SetConfig("DefaultStockUsePalletData", "True", strPcs)
        ' An open pallet (state 0) with no product code and no cartons.
        Dim lngPallet = Exec(strPcs, "INSERT INTO Pallet (fldPalletDateTime, fldPalletState) VALUES (@p0, 0); SELECT CAST(SCOPE_IDENTITY() AS bigint)", Date.Today)

        Run("Copy Product Levels", strPcs:=strPcs)

        ' The empty pallet ends with a nonzero state, that is, closed.
        Assert.True(CBool(Exec(strPcs, "SELECT fldPalletState FROM Pallet WHERE fldPalletID = @p0", lngPallet)))
    End Sub

    <Fact>
    Public Sub CopyPalletStockDataCopiesUnsoldPalletsAndTheirCartons()
        Dim strKey = NewKey()
        ' A random transaction ID lets the copied carton row be found by it alone.
        Dim lngTransaction As Long = New Random().Next(100000000, 999999999)
        Dim lngPallet = Exec(PCS, "INSERT INTO Pallet (fldPalletProductCode, fldPalletState, fldPalletQuantity) VALUES (@p0, 0, 1); SELECT CAST(SCOPE_IDENTITY() AS bigint)", "S" & strKey)
        ' A second pallet of the same product, already sold (state 1). The assert below expects
        ' the unsold pallet's ID for this product and today.
        Dim lngSold = Exec(PCS, "INSERT INTO Pallet (fldPalletProductCode, fldPalletState) VALUES (@p0, 1); SELECT CAST(SCOPE_IDENTITY() AS bigint)", "S" & strKey)
        Exec(PCS, "INSERT INTO PalletDetails (fldPalletID, fldTransactionID, fldPalletCartonSold) VALUES (@p0, @p1, 0)", lngPallet, lngTransaction)

        Run("Copy Pallet Stock Data")

        Assert.Equal(lngPallet, Exec(PCS, "SELECT fldPalletID FROM PalletStock WHERE fldPalletProductCode = @p0 AND fldPalletStockDateTime = @p1", "S" & strKey, Date.Today))
        Assert.Equal(lngPallet, Exec(PCS, "SELECT fldPalletID FROM PalletStockDetails WHERE fldTransactionID = @p0", lngTransaction))
    End Sub

    <Fact>
    Public Sub UpdatePalletsCartonsSoldMarksTheOrderedCartonsAndRecountsThePallet()
        Dim strKey = NewKey()
        ' Databases of its own: the task goes through every unsold pallet carton.
        Dim strPcs = SiteDatabase("GT_PALLETS", "PCS"), strSms = SiteDatabase("GT_PALLETS_SMS", "SMS")
        Dim intCompany = Exec(strSms, "INSERT INTO Company (CompanyName) VALUES (@p0); SELECT CAST(SCOPE_IDENTITY() AS int)", "C" & strKey)
        Dim intOrder = Exec(strSms, "INSERT INTO Orders (CompanyID, OrderCheckoutDate) VALUES (@p0, @p1); SELECT CAST(SCOPE_IDENTITY() AS int)", intCompany, Date.Today)
        ' [Transaction] is bracketed because TRANSACTION is a reserved word in T-SQL.
        Dim strInsert = "INSERT INTO [Transaction] (fldProductCode, fldTransactionNetWeight) VALUES (@p0, @p1); SELECT CAST(SCOPE_IDENTITY() AS bigint)"
        ' Two cartons of one product: 4.5 that the order sells and 2.25 that stays.
        Dim lngSold = Exec(strPcs, strInsert, "T" & strKey, 4.5)
        Dim lngKept = Exec(strPcs, strInsert, "T" & strKey, 2.25)
        Dim lngPallet = Exec(strPcs, "INSERT INTO Pallet (fldPalletDateTime, fldPalletState) VALUES (@p0, 0); SELECT CAST(SCOPE_IDENTITY() AS bigint)", Date.Today)
        ' Both cartons go on one open pallet, neither of them marked sold.
        Exec(strPcs, "INSERT INTO PalletDetails (fldPalletID, fldTransactionID, fldPalletCartonSold) VALUES (@p0, @p1, 0), (@p0, @p2, 0)", lngPallet, lngSold, lngKept)
        ' The order line's note names the sold carton as "transaction <ID>", which ties the order
        ' to that carton.
        Exec(strSms, "INSERT INTO OrdersDetails (OrderID, OrderItemNote) VALUES (@p0, @p1)", intOrder, "transaction " & lngSold)

        ' Positional arguments: no task parameters, then the SMS database, then the PCS one.
        Run("Update Pallets Cartons Sold", Nothing, strSms, strPcs)

        ' The carton is flagged sold, and its note gets the order number and customer name in the
        ' form shown.
        Assert.Equal($"Order No: {intOrder} / Customer: C{strKey}", Exec(strPcs, "SELECT fldTrasnactionNote FROM [Transaction] WHERE fldTransactionID = @p0 AND fldTransactionSold = 1", lngSold))
        ' The pallet is recounted from the carton left: quantity 1, weight 2.25 once the 4.5
        ' carton is sold, and that carton's product code.
        Assert.Equal(2.25D, CDec(Exec(strPcs, "SELECT fldPalletWeight FROM Pallet WHERE fldPalletID = @p0 AND fldPalletQuantity = 1 AND fldPalletProductCode = @p1", lngPallet, "T" & strKey)))
    End Sub

    <Fact>
    Public Sub UpdatePalletsCartonsSoldClosesAnEmptyPalletWithNoProduct()
        ' The same databases as the test above; this pallet has no cartons.
        Dim strPcs = SiteDatabase("GT_PALLETS", "PCS"), strSms = SiteDatabase("GT_PALLETS_SMS", "SMS")
        Dim lngPallet = Exec(strPcs, "INSERT INTO Pallet (fldPalletDateTime, fldPalletState) VALUES (@p0, 0); SELECT CAST(SCOPE_IDENTITY() AS bigint)", Date.Today)

        Run("Update Pallets Cartons Sold", Nothing, strSms, strPcs)

        Assert.True(CBool(Exec(strPcs, "SELECT fldPalletState FROM Pallet WHERE fldPalletID = @p0", lngPallet)))
    End Sub

    <Fact>
    Public Sub SyncProductExceptionsCopiesLocalPricesToTheRemoteProductsAndCompanies()
        Dim strKey = NewKey()
        ' The local side is a database of its own, so that only these rows take part.
        Dim strLocal = SiteDatabase("GT_SYNCSMS", "SMS")
        ' The remote side is HQ's shared SMS database.
        Dim strRemote = HQ.Value.HqSms
        Dim intLocalProduct = Exec(strLocal, "INSERT INTO Product (ProductPLUCode, ProductInactive) VALUES (@p0, 0); SELECT CAST(SCOPE_IDENTITY() AS int)", "X" & strKey)
        Dim intLocalCompany = Exec(strLocal, "INSERT INTO Company (CompanyCode, CompanyInactive) VALUES (@p0, 0); SELECT CAST(SCOPE_IDENTITY() AS int)", "X" & strKey)
        ' An active exception price of 9.75 for one local product and company, dated today, with
        ' no date required.
        Exec(strLocal, "INSERT INTO ProductException (ProductID, CompanyID, ExceptionPrice, ExceptionStartDate, ExceptionEndDate, ExceptionDateRequired, ExceptionActive) VALUES (@p0, @p1, 9.75, @p2, @p2, 0, 1)", intLocalProduct, intLocalCompany, Date.Today)
        ' An inactive padding row first makes the remote product's ID differ from the local one.
        ' The price can then only land by matching on PLU and company code, not on IDs.
        Exec(strRemote, "INSERT INTO Product (ProductPLUCode, ProductInactive) VALUES ('padding', 1)")
        Dim intRemoteProduct = Exec(strRemote, "INSERT INTO Product (ProductPLUCode, ProductInactive) VALUES (@p0, 0); SELECT CAST(SCOPE_IDENTITY() AS int)", "X" & strKey)
        Dim intRemoteCompany = Exec(strRemote, "INSERT INTO Company (CompanyCode, CompanyInactive) VALUES (@p0, 0); SELECT CAST(SCOPE_IDENTITY() AS int)", "X" & strKey)

        ' The remote connection string is a task parameter; the third argument is the local SMS
        ' database.
        Run("SyncProductExceptions", New Dictionary(Of String, String) From {{"RemoteConnectionString", strRemote}}, strLocal)

        ' The price must arrive under the remote product and company IDs.
        Assert.Equal(9.75D, CDec(Exec(strRemote, "SELECT ExceptionPrice FROM ProductException WHERE ProductID = @p0 AND CompanyID = @p1", intRemoteProduct, intRemoteCompany)))
    End Sub

    ''' <summary>The quantities of the product's lines in the orders that HQ's SMS database took for the company.</summary>
    Private Shared Function HqOrderQuantities(lngEan As Long) As List(Of Decimal)
        ' Lines are filtered by company 77 and by the EAN code, which the column holds as text,
        ' hence the CStr below.
        Using sdaLines As New SqlClient.SqlDataAdapter("SELECT d.OrderItemQuantity FROM OrdersDetails d JOIN Orders o ON o.OrderID = d.OrderID WHERE o.CompanyID = 77 AND d.OrdersDetailEANCode = @p0", HQ.Value.HqSms), dtLines As New DataTable()
            sdaLines.SelectCommand.Parameters.AddWithValue("@p0", CStr(lngEan))
            sdaLines.Fill(dtLines)
            ' Gives an empty list when nothing was ordered, which the Empty asserts rely on.
            Return dtLines.Rows.Cast(Of DataRow)().Select(Function(r) CDec(r(0))).ToList()
        End Using
    End Function

    <Fact>
    Public Sub SentToHqProductSalesAsOrderPickingOrdersTheLastTwoHoursSales()
        Dim strKey = NewKey()
        ' The job orders for every product and species: a database of its own holds only these.
        Dim strPcs = SiteDatabase("GT_PCS", "PCS")
        Dim lngEan = SeedSpecieProduct(strKey, strPcs)
        ' A sale half an hour ago, inside the two-hour window.
        Dim lngSale = Exec(strPcs, "INSERT INTO Sales (fldSaleDateTime) VALUES (@p0); SELECT CAST(SCOPE_IDENTITY() AS bigint)", Date.Now.AddMinutes(-30))
        ' Two lines of the same product, 3 and 2, which the order must join into one line of 5.
        Exec(strPcs, "INSERT INTO SalesProducts (fldSaleID, fldSaleProductCode, fldSaleProductDescription, fldSaleProductQuantity) VALUES (@p0, @p1, 'x', 3), (@p0, @p1, 'x', 2)", lngSale, lngEan)

        Run("Sent To HQ Product Sales as Order Picking", strPcs:=strPcs)

        Assert.Equal(5D, HqOrderQuantities(lngEan).Single())
    End Sub

    <Fact>
    Public Sub SentToHqProductLevelAsOrderPickingOrdersUpToMaxInWholePacks()
        Dim strKey = NewKey()
        ' The job orders for every product and species: a database of its own holds only these.
        Dim strPcs = SiteDatabase("GT_PCS", "PCS")
        Dim lngEan = SeedSpecieProduct(strKey, strPcs)

        Run("Sent To HQ Product Level as Order Picking", strPcs:=strPcs)

        ' 10 max less 2 in stock is 8, rounded up to whole packs of 4 past it: 12.
        Assert.Equal(12D, HqOrderQuantities(lngEan).Single())
    End Sub

    <Fact>
    Public Sub SentToHqProductLevelAsOrderPickingWithMinOrdersOnlyProductsDueTodayAtOrBelowTheirMin()
        Dim strLow = NewKey(), strHigh = NewKey(), strNotDue = NewKey()
        ' The minimum applies to every product: a database of its own holds only these.
        Dim strPcs = SiteDatabase("GT_REPLENISH", "PCS")
        ' Turns the minimum rule on for this database only.
        SetConfig("DefaultAutoReplenishmentUseMin", "True", strPcs)
        Dim lngLow = SeedSpecieProduct(strLow, strPcs), lngHigh = SeedSpecieProduct(strHigh, strPcs), lngNotDue = SeedSpecieProduct(strNotDue, strPcs)
        ' Raises one product's stock to 5, above the minimum of 3.
        Exec(strPcs, "UPDATE Product SET fldProductLevel = 5 WHERE fldProductCode = @p0", "H" & strHigh)
        ' fldProductLevelDays lists weekdays as digits. Removing today's Weekday digit (Sunday is
        ' 1 by default) leaves only other days. On a Wednesday, Weekday is 4, which leaves 123567.
        Exec(strPcs, "UPDATE Product SET fldProductLevelDays = @p0 WHERE fldProductCode = @p1", "1234567".Replace(CStr(Weekday(Date.Today)), ""), "H" & strNotDue)

        Run("Sent To HQ Product Level as Order Picking", strPcs:=strPcs)

        ' The minimum is 3: 2 in stock is ordered, 5 is not, nor a product due on other days.
        Assert.Equal(12D, HqOrderQuantities(lngLow).Single())
        Assert.Empty(HqOrderQuantities(lngHigh))
        Assert.Empty(HqOrderQuantities(lngNotDue))
    End Sub

    <Fact>
    Public Sub GetRemoteAbbsDataStartsTheSyncProgramBesideThePlugin()
        ' The log beside the plugin assembly, to which the started program adds a line.
        Dim strLog = Path.Combine(Path.GetDirectoryName(GetType(GetRemoteAbbsData).Assembly.Location), "PCSRemoteSync.log")
        ' Lines counted before the run, so a new line can be told from an older log.
        Dim intBefore = If(File.Exists(strLog), File.ReadAllLines(strLog).Length, 0)

        Run("Get Remote Abbs Data")

        ' The program is started, not waited for.
        Dim swWait = Stopwatch.StartNew()
        ' Polls every 100 ms for up to 30 seconds until the log exists and has grown.
        While (Not File.Exists(strLog) OrElse File.ReadAllLines(strLog).Length = intBefore) AndAlso swWait.Elapsed.TotalSeconds < 30
            Threading.Thread.Sleep(100)
        End While
        ' The newest line must be the program's start message.
        Assert.Contains("PCSRemoteSync stand-in started", File.ReadAllLines(strLog).Last())
    End Sub

    <Fact>
    Public Sub GetFromHqProductDeliveriesAddsEachPackedHqOrderToStockOnce()
        Dim strKey = NewKey()
        ' The local side is a database of its own, so that only these products take part.
        Dim strLocal = SiteDatabase("GT_PCS", "PCS")
        Dim strHq = HQ.Value.HqSms
        ' Points the site at HQ's web service and at company 77, the company the HQ order below is
        ' placed under.
        SetConfig("DefaultHQWebService", HQ.Value.Url, strLocal)
        SetConfig("RemoteOrdersRemoteSMSCompanyID", "77", strLocal)
        ' Local stock starts at level 1 and weight 2.
        Exec(strLocal, "INSERT INTO Product (fldProductCode, fldProductActive, fldProductLevel, fldProductLevelWeight) VALUES (@p0, 1, 1, 2)", "D" & strKey)
        Dim intProduct = Exec(strHq, "INSERT INTO Product (ProductPLUCode, ProductInactive) VALUES (@p0, 0); SELECT CAST(SCOPE_IDENTITY() AS int)", "D" & strKey)
        ' A packaged order for company 77, checked out today, with one line of 4 at weight 6.5.
        Dim intOrder = Exec(strHq, "INSERT INTO Orders (CompanyID, OrderPackaged, OrderCheckoutDate) VALUES (77, 1, @p0); SELECT CAST(SCOPE_IDENTITY() AS int)", Date.Today)
        Exec(strHq, "INSERT INTO OrdersDetails (OrderID, ProductID, OrderItemQuantity, OrderItemWeight) VALUES (@p0, @p1, 4, 6.5)", intOrder, intProduct)

        Run("Get From HQ Product Deliveries", strPcs:=strLocal)
        ' A second run must not add the same order again.
        Run("Get From HQ Product Deliveries", strPcs:=strLocal)

        ' Added once: level 1 + 4 = 5 and weight 2 + 6.5 = 8.5.
        Assert.Equal(8.5D, CDec(Exec(strLocal, "SELECT fldProductLevelWeight FROM Product WHERE fldProductCode = @p0 AND fldProductLevel = 5", "D" & strKey)))
        ' The order is recorded exactly once in CompletedRemoteHQOrders.
        Assert.Equal(1, CInt(Exec(strLocal, "SELECT COUNT(*) FROM CompletedRemoteHQOrders WHERE OrderID = @p0", intOrder)))
    End Sub

    <Fact>
    Public Sub SyncHQPCSDataUpdatesLocalRowsFromHqButNotExcludedTables()
        Dim strKey = NewKey()
        Dim strLocal = SiteDatabase("GT_PCS", "PCS")
        ' One code from NextCode is used for both the local and the HQ species, so the rows share
        ' a key.
        Dim intSpecie = NextCode(strLocal, "Specie", "fldSpecieCode")
        SetConfig("DefaultHQWebService", HQ.Value.Url, strLocal)
        ' The exclusion is a substring match, so this also leaves out PRODUCT.
        SetConfig("AppAutoUpdateURLPCSExcludeTable", "PRODUCTEXPIRY", strLocal)
        ' Same keys on both sides with different descriptions. Specie must take HQ's text, while
        ' Product must keep "old".
        Exec(strLocal, "INSERT INTO Specie (fldSpecieCode, fldSpecieDescription) VALUES (@p0, 'old')", intSpecie)
        Exec(HQ.Value.HqPcs, "INSERT INTO Specie (fldSpecieCode, fldSpecieDescription) VALUES (@p0, @p1)", intSpecie, "new" & strKey)
        Exec(strLocal, "INSERT INTO Product (fldProductCode, fldProductDescription, fldProductActive, fldProductLevel, fldProductLevelWeight) VALUES (@p0, 'old', 1, 0, 0)", "Y" & strKey)
        Exec(HQ.Value.HqPcs, "INSERT INTO Product (fldProductCode, fldProductDescription) VALUES (@p0, 'new')", "Y" & strKey)

        Run("SyncHQPCSData", strPcs:=strLocal)

        Assert.Equal("new" & strKey, Exec(strLocal, "SELECT fldSpecieDescription FROM Specie WHERE fldSpecieCode = @p0", intSpecie))
        ' PRODUCT is left out by the substring match noted above.
        Assert.Equal("old", Exec(strLocal, "SELECT fldProductDescription FROM Product WHERE fldProductCode = @p0", "Y" & strKey))
    End Sub

    <Fact>
    Public Sub SyncHQPCSDataAddsANewRowOfAnIdentityTableWithHqsKey()
        Dim strKey = NewKey()
        Dim strLocal = SiteDatabase("GT_PCS", "PCS")
        ' Five past the next code, so HQ's key is not the one the local identity would hand out
        ' next. The row must keep HQ's key.
        Dim intSpecie = NextCode(strLocal, "Specie", "fldSpecieCode") + 5
        SetConfig("DefaultHQWebService", HQ.Value.Url, strLocal)
        SetConfig("AppAutoUpdateURLPCSExcludeTable", "PRODUCTEXPIRY", strLocal)
        ' The species exists only at HQ.
        Exec(HQ.Value.HqPcs, "INSERT INTO Specie (fldSpecieCode, fldSpecieDescription) VALUES (@p0, @p1)", intSpecie, "new" & strKey)

        Run("SyncHQPCSData", strPcs:=strLocal)

        Assert.Equal(intSpecie, CInt(Exec(strLocal, "SELECT fldSpecieCode FROM Specie WHERE fldSpecieDescription = @p0", "new" & strKey)))
        ' The site's own next species comes after HQ's key, once IDENTITY_INSERT is turned off.
        Assert.True(CInt(Exec(strLocal, "INSERT INTO Specie (fldSpecieDescription) VALUES (@p0); SELECT CAST(SCOPE_IDENTITY() AS int)", "L" & strKey)) > intSpecie)
    End Sub

    <Fact>
    Public Sub SyncHQSMSDataAddsHqCompaniesLocally()
        Dim strKey = NewKey()
        ' HQ's rows are merged into every listed table: a database of its own takes them.
        Dim strLocal = SiteDatabase("GT_HQSYNC", "SMS")
        ' SetConfig here gets no database argument, unlike in the PCS sync tests.
        SetConfig("DefaultHQWebService", HQ.Value.Url)
        ' Two HQ companies with the same name and code. Both must arrive, so the merge cannot key
        ' rows on name or code.
        Exec(HQ.Value.HqSms, "INSERT INTO Company (CompanyName, CompanyCode, CompanyInactive) VALUES (@p0, @p0, 0), (@p0, @p0, 0)", "Y" & strKey)

        Run("SyncHQSMSData", strSms:=strLocal)

        Assert.Equal(2, CInt(Exec(strLocal, "SELECT COUNT(*) FROM Company WHERE CompanyName = @p0 AND CompanyCode = @p0", "Y" & strKey)))
    End Sub

End Class
