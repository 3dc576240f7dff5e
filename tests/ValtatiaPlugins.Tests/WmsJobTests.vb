Imports System.IO

''' <summary>Part 006's warehouse tasks, started by name through the PCS service stand-in. They read the plant's
''' business information database (BIM) and write the warehouse database (WMS), both named in PCS Config.</summary>
Public Class WmsJobTests
    ''' <summary>
    ''' The WMS and BIM connection strings are written into PCS Config by the constructor, and the
    ''' tests also use them directly to seed rows and check what each task wrote.
    ''' </summary>
    Private Const WMS As String = "Data Source=127.0.0.1,14330;Initial Catalog=WMS;User ID=sa;Password=standin"
    Private Const BIM As String = "Data Source=127.0.0.1,14330;Initial Catalog=BIM;User ID=sa;Password=standin"
    ''' <summary>
    ''' This per-instance key tags every row a test makes: lot numbers are "L" plus the key, product
    ''' codes "P" plus the key, and orders "O" plus the key. xUnit builds a new instance for each
    ''' test, so each test has its own key.
    ''' </summary>
    Private ReadOnly m_strKey As String = NewKey()
    ''' <summary>
    ''' Each test instance gets its own mail server, so Mails() only sees messages sent during that
    ''' test.
    ''' </summary>
    Private ReadOnly m_ssServer As SmtpServerStandIn.SmtpServer = StartSmtp()
    ''' <summary>
    ''' The ID of BWIP's single location, read in the constructor. New bags go there, and imported
    ''' bags are expected there.
    ''' </summary>
    Private ReadOnly m_gLocation As Guid

    Public Sub New()
        ' The mail server accepts user "wms" with the same key that is stored below as
        ' SMTPPassword, so the tasks' SMTP login succeeds.
        m_ssServer.Passwords("wms") = m_strKey
        ' The arguments are key/value pairs. LastSyncDate is blanked so
        ' ImportSamplesMakesSamplesAndBagsFromLots can see the import fill it in.
        SetConfig(PCS, "SQLConnectionSMS", WMS, "BIMConnectionString", BIM, "LastSyncPeriod", "6", "LastSyncDate", "")
        For Each kvSetting In {("SMTPServer", "127.0.0.1"), ("SMTPPort", CStr(m_ssServer.Port)), ("SMTPUser", "wms"), ("SMTPPassword", m_strKey), ("SMTPEnableSSL", "False"), ("SMTPEmailFrom", "wms@localhost"),
                               ("SMTPEmailTo_DailyFigures", "ops@localhost"), ("SMTPEmailTo_MisclassifiedBags", "ops@localhost"), ("SMTPEmailTo_BagsNotScanned", "ops@localhost")}
            ' Delete-then-insert acts as an upsert, so running the constructor again for each test
            ' leaves one row per key.
            Exec(WMS, "DELETE FROM Config WHERE ConfigKey = @p0; INSERT INTO Config (ConfigKey, ConfigValue) VALUES (@p0, @p1)", kvSetting.Item1, kvSetting.Item2)
        Next
        ' The warehouses, and BWIP's bank 0, row 0, shelf 0 where new bags are put; the order customer.
        For Each strWarehouse In {"BWIP", "BFG"}
            ' Both inserts run only if the row is missing, so repeated runs keep one warehouse row
            ' and one location per warehouse. The CAST gives the parameter a type for the
            ' SELECT-based insert.
            Exec(WMS, "INSERT INTO Warehouse (WarehouseName) SELECT CAST(@p0 AS nvarchar(50)) WHERE NOT EXISTS (SELECT 1 FROM Warehouse WHERE WarehouseName = @p0);" &
                 " INSERT INTO Location (AisleNumber, RowNumber, ShelfNumber, WarehouseID) SELECT 0, 0, 0, WarehouseID FROM Warehouse w WHERE WarehouseName = @p0 AND NOT EXISTS (SELECT 1 FROM Location l WHERE l.WarehouseID = w.WarehouseID)", strWarehouse)
        Next
        ' This relies on BWIP having exactly one location, which the guarded insert above
        ' maintains.
        m_gLocation = CType(Exec(WMS, "SELECT LocationID FROM Location l INNER JOIN Warehouse w ON w.WarehouseID = l.WarehouseID WHERE WarehouseName = 'BWIP'"), Guid)
        ' Orders imported from BIM are expected under this customer in
        ' ImportOrdersMakesOrdersWithTheirLines.
        Exec(WMS, "INSERT INTO Customer (CustomerName) SELECT 'TALDERIA' WHERE NOT EXISTS (SELECT 1 FROM Customer WHERE CustomerName = 'TALDERIA')")
    End Sub

    ' Produced on a day past the 12th, which the site's day-first culture reads back.
    Private ReadOnly m_dProduced As New Date(2026, 3, 14, 6, 15, 0)

    Private Sub NewLot(strStatus As String, Optional strSalesOrder As String = Nothing)
        ' Tonnes of 1.5 is what the imports are expected to copy into BagWeight. The same product
        ' code fills both stock-code columns. The production date and time go in separate columns,
        ' and the tests expect them joined back into m_dProduced.
        Exec(BIM, "INSERT INTO vw_Lot_Assay_Data ([Sample Ref], StockLotNumber, Tonnes, [BWIP StockCode], LotNumberStatus, [Sales Order], [Pline-8 Date Entered], BFGStockCode, BaggingLine, ProductionDate, ProductionTime) VALUES (@p0, @p1, 1.5, @p2, @p3, @p4, @p5, @p2, 'Bag Line 2', @p6, @p7)",
             "S " & m_strKey, "L" & m_strKey, "P" & m_strKey, strStatus, strSalesOrder, Date.Today, m_dProduced.Date, m_dProduced.TimeOfDay)
    End Sub

    Private Function NewBag(strStatus As String, dProduced As Date) As Guid
        Dim gBag = Guid.NewGuid()
        ' Makes sure the status exists, because the bag insert selects its StatusID by description
        ' and inserts nothing if no status matches.
        Exec(WMS, "INSERT INTO Status (StatusID, StatusDescription) SELECT NEWID(), CAST(@p0 AS nvarchar(100)) WHERE NOT EXISTS (SELECT 1 FROM Status WHERE StatusDescription = @p0)", strStatus)
        Exec(WMS, "INSERT INTO Bag (BagGuid, BagID, ProductCode, BagWeight, LocationID, StatusID, BagProducedDate, BaggingLine) SELECT @p0, @p1, @p2, 2, @p3, StatusID, @p5, 'Bag Line 3' FROM Status WHERE StatusDescription = @p4",
             gBag, "L" & m_strKey, "P" & m_strKey, m_gLocation, strStatus, dProduced)
        Return gBag
    End Function

    Private Function Mails() As String()
        ' Files are sorted by path, so Last() in the daily-figures test takes the file whose name
        ' sorts last.
        Return Directory.GetFiles(m_ssServer.MailFolder, "*.eml").OrderBy(Function(f) f).Select(AddressOf File.ReadAllText).ToArray()
    End Function

    <Fact>
    Public Sub ImportSamplesMakesSamplesAndBagsFromLots()
        NewLot("In Stock BWIP")
        RunTask("WMS Import Samples")
        ' The sample must come out Pending, with the lot's product code as its description.
        Dim gSample = CType(Exec(WMS, "SELECT SampleGuid FROM Sample s INNER JOIN SampleState ss ON ss.SampleStateID = s.SampleStateID WHERE SampleCode = @p0 AND SampleDescription = @p1 AND SampleStateDescription = 'Pending'", "S" & m_strKey, "P" & m_strKey), Guid)
        ' The bag must carry the lot's tonnes, its status and produced date, BWIP's location, and
        ' a link to the new sample.
        Assert.Equal(gSample, CType(Exec(WMS, "SELECT SampleGuid FROM Bag b INNER JOIN Status s ON s.StatusID = b.StatusID WHERE BagID = @p0 AND BagWeight = 1.5 AND StatusDescription = 'In Stock BWIP' AND LocationID = @p1 AND BagProducedDate = @p2", "L" & m_strKey, m_gLocation, m_dProduced), Guid))
        Assert.NotEqual("", CStr(Exec(PCS, "SELECT fldConfigValue FROM Config WHERE fldConfigKey = 'LastSyncDate'")))
    End Sub

    <Fact>
    Public Sub ImportAllBagsTakesTheLotsStatus()
        ' The status is created first, so the import has to reuse the existing row rather than add
        ' a new one.
        Exec(WMS, "INSERT INTO Status (StatusID, StatusDescription) SELECT NEWID(), 'Lot Zeroed' WHERE NOT EXISTS (SELECT 1 FROM Status WHERE StatusDescription = 'Lot Zeroed')")
        NewLot("Lot Zeroed")
        RunTask("WMS Import All Bags")
        Dim gSample = CType(Exec(WMS, "SELECT SampleGuid FROM Sample s INNER JOIN SampleState ss ON ss.SampleStateID = s.SampleStateID WHERE SampleCode = @p0 AND SampleStateDescription = 'Lot Zeroed'", "S " & m_strKey), Guid)
        Assert.Equal(gSample, CType(Exec(WMS, "SELECT SampleGuid FROM Bag b INNER JOIN Status s ON s.StatusID = b.StatusID WHERE BagID = @p0 AND ProductCode = @p1 AND StatusDescription = 'Lot Zeroed' AND BagProducedDate = @p2", "L" & m_strKey, "P" & m_strKey, m_dProduced), Guid))
    End Sub

    <Fact>
    Public Sub ImportAllBagsAddsALotsStatusNotYetKnown()
        ' A status unique to this run, so the import has to create it.
        NewLot("New " & m_strKey)
        RunTask("WMS Import All Bags")
        Assert.Equal("New " & m_strKey, CStr(Exec(WMS, "SELECT StatusDescription FROM Bag b INNER JOIN Status s ON s.StatusID = b.StatusID WHERE BagID = @p0", "L" & m_strKey)))
    End Sub

    <Fact>
    Public Sub ImportOrdersMakesOrdersWithTheirLines()
        For intLine = 1 To 2
            Exec(BIM, "INSERT INTO vw_Sales_Orders ([Sales Order], [Line Number], Product, [Order Date], [Ordered Qty], [Despatched Qty], Status) VALUES (@p0, @p1, @p2, @p3, @p1 * 10, 0, @p4)",
                 "O" & m_strKey, intLine, "P" & intLine & m_strKey, Date.Today, "Open " & m_strKey)
        Next
        RunTask("WMS Import Orders")
        Dim gOrder = CType(Exec(WMS, "SELECT OrderGuid FROM [Order] o INNER JOIN Customer c ON c.CustomerID = o.CustomerID INNER JOIN Status s ON s.StatusID = o.StatusID WHERE OrderID = @p0 AND CustomerName = 'TALDERIA' AND StatusDescription = @p1", "O" & m_strKey, "Open " & m_strKey), Guid)
        Assert.Equal(20D, CDec(Exec(WMS, "SELECT OrderedQty FROM OrderDetail WHERE OrderID = @p0 AND OrderLineNumber = 2 AND ProductCode = @p1", gOrder, "P2" & m_strKey)))
        ' The order's totals are worked out from its saved lines and their bags: none here.
        Assert.Equal(0D, CDec(Exec(WMS, "SELECT DispatchedWeight FROM [Order] WHERE OrderGuid = @p0", gOrder)))
    End Sub

    <Fact>
    Public Sub SyncOrdersPutsSoldBagsOnTheirOrderLines()
        Dim gOrder = Guid.NewGuid(), gDetail = Guid.NewGuid()
        ' An order with one open line for this run's product, with nothing picked and no weight
        ' dispatched yet.
        Exec(WMS, "INSERT INTO [Order] (OrderGuid, OrderID, CustomerID, OrderDate, OrderedQty, DispatchedQty, DispatchedWeight, StatusID) VALUES (@p0, @p1, @p0, @p4, 1, 0, 0, @p0); INSERT INTO OrderDetail (OrderDetailID, OrderID, ProductCode, OrderLineNumber, OrderedQty, PickedQty, StatusID) VALUES (@p2, @p0, @p3, 1, 1, 0, @p0)", gOrder, "O" & m_strKey, gDetail, "P" & m_strKey, Date.Today)
        Dim gBag = NewBag("In Stock BFG", Date.Now)
        ' Marking the lot Sold against this run's order is what the sync reads to attach matching
        ' bags.
        NewLot("Sold", "O" & m_strKey)
        RunTask("WMS Sync Orders")
        Assert.Equal(gDetail, CType(Exec(WMS, "SELECT OrderDetailID FROM Bag WHERE BagGuid = @p0", gBag), Guid))
        Assert.Equal(1D, CDec(Exec(WMS, "SELECT PickedQty FROM OrderDetail WHERE OrderDetailID = @p0", gDetail)))
        ' The order's dispatched weight becomes the one linked bag's weight, which NewBag sets to
        ' 2.
        Assert.Equal(2D, CDec(Exec(WMS, "SELECT DispatchedWeight FROM [Order] WHERE OrderGuid = @p0", gOrder)))
    End Sub

    <Fact>
    Public Sub EmailMisclassifiedBagsMailsThemOnce()
        Dim gBag = NewBag("In Stock BWIP", Date.Now)
        RunTask("WMS Email Misclassified Bags")
        ' Single() requires exactly one mail with this subject. The attached workbook must list
        ' the bag's lot number.
        Using wbReport = MailedWorkbook(Mails().Single(Function(m) m.Contains("Subject: Misclassified Bags")))
            Assert.Contains(wbReport.Worksheets.First().CellsUsed(), Function(c) c.GetString() = "L" & m_strKey)
        End Using
        ' The task also flags the bag it reported.
        Assert.True(CBool(Exec(WMS, "SELECT IsMisclassified FROM Bag WHERE BagGuid = @p0", gBag)))
    End Sub

    <Fact>
    Public Sub EmailBagsNotScannedListsTodaysBagsStillInBwip()
        ' The bag is produced now and left in BWIP, which is what this report lists.
        NewBag("In Stock BWIP", Date.Now)
        RunTask("WMS Email Bags Not Scanned")
        Using wbReport = MailedWorkbook(Mails().Single())
            Assert.Contains(wbReport.Worksheets.First().CellsUsed(), Function(c) c.GetString() = "L" & m_strKey)
        End Using
    End Sub

    <Fact>
    Public Sub DailyFiguresCountYesterdaysBagMovementsAndAreSentAtSixOnly()
        ' One movement from BWIP's location to BFG's location at 08:00 yesterday.
        Exec(WMS, "INSERT INTO Journal (JournalType, RecordID, JournalDate, LocationFromID, LocationToID) SELECT 'BagMovement', @p0, @p1, @p2, LocationID FROM Location l INNER JOIN Warehouse w ON w.WarehouseID = l.WarehouseID WHERE WarehouseName = 'BFG'",
             "L" & m_strKey, Date.Today.AddDays(-1).AddHours(8), m_gLocation)
        ' The expected count is read from the table over yesterday's 06:00 to 18:00 window, not
        ' fixed at 1, so earlier rows in that window are counted too.
        Dim intMoved = CInt(Exec(WMS, "SELECT COUNT(*) FROM Journal WHERE JournalType = 'BagMovement' AND JournalDate >= @p0 AND JournalDate < @p1", Date.Today.AddDays(-1).AddHours(6), Date.Today.AddDays(-1).AddHours(18)))
        Dim blnSix = Date.Now.Hour = 6
        RunTask("WMS Email Daily Figures")
        ' The scheduled task mails only when run during the 06:00 hour. At any other hour it sends
        ' nothing.
        Assert.Equal(If(blnSix, 1, 0), Mails().Length)
        ' The test variant sends the same mail regardless of the hour.
        RunTask("WMS Test Email Daily Figures")
        ' Undoes quoted-printable encoding: soft line breaks ("=" before CRLF) are removed and
        ' "=3D" becomes "=", so the HTML can be matched as written.
        Dim strBody = Mails().Last().Replace("=" & vbCrLf, "").Replace("=3D", "=")
        Assert.Contains("Subject: Daily Figures Mail", strBody)
        ' Whitespace is allowed between the route cell and the count cell.
        Assert.Matches("<td>BWIP to BFG</td>\s*<td>" & intMoved & "</td>", strBody)
    End Sub

End Class
