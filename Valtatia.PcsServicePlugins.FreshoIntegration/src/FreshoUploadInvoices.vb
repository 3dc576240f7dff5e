' Finds SMS orders that are ready to invoice, turns each one into a Fresho invoice XML file,
' writes the file to an SFTP or local file store, and marks the order as uploaded. RunTaskAsync
' drives the run: it opens the SMS connection and loads the pending orders. Only when there are
' some does it load the product and company lookups, once, through LookupData, which joins SMS
' products to their PCS rows. Each order then goes through TransformInvoiceAsync, which resolves
' the company, the external order number, the line products, tax, the due date from
' GetCompanyInvoiceDue and an optional box-count line. The result is serialized, written as
' Invoice{OrderID}.xml through a store from GetFileStoreAsync, and the order's uploaded flag is
' saved only after that write succeeds.
Imports PlantControlSystem.Service.DataContracts
Imports Valtatia.Data
Imports System.Data.SqlClient
Imports Valtatia.SMSOrders
Imports Renci.SshNet

''' <summary>
''' Generates and uploads invoices for uploaded SMS orders to Fresho
''' </summary>
<ScheduledTask2("Fresho upload invoices", "Uploads invoices to Fresho.", True)>
<ScheduledTask2Param("Task Parameters", "FileSystem", GetType(FileSystem), False, "What file system to use when interacting with invoice files. Values are ""SFTP"" or ""Local"". Defaults to ""SFTP"".")>
<ScheduledTask2Param("Task Parameters", "Host", GetType(String), False, "The SFTP hostname where the invoices are stored.")>
<ScheduledTask2Param("Task Parameters", "Port", GetType(Integer), False, "The SFTP port to connect to. Defaults to 22.")>
<ScheduledTask2Param("Task Parameters", "User", GetType(String), False, "The SFTP user to log in with.")>
<ScheduledTask2Param("Task Parameters", "Pass", GetType(String), False, "The SFTP password to log in with.")>
<ScheduledTask2Param("Task Parameters", "Path", GetType(String), False, "The file system path, starting from the filesystem root, where invoice files are stored. Defaults to ""system_data/system_invoices"".")>
<ScheduledTask2Param("Export Parameters", "TaxMult", GetType(Decimal), False, "The tax rate multiplier to use when calculating tax on order lines. Defaults to 0.1.")>
<ScheduledTask2Param("Export Parameters", "DefaultCreditUnit", GetType(CreditUnit), False, "The unit that describes the DefaultCredTime value. Valid values are Days, Weeks, Months. Default value is Days.")>
<ScheduledTask2Param("Export Parameters", "DefaultCredTime", GetType(Integer), False, "The time value to supply for uploaded invoices where the SMS Customer's CompanyCreditDays value fails to parse. Defaults to 0.")>
<ScheduledTask2Param("Export Parameters", "OrderSource", GetType(String), False, "The OrderSource value to filter on when determining which orders to upload. Defaults to ""Fresho"".")>
<ScheduledTask2Param("Export Parameters", "CustomerIDSource", GetType(CustomerIDSource), False, "How to identify a customer to Fresho. Values are ""IntegrationID"", ""CompanyID"", ""CompanyCode"", ""CompanyAccountingCode"". Defaults to ""IntegrationID""")>
<ScheduledTask2Param("Export Parameters", "ProductIdentity", GetType(ProductIdentity), False, "Defines how products are identified in PCS/SMS. Defaults to ""SMSProductPLU"".")>
<ScheduledTask2Param("Export Parameters", "ProductTranslateToParent", GetType(Boolean), False, "When true, child products will attempt to translate to parent products through the AccountingCode field. Defaults to false.")>
<ScheduledTask2Param("Export Parameters", "ProductTranslateToParentFromIdentity", GetType(ProductIdentity), False, "Defines which field on the child product will be used to find the parent product when translating from a child product to a parent. Defaults to ""SMSProductAccountingCode"".")>
<ScheduledTask2Param("Export Parameters", "ProductTranslateToParentToIdentity", GetType(ProductIdentity), False, "Defines which field on the parent product is used to identify the parent when translating from a child product to a parent. Defaults to ""SMSProductPLU"".")>
<ScheduledTask2Param("Export Parameters", "ProductUnitOfOrderCode", GetType(ProductUnitOfOrderMapping), False, "Determines which PCS/SMS field to use to populate the Fresho Unit of Order (UOM code) field. Defaults to ""SMSProductTypeOrder"".")>
<ScheduledTask2Param("Export Parameters", "FreshoBoxCountProductCode", GetType(String), False, "The Fresho Product Code to be used for uploading Box/Carton Count in SMS Order. i.e. STD_FREIGHT_BOX. Defaults to Blank to not sending Carton Count")>
<ScheduledTask2Param("Export Parameters", "FreshoBoxCountProductName", GetType(String), False, "The name of Box Count to be appear in the Fresho order line. Default to ""Total Count""")>
<ScheduledTask2Param("Limits", "MinOrderID", GetType(Integer?), False, "When set, orders below this OrderID will be ignored for invoicing.")>
<ScheduledTask2Param("Limits", "MinOrderCreatedDateTime", GetType(Date?), False, "When set, orders below this creation date/time (Order.OrderedDate) will be ignored for invoicing.")>
<ScheduledTask2Param("Limits", "MinOrderCheckoutDate", GetType(Date?), False, "When set, orders below this chkecout date (Order.OrderCheckoutDate) will be ignored for invoicing.")>
Public Class FreshoUploadInvoices
    Implements IScheduledTask2

    ''' <summary>
    ''' Logger, database connection strings and parameter service are supplied through the
    ''' constructor. The logger is mostly called with ?., but a few error and warning paths call it
    ''' directly.
    ''' </summary>
    Private ReadOnly _logger As IPluginLoggerService
    Private ReadOnly _database As IPluginDatabaseService
    Private ReadOnly _params As IPluginParamsService

    ''' <summary>
    ''' The services are only stored here; no connection is opened until RunTaskAsync runs.
    ''' </summary>
    Public Sub New(logger As IPluginLoggerService, database As IPluginDatabaseService, params As IPluginParamsService)
        _logger = logger
        _database = database
        _params = params
    End Sub

    ''' <summary>
    ''' Works out an invoice due date from the company's free-text credit terms, counted from
    ''' deliveryDate. The caller passes the order checkout date as deliveryDate. The text is trimmed
    ''' and upper-cased, so suffix checks are case-insensitive. A recognised unit suffix is removed
    ''' and the rest is parsed as a number. "EOM" returns the last day of the delivery month
    ''' directly. Anything else is scanned word by word for a number.
    ''' </summary>
    Private Function GetCompanyInvoiceDue(creditDays As String, deliveryDate As Date, taskData As TaskDataUploadInvoices) As Date
        creditDays = creditDays.Trim().ToUpper()
        Dim due As Date
        Dim credUnit As CreditUnit
        Dim credAmount As String
        Dim credTimeValue As Integer

        ' Blank terms mean zero days, so the due date equals the delivery date.
        If String.IsNullOrWhiteSpace(creditDays) Then
            credUnit = CreditUnit.Days
            credAmount = "0"
        Else
            ' The suffix branches are tried in order, and the first match wins. For "30 DAYS" the
            ' "DAYS" branch strips four characters and leaves "30 ". Integer.TryParse still reads
            ' 30 from that, because its default style allows leading and trailing whitespace.
            If creditDays.EndsWith(" DAY") Then
                credUnit = CreditUnit.Days
                credAmount = creditDays.Substring(0, creditDays.Length - 4)
            ElseIf creditDays.EndsWith("DAY") Then
                credUnit = CreditUnit.Days
                credAmount = creditDays.Substring(0, creditDays.Length - 3)
            ElseIf creditDays.EndsWith("DAYS") Then
                credUnit = CreditUnit.Days
                credAmount = creditDays.Substring(0, creditDays.Length - 4)
            ElseIf creditDays.EndsWith(" DAYS") Then
                credUnit = CreditUnit.Days
                credAmount = creditDays.Substring(0, creditDays.Length - 5)
            ElseIf creditDays.EndsWith(" WEEK") Then
                credUnit = CreditUnit.Weeks
                credAmount = creditDays.Substring(0, creditDays.Length - 5)
            ElseIf creditDays.EndsWith("WEEK") Then
                credUnit = CreditUnit.Weeks
                credAmount = creditDays.Substring(0, creditDays.Length - 4)
            ElseIf creditDays.EndsWith(" WEEKS") Then
                credUnit = CreditUnit.Weeks
                credAmount = creditDays.Substring(0, creditDays.Length - 6)
            ElseIf creditDays.EndsWith("WEEKS") Then
                credUnit = CreditUnit.Weeks
                credAmount = creditDays.Substring(0, creditDays.Length - 5)
            ElseIf creditDays.EndsWith(" MONTH") Then
                credUnit = CreditUnit.Months
                credAmount = creditDays.Substring(0, creditDays.Length - 6)
            ElseIf creditDays.EndsWith("MONTH") Then
                credUnit = CreditUnit.Months
                credAmount = creditDays.Substring(0, creditDays.Length - 5)
            ElseIf creditDays.EndsWith(" MONTHS") Then
                credUnit = CreditUnit.Months
                credAmount = creditDays.Substring(0, creditDays.Length - 7)
            ElseIf creditDays.EndsWith("MONTHS") Then
                credUnit = CreditUnit.Months
                credAmount = creditDays.Substring(0, creditDays.Length - 6)
            ElseIf creditDays.Equals("COD", StringComparison.OrdinalIgnoreCase) OrElse
                    creditDays.Equals("C.O.D.", StringComparison.OrdinalIgnoreCase) Then
                credUnit = CreditUnit.Days
                credAmount = "0"
            ElseIf creditDays.Equals("EOM", StringComparison.OrdinalIgnoreCase) OrElse
                    creditDays.Equals("E.O.M.", StringComparison.OrdinalIgnoreCase) Then
                ' End of month: take the first of the delivery month, add one month, then step
                ' back a day. A delivery on the 10th of a 30-day month gives the 30th of that
                ' month. This returns early and skips the default-value fallback below.
                Dim monthStart As New Date(deliveryDate.Year, deliveryDate.Month, 1)
                monthStart = monthStart.AddMonths(1)
                due = monthStart.AddDays(-1)
                Return due
            Else
                ' Fallback for text with no recognised suffix, such as "NET 14". Words are read
                ' left to right until the first numeric word, which becomes the amount. Unit words
                ' seen before it set the unit, so "WEEKS 2" gives 2 weeks (14 days). Unit words
                ' after the number are never reached.
                Dim parts As String() = creditDays.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
                credUnit = CreditUnit.Days
                credAmount = Nothing
                For Each part As String In parts
                    If IsNumeric(part) Then
                        credAmount = part
                        Exit For
                    End If
                    If part.Equals("DAY", StringComparison.OrdinalIgnoreCase) Then
                        credUnit = CreditUnit.Days
                    ElseIf part.Equals("DAYS", StringComparison.OrdinalIgnoreCase) Then
                        credUnit = CreditUnit.Days
                    ElseIf part.Equals("WEEK", StringComparison.OrdinalIgnoreCase) Then
                        credUnit = CreditUnit.Weeks
                    ElseIf part.Equals("WEEKS", StringComparison.OrdinalIgnoreCase) Then
                        credUnit = CreditUnit.Weeks
                    ElseIf part.Equals("MONTH", StringComparison.OrdinalIgnoreCase) Then
                        credUnit = CreditUnit.Months
                    ElseIf part.Equals("MONTHS", StringComparison.OrdinalIgnoreCase) Then
                        credUnit = CreditUnit.Months
                    End If
                Next
                ' With no numeric word, the whole text becomes the amount. It then fails to parse
                ' below and falls through to the task defaults.
                If credAmount Is Nothing Then
                    credAmount = creditDays
                    credUnit = CreditUnit.Days
                End If
            End If
        End If

        ' When the amount is not an integer, the unit and value come from the DefaultCreditUnit
        ' and DefaultCredTime task parameters instead. The logged message says 0 whatever those
        ' parameters are set to.
        If Not Integer.TryParse(credAmount, credTimeValue) Then
            _logger.LogWarning($"Unable to parse company credit days value ""{creditDays}"". Credit days will be set to 0.")
            credUnit = taskData.DefaultCreditUnit
            credTimeValue = taskData.DefaultCredTime
        End If
        Select Case credUnit
            Case CreditUnit.Days
                due = deliveryDate.AddDays(credTimeValue)
            Case CreditUnit.Weeks
                ' A week is counted as seven days, so "2 WEEKS" adds 14 days.
                due = deliveryDate.AddDays(credTimeValue * 7)
            Case CreditUnit.Months
                ' AddMonths clamps to the last valid day. One month from the 31st lands on the
                ' 30th when the next month has 30 days.
                due = deliveryDate.AddMonths(credTimeValue)
            Case Else
                due = deliveryDate.AddDays(credTimeValue)
        End Select

        Return due
    End Function

    ''' <summary>
    ''' Reads the optional per-line XML metadata that holds the customer and supplier notes. It
    ''' returns Nothing for blank input or on any deserialization error, after logging a warning.
    ''' This lets a malformed metadata value drop only the notes rather than fail the whole invoice.
    ''' </summary>
    Private Function ParseOrderDetailMetaData(metaDataXml As String, orderId As Integer, productId As Integer) As FreshoOrderLine
        If String.IsNullOrWhiteSpace(metaDataXml) Then Return Nothing

        Dim metaData As FreshoOrderLine

        Try
            metaData = ModelHandling.DeserializeXmlString(Of FreshoOrderLine)(metaDataXml)
        Catch ex As Exception
            _logger?.LogWarning($"Failed to parse OrdersDetailMetaData for OrderID {orderId}, ProductID {productId}. {ex.GetType().Name}: {ex.Message}")
            metaData = Nothing
        End Try

        Return metaData
    End Function

    ''' <summary>
    ''' Holds all products and companies loaded once per run, and shares them across every order in
    ''' the loop. The ToLookup indexes allow duplicate keys, and callers take the first match.
    ''' GetProductByIdentifier instead scans the full product list for any configured field.
    ''' </summary>
    Private Class LookupData
        Public ReadOnly Property Products As List(Of LocalProduct)
        Public ReadOnly Property Companies As List(Of LocalCompany)
        Public ReadOnly Property ProductsBySmsProductID As ILookup(Of Integer, LocalProduct)
        Public ReadOnly Property ProductsBySmsProductCode As ILookup(Of String, LocalProduct)
        Public ReadOnly Property CompaniesBySmsCompanyID As ILookup(Of Integer, LocalCompany)
        Private Sub New(productList As List(Of LocalProduct), companyList As List(Of LocalCompany))
            _Products = productList
            _Companies = companyList
            ' Keyed by SMS ProductID, as used for order lines. The next index is keyed by PLU code
            ' and is used for the box-count product.
            _ProductsBySmsProductID = productList.ToLookup(Function(x) x.SMSProduct.ProductID)
            _ProductsBySmsProductCode = productList.ToLookup(Function(x) x.SMSProduct.ProductPLUCode)
            _CompaniesBySmsCompanyID = companyList.ToLookup(Function(x) x.SMSCompany.CompanyID)
        End Sub
        ''' <summary>
        ''' Finds the first product whose chosen field equals the identifier. For numeric fields the
        ''' text is parsed first, and a non-numeric identifier yields Nothing rather than an error.
        ''' The PCS-based fields skip products with no PCS row. An unrecognised identity setting
        ''' throws.
        ''' </summary>
        Public Function GetProductByIdentifier(productIdentifier As String, identityField As ProductIdentity) As LocalProduct
            Dim product As LocalProduct
            Select Case identityField
                Case ProductIdentity.SMSProductID
                    Dim productId As Integer
                    If Integer.TryParse(productIdentifier, productId) Then
                        product = Products.FirstOrDefault(Function(x) x.SMSProduct.ProductID = productId)
                    Else
                        product = Nothing
                    End If
                Case ProductIdentity.SMSProductPLU
                    product = Products.FirstOrDefault(Function(x) x.SMSProduct.ProductPLUCode = productIdentifier)
                Case ProductIdentity.SMSProductAccountingCode
                    product = Products.FirstOrDefault(Function(x) x.SMSProduct.ProductAccountingCode = productIdentifier)
                Case ProductIdentity.PCSProductCode
                    product = Products.FirstOrDefault(Function(x) x.PCSProduct IsNot Nothing AndAlso x.PCSProduct.fldProductCode = productIdentifier)
                Case ProductIdentity.PCSProductBarcode
                    Dim productBarcode As Long
                    If Long.TryParse(productIdentifier, productBarcode) Then
                        product = Products.FirstOrDefault(Function(x) x.PCSProduct IsNot Nothing AndAlso x.PCSProduct.fldProductEANBarcode = productBarcode)
                    Else
                        product = Nothing
                    End If
                Case ProductIdentity.PCSProductCustCode
                    product = Products.FirstOrDefault(Function(x) x.PCSProduct IsNot Nothing AndAlso x.PCSProduct.fldProductCustCode = productIdentifier)
                Case ProductIdentity.PCSProductAccountingCode
                    product = Products.FirstOrDefault(Function(x) x.PCSProduct IsNot Nothing AndAlso x.PCSProduct.fldProductAccountingCode = productIdentifier)
                Case Else
                    Throw New ApplicationException($"Invalid product identity setting {identityField}")
            End Select
            Return product
        End Function
        ''' <summary>
        ''' Products and companies are awaited one after the other. The shared SMS connection
        ''' therefore runs only one command at a time.
        ''' </summary>
        Public Shared Async Function LoadAsync(smsConn As SqlConnection, pcsConn As SqlConnection) As Task(Of LookupData)
            Dim loadedProducts As List(Of LocalProduct) = Await LocalProduct.LoadAllAsync(smsConn, Nothing, pcsConn, Nothing)
            Dim loadedCompanies As List(Of LocalCompany) = Await LocalCompany.LoadAllAsync(smsConn, Nothing)
            Dim result As New LookupData(loadedProducts, loadedCompanies)
            Return result
        End Function
    End Class

    ''' <summary>
    ''' Local wrapper around lookup data from both SMS and PCS for consolidation
    ''' </summary>
    Private Class LocalProduct
        ''' <summary>
        ''' The SMS row is always present. The PCS row and the PCS additional row are Nothing when
        ''' no PCS product has a code equal to the SMS PLU code.
        ''' </summary>
        Public ReadOnly Property SMSProduct As DbSmsProduct
        Public ReadOnly Property PCSProduct As DbPcsProduct
        Public ReadOnly Property PCSProductAdditional As DbPcsProductAdditional
        Private Sub New(smsProductRow As DbSmsProduct, pcsProductRow As DbPcsProduct, pcsProductAdditionalRow As DbPcsProductAdditional)
            _SMSProduct = smsProductRow
            _PCSProduct = pcsProductRow
            _PCSProductAdditional = pcsProductAdditionalRow
        End Sub
        ''' <summary>
        ''' Returns the value of the configured identity field as text. The PCS cases read
        ''' PCSProduct without a null check, so callers must first make sure the PCS row exists.
        ''' TransformInvoiceAsync does this before asking.
        ''' </summary>
        Public Function GetProductIdentifier(identity As ProductIdentity) As String
            Dim identifier As String
            Select Case identity
                Case ProductIdentity.SMSProductID
                    identifier = SMSProduct.ProductID.ToString()
                Case ProductIdentity.SMSProductPLU
                    identifier = SMSProduct.ProductPLUCode
                Case ProductIdentity.SMSProductAccountingCode
                    identifier = SMSProduct.ProductAccountingCode
                Case ProductIdentity.PCSProductCode
                    identifier = PCSProduct.fldProductCode
                Case ProductIdentity.PCSProductBarcode
                    identifier = PCSProduct.fldProductEANBarcode.ToString()
                Case ProductIdentity.PCSProductCustCode
                    identifier = PCSProduct.fldProductCustCode
                Case ProductIdentity.PCSProductAccountingCode
                    identifier = PCSProduct.fldProductAccountingCode
                Case Else
                    Throw New ApplicationException("Invalid value for task parameter ""ProductIdentity""")
            End Select
            Return identifier
        End Function
        ''' <summary>
        ''' Picks the SMS field used as the Fresho unit of order. Only the two SMS fields are
        ''' supported, and any other setting throws.
        ''' </summary>
        Public Function GetProductUnitOfOrderMapping(pUnitOfOrderMapping As ProductUnitOfOrderMapping) As String
            Dim uom As String
            Select Case pUnitOfOrderMapping
                Case ProductUnitOfOrderMapping.SMSProductAccountingCode
                    uom = SMSProduct.ProductAccountingCode
                Case ProductUnitOfOrderMapping.SMSProductTypeOrder
                    uom = SMSProduct.ProductTypeOrder
                Case Else
                    Throw New ApplicationException("Invalid value for task parameter ""ProductIdentity""")
            End Select
            Return uom
        End Function
        ''' <summary>
        ''' Loads every SMS product and all PCS product and product-additional rows. It pairs them
        ''' by matching the SMS PLU code against the PCS product code. When several PCS rows share a
        ''' code, the first one is used.
        ''' </summary>
        Public Shared Async Function LoadAllAsync(smsConn As SqlConnection, smsTrans As SqlTransaction, pcsConn As SqlConnection, pcsTrans As SqlTransaction) As Task(Of List(Of LocalProduct))
            Dim products As New List(Of LocalProduct)
            Dim smsProducts = Await DbSmsProduct.LoadAllAsync(smsConn, smsTrans)
            Dim pcsProducts = (Await DbPcsProduct.LoadAllAsync(pcsConn, pcsTrans)).ToLookup(Function(x) x.fldProductCode)
            Dim pcsProductsAdditional = (Await DbPcsProductAdditional.LoadAllAsync(pcsConn, pcsTrans)).ToLookup(Function(x) x.ProductCode)
            For Each smsProductRow As DbSmsProduct In smsProducts
                Dim pcsProductRow As DbPcsProduct = pcsProducts(smsProductRow.ProductPLUCode).FirstOrDefault()
                Dim pcsProductAdditionalRow As DbPcsProductAdditional = pcsProductsAdditional(smsProductRow.ProductPLUCode).FirstOrDefault()
                If smsProductRow IsNot Nothing Then
                    products.Add(New LocalProduct(smsProductRow, pcsProductRow, pcsProductAdditionalRow))
                End If
            Next
            Return products
        End Function
    End Class

    ''' <summary>
    ''' Local wrapper around company lookup data from SMS for consolidation
    ''' </summary>
    Private Class LocalCompany
        ''' <summary>
        ''' The company account may be Nothing when no account row references this CompanyID.
        ''' </summary>
        Public Property SMSCompany As DbSmsCompany
        Public Property SMSCompanyAccount As DbSmsCompanyAccount
        Private Sub New(companyRow As DbSmsCompany, companyAccountRow As DbSmsCompanyAccount)
            SMSCompany = companyRow
            SMSCompanyAccount = companyAccountRow
        End Sub
        ''' <summary>
        ''' Returns the text that identifies the customer to Fresho. The account-name option yields
        ''' Nothing when the company has no account, and the caller turns that into an error. An
        ''' unrecognised setting falls back to the integration ID.
        ''' </summary>
        Public Function GetCompanyIdentifier(companyIdentity As CustomerIDSource) As String
            Dim identifier As String
            Select Case companyIdentity
                Case CustomerIDSource.IntegrationID
                    identifier = SMSCompany.IntegrationSystemCompanyID
                Case CustomerIDSource.CompanyID
                    identifier = SMSCompany.CompanyID.ToString()
                Case CustomerIDSource.CompanyCode
                    identifier = SMSCompany.CompanyCode
                Case CustomerIDSource.CompanyAccountingCode
                    identifier = SMSCompanyAccount?.CompanyAccountName
                Case Else
                    identifier = SMSCompany.IntegrationSystemCompanyID
            End Select
            Return identifier
        End Function
        Public Shared Async Function LoadAllAsync(smsConn As SqlConnection, smsTrans As SqlTransaction) As Task(Of List(Of LocalCompany))
            Dim companies As New List(Of LocalCompany)
            Dim smsCompanies As List(Of DbSmsCompany) = Await DbSmsCompany.LoadAllAsync(smsConn, Nothing)
            ' Account rows without a CompanyID are dropped before grouping. Each company takes the
            ' first account row found for its ID.
            Dim smsCompanyAccounts As ILookup(Of Integer, DbSmsCompanyAccount) = (Await DbSmsCompanyAccount.LoadAllAsync(smsConn, smsTrans)).Where(Function(x) x.CompanyID.HasValue).ToLookup(Function(x) x.CompanyID.Value)
            For Each company As DbSmsCompany In smsCompanies
                companies.Add(New LocalCompany(company, smsCompanyAccounts(company.CompanyID).FirstOrDefault()))
            Next
            Return companies
        End Function
    End Class

    ''' <summary>
    ''' Entry point called by the scheduler. The SMS connection stays open for the whole run and is
    ''' shared by order loading, lookups, per-order detail loading and the status saves.
    ''' </summary>
    Public Async Function RunTaskAsync(triggerTimestamp As Date, parameters As Dictionary(Of String, String), serviceProvider As IPluginServiceProvider) As Task Implements IScheduledTask2.RunTaskAsync
        ' Builds the typed settings from the raw parameter dictionary. Every setting read later
        ' comes from this object.
        Dim taskData As TaskDataUploadInvoices = TaskDataUploadInvoices.Load(parameters, Me._params)
        _logger?.LogDebug("Starting Fresho invoice upload")

        _logger?.LogDebug("Connecting to SMS...")
        Using smsConn As New SqlConnection(_database.SmsConnectionString)

            Await smsConn.OpenAsync()

            _logger?.LogDebug("Gathering invoices to upload")
            ' The checkout-date limit is reduced to its date part before filtering, so any time of
            ' day set on the parameter is ignored.
            Dim uploadInvoices As List(Of DbSmsOrder) = Await DbSmsOrder.LoadAllReadyToInvoiceAsync(taskData.OrderSource, taskData.MinOrderID, taskData.MinOrderCreatedDateTime, taskData.MinOrderCheckoutDate?.Date, smsConn, Nothing)

            If uploadInvoices.Count = 0 Then
                _logger?.LogDebug("No invocies are ready for upload")
            Else
                _logger?.LogDebug($"Found {uploadInvoices.Count} order(s) ready for upload")

                _logger?.LogDebug("Loading SMS lookups...")
                Dim lookups As LookupData
                ' The PCS connection is needed only to build the lookups, and it is closed before
                ' any order is processed.
                Using pcsConn As New SqlConnection(_database.PcsConnectionString)
                    Await pcsConn.OpenAsync()
                    lookups = _
                        Await LookupData.LoadAsync(smsConn, pcsConn)

                    pcsConn.Close()
                End Using

                For Each order As DbSmsOrder In uploadInvoices
                    _logger?.LogInfo($"Uploading invoice for OrderID {order.OrderID}")
                    ' The try/catch surrounds each order on its own. A failure in transforming,
                    ' serializing, writing or saving one order is logged, and the loop continues
                    ' with the next order.
                    Try
                        ' Transform invoice
                        _logger?.LogDebug("Building Fresho invoice...")
                        Dim invoiceData As FreshoInvoiceContainer = Await TransformInvoiceAsync(order, taskData, lookups, smsConn)

                        ' Serialize
                        _logger?.LogDebug("Serializing invoice...")
                        Dim invoiceXml As String = ModelHandling.SerializeXml(invoiceData)

                        ' Upload
                        _logger?.LogDebug("Connecting to Fresho...")
                        ' A new store is created, connected and disposed for each order. A
                        ' connection problem therefore affects only the order being processed.
                        Using fileStore As FileStoreBase = Await GetFileStoreAsync(taskData)

                            _logger?.LogDebug("Uploading invoice...")
                            ' The file name includes the OrderID, so a second upload of the same
                            ' order writes to the same path.
                            Await fileStore.WriteFileAsync(CombinePath(taskData.Path, $"Invoice{order.OrderID}.xml"), invoiceXml)

                            _logger?.LogDebug("Disconnecting...")
                        End Using

                        ' Update order status
                        _logger?.LogDebug("Marking order as invoiced...")
                        ' The flag is set only after the file write has succeeded. If the write
                        ' throws, the order is left as it was.
                        order.OrderUploaded = True
                        Await order.SaveAsync(smsConn, Nothing)
                    Catch ex As Exception
                        _logger.LogError($"There was an error uploading invoice for OrderID {order.OrderID}", ex)
                    End Try
                Next
            End If

            smsConn.Close()
        End Using

        _logger?.LogDebug("Fresho invoice upload complete")
        Return
    End Function

    ''' <summary>
    ''' Builds the Fresho invoice for one order. Any missing data throws ApplicationException, which
    ''' RunTaskAsync logs. No file is written for that order and its flag is not set.
    ''' </summary>
    Private Async Function TransformInvoiceAsync(order As DbSmsOrder, taskData As TaskDataUploadInvoices, lookups As LookupData, smsConnection As SqlConnection) As Task(Of FreshoInvoiceContainer)
        Dim invoiceContainer As FreshoInvoiceContainer

        ' Identify supplier company
        If order.CompanyID Is Nothing Then Throw New ApplicationException($"CompanyID is not set for OrderID {order.OrderID}")
        ' The order's company must be in the company lookup, or the order is rejected.
        Dim company As LocalCompany = lookups.CompaniesBySmsCompanyID(order.CompanyID.Value).FirstOrDefault()
        If company Is Nothing Then Throw New ApplicationException($"CompanyID {order.CompanyID.Value} was not found for OrderID {order.OrderID}")

        ' The delivery record is loaded only as a fallback source for the external order number.
        Dim delivery As DbSmsOrderDelivery = Await DbSmsOrderDelivery.LoadByOrderIDAsync(order.OrderID, smsConnection, Nothing)

        ' The delivery identifier is used only when ExternalOrderID is Nothing. An empty
        ' ExternalOrderID is kept as it is and fails the check below.
        Dim externalOrderID As String = If(order.ExternalOrderID, delivery?.OrderDeliveryExternalIdentifier)
        If String.IsNullOrEmpty(externalOrderID) Then Throw New ApplicationException($"Delivery record for OrderID {order.OrderID} was not found; cannot create invoice without original Fresho order number")

        ' The reference is the trimmed text after the first hyphen. "ABC-1234" gives "1234". With
        ' no hyphen, or a hyphen as the last character, the reference is empty.
        Dim indexOfHyphen As Int32 = externalOrderID.IndexOf("-"c)
        Dim externalOrderRef As String = If(indexOfHyphen >= 0 AndAlso indexOfHyphen < externalOrderID.Length - 1, externalOrderID.Substring(indexOfHyphen + 1).Trim(), String.Empty)

        ' Invoice line items
        Dim orderLines As List(Of DbSmsOrderDetail) = Await DbSmsOrderDetail.LoadByOrderIDAsync(order.OrderID, smsConnection, Nothing)

        ' Identify supplier customer ID
        Dim customerID As String = company.GetCompanyIdentifier(taskData.CustomerIDSource)
        ' Only Nothing is rejected here; an empty identifier is passed on to Fresho.
        If customerID Is Nothing Then Throw New ApplicationException($"Fresho company identifier for SMS CompanyID {company.SMSCompany.CompanyID} was not found or is not set (CustomerIDSource config)")

        ' Transform invoice
        Dim invoice As New FreshoInvoice With {
            .InvoiceDate = order.OrderCheckoutDate,
            .DueDate = GetCompanyInvoiceDue(company.SMSCompany.CompanyCreditDays, order.OrderCheckoutDate, taskData),
            .CustomerID = customerID,
            .OrderNumber = externalOrderID,
            .Ref = externalOrderRef,
            .LegalEntityName = company.SMSCompany.CompanyName
        }

        ' Transform order lines
        Dim invoiceLines As List(Of FreshoInvoiceLine) = invoice.InvoiceLines
        ' Running total of carton counts over all lines. A line with no count adds zero.
        Dim boxCount As Integer = 0
        For Each line As DbSmsOrderDetail In orderLines
            ' Identify product ID and UOM
            Dim orderLineProduct As LocalProduct = lookups.ProductsBySmsProductID(line.ProductID).FirstOrDefault()
            ' Every line product must exist in SMS and have a matching PCS row. One missing
            ' product aborts the whole invoice.
            If orderLineProduct Is Nothing Then Throw New ApplicationException($"ProductID {line.ProductID} in OrderID {order.OrderID} was not found in SMS")
            If orderLineProduct.PCSProduct Is Nothing Then Throw New ApplicationException($"ProductCode {orderLineProduct.SMSProduct.ProductPLUCode} in OrderID {order.OrderID} was not found in PCS")

            ' Translate child products to parent products here
            If taskData.ProductTranslateToParent Then
                ' If no parent matches, or the parent has no PCS row, the line keeps the child
                ' product. Code, unit of order, unit and name all come from whichever product is chosen.
                Dim productIdentifier As String = orderLineProduct.GetProductIdentifier(taskData.ProductTranslateToParentFromIdentity)
                ' The child's value in the "from" field is searched for in the parent's "to"
                ' field. With the defaults, the child's SMS accounting code is matched against a
                ' parent's PLU code.
                Dim parentProduct As LocalProduct = lookups.GetProductByIdentifier(productIdentifier, taskData.ProductTranslateToParentToIdentity)
                If parentProduct IsNot Nothing AndAlso parentProduct.PCSProduct IsNot Nothing Then
                    ' Product translated
                    orderLineProduct = parentProduct
                End If
            End If

            ' Weight-based lines invoice the supplied weight, and the others invoice the ordered
            ' quantity. A missing value on either kind aborts the invoice.
            Dim quantity As Decimal
            If line.OrderItemWeightBased Then
                ' Weight based product: Use supplied weight
                If line.OrderItemWeight Is Nothing Then Throw New ApplicationException($"ProductID {line.ProductID} in OrderID {order.OrderID} has no supplied quantity set")
                quantity = line.OrderItemWeight.Value
            Else
                ' Unit based product: Use ordered quantity
                If line.OrderItemQuantity Is Nothing Then Throw New ApplicationException($"ProductID {line.ProductID} in OrderID {order.OrderID} has no supplied quantity set")
                quantity = line.OrderItemQuantity.Value
            End If

            ' Worked example: 2.5 kg at 8.00 gives a subtotal of 20.00. With TaxMult 0.1 the tax
            ' is 2.00.
            Dim subTotal As Decimal = quantity * line.ItemUnitPrice
            ' The line's own tax flag is used when it has a value, otherwise the product's flag.
            ' When the flag is true, tax is TaxMult times the subtotal; when it is false, tax is
            ' zero. If neither flag has a value, .Value throws and the invoice is aborted.
            Dim fTax As Decimal = If(If(line.OrdersDetailProductTax, orderLineProduct.SMSProduct.ProductTax).Value, taskData.TaxMult * subTotal, 0D)

            ' Parse order lines here
            boxCount = boxCount + If(line.OrdersDetailCartonCount Is Nothing, 0, line.OrdersDetailCartonCount.Value)

            ' If the product was translated above, the code, unit of order, unit and name all come
            ' from the parent product.
            Dim identifier As String = orderLineProduct.GetProductIdentifier(taskData.ProductIdentity)
            ' Notes come from the optional line metadata and become empty strings when it is
            ' missing or unreadable.
            Dim orderLineMetaData As FreshoOrderLine = ParseOrderDetailMetaData(line.OrdersDetailMetaData, order.OrderID, line.ProductID)
            Dim invoiceLine As New FreshoInvoiceLine With {
                .ProductCode = identifier,
                .UnitOfOrder = orderLineProduct.GetProductUnitOfOrderMapping(taskData.ProductUnitOfOrderCode),
                .Unit = orderLineProduct.PCSProduct.fldProductGeneralStatement,
                .Quantity = quantity,
                .UnitPrice = line.ItemUnitPrice,
                .Cost = If(line.OrderItemCost, 0D),
                .Tax = fTax,
                .ProductName = orderLineProduct.SMSProduct.ProductDescription,
                .CustomerNotes = If(orderLineMetaData?.CustomerNotes, ""),
                .SupplierNotes = If(orderLineMetaData?.SupplierNotes, "")
            }
            invoiceLines.Add(invoiceLine)
        Next

        ' Box Count Support
        If Not String.IsNullOrWhiteSpace(taskData.FreshoBoxCountProductCode) AndAlso boxCount > 0 Then
            ' The code is looked up by SMS PLU code whatever ProductIdentity is set to. The
            ' configured code is also sent to Fresho as it stands.
            Dim freshoBoxCountProduct = lookups.ProductsBySmsProductCode(taskData.FreshoBoxCountProductCode).FirstOrDefault()
            If freshoBoxCountProduct Is Nothing Then Throw New ApplicationException($"Fresho Box Count Product Code {taskData.FreshoBoxCountProductCode} was not found in SMS")
            ' The box count is sent as a zero-priced, untaxed line. Its quantity is the summed
            ' carton count, for example 3 and 5 cartons across two lines give 8.
            Dim invoiceBoxCountLine As New FreshoInvoiceLine With {
                .ProductCode = taskData.FreshoBoxCountProductCode,
                .UnitOfOrder = freshoBoxCountProduct.GetProductUnitOfOrderMapping(taskData.ProductUnitOfOrderCode),
                .Unit = "Box",
                .Quantity = CType(boxCount, Decimal),
                .UnitPrice = 0,
                .Cost = 0,
                .Tax = 0,
                .ProductName = taskData.FreshoBoxCountProductName,
                .CustomerNotes = "",
                .SupplierNotes = ""
            }
            invoiceLines.Add(invoiceBoxCountLine)
        End If

        ' The invoice and its lines, including any box-count line, are wrapped in the container
        ' that RunTaskAsync serializes.
        invoiceContainer = New FreshoInvoiceContainer(invoice)
        Return invoiceContainer
    End Function

    ''' <summary>
    ''' Chooses the file store from the FileSystem setting. Any value other than SFTP uses the local
    ''' store. The store is connected before it is returned, and the caller's Using block disposes
    ''' it.
    ''' </summary>
    Private Shared Async Function GetFileStoreAsync(taskData As TaskDataUploadInvoices) As Task(Of FileStoreBase)
        Dim store As FileStoreBase
        Select Case taskData.FileSystem
            Case FileSystem.SFTP
                store = New FileStoreSftp(taskData.Host, taskData.Port, taskData.User, taskData.Pass)
            Case FileSystem.Local
                store = New FileStoreLocal()
            Case Else
                store = New FileStoreLocal()
        End Select

        Await store.ConnectAsync()
        Return store
    End Function
End Class
