Imports System.Data.SqlClient
Imports System.IO

''' <summary>Runs part 006's tasks as the PCS service stand-in does, on the SQL Server stand-in (started by .ci/run).</summary>
Public Module JobHost
    Public Const PCS As String = "Data Source=127.0.0.1,14330;Initial Catalog=PCS;User ID=sa;Password=standin"
    Public Const SMS As String = "Data Source=127.0.0.1,14330;Initial Catalog=SMS;User ID=sa;Password=standin"

    Public Function Exec(strConnection As String, strSql As String, ParamArray arrValues As Object()) As Object
        Using scConnection As New SqlConnection(strConnection), scCommand As New SqlCommand(strSql, scConnection)
            For i = 0 To arrValues.Length - 1
                ' Nothing is sent as DBNull, so a missing value reaches SQL as NULL.
                scCommand.Parameters.AddWithValue("@p" & i, If(arrValues(i), DBNull.Value))
            Next
            scConnection.Open()
            Return scCommand.ExecuteScalar()
        End Using
    End Function

    ''' <summary>Pairs of key and value in the Config table of the PCS or SMS database.</summary>
    Public Sub SetConfig(strConnection As String, ParamArray arrPairs As String())
        ' The array is read as key, value pairs, so it must hold an even count; with an odd count,
        ' reading the last key's value goes past the end and throws. Delete-then-insert in one
        ' batch means a repeated call replaces the value.
        For i = 0 To arrPairs.Length - 1 Step 2
            Exec(strConnection, "DELETE FROM Config WHERE fldConfigKey = @p0; INSERT INTO Config (fldConfigKey, fldConfigValue) VALUES (@p0, @p1)", arrPairs(i), arrPairs(i + 1))
        Next
    End Sub

    ''' <summary>Runs the task by its name with Key=Value parameters, as the host does, and gives back what it logged.</summary>
    Public Function RunTask(strTask As String, Optional hsSettings As PcsServiceHost.HostSettings = Nothing, Optional arrParams As String() = Nothing) As String
        ' A new temp file receives the task's log. After the log target is reset, the file is read
        ' back whole.
        Dim strLog = Path.GetTempFileName()
        Valtatia.Logging.Log.LogFile = strLog
        Dim pcCatalog As New PcsServiceHost.PluginCatalog({AppDomain.CurrentDomain.BaseDirectory})
        ' Each entry splits at its first equals sign, so values may themselves contain one: a=b=c
        ' gives key a and value b=c. A key given twice makes ToDictionary throw.
        Dim dicParams = If(arrParams, {}).ToDictionary(Function(s) s.Split("="c)(0), Function(s) s.Substring(s.IndexOf("="c) + 1))
        ' Settings the caller passes are changed in place. A PCS connection string already set is
        ' kept, while the SMS one is always overwritten.
        hsSettings = If(hsSettings, New PcsServiceHost.HostSettings)
        hsSettings.PcsConnectionString = If(hsSettings.PcsConnectionString, PCS)
        hsSettings.SmsConnectionString = SMS
        Try
            PcsServiceHost.TaskRunner.RunAsync(pcCatalog, pcCatalog.FindTask(strTask), dicParams, hsSettings).Wait()
        Finally
            Valtatia.Logging.Log.LogFile = Nothing
        End Try
        Return File.ReadAllText(strLog)
    End Function

    ''' <summary>
    ''' This flag is module-level, so the schemas are applied once per test run however many test
    ''' classes call ApplySchemas.
    ''' </summary>
    Private m_blnSchemaApplied As Boolean

    ''' <summary>Brings the PCS database up to the loaded plug-ins' schemas, as the host does when it starts, before a test seeds rows.</summary>
    Public Sub ApplySchemas()
        If m_blnSchemaApplied Then Return
        ' Each loaded assembly's schema sources are applied in turn to the shared PCS database.
        For Each dssSource In New PcsServiceHost.PluginCatalog({AppDomain.CurrentDomain.BaseDirectory}).Assemblies.SelectMany(AddressOf PcsServiceHost.PluginCatalog.SchemaSources)
            PcsServiceHost.SchemaUpdater.Apply(PCS, dssSource.GetPcsDatabaseSchemaXml())
        Next
        ' The flag is set only after every source has been applied. If one fails, the flag stays
        ' false and the next call tries again.
        m_blnSchemaApplied = True
    End Sub

    Public Function NewKey() As String
        ' Takes the first 8 hex digits of a new GUID and upper-cases them.
        Return Guid.NewGuid().ToString("N").Substring(0, 8).ToUpper()
    End Function

    Public Function NewTransaction(strProduct As String, decWeight As Decimal, blnSold As Boolean) As Long
        ' Inserts a one-piece transaction stamped with the current time and returns its bigint key
        ' as a Long.
        Return CLng(Exec(PCS, "INSERT INTO [Transaction] (fldProductCode, fldTransactionDateTime, fldTransactionNetWeight, fldTransactionPieces, fldTransactionSold) VALUES (@p0, @p1, @p2, 1, @p3); SELECT CAST(SCOPE_IDENTITY() AS bigint)",
                         strProduct, Date.Now, decWeight, blnSold))
    End Function

    ''' <summary>The first .xlsx attachment of a mail the SMTP stand-in wrote.</summary>
    Public Function MailedWorkbook(strMail As String) As ClosedXML.Excel.XLWorkbook
        ' Finds the first "attachment" in any case, then the first .xlsx after it, then the blank
        ' line after that, where the base64 body starts. The body runs up to the next "--"
        ' boundary, and the decoder skips the line breaks within it.
        Dim intStart = strMail.IndexOf(vbCrLf & vbCrLf, strMail.IndexOf(".xlsx", strMail.IndexOf("attachment", StringComparison.OrdinalIgnoreCase)))
        Return New ClosedXML.Excel.XLWorkbook(New MemoryStream(Convert.FromBase64String(strMail.Substring(intStart, strMail.IndexOf("--", intStart) - intStart))))
    End Function

    ''' <summary>An in-process SMTP stand-in on a free loopback port, taking mail without auth.</summary>
    Public Function StartSmtp() As SmtpServerStandIn.SmtpServer
        ' Port 0 lets the server take a free port, which is read back through Port. Mail files go
        ' to a new folder under the temp path, named by a fresh key.
        Dim ssServer As New SmtpServerStandIn.SmtpServer(0, Path.Combine(Path.GetTempPath(), NewKey())) With {.AuthRequired = False}
        ssServer.Start()
        Return ssServer
    End Function
