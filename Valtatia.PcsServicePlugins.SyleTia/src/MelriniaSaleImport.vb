' Imports sale pallet data from Melrinia-format XML files into the PCS and SMS databases as a
' scheduled task, or moves the cartons to a new location when a file's TransferLocation matches
' the configured override. RunTaskAsync loads shared settings once into TaskData, then handles
' each file inside its own PCS and SMS transactions. ImportablePallet and ImportablePalletCarton
' match each carton serial to PCS transaction and product rows, and log and skip any that fail.
' For a sale, the code writes PCS pallets and pallet details, groups cartons by SMS product into
' ImportableOrderItem lines of one SMS order, and marks the transactions sold. Files then move to
' the completed or failed folder.
Imports System.Data.SqlClient
Imports System.ComponentModel
Imports System.Globalization
Imports Newtonsoft.Json
Imports Valtatia.PcsServicePlugins
Imports Valtatia.SMSOrders
Imports Valtatia.SMSOrders.Data
Imports PlantControlSystem.Service.DataContracts
Imports PlantControlSystem.Service.DataContracts.EnumsAndConstants
Imports System.Threading.Tasks
Imports System.IO

''' <summary>
''' The dotted override parameters described here are applied in ProcessSaleAsync through
''' ModelHandling.ApplyOverrides. Each one runs after the code has filled in its own values for that
''' object, so an override replaces the computed value. Transfers never apply these overrides.
''' </summary>
<ScheduledTask2Attribute("Import Melrinia EDI XML Sales", "Imports sale (""Pallet Data"") data from Melrinia-formatted XML files." & vbCrLf &
                                                                               vbCrLf &
                                                                               "Overrides:" & vbCrLf &
                                                                               "  Any field in Pallet, PalletDetails, Order and OrderDetails can be overridden by specifying a dotted parameter (case sensitive). Eg:" & vbCrLf &
                                                                               "  P.<field>=<value> - Overrides a field in the created PCS pallet." & vbCrLf &
                                                                               "  PD.<field>=<value> - Overrides a field in the created PCS pallet detail." & vbCrLf &
                                                                               "  O.<field>=<value> - Overrides a field in the created SMSOrder object. This refers to the fields in Valtatia.SMSImport.Data.SMSOrder, not the SMS Orders table." & vbCrLf &
                                                                               "  OI.<field>=<value> - Overrides a field in the created SMSOrderItem object. This refers to the fields in Valtatia.SMSImport.Data.SMSOrderItem, not the SMS Orders table.", True)>
<ScheduledTask2ParamAttribute("Task Parameters", "PickUpPath", GetType(String), True, "The path to look in for XML files to import.")>
<ScheduledTask2ParamAttribute("Task Parameters", "PickUpPattern", GetType(String), True, "The file pattern to select files for import (E.g. ""Export*.xml""). Specify multiple patterns by separating with a pipe character (""|"").")>
<ScheduledTask2ParamAttribute("Task Parameters", "CompletedPath", GetType(String), True, "The path to move files to that have imported successfully.")>
<ScheduledTask2ParamAttribute("Task Parameters", "FailedPath", GetType(String), True, "The path to move files to that failed to import. Error will be saved in a .txt file next to the moved .xml file.")>
<ScheduledTask2ParamAttribute("Task Parameters", "DryRun", GetType(Boolean), False, "When True, the process will run but no changes will be saved and no files will be moved. Defaults to False.")>
<ScheduledTask2ParamAttribute("Import Parameters", "OperatorCode", GetType(Short), True, "The OperatorCode to use when creating pallets.")>
<ScheduledTask2ParamAttribute("Import Parameters", "SearchMethod", GetType(ProductSearchMethodEnum), False, "How to find the product in PCS. Must be a value of Code, CustCode, Barcode, AdditionalBarcodes, AllCodes, AllBarcodes or All. Defaults to All.")>
<ScheduledTask2ParamAttribute("Import Parameters", "DefaultBBO", GetType(Integer), False, "The default BestBeforeOffset to use when a configured BBO value cannot be found for the product/package. Defaults to 60 days.")>
<ScheduledTask2ParamAttribute("Import Parameters", "PalletLocation", GetType(String), False, "The PalletLocation description to use when creating pallets. Defaults to ""Sold"".")>
<ScheduledTask2ParamAttribute("Import Parameters", "PalletNote", GetType(String), False, "The note to set on the Pallet entry. Defaults to ""Imported"".")>
<ScheduledTask2ParamAttribute("Import Parameters", "PalletDetailsNote", GetType(String), False, "The note to set on the PalletDetails entry. Defaults to ""Imported"".")>
<ScheduledTask2ParamAttribute("Import Parameters", "EmployeeCode", GetType(Integer), True, "The SMS EmployeeCode to use for the employee when creating orders.")>
<ScheduledTask2ParamAttribute("Import Parameters", "CompanyCode", GetType(String), True, "The SMS CompanyCode to use when creating orders. Orders will be created under this company.")>
<ScheduledTask2ParamAttribute("Import Parameters", "SalesRepCode", GetType(Integer), True, "The SMS EmployeeCode to use for the sales rep when creating orders.")>
<ScheduledTask2ParamAttribute("Import Parameters", "OrderLocation", GetType(String), False, "The SMS OrderLocation description to use when creating orders. Defaults to null.")>
<ScheduledTask2ParamAttribute("Import Parameters", "OrderSource", GetType(String), False, "The OrderSource value to use when creating orders. Defaults to ""SyleTia"".")>
<ScheduledTask2ParamAttribute("Import Parameters", "OrderNoteSuccess", GetType(String), False, "The note to add on the created order when all items imported successfully. Defaults to ""Imported.""")>
<ScheduledTask2ParamAttribute("Import Parameters", "OrderLineNote", GetType(String), False, "The note to add on the created order line. Defaults to ""Imported.""")>
<ScheduledTask2ParamAttribute("Transfer Parameters", "TransferLocationOverride", GetType(String), False, "The XML ""TransferLocation"" value to search for when determining if a sale is actually a transfer. If not set, transfers are disabled.")>
<ScheduledTask2ParamAttribute("Transfer Parameters", "TransferLocationIDOverride", GetType(Integer), False, "The LocationID to use when importing a transfer. See parameter TransferLocationOverride. If not set, transfers are disabled.")>
Public Class MelriniaSaleImport
    Implements IScheduledTask2

    ''' <summary>
    ''' Both services are fetched from the service provider at the start of each RunTaskAsync call.
    ''' Every log call goes through ?., so a run without a logger still proceeds, just without
    ''' logging.
    ''' </summary>
    Dim _logger As IPluginLoggerService
    ''' <summary>
    ''' Used here only to read the PCS and SMS connection strings.
    ''' </summary>
    Dim _databaseService As IPluginDatabaseService

    ''' <summary>
    ''' One SMS order line, built from all sale cartons that share an SMS ProductID. The first
    ''' carton comes in through the constructor and later ones through AddCarton. Transactions and
    ''' pallet details are kept once each, by transaction ID and pallet ID, while every carton is
    ''' kept for the note totals.
    ''' </summary>
    Private Class ImportableOrderItem
        Public ReadOnly SMSOrderItem As New SMSOrderItem
        Public ReadOnly Transactions As New List(Of DbPcsTransaction)
        Public ReadOnly PalletDetails As New List(Of DbPcsPalletDetails)  ' List of unique PalletDetailss
        Private ReadOnly m_lstTransactionIDs As New List(Of Long)    ' List of all TransactionIDs
        Private ReadOnly m_lstPalletIDs As New List(Of Long)         ' List of all PalletIDs
        Private ReadOnly m_strNotesTemplate As String                'Template for OrderLine notes
        Private ReadOnly m_lstCartons As New List(Of ImportablePalletCarton)

        ''' <summary>
        ''' The carton's PcsPalletDetails must already be set by ToPcsPalletDetails, because its
        ''' pallet ID is read here. ProcessSaleAsync builds all pallet details before grouping
        ''' cartons for this reason.
        ''' </summary>
        Public Sub New(ipcCarton As ImportablePalletCarton, tdTaskData As TaskData)
            m_strNotesTemplate = tdTaskData.OrderLineNote
            ' Create SMSOrderItem
            SMSOrderItem.ProductID = ipcCarton.SmsProduct.ProductID
            SMSOrderItem.ItemType = ipcCarton.SmsProduct.ProductTypeOrder       ' Save ProductTypeOrder here to catch product type overrides.
            SMSOrderItem.Qty = If(ipcCarton.SmsProduct.ProductWeightBased, ipcCarton.Weight, 1D)
            SMSOrderItem.HasBeenPicked = True
            ' Both branches count the carton as one unit, and only weight-based products carry a
            ' picked weight. For example, a 12.5 kg weight-based carton gives Qty 1, PickedCount 1
            ' and PickedWeight 12.5, while a count-based one gives PickedWeight 0.
            If ipcCarton.SmsProduct.ProductWeightBased Then
                SMSOrderItem.Qty = 1
                SMSOrderItem.PickedCount = 1
                SMSOrderItem.PickedWeight = ipcCarton.Weight
            Else
                SMSOrderItem.Qty = 1
                SMSOrderItem.PickedCount = 1
                SMSOrderItem.PickedWeight = 0
            End If

            ' Add transaction/details
            Transactions.Add(ipcCarton.Transaction)
            m_lstTransactionIDs.Add(ipcCarton.Transaction.fldTransactionID)
            If Not m_lstPalletIDs.Contains(ipcCarton.PcsPalletDetails.fldPalletID) Then
                PalletDetails.Add(ipcCarton.PcsPalletDetails)
                m_lstPalletIDs.Add(ipcCarton.PcsPalletDetails.fldPalletID)
            End If

            ' Add cartons to list
            m_lstCartons.Add(ipcCarton)
        End Sub

        ''' <summary>
        ''' Adds one more carton of the same SMS product to the line. Qty and PickedCount rise by
        ''' one per carton, and for weight-based products PickedWeight rises by the carton weight.
        ''' Cartons of 12.5 and 10.0 kg therefore end at Qty 2 and PickedWeight 22.5.
        ''' </summary>
        Public Sub AddCarton(ipcCarton As ImportablePalletCarton)
            ' Update SMSOrderItem
            If ipcCarton.SmsProduct.ProductWeightBased Then
                SMSOrderItem.Qty += 1
                SMSOrderItem.PickedCount += 1
                SMSOrderItem.PickedWeight += ipcCarton.Weight
            Else
                SMSOrderItem.Qty += 1
                SMSOrderItem.PickedCount += 1
                SMSOrderItem.PickedWeight += 0
            End If

            ' Add transaction/details
            If Not m_lstTransactionIDs.Contains(ipcCarton.Transaction.fldTransactionID) Then
                Transactions.Add(ipcCarton.Transaction)
                m_lstTransactionIDs.Add(ipcCarton.Transaction.fldTransactionID)
            End If
            ' Many cartons share a pallet. Only the first detail record per pallet is kept, and
            ' the PALLET ID list in the notes reports these.
            If Not m_lstPalletIDs.Contains(ipcCarton.PcsPalletDetails.fldPalletID) Then
                PalletDetails.Add(ipcCarton.PcsPalletDetails)
                m_lstPalletIDs.Add(ipcCarton.PcsPalletDetails.fldPalletID)
            End If

            ' Add carton to list
            m_lstCartons.Add(ipcCarton)
        End Sub

        ''' <summary>
        ''' Builds the order line note by filling the OrderLineNote template. The UseByWeekly and
        ''' KillDateMonthly tags get per-period carton counts and weights, other tags are resolved
        ''' from the first carton, and a serial and pallet ID list is appended. For example,
        ''' transactions 101 and 102 on pallet 7 append " SERIAL NO: 101, 102 PALLET ID: 7".
        ''' </summary>
        Public Function GetLineNotes() As String
            Dim lineNotes As String

            If m_lstCartons.Count > 0 Then
                Dim tsNotes As New TaggedString(m_strNotesTemplate)
                Dim dicUseByWeekly As New Dictionary(Of Integer, UseByWeeklyEntry)
                Dim dicKillDateMonthly As New Dictionary(Of Integer, KillDateMonthlyEntry)

                ' Calculate useby weekly counts/weights
                For Each ipc As ImportablePalletCarton In m_lstCartons
                    Dim ubwEntry As New UseByWeeklyEntry(ipc.BestBefore)

                    ' Entries are reference objects. When the key exists, the stored entry is
                    ' fetched and the increments below update it in place; a new entry is stored
                    ' first and then counted the same way.
                    If dicUseByWeekly.ContainsKey(ubwEntry.Key) Then
                        ubwEntry = dicUseByWeekly(ubwEntry.Key)
                    Else
                        dicUseByWeekly.Add(ubwEntry.Key, ubwEntry)
                    End If

                    ubwEntry.Count += 1
                    ubwEntry.Weight += ipc.Weight
                Next
                ' Each entry prints as week/year:countCweightK. For example, three cartons
                ' totalling 30.5 kg in week 10 of 2024 give "10/2024:3C30.500K", and entries are
                ' joined with ", ".
                tsNotes.Add("UseByWeekly", String.Join(", ", dicUseByWeekly.Values))

                ' Calculate killdate monthly counts/weights
                For Each ipc As ImportablePalletCarton In m_lstCartons
                    ' Cartons without a kill date are left out of the monthly totals, so these
                    ' counts can add up to fewer than the line's cartons. If no carton has a kill
                    ' date, the tag gets an empty string.
                    If ipc.KillDate.HasValue Then
                        Dim kdmEntry As New KillDateMonthlyEntry(ipc.KillDate.Value)

                        If dicKillDateMonthly.ContainsKey(kdmEntry.Key) Then
                            kdmEntry = dicKillDateMonthly(kdmEntry.Key)
                        Else
                            dicKillDateMonthly.Add(kdmEntry.Key, kdmEntry)
                        End If

                        kdmEntry.Count += 1
                        kdmEntry.Weight += ipc.Weight
                    End If
                Next
                tsNotes.Add("KillDateMonthly", String.Join(", ", dicKillDateMonthly.Values))

                'Process master tags (assume all cartons have the same master tag values)
                tsNotes.ResolveTags(m_lstCartons(0), Nothing)

                'Build final line notes:
                lineNotes = tsNotes.ToString()
            Else
                ' The constructor always adds a carton, so this branch is not reached through it.
                ' With no cartons, the result would be just the appended text, beginning with its
                ' leading space.
                lineNotes = String.Empty
            End If

            ' Appended after the template, so it is present whatever the template holds. Both
            ' lists come from the de-duplicated ID lists, in the order the IDs were first seen.
            lineNotes &= " SERIAL NO: " & String.Join(", ", m_lstTransactionIDs) & " PALLET ID: " & String.Join(", ", m_lstPalletIDs)

            Return lineNotes
        End Function

        ''' <summary>
        ''' Counts and weighs the cartons of one order line that fall in the same calendar week of
        ''' their best-before date.
        ''' </summary>
        Private Class UseByWeeklyEntry
            Public ReadOnly Property Key As Integer
            Public ReadOnly Property UseByWeek As Integer
            Public ReadOnly Property UseByYear As Integer

            Public Property Count As Integer
            Public Property Weight As Decimal

            Public Sub New(dUseBy As DateTime)
                ' With CalendarWeekRule.FirstDay and Sunday, week 1 is the week containing January
                ' 1, and each Sunday starts a new week.
                _UseByWeek = CultureInfo.InvariantCulture.Calendar.GetWeekOfYear(dUseBy, CalendarWeekRule.FirstDay, DayOfWeek.Sunday)
                _UseByYear = dUseBy.Year
                ' Year times 54 plus week gives one integer key per year/week pair; for example,
                ' week 10 of 2024 gives 2024 × 54 + 10 = 109306. Week numbers from this rule stay
                ' between 1 and 54, so keys from consecutive years never collide.
                _Key = UseByYear * 54 + UseByWeek
            End Sub

            Public Overrides Function ToString() As String
                Return String.Format("{0}/{1}:{2}C{3:0.000}K", UseByWeek, UseByYear, Count, Weight)
            End Function
        End Class

        ''' <summary>
        ''' The same grouping as UseByWeeklyEntry, but by calendar month of the kill date. The
        ''' properties named UseBy hold kill-date values.
        ''' </summary>
        Private Class KillDateMonthlyEntry
            Public ReadOnly Property Key As Integer
            Public ReadOnly Property UseByMonth As Integer
            Public ReadOnly Property UseByYear As Integer

            Public Property Count As Integer
            Public Property Weight As Decimal

            Public Sub New(dKillDate As DateTime)
                _UseByMonth = dKillDate.Month
                _UseByYear = dKillDate.Year
                ' Year times 12 plus month; for example, March 2024 gives 2024 × 12 + 3 = 24291.
                ' Months run from 1 to 12, so keys from consecutive years stay apart.
                _Key = UseByYear * 12 + UseByMonth
            End Sub

            Public Overrides Function ToString() As String
                Return String.Format("{0}/{1}:{2}C{3:0.000}K", UseByMonth, UseByYear, Count, Weight)
            End Function
        End Class
    End Class

    ''' <summary>
    ''' One pallet from the XML, holding the cartons that could be matched in PCS. Instances come
    ''' only from LoadAsync, and ToPcsPallet later turns one into a new PCS pallet row, which it
    ''' keeps in PcsPallet.
    ''' </summary>
    Private Class ImportablePallet
        Public ReadOnly Property PalletNumber As String
        Public ReadOnly Property PalletCartons As New List(Of ImportablePalletCarton)

        Public Property PcsPallet As DbPcsPallet

        Private Sub New(sspPallet As MelriniaSalePallet)
            _PalletNumber = sspPallet.PalletNumber
        End Sub

        ''' <summary>
        ''' Totals come from the matched cartons. Quantity is the carton count, weight is the sum of
        ''' net weights, used-by is the earliest carton best-before, and pack-on is the earliest
        ''' transaction time; for example, cartons of 10.0 and 12.5 kg give quantity 2 and weight
        ''' 22.5. Min would throw on an empty list, so LoadListAsync drops pallets with no cartons.
        ''' </summary>
        Public Function ToPcsPallet(shtOperatorCode As Short, lngPalletLocationID As Long, strNote As String, dDate As DateTime) As DbPcsPallet
            Dim pp As New DbPcsPallet

            pp.fldPalletQuantity = New Decimal(PalletCartons.Count)
            pp.fldPalletWeight = PalletCartons.Sum(Function(ipc) ipc.Weight)
            pp.fldPalletState = False
            pp.fldPalletDateTime = dDate
            pp.fldOperatorCode = shtOperatorCode
            pp.fldPalletBatchNo = Nothing
            pp.fldPalletUsedBy = PalletCartons.Min(Function(ipc) ipc.BestBefore)
            pp.fldPalletBayCode = String.Empty
            pp.fldPalletLocationID = lngPalletLocationID
            pp.fldPalletNote = strNote
            pp.fldPalletCompleted = True
            pp.PalletTotalQty = PalletCartons.Count
            pp.PalletTotalWgt = PalletCartons.Sum(Function(ipc) ipc.Weight)
            pp.BrandID = Nothing
            pp.PalletIsStocktake = True
            pp.PalletPackOnDate = PalletCartons.Min(Function(ipc) ipc.Transaction.fldTransactionDateTime)

            Me.PcsPallet = pp

            Return pp
        End Function

        ''' <summary>
        ''' Result of loading a whole sale: the pallets that kept at least one carton, and the total
        ''' of cartons skipped across all pallets.
        ''' </summary>
        Public Class LoadResult
            Public ReadOnly Property Pallets As List(Of ImportablePallet)
            Public ReadOnly Property NumMissingCartons As Integer

            Public Sub New(lstPallets As List(Of ImportablePallet), intNumMissingCartons As Integer)
                _Pallets = lstPallets
                _NumMissingCartons = intNumMissingCartons
            End Sub
        End Class

        ''' <summary>
        ''' Result for one XML pallet. The pallet may hold no cartons when every serial was skipped.
        ''' </summary>
        Public Class CartonsLoadResult
            Public ReadOnly Property Pallet As ImportablePallet
            Public ReadOnly Property NumMissingCartons As Integer

            Public Sub New(ipPallet As ImportablePallet, intNumMissingCartons As Integer)
                _Pallet = ipPallet
                _NumMissingCartons = intNumMissingCartons
            End Sub
        End Class

        ''' <summary>
        ''' Matches each carton serial of one XML pallet in four steps: the PCS transaction by
        ''' external serial, its TransactionAdditional row, the PCS product, and the SMS product by
        ''' the transaction's product code. The first step that finds nothing logs a message naming
        ''' the file, pallet and barcode or PLU, then counts the carton as missing and moves on, so
        ''' one bad carton does not stop the rest. All queries run inside the caller's PCS
        ''' transaction.
        ''' </summary>
        Public Shared Async Function LoadAsync(strSourceFile As String, lstErrorLog As List(Of String), sspPallet As MelriniaSalePallet, tdTaskData As TaskData, scPcsConnection As SqlConnection, Optional stPcsTransaction As SqlTransaction = Nothing) As Task(Of CartonsLoadResult)
            Dim intNumMissingCartons As Integer = 0
            Dim ipPallet As New ImportablePallet(sspPallet)

            ' Find all transactions
            For Each strSerial As String In sspPallet.CartonSerials
                Dim tTransaction As DbPcsTransaction = Await DbPcsTransaction.LoadByExternalSerialAsync(strSerial, scPcsConnection, stPcsTransaction)
                If tTransaction Is Nothing Then
                    Dim strError As String = String.Format("File ""{0}"", PalletNumber {1}, barcode ""{2}"" was not found in PCS transactions (missing carton data?)", strSourceFile, sspPallet.PalletNumber, strSerial)
                    lstErrorLog.Add(strError)
                    intNumMissingCartons += 1

                    Continue For
                End If

                Dim taTransactionAdditional As DbPcsTransactionAdditional = Await DbPcsTransactionAdditional.LoadByTransactionIDAsync(tTransaction.fldTransactionID, scPcsConnection, stPcsTransaction)
                If taTransactionAdditional Is Nothing Then
                    Dim strError As String = String.Format("File ""{0}"", PalletNumber {1}, barcode ""{2}"" was found but is missing additional data (no TransactionAdditional record)", strSourceFile, sspPallet.PalletNumber, strSerial)
                    lstErrorLog.Add(strError)
                    intNumMissingCartons += 1

                    Continue For
                End If

                ' When several PCS products share a code, only the first is used.
                Dim pProduct As DbPcsProduct = tdTaskData.PcsProductLookup.ProductByCode(tTransaction.fldProductCode).FirstOrDefault
                If pProduct Is Nothing Then
                    Dim strError As String = String.Format("File ""{0}"", PalletNumber {1}, product PLU ""{2}"" was not found in PCS product list (data mismatch)", strSourceFile, sspPallet.PalletNumber, tTransaction.fldProductCode)
                    lstErrorLog.Add(strError)
                    intNumMissingCartons += 1

                    Continue For
                End If

                ' The lookup holds only active SMS products. A Lookup returns an empty sequence
                ' for an unknown PLU, so FirstOrDefault yields Nothing instead of throwing.
                Dim pSmsProduct As DbSmsProduct = tdTaskData.SmsProductsByPLU(tTransaction.fldProductCode).FirstOrDefault
                If pSmsProduct Is Nothing Then
                    Dim strError As String = String.Format("File ""{0}"", PalletNumber {1}, product PLU ""{2}"" was not found in SMS product list (data mismatch)", strSourceFile, sspPallet.PalletNumber, tTransaction.fldProductCode)
                    lstErrorLog.Add(strError)
                    intNumMissingCartons += 1

                    Continue For
                End If

                ' Only cartons that pass all four checks reach the pallet, each as its own carton
                ' object.
                ipPallet.PalletCartons.Add(ImportablePalletCarton.Load(strSerial, tTransaction, taTransactionAdditional, pProduct, pSmsProduct, tdTaskData))
            Next

            Return New CartonsLoadResult(ipPallet, intNumMissingCartons)
        End Function

        ''' <summary>
        ''' Loads every pallet of the sale in turn and drops pallets left with no cartons, so a
        ''' Pallets.Count of 0 tells callers nothing could be imported. Skip messages for all
        ''' pallets go into the shared lstErrorLog.
        ''' </summary>
        Public Shared Async Function LoadListAsync(strSourceFile As String, lstErrorLog As List(Of String), ssSale As MelriniaSale, tdTaskData As TaskData, scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of LoadResult)
            Dim intNumMissingCartons As Integer = 0
            Dim lstPallets As New List(Of ImportablePallet)

            ' Find all transactions
            For Each sspPallet As MelriniaSalePallet In ssSale.Pallets
                Dim clrResult As CartonsLoadResult = Await LoadAsync(strSourceFile, lstErrorLog, sspPallet, tdTaskData, scConnection, stTransaction)

                ' Skipped cartons from every pallet are summed, including pallets that end up
                ' dropped; ProcessSaleAsync puts this total in the order note.
                intNumMissingCartons += clrResult.NumMissingCartons

                If clrResult.Pallet.PalletCartons.Count > 0 Then lstPallets.Add(clrResult.Pallet)
            Next

            Return New LoadResult(lstPallets, intNumMissingCartons)
        End Function
    End Class

    ''' <summary>
    ''' One matched carton, holding its PCS and SMS data plus the derived weight, best-before and
    ''' kill date. PcsPalletDetails stays Nothing until ToPcsPalletDetails runs, and
    ''' ImportableOrderItem relies on it being set.
    ''' </summary>
    Private Class ImportablePalletCarton
        Public ReadOnly Property Barcode As String
        Public ReadOnly Property Transaction As DbPcsTransaction
        Public ReadOnly Property TransactionAdditional As DbPcsTransactionAdditional
        Public ReadOnly Property PcsProduct As DbPcsProduct
        Public ReadOnly Property SmsProduct As DbSmsProduct
        Public ReadOnly Property Weight As Decimal
        Public ReadOnly Property BestBefore As DateTime
        Public ReadOnly Property KillDate As Date?

        Public Property PcsPalletDetails As DbPcsPalletDetails

        Private Sub New(strBarcode As String, tTransaction As DbPcsTransaction, taTransactionAdditional As DbPcsTransactionAdditional, pPcsProduct As DbPcsProduct, pSmsProduct As DbSmsProduct, decWeight As Decimal, dBestBefore As DateTime, dKillDate As Date?)
            _Barcode = strBarcode
            _Transaction = tTransaction
            _TransactionAdditional = taTransactionAdditional
            _PcsProduct = pPcsProduct
            _SmsProduct = pSmsProduct
            _Weight = decWeight
            _BestBefore = dBestBefore
            _KillDate = dKillDate
        End Sub

        ''' <summary>
        ''' Builds the pallet detail row that ties this carton's transaction to a saved pallet's ID,
        ''' and stores it for the later order-line grouping.
        ''' </summary>
        Public Function ToPcsPalletDetails(lngPalletID As Long, strNote As String, dDate As DateTime) As DbPcsPalletDetails
            Dim ppd As New DbPcsPalletDetails

            ppd.fldPalletID = lngPalletID
            ppd.fldTransactionID = Transaction.fldTransactionID
            ppd.fldPalletCartonSold = False
            ppd.PalletDetailDatetime = dDate
            ppd.PalletDetailNote = strNote

            Me.PcsPalletDetails = ppd

            Return ppd
        End Function

        ''' <summary>
        ''' The best-before offset comes from the product lookup, using the product code, fresh flag
        ''' and package code, and falls back to DefaultBBO when the lookup gives Nothing. The offset
        ''' is added to the transaction date with its time cut off, so a carton packed at 14:30 with
        ''' a 60-day offset gets a best-before of midnight, 60 days after its pack day. The kill
        ''' date comes from TransactionAdditional and may be Nothing.
        ''' </summary>
        Public Shared Function Load(strBarcode As String, tTransaction As DbPcsTransaction, taTransactionAdditional As DbPcsTransactionAdditional, pPcsProduct As DbPcsProduct, pSmsProduct As DbSmsProduct, tdTaskData As TaskData) As ImportablePalletCarton
            Dim intOffset As Integer = If(tdTaskData.PcsProductLookup.GetBestBeforeOffset(tTransaction.fldProductCode, tTransaction.fldTransactionFresh, tTransaction.fldPackageCode), tdTaskData.DefaultBestBeforeOffset)
            Dim dBestBefore As DateTime = tTransaction.fldTransactionDateTime.Date.AddDays(intOffset)
            Return New ImportablePalletCarton(strBarcode, tTransaction, taTransactionAdditional, pPcsProduct, pSmsProduct, tTransaction.fldTransactionNetWeight, dBestBefore, taTransactionAdditional?.TransactionKillDate)
        End Function
    End Class

    ''' <summary>
    ''' Settings and lookups shared by every file in one run, loaded once by LoadAsync before any
    ''' file is read. Params keeps the raw parameter dictionary for the dotted overrides.
    ''' </summary>
    Private Class TaskData
        Public ReadOnly Property PcsProductLookup As ProductLookups
        Public ReadOnly Property SmsProductsByPLU As Lookup(Of String, DbSmsProduct)
        Public ReadOnly Property PalletLocation As DbPcsPalletLocation
        Public ReadOnly Property SmsOrderLocation As DbSmsOrdersLocation
        Public ReadOnly Property OperatorCode As Short
        Public ReadOnly Property DefaultBestBeforeOffset As Integer
        Public ReadOnly Property SmsEmployee As DbSmsEmployee
        Public ReadOnly Property SmsCompany As DbSmsCompany
        Public ReadOnly Property SmsSalesRep As DbSmsEmployee
        Public ReadOnly Property OrderSource As String
        Public ReadOnly Property Params As Dictionary(Of String, String)
        Public ReadOnly Property PalletNote As String
        Public ReadOnly Property PalletDetailsNote As String
        Public ReadOnly Property OrderNoteSuccess As String
        Public ReadOnly Property OrderLineNote As String
        Public ReadOnly Property TransferLocationOverride As String
        Public ReadOnly Property TransferLocationIDOverride As Long?

        Private Sub New(plPcsProductLookups As ProductLookups, lSmsProductsByPLU As Lookup(Of String, DbSmsProduct), plPalletLocation As DbPcsPalletLocation, olSmsOrderLocation As DbSmsOrdersLocation, shtOperatorCode As Short, intDefaultBBO As Integer, strPalletNote As String, strPalletDetailsNote As String,
                        strOrderNoteSuccess As String, strOrderLineNote As String, eSmsEmployee As DbSmsEmployee, cSmsCompany As DbSmsCompany, eSmsSalesRep As DbSmsEmployee, strOrderSource As String,
                        strTransferLocationOverride As String, lngTransferLocationIDOverride As Long?, dicParameters As Dictionary(Of String, String))
            _PcsProductLookup = plPcsProductLookups
            _SmsProductsByPLU = lSmsProductsByPLU
            _PalletLocation = plPalletLocation
            _SmsOrderLocation = olSmsOrderLocation
            _OperatorCode = shtOperatorCode
            _DefaultBestBeforeOffset = intDefaultBBO
            _PalletNote = strPalletNote
            _PalletDetailsNote = strPalletDetailsNote
            _OrderNoteSuccess = strOrderNoteSuccess
            _OrderLineNote = strOrderLineNote
            _SmsEmployee = eSmsEmployee
            _SmsCompany = cSmsCompany
            _SmsSalesRep = eSmsSalesRep
            _OrderSource = strOrderSource
            _TransferLocationOverride = strTransferLocationOverride
            _TransferLocationIDOverride = lngTransferLocationIDOverride
            _Params = dicParameters
        End Sub

        ''' <summary>
        ''' Reads the parameters with their defaults and resolves each code to a database row. A
        ''' missing pallet location, employee, company or sales rep, or an OrderLocation that is set
        ''' but not found, throws ApplicationException. RunTaskAsync calls this before its per-file
        ''' Try, so such a failure ends the run with no file moved. ProductExternalSyncSource is
        ''' also read, defaulting to "TeltaBex", and passed to the product lookups.
        ''' </summary>
        Public Shared Async Function LoadAsync(parameters As Dictionary(Of String, String), pcsConn As SqlConnection, smsConn As SqlConnection) As Task(Of TaskData)
            Dim eSearchMethod As ProductSearchMethodEnum = GetParamEnum(Of ProductSearchMethodEnum)(parameters, "SearchMethod", ProductSearchMethodEnum.All)
            Dim strProductExternalSyncSource As String = GetParamString(parameters, "ProductExternalSyncSource", "TeltaBex")
            Dim plPcsProductLookups As ProductLookups = Await ProductLookups.LoadAsync(eSearchMethod, strProductExternalSyncSource, pcsConn, Nothing)
            Dim lstAllActiveProducts As List(Of DbSmsProduct) = Await DbSmsProduct.LoadAllActiveAsync(smsConn, Nothing)
            Dim lSmsProductsByPLU As Lookup(Of String, DbSmsProduct) = lstAllActiveProducts.ToLookup(Function(p) p.ProductPLUCode)
            Dim strPalletLocation As String = GetParamString(parameters, "PalletLocation", "Sold")
            Dim plPalletLocation As DbPcsPalletLocation = Await DbPcsPalletLocation.LoadByDescriptionActiveAsync(strPalletLocation, pcsConn, Nothing)
            If plPalletLocation Is Nothing Then Throw New ApplicationException($"PalletLocation ""{strPalletLocation}"" was not found in the PCS database")
            ' strPalletLocation is reused here for the order location description, and later for
            ' the company code.
            strPalletLocation = GetParamString(parameters, "OrderLocation", Nothing)
            Dim olSmsOrderLocation As DbSmsOrdersLocation
            ' An empty or unset OrderLocation leaves the order location as Nothing, so the sale
            ' order gets no OrderLocationID.
            If Not String.IsNullOrEmpty(strPalletLocation) Then
                olSmsOrderLocation = Await DbSmsOrdersLocation.LoadByDescriptionActiveAsync(strPalletLocation, smsConn, Nothing)
                If olSmsOrderLocation Is Nothing Then Throw New ApplicationException($"OrdersLocation ""{strPalletLocation}"" was not found in the SMS database")
            Else
                olSmsOrderLocation = Nothing
            End If
            Dim shtOperatorCode As Short = GetParamShort(parameters, "OperatorCode")
            Dim intDefaultBBO As Integer = GetParamInt(parameters, "DefaultBBO", 60)
            Dim strPalletNote As String = GetParamString(parameters, "PalletNote", "Imported")
            Dim strPalletDetailsNote As String = GetParamString(parameters, "PalletDetailsNote", "Imported")
            Dim strOrderNoteSuccess As String = GetParamString(parameters, "OrderNoteSuccess", "Imported.")
            Dim strOrderLineNote As String = GetParamString(parameters, "OrderLineNote", "Imported")
            Dim intEmployeeCode As Integer = GetParamInt(parameters, "EmployeeCode")
            Dim eSmsEmployee As DbSmsEmployee = Await DbSmsEmployee.LoadByCodeAsync(intEmployeeCode, smsConn, Nothing)
            If eSmsEmployee Is Nothing Then Throw New ApplicationException($"Employee code {intEmployeeCode} was not found in the SMS database")
            strPalletLocation = GetParamString(parameters, "CompanyCode")
            Dim cSmsCompany As DbSmsCompany = Await DbSmsCompany.LoadByCompanyCodeAsync(strPalletLocation, smsConn, Nothing)
            If cSmsCompany Is Nothing Then Throw New ApplicationException($"Company code ""{strPalletLocation}"" was not found in the SMS database")
            intEmployeeCode = GetParamInt(parameters, "SalesRepCode")
            Dim eSmsSalesRep As DbSmsEmployee = Await DbSmsEmployee.LoadByCodeAsync(intEmployeeCode, smsConn, Nothing)
            If eSmsSalesRep Is Nothing Then Throw New ApplicationException($"Sales rep code {intEmployeeCode} was not found in the SMS database")
            Dim strOrderSource As String = GetParamString(parameters, "OrderSource", "SyleTia")
            Dim strTransferLocationOverride As String = GetParamString(parameters, "TransferLocationOverride", Nothing)
            ' Stays Nothing when not given. Either this or an unset TransferLocationOverride makes
            ' ProcessImportAsync treat every file as a sale.
            Dim lngTransferLocationIDOverride As Long? = GetParamLongNull(parameters, "TransferLocationIDOverride")

            Return New TaskData(plPcsProductLookups, lSmsProductsByPLU, plPalletLocation, olSmsOrderLocation, shtOperatorCode, intDefaultBBO, strPalletNote, strPalletDetailsNote,
                                strOrderNoteSuccess, strOrderLineNote, eSmsEmployee, cSmsCompany, eSmsSalesRep, strOrderSource,
                                strTransferLocationOverride, lngTransferLocationIDOverride, parameters)
        End Function
    End Class

    ''' <summary>
    ''' Entry point called by the scheduler. Files matching any of the pipe-separated patterns are
    ''' processed one at a time, each with its own PCS and SMS transactions, so a failing file does
    ''' not undo another file's committed work. A file moves to CompletedPath on success, to
    ''' FailedPath with the error list when errors were logged, and to FailedPath with the exception
    ''' text on an exception. A dry run rolls back and leaves files in place.
    ''' </summary>
    Public Async Function RunTaskAsync(dTriggerTimestamp As Date, parameters As Dictionary(Of String, String), pspServiceProvider As IPluginServiceProvider) As Task Implements IScheduledTask2.RunTaskAsync
        _logger = pspServiceProvider.GetService(Of IPluginLoggerService)()
        _databaseService = pspServiceProvider.GetService(Of IPluginDatabaseService)()

        Dim strPickUpPath As String = GetParamString(parameters, "PickUpPath")
        Dim strPickUpPattern As String = GetParamString(parameters, "PickUpPattern")
        Dim strCompletedPath As String = GetParamString(parameters, "CompletedPath")
        Dim strFailedPath As String = GetParamString(parameters, "FailedPath")
        Dim bDryRun As Boolean = GetParamBool(parameters, "DryRun", False)
        ' For example, a PickUpPattern of "Export*.xml|Sale*.xml" searches PickUpPath for both
        ' patterns.
        Dim astrPickUpFiles As String() = GetFilesForPatterns(strPickUpPath, strPickUpPattern.Split("|"c))

        ' Don't even create connections if there are no pickup files
        If Not astrPickUpFiles.Length > 0 Then Exit Function

        Dim strPcsConnectionString As String = _databaseService.PcsConnectionString
        Dim strSmsConnectionString As String = _databaseService.SmsConnectionString

        ' Both connections stay open for every file in the run and are shared by the lookups and
        ' by each file's transactions.
        Using scPcsConnection As New SqlConnection(strPcsConnectionString),
              scSmsConnection As New SqlConnection(strSmsConnectionString)
            Await scPcsConnection.OpenAsync()
            Await scSmsConnection.OpenAsync()

            ' Loaded once per run, so product or setting changes made during the run are only seen
            ' by the next run.
            Dim tdTaskData As TaskData = Await TaskData.LoadAsync(parameters, scPcsConnection, scSmsConnection)

            For Each strSourceFile As String In astrPickUpFiles
                Dim strFilename As String = Path.GetFileName(strSourceFile)

                _logger?.LogDebug($"Importing Melrinia-format sale/transfer XML file ""{strFilename}""")

                Try
                    Dim ssSale As MelriniaSale = MelriniaSale.Deserialize(ModelHandling.LoadXml(strSourceFile))
                    ' The file's creation time becomes the order date, the despatch date and the
                    ' pallet and pallet detail timestamps.
                    Dim dOrderDate As DateTime = IO.File.GetCreationTime(strSourceFile)

                    Using stPcsTransaction As SqlTransaction = scPcsConnection.BeginTransaction(),
                          stSmsTransaction As SqlTransaction = scSmsConnection.BeginTransaction()
                        ' Both transactions are passed down, so every PCS and SMS write for this
                        ' file is committed or rolled back together below.
                        Dim lstErrorLog As List(Of String) = Await ProcessImportAsync(strFilename, ssSale, dOrderDate, tdTaskData, scPcsConnection, stPcsTransaction, scSmsConnection, stSmsTransaction)

                        If bDryRun Then
                            stSmsTransaction.Rollback()
                            stPcsTransaction.Rollback()
                        Else
                            ' Partial imports are still committed: matched cartons stay imported,
                            ' and only the file goes to FailedPath with the error list beside it.
                            stSmsTransaction.Commit()
                            stPcsTransaction.Commit()
                            If lstErrorLog.Count > 0 Then
                                MoveFileToFailed(strSourceFile, String.Join(vbCrLf, lstErrorLog), strFailedPath)
                            Else
                                MoveFileToComplete(strSourceFile, strCompletedPath)
                            End If
                        End If
                    End Using

                Catch ex As Exception
                    ' An exception before the commits leaves the Using with both transactions
                    ' uncommitted, and disposing them rolls them back. A failure while reading or
                    ' deserialising the XML lands here before any transaction exists.
                    If Not bDryRun Then MoveFileToFailed(strSourceFile, $"{ex.GetType().Name}: {ex.Message}{vbCrLf}{ex.StackTrace}", strFailedPath)
                    _logger?.LogError("Failed to import Melrinia sale/transfer data", ex)
                End Try
            Next

            scSmsConnection.Close()
            scPcsConnection.Close()
        End Using
    End Function

    ''' <summary>
    ''' A file is a transfer only when both transfer parameters are set and its TransferLocation
    ''' equals TransferLocationOverride ignoring case; for example, an override of "WAREHOUSE2"
    ''' matches "warehouse2". Every other file, including one with no TransferLocation, is processed
    ''' as a sale.
    ''' </summary>
    Private Async Function ProcessImportAsync(strSourceFile As String, ssSale As MelriniaSale, dOrderDate As DateTime, tdTaskData As TaskData, scPcsConnection As SqlConnection, stPcsTransaction As SqlTransaction,
                                              scSmsConnection As SqlConnection, stSmsTransaction As SqlTransaction) As Task(Of List(Of String))
        If Not String.IsNullOrEmpty(tdTaskData.TransferLocationOverride) AndAlso
           tdTaskData.TransferLocationIDOverride IsNot Nothing AndAlso
           Not String.IsNullOrEmpty(ssSale.TransferLocation) AndAlso
           ssSale.TransferLocation.Equals(tdTaskData.TransferLocationOverride, StringComparison.OrdinalIgnoreCase) Then
            'Process as a transfer
            Return Await ProcessTransferAsync(strSourceFile, ssSale, tdTaskData, scPcsConnection, stPcsTransaction)
        Else
            'Process as a sale
            Return Await ProcessSaleAsync(strSourceFile, ssSale, dOrderDate, tdTaskData, scPcsConnection, stPcsTransaction, scSmsConnection, stSmsTransaction)
        End If
    End Function

    ''' <summary>
    ''' Moves matched cartons to TransferLocationIDOverride by updating their TransactionAdditional
    ''' rows; no pallets or orders are created, and the SMS transaction is not used. A carton
    ''' already at the target is counted as unchanged and not saved, and a moved carton keeps its
    ''' old location in fldPreviousLocationID. This relies on ProcessImportAsync having checked that
    ''' the location ID is set.
    ''' </summary>
    Private Async Function ProcessTransferAsync(strSourceFile As String, ssSale As MelriniaSale, tdTaskData As TaskData, scPcsConnection As SqlConnection, stPcsTransaction As SqlTransaction) As Task(Of List(Of String))
        Dim lstErrorLog As New List(Of String)
        Dim lstTransactionPalletDetailsToSave As New List(Of DbPcsTransactionAdditional)
        Dim intNumCartonsUpdated As Integer = 0
        Dim intNumCartonsUnchanged As Integer = 0
        Dim lldPallets As ImportablePallet.LoadResult = Await ImportablePallet.LoadListAsync(strSourceFile, lstErrorLog, ssSale, tdTaskData, scPcsConnection, stPcsTransaction)
        If lldPallets.Pallets.Count > 0 Then
            For Each ip As ImportablePallet In lldPallets.Pallets
                For Each ipc As ImportablePalletCarton In ip.PalletCartons
                    'Check for differences
                    If ipc.TransactionAdditional.fldPalletLocationID <> tdTaskData.TransferLocationIDOverride Then
                        'Update location for carton
                        ipc.TransactionAdditional.fldPreviousLocationID = ipc.TransactionAdditional.fldPalletLocationID
                        ipc.TransactionAdditional.fldPalletLocationID = tdTaskData.TransferLocationIDOverride
                        lstTransactionPalletDetailsToSave.Add(ipc.TransactionAdditional)
                        intNumCartonsUpdated += 1
                    Else
                        'Carton is already in the correct location, do not update
                        intNumCartonsUnchanged += 1
                    End If
                Next
            Next
        End If

        'Save all updated records at once
        DbPcsTransactionAdditional.Save(lstTransactionPalletDetailsToSave, scPcsConnection, stPcsTransaction)

        'Logging
        If lstErrorLog.Count = 0 Then
            _logger?.LogInfo($"Successfully imported Melrinia transfer data: ""{strSourceFile}"". {intNumCartonsUpdated} cartons updated, {intNumCartonsUnchanged} cartons unchanged.")
        Else
            ' Each skip message is logged as a warning, and the same list is returned, so
            ' RunTaskAsync sends the file to FailedPath.
            For Each strError As String In lstErrorLog
                _logger?.LogWarning(strError)
            Next
            _logger?.LogInfo($"Partially imported Melrinia transfer data: ""{strSourceFile}"". {lstErrorLog.Count} cartons not found, {intNumCartonsUpdated} cartons updated, {intNumCartonsUnchanged} cartons unchanged.")
        End If

        Return lstErrorLog
    End Function

    ''' <summary>
    ''' Writes a sale in this order: each pallet is saved on its own, so its ID exists before its
    ''' details are built, and all pallet details are then saved together. Cartons are then grouped
    ''' by SMS ProductID into order lines, one SMS order is imported, and every matched transaction
    ''' is marked sold with the new order ID. When no carton matched, nothing is written.
    ''' </summary>
    Private Async Function ProcessSaleAsync(strSourceFile As String, ssSale As MelriniaSale, dOrderDate As DateTime, tdTaskData As TaskData, scPcsConnection As SqlConnection, stPcsTransaction As SqlTransaction,
                                            scSmsConnection As SqlConnection, stSmsTransaction As SqlTransaction) As Task(Of List(Of String))
        Dim lstErrorLog As New List(Of String)
        Dim lstPalletDetailsToSave As New List(Of DbPcsPalletDetails)
        Dim dicImportableOrderItems As New Dictionary(Of Integer, ImportableOrderItem)
        Dim lstTransactionsToSave As New List(Of DbPcsTransaction)
        Dim lldPallets As ImportablePallet.LoadResult = Await ImportablePallet.LoadListAsync(strSourceFile, lstErrorLog, ssSale, tdTaskData, scPcsConnection, stPcsTransaction)
        If lldPallets.Pallets.Count > 0 Then
            For Each ip As ImportablePallet In lldPallets.Pallets
                'Save the pallet
                Dim ppPcsPallet As DbPcsPallet = ip.ToPcsPallet(tdTaskData.OperatorCode, tdTaskData.PalletLocation.fldPalletLocationID, tdTaskData.PalletNote, dOrderDate)
                ' P. overrides run after ToPcsPallet and before the save, so they can replace any
                ' value it computed.
                ModelHandling.ApplyOverrides("P.", ppPcsPallet, tdTaskData.Params)
                ppPcsPallet.Save(scPcsConnection, stPcsTransaction)

                'Save pallet details
                For Each ipc As ImportablePalletCarton In ip.PalletCartons
                    ' Uses the pallet ID read after that pallet's Save call above.
                    Dim pdPcsPalletDetails As DbPcsPalletDetails = ipc.ToPcsPalletDetails(ppPcsPallet.fldPalletID, tdTaskData.PalletDetailsNote, dOrderDate)
                    ModelHandling.ApplyOverrides("PD.", pdPcsPalletDetails, tdTaskData.Params)
                    lstPalletDetailsToSave.Add(pdPcsPalletDetails)
                Next
            Next
            DbPcsPalletDetails.Save(lstPalletDetailsToSave, scPcsConnection, stPcsTransaction)

            'Group pallet cartons by ProductID, combining into one OrderItem per ProductID
            For Each ip As ImportablePallet In lldPallets.Pallets
                For Each ipc As ImportablePalletCarton In ip.PalletCartons
                    ' Each SMS ProductID gets one order line; for example, three cartons of
                    ' product 12 and one of product 15 give two lines, of Qty 3 and Qty 1.
                    If dicImportableOrderItems.ContainsKey(ipc.SmsProduct.ProductID) Then
                        dicImportableOrderItems(ipc.SmsProduct.ProductID).AddCarton(ipc)
                    Else
                        dicImportableOrderItems.Add(ipc.SmsProduct.ProductID, New ImportableOrderItem(ipc, tdTaskData))
                    End If
                Next
            Next

            'Save the order of total number of cartons being imported
            Dim oOrder As New SMSOrder
            oOrder.EmployeeID = tdTaskData.SmsEmployee.EmployeeID
            oOrder.CustomerID = tdTaskData.SmsCompany.CompanyID
            oOrder.SalesRepID = tdTaskData.SmsSalesRep.EmployeeID
            oOrder.OrderDate = dOrderDate
            ' A missing SalesOrder becomes an empty order number.
            oOrder.OrderNumber = If(ssSale.SalesOrder, String.Empty)
            ' Any logged error replaces the success note with the skipped-carton total, for
            ' example "2 carton(s) not found".
            oOrder.OrderNote = If(lstErrorLog.Count = 0, tdTaskData.OrderNoteSuccess, $"{lldPallets.NumMissingCartons} carton(s) not found")
            oOrder.DespatchDate = dOrderDate
            oOrder.DeliveryInstructions = String.Empty
            oOrder.OrderSource = tdTaskData.OrderSource
            oOrder.OrderCreationSource = "SyleTia"
            oOrder.Active = False
            oOrder.OrderLocationID = tdTaskData.SmsOrderLocation?.OrdersLocationID
            oOrder.IsPickup = False
            ' O. overrides run after all the fields above are set, so they can replace any of
            ' them.
            ModelHandling.ApplyOverrides("O.", oOrder, tdTaskData.Params)

            'Add SMSOrderItems
            For Each kvp As KeyValuePair(Of Integer, ImportableOrderItem) In dicImportableOrderItems
                Dim oiSmsOrderItem As SMSOrderItem = kvp.Value.SMSOrderItem
                ' OI. overrides run before ItemNotes is filled, so an ItemNotes override is
                ' replaced by the computed line notes.
                ModelHandling.ApplyOverrides("OI.", oiSmsOrderItem, tdTaskData.Params)

                oiSmsOrderItem.ItemNotes = kvp.Value.GetLineNotes()

                oOrder.OrderItems.Add(oiSmsOrderItem)
            Next

            'Import the order
            Dim intOrderID As Integer = SMSImport.Import(scSmsConnection, stSmsTransaction, scPcsConnection, stPcsTransaction, oOrder)

            'Update the transactions
            For Each ip As ImportablePalletCarton In lldPallets.Pallets.SelectMany(Function(x) x.PalletCartons).Select(Function(x) x).Distinct()
                ip.Transaction.fldTransactionOrderID = intOrderID
                ip.Transaction.fldTransactionSold = True
                lstTransactionsToSave.Add(ip.Transaction)
            Next

            'Save the transactions
            DbPcsTransaction.Save(lstTransactionsToSave, scPcsConnection, stPcsTransaction)

            'Logging
            If lstErrorLog.Count = 0 Then
                _logger?.LogInfo($"Successfully imported Melrinia sale data: ""{strSourceFile}"". OrderID: {intOrderID}")
            Else
                _logger?.LogInfo($"Partially imported Melrinia sale data: ""{strSourceFile}"". OrderID: {intOrderID}. Some items were unable to be imported.")
            End If
        Else
            ' The returned list still holds the skip messages, so the file goes to FailedPath. A
            ' sale with no carton serials at all returns an empty list, and its file is moved to
            ' CompletedPath.
            _logger?.LogWarning($"Failed to import Melrinia sale data: ""{strSourceFile}"". No items were able to be added to the order. Import ignored.")
        End If

        Return lstErrorLog
    End Function
End Class
