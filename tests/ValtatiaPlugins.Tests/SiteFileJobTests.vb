Imports System.IO

''' <summary>Part 006's tasks that read the site's files (SQL scripts, report designs) from the service's program folder,
''' where the build puts them: each run as a user runs it, with the PCS service stand-in's own program.</summary>
Public Class SiteFileJobTests
    ''' <summary>
    ''' Connection string for the accounting database that both the constructor's settings and the
    ''' tests' direct inserts and queries use, so the service under test and the assertions read the
    ''' same rows.
    ''' </summary>
    Private Const SYBIZ As String = "Data Source=127.0.0.1,14330;Initial Catalog=Sybiz;User ID=sa;Password=standin"
    ''' <summary>
    ''' Suffix that keeps this test's rows apart from earlier runs. xUnit builds a new instance for
    ''' each test, so every test gets its own key, and lookups by code, reference or name find only
    ''' that test's rows.
    ''' </summary>
    Private ReadOnly m_strKey As String = NewKey()

    ''' <summary>
    ''' Runs before every test. It prepares the schemas, then sets alternating key/value settings on
    ''' PCS: both accounting connection settings point at the one database, and the last
    ''' purchase-order sync goes back one day so rows inserted now count as changed since it.
    ''' </summary>
    Public Sub New()
        ApplySchemas()
        SetConfig(PCS, "ConnectionStringSybiz", SYBIZ, "ConnectionStringSybizTransfer", SYBIZ, "LastSyncSybizPO", Date.Now.AddDays(-1).ToString("s"))
    End Sub

    ''' <summary>Runs PcsServiceHost.exe run "strTask", at intHour o'clock local time when given, and gives back what it logged.</summary>
    Friend Shared Function RunService(strTask As String, Optional intHour As Integer = -1) As String
        ' Climbs four folders from the test output folder to reach the host executable's debug
        ' build.
        Dim strHost = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "stubs", "PcsServiceHost", "bin", "Debug", "PcsServiceHost.exe")
        ' Both the executable path and the task name are quoted so that task names with spaces
        ' reach the host as one argument. Output is redirected so the log can be returned.
        Dim psiHost As New ProcessStartInfo("mono", $"""{strHost}"" run ""{strTask}""") With {.UseShellExecute = False, .RedirectStandardOutput = True}
        If intHour >= 0 Then
            ' Picks a whole-hour UTC offset that makes local time fall in hour intHour. The +36
            ' keeps the dividend positive, because VB's Mod takes the dividend's sign, and the
            ' result lies in -12..11. For intHour 23 at 05 UTC: (23-5+36) Mod 24 - 12 = -6.
            Dim intOffset = (intHour - Date.UtcNow.Hour + 36) Mod 24 - 12
            ' Etc/GMT names invert the sign, so offset -6 becomes "Etc/GMT+6", which is UTC-6, and
            ' 05 UTC reads as 23 local. A positive offset such as 10 gives "Etc/GMT-10".
            psiHost.EnvironmentVariables("TZ") = "Etc/GMT" & If(intOffset > 0, "-", "+") & Math.Abs(intOffset)
        End If
        Using pHost = Process.Start(psiHost)
            ' Reads all output before waiting for exit. Waiting first could block for good once
            ' the child fills the redirected pipe.
            Dim strLog = pHost.StandardOutput.ReadToEnd()
            pHost.WaitForExit()
            ' A non-zero exit fails the test and shows the whole log as the message.
            Assert.True(pHost.ExitCode = 0, strLog)
            Return strLog
        End Using
    End Function

    ''' <summary>A purchase order of 10 of the product, 4 of them delivered.</summary>
    Private Function NewSybizPurchaseOrder(intProduct As Integer, strLocation As String) As Integer
        ' Each insert ends with SELECT SCOPE_IDENTITY() cast to int, so Exec returns the new row's
        ' identity. The supplier's id then feeds the order, and the order's id feeds the line.
        Dim intSupplier = CInt(Exec(SYBIZ, "INSERT INTO cr.Supplier (Code, Name, IsActive, Telephone1, Email, LastModifiedOn) VALUES (@p0, 'S', @p1, '', '', @p2); SELECT CAST(SCOPE_IDENTITY() AS int)", "S" & m_strKey, True, Date.Now))
        Dim intOrder = CInt(Exec(SYBIZ, "INSERT INTO cr.PurchaseOrderExpanded (PurchaseOrderNumber, SupplierId, InvoiceSupplierId, TransactionDate, DeliveryDate, Reference, LastModifiedOn) VALUES (@p0, @p1, @p1, @p2, @p2, @p3, @p4); SELECT CAST(SCOPE_IDENTITY() AS int)",
                                 "PO" & m_strKey, intSupplier, Date.Now, "R" & m_strKey, Date.Now))
        ' A single line: 10 ordered, 4 delivered, at 2.5 each. The order number and reference
        ' carry the test key, and the tests look the order up by them later.
        Exec(SYBIZ, "INSERT INTO cr.PurchaseOrderLineExpanded (PurchaseOrderId, [LineNo], ProductId, ProductCode, LocationDescription, QuantityOrdered, QuantityDelivered, UnitCost) VALUES (@p0, 1, @p1, @p2, @p3, 10, 4, 2.5)",
             intOrder, intProduct, "P" & m_strKey, strLocation)
        Return intOrder
    End Function

    ''' <summary>
    ''' End-to-end check: import the purchase order into PCS, receive it there, export it, and
    ''' confirm the receipt comes back as a delivery line with the order marked exported.
    ''' </summary>
    <Fact>
    Public Sub SybizExportDataHandsAReceivedPurchaseOrderToSybizAsADelivery()
        ' The purchase order as the Sybiz import brings it in (its lines with no sales order), then received and completed at the plant.
        Dim intProduct = AccountingJobTests.NewSybizProduct("P" & m_strKey, 0, False)
        ' An empty location description is passed as the line's location.
        Dim intOrder = NewSybizPurchaseOrder(intProduct, "")
        RunService("Sybiz Import PCS Data")
        ' PCS keys orders by a GUID. The cast to nvarchar lets the value come back as text, which
        ' is then parsed into a Guid for the later parameters.
        Dim gOrder = New Guid(CStr(Exec(PCS, "SELECT CAST(OrderID AS nvarchar(50)) FROM [Order] WHERE OrderNumber = @p0", "PO" & m_strKey)))
        ' Receives 5 on the line and completes the order, which is the state the export run acts
        ' on. The assertion below expects exactly this 5 as the delivered quantity.
        Exec(PCS, "UPDATE OrderDetail SET OrderDetailsQTYReceived = 5 WHERE OrderID = @p0; UPDATE [Order] SET OrderIsCompleted = @p1 WHERE OrderID = @p0", gOrder, True)
        RunService("Sybiz Export Data")

        ' The delivery is found by the purchase order's reference ("R" plus the key), which the
        ' export carries across.
        Dim intDelivery = CInt(Exec(SYBIZ, "SELECT PurchaseDeliveryId FROM ABS.PurchaseDelivery WHERE Reference = @p0", "R" & m_strKey))
        Assert.Equal(5D, CDec(Exec(SYBIZ, "SELECT QuantityDeliver FROM ABS.PurchaseDeliveryLine WHERE PurchaseDeliveryId = @p0 AND SourceOrderId = @p1 AND ProductId = @p2", intDelivery, intOrder, intProduct)))
        Assert.True(CBool(Exec(PCS, "SELECT OrderIsExported FROM [Order] WHERE OrderID = @p0", gOrder)))
    End Sub

    ''' <summary>Run at 23:00 local time, when its price (after 22:00) and stock (after 20:00) steps run too.</summary>
    <Fact>
    Public Sub CyreBexDataSyncAddsEmployeesTransfersPricesAndStock()
        ' The price step reads this last-sync time, so it is set a day back for this test only.
        SetConfig(PCS, "LastSyncSybizProductPrice", Date.Now.AddDays(-1).ToString("s"))
        ' A random operator code in 10000..32766, since Next's upper bound is exclusive, so the
        ' code fits a Short.
        Dim intUser = New Random().Next(10000, Short.MaxValue)
        ' Removes any PCS operator left with this code, so the assertion reads the name this run
        ' imports and not an old one.
        Exec(PCS, "DELETE FROM Operator WHERE fldOperatorCode = @p0", intUser)
        Exec(SYBIZ, "DELETE FROM sy.Users WHERE UserId = @p0; INSERT INTO sy.Users (UserId, UserName, IsActive) VALUES (@p0, @p1, @p2)", intUser, "Ann " & m_strKey, True)
        ' A sales order whose line has 3 back-ordered, moving from 'Store' to 'Shop'. The sync is
        ' expected to turn it into a PCS transfer request for 3.
        Dim intSalesOrder = CInt(Exec(SYBIZ, "INSERT INTO DR.SalesOrderExpanded (SalesOrderNumber, TransactionDate) VALUES (@p0, @p1); SELECT CAST(SCOPE_IDENTITY() AS int)", "SO" & m_strKey, Date.Now))
        Exec(SYBIZ, "INSERT INTO DR.SalesOrderLineExpanded (SalesOrderId, [LineNo], ProductCode, QuantityBackOrderedIncludingSaved, SourceLocationDescription, LocationDescription) VALUES (@p0, 1, @p1, 3, 'Store', 'Shop')", intSalesOrder, "P" & m_strKey)
        ' The product at a location of both systems: 12 on hand in Sybiz, 2 of them held; its prices by price scale.
        Exec(PCS, "INSERT INTO Product (fldProductCode, fldProductGrade, fldProductPackage, fldProductEANBarcode, fldProductPrice) VALUES (@p0, '', '', 0, 1)", "P" & m_strKey)
        ' PCS and the accounting system share the location only by its description, so both rows
        ' use "Room " plus the key.
        Exec(PCS, "INSERT INTO PalletLocation (fldPalletLocationDescription, fldPalletLocationActive) VALUES (@p0, @p1)", "Room " & m_strKey, True)
        Dim intLocation = CInt(Exec(SYBIZ, "INSERT INTO ic.Location (Code, Description, IsActive) VALUES (@p0, @p1, @p2); SELECT CAST(SCOPE_IDENTITY() AS int)", "L" & m_strKey, "Room " & m_strKey, True))
        Dim intProduct = AccountingJobTests.NewSybizProduct("P" & m_strKey, 0, False)
        ' 12 on hand with 2 held. The stock assertion expects 10, so the held quantity is taken
        ' off the on-hand figure.
        Exec(SYBIZ, "INSERT INTO ic.ProductBalance (ProductId, LocationId, Quantity, QuantityHeld) VALUES (@p0, @p1, 12, 2)", intProduct, intLocation)
        ' Three scales: 12.5, 0 and 9.95. The zero price is skipped and 9.95 is the smallest of
        ' the rest, which is the product price asserted below.
        For Each kvPrice In {("Web Price Incl", 12.5D), ("Cheaper In Store Price Incl", 0D), ("Retail Price Incl", 9.95D)}
            ' Each scale is added only if missing, and MIN(PriceScaleId) picks one id even when
            ' several scales already share that description.
            Exec(SYBIZ, "INSERT INTO ic.PriceScale (Description) SELECT CAST(@p0 AS nvarchar(100)) WHERE NOT EXISTS (SELECT 1 FROM ic.PriceScale WHERE Description = @p0);" &
                 " INSERT INTO ic.ProductPrice (ProductId, PriceScaleId, Price) SELECT @p1, MIN(PriceScaleId), @p2 FROM ic.PriceScale WHERE Description = @p0", kvPrice.Item1, intProduct, kvPrice.Item2)
        Next
        RunService("CyreBexDataSync", 23)

        Assert.Equal("Ann " & m_strKey, Exec(PCS, "SELECT fldOperatorName FROM Operator WHERE fldOperatorCode = @p0", intUser))
        Assert.Equal(3D, CDec(Exec(PCS, "SELECT TransferRequestQty FROM Transfer WHERE SalesOrderNumber = @p0 AND ProductCode = @p1 AND TransferFromLocation = 'Store' AND TransferToLocation = 'Shop'", "SO" & m_strKey, "P" & m_strKey)))
        ' The lowest price that is not zero.
        Assert.Equal(9.95D, CDec(Exec(PCS, "SELECT fldProductPrice FROM Product WHERE fldProductCode = @p0", "P" & m_strKey)))
        ' Stock is summed across transactions at the location, joined by its description, so the
        ' check holds however many transaction rows the sync writes.
        Assert.Equal(10D, CDec(Exec(PCS, "SELECT SUM(t.StockQty) FROM [Transaction] t INNER JOIN TransactionAdditional a ON a.fldTransactionID = t.fldTransactionID INNER JOIN PalletLocation l ON l.fldPalletLocationID = a.fldPalletLocationID WHERE t.fldProductCode = @p0 AND l.fldPalletLocationDescription = @p1",
                                     "P" & m_strKey, "Room " & m_strKey)))
    End Sub

    ''' <summary>
    ''' The submission job reads its recipient and journal from the WMS database, sends the grouped
    ''' samples as one mailed report, and flags them sent.
    ''' </summary>
    <Fact>
    Public Sub SampleSubmissionQueuesAMailWithTheReportOfItsSamples()
        ' The WMS database on the same server, which the job reaches through the PCS setting set
        ' next.
        Const WMS As String = "Data Source=127.0.0.1,14330;Initial Catalog=WMS;User ID=sa;Password=standin"
        SetConfig(PCS, "SQLConnectionSMS", WMS)
        ' Delete then insert, so exactly one recipient row exists whatever earlier runs left
        ' behind.
        Exec(WMS, "DELETE FROM Config WHERE ConfigKey = 'SMTPEmailTo'; INSERT INTO Config (ConfigKey, ConfigValue) VALUES ('SMTPEmailTo', 'lab@localhost')")
        ' One grouping id ties both samples into a single submission.
        Dim gGroup = Guid.NewGuid()
        For intSample = 1 To 2
            ' Journal dates a minute apart (1 and 2 minutes from now) fix the submission order
            ' that the report assertion depends on.
            Exec(WMS, "INSERT INTO Journal (JournalType, RecordID, JournalDate, GroupingID, SampleSubmissionSent) VALUES ('SampleSubmission', @p0, @p1, @p2, @p3)", "QC" & intSample & m_strKey, Date.Now.AddMinutes(intSample), gGroup, False)
        Next
        RunService("WMS Email Sample Submission")

        ' MAX takes the newest matching mail, because earlier runs may have queued mails with the
        ' same recipient and subject pattern.
        Dim intMail = CInt(Exec(PCS, "SELECT MAX(EmailQueueID) FROM EmailQueue WHERE EmailQueueTo = 'lab@localhost' AND EmailQueueSubject LIKE 'Sample Submission Form %'"))
        ' The report stand-in writes the data it was given: the sample numbers in submission order, three to a row.
        Dim strReport = Text.Encoding.UTF8.GetString(CType(Exec(PCS, "SELECT EmailQueueAttachmentContent FROM EmailQueueAttachment WHERE EmailQueueID = @p0 AND EmailQueueAttachmentMimeType = 'application/pdf'", intMail), Byte()))
        Assert.Contains("rptSampleSubmission.rpt", strReport)
        ' The record ids are "QC1"+key and "QC2"+key, so the substring "1key<tab>2key<tab>" proves
        ' both ids appear in order, next to each other on one row.
        Assert.Contains($"1{m_strKey}{vbTab}2{m_strKey}{vbTab}", strReport)
        Assert.NotNull(Exec(PCS, "SELECT EmailQueueAttachmentID FROM EmailQueueAttachment WHERE EmailQueueID = @p0 AND EmailQueueAttachmentFileName LIKE '%.xlsx'", intMail))
        Assert.True(CBool(Exec(WMS, "SELECT SampleSubmissionSent FROM Journal WHERE GroupingID = @p0 AND RecordID = @p1", gGroup, "QC1" & m_strKey)))
    End Sub

End Class