End Module

''' <summary>Part 006's PCS tasks, each started by its name through the PCS service stand-in.</summary>
Public Class PcsJobTests
    ''' <summary>
    ''' A fresh key for each test instance marks the rows this test creates.
    ''' </summary>
    Private ReadOnly m_strKey As String = NewKey()

    Public Sub New()
        ApplySchemas()
    End Sub

    <Fact>
    Public Sub ProductLevelUpdateCountsUnsoldTransactions()
        Dim strCode = "L" & m_strKey
        Exec(PCS, "INSERT INTO Product (fldProductCode, fldProductActive, fldProductPiecesDependent) VALUES (@p0, @p1, @p2)", strCode, True, False)
        ' Two unsold transactions of 1.5 and 2 and one sold transaction of 5. The level counts
        ' only the unsold ones: 2 pieces and 1.5 + 2 = 3.5 in weight.
        NewTransaction(strCode, 1.5D, False)
        NewTransaction(strCode, 2D, False)
        NewTransaction(strCode, 5D, True)
        ' The setting is fixed here so the result does not depend on a value left in Config by
        ' another run.
        SetConfig(PCS, "LevelIncludeNonTraceable", "FALSE")
        RunTask("PCS Product Level Update")
        Assert.Equal(2, CInt(Exec(PCS, "SELECT fldProductLevel FROM Product WHERE fldProductCode = @p0", strCode)))
        Assert.Equal(3.5D, CDec(Exec(PCS, "SELECT fldProductLevelWeight FROM Product WHERE fldProductCode = @p0", strCode)))
    End Sub

    <Fact>
    Public Sub SetDefaultValuesFillsEmptyProductFields()
        Dim strCode = "D" & m_strKey
        ' Only the code is given. The task has to fill the description with an empty string, mark
        ' the product active and set a price of 0.0001.
        Exec(PCS, "INSERT INTO Product (fldProductCode) VALUES (@p0)", strCode)
        RunTask("PCS Product Set Default Values")
        Assert.Equal("", CStr(Exec(PCS, "SELECT fldProductDescription FROM Product WHERE fldProductCode = @p0", strCode)))
        Assert.True(CBool(Exec(PCS, "SELECT fldProductActive FROM Product WHERE fldProductCode = @p0", strCode)))
        Assert.Equal(0.0001D, CDec(Exec(PCS, "SELECT fldProductPrice FROM Product WHERE fldProductCode = @p0", strCode)))
    End Sub

    <Fact>
    Public Sub ShelfLabelImportSendsActiveLabelsProducts()
        Dim strCode = "E" & m_strKey
        ' A random nine-digit EAN keeps this product's barcode apart from those of other runs.
        Exec(PCS, "INSERT INTO Product (fldProductCode, fldProductDescription, fldProductEANBarcode, fldProductPrice) VALUES (@p0, 'Rump', @p1, 1.99)", strCode, New Random().Next(100000000, 999999999))
        Exec(PCS, "INSERT INTO ElectronicShelfLabel (TagNumber, ProductCode, Active) VALUES (@p0, @p1, @p2)", "T" & m_strKey, strCode, True)
        ' The expected count covers every active label joined to a product in the database, not
        ' only this test's label, because the traced message is expected to report the whole set.
        Dim intTags = CInt(Exec(PCS, "SELECT COUNT(*) FROM ElectronicShelfLabel e INNER JOIN Product p ON e.ProductCode = p.fldProductCode WHERE e.Active = 1"))
        ' The task's Trace output is captured in a string writer. The listener is removed in
        ' Finally so later tests do not write into it.
        Dim swTrace As New StringWriter()
        Dim tlListener As New TextWriterTraceListener(swTrace)
        Trace.Listeners.Add(tlListener)
        Try
            RunTask("Electronic Shelf Label Import Data")
        Finally
            Trace.Listeners.Remove(tlListener)
        End Try
        Assert.Contains($"bind {intTags} tag(s)", swTrace.ToString())
    End Sub

    <Fact>
    Public Sub DataIntegrityReportListsProductsWithMissingGrades()
        Dim strCode = "I" & m_strKey
        ' A product with a grade but an empty package. The report's Missing Grades sheet should
        ' list it with the grade in column 1 and the code in column 2.
        Exec(PCS, "INSERT INTO Product (fldProductCode, fldProductGrade, fldProductPackage) VALUES (@p0, @p1, '')", strCode, "G" & m_strKey)
        ' The report goes beside the program.
        Dim strPrefix = Path.Combine(Windows.Forms.Application.StartupPath, "PCS_Data_Integrity_")
        ' The start time is one second back so the report from this run passes the last-write
        ' filter. Single then fails if no report matches, or more than one does.
        Dim dStart = Date.Now.AddSeconds(-1)
        RunTask("PCS Data Integrity")
        Dim strFile = Directory.GetFiles(Path.GetDirectoryName(strPrefix), Path.GetFileName(strPrefix) & "*.xlsx").Single(Function(f) File.GetLastWriteTime(f) >= dStart)
        Try
            Using wbReport As New ClosedXML.Excel.XLWorkbook(strFile)
                Dim wsGrades = wbReport.Worksheet("Missing Grades")
                Assert.Equal("PLU Code", wsGrades.Cell(1, 2).GetString())
                Assert.Contains(wsGrades.RowsUsed(), Function(r) r.Cell(2).GetString() = strCode AndAlso r.Cell(1).GetString() = "G" & m_strKey)
                ' The EAN sheet only has to exist; its rows are not checked.
                Assert.NotNull(wbReport.Worksheet("Product EAN not 12 or 7 digit"))
            End Using
        Finally
            File.Delete(strFile)
        End Try
    End Sub

    <Fact>
    Public Sub EdiFileImportingMakesPurchaseOrdersFromTenciaFiles()
        ' A temp folder named by the key is the root. Under it, the sub-root T holds the In, Done
        ' and Failed folders that the config names.
        Dim strRoot = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), m_strKey)).FullName
        Dim ssServer = StartSmtp()
        ' The SMTP settings point at the in-process server with no auth and no encryption. Success
        ' summaries and failure summaries go to different addresses.
        SetConfig(PCS, "EDIRootFolder", strRoot, "EDIMonitoringFolder", "In", "EDIProcessedFolder", "Done", "EDIErrorFolder", "Failed", "SMTPServer", "127.0.0.1", "SMTPPort", CStr(ssServer.Port),
                  "SMTPEmailMethod", "none", "SMTPEncryptionMethod", "None", "SMTPEmailFromEDI", "pcs@localhost", "SMTPEmailToEDIImportSuccess", "edi@localhost", "SMTPEmailToEDIImportFailed", "edierr@localhost")
        Exec(PCS, "INSERT INTO Supplier (fldSupplierCode, fldSupplierName) VALUES (@p0, 'S')", "S" & m_strKey)
        ' Order A is already there, neither exported nor received, so the file's lines replace its own.
        Dim gOrder = Guid.NewGuid()
        ' Order A starts with one line of 9 for product P, with nothing received.
        Exec(PCS, "INSERT INTO [Order] (OrderID, OrderNumber, OrderIsExported, OrderIsInactive) VALUES (@p0, @p1, @p2, @p2); INSERT INTO OrderDetail (OrderDetailID, OrderID, ProductCode, OrderDetailsQTY, OrderDetailsQTYReceived) VALUES (NEWID(), @p0, @p3, 9, 0)",
             gOrder, "A" & m_strKey, False, "P" & m_strKey)
        Exec(PCS, "INSERT INTO Product (fldProductCode, fldProductWeightBase, fldProductTax) VALUES (@p0, @p1, @p1)", "P" & m_strKey, False)
        Directory.CreateDirectory(Path.Combine(strRoot, "T", "In"))
        ' Each file line fills the template with the order number, the key (giving supplier S plus
        ' key), line number 1, the product code and the quantity. Order B uses product X, which
        ' has no row.
        Dim strLine = "1,PO,{0},,S{1},Supplier,,,,,3000,20240105,20240107,{2},S,{3},Rump,{4},A,9.5"
        File.WriteAllLines(Path.Combine(strRoot, "T", "In", "po.txt"), {String.Format(strLine, "A" & m_strKey, m_strKey, 1, "P" & m_strKey, 3),
                                                                        String.Format(strLine, "B" & m_strKey, m_strKey, 1, "X" & m_strKey, 1)})
        ' The ediname parameter picks the file layout, and subrootfolder picks the folder under
        ' the root.
        RunTask("PCS EDI File Importing", arrParams:={"ediname=tencia", "subrootfolder=T"})
        ssServer.Stop()
        ' The sum over order A's lines for P is 3, the file's quantity, and not 9 + 3. So the old
        ' line was replaced, not kept beside the new one.
        Assert.Equal(3D, CDec(Exec(PCS, "SELECT SUM(OrderDetailsQTY) FROM OrderDetail WHERE OrderID = @p0 AND ProductCode = @p1", gOrder, "P" & m_strKey)))
        ' The order whose product is unknown fails, so the file goes to the error folder.
        Assert.Null(Exec(PCS, "SELECT OrderID FROM [Order] WHERE OrderNumber = @p0", "B" & m_strKey))
        Assert.True(File.Exists(Path.Combine(strRoot, "T", "Failed", "po.txt")))
        Assert.False(File.Exists(Path.Combine(strRoot, "T", "In", "po.txt")))
        ' Each summary is mailed to its own recipient, under the subject that names the sub-root folder.
        Dim arrMails = Directory.GetFiles(ssServer.MailFolder, "*.eml").Select(AddressOf File.ReadAllText).ToArray()
        ' The success mail has to name order A.
        Assert.Contains(arrMails, Function(m) m.Contains("To: edi@localhost") AndAlso m.Contains("Subject: [Success] EDI Importing Log - T") AndAlso m.Contains("A" & m_strKey))
        Assert.Contains(arrMails, Function(m) m.Contains("To: edierr@localhost") AndAlso m.Contains("Subject: [Error] EDI Importing Log - T") AndAlso m.Contains("po.txt"))
    End Sub

    <Fact>
    Public Sub ProductLevelReportMailsTheExcelReport()
        Dim strCode = "R" & m_strKey
        ' The location description carries the key so the StorageLocations parameter below picks
        ' out only this location.
        Dim intLocation = CInt(Exec(PCS, "INSERT INTO PalletLocation (fldPalletLocationDescription) VALUES (@p0); SELECT CAST(SCOPE_IDENTITY() AS int)", "Loc" & m_strKey))
        Dim intCategory = CInt(Exec(PCS, "INSERT INTO ProductCategory (fldProductCategoryDescription) VALUES ('C'); SELECT CAST(SCOPE_IDENTITY() AS int)"))
        ' Species 77 is added only when missing, so reruns do not clash on the code.
        Exec(PCS, "INSERT INTO Specie (fldSpecieCode, fldSpecieDescription) SELECT 77, 'Beef' WHERE NOT EXISTS (SELECT 1 FROM Specie WHERE fldSpecieCode = 77)")
        Exec(PCS, "INSERT INTO Product (fldProductCode, fldProductDescription, fldProductValue, fldProductPrice, fldSpecieCode, fldProductCategoryID) VALUES (@p0, 'Rump', 1, 2, 77, @p1)", strCode, intCategory)
        ' An unsold transaction of 4 is placed at this test's location through its
        ' TransactionAdditional row.
        Exec(PCS, "INSERT INTO TransactionAdditional (TransactionAdditionalID, fldTransactionID, fldPalletLocationID) VALUES (NEWID(), @p0, @p1)", NewTransaction(strCode, 4D, False), intLocation)
        Dim ssServer = StartSmtp()
        ' Here the SMTP server, port and sender come through the host settings rather than Config.
        ' The parameters give the location, recipient, subject and file name.
        RunTask("PCS Product Level Report", New PcsServiceHost.HostSettings With {.SmtpServer = "127.0.0.1", .SmtpPort = ssServer.Port, .SmtpFrom = "pcs@localhost"},
                {"StorageLocations=Loc" & m_strKey, "MailSendTo=ops@localhost", "MailSubject=Levels " & m_strKey, "ReportFileName=Level", "ExportToMyDocument=False"})
        ssServer.Stop()
        ' Single requires exactly one mail in the server's folder.
        Dim strMail = File.ReadAllText(Directory.GetFiles(ssServer.MailFolder, "*.eml").Single())
        Assert.Contains("Subject: Levels " & m_strKey, strMail)
        Using wbReport = MailedWorkbook(strMail)
            Assert.Contains(wbReport.Worksheets.First().CellsUsed(), Function(c) c.GetString() = strCode)
        End Using
    End Sub

    <Fact>
    Public Sub ProductLevelReportFallsBackToDefaultSubjectAndFileName()
        ' The location named by this instance's new key has no row, yet the report is still
        ' expected to be mailed, once.
        Dim ssServer = StartSmtp()
        RunTask("PCS Product Level Report", New PcsServiceHost.HostSettings With {.SmtpServer = "127.0.0.1", .SmtpPort = ssServer.Port, .SmtpFrom = "pcs@localhost"},
                {"StorageLocations=Loc" & m_strKey, "MailSendTo=ops@localhost", "ExportToMyDocument=False"})
        ssServer.Stop()
        Dim strMail = File.ReadAllText(Directory.GetFiles(ssServer.MailFolder, "*.eml").Single())
        ' With no MailSubject or ReportFileName given, the defaults are used: this subject and an
        ' attachment name starting with Fresh_.
        Assert.Contains("Subject: PCS Product Level Report", strMail)
        Assert.Contains("filename=Fresh_", strMail)
    End Sub

    <Fact>
    Public Sub RemotePalletSyncCopiesNewRemotePallets()
        ' The remote site is another PCS database on the same server, its tables made by its own service.
        Const REMOTE As String = "Data Source=127.0.0.1,14330;Initial Catalog=RemotePCS;User ID=sa;Password=standin"
        ' The remote database gets the plug-in's schema the way its own service would create it.
        PcsServiceHost.SchemaUpdater.Apply(REMOTE, New Valtatia.PcsServicePlugins.SyleTia.DatabaseSchemaSource().GetPcsDatabaseSchemaXml())
        ' One pallet holding one transaction of 2 pieces with a net weight of 7.5.
        Dim lngPallet = CLng(Exec(REMOTE, "INSERT INTO Pallet (fldPalletState) VALUES (@p0); SELECT CAST(SCOPE_IDENTITY() AS bigint)", False))
        Dim lngSerial = CLng(Exec(REMOTE, "INSERT INTO [Transaction] (fldProductCode, fldTransactionDateTime, fldTransactionExpiryDate, fldTransactionPieces, fldTransactionNetWeight, fldExternalSerial) VALUES (@p0, @p1, @p1, 2, 7.5, 'X'); SELECT CAST(SCOPE_IDENTITY() AS bigint)", "P" & m_strKey, Date.Today))
        Exec(REMOTE, "INSERT INTO PalletDetails (fldPalletID, fldTransactionID) VALUES (@p0, @p1)", lngPallet, lngSerial)
        Dim gSite = Guid.NewGuid()
        ' The site's URL field holds the remote connection string, and @p1 fills both the site
        ' name and the supplier code.
        Exec(PCS, "INSERT INTO xDBSynch (DBSynchID, DBSynchSiteName, DBSynchURL, DBSynchSupplierCode, DBSynchIsActive, DBSynchIsPallet) VALUES (@p0, @p1, @p2, @p1, @p3, @p3)", gSite, "S" & m_strKey, REMOTE, True)
        Try
            ' The sync runs with a batch size of 1.
            RunTask("Remote Pallet Sync", arrParams:={"MaxBatchSize=1"})
        Finally
            ' The site is made inactive even if the task fails, so later runs of the task do not
            ' pick it up.
            Exec(PCS, "UPDATE xDBSynch SET DBSynchIsActive = @p1 WHERE DBSynchID = @p0", gSite, False)
        End Try
        ' The copy is found by supplier code, remote pallet ID and the remote transaction ID as
        ' text, and it carries the 7.5 weight.
        Assert.Equal(7.5D, CDec(Exec(PCS, "SELECT PalletRemoteWeight FROM PalletRemote WHERE PalletRemoteSupplierCode = @p0 AND PalletRemotePalletID = @p1 AND PalletRemoteSerial = @p2", "S" & m_strKey, lngPallet, CStr(lngSerial))))
        Assert.NotNull(Exec(PCS, "SELECT DBSynchLastPalletRowVersion FROM xDBSynch WHERE DBSynchID = @p0", gSite))
    End Sub

    <Fact>
    Public Sub SybizStocktakeExportSendsTodaysCountsPerLocation()
        ' The accounting system's database is a database on the same server, both for reading and for its import tables.
        Const SYBIZ As String = "Data Source=127.0.0.1,14330;Initial Catalog=Sybiz;User ID=sa;Password=standin"
        ' The read connection and the transfer connection both point at the same catalog.
        SetConfig(PCS, "ConnectionStringSybiz", SYBIZ, "ConnectionStringSybizTransfer", SYBIZ)
        Dim strCode = "K" & m_strKey
        Dim intLocation = CInt(Exec(PCS, "INSERT INTO PalletLocation (fldPalletLocationDescription) VALUES (@p0); SELECT CAST(SCOPE_IDENTITY() AS int)", "Loc" & m_strKey))
        ' The product is marked as not traceable.
        Exec(PCS, "INSERT INTO ProductAdditional (ProductAdditionalID, ProductCode, ProductTraceble) VALUES (NEWID(), @p0, @p1)", strCode, False)
        ' Two counts of 3 and 4 for the same product at the same location.
        For Each intQty In {3, 4}
            Exec(PCS, "INSERT INTO StockTake (fldStockTakeDate, fldStockTakeProductDescription, fldStockTakeProductCode, fldStockTakeProductBarCode, fldStockTakeProductQty, fldStockTakeLocationID) VALUES (@p0, 'Rump', @p1, 'x', @p2, @p3)",
                 Date.Now, strCode, intQty, intLocation)
        Next
        Dim intSybizLocation = CInt(Exec(SYBIZ, "INSERT INTO ic.Location (Code, Description, IsActive) VALUES (@p0, @p0, @p1); SELECT CAST(SCOPE_IDENTITY() AS int)", "Loc" & m_strKey, True))
        Dim intSybizProduct = CInt(Exec(SYBIZ, "INSERT INTO ic.Product (Code, IsActive) VALUES (@p0, @p1); SELECT CAST(SCOPE_IDENTITY() AS int)", strCode, True))
        RunTask("Sybiz Export Stocktake Test")
        ' The two counts are summed into one line at the matching location: 3 + 4 = 7.
        Assert.Equal(7D, CDec(Exec(SYBIZ, "SELECT Quantity FROM ABS.StocktakeLine l INNER JOIN ABS.Stocktake s ON s.StocktakeId = l.StocktakeId WHERE s.LocationId = @p0 AND l.ProductId = @p1", intSybizLocation, intSybizProduct)))
        ' The summed line carries the latest count's ID, and that count is marked as exported.
        Assert.Equal("Committed", Exec(PCS, "SELECT StockTakeNote FROM StockTake WHERE fldStockTakeID = (SELECT MAX(fldStockTakeID) FROM StockTake WHERE fldStockTakeProductCode = @p0)", strCode))
    End Sub

    <Fact>
    Public Sub SybizStocktakeExportSkipsUnknownGs1BarcodesAndFillsLaterLines()
        Const SYBIZ As String = "Data Source=127.0.0.1,14330;Initial Catalog=Sybiz;User ID=sa;Password=standin"
        SetConfig(PCS, "ConnectionStringSybiz", SYBIZ, "ConnectionStringSybizTransfer", SYBIZ)
        Dim strCode = "G" & m_strKey
        ' A 12-digit EAN built from a 9, nine random digits and 07. The product stores it as a
        ' number.
        Dim strEAN = "9" & New Random().Next(100000000, 999999999) & "07"
        Exec(PCS, "INSERT INTO Product (fldProductCode, fldProductDescription, fldProductGrade, fldProductPackage, fldProductValue, fldProductLevel, fldProductLevelWeight, fldProductWeightBase, fldProductEANBarcode) VALUES (@p0, 'Rump', 'G', 'K', 1, 0, 0, @p1, @p2)",
             strCode, False, CLng(strEAN))
        ' A GS1 code (GTIN, net weight, batch) of an unknown product comes first, then the known product's EAN.
        Dim strUnknown = "0109" & New Random().Next(100000000, 999999999) & "001" & "3102001234" & "1012345678"
        ' Both counts go in with an empty product code and description and a quantity of 2, so the
        ' task has to work out the product from each barcode.
        Dim strInsert = "INSERT INTO StockTake (fldStockTakeDate, fldStockTakeProductDescription, fldStockTakeProductCode, fldStockTakeProductBarCode, fldStockTakeProductQty) VALUES (@p0, '', '', @p1, 2); SELECT CAST(SCOPE_IDENTITY() AS bigint)"
        Dim lngUnknown = CLng(Exec(PCS, strInsert, Date.Now, strUnknown))
        Dim lngKnown = CLng(Exec(PCS, strInsert, Date.Now, strEAN))
        RunTask("Sybiz Export Stocktake Test")
        ' The known EAN fills in the product code, even though the unknown GS1 row came before it.
        Assert.Equal(strCode, Exec(PCS, "SELECT fldStockTakeProductCode FROM StockTake WHERE fldStockTakeID = @p0", lngKnown))
        ' The unknown row keeps its barcode unchanged after the failed lookup.
        Assert.Equal(strUnknown, Exec(PCS, "SELECT fldStockTakeProductBarCode FROM StockTake WHERE fldStockTakeID = @p0", lngUnknown))
    End Sub

    <Fact>
    Public Sub ArrowTenciaImportGivesAProductWithoutCategoryTheDefaultCategory()
        Const ARROWTENCIA As String = "Data Source=127.0.0.1,14330;Initial Catalog=ArrowTencia;User ID=sa;Password=standin"
        SetConfig(SMS, "SQLConnectionArrowTencia", ARROWTENCIA)
        ' A product with a category comes before one whose category is empty.
        Exec(ARROWTENCIA, "INSERT INTO STK_SUBCAT_NAMES (SUB_CATEGORY, COMPANY_CODE, DESCRIPTION) VALUES (@p0, 'RENRABEX', 'Fish'), ('', 'RENRABEX', NULL)", "K" & m_strKey)
        ' Two stock rows: A with category K plus the key, and B with an empty category. The
        ' matching empty sub-category row has a NULL description.
        Exec(ARROWTENCIA, "INSERT INTO STK_MASTER (STOCK_CODE, COMPANY_CODE, STOCK_DESCRIPTION_1, SELL_PRICE_1, LAST_COST, UNIT_OF_MEASURE, SUB_CATEGORY, SALES_TAX_TYPE) VALUES (@p0, 'RENRABEX', 'Snapper', 12.5, 7, 'KG', @p1, 'N'), (@p2, 'RENRABEX', 'Bream', 10, 5, 'KG', '', 'N')",
             "A" & m_strKey, "K" & m_strKey, "B" & m_strKey)
        RunTask("SMS ArrowTencia Import Data", arrParams:={"synctype=Product"})
        ' Product B, which has no category, is expected under the default category N/A.
        Assert.Equal("N/A", Exec(PCS, "SELECT c.fldProductCategoryDescription FROM Product p INNER JOIN ProductCategory c ON c.fldProductCategoryID = p.fldProductCategoryID WHERE p.fldProductCode = @p0", "B" & m_strKey))
    End Sub

    <Fact>
    Public Sub SaveDefaultMarksAFrozenProductsStockAsNotFresh()
        Dim strCode = "Z" & m_strKey
        ' A frozen product, with empty or zero values in its other fields.
        Exec(PCS, "INSERT INTO Product (fldProductCode, fldProductGrade, fldProductFrozen, fldProductPackage, fldProductPieces, fldProductFixWeight, fldProductEANBarcode, fldProductPrice) VALUES (@p0, '', @p1, '', 0, 0, 0, 0)", strCode, True)
        Dim lngID As Long
        Using scConnection As New SqlConnection(PCS)
            scConnection.Open()
            ' SaveDefault is called on an open connection with the product code and a code of S
            ' plus the key. It returns the new transaction's ID.
            lngID = Valtatia.Plugins.PlantControlSystem.clsPCSTransaction.SaveDefault(scConnection, strCode, "S" & m_strKey)
        End Using
        ' A transaction saved for a frozen product is stored as not fresh.
        Assert.False(CBool(Exec(PCS, "SELECT fldTransactionFresh FROM [Transaction] WHERE fldTransactionID = @p0", lngID)))
    End Sub

End Class
