Imports System.Data.SqlClient
Imports System.IO
Imports Valtatia.PcsServicePlugins.FreshoIntegration

''' <summary>The three tasks run through the PCS service stand-in on the SQL Server stand-in (started by
''' .ci/run), with a local folder in place of Fresho's SFTP server (FileSystem=Local), each on a company and
''' a product of its own.</summary>
Public Class JobTests
    Implements IDisposable

    ''' <summary>
    ''' Both databases sit on one server. Rows are not removed after the tests, so every row a test
    ''' adds carries its random key.
    ''' </summary>
    Private Const SMS As String = "Data Source=127.0.0.1,14330;Initial Catalog=SMS;User ID=sa;Password=standin"
    Private Const PCS As String = "Data Source=127.0.0.1,14330;Initial Catalog=PCS;User ID=sa;Password=standin"
    ''' <summary>
    ''' Eight hex characters that name the folder and tag the company, product, order numbers and
    ''' order source, so tests stay apart in the shared databases.
    ''' </summary>
    Private ReadOnly m_strKey As String = Guid.NewGuid().ToString("N").Substring(0, 8)
    ''' <summary>
    ''' The folder is created as the instance is built, and xUnit builds one instance per test.
    ''' </summary>
    Private ReadOnly m_strFolder As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), m_strKey)).FullName
    Private ReadOnly m_intCompanyID As Integer
    Private ReadOnly m_intProductID As Integer

    ''' <summary>An active company with an address and an active product (PLU P{key}, price 10) in SMS and PCS.</summary>
    Public Sub New()
        ' The schemas are applied for each test before any insert, so the tables exist even on a
        ' new database.
        PcsServiceHost.SchemaUpdater.Apply(PCS, New DatabaseSchemaSource().GetPcsDatabaseSchemaXml())
        PcsServiceHost.SchemaUpdater.Apply(SMS, New DatabaseSchemaSource().GetSmsDatabaseSchemaXml())
        ' @p0 fills the company name, code and integration ID with one value. The '30 DAYS' credit
        ' term sets the due date in the upload test.
        m_intCompanyID = CInt(Exec(SMS, "INSERT INTO Company (CompanyName, CompanyCode, CompanyAddress, CompanyInactive, CompanyPricingLevel, IntegrationSystemCompanyID, CompanyCreditDays) VALUES (@p0, @p0, '12 Smith St', @p1, 0, @p0, '30 DAYS'); SELECT CAST(SCOPE_IDENTITY() AS int)", "Cafe " & m_strKey, False))
        ' ProductTax true makes the product's order lines taxable. The price of 10 is what the
        ' upload files show.
        m_intProductID = CInt(Exec(SMS, "INSERT INTO Product (ProductPLUCode, ProductDescription, ProductPrice, ProductInactive, ProductTax) VALUES (@p0, 'Rump', 10, @p1, @p2); SELECT CAST(SCOPE_IDENTITY() AS int)", "P" & m_strKey, False, True))
        ' The same code goes into PCS as an active product.
        Exec(PCS, "INSERT INTO Product (fldProductCode, fldProductDescription, fldProductActive) VALUES (@p0, 'Rump', @p1)", "P" & m_strKey, True)
    End Sub

    ''' <summary>
    ''' Only the folder is removed; the database rows stay.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(m_strFolder, True)
    End Sub

    Private Shared Function Exec(strConnection As String, strSql As String, ParamArray arrValues As Object()) As Object
        Using scConnection As New SqlConnection(strConnection), scCommand As New SqlCommand(strSql, scConnection)
            For i = 0 To arrValues.Length - 1
                scCommand.Parameters.AddWithValue("@p" & i, arrValues(i))
            Next
            scConnection.Open()
            Return scCommand.ExecuteScalar()
        End Using
    End Function

    Private Sub RunTask(strTask As String, ParamArray astrParams As String())
        ' Each "name=value" splits at its first '=', so a value may itself contain '='. A repeated
        ' name makes ToDictionary throw.
        Dim dicParams = astrParams.Select(Function(s) s.Split({"="c}, 2)).ToDictionary(Function(a) a(0), Function(a) a(1))
        ' These are set after the caller's pairs, so files always go to this test's folder.
        dicParams("FileSystem") = "Local"
        dicParams("Path") = m_strFolder
        ' The catalog finds the task by name among the plug-ins in the test's output folder.
        Dim pcCatalog As New PcsServiceHost.PluginCatalog({AppDomain.CurrentDomain.BaseDirectory})
        ' Wait blocks until the task ends, and a failure surfaces as an AggregateException.
        PcsServiceHost.TaskRunner.RunAsync(pcCatalog, pcCatalog.FindTask(strTask), dicParams, New PcsServiceHost.HostSettings With {.SmsConnectionString = SMS, .PcsConnectionString = PCS}).Wait()
    End Sub

    <Fact>
    Public Sub DownloadOrdersImportsEachOrderFileAndMovesItToProcessed()
        ' A random six-digit code, given to the task as both employee and sales rep.
        Dim intEmployee = New Random().Next(100000, 999999)
        Exec(SMS, "INSERT INTO Employee (EmployeeCode, EmployeeFirstName) VALUES (@p0, 'Sam')", intEmployee)
        ' "order" uses the product made in the constructor. "unknown" names an X product that does
        ' not exist, so its order fails.
        For Each strFile In {"order", "unknown"}
            Dim strProduct = If(strFile = "order", "P", "X") & m_strKey
            ' The order number is F plus the product code, such as FP followed by the key. The two
            ' lines of the same product are expected to merge.
            File.WriteAllText(Path.Combine(m_strFolder, strFile & ".xml"), $"<customer_orders><customer_order><order_number>F{strProduct}</order_number><invoice_date>2026-02-10T00:00:00</invoice_date>" &
                $"<customer_id>{m_intCompanyID}</customer_id><customer_name>Cafe {m_strKey}</customer_name><delivery_address>Cafe {m_strKey}, 12 Smith St, Parramatta NSW 2150</delivery_address>" &
                $"<order_lines><order_line><product_code>{strProduct}</product_code><quantity>2</quantity></order_line><order_line><product_code>{strProduct}</product_code><quantity>3</quantity></order_line></order_lines>" &
                "</customer_order></customer_orders>")
        Next

        RunTask("Fresho download orders", "EmployeeCode=" & intEmployee, "SalesRepCode=" & intEmployee, "OrderSource=S" & m_strKey)

        ' The order is found by its external number, its company and the test's own order source.
        Dim intOrderID = CInt(Exec(SMS, "SELECT OrderID FROM Orders WHERE ExternalOrderID = @p0 AND CompanyID = @p1 AND OrderSource = @p2", "FP" & m_strKey, m_intCompanyID, "S" & m_strKey))
        ' Lines of 2 and 3 merged into one line of 5.
        Assert.Equal(5D, CDec(Exec(SMS, "SELECT OrderItemQuantity FROM OrdersDetails WHERE OrderID = @p0 AND ProductID = @p1", intOrderID, m_intProductID)))
        ' The customer name at the start of the delivery address is dropped, and the rest splits
        ' into street, city and postcode.
        Assert.Equal("12 Smith St/Parramatta/2150", Exec(SMS, "SELECT OrderDeliveryAddress1 + '/' + OrderDeliveryCity + '/' + OrderDeliveryPostcode FROM OrdersDelivery WHERE OrderID = @p0", intOrderID))
        ' The company account takes its name from the file's customer_id, which is the company ID.
        Assert.Equal(CStr(m_intCompanyID), Exec(SMS, "SELECT CompanyAccountName FROM CompanyAccount WHERE CompanyID = @p0", m_intCompanyID))
        ' An imported file moves into a processed subfolder.
        Assert.True(File.Exists(Path.Combine(m_strFolder, "processed", "order.xml")))
        ' A file with an order that fails stays to be tried again.
        Assert.Null(Exec(SMS, "SELECT OrderID FROM Orders WHERE ExternalOrderID = @p0", "FX" & m_strKey))
        Assert.True(File.Exists(Path.Combine(m_strFolder, "unknown.xml")))
    End Sub

    <Fact>
    Public Sub DownloadOrdersRetriesAFileWithAFailedOrderWithoutImportingItsOtherOrdersAgain()
        Dim intEmployee = New Random().Next(100000, 999999)
        Exec(SMS, "INSERT INTO Employee (EmployeeCode, EmployeeFirstName) VALUES (@p0, 'Sam')", intEmployee)
        ' One file with two orders: FP plus the key on the real product, and FX plus the key on a
        ' missing one.
        File.WriteAllText(Path.Combine(m_strFolder, "orders.xml"), "<customer_orders>" & String.Concat({"P", "X"}.Select(Function(s) $"<customer_order><order_number>F{s}{m_strKey}</order_number>" &
            $"<invoice_date>2026-02-10T00:00:00</invoice_date><customer_id>{m_intCompanyID}</customer_id><customer_name>Cafe {m_strKey}</customer_name><delivery_address>12 Smith St, Parramatta NSW 2150</delivery_address>" &
            $"<order_lines><order_line><product_code>{s}{m_strKey}</product_code><quantity>1</quantity></order_line></order_lines></customer_order>")) & "</customer_orders>")

        ' The second run retries the file because FX failed.
        For i = 1 To 2
            RunTask("Fresho download orders", "EmployeeCode=" & intEmployee, "SalesRepCode=" & intEmployee, "OrderSource=S" & m_strKey)
        Next

        ' Only one FP order exists after both runs, so the retry did not import it again.
        Assert.Equal(1, CInt(Exec(SMS, "SELECT COUNT(*) FROM Orders WHERE ExternalOrderID = @p0", "FP" & m_strKey)))
        ' The file stays where it is because one of its orders still fails.
        Assert.True(File.Exists(Path.Combine(m_strFolder, "orders.xml")))
    End Sub

    <Fact>
    Public Sub DownloadOrdersAtFreshoPricesTakesALineOfNoQuantity()
        Dim intEmployee = New Random().Next(100000, 999999)
        Exec(SMS, "INSERT INTO Employee (EmployeeCode, EmployeeFirstName) VALUES (@p0, 'Sam')", intEmployee)
        ' A line with quantity 0, unit price 11 and tax 0, where the product's own price is 10.
        File.WriteAllText(Path.Combine(m_strFolder, "order.xml"), $"<customer_orders><customer_order><order_number>FQ{m_strKey}</order_number><invoice_date>2026-02-10T00:00:00</invoice_date>" &
            $"<customer_id>{m_intCompanyID}</customer_id><customer_name>Cafe {m_strKey}</customer_name><delivery_address>12 Smith St, Parramatta NSW 2150</delivery_address>" &
            $"<order_lines><order_line><product_code>P{m_strKey}</product_code><quantity>0</quantity><unit_price>11</unit_price><tax>0</tax></order_line></order_lines></customer_order></customer_orders>")

        ' With OrderLinePriceSource=FreshoPrice, the order takes the unit price from the file.
        RunTask("Fresho download orders", "EmployeeCode=" & intEmployee, "SalesRepCode=" & intEmployee, "OrderSource=S" & m_strKey, "OrderLinePriceSource=FreshoPrice")

        ' The line is kept despite its zero quantity and is priced at 11, not 10.
        Assert.Equal(11D, CDec(Exec(SMS, "SELECT ItemUnitPrice FROM OrdersDetails d JOIN Orders o ON o.OrderID = d.OrderID WHERE o.ExternalOrderID = @p0", "FQ" & m_strKey)))
    End Sub

    <Fact>
    Public Sub UploadInvoicesWritesAnInvoiceForEachDownloadedOrderAndMarksItUploaded()
        ' An order without the Fresho order number is logged and left, and the next is still uploaded.
        Dim intNoNumberID = CInt(Exec(SMS, "INSERT INTO Orders (CompanyID, OrderSource, OrderCheckoutDate) VALUES (@p0, @p1, '2026-02-10'); SELECT CAST(SCOPE_IDENTITY() AS int)", m_intCompanyID, "S" & m_strKey))
        Dim intEmployee = New Random().Next(100000, 999999)
        Exec(SMS, "INSERT INTO Employee (EmployeeCode, EmployeeFirstName) VALUES (@p0, 'Sam')", intEmployee)
        File.WriteAllText(Path.Combine(m_strFolder, "order.xml"), $"<customer_orders><customer_order><order_number>F100</order_number><ref>PO-9</ref><invoice_date>2026-02-10T00:00:00</invoice_date>" &
            $"<customer_id>{m_intCompanyID}</customer_id><customer_name>Cafe {m_strKey}</customer_name><delivery_address>12 Smith St, Parramatta NSW 2150</delivery_address>" &
            $"<order_lines><order_line><product_code>P{m_strKey}</product_code><quantity>3</quantity></order_line></order_lines></customer_order></customer_orders>")
        RunTask("Fresho download orders", "EmployeeCode=" & intEmployee, "SalesRepCode=" & intEmployee, "OrderSource=S" & m_strKey)
        ' The downloaded order is the only other order with this company and source.
        Dim intOrderID = CInt(Exec(SMS, "SELECT OrderID FROM Orders WHERE CompanyID = @p0 AND OrderSource = @p1 AND OrderID <> @p2", m_intCompanyID, "S" & m_strKey, intNoNumberID))

        RunTask("Fresho upload invoices", "OrderSource=S" & m_strKey)

        ' One file per order, named by its OrderID.
        Dim strInvoice = File.ReadAllText(Path.Combine(m_strFolder, $"Invoice{intOrderID}.xml"))
        Assert.Contains("<ref>PO-9</ref>", strInvoice)
        Assert.Contains($"<customer_id>{m_intCompanyID}</customer_id>", strInvoice)
        ' The company's '30 DAYS' term puts the due date 30 days after the invoice date.
        Assert.Contains("<due_date>2026-03-12", strInvoice)
        Assert.Contains($"<product_code>P{m_strKey}</product_code>", strInvoice)
        ' 3 × 10 = 30 ex tax, and the expected tax is a tenth of that.
        Assert.Contains("<tax>3.0", strInvoice)
        ' A successful upload sets OrderUploaded.
        Assert.True(CBool(Exec(SMS, "SELECT OrderUploaded FROM Orders WHERE OrderID = @p0", intOrderID)))
        Assert.False(File.Exists(Path.Combine(m_strFolder, $"Invoice{intNoNumberID}.xml")))
        ' The skipped order keeps OrderUploaded as NULL, which reads back as DBNull.Value.
        Assert.Equal(DBNull.Value, Exec(SMS, "SELECT OrderUploaded FROM Orders WHERE OrderID = @p0", intNoNumberID))
    End Sub

    <Fact>
    Public Sub UploadSystemDataWritesTheSiteProductsAndCustomers()
        ' A new site named by the key. Only the product and company linked below belong to it.
        Dim gSite = Guid.NewGuid()
        Exec(SMS, "INSERT INTO WebOrderSites (WebOrderSiteID, WebOrderSiteName, WebOrderSiteType) VALUES (@p0, @p1, 'Fresho')", gSite, m_strKey)
        Exec(SMS, "INSERT INTO WebOrderSiteProducts (WebOrderSiteProductID, WebOrderSiteID, ProductID) VALUES (@p0, @p1, @p2)", Guid.NewGuid(), gSite, m_intProductID)
        Exec(SMS, "INSERT INTO WebOrderSiteCompanies (WebOrderSiteCompanyID, WebOrderSiteID, CompanyID) VALUES (@p0, @p1, @p2)", Guid.NewGuid(), gSite, m_intCompanyID)

        ' SiteName selects the site. The JSON list holds one price level, Base, with value 0.
        RunTask("Fresho upload system data", "SiteName=" & m_strKey, "ApiVersion=Version2", "PriceLevelList=[{""FreshoPriceLevelName"":""Base"",""Value"":0}]")

        ' Exactly one products file is expected in this folder; Single fails if there are none or
        ' several.
        Dim astrProducts = File.ReadAllLines(Directory.GetFiles(Path.Combine(m_strFolder, "product_availability_standard_pricing", "purge_and_replace")).Single())
        ' The header plus the one linked product.
        Assert.Equal(2, astrProducts.Length)
        ' The price of 10 is printed with four decimals, followed by the code, the unit EACH and
        ' the description.
        Assert.StartsWith($"10.0000,P{m_strKey},EACH,Rump,", astrProducts(1))
        Dim astrCustomers = File.ReadAllLines(Path.Combine(m_strFolder, "customer_data", "purge_and_replace", "customer_list.csv"))
        ' The header plus the one linked company.
        Assert.Equal(2, astrCustomers.Length)
        Assert.Contains($"Cafe {m_strKey}", astrCustomers(1))
    End Sub

End Class
