Imports System.IO

''' <summary>Part 006's SMS tasks, each run by name through the PCS service stand-in on the SQL Server
''' stand-in (started by .ci/run), with the mail server and web services on loopback.</summary>
Public Class SmsJobTests
    Implements IDisposable
    ''' <summary>
    ''' The first 8 hex characters of a new GUID. xUnit creates an instance for each test, so each
    ''' test's rows carry their own key.
    ''' </summary>
    Private ReadOnly m_strKey As String = Guid.NewGuid().ToString("N").Substring(0, 8)

    ''' <summary>
    ''' The name is "C"+key plus an optional suffix while the code is always "C"+key, so suffixed
    ''' companies share one code and differ by name. Returns the new identity.
    ''' </summary>
    Private Function NewCompany(Optional strEmail As String = Nothing, Optional strNameSuffix As String = "") As Integer
        Return CInt(Exec(SMS, "INSERT INTO Company (CompanyName, CompanyCode, CompanyEmailAddress, CompanyInactive) VALUES (@p0, @p1, @p2, @p3); SELECT CAST(SCOPE_IDENTITY() AS int)", "C" & m_strKey & strNameSuffix, "C" & m_strKey, strEmail, False))
    End Function

    ''' <summary>Later runs of jobs that go through every company, contact or template leave this run's rows alone.</summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Matches by name prefix with LIKE, so suffixed companies created by a test are
        ' deactivated too. xUnit calls Dispose after each test.
        Exec(SMS, "UPDATE Company SET CompanyInactive = @p1 WHERE CompanyName LIKE @p0", "C" & m_strKey & "%", True)
        ' Also deactivates the templates of those same companies, so template jobs in later runs
        ' skip them.
        Exec(SMS, "UPDATE OrderTemplates SET OrderTemplateActive = @p1 WHERE CompanyID IN (SELECT CompanyID FROM Company WHERE CompanyName LIKE @p0)", "C" & m_strKey & "%", False)
    End Sub

    Private Function NewProduct(strCode As String) As Integer
        ' The code serves as both the PLU code and the description, and @p1 (False) sets both
        ' inactive and weight-based.
        Return CInt(Exec(SMS, "INSERT INTO Product (ProductPLUCode, ProductDescription, ProductInactive, ProductWeightBased) VALUES (@p0, @p0, @p1, @p1); SELECT CAST(SCOPE_IDENTITY() AS int)", strCode, False))
    End Function

    ''' <summary>One mail server on loopback for the whole run (the EDI import reads its mail settings once a process).</summary>
    Private Shared ReadOnly s_ssSmtp As SmtpServerStandIn.SmtpServer = StartSmtp()

    ''' <summary>Points the SMS mail settings at the mail server and gives back the mail that holds strText.</summary>
    Private Shared Function UseSmtp() As Func(Of String, String)
        ' The server requires authentication as "u"/"pw". The SMTP password setting holds the
        ' encrypted form made by DESEncryptString, so the job must decrypt it to sign in.
        s_ssSmtp.Passwords("u") = "pw"
        s_ssSmtp.AuthRequired = True
        SetConfig(SMS, "SMTPServer", "127.0.0.1", "SMTPPort", s_ssSmtp.Port.ToString(), "SMTPEnableSSL", "False", "SMTPEncryptionMethod", "None", "SMTPEmailMethod", "plain",
                  "EmailMethod", "Exchange", "SMTPUser", "u", "SMTPPassword", Valtatia.Plugins.DESEncryptString("pw"))
        ' The returned function scans the saved .eml files for the one holding strText. Single
        ' throws when no file, or more than one, matches, so each caller needs a unique search
        ' text.
        Return Function(strText) File.ReadAllText(Directory.GetFiles(s_ssSmtp.MailFolder, "*.eml").Single(Function(f) File.ReadAllText(f).Contains(strText)))
    End Function

    ''' <summary>Starts a stand-in's Serve on a free loopback port and gives back its address.</summary>
    Private Shared Function Serve(actServe As Action(Of String)) As String
        ' Binding port 0 makes the OS pick a free port. The listener is stopped right away so the
        ' server thread can bind that same port.
        Dim tlPort As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        tlPort.Start()
        Dim strBaseUri = "http://127.0.0.1:" & CType(tlPort.LocalEndpoint, Net.IPEndPoint).Port & "/"
        tlPort.Stop()
        ' A background thread does not keep the test process alive after the run ends.
        Call New Threading.Thread(Sub() actServe(strBaseUri)) With {.IsBackground = True}.Start()
        ' Gives the server half a second to start listening before the job calls it.
        Threading.Thread.Sleep(500)
        Return strBaseUri
    End Function

    <Fact>
    Public Sub BroadcastTextsTodaysContactsThroughTheGateway()
        ' The gateway writes each text it accepts as a file in this folder, which the assertions
        ' then read.
        Dim strFolder = Path.Combine(Path.GetTempPath(), m_strKey, "sms")
        Dim strGateway = Serve(Sub(p) Call New SmsGatewayStandIn.SmsGateway("u", "pw", strFolder).Serve(p))
        ' The content template has placeholders for the contact's first name, a line break and the
        ' custom text. The expected text shows [CRLF] arriving as a lone CR between the two parts.
        SetConfig(SMS, "SMSBroadcastAPIURL", strGateway & "api", "SMSBroadcastAPIUser", "u", "SMSBroadcastAPIPassword", Valtatia.Plugins.DESEncryptString("pw"), "SMSBroadcastFrom", "Valtatia", "SMSBroadcastContent", "Hi [FirstName][CRLF][CustomText]")
        Dim intCompany = NewCompany()
        ' A random 8-digit number that picks out this test's sent files from those of other runs.
        Dim strMobile = CStr(New Random().Next(10000000, 99999999))
        ' One mobile field holds two numbers separated by ";". The first has a space after "04",
        ' and the expected recipients "04..." and "05..." show the space is removed. Every weekday
        ' flag is set, so the contact is due today whatever the day.
        Exec(SMS, "INSERT INTO CompanyContact (CompanyID, CompanyContactFirstName, CompanyContactMobile, CompanyContactInactive, EnableSMSBroadcast, CompanyContactSunday, CompanyContactMonday," &
             " CompanyContactTuesday, CompanyContactWednesday, CompanyContactThursday, CompanyContactFriday, CompanyContactSaturday) VALUES (@p0, 'Ann', @p1, @p2, @p3, @p3, @p3, @p3, @p3, @p3, @p3, @p3)", intCompany, "04 " & strMobile & ";05" & strMobile, False, True)
        ' The customtext parameter fills the [CustomText] placeholder.
        Dim strLog = RunTask("SMS Broadcast", arrParams:={"customtext=Order by 3pm"})

        ' Sorting gives a fixed order, so the comparison with the "04"/"05" sequence does not
        ' depend on the order the files were written.
        Dim lstSent = Directory.GetFiles(strFolder).Select(AddressOf File.ReadAllText).Where(Function(t) t.Contains(strMobile)).OrderBy(Function(t) t).ToList()
        Assert.Equal({"04", "05"}.Select(Function(n) "From: Valtatia" & vbLf & "To: " & n & strMobile & vbLf & vbLf & "Hi Ann" & vbCr & "Order by 3pm"), lstSent)
        Assert.Contains("Sent SMS Reminder Successfully. Customer 'C" & m_strKey, strLog)
    End Sub

    <Fact>
    Public Sub StandingOrderIsCreatedFromTheTemplateForNextWeek()
        ' With zero prices off, the template's 2.5 price carries into the order.
        SetConfig(SMS, "DefaultOrderTemplateZeroPrices", "FALSE", "DefaultOrderImportEmployeeID", "1", "StandingOrderAutoApproveOrder", "FALSE")
        Dim intCompany = NewCompany()
        Dim intProduct = NewProduct("P" & m_strKey)
        ' The template is active on Monday only: Tuesday gets @p3 (False). The order is therefore
        ' expected on next week's Monday.
        Dim intTemplate = Exec(SMS, "INSERT INTO OrderTemplates (CompanyID, OrderTemplateActive, OrderTemplateDescription, OrderTemplateOrderNo, OrderTemplateMon, OrderTemplateTue)" &
                               " VALUES (@p0, @p1, 'T', @p2, @p1, @p3); SELECT CAST(SCOPE_IDENTITY() AS int)", intCompany, True, "PO" & m_strKey, False)
        Exec(SMS, "INSERT INTO OrderTemplatesDetails (OrderTemplateID, ProductID, OrderTemplateQty, OrderTemplatePrice, OrderTemplateItemType) VALUES (@p0, @p1, 5, 2.5, 'CTN')", intTemplate, intProduct)
        RunTask("SMS Create Standing Order")

        Dim intOrder = CInt(Exec(SMS, "SELECT OrderID FROM Orders WHERE CompanyID = @p0 AND OrderCreatedSource = 'TemplateImport'", intCompany))
        Assert.Equal(Valtatia.Plugins.clsGeneralMethods.GetDateOfNextWeek(Date.Today, DayOfWeek.Monday), CDate(Exec(SMS, "SELECT OrderCheckoutDate FROM Orders WHERE OrderID = @p0", intOrder)))
        ' Exactly one order for the company shows that the job created it once.
        Assert.Equal(1, CInt(Exec(SMS, "SELECT COUNT(*) FROM Orders WHERE CompanyID = @p0", intCompany)))
        Assert.Equal(2.5D, CDec(Exec(SMS, "SELECT ItemUnitPrice FROM OrdersDetails WHERE OrderID = @p0 AND ProductID = @p1 AND ItemQuantity = 5", intOrder, intProduct)))
    End Sub

    <Fact>
    Public Sub AutoTemplateTakesTheLatestQuantitiesOfRecentOrdersLessExcludedCodes()
        Dim intCompany = NewCompany()
        Dim intKept = NewProduct("K" & m_strKey)
        Dim intExcluded = NewProduct("X" & m_strKey)
        For Each decQty In {4D, 7D}
            ' decQty also sets the checkout day, so the 7-unit order is the later one (today+7
            ' against today+4). The template's 7 shows the latest order's quantity wins over the
            ' earlier 4.
            Dim intOrder = Exec(SMS, "INSERT INTO Orders (CompanyID, OrderInactive, OrderCheckoutDate) VALUES (@p0, @p1, @p2); SELECT CAST(SCOPE_IDENTITY() AS int)", intCompany, True, Date.Today.AddDays(decQty))
            ' Each order has the kept product in lowercase 'ctn' and the excluded product at 1.
            ' The template line is expected in uppercase 'CTN'.
            Exec(SMS, "INSERT INTO OrdersDetails (OrderID, ProductID, OrderItemType, ItemQuantity, OrderItemQuantity, OrderItemWeight) VALUES (@p0, @p1, 'ctn', @p2, @p2, 0), (@p0, @p3, 'ctn', 1, 1, 0)", intOrder, intKept, decQty, intExcluded)
        Next
        ' The exclusion list has a space after the comma, so each code must be trimmed before
        ' matching "X"+key.
        RunTask("SMS Auto Company Template Creation", arrParams:={"TemplateName=T" & m_strKey, "FromLastXOrders=5", "DefaultOrderedQty=-1", "ExcludePLUCodes=FUEL, X" & m_strKey})

        Dim intTemplate = CInt(Exec(SMS, "SELECT OrderTemplateID FROM OrderTemplates WHERE CompanyID = @p0 AND OrderTemplateDescription = @p1", intCompany, "T" & m_strKey))
        ' A single template line shows the excluded product was left out.
        Assert.Equal(1, CInt(Exec(SMS, "SELECT COUNT(*) FROM OrderTemplatesDetails WHERE OrderTemplateID = @p0", intTemplate)))
        Assert.Equal(7D, CDec(Exec(SMS, "SELECT OrderTemplateQty FROM OrderTemplatesDetails WHERE OrderTemplateID = @p0 AND ProductID = @p1 AND OrderTemplateItemType = 'CTN'", intTemplate, intKept)))
    End Sub

    <Fact>
    Public Sub EmailInvoiceMailsTheInvoicePdfAndMarksTheOrderEmailed()
        Dim strFolder = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), m_strKey)).FullName
        ' Mail settings go in before the job runs. The returned function later finds the mail
        ' sent.
        Dim fnMail = UseSmtp()
        Dim strReport = Path.Combine(strFolder, "Invoice.rpt")
        ' An empty file is enough as the report design, since only its path is configured.
        File.WriteAllText(strReport, "")
        ' The body uses [CR][LF] placeholders. The licensed company name starts the subject and
        ' the attachment name, as the assertions below show.
        SetConfig(SMS, "SMTPEmailFrom", "sales@localhost", "SMTPEmailBodyInvoice", "Attached[CR][LF]Thanks", "LicensedCompany", "Lic", "ReportInvoiceName", strReport, "DefaultEmailCCAddress", "...", "DefaultEmailBCCAddress", "...")
        Dim intCompany = NewCompany("inv" & m_strKey & "@localhost")
        ' Uses the same parameter for inactive and exported. The account id "A"+key is what
        ' appears in the subject and file name.
        Dim intOrder = Exec(SMS, "INSERT INTO Orders (CompanyID, OrderAccountID, OrderInactive, OrderExported, OrderEmailed, OrderCheckoutDate) VALUES (@p0, @p1, @p2, @p2, @p3, @p4); SELECT CAST(SCOPE_IDENTITY() AS int)",
                            intCompany, "A" & m_strKey, True, False, Date.Today)
        RunTask("SMS Email Invoice")

        ' The company's address, which includes the key, is unique to this test, so the search
        ' finds exactly one mail.
        Dim strMail = fnMail("inv" & m_strKey)
        Assert.Contains("Subject: Lic Invoice No A" & m_strKey, strMail)
        Assert.Contains("Lic Invoice No A" & m_strKey & ".pdf", strMail)
        Assert.True(CBool(Exec(SMS, "SELECT OrderEmailed FROM Orders WHERE OrderID = @p0", intOrder)))
    End Sub

    <Fact>
    Public Sub EdiImportTurnsNavFilesIntoOrdersAndSetsAsideAndReportsAFileOfAnUnknownCompany()
        Dim strRoot = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), m_strKey)).FullName
        Dim fnMail = UseSmtp()
        ' Folder settings are relative names under the root. The success and failure recipients
        ' differ, so each mail can be told apart by its address.
        SetConfig(SMS, "EDIRootFolder", strRoot, "EDIMonitoringFolder", "In", "EDIProcessedFolder", "Done", "EDIErrorFolder", "Err", "EDIAutoApproveOrder", "False",
                  "SMTPEmailFromEDI", "pcs@localhost", "SMTPEmailToEDIImportSuccess", "edi@localhost", "SMTPEmailToEDIImportFailed", "edierr@localhost", "DefaultCustomerCustomization", "STANDARD")
        Dim intCompany = NewCompany()
        Dim intProduct = NewProduct("P" & m_strKey)
        Directory.CreateDirectory(Path.Combine(strRoot, "In"))
        ' Two files alike except the company code. "C"+key matches the company made below; "X"+key
        ' matches none.
        For Each strCompany In {"C", "X"}
            ' Comma fields: company code, order number, order date and delivery date as
            ' yyyy-MM-dd, the product code, a description and a quantity of 4.
            File.WriteAllText(Path.Combine(strRoot, "In", strCompany & m_strKey & ".csv"), $"{strCompany}{m_strKey},PO{m_strKey},{Date.Today:yyyy-MM-dd},{Date.Today.AddDays(2):yyyy-MM-dd},,P{m_strKey},,,Lamb,4")
        Next
        RunTask("SMS EDI File Importing", arrParams:={"EDIName=nav"})

        Dim intOrder = CInt(Exec(SMS, "SELECT OrderID FROM Orders WHERE CompanyID = @p0 AND OrderNo = @p1", intCompany, "PO" & m_strKey))
        Assert.Equal(4D, CDec(Exec(SMS, "SELECT ItemQuantity FROM OrdersDetails WHERE OrderID = @p0 AND ProductID = @p1", intOrder, intProduct)))
        ' Only one order with this number shows the unknown company's file created none.
        Assert.Equal(1, CInt(Exec(SMS, "SELECT COUNT(*) FROM Orders WHERE OrderNo = @p0", "PO" & m_strKey)))
        ' The good file moves to the processed folder and the bad one to the error folder, leaving
        ' the monitored folder empty.
        Assert.Equal({"C" & m_strKey & ".csv"}, Directory.GetFiles(Path.Combine(strRoot, "Done")).Select(AddressOf Path.GetFileName))
        Assert.Equal({"X" & m_strKey & ".csv"}, Directory.GetFiles(Path.Combine(strRoot, "Err")).Select(AddressOf Path.GetFileName))
        Assert.Empty(Directory.GetFiles(Path.Combine(strRoot, "In")))
        Assert.Contains("edi@localhost", fnMail("C" & m_strKey & ".csv"))
        Assert.Contains("edierr@localhost", fnMail("X" & m_strKey & ".csv"))
    End Sub

    <Fact>
    Public Sub EdiExportWritesANavInvoiceFileAndMarksTheOrderExported()
        Dim strFolder = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), m_strKey)).FullName
        SetConfig(SMS, "EDIExportFolder", strFolder)
        UseSmtp() ' the job reads its error-mail settings first
        Dim intCompany = NewCompany()
        Dim intProduct = NewProduct("P" & m_strKey)
        Dim intOrder = Exec(SMS, "INSERT INTO Orders (CompanyID, OrderNo, OrderAccountID, OrderInactive, OrderExported, OrderCheckoutDate) VALUES (@p0, @p1, @p2, @p3, @p4, @p5); SELECT CAST(SCOPE_IDENTITY() AS int)",
                            intCompany, "PO" & m_strKey, "A" & m_strKey, True, False, Date.Today)
        Exec(SMS, "INSERT INTO OrdersDetails (OrderID, ProductID, ItemUnitPrice, OrderItemQuantity, OrderItemWeight, OrderItemWeightBased) VALUES (@p0, @p1, 2.5, 3, 0, @p2)", intOrder, intProduct, False)
        RunTask("SMS EDI File Exporting", arrParams:={"ediname=NAV"})

        Dim strDate = Date.Today.ToString("dd/MM/yyyy")
        ' The file is named INV plus the order id. Dates are dd/MM/yyyy, the unit price 2.50, the
        ' line total 7.50 (2.5 x 3), and the quantity 3.0000. The quoted field holds the product
        ' description, which NewProduct sets to the code.
        Assert.Equal({$"C{m_strKey},PO{m_strKey},{strDate},{strDate},A{m_strKey},P{m_strKey},2.50,7.50,""P{m_strKey}"",3.0000"}, File.ReadAllLines(Path.Combine(strFolder, $"INV{intOrder}.csv")))
        Assert.True(CBool(Exec(SMS, "SELECT OrderExported FROM Orders WHERE OrderID = @p0", intOrder)))
    End Sub

    <Fact>
    Public Sub ArrowTenciaExportWritesEdiOrdersAsShipmentFiles()
        ' The test does not create this folder, yet GetFiles below needs it, so the export run
        ' must make it.
        Dim strFolder = Path.Combine(Path.GetTempPath(), m_strKey)
        SetConfig(SMS, "EDIArrowTenciaExportFolder", strFolder)
        Dim intProduct = NewProduct("P" & m_strKey)
        ' The order's source is set to 'EDI Importing' and it is not yet exported, which is what
        ' the export is expected to pick up.
        Dim intOrder = Exec(SMS, "INSERT INTO Orders (CompanyID, OrderAccountID, OrderSource, OrderInactive, OrderExported, OrderCheckoutDate) VALUES (@p0, @p1, 'EDI Importing', @p2, @p3, @p4); SELECT CAST(SCOPE_IDENTITY() AS int)",
                            NewCompany(), "A" & m_strKey, True, False, Date.Today)
        Exec(SMS, "INSERT INTO OrdersDetails (OrderID, ProductID, ItemUnitPrice, ItemQuantity, OrderItemQuantity, OrderItemWeight, OrderItemWeightBased) VALUES (@p0, @p1, 2.5, 3, 3, 0, @p2)", intOrder, intProduct, False)
        RunTask("SMS ArrowTencia Export Data")

        ' The file name holds the order id and the account id, with a wildcard for the rest.
        ' Single requires exactly one such file, and the last line is the one checked.
        Dim strLine = File.ReadAllLines(Directory.GetFiles(strFolder, $"EXI{intOrder}_A{m_strKey}_*.csv").Single()).Last()
        Assert.StartsWith($"{intOrder},{Date.Today:dd/MM/yyyy},A{m_strKey},1,", strLine)
        ' The quantity 3 follows the product code after a STORE field.
        Assert.Contains($",STORE,P{m_strKey},3", strLine)
        Assert.True(CBool(Exec(SMS, "SELECT OrderExported FROM Orders WHERE OrderID = @p0", intOrder)))
    End Sub

    <Fact>
    Public Sub CoupaImportTurnsACxmlOrderIntoAnOrderOfTheBillToCompany()
        Dim strRoot = Path.Combine(Path.GetTempPath(), m_strKey)
        For Each strSub In {"in", "done", "err"}
            Directory.CreateDirectory(Path.Combine(strRoot, strSub))
        Next
        SetConfig(SMS, "CoupaOrdersFolder", Path.Combine(strRoot, "in"), "CoupaProcessedFolder", Path.Combine(strRoot, "done"), "CoupaErrorFolder", Path.Combine(strRoot, "err"), "CoupaDefaultOperator", "1",
                  "CoupaCustomAddressField", "", "CoupaIgnoreCompanyType", "TRUE", "CoupaEmailLog", "FALSE", "CoupaUseCompanyPriceExceptions", "FALSE", "CoupaUseDeliveryDate", "FALSE",
                  "CoupaUseCompanyOrderLocation", "FALSE", "CoupaUseShipVia", "FALSE", "DefaultRequireApproval", "N")
        ' The name suffix "-B"+key equals the bill-to addressID written below, and the order is
        ' expected under this company.
        Dim intCompany = NewCompany(, "-B" & m_strKey)
        Dim intProduct = NewProduct("P" & m_strKey)
        ' One address template, formatted with a different addressID for the ship-to ("S1") and
        ' the bill-to ("B"+key).
        Dim strAddress = "<Address addressID=""{0}""><Name>N</Name><PostalAddress><DeliverTo>D</DeliverTo><Street>1 Main St</Street><City>Geelong</City><State>VIC</State>" &
            "<PostalCode>3220</PostalCode><Country isoCountryCode=""AU"">Australia</Country></PostalAddress><Email name=""e"">e@localhost</Email></Address>"
        File.WriteAllText(Path.Combine(strRoot, "in", "po.xml"), $"<cXML payloadID=""1"" timestamp=""2026-12-14T10:00:00+10:00""><Header><From><Credential domain=""d""><Identity>f</Identity></Credential></From>" &
            "<To><Credential domain=""d""><Identity>t</Identity></Credential></To><Sender><Credential domain=""d""><Identity>s</Identity><SharedSecret>k</SharedSecret></Credential></Sender></Header>" &
            $"<Request><OrderRequest><OrderRequestHeader orderID=""PO{m_strKey}"" orderDate=""2026-12-14T10:00:00+10:00""><Total><Money currency=""AUD"">10</Money></Total>" &
            "<ShipTo>" & String.Format(strAddress, "S1") & "</ShipTo><BillTo>" & String.Format(strAddress, "B" & m_strKey) & "</BillTo>" &
            "<Shipping><Money currency=""AUD"">0</Money><Description>Road</Description></Shipping><Contact><Name>Ann</Name><Email>a@localhost</Email></Contact></OrderRequestHeader>" &
            $"<ItemOut quantity=""4"" lineNumber=""1""><ItemID><SupplierPartID>P{m_strKey}</SupplierPartID></ItemID><ItemDetail><UnitPrice><Money currency=""AUD"">2.5</Money></UnitPrice>" &
            "<Description>Lamb</Description><UnitOfMeasure>CTN</UnitOfMeasure><Classification domain=""UNSPSC"">1</Classification></ItemDetail>" &
            "<Distribution><Charge><Money currency=""AUD"">10</Money></Charge></Distribution></ItemOut></OrderRequest></Request></cXML>")
        RunTask("SMS ALH Coupa Import")

        Dim intOrder = CInt(Exec(SMS, "SELECT OrderID FROM Orders WHERE OrderNo = @p0 AND CompanyID = @p1", "PO" & m_strKey, intCompany))
        Assert.Equal(4D, CDec(Exec(SMS, "SELECT ItemQuantity FROM OrdersDetails WHERE OrderID = @p0 AND ProductID = @p1", intOrder, intProduct)))
        Assert.Equal("RALVEVO", Exec(SMS, "SELECT CoupaOrderSiteName FROM CoupaOrders WHERE OrderID = @p0", intOrder))
        Assert.Empty(Directory.GetFiles(Path.Combine(strRoot, "in")))
        ' The processed copy's name is prefixed, so only its "_po.xml" ending is matched.
        Assert.Single(Directory.GetFiles(Path.Combine(strRoot, "done"), "*_po.xml"))
    End Sub

    <Fact>
    Public Sub SalesForceExportWritesUnexportedCallsAndMarksThem()
        Dim strFolder = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), m_strKey)).FullName
        SetConfig(SMS, "SalesForceBatchExportFolder", strFolder, "SalesForceCallsExportFileName", "calls.csv", "SalesForceSalesExportFileName", "sales.csv")
        ' A contact of a new company, so the exported line can be checked for that company's name.
        Dim intContact = Exec(SMS, "INSERT INTO CompanyContact (CompanyID, CompanyContactFirstName) VALUES (@p0, 'Ann'); SELECT CAST(SCOPE_IDENTITY() AS int)", NewCompany())
        ' The note "N"+key picks out this call's line in a file that also holds other runs' calls.
        Dim intCall = Exec(SMS, "INSERT INTO CallTransaction (CompanyContactID, CallDate, CallNote, IsExported) VALUES (@p0, @p1, @p2, @p3); SELECT CAST(SCOPE_IDENTITY() AS int)", intContact, Date.Today, "N" & m_strKey, False)
        RunTask("SalesForce Export SMS Data")

        Dim strLine = File.ReadAllLines(Path.Combine(strFolder, "calls.csv")).Single(Function(l) l.Contains("N" & m_strKey))
        Assert.Contains("C" & m_strKey, strLine)
        Assert.True(CBool(Exec(SMS, "SELECT IsExported FROM CallTransaction WHERE CallTransactionID = @p0", intCall)))
    End Sub

    <Fact>
    Public Sub SalesForceImportSignsInAndImportsTheOrdersChangedSinceTheLastSync()
        ' The CRM's stand-in serves the orders of its data folder written after the last sync: the old one is not imported.
        Dim strFolder = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), m_strKey, "crm", "orders")).FullName
        File.WriteAllText(Path.Combine(strFolder, "new.json"), Newtonsoft.Json.JsonConvert.SerializeObject(New With {.orderNumber = "SF" & m_strKey, .companyID = "C" & m_strKey,
            .orderCheckOutDate = Date.Today.AddDays(1).ToString("yyyy-MM-dd"), .orderLineItems = {New With {.productPLUCode = "P" & m_strKey, .orderItemType = "CTN", .itemQuantity = 6}}}))
        ' An order from the second file is expected to be absent. Its write time, set below, falls
        ' before the last sync a day ago.
        File.WriteAllText(Path.Combine(strFolder, "old.json"), Newtonsoft.Json.JsonConvert.SerializeObject(New With {.orderNumber = "OLD" & m_strKey, .companyID = "C" & m_strKey}))
        File.SetLastWriteTimeUtc(Path.Combine(strFolder, "old.json"), New Date(2000, 1, 1))
        ' Every changed customer is imported, not only the first six.
        Dim strCustomers = Directory.CreateDirectory(Path.Combine(Path.GetDirectoryName(strFolder), "customers")).FullName
        ' Seven customers in one file, named "-1" to "-7". Asserting all seven checks the whole
        ' batch is taken.
        File.WriteAllText(Path.Combine(strCustomers, "new.json"), Newtonsoft.Json.JsonConvert.SerializeObject(Enumerable.Range(1, 7).Select(Function(i) New With {.companyName = "C" & m_strKey & "-" & i, .accountSFID = "A" & m_strKey & i, .contactSFID = "K" & m_strKey & i})))
        ' The CRM is served over the folder above "orders", so its "orders" and "customers"
        ' subfolders are both visible.
        Dim strCrm = Serve(Sub(p) Call New SalesForceStandIn.SalesForceService("u", "pw", Path.GetDirectoryName(strFolder)).Serve(p))
        SetConfig(SMS, "SalesForceEnableIntegration", "TRUE", "SalesForceAPIURL", strCrm & "api", "SalesForceTokenURL", strCrm & "token", "SalesForceUsername", "u",
                  "SalesForcePassword", "pw", "SalesForcePasswordToken", "", "SalesForceLastSyncedOrders", Date.Now.AddDays(-1).ToString("s"), "SalesForceLastSyncedCustomers", Date.Now.AddDays(-1).ToString("s"))
        SetConfig(SMS, "DefaultCustomerCustomization", "STANDARD")
        Dim intCompany = NewCompany()
        Dim intProduct = NewProduct("P" & m_strKey)
        RunTask("SalesForce Import SMS Data")
        ' The order's companyID "C"+key matches this company's code.
        Dim intOrder = Exec(SMS, "SELECT OrderID FROM Orders WHERE CompanyID = @p0 AND OrderNo = @p1", intCompany, "SF" & m_strKey)
        Assert.Equal(6D, CDec(Exec(SMS, "SELECT ItemQuantity FROM OrdersDetails WHERE OrderID = @p0 AND ProductID = @p1", intOrder, intProduct)))
        Assert.Null(Exec(SMS, "SELECT OrderID FROM Orders WHERE OrderNo = @p0", "OLD" & m_strKey))
        ' The pattern "C"+key+"-%" counts only the seven imported companies, not the one
        ' NewCompany made without a dash.
        Assert.Equal(7, CInt(Exec(SMS, "SELECT COUNT(*) FROM Company WHERE CompanyName LIKE @p0", "C" & m_strKey & "-%")))
    End Sub

    ''' <summary>The SFTP transfers stop at the SFTP component's licence check, which stays in force; the orders already in the local folder are still imported.</summary>
    <Fact>
    Public Sub EdiB2BImportsALocalOrdersMessageWhileTheSftpLicenceRefuses()
        Dim strFolder = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), m_strKey)).FullName
        ' Empty recipients for both mails; the upload folder sits under the download folder.
        SetConfig(SMS, "FTPLocalDownloadFolder", strFolder, "FTPHost", "127.0.0.1", "FTPRemoteDownloadFolder", "/", "SMTPEmailToEDIImportFailed", "", "SMTPEmailToEDIImportSuccess", "", "EDIAutoApproveOrder", "FALSE", "FTPLocalUploadFolder", Path.Combine(strFolder, "up"))
        ' "S" plus 8 key characters plus "0000" is 13 characters. Substring keeps exactly 13 as
        ' the sender id, which also becomes the group's EDI address.
        Dim strSender = ("S" & m_strKey & "0000").Substring(0, 13)
        ' The group is inserted inactive and holds the sender's EDI address, which ties the
        ' message's sender to the company below.
        Dim intGroup = Exec(SMS, "INSERT INTO [Group] (GroupName, GroupEDIAddress, GroupActive) VALUES (@p0, @p1, @p2); SELECT CAST(SCOPE_IDENTITY() AS int)", "G" & m_strKey, strSender, False)
        Dim intCompany = NewCompany()
        ' The vendor number "D"+key is what the ship-to party (NAD+ST) in the message names.
        Exec(SMS, "UPDATE Company SET GroupID = @p1, VendorNo = @p2 WHERE CompanyID = @p0", intCompany, intGroup, "D" & m_strKey)
        ' Two random 6-digit halves make a 12-digit EAN, from 100000100000 to 999999999999. It is
        ' stored as the product's barcode.
        Dim lngEan = CLng(New Random().Next(100000, 999999)) * 1000000 + New Random().Next(100000, 999999)
        Dim intProduct = NewProduct("P" & m_strKey)
        Exec(SMS, "UPDATE Product SET ProductEANBarcode = @p1 WHERE ProductID = @p0", intProduct, lngEan)
        ' An EDIFACT ORDERS message. The interchange reference is the last five digits of the EAN,
        ' BGM 220 carries the order number, and the item id in LIN is "0", the 12 EAN digits and
        ' "5", which is 14 characters. It orders 4 at 2.5.
        Dim strMessage = $"UNB+UNOC:3+{strSender}:14+RECEIVER00001:14+261214:1000+{lngEan Mod 100000}'UNH+1+ORDERS:D:01B:UN:EAN010'BGM+220+PO{m_strKey}+9'" &
            $"DTM+137:20261214:102'DTM+2:{Date.Today.AddDays(2):yyyyMMdd}:102'NAD+BY+B1::9'NAD+ST+D{m_strKey}::9'NAD+SU+V1::9'LIN+1+1+0{lngEan}5:SRV'QTY+21:4:CT'PRI+AAA:2.5'UNT+11+1'UNZ+1+{lngEan Mod 100000}'"
        File.WriteAllText(Path.Combine(strFolder, "po.edi"), strMessage)
        Dim strLog = RunTask("SMS EDI B2B")

        Dim intOrder = CInt(Exec(SMS, "SELECT OrderID FROM Orders WHERE CompanyID = @p0 AND OrderNo = @p1", intCompany, "PO" & m_strKey))
        Assert.Equal(4D, CDec(Exec(SMS, "SELECT ItemQuantity FROM OrdersDetails WHERE OrderID = @p0 AND ProductID = @p1", intOrder, intProduct)))
        ' After import the message moves into a "Processed" subfolder of the download folder.
        Assert.True(File.Exists(Path.Combine(strFolder, "Processed", "po.edi")))
        ' The log records the failed SFTP connection while the local file is still imported.
        Assert.Contains("Unable to connect to SFTP server", strLog)
        ' A change of the order replaces its line's quantity rather than adding a second line.
        File.WriteAllText(Path.Combine(strFolder, "poc.edi"), strMessage.Replace("BGM+220", "BGM+230").Replace("QTY+21:4", "QTY+21:6"))
        RunTask("SMS EDI B2B")
        ' The change message (BGM 230, quantity 6) leaves a total of 6 rather than 10, so the line
        ' was replaced, not added to.
        Assert.Equal(6D, CDec(Exec(SMS, "SELECT SUM(ItemQuantity) FROM OrdersDetails WHERE OrderID = @p0", intOrder)))
    End Sub

    <Fact>
    Public Sub SybizImportUpdatesTheCompaniesOfTheCustomersChangedSinceTheLastSync()
        ' The accounting system's database is a database on the same server.
        SetConfig(SMS, "SybizEnableIntegration", "TRUE", "SybizSQLServerName", "127.0.0.1,14330", "SybizSQLDBName", "Sybiz", "SybizSQLUseWindowAuth", "FALSE", "SybizSQLUsername", "sa",
                  "SybizSQLPassword", "standin", "SybizSQLConnectionTimeout", "15", "SybizLastSyncedCustomers", Date.Now.AddMinutes(-1).ToString("s"))
        Const SYBIZ As String = "Data Source=127.0.0.1,14330;Initial Catalog=Sybiz;User ID=sa;Password=standin"
        Dim dicCompanies As New Dictionary(Of String, Integer)
        For Each strCode In {"Y", "Z"}
            ' Suffixes "Y" and "Z" give each company a distinct name under the shared code.
            dicCompanies(strCode) = NewCompany(, strCode)
            Exec(SMS, "UPDATE Company SET CompanyExoAccNo = @p1 WHERE CompanyID = @p0", dicCompanies(strCode), strCode & m_strKey)
            ' Y's customer is modified now and Z's a day ago, so only Y falls after the last sync.
            Exec(SYBIZ, "INSERT INTO DR.CustomerExpanded (Code, Name, PhysicalStreet, PhysicalSuburb, PhysicalState, Email, IsActive, CreatedOn, LastModifiedOn) VALUES (@p0, @p1, '1 Main St', 'Geelong', 'VIC', 'ar@localhost', @p2, @p3, @p3)",
                 strCode & m_strKey, "C" & m_strKey & strCode & " Pty", True, If(strCode = "Y", Date.Now, Date.Now.AddDays(-1)))
        Next
        RunTask("Sybiz Import SMS Data")

        ' Y's company takes the customer's email, code and name.
        Assert.Equal("ar@localhost", Exec(SMS, "SELECT CompanyEmailAddress FROM Company WHERE CompanyID = @p0 AND CompanyCode = @p1 AND CompanyName = @p2", dicCompanies("Y"), "Y" & m_strKey, "C" & m_strKey & "Y Pty"))
        ' Z keeps its original name, showing customers unchanged since the sync are skipped.
        Assert.Equal("C" & m_strKey & "Z", Exec(SMS, "SELECT CompanyName FROM Company WHERE CompanyID = @p0", dicCompanies("Z")))
    End Sub

    <Fact>
    Public Sub ArrowTenciaImportAddsTheSiteCompanysNewCreditorsAsSuppliers()
        ' The accounting system's database is a database on the same server.
        Const ARROWTENCIA As String = "Data Source=127.0.0.1,14330;Initial Catalog=ArrowTencia;User ID=sa;Password=standin"
        SetConfig(SMS, "SQLConnectionArrowTencia", ARROWTENCIA)
        ' Three creditors as code, company code and delete flag: one kept, one flagged deleted,
        ' and one under another company code.
        For Each strCreditor In {"A,RENRABEX,N", "D,RENRABEX,D", "O,OTHERCO,N"}
            Dim arrCreditor = strCreditor.Split(","c)
            Exec(ARROWTENCIA, "INSERT INTO CRS_MASTER (CREDITOR_CODE, COMPANY_CODE, CREDITOR_NAME, ADDRESS_3, GENERAL_EMAIL, DELETE_CREDITOR) VALUES (@p0, @p1, @p2, 'Geelong', 'ap@localhost', @p3)",
                 arrCreditor(0) & m_strKey, arrCreditor(1), "Creditor " & arrCreditor(0), arrCreditor(2))
        Next
        RunTask("SMS ArrowTencia Import Data", arrParams:={"synctype=Supplier"})

        ' Only the kept creditor becomes a PCS supplier, with its ADDRESS_3 as the city.
        Assert.Equal("Geelong", Exec(PCS, "SELECT fldSupplierCity FROM Supplier WHERE fldSupplierCode = @p0 AND fldSupplierName = 'Creditor A'", "A" & m_strKey))
        ' Neither the deleted creditor nor the other company's creditor is added.
        Assert.Equal(0, CInt(Exec(PCS, "SELECT COUNT(*) FROM Supplier WHERE fldSupplierCode IN (@p0, @p1)", "D" & m_strKey, "O" & m_strKey)))
    End Sub

    <Fact>
    Public Sub ArrowTenciaImportStoresTheDefaultCountryItAddsWithANewCustomer()
        Const ARROWTENCIA As String = "Data Source=127.0.0.1,14330;Initial Catalog=ArrowTencia;User ID=sa;Password=standin"
        SetConfig(SMS, "SQLConnectionArrowTencia", ARROWTENCIA)
        ' The import's default country is not stored yet, so the import adds it.
        Exec(SMS, "DELETE FROM Country WHERE CountryName = 'Australia'")
        ' The customer code serves as the name too.
        Exec(ARROWTENCIA, "INSERT INTO DRS_MASTER (CUSTOMER_CODE, COMPANY_CODE, CUSTOMER_NAME, INACTIVE_FLAG, AREA_CODE) VALUES (@p0, 'RENRABEX', @p0, 'N', '7')", "C" & m_strKey)
        RunTask("SMS ArrowTencia Import Data", arrParams:={"synctype=Customer"})

        ' The company's country id must equal the id of the country row the import added.
        Assert.Equal(Exec(SMS, "SELECT CountryID FROM Country WHERE CountryName = 'Australia'"), Exec(SMS, "SELECT CountryID FROM Company WHERE CompanyCode = @p0", "C" & m_strKey))
    End Sub

    <Fact>
    Public Sub LorverelOrderThatFailsOnALaterLineLeavesItsSerialsPcsStockUnsold()
        ' The class has no constructor, so this test prepares the schemas itself before using PCS.
        ApplySchemas()
        NewCompany()
        NewProduct("P" & m_strKey)
        Dim strSerial = New Random().Next(100000000, 999999999).ToString()
        ' An unsold PCS transaction holding a random serial, which the first order line names in
        ' its notes.
        Dim lngTransaction = CLng(Exec(PCS, "INSERT INTO [Transaction] (fldProductCode, fldTransactionDateTime, fldTransactionNetWeight, fldExternalSerial, fldTransactionSold) VALUES (@p0, @p1, 7.5, @p2, @p3); SELECT CAST(SCOPE_IDENTITY() AS bigint)",
                                   "P" & m_strKey, Date.Now, strSerial, False))
        ' The first line refers to the serial; the second refers to the product "X"+key, which was
        ' never created, so the import fails on that later line.
        Dim oOrder As New Valtatia.Plugins.SMSWinForm.Models.Order With {.CompanyCode = "C" & m_strKey, .OrderNumber = "PO" & m_strKey, .OrderLines = New List(Of Valtatia.Plugins.SMSWinForm.Models.OrderLine) From {
            New Valtatia.Plugins.SMSWinForm.Models.OrderLine With {.ItemCode = "P" & m_strKey, .Quantity = 1, .PriceExGST = 2, .Notes = "SERIAL NO: S" & strSerial},
            New Valtatia.Plugins.SMSWinForm.Models.OrderLine With {.ItemCode = "X" & m_strKey, .Quantity = 1, .PriceExGST = 2}}}
        Assert.Throws(Of Exception)(Sub() Call New Valtatia.Plugins.SMSWinForm.clsSMSOrderImporting(PCS, SMS).ImportOrderEDI_Lorverel(oOrder))

        ' No order and the serial still unsold show that the first line's work did not persist.
        Assert.Equal(0, CInt(Exec(SMS, "SELECT COUNT(*) FROM Orders WHERE OrderNo = @p0", "PO" & m_strKey)))
        Assert.False(CBool(Exec(PCS, "SELECT fldTransactionSold FROM [Transaction] WHERE fldTransactionID = @p0", lngTransaction)))
    End Sub

    <Fact>
    Public Sub LorverelOrderLineWithNoPriceImportsAtNoPriceWhenThePcsProductHasNone()
        ApplySchemas()
        NewCompany()
        Dim intProduct = NewProduct("P" & m_strKey)
        ' A PCS product with only a code, so it has no price to fall back on.
        Exec(PCS, "INSERT INTO Product (fldProductCode) VALUES (@p0)", "P" & m_strKey)
        Dim oOrder As New Valtatia.Plugins.SMSWinForm.Models.Order With {.CompanyCode = "C" & m_strKey, .OrderNumber = "PO" & m_strKey, .OrderLines = New List(Of Valtatia.Plugins.SMSWinForm.Models.OrderLine) From {
            New Valtatia.Plugins.SMSWinForm.Models.OrderLine With {.ItemCode = "P" & m_strKey, .Quantity = 1}}}
        Call New Valtatia.Plugins.SMSWinForm.clsSMSOrderImporting(PCS, SMS).ImportOrderEDI_Lorverel(oOrder)

        ' The line imports even though neither the order line nor the PCS product gives a price.
        Assert.Equal(1, CInt(Exec(SMS, "SELECT COUNT(*) FROM OrdersDetails WHERE ProductID = @p0", intProduct)))
    End Sub

End Class
