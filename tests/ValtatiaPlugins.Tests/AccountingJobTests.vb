Imports System.IO

''' <summary>Part 006's tasks that read and write the accounting systems' databases (Sybiz, ArrowTencia, MYOB EXO),
''' each a database of that name on the SQL Server stand-in, run by name through the PCS service stand-in.</summary>
Public Class AccountingJobTests
    ''' <summary>
    ''' Each accounting system is a separate catalog on the same server, reached with the same login
    ''' as the PCS and SMS databases.
    ''' </summary>
    Private Const SYBIZ As String = "Data Source=127.0.0.1,14330;Initial Catalog=Sybiz;User ID=sa;Password=standin"
    Private Const ARROWTENCIA As String = "Data Source=127.0.0.1,14330;Initial Catalog=ArrowTencia;User ID=sa;Password=standin"
    Private Const MYOBEXO As String = "Data Source=127.0.0.1,14330;Initial Catalog=MYOBEXO;User ID=sa;Password=standin"
    ''' <summary>
    ''' A new eight-character key for each test instance. It is put into codes and names so that
    ''' this test's rows can be told apart from rows left by other runs.
    ''' </summary>
    Private ReadOnly m_strKey As String = NewKey()

    ''' <summary>
    ''' xUnit makes a new instance for each test, so this runs before every test. ApplySchemas
    ''' returns at once after its first successful run.
    ''' </summary>
    Public Sub New()
        ApplySchemas()
    End Sub

    ''' <summary>A PCS database of the test's own: the site's tables from the stand-in's PCS.sql, then the plug-ins', as the host applies them.</summary>
    Private Shared Function OwnPcsDatabase(strName As String) As String
        ' The catalog name in the shared PCS connection string is swapped for the given name, so
        ' the task works on a database separate from the one the other tests share.
        Dim strConnection = PCS.Replace("Catalog=PCS", "Catalog=" & strName)
        ' The site tables are created from the PCS.sql script, found four folders above the test
        ' binaries. The plug-ins are loaded from the binaries' own folder.
        HqWebServiceStandIn.HqWebService.CreateSiteTables(strConnection, Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "stubs", "SqlServerStandIn", "schema", "PCS.sql"),
                                                          New PcsServiceHost.PluginCatalog({AppDomain.CurrentDomain.BaseDirectory}), True)
        Return strConnection
    End Function

    ''' <summary>
    ''' Inserts an accounting product and returns its identity. The description is D followed by the
    ''' code, which the import test expects back as DP plus the key.
    ''' </summary>
    Friend Shared Function NewSybizProduct(strCode As String, intGroup As Integer, blnSerialTracked As Boolean) As Integer
        ' SCOPE_IDENTITY in the same batch returns the key of this insert. It is cast to int so
        ' that Exec's scalar converts cleanly with CInt.
        Return CInt(Exec(SYBIZ, "INSERT INTO ic.Product (Code, Description, ExtendedDescription, IsActive, ProductGroupId, LastCost, IsSerialTracked, LastModifiedOn) VALUES (@p0, @p1, 'Ext', @p2, @p3, 4.5, @p4, @p5); SELECT CAST(SCOPE_IDENTITY() AS int)",
                         strCode, "D" & strCode, True, intGroup, blnSerialTracked, Date.Now))
    End Function

    <Fact>
    Public Sub MyobExoExportWritesEachOrderAsAnInvoiceHeaderAndLinesCutToTheColumnLengths()
        ' These are the config rows the export reads: the target connection, a tax rate of 0.1, a
        ' lower-case invoice prefix, and an SMTP password encrypted with the plug-in's own DES
        ' helper.
        SetConfig(SMS, "MYOBEXOConnectionString", MYOBEXO, "DefaultSaleTax", "0.1", "DefaultExportUpdateLevels", "False", "InvoiceNoPrefix", "inv",
                  "SMTPPassword", Valtatia.Plugins.DESEncryptString("pw"))
        ' The company name is well over 40 characters, so the export has to cut it to fit the
        ' column.
        Dim strName = "C" & m_strKey & " Meat Wholesalers of the Western District Pty Ltd"
        Dim intCompany = CInt(Exec(SMS, "INSERT INTO Company (CompanyName, CompanyCode, CompanyAddress, CompanyCreditDays, CompanyExoAccNo, CompanyInactive) VALUES (@p0, @p1, @p2, '30 Days', '42', @p3); SELECT CAST(SCOPE_IDENTITY() AS int)",
                                   strName, "C" & m_strKey, "1 Main St" & vbCrLf & "Geelong VIC 3220", False))
        Dim intProduct = CInt(Exec(SMS, "INSERT INTO Product (ProductPLUCode, ProductDescription, ProductInactive, ProductWeightBased, ProductTax) VALUES (@p0, 'Rump', @p1, @p1, @p2); SELECT CAST(SCOPE_IDENTITY() AS int)", "P" & m_strKey, False, True))
        ' The order is inserted as not exported. After the run, the last assertion expects the
        ' task to have marked it exported.
        Dim intOrder = CInt(Exec(SMS, "INSERT INTO Orders (CompanyID, OrderNo, OrderInactive, OrderExported, OrderCheckoutDate) VALUES (@p0, @p1, @p2, @p3, @p4); SELECT CAST(SCOPE_IDENTITY() AS int)", intCompany, "PO" & m_strKey, True, False, Date.Today))
        ' One line of quantity 3 at 2.5 each, not weight-based, which gives a subtotal of 3 × 2.5
        ' = 7.5.
        Exec(SMS, "INSERT INTO OrdersDetails (OrderID, ProductID, ItemUnitPrice, OrderItemQuantity, OrderItemWeight, OrderItemWeightBased) VALUES (@p0, @p1, 2.5, 3, 0, @p2)", intOrder, intProduct, False)
        ' The ediname parameter picks the export target by name.
        RunTask("SMS EDI File Exporting", arrParams:={"ediname=MYOBEXO"})

        ' The header is matched on the order ID and an invoice number of INV plus the order ID, so
        ' the prefix inv is expected in upper case. It also has to carry account 42 and subtotal
        ' 7.5.
        Dim intHeader = CInt(Exec(MYOBEXO, "SELECT SEQNO FROM DR_INVHDR WHERE X_VALTATIA_HDR_ID = @p0 AND INVNO = @p1 AND ACCNO = 42 AND SUBTOTAL = 7.5 AND ORDERLINE_NO = 1", intOrder, "INV" & intOrder))
        ' The name is cut to the 40 characters of the NAME column, read from the catalog.
        Assert.Equal(strName.Substring(0, 40), Exec(MYOBEXO, "SELECT NAME FROM DR_INVHDR WHERE SEQNO = @p0", intHeader))
        ' With tax at 0.1, the line total including tax is 7.5 + 0.75 = 8.25.
        Assert.Equal(8.25, CDbl(Exec(MYOBEXO, "SELECT LINETOTAL_INCTAX FROM DR_INVLINES WHERE HDR_SEQNO = @p0 AND STOCKCODE = @p1 AND QUANTITY = 3", intHeader, "P" & m_strKey)))
        ' The line's tax is 7.5 × 0.1 = 0.75.
        Assert.Equal(0.75, CDbl(Exec(MYOBEXO, "SELECT LINETOTAL_TAX FROM DR_INVLINES WHERE HDR_SEQNO = @p0", intHeader)))
        Assert.True(CBool(Exec(SMS, "SELECT OrderExported FROM Orders WHERE OrderID = @p0", intOrder)))
    End Sub

    <Fact>
    Public Sub SybizImportPcsDataImportsGroupsProductsAndBarcodes()
        ' The product sync stamp is set a day back. That is earlier than the LastModifiedOn of the
        ' product inserted below, which is the current time.
        SetConfig(PCS, "ConnectionStringSybiz", SYBIZ, "LastSyncSybizProduct", Date.Now.AddDays(-1).ToString("s"))
        ' The group id becomes the PCS product type id: one that no other run's type holds.
        Dim intGroup = New Random().Next(100000, Integer.MaxValue)
        Exec(SYBIZ, "INSERT INTO ic.ProductGroup (ProductGroupId, Description, IsActive) VALUES (@p0, @p1, @p2)", intGroup, "G" & m_strKey, True)
        Dim intProduct = NewSybizProduct("P" & m_strKey, intGroup, True)
        ' A random eight-digit barcode is stored after a prefix of 930 and a space. The import is
        ' expected to give it back as 930 followed by the digits, with the space gone.
        Dim strBarcode = CStr(New Random().Next(10000000, 99999999))
        Exec(SYBIZ, "INSERT INTO ic.ProductBarcode (ProductId, Barcode) VALUES (@p0, @p1)", intProduct, "930 " & strBarcode)
        RunTask("Sybiz Import PCS Data")

        Assert.Equal("G" & m_strKey, Exec(PCS, "SELECT fldProductTypeDescription FROM ProductType WHERE fldProductTypeID = @p0", intGroup))
        Assert.Equal("DP" & m_strKey, Exec(PCS, "SELECT fldProductDescription FROM Product WHERE fldProductCode = @p0 AND fldProductTypeID = @p1", "P" & m_strKey, intGroup))
        ' The product was inserted as serial-tracked, so the import is expected to mark it
        ' traceable.
        Assert.True(CBool(Exec(PCS, "SELECT ProductTraceble FROM ProductAdditional WHERE ProductCode = @p0", "P" & m_strKey)))
        Assert.Equal("930" & strBarcode, Exec(PCS, "SELECT fldProductAltBarcodes FROM ProductBarcodes WHERE fldProductCode = @p0", "P" & m_strKey))
    End Sub

    ''' <summary>A new purchase order is made in PCS, and then each of its lines is updated from Sybiz, not only the first. The job reads the
    ''' site's purchase order script from the service's program folder: it runs as the service.</summary>
    <Fact>
    Public Sub SybizImportPcsDataUpdatesEveryLineOfAnExistingPurchaseOrder()
        ' Only the purchase order sync stamp is set back here, again to a day earlier than the
        ' rows inserted now.
        SetConfig(PCS, "ConnectionStringSybiz", SYBIZ, "LastSyncSybizPO", Date.Now.AddDays(-1).ToString("s"))
        Dim intSupplier = CInt(Exec(SYBIZ, "INSERT INTO cr.Supplier (Code, Name, IsActive, Telephone1, Email, LastModifiedOn) VALUES (@p0, 'S', @p1, '', '', @p2); SELECT CAST(SCOPE_IDENTITY() AS int)", "S" & m_strKey, True, Date.Now))
        Dim intOrder = CInt(Exec(SYBIZ, "INSERT INTO cr.PurchaseOrderExpanded (PurchaseOrderNumber, InvoiceSupplierId, TransactionDate, DeliveryDate, Reference, LastModifiedOn) VALUES (@p0, @p1, @p2, @p2, 'R', @p2); SELECT CAST(SCOPE_IDENTITY() AS int)",
                                 "PO" & m_strKey, intSupplier, Date.Now))
        ' Two lines, A and B, each with 10 ordered, none delivered and a unit cost of 2. The line
        ' number is the character code of the letter, so A is 65.
        For Each strLine In {"A", "B"}
            Exec(SYBIZ, "INSERT INTO cr.PurchaseOrderLineExpanded (PurchaseOrderId, [LineNo], ProductCode, LocationDescription, QuantityOrdered, QuantityDelivered, UnitCost) VALUES (@p0, @p1, @p2, @p3, 10, 0, 2)", intOrder, Asc(strLine), strLine & m_strKey, "Room " & m_strKey)
        Next
        SiteFileJobTests.RunService("Sybiz Import PCS Data")
        ' A new purchase order is made for the outstanding quantities, shipped to its lines' location.
        Dim strOrder = CStr(Exec(PCS, "SELECT CAST(OrderID AS nvarchar(50)) FROM [Order] WHERE OrderNumber = @p0 AND SupplierCode = @p1 AND OrderShipTo1 = @p2", "PO" & m_strKey, "S" & m_strKey, "Room " & m_strKey))
        ' The outstanding quantity is ordered minus delivered, 10 − 0 = 10, at the unit cost of 2.
        ' The order ID is read as text and parsed into a Guid for the parameter.
        Assert.Equal(10D, CDec(Exec(PCS, "SELECT OrderDetailsQTY FROM OrderDetail WHERE OrderID = @p0 AND ProductCode = @p1 AND OrderDetailsUnitPrice = 2", New Guid(strOrder), "A" & m_strKey)))
        ' Delivering 4 on every line of the order leaves 10 − 4 = 6 outstanding on each line.
        Exec(SYBIZ, "UPDATE cr.PurchaseOrderLineExpanded SET QuantityDelivered = 4 WHERE PurchaseOrderId = @p0", intOrder)
        ' The job stamps its last sync in UTC+8: the second run reads from yesterday again.
        SetConfig(PCS, "LastSyncSybizPO", Date.Now.AddDays(-1).ToString("s"))
        SiteFileJobTests.RunService("Sybiz Import PCS Data")

        ' Both lines must now read 6. B's update is checked as well as A's.
        Assert.Equal({6D, 6D}, {"A", "B"}.Select(Function(l) CDec(Exec(PCS, "SELECT OrderDetailsQTY FROM OrderDetail WHERE OrderID = @p0 AND ProductCode = @p1", New Guid(strOrder), l & m_strKey))))
    End Sub

    <Fact>
    Public Sub SybizImportProductDataReplacesTheBinsAndAddsStockForBalancesAndSerialNumbers()
        ' The job empties ProductLocation, so it runs on a PCS database of its own.
        Dim strPcs = OwnPcsDatabase("PCSSybizProductData")
        ' Only this separate database gets the connection setting. The run is pointed at it
        ' through the host settings further down.
        SetConfig(strPcs, "ConnectionStringSybiz", SYBIZ)
        ' The pallet location and the accounting location below share one description. The
        ' imported bin of B is expected to point at this pallet location's ID.
        Dim lngPallet = CLng(Exec(strPcs, "INSERT INTO PalletLocation (fldPalletLocationDescription, fldPalletLocationActive) VALUES (@p0, @p1); SELECT CAST(SCOPE_IDENTITY() AS bigint)", "Room " & m_strKey, True))
        Dim intLocation = CInt(Exec(SYBIZ, "INSERT INTO ic.Location (Code, Description, IsActive) VALUES (@p0, @p1, @p2); SELECT CAST(SCOPE_IDENTITY() AS int)", "L" & m_strKey, "Room " & m_strKey, True))
        ' Two products go in, each with a balance of 12 at the one location, a bin named Bin plus
        ' its code, and one available serial number. Only the code starting with N is
        ' serial-tracked.
        For Each strCode In {"B" & m_strKey, "N" & m_strKey}
            Exec(strPcs, "INSERT INTO Product (fldProductCode, fldProductGrade, fldProductFrozen, fldProductPackage, fldProductPieces, fldProductFixWeight, fldProductEANBarcode, fldProductPrice) VALUES (@p0, '', @p1, '', 0, 0, 0, 0)", strCode, False)
            Dim intProduct = NewSybizProduct(strCode, 0, strCode.StartsWith("N"))
            Exec(SYBIZ, "INSERT INTO ic.ProductBalance (ProductId, LocationId, Quantity) VALUES (@p0, @p1, 12)", intProduct, intLocation)
            Exec(SYBIZ, "INSERT INTO ic.ProductLocation (ProductId, LocationId, BinNo) VALUES (@p0, @p1, @p2)", intProduct, intLocation, "Bin" & strCode)
            Exec(SYBIZ, "INSERT INTO ic.SerialNumber (SerialNumber, SourceProductId, SourceLocationId, IsAvailable) VALUES (@p0, @p1, @p2, @p3)", "SN" & strCode, intProduct, intLocation, True)
        Next
        ' This old row should be gone after the run, because the task empties ProductLocation
        ' first.
        Exec(strPcs, "INSERT INTO ProductLocation (fldProductLocationDescription) VALUES ('Old')")
        ' RunTask keeps a PCS connection string the caller supplies, so the task reads and writes
        ' the separate database.
        RunTask("Sybiz Import Product Data", New PcsServiceHost.HostSettings With {.PcsConnectionString = strPcs})

        Assert.Equal(0, CInt(Exec(strPcs, "SELECT COUNT(*) FROM ProductLocation WHERE fldProductLocationDescription = 'Old'")))
        ' The bin of B is imported as active and linked to the matching pallet location.
        Assert.Equal(lngPallet, CLng(Exec(strPcs, "SELECT fldPalletLocationID FROM ProductLocation WHERE fldProductCode = @p0 AND BinNo = @p1 AND fldProductLocationActive = @p2", "B" & m_strKey, "BinB" & m_strKey, True)))
        ' A balance of a product without serial numbers is one stock line at its pallet location; each serial number of the other is one of its own.
        Assert.Equal(12D, CDec(Exec(strPcs, "SELECT t.StockQty FROM [Transaction] t INNER JOIN TransactionAdditional a ON a.fldTransactionID = t.fldTransactionID WHERE t.fldProductCode = @p0 AND a.fldPalletLocationID = @p1", "B" & m_strKey, lngPallet)))
        ' The stock line of N carries its serial number, SNN plus the key, as the external serial.
        Assert.Equal("SNN" & m_strKey, Exec(strPcs, "SELECT fldExternalSerial FROM [Transaction] WHERE fldProductCode = @p0", "N" & m_strKey))
    End Sub

    <Fact>
    Public Sub ArrowTenciaDefaultSyncImportsProductsCustomersAndSuppliers()
        ' This task reads its config from the SMS database, and the results are checked in both
        ' the SMS and the PCS databases.
        SetConfig(SMS, "SQLConnectionArrowTencia", ARROWTENCIA)
        ' Australia is added only when it is missing, so reruns don't add it twice. The imported
        ' company is expected to be joined to that row.
        Exec(SMS, "INSERT INTO Country (CountryName, CountryIsActive) SELECT 'Australia', @p0 WHERE NOT EXISTS (SELECT 1 FROM Country WHERE CountryName = 'Australia')", True)
        ' Every source row carries the company code RENRABEX.
        Exec(ARROWTENCIA, "INSERT INTO STK_SUBCAT_NAMES (SUB_CATEGORY, COMPANY_CODE, DESCRIPTION) VALUES (@p0, 'RENRABEX', 'Fish')", "K" & m_strKey)
        Exec(ARROWTENCIA, "INSERT INTO STK_MASTER (STOCK_CODE, COMPANY_CODE, STOCK_DESCRIPTION_1, SELL_PRICE_1, LAST_COST, UNIT_OF_MEASURE, SUB_CATEGORY, SALES_TAX_TYPE) VALUES (@p0, 'RENRABEX', 'Snapper', 12.5, 7, 'KG', @p1, 'N')",
             "P" & m_strKey, "K" & m_strKey)
        Exec(ARROWTENCIA, "INSERT INTO DRS_MASTER (CUSTOMER_CODE, COMPANY_CODE, CUSTOMER_NAME, ADDRESS_1, ADDRESS_3, INACTIVE_FLAG, AREA_CODE) VALUES (@p0, 'RENRABEX', @p1, '1 Wharf Rd', 'Geelong', 'N', '7')", "C" & m_strKey, "Shop " & m_strKey)
        ' One customer has two invoice e-mail rows, which the import joins into one address field.
        Exec(ARROWTENCIA, "INSERT INTO DRS_EMAIL_INVOICE (CUSTOMER_CODE, FORM_CODE, EMAIL_ADDRESS) VALUES (@p0, 'I', 'ap@localhost'), (@p0, 'I', 'boss@localhost')", "C" & m_strKey)
        Exec(ARROWTENCIA, "INSERT INTO CRS_MASTER (CREDITOR_CODE, COMPANY_CODE, CREDITOR_NAME, DELETE_CREDITOR) VALUES (@p0, 'RENRABEX', 'Boat', 'N')", "S" & m_strKey)
        RunTask("SMS ArrowTencia Import Data")

        ' The sell price of 12.5 reaches both the PCS product and the SMS product.
        Assert.Equal(12.5D, CDec(Exec(PCS, "SELECT fldProductPrice FROM Product WHERE fldProductCode = @p0 AND fldProductDescription = 'Snapper'", "P" & m_strKey)))
        Assert.Equal(12.5D, CDec(Exec(SMS, "SELECT ProductPrice FROM Product WHERE ProductPLUCode = @p0", "P" & m_strKey)))
        ' The invoice addresses are joined in no set order.
        Dim strEmails = CStr(Exec(SMS, "SELECT c.CompanyEmailAddress FROM Company c INNER JOIN Country n ON n.CountryID = c.CountryID WHERE c.CompanyCode = @p0 AND n.CountryName = 'Australia'", "C" & m_strKey))
        ' Splitting on comma-space and sorting makes the check pass whatever order the two
        ' addresses were joined in.
        Assert.Equal({"ap@localhost", "boss@localhost"}, strEmails.Split({", "}, StringSplitOptions.None).OrderBy(Function(e) e))
        ' The creditor is imported as a PCS supplier under its code.
        Assert.Equal("Boat", Exec(PCS, "SELECT fldSupplierName FROM Supplier WHERE fldSupplierCode = @p0", "S" & m_strKey))
    End Sub

    <Fact>
    Public Sub SybizImportSmsDataAddsACompanyForANewCustomerAndImportsItsSalesOrder()
        ' The connection is given as separate parts using SQL rather than Windows authentication.
        ' The customer sync stamp is set one minute back, before the customer's CreatedOn.
        SetConfig(SMS, "SybizEnableIntegration", "TRUE", "SybizSQLServerName", "127.0.0.1,14330", "SybizSQLDBName", "Sybiz", "SybizSQLUseWindowAuth", "FALSE", "SybizSQLUsername", "sa",
                  "SybizSQLPassword", "standin", "SybizSQLConnectionTimeout", "15", "SybizLastSyncedCustomers", Date.Now.AddMinutes(-1).ToString("s"))
        Exec(SYBIZ, "INSERT INTO DR.CustomerExpanded (Code, Name, PhysicalStreet, PhysicalSuburb, PhysicalState, Email, IsActive, CreatedOn, LastModifiedOn) VALUES (@p0, @p1, '2 Main St', 'Geelong', 'VIC', 'new@localhost', @p2, @p3, @p3)",
             "N" & m_strKey, "New " & m_strKey, True, Date.Now)
        ' Its sales order, read by the site's order script from the service's program folder: the job runs as the service.
        Exec(SMS, "INSERT INTO Product (ProductPLUCode, ProductDescription, ProductInactive, ProductWeightBased) VALUES (@p0, 'Rump', @p1, @p1)", "P" & m_strKey, False)
        ' The sales order names the new customer by code, so it can only be attached once the
        ' import has made that company.
        Dim intSalesOrder = CInt(Exec(SYBIZ, "INSERT INTO DR.SalesOrderExpanded (SalesOrderNumber, OrderCustomerCode, OrderCustomerName, TransactionDate, DeliveryDate, Reference) VALUES (@p0, @p1, @p2, @p3, @p3, 'R'); SELECT CAST(SCOPE_IDENTITY() AS int)",
                                      "SO" & m_strKey, "N" & m_strKey, "New " & m_strKey, Date.Now))
        ' One line asks for 4 of the SMS product to be picked.
        Exec(SYBIZ, "INSERT INTO DR.SalesOrderLineExpanded (SalesOrderId, [LineNo], ProductCode, ProductDescription, QuantityToBePicked) VALUES (@p0, 1, @p1, 'Rump', 4)", intSalesOrder, "P" & m_strKey)
        SiteFileJobTests.RunService("Sybiz Import SMS Data")

        ' The new company has to carry the customer's code, name, street and e-mail.
        Dim intCompany = CInt(Exec(SMS, "SELECT CompanyID FROM Company WHERE CompanyCode = @p0 AND CompanyName = @p1 AND CompanyAddress = '2 Main St' AND CompanyEmailAddress = 'new@localhost'", "N" & m_strKey, "New " & m_strKey))
        ' A line quantity of 4 under this company shows the order was attached to the new company.
        Assert.Equal(4D, CDec(Exec(SMS, "SELECT d.ItemQuantity FROM Orders o INNER JOIN OrdersDetails d ON d.OrderID = o.OrderID WHERE o.OrderNo = @p0 AND o.CompanyID = @p1", "SO" & m_strKey, intCompany)))
    End Sub

End Class
