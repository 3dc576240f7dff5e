' Imports TeltaBex cartons whose sales orders are missing from the TeltaBex order query as
' inactive SMS orders, and marks the matching PCS transactions as sold. RunTaskAsync runs the
' whole pass. It opens PCS and SMS connections, loads TaskData from the parameters, and can run a
' product sync. It then gets cartons grouped into Sale and SaleLine objects from
' FindInvisibleSalesAsync, and drops orders already imported using FilterOutImportedSalesAsync.
' ImportOrderAsync is called once per remaining sale, inside that sale's own PCS and SMS
' transaction pair. GetSaleLineNotes and its helper classes build each order line's note from the
' PCS transactions matched to the line's cartons.
Imports Valtatia.SMSOrders.Data
Imports Newtonsoft.Json
Imports PlantControlSystem.Service.DataContracts
Imports System.Data.SqlClient
Imports Valtatia.SMSOrders
Imports Valtatia.TeltaBexLib

''' <summary>
''' Finds TeltaBex cartons sold on orders the API does not list and imports each such order as an
''' inactive SMS order, marking the matching PCS transactions sold. Each run processes the carton
''' window set by SearchPreviousDaysStart and SearchPreviousDaysEnd.
''' </summary>
<ScheduledTask2("Import TeltaBex API Other Sales",
    "Imports cartons into sales where the carton is associated with a sale that is not exposed (sale is to another customer). These order cartons should be marked as sold, but TeltaBex does not expose the sale in the API." & vbNewLine & vbNewLine &
    "Overrides:" & vbNewLine &
    "  Any field in Pallet, PalletDetails, Order and OrderDetails can be overridden by specifying a dotted parameter (case sensitive). Eg:" & vbNewLine &
    "  P.<field>=<value> - Overrides a field in the created PCS pallet." & vbNewLine &
    "  PD.<field>=<value> - Overrides a field in the created PCS pallet detail." & vbNewLine &
    "  O.<field>=<value> - Overrides a field in the created SMSOrder object. This refers to the fields in Valtatia.SMSImport.Data.SMSOrder, not the SMS Orders table." & vbNewLine &
    "  OI.<field>=<value> - Overrides a field in the created SMSOrderItem object. This refers to the fields in Valtatia.SMSImport.Data.SMSOrderItem, not the SMS Orders table.", True)>
<ScheduledTask2Param("Task Parameters", "TeltaBexHost", GetType(String), True, "The host name or IP address to connect to.")>
<ScheduledTask2Param("Task Parameters", "TeltaBexPort", GetType(Integer), True, "The port number to connect to.")>
<ScheduledTask2Param("Task Parameters", "TeltaBexApiKey", GetType(String), True, "The API key used to access the API.")>
<ScheduledTask2Param("Task Parameters", "DryRun", GetType(Boolean), False, "When True, the process will run but no changes will be saved. Defaults to False.")>
<ScheduledTask2Param("Import Parameters", "SearchMethod", GetType(ProductSearchMethodEnum), False, "How to find the product in PCS. Must be a value of Code, CustCode, Barcode, AdditionalBarcodes, AllCodes, AllBarcodes or All. Defaults to All.")>
<ScheduledTask2Param("Import Parameters", "PalletLocation", GetType(String), False, "The PalletLocation description to use when creating pallets. Defaults to ""Sold"".")>
<ScheduledTask2Param("Import Parameters", "EmployeeCode", GetType(Integer), True, "The SMS EmployeeCode to use for the employee when creating orders.")>
<ScheduledTask2Param("Import Parameters", "CompanyCode", GetType(String), True, "The SMS CompanyCode to use when creating orders. Orders will be created under this company.")>
<ScheduledTask2Param("Import Parameters", "SalesRepCode", GetType(Integer), True, "The SMS EmployeeCode to use for the sales rep when creating orders.")>
<ScheduledTask2Param("Import Parameters", "OrderLocation", GetType(String), False, "The SMS OrderLocation description to use when creating orders. Defaults to null.")>
<ScheduledTask2Param("Import Parameters", "OrderSource", GetType(String), False, "The OrderSource value to use when creating orders. Defaults to ""TeltaBexImport"".")>
<ScheduledTask2Param("Import Parameters", "OrderNoteSuccess", GetType(String), False, "The note to add on the created order when all items imported successfully. Defaults to ""Imported.""")>
<ScheduledTask2Param("Import Parameters", "OrderLineNote", GetType(String), False, "The note to add on the created order line. Defaults to ""Imported.""")>
<ScheduledTask2Param("Import Parameters", "SearchPreviousDaysStart", GetType(Integer), True, "The number of days in the past to start looking for cartons on unreported sales.")>
<ScheduledTask2Param("Import Parameters", "SearchPreviousDaysEnd", GetType(Integer), True, "The number of days in the past to limit the search for cartons on unreported sales.")>
<ScheduledTask2Param("Import Parameters", "ProductExternalSyncSource", GetType(String), False, "When set, specifies the external product sync source name to use for imported products as well as to find products for sales. Defaults to ""TeltaBex"".")>
<ScheduledTask2Param("Import Parameters", "ProductSyncTemplatePLU", GetType(String), False, "Specifies the product PLU to use as a template for products added from TeltaBex product sync. If not set, or is an empty string, product sync is disabled.")>
<ScheduledTask2Param("Import Parameters", "ProductSyncEmail", GetType(String), False, "List of email addresses, separated by semicolons, to send a list of imported products to. Leave blank to disable email.")>
<ScheduledTask2Param("Import Parameters", "ProductSyncMatchMethod", GetType(ProductSyncMatchMethodEnum), False, "Determines how local products are matched to TeltaBex products, either by GTIN or by PCS.ProductExternalID/JD.ProductID. Defaults to GTIN.")>
<ScheduledTask2Param("Import Parameters", "UpdateExistingExternalProductIDs", GetType(Boolean), False, "When true, ProductExternalSyncID and ProductExternalSyncSource fields in PCS/SMS will be updated. Useful for initial sync, when setting ProductSyncMatchMethod to GTIN. Defaults to False.")>
Public Class TeltaBexOtherSaleImport
    Implements IScheduledTask2

    ''' <summary>
    ''' Used in three places: as the default OrderSource, as the OrderCreationSource stamped on
    ''' every created order, and as the key FilterOutImportedSalesAsync uses to find earlier
    ''' imports. Changing it means orders created before the change are no longer recognised, so
    ''' they would be imported again.
    ''' </summary>
    Private Const ORDER_CREATED_SOURCE As String = "TeltaBexImport"
    Private Const TELTABEX_LAST_SALE_DATE_CONFIG_KEY As String = "PcsServiceTeltaBexLastSaleDate"

    ''' <summary>
    ''' These services are fetched from the service provider at the start of each RunTaskAsync call.
    ''' The logger may be Nothing, which is why every logging call uses the null-conditional
    ''' operator.
    ''' </summary>
    Private _logger As IPluginLoggerService
    Private _config As IPluginConfigService
    Private _emailService As IPluginEmailService

    ''' <summary>
    ''' Runs one scheduled pass. The web service and both open connections are created once and
    ''' shared by every step. A missing SMS employee, company, sales rep or order location makes
    ''' TaskData.LoadAsync throw, which ends the run before anything is imported. After that point,
    ''' a failure in one sale is counted and logged, and the remaining sales are still attempted.
    ''' </summary>
    Public Async Function RunTaskAsync(dTriggerTimestamp As Date, dicParameters As Dictionary(Of String, String), pspServiceProvider As IPluginServiceProvider) As Task Implements IScheduledTask2.RunTaskAsync
        _logger = pspServiceProvider.GetService(Of IPluginLoggerService)
        _config = pspServiceProvider.GetService(Of IPluginConfigService)
        _emailService = pspServiceProvider.GetService(Of IPluginEmailService)

        ' When DryRun is True, every transaction is rolled back, including the product sync's. The
        ' import counts are still increased as if each sale had succeeded.
        Dim blnDryRun As Boolean = modGlobals.GetParamBool(dicParameters, "DryRun", False)

        Dim strTeltaBexHost As String = modGlobals.GetParamString(dicParameters, "TeltaBexHost")
        Dim intTeltaBexPort As Integer = modGlobals.GetParamInt(dicParameters, "TeltaBexPort")
        Dim strTeltaBexApiKey As String = modGlobals.GetParamString(dicParameters, "TeltaBexApiKey")

        ' This one client serves three queries: the product spec download, the carton query and
        ' the order query.
        Dim jdwsWebService As New TeltaBexWebService(strTeltaBexHost, intTeltaBexPort, strTeltaBexApiKey)

        Dim strPcsConnectionString As String
        Dim strSmsConnectionString As String

        With pspServiceProvider.GetService(Of IPluginDatabaseService)
            strPcsConnectionString = .PcsConnectionString
            strSmsConnectionString = .SmsConnectionString
        End With

        Dim intImportCount As Integer = 0
        Dim intUpdateCount As Integer = 0
        Dim intFailedCount As Integer = 0

        Using pcsConnection As New SqlConnection(strPcsConnectionString),
            smsConnection As New SqlConnection(strSmsConnectionString)
            Await pcsConnection.OpenAsync()
            Await smsConnection.OpenAsync()

            _logger?.LogDebug("Loading PCS/SMS lookup data...")
            ' TaskData is loaded once per run, before the product sync below. Its PCS product
            ' lookup and SMS products-by-PLU lookup are not reloaded after the sync.
            Dim tdTaskData As TaskData = Await TaskData.LoadAsync(dicParameters, pcsConnection, smsConnection)

            _logger?.LogDebug("Downloading product lookups from TeltaBex...")

            ' Passing Nothing for both arguments downloads the product spec list in one call. The
            ' same list feeds the optional product sync and the ProductID lookup that Sale.Load
            ' uses to resolve each carton's product.
            Dim lstOrderLookups As List(Of JDProduct) = Await jdwsWebService.QueryProdSpecsAsync(Nothing, Nothing)

            ' The lookup is keyed by TeltaBex ProductID. Looking up an ID that is not present
            ' returns an empty sequence rather than throwing, which is why Sale.Load can safely
            ' call FirstOrDefault on the result.
            Dim lTeltaBexProductLookup As Lookup(Of String, JDProduct) = DirectCast(lstOrderLookups.ToLookup(Function(x) x.ProductID), Lookup(Of String, JDProduct))

            ' The sync only runs when ProductSyncTemplatePLU has a value. Leaving that parameter
            ' empty skips the sync entirely.
            If Not String.IsNullOrEmpty(tdTaskData.ProductSyncTemplatePLU) Then
                _logger?.LogInfo("Checking for any new products from TeltaBex...")
                ' The sync has its own transaction pair, separate from the per-sale pairs. Its
                ' outcome is therefore committed or rolled back before any order import begins.
                Using pcsTransaction = pcsConnection.BeginTransaction,
                        smsTransaction = smsConnection.BeginTransaction
                    Await New TeltaBexProductSync With {
                            .IntegrationSystemProductSource = tdTaskData.ProductExternalSyncSource,
                            .TemplatePlu = tdTaskData.ProductSyncTemplatePLU,
                            .Parameters = dicParameters,
                            .EmailService = _emailService,
                            .LoggingService = Me._logger,
                            .NotificationEmails = tdTaskData.ProductSyncEmail,
                            .LogBadProducts = False,
                            .ProductSyncMatchMethod = tdTaskData.ProductSyncMatchMethod,
                            .UpdateExistingExternalProductIDs = tdTaskData.UpdateExistingExternalProductIDs
                        }.SyncTeltaBexProductsAsync(lstOrderLookups, pcsConnection, smsConnection, pcsTransaction, smsTransaction)

                    ' In a dry run, products added by the sync are discarded together with
                    ' everything else.
                    If blnDryRun Then
                        pcsTransaction.Rollback()
                        smsTransaction.Rollback()
                    Else
                        pcsTransaction.Commit()
                        smsTransaction.Commit()
                    End If
                End Using
            End If

            _logger?.LogDebug("Finding invisible TeltaBex sales...")

            ' Returns the cartons in the configured day window, grouped by sale order number, with
            ' every order that the TeltaBex order query lists already removed.
            Dim lstSales As List(Of Sale) = Await FindInvisibleSalesAsync(jdwsWebService, lTeltaBexProductLookup, tdTaskData)

            _logger?.LogDebug("Filtering sales, ignoring already imported sales...")

            ' This pass uses no transaction, so it only sees orders committed by earlier runs.
            ' Orders from a dry run were rolled back, so they will be offered again next time.
            lstSales = Await FilterOutImportedSalesAsync(lstSales, smsConnection, Nothing)

            If lstSales.Count > 0 Then
                _logger?.LogDebug($"Found {lstSales.Count} relevant invisible sale(s)")

                For Each sSale In lstSales
                    Try
                        _logger?.LogDebug($"Importing TeltaBex order number {sSale.SalesOrderNo}...")

                        ' A fresh transaction pair for each sale means a failed sale cannot undo
                        ' sales that were already committed. If ImportOrderAsync throws, leaving
                        ' the Using block disposes the uncommitted transactions, which rolls them
                        ' back.
                        Using pcsTransaction = pcsConnection.BeginTransaction,
                                smsTransaction = smsConnection.BeginTransaction
                            Dim irImportResult As ImportResult = Await ImportOrderAsync(sSale, tdTaskData, pcsConnection, pcsTransaction, smsConnection, smsTransaction)

                            If irImportResult.Success Then
                                If irImportResult.Created Then
                                    intImportCount += 1
                                Else
                                    intUpdateCount += 1
                                End If
                                If blnDryRun Then
                                    pcsTransaction.Rollback()
                                    smsTransaction.Rollback()
                                Else
                                    pcsTransaction.Commit()
                                    smsTransaction.Commit()
                                End If
                            Else
                                ' A failure result can come back before anything is written, for
                                ' example when a product cannot be matched. The explicit rollbacks
                                ' still end the transaction pair cleanly either way.
                                intFailedCount += 1
                                pcsTransaction.Rollback()
                                smsTransaction.Rollback()
                                _logger?.LogWarning($"Failed to import TeltaBex order number {sSale.SalesOrderNo}: {irImportResult.ErrorMessage}")
                            End If
                        End Using
                    Catch ex As Exception
                        ' Exceptions are counted and logged here so that one bad sale does not
                        ' stop the loop. Typical causes are a database error or a carton with no
                        ' SalesOrderLine.
                        intFailedCount += 1
                        _logger?.LogError($"An error ocurred importing TeltaBex order number {sSale.SalesOrderNo}.", ex)
                    End Try
                Next
            Else
                _logger?.LogDebug("No relevant invisible sales found; nothing to import")
            End If

            smsConnection.Close()
            pcsConnection.Close()
        End Using

        ' The summary is logged only when at least one sale was attempted. A run that finds
        ' nothing writes only the earlier debug message.
        If intImportCount > 0 OrElse intUpdateCount > 0 OrElse intFailedCount > 0 Then
            _logger?.LogInfo($"Imported TeltaBex orders: {intImportCount} new, {intUpdateCount} updated, {intFailedCount} failed")

            If blnDryRun Then
                _logger?.LogInfo("All imports discarded due to dry run settings")
            End If
        End If
    End Function


    ''' <summary>
    ''' Builds an order line note. When the line has matched PCS transactions, the template is
    ''' resolved with two aggregate tags plus the fields of the first carton and first transaction.
    ''' When it has none, the template is ignored and the note is empty. In both cases " SERIAL NO:
    ''' " and the comma-joined transaction IDs are appended. For example, transactions 501 and 502
    ''' add " SERIAL NO: 501, 502". With no transactions the result is " SERIAL NO: " followed by
    ''' nothing.
    ''' </summary>
    Private Function GetSaleLineNotes(strNotesTemplate As String, slSaleLine As SaleLine) As String
        Dim strNotes As String

        If slSaleLine.PcsTransactionPairs.Count > 0 Then
            Dim tsNotes As New TaggedString(strNotesTemplate)
            Dim dicUseByWeekly As New Dictionary(Of Integer, UseByWeeklyEntry)
            Dim dicKillDateMonthly As New Dictionary(Of Integer, KillDateMonthlyEntry)

            ' Each transaction is counted, and its net weight added, into one use-by week bucket
            ' and one kill month bucket. The entries are classes, so the instance fetched from a
            ' dictionary is the one that gets updated in place.
            For Each ptpTransactionPair In slSaleLine.PcsTransactionPairs
                Dim ubweUseByWeekly As New UseByWeeklyEntry(ptpTransactionPair.Transaction.fldTransactionExpiryDate)
                If dicUseByWeekly.ContainsKey(ubweUseByWeekly.Key) Then
                    ubweUseByWeekly = dicUseByWeekly(ubweUseByWeekly.Key)
                Else
                    dicUseByWeekly.Add(ubweUseByWeekly.Key, ubweUseByWeekly)
                End If
                ubweUseByWeekly.Count += 1
                ubweUseByWeekly.Weight += ptpTransactionPair.Transaction.fldTransactionNetWeight

                Dim kdmeKillDateMonthly As New KillDateMonthlyEntry(ptpTransactionPair.Transaction.fldTransactionDateTime)
                If dicKillDateMonthly.ContainsKey(kdmeKillDateMonthly.Key) Then
                    kdmeKillDateMonthly = dicKillDateMonthly(kdmeKillDateMonthly.Key)
                Else
                    dicKillDateMonthly.Add(kdmeKillDateMonthly.Key, kdmeKillDateMonthly)
                End If
                kdmeKillDateMonthly.Count += 1
                kdmeKillDateMonthly.Weight += ptpTransactionPair.Transaction.fldTransactionNetWeight
            Next

            ' Each tag becomes a comma-joined list of bucket summaries. An example is
            ' "10/2023:2C24.500K, 11/2023:1C12.250K".
            tsNotes.Add("UseByWeekly", String.Join(", ", dicUseByWeekly.Values))
            tsNotes.Add("KillDateMonthly", String.Join(", ", dicKillDateMonthly.Values))
            ' SaleLineNotesDataSource reads from the first transaction pair without a null check.
            ' This is safe here only because this branch requires at least one pair.
            tsNotes.ResolveTags(New SaleLineNotesDataSource(slSaleLine.Cartons.FirstOrDefault, slSaleLine.Barcode, slSaleLine.PcsTransactionPairs.FirstOrDefault, slSaleLine.PcsProduct, slSaleLine.SmsProduct), Nothing)
            strNotes = tsNotes.ToString
        Else
            strNotes = String.Empty
        End If

        Return strNotes & " SERIAL NO: " & String.Join(", ", slSaleLine.PcsTransactionPairs.Select(Function(x) x.Transaction.fldTransactionID))

    End Function

    ''' <summary>
    ''' Keeps a PCS transaction together with its additional record. FindTransactionAsync creates
    ''' these pairs, and ImportOrderAsync collects them per sale line.
    ''' </summary>
    Private Class PcsTransactionPair
        Public ReadOnly Property Transaction As DbPcsTransaction
        Public ReadOnly Property TransactionAdditional As DbPcsTransactionAdditional

        Public Sub New(tTransaction As DbPcsTransaction, taTransactionAdditional As DbPcsTransactionAdditional)
            _Transaction = tTransaction
            _TransactionAdditional = taTransactionAdditional
        End Sub

    End Class


    ''' <summary>
    ''' Exposes the values that TaggedString.ResolveTags can substitute into the line note template.
    ''' Weight, BestBefore and KillDate are copied from the transaction's net weight, expiry date
    ''' and transaction date. The constructor dereferences the pair, so the pair must not be
    ''' Nothing.
    ''' </summary>
    Private Class SaleLineNotesDataSource
        Public ReadOnly Property Carton As JDCarton
        Public ReadOnly Property Barcode As String
        Public ReadOnly Property Transaction As DbPcsTransaction
        Public ReadOnly Property TransactionAdditional As DbPcsTransactionAdditional
        Public ReadOnly Property PcsProduct As DbPcsProduct
        Public ReadOnly Property SmsProduct As DbSmsProduct
        Public ReadOnly Property Weight As Decimal
        Public ReadOnly Property BestBefore As Date
        Public ReadOnly Property KillDate As Date

        Public Sub New(jcCarton As JDCarton, strBarcode As String, ptpTransactionPair As PcsTransactionPair, ppPcsProduct As DbPcsProduct, spSmsProduct As DbSmsProduct)
            _Carton = jcCarton
            _Barcode = strBarcode
            _Transaction = ptpTransactionPair.Transaction
            _TransactionAdditional = ptpTransactionPair.TransactionAdditional
            _PcsProduct = ppPcsProduct
            _SmsProduct = spSmsProduct
            _Weight = ptpTransactionPair.Transaction.fldTransactionNetWeight
            _BestBefore = ptpTransactionPair.Transaction.fldTransactionExpiryDate
            _KillDate = ptpTransactionPair.Transaction.fldTransactionDateTime
        End Sub

    End Class

    ''' <summary>
    ''' One bucket of transactions sharing the same use-by week. Weeks are counted with Sunday as
    ''' the first day, and week 1 is the week containing the first day of the year.
    ''' </summary>
    Private Class UseByWeeklyEntry
        Public ReadOnly Property Key As Integer
        Public ReadOnly Property UseByWeek As Integer
        Public ReadOnly Property UseByYear As Integer
        Public Property Count As Integer
        Public Property Weight As Decimal

        Public Sub New(dUseBy As Date)
            ' Under this week rule, GetWeekOfYear returns 1 to 54. The key can therefore multiply
            ' the year by 54 without two different weeks colliding.
            _UseByWeek = Globalization.CultureInfo.InvariantCulture.Calendar.GetWeekOfYear(dUseBy, Globalization.CalendarWeekRule.FirstDay, DayOfWeek.Sunday)
            _UseByYear = dUseBy.Year

            ' Week 10 of year 2023 gives 2023*54+10 = 109252. Week 54 of a year equals week 0 of
            ' the next year, and week 0 never occurs, so every key is unique.
            _Key = UseByYear * 54 + UseByWeek
        End Sub

        Public Overrides Function ToString() As String
            ' Formats the entry as week/year, then the carton count before "C" and the summed
            ' weight to three decimals before "K". For example, week 10 of 2023 with 3 items
            ' weighing 36 gives "10/2023:3C36.000K".
            Return $"{UseByWeek}/{UseByYear}:{Count}C{Weight:0.000}K"
        End Function

    End Class

    ''' <summary>
    ''' One bucket of transactions sharing the same month of transaction date. GetSaleLineNotes
    ''' passes in fldTransactionDateTime.
    ''' </summary>
    Private Class KillDateMonthlyEntry
        Public ReadOnly Property Key As Integer
        Public ReadOnly Property UseByMonth As Integer
        Public ReadOnly Property UseByYear As Integer
        Public Property Count As Integer
        Public Property Weight As Decimal

        Public Sub New(dKillDate As Date)
            _UseByMonth = dKillDate.Month
            _UseByYear = dKillDate.Year

            ' Months run 1 to 12, so year*12+month is unique per month. March 2023 gives 2023*12+3
            ' = 24279.
            _Key = UseByYear * 12 + UseByMonth
        End Sub

        Public Overrides Function ToString() As String
            Return $"{UseByMonth}/{UseByYear}:{Count}C{Weight:0.000}K"
        End Function

    End Class

    ''' <summary>
    ''' One TeltaBex sales order, with one SaleLine per distinct product ID.
    ''' </summary>
    Private Class Sale
        Public ReadOnly Property SalesOrderNo As Integer
        Public ReadOnly Property SaleLines As List(Of SaleLine)

        Public Sub New(intSalesOrderNo As Integer)
            _SaleLines = New List(Of SaleLine)
            _SalesOrderNo = intSalesOrderNo
        End Sub

        ''' <summary>
        ''' Cartons with no SalesOrderNo are skipped. Sales and lines are created the first time
        ''' their order number, or their (order number, ProductID) pair, is seen, so lines keep the
        ''' order of each product's first carton. The product, barcode and PCS/SMS matches are
        ''' worked out for every carton, but each line keeps only the values from its first carton.
        ''' </summary>
        Public Shared Function Load(lstCartons As List(Of JDCarton), lTeltaBexProductLookup As Lookup(Of String, JDProduct), tdTaskData As TaskData) As List(Of Sale)
            Dim dicSales As New Dictionary(Of Integer, Sale)

            Dim sSale As Sale = Nothing

            Dim dicSaleLines As New Dictionary(Of (Integer, String), SaleLine)

            Dim slSaleLine As SaleLine = Nothing

            For Each cCarton In lstCartons
                If cCarton.SalesOrderNo.HasValue Then
                    ' TryGetValue either finds the existing sale or leaves sSale to be replaced
                    ' just below. Either way, sSale refers to this carton's sale for the rest of
                    ' the loop body.
                    If Not dicSales.TryGetValue(cCarton.SalesOrderNo.Value, sSale) Then
                        sSale = New Sale(cCarton.SalesOrderNo.Value)
                        dicSales.Add(cCarton.SalesOrderNo.Value, sSale)
                    End If

                    Dim jdjdProduct As JDProduct = lTeltaBexProductLookup(cCarton.ProductID).FirstOrDefault

                    Dim strTeltaBexProductBarcode As String

                    Dim ppPcsProduct As DbPcsProduct = Nothing

                    Dim spSmsProduct As DbSmsProduct = Nothing

                    ' Only GTINs of 14 or more characters are matched. Anything shorter, or a
                    ' product missing from the download, leaves the barcode and both product
                    ' matches as Nothing. ImportOrderAsync later rejects the sale with a message
                    ' because of this.
                    If jdjdProduct IsNot Nothing AndAlso jdjdProduct.GTIN.Length >= 14 Then
                        ' Skips the first character and takes the next twelve. For example,
                        ' "10012345678905" becomes "001234567890", which CLng below turns into
                        ' 1234567890. A non-digit in those twelve characters makes CLng throw, and
                        ' that exception escapes FindInvisibleSalesAsync and ends the run.
                        strTeltaBexProductBarcode = jdjdProduct.GTIN.Substring(1, 12)

                        ppPcsProduct = tdTaskData.PcsProductLookup.ProductByBarcode(CLng(strTeltaBexProductBarcode)).FirstOrDefault

                        If ppPcsProduct IsNot Nothing Then
                            ' The SMS product is found through the PCS product code, used as the
                            ' SMS PLU. If no active SMS product has that PLU, the result is
                            ' Nothing.
                            spSmsProduct = tdTaskData.SmsProductsByPLU(ppPcsProduct.fldProductCode).FirstOrDefault
                        Else
                            spSmsProduct = Nothing
                        End If
                    Else
                        strTeltaBexProductBarcode = Nothing
                    End If

                    ' Lines are keyed by order number and ProductID together, so the same product
                    ' on two orders gets a separate line in each.
                    If Not dicSaleLines.TryGetValue((cCarton.SalesOrderNo.Value, cCarton.ProductID), slSaleLine) Then
                        slSaleLine = New SaleLine(cCarton.ProductID, strTeltaBexProductBarcode, jdjdProduct, ppPcsProduct, spSmsProduct)
                        dicSaleLines.Add((cCarton.SalesOrderNo.Value, cCarton.ProductID), slSaleLine)
                        sSale.SaleLines.Add(slSaleLine)
                    End If

                    slSaleLine.Cartons.Add(cCarton)
                End If
            Next

            Return dicSales.Values.ToList
        End Function

    End Class

    ''' <summary>
    ''' The cartons of one product within one sale. Counts and weights come from the TeltaBex
    ''' cartons, not from matched PCS transactions.
    ''' </summary>
    Private Class SaleLine
        Public ReadOnly Property JDProductID As String
        Public ReadOnly Property Cartons As List(Of JDCarton)
        Public ReadOnly Property Barcode As String
        Public ReadOnly Property JDProduct As JDProduct
        Public ReadOnly Property PcsProduct As DbPcsProduct
        Public ReadOnly Property SmsProduct As DbSmsProduct
        Public ReadOnly Property PcsTransactionPairs As List(Of PcsTransactionPair)

        Public ReadOnly Property PickedCount As Integer
            Get
                Return Cartons.Count
            End Get
        End Property

        Public ReadOnly Property PickedWeight As Decimal
            Get
                ' Cartons without a nominal weight count as zero. Three cartons of 10, nothing and
                ' 12.5 give 22.5.
                Return Cartons.Sum(Function(x) x.NominalWeight.GetValueOrDefault)
            End Get
        End Property

        Public ReadOnly Property MaxDispatchTime As Date?
            Get
                ' Max over nullable dates ignores Nothing values and returns Nothing when no
                ' carton has a dispatch time. ImportOrderAsync then falls back to today.
                Return Cartons.Where(Function(x) x.DispatchTime.HasValue).Select(Function(x) x.DispatchTime).Max
            End Get
        End Property

        Public ReadOnly Property MaxLastTransaction As Date?
            Get
                Return Cartons.Where(Function(x) x.LastTransaction.HasValue).Select(Function(x) x.LastTransaction).Max
            End Get
        End Property

        Public Sub New(strJDProductID As String, strBarcode As String, jpProduct As JDProduct, ppPcsProduct As DbPcsProduct, spSmsProduct As DbSmsProduct)
            _Cartons = New List(Of JDCarton)
            _PcsTransactionPairs = New List(Of PcsTransactionPair)
            _JDProductID = strJDProductID
            _Barcode = strBarcode
            _JDProduct = jpProduct
            _PcsProduct = ppPcsProduct
            _SmsProduct = spSmsProduct
        End Sub

    End Class

    ''' <summary>
    ''' Holds the parameter values and database lookups that stay the same for the whole run. The
    ''' constructor is private, so instances come only from LoadAsync, which checks the required SMS
    ''' records first.
    ''' </summary>
    Private Class TaskData

        Public ReadOnly Property PcsProductLookup As ProductLookups
        Public ReadOnly Property SmsProductsByPLU As Lookup(Of String, DbSmsProduct)
        Public ReadOnly Property SmsOrderLocation As DbSmsOrdersLocation
        Public ReadOnly Property SmsEmployee As DbSmsEmployee
        Public ReadOnly Property SmsCompany As DbSmsCompany
        Public ReadOnly Property SmsSalesRep As DbSmsEmployee
        Public ReadOnly Property OrderSource As String
        Public ReadOnly Property Params As Dictionary(Of String, String)
        Public ReadOnly Property OrderNoteSuccess As String
        Public ReadOnly Property OrderLineNote As String
        Public ReadOnly Property SearchPreviousDaysStart As Integer
        Public ReadOnly Property SearchPreviousDaysEnd As Integer
        Public ReadOnly Property ProductExternalSyncSource As String
        Public ReadOnly Property ProductSyncTemplatePLU As String
        Public ReadOnly Property ProductSyncEmail As String
        Public ReadOnly Property ProductSyncMatchMethod As ProductSyncMatchMethodEnum
        Public ReadOnly Property UpdateExistingExternalProductIDs As Boolean

        Private Sub New(pcsProductLookup As ProductLookups, smsProductsByPLU As Lookup(Of String, DbSmsProduct), smsOrderLocation As DbSmsOrdersLocation, orderNoteSuccess As String, orderLineNote As String, smsEmployee As DbSmsEmployee, smsCompany As DbSmsCompany, smsSalesRep As DbSmsEmployee, orderSource As String, searchPreviousDaysStart As Integer, searchPreviousDaysEnd As Integer, productExternalSyncSource As String, productSyncTemplatePLU As String, productSyncEmail As String, productSyncMatchMethod As ProductSyncMatchMethodEnum, updateExistingExternalProductIDs As Boolean, params As Dictionary(Of String, String))
            _PcsProductLookup = pcsProductLookup
            _SmsProductsByPLU = smsProductsByPLU
            _SmsOrderLocation = smsOrderLocation
            _OrderNoteSuccess = orderNoteSuccess
            _OrderLineNote = orderLineNote
            _SmsEmployee = smsEmployee
            _SmsCompany = smsCompany
            _SmsSalesRep = smsSalesRep
            _OrderSource = orderSource
            _SearchPreviousDaysStart = searchPreviousDaysStart
            _SearchPreviousDaysEnd = searchPreviousDaysEnd
            _ProductExternalSyncSource = productExternalSyncSource
            _ProductSyncTemplatePLU = productSyncTemplatePLU
            _ProductSyncEmail = productSyncEmail
            _ProductSyncMatchMethod = productSyncMatchMethod
            _UpdateExistingExternalProductIDs = updateExistingExternalProductIDs
            _Params = params
        End Sub

        ''' <summary>
        ''' SearchMethod defaults to All and ProductExternalSyncSource defaults to "TeltaBex".
        ''' </summary>
        Public Shared Async Function LoadAsync(params As Dictionary(Of String, String), pcsConn As SqlConnection, smsConn As SqlConnection) As Task(Of TaskData)
            Dim psmSearchMethod As ProductSearchMethodEnum = modGlobals.GetParamEnum(params, "SearchMethod", ProductSearchMethodEnum.All)
            Dim strProductExternalSyncSource As String = modGlobals.GetParamString(params, "ProductExternalSyncSource", "TeltaBex")

            ' This loads the PCS product lookup that Sale.Load uses to match barcodes to products.
            Dim pcsProductLookup As ProductLookups = Await ProductLookups.LoadAsync(psmSearchMethod, strProductExternalSyncSource, pcsConn, Nothing)

            Dim lstAllSmsProducts As List(Of DbSmsProduct) = Await DbSmsProduct.LoadAllActiveAsync(smsConn, Nothing)

            ' Only active SMS products are loaded. A PCS product whose code matches no active PLU
            ' therefore fails the sale with "SMS product code ... was not found".
            Dim lAllSmsProducts As Lookup(Of String, DbSmsProduct) = DirectCast(lstAllSmsProducts.ToLookup(Function(p) p.ProductPLUCode), Lookup(Of String, DbSmsProduct))

            ' The OrderLocation parameter selects the SMS orders location. When it is empty, the
            ' order's OrderLocationID stays Nothing.
            Dim strPalletLocation As String = modGlobals.GetParamString(params, "OrderLocation", Nothing)

            Dim sscOrdersLocation As DbSmsOrdersLocation

            If Not String.IsNullOrEmpty(strPalletLocation) Then
                sscOrdersLocation = Await DbSmsOrdersLocation.LoadByDescriptionActiveAsync(strPalletLocation, smsConn, Nothing)
                ' An OrderLocation that is named but cannot be found throws, rather than falling
                ' back to no location.
                If sscOrdersLocation Is Nothing Then
                    Throw New ApplicationException($"OrdersLocation ""{strPalletLocation}"" was not found in the SMS database")
                End If
            Else
                sscOrdersLocation = Nothing
            End If

            Dim strOrderNoteSuccess As String = modGlobals.GetParamString(params, "OrderNoteSuccess", "Imported.")
            ' This default has no trailing period, whereas the OrderNoteSuccess default does.
            Dim strOrderLineNote As String = modGlobals.GetParamString(params, "OrderLineNote", "Imported")

            ' EmployeeCode, CompanyCode and SalesRepCode are each required. A missing SMS record
            ' for any of them throws an ApplicationException before any connection work on sales
            ' begins.
            Dim intEmployeeCode As Integer = modGlobals.GetParamInt(params, "EmployeeCode")
            Dim seSmsEmployee As DbSmsEmployee = Await DbSmsEmployee.LoadByCodeAsync(intEmployeeCode, smsConn, Nothing)
            If seSmsEmployee Is Nothing Then
                Throw New ApplicationException($"Employee code {intEmployeeCode} was not found in the SMS database")
            End If

            Dim strCompanyCode = modGlobals.GetParamString(params, "CompanyCode")
            Dim sscSmsCompany As DbSmsCompany = Await DbSmsCompany.LoadByCompanyCodeAsync(strCompanyCode, smsConn, Nothing)
            If sscSmsCompany Is Nothing Then
                Throw New ApplicationException($"Company code ""{strCompanyCode}"" was not found in the SMS database")
            End If

            ' The same variable is reused to hold the sales rep code, so the error message below
            ' reports the sales rep code.
            intEmployeeCode = modGlobals.GetParamInt(params, "SalesRepCode")
            Dim seSmsSalesRep As DbSmsEmployee = Await DbSmsEmployee.LoadByCodeAsync(intEmployeeCode, smsConn, Nothing)
            If seSmsSalesRep Is Nothing Then
                Throw New ApplicationException($"Sales rep code {intEmployeeCode} was not found in the SMS database")
            End If

            Dim strOrderSource As String = modGlobals.GetParamString(params, "OrderSource", ORDER_CREATED_SOURCE)

            ' Both values are days back from today. FindInvisibleSalesAsync turns them into the
            ' carton query dates.
            Dim intSearchPreviousDaysStart As Integer = modGlobals.GetParamInt(params, "SearchPreviousDaysStart")
            Dim intSearchPreviousDaysEnd As Integer = modGlobals.GetParamInt(params, "SearchPreviousDaysEnd")

            ' Leaving this as Nothing makes RunTaskAsync skip the product sync.
            Dim strProductSyncTemplatePLU As String = modGlobals.GetParamString(params, "ProductSyncTemplatePLU", Nothing)
            Dim strProductSyncEmail As String = modGlobals.GetParamString(params, "ProductSyncEmail", Nothing)
            Dim psmmProductSyncMatchMethod As ProductSyncMatchMethodEnum = modGlobals.GetParamEnum(params, "ProductSyncMatchMethod", ProductSyncMatchMethodEnum.GTIN)
            Dim blnUpdateExistingExternalProductIDs As Boolean = modGlobals.GetParamBool(params, "UpdateExistingExternalProductIDs", False)

            Return New TaskData(pcsProductLookup, lAllSmsProducts, sscOrdersLocation, strOrderNoteSuccess, strOrderLineNote, seSmsEmployee, sscSmsCompany, seSmsSalesRep, strOrderSource, intSearchPreviousDaysStart, intSearchPreviousDaysEnd, strProductExternalSyncSource, strProductSyncTemplatePLU, strProductSyncEmail, psmmProductSyncMatchMethod, blnUpdateExistingExternalProductIDs, params)
        End Function

    End Class

    ''' <summary>
    ''' The outcome of one ImportOrderAsync call. The Boolean constructor marks success and records
    ''' whether an order was created. The String constructor marks failure, leaving Created False
    ''' and carrying the message that RunTaskAsync logs.
    ''' </summary>
    Private Class ImportResult
        Public ReadOnly Property Success As Boolean
        Public ReadOnly Property Created As Boolean
        Public ReadOnly Property ErrorMessage As String

        Public Sub New(blnCreated As Boolean)
            _Success = True
            _Created = blnCreated
        End Sub

        Public Sub New(strErrorMessage As String)
            _Success = False
            _ErrorMessage = strErrorMessage
        End Sub

    End Class

    ''' <summary>
    ''' Finds the PCS transaction for a carton by the PCS product code and the carton's barcode,
    ''' stored in PCS as the external serial. Returns Nothing when nothing matches, and the caller
    ''' then leaves that carton without a transaction. The lookups run inside the caller's PCS
    ''' transaction.
    ''' </summary>
    Private Async Function FindTransactionAsync(jcCarton As JDCarton, ppPcsProduct As DbPcsProduct, scPcsConnection As SqlConnection, stPcsTransaction As SqlTransaction) As Task(Of PcsTransactionPair)
        Dim ptPcsTransaction As DbPcsTransaction = Await DbPcsTransaction.LoadByProductCodeExternalSerialAsync(ppPcsProduct.fldProductCode, jcCarton.Barcode, scPcsConnection, stPcsTransaction)

        If ptPcsTransaction IsNot Nothing Then

            Dim ptaPcsTransactionAdditional As DbPcsTransactionAdditional = Await DbPcsTransactionAdditional.LoadByTransactionIDAsync(ptPcsTransaction.fldTransactionID, scPcsConnection, stPcsTransaction)

            Return New PcsTransactionPair(ptPcsTransaction, ptaPcsTransactionAdditional)
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Returns sales whose order numbers are absent from TeltaBex's order list, meaning the order
    ''' is not exposed.
    ''' </summary>
    Private Async Function FindInvisibleSalesAsync(jdwsWebService As TeltaBexWebService, lTeltaBexProductLookup As Lookup(Of String, JDProduct), tdTaskData As TaskData) As Task(Of List(Of Sale))
        ' With SearchPreviousDaysStart = 2 and SearchPreviousDaysEnd = 9, dtEndDate is today minus
        ' 2 days and dtStartDate is today minus 9 days. The carton query below receives them in
        ' that order.
        Dim dtEndDate As Date = Date.Now.Date.AddDays(-tdTaskData.SearchPreviousDaysStart)
        Dim dtStartDate As Date = Date.Now.Date.AddDays(-tdTaskData.SearchPreviousDaysEnd)

        Dim lstAllCartons As List(Of JDCarton) = Await jdwsWebService.QueryCartonsAsync(dtEndDate, dtStartDate, Nothing, Nothing, TeltaBexWebService.Owned.Owned)

        Dim dTeltaBexEarliestProductionDate As Date?

        Dim dTeltaBexLatestProductionDate As Date?

        For Each cCarton In lstAllCartons
            If cCarton.ProducedDate.HasValue AndAlso (dTeltaBexEarliestProductionDate Is Nothing OrElse dTeltaBexEarliestProductionDate.Value > cCarton.ProducedDate.Value) Then
                dTeltaBexEarliestProductionDate = cCarton.ProducedDate.Value
            End If

            If cCarton.ProducedDate.HasValue AndAlso (dTeltaBexLatestProductionDate Is Nothing OrElse dTeltaBexLatestProductionDate.Value < cCarton.ProducedDate.Value) Then
                dTeltaBexLatestProductionDate = cCarton.ProducedDate.Value
            End If
        Next

        ' Order numbers are gathered from a fixed range of one year back to one month ahead, and
        ' orders without a number are dropped. A carton's sale counts as hidden only if its number
        ' is missing from this list.
        Dim lstOrderNumbersToInvestigate As List(Of Integer) = (Await jdwsWebService.QueryOrdersAsync(Date.Now.Date.AddYears(-1), Date.Now.Date.AddMonths(1))).Where(Function(x) x.OrderNo.HasValue).Select(Function(x) x.OrderNo.Value).ToList

        ' Sales are built from every carton returned, so each sale holds only the cartons that
        ' fall inside the queried day window.
        Dim lstSales As List(Of Sale) = Sale.Load(lstAllCartons, lTeltaBexProductLookup, tdTaskData)

        lstSales.RemoveAll(Function(x) lstOrderNumbersToInvestigate.Contains(x.SalesOrderNo))

        Return lstSales
    End Function

    ''' <summary>
    ''' Removes sales that already have an SMS order with the ORDER_CREATED_SOURCE creation source.
    ''' It compares each sale's number, as text, with the entries of that order's ExternalOrderID.
    ''' ImportOrderAsync writes the single order number there, so a committed import is skipped on
    ''' later runs. The list passed in is changed in place and also returned.
    ''' </summary>
    Private Async Function FilterOutImportedSalesAsync(lstSales As List(Of Sale), scSmsConnection As SqlConnection, Optional stSmsTransaction As SqlTransaction = Nothing) As Task(Of List(Of Sale))
        Dim lstExternalOrderIDs As New List(Of String)

        Dim lstImportedSmsOrders As List(Of DbSmsOrder) = (Await DbSmsOrder.LoadByOrderCreatedSourceAsync(ORDER_CREATED_SOURCE, scSmsConnection, stSmsTransaction))

        For Each soSmsOrder In lstImportedSmsOrders
            ' One SMS order may list several comma-separated TeltaBex order numbers. The
            ' comparison is by exact string.
            lstExternalOrderIDs.AddRange(soSmsOrder.ExternalOrderID.Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries))
        Next

        ' The match is exact text. "123" matches an entry "123" but not "0123" or " 123", because
        ' the split entries are not trimmed.
        lstSales.RemoveAll(Function(x) lstExternalOrderIDs.Contains(x.SalesOrderNo.ToString))

        Return lstSales
    End Function

    ''' <summary>
    ''' First validates every line in order, returning a failure result at the first line missing a
    ''' TeltaBex, PCS or SMS product. At that point only reads have happened. It then builds one
    ''' inactive SMSOrder with one item per line, imports it, and stamps the new order ID on every
    ''' matched PCS transaction. All writes go through the caller's transactions, so a rollback
    ''' undoes both the order and the transaction updates.
    ''' </summary>
    Private Async Function ImportOrderAsync(sSale As Sale, tdTaskData As TaskData, scPcsConnection As SqlConnection, stPcsTransaction As SqlTransaction, scSmsConnection As SqlConnection, stSmsTransaction As SqlTransaction) As Task(Of ImportResult)

        Dim lstOrderLineTransactions As New List(Of DbPcsTransaction)

        For Each slSaleLine In sSale.SaleLines

            If slSaleLine.JDProduct Is Nothing Then
                Return New ImportResult($"TeltaBex product ID ""{slSaleLine.JDProductID}"" was not found in the TeltaBex product download")
            End If

            If slSaleLine.PcsProduct Is Nothing Then
                Return New ImportResult($"PCS product barcode ""{slSaleLine.Barcode}"" was not found on this server")
            End If

            If slSaleLine.SmsProduct Is Nothing Then
                Return New ImportResult($"SMS product code ""{slSaleLine.PcsProduct.fldProductCode}"" was not found on this server")
            End If

            ' Cartons with no matching PCS transaction still count toward the line's PickedCount
            ' and PickedWeight. However, nothing is marked sold for them, and their serials are
            ' left out of the note.
            For Each cCarton In slSaleLine.Cartons
                Dim ptpTransactionPair As PcsTransactionPair = Await FindTransactionAsync(cCarton, slSaleLine.PcsProduct, scPcsConnection, stPcsTransaction)
                If ptpTransactionPair IsNot Nothing Then
                    slSaleLine.PcsTransactionPairs.Add(ptpTransactionPair)
                End If
            Next
        Next

        ' OrderDate is the latest LastTransaction across all lines, and DespatchDate is the latest
        ' DispatchTime. Each falls back to today when no carton has that value. ExternalOrderID
        ' holds the TeltaBex order number, which is what FilterOutImportedSalesAsync matches on
        ' later runs.
        Dim soSmsOrder As New SMSOrder With {
            .EmployeeID = tdTaskData.SmsEmployee.EmployeeID,
            .CustomerID = tdTaskData.SmsCompany.CompanyID,
            .SalesRepID = tdTaskData.SmsSalesRep.EmployeeID,
            .OrderDate = If(sSale.SaleLines.Max(Function(x) x.MaxLastTransaction), Date.Now.Date),
            .OrderNumber = "[Unknown]",
            .OrderNote = tdTaskData.OrderNoteSuccess,
            .DespatchDate = If(sSale.SaleLines.Max(Function(x) x.MaxDispatchTime), Date.Now.Date),
            .DeliveryInstructions = String.Empty,
            .OrderSource = tdTaskData.OrderSource,
            .OrderCreationSource = ORDER_CREATED_SOURCE,
            .Active = False,
            .OrderLocationID = tdTaskData.SmsOrderLocation?.OrdersLocationID,
            .IsPickup = False,
            .ExternalOrderID = sSale.SalesOrderNo.ToString
        }

        ' Overrides run after the defaults are set, so a parameter such as O.OrderNumber replaces
        ' "[Unknown]". Property names are case sensitive.
        ModelHandling.ApplyOverrides("O.", soSmsOrder, tdTaskData.Params)

        For Each slSaleLine In sSale.SaleLines
            ' Qty and PickedWeight both come from the summed nominal carton weight.
            ' ExternalOrderLineID is the distinct SalesOrderLine values joined by commas, for
            ' example "1,3". A carton with no SalesOrderLine makes .Value throw, and the caller
            ' counts the sale as failed.
            Dim soiSmsOrderItem As New SMSOrderItem With {
                .ProductID = slSaleLine.SmsProduct.ProductID,
                .ItemType = slSaleLine.SmsProduct.ProductTypeOrder,
                .HasBeenPicked = True,
                .ExternalOrderLineID = String.Join(",", slSaleLine.Cartons.Select(Function(x) x.SalesOrderLine.Value).Distinct),
                .Qty = slSaleLine.PickedWeight,
                .PickedCount = slSaleLine.PickedCount,
                .PickedWeight = slSaleLine.PickedWeight,
                .ItemNotes = GetSaleLineNotes(tdTaskData.OrderLineNote, slSaleLine)
            }

            ' Item overrides are applied to each item separately, before it is added to the order.
            ModelHandling.ApplyOverrides("OI.", soiSmsOrderItem, tdTaskData.Params)

            soSmsOrder.OrderItems.Add(soiSmsOrderItem)

            lstOrderLineTransactions.AddRange((From e In slSaleLine.PcsTransactionPairs
                                              Select e.Transaction))
        Next

        ' The order ID returned here is written onto the matched PCS transactions below. This ties
        ' them to the new SMS order.
        Dim intSmsOrderID As Integer = SMSImport.Import(scSmsConnection, stSmsTransaction, scPcsConnection, stPcsTransaction, soSmsOrder)

        _logger?.LogInfo($"Imported TeltaBex order no {sSale.SalesOrderNo} as SMS OrderID {intSmsOrderID}")

        For Each txTransaction In lstOrderLineTransactions
            txTransaction.fldTransactionOrderID = intSmsOrderID
            txTransaction.fldTransactionSold = True
        Next

        ' Saved on the same PCS transaction as the SMS import, so a dry run or a later failure
        ' discards these changes too.
        DbPcsTransaction.Save(lstOrderLineTransactions, scPcsConnection, stPcsTransaction)

        Return New ImportResult(True)
    End Function


End Class
