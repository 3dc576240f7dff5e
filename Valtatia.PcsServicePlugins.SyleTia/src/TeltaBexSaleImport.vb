' Imports dispatched sales orders from the TeltaBex web API into SMS as orders and marks the
' matching PCS carton transactions as sold. RunTaskAsync downloads the orders created since the
' date stored in SMS config and drops those already imported. When a template PLU is set, it syncs
' new TeltaBex products first. It then loads the shared lookups (TaskData) and maps sale line
' numbers to cartons with their PCS and SMS products. ImportOrderAsync turns each order into one
' SMSOrder, merging lines that share an SMS product into AggregatedOrderLine items whose notes
' summarise cartons by use-by week and kill month. Each order runs in its own pair of PCS and SMS
' transactions, which are rolled back on failure or DryRun.
Imports Valtatia.TeltaBexLib
Imports PlantControlSystem.Service.DataContracts
Imports Valtatia.SMSOrders

''' <summary>
''' The description text and each ScheduledTask2Param below describe the parameters that arrive in
''' dicParameters. Of the override prefixes listed, this class itself passes only O. and OI. to
''' ModelHandling.ApplyOverrides. The whole parameter dictionary is also handed to
''' TeltaBexProductSync and TaskData.
''' </summary>
<ScheduledTask2("Import TeltaBex API Sales", "Imports sale (""Pallet Data"") data from TeltaBex." & vbNewLine & _
                vbNewLine & _
                "Overrides:" & vbNewLine & _
                "  Any field in Pallet, PalletDetails, Order, OrderDetails, Product or ProductAdditional can be overridden by specifying a dotted parameter (case sensitive). Eg:" & vbNewLine & _
                "  P.<field> - Overrides a field in the Pcs.Pallet table for any created pallet." & vbNewLine & _
                "  PD.<field> - Overrides a field in the Pcs.PalletDetail table for any created pallet detail." & vbNewLine & _
                "  O.<field> - Overrides a field in the created SMSOrder object. This refers to the fields in Valtatia.SMSImport.Data.SMSOrder, not the SMS Orders table." & vbNewLine & _
                "  OI.<field> - Overrides a field in the created SMSOrderItem object. This refers to the fields in Valtatia.SMSImport.Data.SMSOrderItem, not the SMS Orders table." & vbNewLine & _
                "  PP.<field> - Overrides a field in Pcs.Product table for any created PCS product records." & vbNewLine & _
                "  PPA.<field> - Overrides a field in Pcs.ProductAdditional table for any created PCS product additional records." & vbNewLine & _
                "  SP.<field> - Overrides a field in Sms.Product table for any created SMS product records.", _
                True)>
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
<ScheduledTask2Param("Import Parameters", "ProductExternalSyncSource", GetType(String), False, "When set, specifies the external product sync source name to use for imported products as well as to find products for sales. Defaults to ""TeltaBex"".")>
<ScheduledTask2Param("Import Parameters", "ProductSyncTemplatePLU", GetType(String), False, "Specifies the product PLU to use as a template for products added from TeltaBex product sync. If not set, or is an empty string, product sync is disabled.")>
<ScheduledTask2Param("Import Parameters", "ProductSyncEmail", GetType(String), False, "List of email addresses, separated by semicolons, to send a list of imported products to. Leave blank to disable email.")>
<ScheduledTask2Param("Import Parameters", "ProductSyncMatchMethod", GetType(ProductSyncMatchMethodEnum), False, "Determines how local products are matched to TeltaBex products, either by GTIN or by PCS.ProductExternalID/JD.ProductID. Defaults to GTIN.")>
<ScheduledTask2Param("Import Parameters", "UpdateExistingExternalProductIDs", GetType(Boolean), False, "When true, ProductExternalSyncID and ProductExternalSyncSource fields in PCS/SMS will be updated. Useful for initial sync, when setting ProductSyncMatchMethod to GTIN. Defaults to False.")>
Public Class TeltaBexSaleImport
    Implements IScheduledTask2

    ''' <summary>
    ''' Written as OrderCreationSource on every imported order. It is also the source used to look
    ''' up orders already imported, whatever the OrderSource parameter says, and the fallback value
    ''' for OrderSource when that parameter is absent.
    ''' </summary>
    Private Const ORDER_CREATED_SOURCE As String = "TeltaBexImport"
    ''' <summary>
    ''' SMS config key holding the day from which the next run queries TeltaBex orders. It is read
    ''' by GetLastCartonDate and written by SetLastCartonDate.
    ''' </summary>
    Private Const TELTABEX_LAST_SALE_DATE_CONFIG_KEY As String = "PcsServiceTeltaBexLastSaleDate"

    ''' <summary>
    ''' Set from the service provider at the start of each run. Every use goes through ?., so a run
    ''' with no logger service still proceeds.
    ''' </summary>
    Private _logger As IPluginLoggerService
    ''' <summary>
    ''' Used only to read and store the last order date under TELTABEX_LAST_SALE_DATE_CONFIG_KEY.
    ''' </summary>
    Private _config As IPluginConfigService
    ''' <summary>
    ''' Only passed on to TeltaBexProductSync for its product notification emails.
    ''' </summary>
    Private _emailService As IPluginEmailService

    ''' <summary>
    ''' One SMS order item built from every TeltaBex line on an order that maps to the same SMS
    ''' product, with summed quantities and the cartons found for those lines.
    ''' </summary>
    Private Class AggregatedOrderLine

        ''' <summary>
        ''' The constructor sets this and the three product properties from the first line that
        ''' creates the entry. Later lines merged through AddLine never replace them.
        ''' </summary>
        Public ReadOnly Property TeltaBexProduct As JDProduct
        Public ReadOnly Property PcsProduct As DbPcsProduct
        ''' <summary>
        ''' May be Nothing when the PCS lookup has no additional record for the product code.
        ''' </summary>
        Public ReadOnly Property PcsProductAddtional As DbPcsProductAdditional
        Public ReadOnly Property SmsProduct As DbSmsProduct
        ''' <summary>
        ''' Sum of MaxAmount over the merged lines, with a missing value counting as zero.
        ''' </summary>
        Public Property OrderQuantity As Decimal
        Public Property PickedCount As Decimal
        ''' <summary>
        ''' Stays zero unless the SMS product is weight based.
        ''' </summary>
        Public Property PickedWeight As Decimal
        ''' <summary>
        ''' OrderLineNo values of these lines, in the order they were added, become the item's
        ''' ExternalOrderLineID.
        ''' </summary>
        Public ReadOnly Property TeltaBexLines As New List(Of JDOrderLine)
        ''' <summary>
        ''' Carton transactions of all merged lines. They feed the item note and are marked sold
        ''' after the order is imported.
        ''' </summary>
        Public ReadOnly Property Transactions As New List(Of CartonTransactionDetails)

        Public Sub New(jpTeltaBexProduct As JDProduct, pPcsProduct As DbPcsProduct, paPcsProductAddtional As DbPcsProductAdditional, pSmsProduct As DbSmsProduct)

            _TeltaBexProduct = jpTeltaBexProduct
            _PcsProduct = pPcsProduct
            _PcsProductAddtional = paPcsProductAddtional
            _SmsProduct = pSmsProduct

        End Sub

        ''' <summary>
        ''' Example: a line with MaxAmount 5 and ShippedAmount 4, then a line with MaxAmount 3, no
        ''' ShippedAmount and CurrAmount 2. This gives OrderQuantity 8 and PickedCount 6.
        ''' </summary>
        Public Sub AddLine(jolLine As JDOrderLine, ieTransactions As IEnumerable(Of CartonTransactionDetails))

            OrderQuantity += jolLine.MaxAmount.GetValueOrDefault
            ' If() with a nullable first operand yields ShippedAmount when it has a value and
            ' falls back to CurrAmount otherwise; both missing count as zero.
            PickedCount += If(jolLine.ShippedAmount, jolLine.CurrAmount).GetValueOrDefault
            If SmsProduct.ProductWeightBased Then
                PickedWeight += jolLine.CurrentNominal.GetValueOrDefault
            End If

            TeltaBexLines.Add(jolLine)
            ' AddRange copies the items into this entry's own list, so the caller can clear and
            ' refill its list for the next line without changing this entry.
            Transactions.AddRange(ieTransactions)

        End Sub

    End Class

    ''' <summary>
    ''' A TeltaBex carton paired with its PCS transaction and products. Weight, best-before and kill
    ''' date are copied from the transaction when it is built.
    ''' </summary>
    Private Class CartonTransactionDetails

        Public ReadOnly Property Carton As JDCarton
        Public ReadOnly Property Transaction As DbPcsTransaction
        Public ReadOnly Property TransactionAdditional As DbPcsTransactionAdditional
        Public ReadOnly Property PcsProduct As DbPcsProduct
        Public ReadOnly Property SmsProduct As DbSmsProduct
        Public ReadOnly Property Weight As Decimal
        Public ReadOnly Property BestBefore As DateTime
        Public ReadOnly Property KillDate As DateTime

        Public Sub New(jcCarton As JDCarton, tTransaction As DbPcsTransaction, taTransactionAdditional As DbPcsTransactionAdditional, ppPcsProduct As DbPcsProduct, spSmsProduct As DbSmsProduct)

            _Carton = jcCarton
            _Transaction = tTransaction
            _TransactionAdditional = taTransactionAdditional
            _PcsProduct = ppPcsProduct
            _SmsProduct = spSmsProduct

            ' GetSaleLineNotes groups by these copies: the use-by week comes from the expiry date
            ' and the kill month from the transaction date-time.
            _Weight = tTransaction.fldTransactionNetWeight
            _BestBefore = tTransaction.fldTransactionExpiryDate
            _KillDate = tTransaction.fldTransactionDateTime

        End Sub

    End Class

    ''' <summary>
    ''' One use-by week bucket for an item note: the carton count and summed net weight of the
    ''' transactions whose best-before falls in that week.
    ''' </summary>
    Private Class UseByWeeklyEntry

        Public ReadOnly Property Key As Integer
        Public ReadOnly Property UseByWeek As Integer
        Public ReadOnly Property UseByYear As Integer
        Public Property Count As Integer
        Public Property Weight As Decimal

        Public Sub New(dUseBy As Date)

            ' Weeks start on Sunday, and week 1 is the week containing January 1 (FirstDay rule),
            ' so values run from 1 up to at most 54.
            _UseByWeek = Globalization.CultureInfo.InvariantCulture.Calendar.GetWeekOfYear(dUseBy, Globalization.CalendarWeekRule.FirstDay, DayOfWeek.Sunday)
            _UseByYear = dUseBy.Year
            ' Multiplying by 54 keeps keys unique. Week 54 of year Y gives Y*54+54, which would
            ' only clash with a week 0 of year Y+1, and week 0 never occurs. Week 10 of year Y
            ' gives Y*54+10.
            _Key = UseByYear * 54 + UseByWeek

        End Sub

        Public Overrides Function ToString() As String

            ' Example: week 10, 3 cartons totalling 12.5 gives "10/Y:3C12.500K", with the weight
            ' always shown to three decimals.
            Return $"{UseByWeek}/{UseByYear}:{Count}C{Weight:0.000}K"

        End Function

    End Class

    ''' <summary>
    ''' One kill-date month bucket for an item note. Despite their names, UseByMonth and UseByYear
    ''' hold the month and year of the transaction's kill date.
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
            ' Months run from 1 to 12, so month 12 of year Y gives Y*12+12, which would only clash
            ' with a month 0 of year Y+1, and month 0 never occurs. March of year Y gives Y*12+3.
            _Key = UseByYear * 12 + UseByMonth

        End Sub

        Public Overrides Function ToString() As String

            ' Example: March, 2 cartons weighing 8 in total gives "3/Y:2C8.000K".
            Return $"{UseByMonth}/{UseByYear}:{Count}C{Weight:0.000}K"

        End Function

    End Class

    ''' <summary>
    ''' Lookups and SMS records resolved once per run and shared by every order import. It is built
    ''' only through LoadAsync, because the constructor is private.
    ''' </summary>
    Private Class TaskData

        Public ReadOnly Property PcsProductLookup As ProductLookups
        ''' <summary>
        ''' Several SMS products may share a PLU; every caller takes the first one.
        ''' </summary>
        Public ReadOnly Property SmsProductsByPLU As Lookup(Of String, DbSmsProduct)
        ''' <summary>
        ''' Nothing when the OrderLocation parameter is blank.
        ''' </summary>
        Public ReadOnly Property SmsOrderLocation As DbSmsOrdersLocation
        Public ReadOnly Property SmsEmployee As DbSmsEmployee
        Public ReadOnly Property SmsCompany As DbSmsCompany
        Public ReadOnly Property SmsSalesRep As DbSmsEmployee
        Public ReadOnly Property OrderSource As String
        ''' <summary>
        ''' The raw task parameters, kept so ImportOrderAsync can apply the O. and OI. overrides.
        ''' </summary>
        Public ReadOnly Property Params As Dictionary(Of String, String)
        Public ReadOnly Property OrderNoteSuccess As String
        Public ReadOnly Property OrderLineNote As String

        Private Sub New(plPcsProductLookups As ProductLookups,
                        lSmsProductsByPLU As Lookup(Of String, DbSmsProduct),
                        olSmsOrderLocation As DbSmsOrdersLocation,
                        strOrderNoteSuccess As String,
                        strOrderLineNote As String,
                        eSmsEmployee As DbSmsEmployee,
                        cSmsCompany As DbSmsCompany,
                        eSmsSalesRep As DbSmsEmployee,
                        strOrderSource As String,
                        dicParameters As Dictionary(Of String, String))

            _PcsProductLookup = plPcsProductLookups
            _SmsProductsByPLU = lSmsProductsByPLU
            _SmsOrderLocation = olSmsOrderLocation
            _OrderNoteSuccess = strOrderNoteSuccess
            _OrderLineNote = strOrderLineNote
            _SmsEmployee = eSmsEmployee
            _SmsCompany = cSmsCompany
            _SmsSalesRep = eSmsSalesRep
            _OrderSource = strOrderSource
            _Params = dicParameters

        End Sub

        ''' <summary>
        ''' RunTaskAsync calls this after the product sync and outside its per-order Try. Newly
        ''' synced products therefore appear in the lookups, and any ApplicationException thrown
        ''' here for a missing employee, company, sales rep or location ends the run before any
        ''' order is imported.
        ''' </summary>
        Public Shared Async Function LoadAsync(dicParameters As Dictionary(Of String, String),
                                               productExternalSyncSource As String,
                                               scPcsConnection As SqlClient.SqlConnection,
                                               scSmsConnection As SqlClient.SqlConnection) As Task(Of TaskData)

            ' SearchMethod falls back to All when the parameter is absent.
            Dim plPcsProductLookups = Await ProductLookups.LoadAsync(GetParamEnum(Of ProductSearchMethodEnum)(dicParameters, "SearchMethod", ProductSearchMethodEnum.All),
                                                                     productExternalSyncSource,
                                                                     scPcsConnection,
                                                                     Nothing)

            ' Keyed by ProductPLUCode, which ImportOrderAsync and GetSaleLineCartonProductLookup
            ' match against the PCS product code.
            Dim lSmsProductsByPLU = (Await DbSmsProduct.LoadAllAsync(scSmsConnection, Nothing)).ToLookup(Function(p) p.ProductPLUCode)

            Dim strPalletLocation = GetParamString(dicParameters, "OrderLocation", Nothing)
            Dim olSmsPalletLocation As DbSmsOrdersLocation
            ' A blank OrderLocation means no order location. A name that is not an active SMS
            ' location throws, which stops the whole run before any order.
            If Not String.IsNullOrEmpty(strPalletLocation) Then

                olSmsPalletLocation = Await DbSmsOrdersLocation.LoadByDescriptionActiveAsync(strPalletLocation, scSmsConnection, Nothing)
                If olSmsPalletLocation Is Nothing Then
                    Throw New ApplicationException($"OrdersLocation ""{strPalletLocation}"" was not found in the SMS database")
                End If

            Else

                olSmsPalletLocation = Nothing

            End If

            Dim strOrderNoteSuccess = GetParamString(dicParameters, "OrderNoteSuccess", "Imported.")
            ' Used as the TaggedString template for every item note in GetSaleLineNotes, which
            ' adds the UseByWeekly and KillDateMonthly tags to it.
            Dim strOrderLineNote = GetParamString(dicParameters, "OrderLineNote", "Imported")

            Dim intEmployeeCode = GetParamInt(dicParameters, "EmployeeCode")
            Dim eSmsEmployee = Await DbSmsEmployee.LoadByCodeAsync(intEmployeeCode, scSmsConnection, Nothing)
            If eSmsEmployee Is Nothing Then
                Throw New ApplicationException($"Employee code {intEmployeeCode} was not found in the SMS database")
            End If

            Dim strCompanyCode = GetParamString(dicParameters, "CompanyCode")
            Dim cSmsCompany = Await DbSmsCompany.LoadByCompanyCodeAsync(strCompanyCode, scSmsConnection, Nothing)
            If cSmsCompany Is Nothing Then
                Throw New ApplicationException($"Company code ""{strCompanyCode}"" was not found in the SMS database")
            End If

            ' The variable is reused: the sales rep is looked up in the same employee table, by
            ' the SalesRepCode parameter.
            intEmployeeCode = GetParamInt(dicParameters, "SalesRepCode")
            Dim eSmsSalesRep = Await DbSmsEmployee.LoadByCodeAsync(intEmployeeCode, scSmsConnection, Nothing)
            If eSmsSalesRep Is Nothing Then
                Throw New ApplicationException($"Sales rep code {intEmployeeCode} was not found in the SMS database")
            End If

            ' Falls back to ORDER_CREATED_SOURCE, the same value every order gets as
            ' OrderCreationSource.
            Dim strOrderSource As String = GetParamString(dicParameters, "OrderSource", ORDER_CREATED_SOURCE)

            Return New TaskData(plPcsProductLookups, lSmsProductsByPLU, olSmsPalletLocation, strOrderNoteSuccess, strOrderLineNote, eSmsEmployee,
                cSmsCompany, eSmsSalesRep, strOrderSource, dicParameters)

        End Function

    End Class

    ''' <summary>
    ''' Outcome of one ImportOrderAsync call: either success with a Created flag, or failure with a
    ''' message. ErrorMessage stays Nothing on success.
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
    ''' Finds the PCS transaction whose product code matches the product and whose external serial
    ''' equals the carton's barcode. The read runs inside the order's PCS transaction. It returns
    ''' Nothing when there is no such transaction, and ImportOrderAsync then leaves that carton out.
    ''' </summary>
    Private Async Function FindTransactionAsync(jcCarton As JDCarton,
                                                ppPcsProduct As DbPcsProduct,
                                                spSmsProduct As DbSmsProduct,
                                                scPcsConnection As SqlClient.SqlConnection,
                                                stPcsTransaction As SqlClient.SqlTransaction) As Task(Of CartonTransactionDetails)

        Dim tTransaction = Await DbPcsTransaction.LoadByProductCodeExternalSerialAsync(ppPcsProduct.fldProductCode,
                                                                                       jcCarton.Barcode,
                                                                                       scPcsConnection,
                                                                                       stPcsTransaction)

        If tTransaction IsNot Nothing Then

            Dim taTransactionAdditional = Await DbPcsTransactionAdditional.LoadByTransactionIDAsync(tTransaction.fldTransactionID,
                                                                                                    scPcsConnection,
                                                                                                    stPcsTransaction)

            Return New CartonTransactionDetails(jcCarton, tTransaction, taTransactionAdditional, ppPcsProduct, spSmsProduct)

        Else

            Return Nothing

        End If

    End Function

    ''' <summary>
    ''' Groups the cartons by sales order line number and pairs each with its PCS product and SMS
    ''' product. Cartons are silently dropped when they have no sale line, an unknown product, a
    ''' GTIN that is missing, shorter than 14 characters or not all digits, or no matching PCS or
    ''' SMS product. Their lines then simply get no transactions, whereas ImportOrderAsync returns a
    ''' failure for the same GTIN problems.
    ''' </summary>
    Private Function GetSaleLineCartonProductLookup(tdTaskData As TaskData,
                                                    lProducts As Lookup(Of String, JDProduct),
                                                    lstCartons As List(Of JDCarton)) As Lookup(Of Integer, (JDCarton, DbPcsProduct, DbSmsProduct))

        Dim lstResult As New List(Of (JDCarton, DbPcsProduct, DbSmsProduct))
        For Each jcCarton In lstCartons

            If jcCarton.SalesOrderLine.HasValue Then

                ' A Lookup returns an empty sequence for an unknown key, so an unknown ProductID
                ' gives Nothing here rather than throwing.
                Dim jProduct = lProducts(jcCarton.ProductID).FirstOrDefault

                If jProduct IsNot Nothing AndAlso jProduct.GTIN IsNot Nothing AndAlso jProduct.GTIN.Length >= 14 AndAlso AreAllCharsDigits(jProduct.GTIN) Then

                    ' Skips the first character and keeps the next twelve. For GTIN
                    ' "10012345678902" that is "001234567890", which CLng turns into barcode
                    ' 1234567890. ImportOrderAsync uses the same mapping.
                    Dim pcsProduct = tdTaskData.PcsProductLookup.ProductByBarcode(CLng(jProduct.GTIN.Substring(1, 12))).FirstOrDefault
                    If pcsProduct IsNot Nothing Then

                        ' The SMS product is matched through a PLU equal to the PCS product code.
                        Dim smsProduct = tdTaskData.SmsProductsByPLU(pcsProduct.fldProductCode).FirstOrDefault
                        If smsProduct IsNot Nothing Then

                            lstResult.Add((jcCarton, pcsProduct, smsProduct))

                        End If

                    End If

                End If

            End If

        Next

        ' Keyed by the carton's SalesOrderLine. ImportOrderAsync reads it with each order line's
        ' OrderLineNo.
        Return lstResult.ToLookup(Function(x) x.Item1.SalesOrderLine.Value)

    End Function

    ''' <summary>
    ''' Builds an order item note: the template with use-by week and kill month summaries, followed
    ''' by the PCS transaction IDs. Example: " SERIAL NO: 101, 102" is appended after the resolved
    ''' template.
    ''' </summary>
    Private Function GetSaleLineNotes(strNotesTemplate As String,
                                      lstTransactions As List(Of CartonTransactionDetails)) As String

        Dim strFinal As String

        ' With no transactions the template is not used at all, and the result is only " SERIAL
        ' NO: " with nothing after it.
        If lstTransactions.Count > 0 Then

            Dim tsNotes As New TaggedString(strNotesTemplate)

            Dim dicWeeklyEntries As New Dictionary(Of Integer, UseByWeeklyEntry)
            Dim dicKillDateEntries As New Dictionary(Of Integer, KillDateMonthlyEntry)
            Dim weeklyEntry As UseByWeeklyEntry
            Dim killDateEntry As KillDateMonthlyEntry

            For Each transDets In lstTransactions

                ' A fresh entry is built per transaction only to compute its key. When that key is
                ' already stored, the stored entry replaces it, so count and weight accumulate in
                ' one bucket.
                weeklyEntry = New UseByWeeklyEntry(transDets.BestBefore)
                If dicWeeklyEntries.ContainsKey(weeklyEntry.Key) Then
                    weeklyEntry = dicWeeklyEntries(weeklyEntry.Key)
                Else
                    dicWeeklyEntries.Add(weeklyEntry.Key, weeklyEntry)
                End If
                weeklyEntry.Count += 1
                weeklyEntry.Weight += transDets.Weight

                killDateEntry = New KillDateMonthlyEntry(transDets.KillDate)
                If dicKillDateEntries.ContainsKey(killDateEntry.Key) Then
                    killDateEntry = dicKillDateEntries(killDateEntry.Key)
                Else
                    dicKillDateEntries.Add(killDateEntry.Key, killDateEntry)
                End If
                killDateEntry.Count += 1
                killDateEntry.Weight += transDets.Weight

            Next

            ' Each tag's value is the entries joined by ", ", for example "10/Y:3C12.500K,
            ' 11/Y:1C4.200K".
            tsNotes.Add("UseByWeekly", String.Join(", ", dicWeeklyEntries.Values))
            tsNotes.Add("KillDateMonthly", String.Join(", ", dicKillDateEntries.Values))

            ' ResolveTags is given the first transaction's details as the source for any other
            ' tags in the template.
            tsNotes.ResolveTags(lstTransactions(0), Nothing)
            strFinal = tsNotes.ToString

        Else

            strFinal = String.Empty

        End If

        Return strFinal & " SERIAL NO: " & String.Join(", ", lstTransactions.Select(Function(x) x.Transaction.fldTransactionID))

    End Function

    ''' <summary>
    ''' Returns Nothing when the key holds no value that Date.TryParse accepts under the current
    ''' culture. RunTaskAsync then starts 30 days back.
    ''' </summary>
    Private Function GetLastCartonDate(pcsConfig As IPluginConfigService) As Date?

        Dim dDate As Date

        If Date.TryParse(pcsConfig.SmsConfigValue(TELTABEX_LAST_SALE_DATE_CONFIG_KEY), dDate) Then

            Return dDate

        Else

            Return Nothing

        End If

    End Function

    Private Sub SetLastCartonDate(pcsConfig As IPluginConfigService, dDate As Date)

        ' The time part is dropped, so the next run queries from the start of that day and
        ' downloads that day's orders again; the existing-order check then skips them. In a .NET
        ' custom format, "/" is replaced by the current culture's date separator.
        pcsConfig.SmsConfigValue(TELTABEX_LAST_SALE_DATE_CONFIG_KEY) = dDate.Date.ToString("yyyy/MM/dd")

    End Sub

    ''' <summary>
    ''' Runs one import pass. It downloads and filters orders, syncs products when a template PLU is
    ''' set, loads lookups and cartons, imports each order in its own transactions, then stores the
    ''' new start date unless DryRun. No database connection is opened when no dispatched order was
    ''' downloaded.
    ''' </summary>
    Public Async Function RunTaskAsync(dTriggerTimestamp As DateTime, dicParameters As Dictionary(Of String, String), pspServiceProvider As IPluginServiceProvider) As Task Implements IScheduledTask2.RunTaskAsync

        _logger = pspServiceProvider.GetService(Of IPluginLoggerService)()
        _config = pspServiceProvider.GetService(Of IPluginConfigService)()
        _emailService = pspServiceProvider.GetService(Of IPluginEmailService)()

        Dim strTeltaBexHost As String = GetParamString(dicParameters, "TeltaBexHost")
        Dim intTeltaBexPort As Integer = GetParamInt(dicParameters, "TeltaBexPort")
        Dim strApiKey As String = GetParamString(dicParameters, "TeltaBexApiKey")
        Dim blnDryRun As Boolean = GetParamBool(dicParameters, "DryRun", False)

        Dim strProductSyncSource = GetParamString(dicParameters, "ProductExternalSyncSource", "TeltaBex")
        Dim strTemplatePlu = GetParamString(dicParameters, "ProductSyncTemplatePLU", Nothing)
        Dim strProductSyncEmail = GetParamString(dicParameters, "ProductSyncEmail", Nothing)
        Dim pmmProductSyncMatchMethod = GetParamEnum(Of ProductSyncMatchMethodEnum)(dicParameters, "ProductSyncMatchMethod", ProductSyncMatchMethodEnum.GTIN)
        Dim blnUpdateExternalProductIDs = GetParamBool(dicParameters, "UpdateExistingExternalProductIDs", False)

        ' Client for the TeltaBex API, used for orders, product specs and cartons.
        Dim jdApi As New TeltaBexWebService(strTeltaBexHost, intTeltaBexPort, strApiKey)

        Dim strPcsConnectionString As String
        Dim strSmsConnectionString As String

        Dim dLastCartonDate = GetLastCartonDate(_config)
        If Not dLastCartonDate.HasValue Then
            dLastCartonDate = Date.Now.Date.AddDays(-30)
        End If
        ' The query window runs from the last saved date up to tomorrow, so orders created today
        ' are included. The date to store starts at the last saved one.
        Dim dLatestCartonDate = dLastCartonDate.Value

        _logger?.LogDebug("Downloading orders data...")
        ' The upper bound is tomorrow's date, so orders created today fall inside the window.
        Dim lTeltaBexOrders = Await jdApi.QueryOrdersAsync(dLastCartonDate.Value, Date.Now.Date.AddDays(1))
        ' Keeps only orders whose status text is "Dispatched", compared case-insensitively.
        Remove(lTeltaBexOrders, Function(x) Not x.OrderStatusText.Equals("Dispatched", StringComparison.OrdinalIgnoreCase))
        ' Orders with a created time come first in ascending order, and orders without one go
        ' last; [none, t2, t1] becomes [t1, t2, none]. Because of this order, the stored date can
        ' advance over successful orders until the first failure.
        lTeltaBexOrders.Sort(Function(l, r) If(l.OrderCreatedDateTime.HasValue, If(r.OrderCreatedDateTime.HasValue, l.OrderCreatedDateTime.Value.CompareTo(r.OrderCreatedDateTime.Value), -1), If(r.OrderCreatedDateTime.HasValue, 1, 0)))
        If lTeltaBexOrders.Count > 0 Then

            With pspServiceProvider.GetService(Of IPluginDatabaseService)()
                strPcsConnectionString = .PcsConnectionString
                strSmsConnectionString = .SmsConnectionString
            End With

            ' Both connections are disposed on exit.
            Using scPcsConnection As New SqlClient.SqlConnection(strPcsConnectionString), scSmsConnection As New SqlClient.SqlConnection(strSmsConnectionString)

                Await scPcsConnection.OpenAsync
                Await scSmsConnection.OpenAsync

                Dim ix As Integer = 0
                ' The index advances only when an order is kept, because RemoveAt shifts the next
                ' order into position ix, which must be checked too.
                Do While ix < lTeltaBexOrders.Count

                    ' The same external ID and creation source that every import writes, so an
                    ' order imported by an earlier run is skipped.
                    Dim reExisting = Await DbSmsOrder.LoadByExternalOrderIDAsync(CStr(lTeltaBexOrders(ix).OrderNo.Value), ORDER_CREATED_SOURCE, scSmsConnection, Nothing)
                    If reExisting IsNot Nothing Then
                        lTeltaBexOrders.RemoveAt(ix)
                    Else
                        ix += 1
                    End If

                Loop

                ' When every downloaded order was already imported, nothing else runs and the
                ' stored date is left unchanged.
                If lTeltaBexOrders.Count > 0 Then

                    _logger?.LogInfo($"Attempting to import {lTeltaBexOrders.Count} orders")

                    '----- getting all products in TeltaBex
                    _logger?.LogDebug("Downloading product lookups from TeltaBex...")
                    ' The full product list, used both by the product sync and to resolve each
                    ' line's ProductID.
                    Dim lTeltaBexProducts = Await jdApi.QueryProdSpecsAsync(Nothing, Nothing)

                    '----- building product lookup by product ID
                    Dim lProducts = lTeltaBexProducts.ToLookup(Function(x) x.ProductID)

                    '----- getting production date range of the order lines
                    Dim dMinProductDate As Date?
                    Dim dMaxProductDate As Date?
                    ' Production dates across all remaining lines bound the carton download.
                    ' Example: lines with dates 3 to 5 and 1 to 4 give a range of 1 to 5. Lines
                    ' without a date are ignored.
                    For Each jdo In lTeltaBexOrders
                        For Each jol In jdo.Lines
                            If jol.MinProdDate.HasValue AndAlso (Not dMinProductDate.HasValue OrElse CDate(dMinProductDate) > jol.MinProdDate) Then
                                dMinProductDate = jol.MinProdDate
                            End If
                            If jol.MaxProdDate.HasValue AndAlso (Not dMaxProductDate.HasValue OrElse CDate(dMaxProductDate) < jol.MaxProdDate) Then
                                dMaxProductDate = jol.MaxProdDate
                            End If
                        Next
                    Next

                    If Not String.IsNullOrEmpty(strTemplatePlu) Then
                        _logger?.LogInfo("Checking for any new products from TeltaBex...")
                        ' The sync uses its own transaction pair and is committed before any
                        ' order, so a later order failure does not undo it. Under DryRun it is
                        ' rolled back, and the lookups loaded next then lack the synced products.
                        Using pcsTransaction = scPcsConnection.BeginTransaction, smsTransaction = scSmsConnection.BeginTransaction

                            Await New TeltaBexProductSync With {
                                .IntegrationSystemProductSource = strProductSyncSource,
                                .TemplatePlu = strTemplatePlu,
                                .Parameters = dicParameters,
                                .EmailService = _emailService,
                                .LoggingService = _logger,
                                .NotificationEmails = strProductSyncEmail,
                                .LogBadProducts = False,
                                .ProductSyncMatchMethod = pmmProductSyncMatchMethod,
                                .UpdateExistingExternalProductIDs = blnUpdateExternalProductIDs
                                }.SyncTeltaBexProductsAsync(lTeltaBexProducts, scPcsConnection, scSmsConnection, pcsTransaction, smsTransaction)

                            If blnDryRun Then
                                pcsTransaction.Rollback()
                                smsTransaction.Rollback()
                            Else
                                pcsTransaction.Commit()
                                smsTransaction.Commit()
                            End If

                        End Using
                    End If

                    _logger?.LogDebug("Loading local lookup data...")
                    ' Loaded after the sync so that committed new products are found by the
                    ' barcode and PLU lookups.
                    Dim tdTaskData = Await TaskData.LoadAsync(dicParameters, strProductSyncSource, scPcsConnection, scSmsConnection)

                    '----- getting carton lookup by serial no
                    _logger?.LogDebug($"Downloading carton lookups for dates {dMinProductDate:yyyy/MM/dd} to {dMaxProductDate:yyyy/MM/dd} from TeltaBex...")
                    ' Calls .Value on both dates, so if no line carried production dates this
                    ' throws and the run ends before any order is imported.
                    Dim lCartons = Await jdApi.QueryCartonsAsync(dMinProductDate.Value, dMaxProductDate.Value, Nothing, Nothing, TeltaBexWebService.Owned.Any)

                    ' Only cartons already assigned to a sale line can belong to an order.
                    Dim lSaleLineCartonProductLookup = GetSaleLineCartonProductLookup(tdTaskData, lProducts, lCartons.Where(Function(c) c.SalesOrderLine.HasValue).ToList)

                    Dim intImportCount As Integer = 0
                    Dim intUpdateCount As Integer = 0
                    Dim intFailedCount As Integer = 0

                    For Each jo In lTeltaBexOrders

                        Try
                            _logger?.LogDebug($"Importing TeltaBex order number {jo.OrderNo}")
                            ' Each order gets its own transaction pair, so a failed order leaves
                            ' the earlier ones committed. If an exception escapes, the Using
                            ' disposes the uncommitted transactions, and disposing an uncommitted
                            ' SqlTransaction rolls it back.
                            Using pcsTransaction = scPcsConnection.BeginTransaction, smsTransaction = scSmsConnection.BeginTransaction
                                Dim reImportResult = Await ImportOrderAsync(jo, lProducts, lSaleLineCartonProductLookup, tdTaskData, scPcsConnection, pcsTransaction, scSmsConnection, smsTransaction)
                                If reImportResult.Success Then
                                    If reImportResult.Created Then
                                        intImportCount += 1
                                    Else
                                        intUpdateCount += 1
                                    End If
                                    ' Under DryRun the order still counts as imported, but every
                                    ' change, including product reactivations, is discarded.
                                    If blnDryRun Then
                                        pcsTransaction.Rollback()
                                        smsTransaction.Rollback()
                                    Else
                                        pcsTransaction.Commit()
                                        smsTransaction.Commit()
                                    End If
                                    ' Only orders that imported successfully before any order of
                                    ' this run failed push the date forward, so the stored date
                                    ' never passes a failed order and the next run tries it again.
                                    If intFailedCount = 0 AndAlso jo.OrderCreatedDateTime.HasValue AndAlso jo.OrderCreatedDateTime.Value > dLatestCartonDate Then
                                        dLatestCartonDate = jo.OrderCreatedDateTime.Value
                                    End If
                                Else
                                    intFailedCount += 1
                                    ' The rollback also undoes any product reactivations saved
                                    ' earlier for this order.
                                    pcsTransaction.Rollback()
                                    smsTransaction.Rollback()
                                    _logger?.LogWarning($"Failed to import TeltaBex order number {jo.OrderNo}: {reImportResult.ErrorMessage}")
                                End If
                            End Using
                        Catch Ex As Exception
                            ' Counted as a failure like a failed result, which also stops later
                            ' orders from advancing the stored date.
                            intFailedCount += 1
                            _logger?.LogError($"An error ocurred importing TeltaBex order number {jo.OrderNo}.", Ex)
                        End Try

                    Next

                    scSmsConnection.Close()
                    scPcsConnection.Close()

                    If intImportCount > 0 OrElse intUpdateCount > 0 OrElse intFailedCount > 0 Then
                        _logger?.LogInfo($"Imported TeltaBex orders: {intImportCount} new, {intUpdateCount} updated, {intFailedCount} failed")
                        If Not blnDryRun Then
                            ' If no order advanced it, dLatestCartonDate still equals the date
                            ' read at the start, with its time dropped on saving.
                            SetLastCartonDate(_config, dLatestCartonDate)
                        Else
                            _logger?.LogInfo($"All imports discarded due to dry run settings")
                        End If
                    End If

                End If

            End Using

        End If

    End Function

    ''' <summary>
    ''' Builds and imports one SMS order from a TeltaBex order and marks its cartons' transactions
    ''' sold. Returns a failure result, without throwing, for data problems on any line.
    ''' </summary>
    Private Async Function ImportOrderAsync(jdOrder As JDOrder,
                                            products As Lookup(Of String, JDProduct),
                                            saleLineCartonProductLookup As Lookup(Of Integer, (JDCarton, DbPcsProduct, DbSmsProduct)),
                                            taskData As TaskData,
                                            pcsConn As SqlClient.SqlConnection,
                                            pcsTrans As SqlClient.SqlTransaction,
                                            smsConn As SqlClient.SqlConnection,
                                            smsTrans As SqlClient.SqlTransaction) As Task(Of ImportResult)

        Dim pProduct As DbPcsProduct                            'NB we may actually need to add other products here
        Dim ppaPcsProductAdditional As DbPcsProductAdditional   'NB we may actually need to add other products here
        Dim pSmsProduct As DbSmsProduct
        ' Keyed by the SMS product object taken from the shared PLU lookup. Several TeltaBex lines
        ' that map to the same PLU therefore merge into one order item.
        Dim dicOrderItems As New Dictionary(Of DbSmsProduct, AggregatedOrderLine)
        Dim jp As JDProduct
        Dim aolOrderLine As AggregatedOrderLine
        ' Reused for every line. AddLine copies its contents, so clearing it does not affect lines
        ' already merged.
        Dim lstOrderLineTransDets As New List(Of CartonTransactionDetails)
        Dim transDets As CartonTransactionDetails
        ' Collects the carton transactions of all items so they can be marked sold once SMS
        ' returns the order ID.
        Dim newTransactions As New List(Of DbPcsTransaction)

        For Each jol In jdOrder.Lines

            ' Any line failing a check returns a failure for the whole order; the caller then
            ' rolls back both transactions.
            jp = products(jol.ProductID).FirstOrDefault
            If jp Is Nothing Then
                Return New ImportResult($"TeltaBex product ID ""{jol.ProductID}"" was not found in the TeltaBex product download")
            ElseIf jp.GTIN Is Nothing Then
                Return New ImportResult($"TeltaBex product ID ""{jol.ProductID}"" is bad because GTIN value is null")
            ElseIf jp.GTIN.Length = 0 Then
                Return New ImportResult($"TeltaBex product ID ""{jol.ProductID}"" is bad because GTIN value is empty")
            ElseIf jp.GTIN.Length < 14 Then
                Return New ImportResult($"TeltaBex product ID ""{jol.ProductID}"" is bad because GTIN value is < 14 characters")
            ElseIf Not AreAllCharsDigits(jp.GTIN) Then
                Return New ImportResult($"TeltaBex product ID ""{jol.ProductID}"" is bad because GTIN value has non-numeric characters")
            End If

            ' The same GTIN-to-barcode mapping as in GetSaleLineCartonProductLookup.
            pProduct = taskData.PcsProductLookup.ProductByBarcode(CLng(jp.GTIN.Substring(1, 12))).FirstOrDefault
            If pProduct Is Nothing Then
                Return New ImportResult($"PCS product barcode ""{jp.GTIN.Substring(1, 12)}"" was not found on this server")
            End If

            ' Saved in the order's PCS transaction, so the reactivation only persists when the
            ' order itself commits.
            If Not pProduct.fldProductActive Then
                _logger?.LogWarning($"PCS product PLU ""{pProduct.fldProductCode}"" found in JD order, but is inactive; reactivating product")
                pProduct.fldProductActive = True
                Await pProduct.SaveAsync(pcsConn, pcsTrans)
            End If

            ppaPcsProductAdditional = taskData.PcsProductLookup.ProductAdditionalByCode(pProduct.fldProductCode).FirstOrDefault

            ' The SMS product is matched by a PLU equal to the PCS product code; an inactive one
            ' is reactivated inside the SMS transaction.
            pSmsProduct = taskData.SmsProductsByPLU(pProduct.fldProductCode).FirstOrDefault
            If pSmsProduct Is Nothing Then
                Return New ImportResult($"SMS product code ""{pProduct.fldProductCode}"" was not found on this server")
            ElseIf pSmsProduct.ProductInactive Then
                _logger?.LogWarning($"SMS product code ""{pSmsProduct.ProductPLUCode}"" found in JD order, but is inactive; reactivating product")
                pSmsProduct.ProductInactive = False
                Await pSmsProduct.SaveAsync(smsConn, smsTrans)
            End If

            ' Lines whose PLU leads to the same SMS product object reuse its entry, which adds
            ' their quantities together.
            If dicOrderItems.ContainsKey(pSmsProduct) Then
                aolOrderLine = dicOrderItems(pSmsProduct)
            Else
                aolOrderLine = New AggregatedOrderLine(jp, pProduct, ppaPcsProductAdditional, pSmsProduct)
                dicOrderItems.Add(pSmsProduct, aolOrderLine)
            End If

            lstOrderLineTransDets.Clear()

            ' A line number with no cartons yields an empty sequence, leaving the line with no
            ' transactions. Cartons without a PCS transaction are skipped.
            For Each sl In saleLineCartonProductLookup(jol.OrderLineNo.Value)

                transDets = Await FindTransactionAsync(sl.Item1, sl.Item2, sl.Item3, pcsConn, pcsTrans)
                If transDets IsNot Nothing Then
                    lstOrderLineTransDets.Add(transDets)
                End If

            Next

            aolOrderLine.AddLine(jol, lstOrderLineTransDets)

        Next

        Dim soOrder As New Valtatia.SMSOrders.Data.SMSOrder
        soOrder.EmployeeID = taskData.SmsEmployee.EmployeeID
        soOrder.CustomerID = taskData.SmsCompany.CompanyID
        soOrder.SalesRepID = taskData.SmsSalesRep.EmployeeID
        ' Both the order date and the despatch date use the TeltaBex creation time, or today's
        ' date when that time is missing.
        soOrder.OrderDate = If(jdOrder.OrderCreatedDateTime, Date.Now.Date)
        ' Coalesce is given BuyerReference, then OrderName, then an empty string.
        soOrder.OrderNumber = Coalesce(jdOrder.BuyerReference, jdOrder.OrderName, String.Empty)
        soOrder.OrderNote = taskData.OrderNoteSuccess
        soOrder.DespatchDate = If(jdOrder.OrderCreatedDateTime, Date.Now.Date)
        soOrder.DeliveryInstructions = String.Empty
        soOrder.OrderSource = taskData.OrderSource
        soOrder.OrderCreationSource = ORDER_CREATED_SOURCE
        soOrder.Active = False 'set once pallet data is invoiced
        ' With no OrderLocation parameter the order gets no location.
        soOrder.OrderLocationID = taskData.SmsOrderLocation?.OrdersLocationID
        soOrder.IsPickup = False
        ' The same text the duplicate check in RunTaskAsync searches for.
        soOrder.ExternalOrderID = CStr(jdOrder.OrderNo.Value)

        ' Applied after the defaults above, so an O. parameter can replace any of them.
        ModelHandling.ApplyOverrides("O.", soOrder, taskData.Params)

        For Each aol In dicOrderItems.Values

            Dim soiOrderItem As New Valtatia.SMSOrders.Data.SMSOrderItem With {
                .ProductID = aol.SmsProduct.ProductID,
                .ItemType = aol.SmsProduct.ProductTypeOrder,
                .HasBeenPicked = True
                }

            soiOrderItem.ExternalOrderLineID = String.Join(",", aol.TeltaBexLines.Select(Function(x) x.OrderLineNo))
            soiOrderItem.Qty = aol.OrderQuantity
            soiOrderItem.PickedCount = aol.PickedCount
            soiOrderItem.PickedWeight = aol.PickedWeight
            ' Quantity and picked figures are already summed, and the note summarises every carton
            ' of the merged lines.
            soiOrderItem.ItemNotes = GetSaleLineNotes(taskData.OrderLineNote, aol.Transactions)

            ' OI. overrides run per item, after its computed values are set.
            ModelHandling.ApplyOverrides("OI.", soiOrderItem, taskData.Params)
            soOrder.OrderItems.Add(soiOrderItem)

            newTransactions.AddRange(aol.Transactions.Select(Function(x) x.Transaction))

        Next

        ' The import receives both connections and transactions, so the caller's commit or
        ' rollback covers it too.
        Dim intSMSOrderID As Integer = SMSImport.Import(smsConn, smsTrans, pcsConn, pcsTrans, soOrder)
        _logger?.LogInfo($"Imported TeltaBex order no {jdOrder.OrderNo} as SMS OrderID {intSMSOrderID}")

        ' Every carton transaction found for this order is tied to the new SMS order ID and
        ' flagged as sold.
        For Each nt In newTransactions
            nt.fldTransactionOrderID = intSMSOrderID
            nt.fldTransactionSold = True
        Next

        ' Saved within the PCS transaction, which the caller commits, or rolls back under DryRun.
        DbPcsTransaction.Save(newTransactions, pcsConn, pcsTrans)

        Return New ImportResult(True)

    End Function

End Class
