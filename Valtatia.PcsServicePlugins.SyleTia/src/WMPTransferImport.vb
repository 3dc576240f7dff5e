' Scheduled import that reads XML files matching pipe-separated patterns from a pickup folder and
' deserialises each file into sales orders. It then moves every listed carton, looked up by
' barcode as an external serial, to the configured transfer location, and can also clear its sold
' flag and apply T./TA. field overrides from the task parameters. RunTaskAsync opens one shared
' connection and gives each file its own SQL transaction. ProcessTransfers changes and saves the
' records for each order, using LoadTransactionsListAsync to turn barcodes into transaction pairs.
' Barcodes that cannot be resolved are recorded rather than thrown, so the rest of the file still
' commits, but the file goes to the failed folder with those messages.
Imports System.Data.SqlClient
Imports PlantControlSystem.Service.DataContracts

<ScheduledTask2Attribute("Import WMP EDI XML Transfers",
    "Imports transfer data from WMP-formatted XML files." & vbCrLf & vbCrLf &
    "Overrides:" & vbCrLf &
    "  Any field in Transaction and TransactionAdditional can be overridden by specifying a dotted parameter (case sensitive). Eg:" & vbCrLf &
    "  T.<field>=<value> - Overrides a field in the created PCS transaction." & vbCrLf &
    "  TA.<field>=<value> - Overrides a field in the created PCS transaction additional.",
    True)>
<ScheduledTask2ParamAttribute("Task Parameters", "PickUpPath", GetType(String), True, "The path to look in for XML files to import.")>
<ScheduledTask2ParamAttribute("Task Parameters", "PickUpPattern", GetType(String), True, "The file pattern to select files for import (E.g. ""*.xml""). Specify multiple patterns by separating with a pipe character (""|"").")>
<ScheduledTask2ParamAttribute("Task Parameters", "CompletedPath", GetType(String), True, "The path to move files to that have imported successfully.")>
<ScheduledTask2ParamAttribute("Task Parameters", "FailedPath", GetType(String), True, "The path to move files to that failed to import. Error will be saved in a .txt file next to the moved .xml file.")>
<ScheduledTask2ParamAttribute("Task Parameters", "DryRun", GetType(Boolean), False, "When True, the process will run but no changes will be saved and no files will be moved. Defaults to False.")>
<ScheduledTask2ParamAttribute("Transfer Parameters", "TransferLocationID", GetType(Int32), True, "The LocationID to use when importing a transfer. See parameter TransferLocationOverride. If not set, transfers are disabled.")>
<ScheduledTask2ParamAttribute("Transfer Parameters", "MarkUnsold", GetType(Boolean), True, "When true, cartons that are moved to the new location are also marked as unsold.")>
Public Class WmpTransferImport
    Implements IScheduledTask2

    ''' <summary>
    ''' Set at the start of each run from the service provider; every call uses ?. so a missing
    ''' logger service just silences logging.
    ''' </summary>
    Dim m_plsLogger As IPluginLoggerService

#Region "Private Declarations"
    ''' <summary>
    ''' Holds a carton's transaction and its additional record together, so ProcessTransfers can
    ''' update the sold flag on one and the location on the other.
    ''' </summary>
    Private Class TransactionPair
        Public ReadOnly Property Transaction As DbPcsTransaction
        Public ReadOnly Property TransactionAdditional As DbPcsTransactionAdditional

        Public Sub New(tTransaction As DbPcsTransaction, taTransactionAdditonal As DbPcsTransactionAdditional)
            Transaction = tTransaction
            TransactionAdditional = taTransactionAdditonal
        End Sub
    End Class

    ''' <summary>
    ''' Settings read once per run and shared by every file in that run.
    ''' </summary>
    Private Class TaskData
        Public ReadOnly Property TransferLocationID As Long?
        Public ReadOnly Property MarkUnsold As Boolean

        ''' <summary>
        ''' The whole parameter dictionary is kept so ApplyOverrides can pick out the "T." and "TA."
        ''' keys.
        ''' </summary>
        Public ReadOnly Property Params As Dictionary(Of String, String)

        Private Sub New(lngTransferLocationID As Long, blnMarkUnsold As Boolean, dicParams As Dictionary(Of String, String))
            TransferLocationID = lngTransferLocationID
            MarkUnsold = blnMarkUnsold
            Params = dicParams
        End Sub

        ''' <summary>
        ''' Reads the two transfer settings and wraps them with the raw parameters.
        ''' </summary>
        Public Shared Function Load(dicParameters As Dictionary(Of String, String)) As TaskData
            Dim lngTransferLocationID As Long = GetParamLong(dicParameters, "TransferLocationID")
            Dim blnMarkUnsold As Boolean = GetParamBool(dicParameters, "MarkUnsold")

            Return New TaskData(lngTransferLocationID, blnMarkUnsold, dicParameters)
        End Function
    End Class

#End Region

    Public Async Function RunTaskAsync(dTriggerTimestamp As Date, dicParameters As Dictionary(Of String, String), pspServiceProvider As IPluginServiceProvider) As Task Implements IScheduledTask2.RunTaskAsync
        m_plsLogger = pspServiceProvider.GetService(Of IPluginLoggerService)()

        Dim strPickUpPath As String = GetParamString(dicParameters, "PickUpPath")
        Dim strPickUpPattern As String = GetParamString(dicParameters, "PickUpPattern")

        Dim strCompletedPath As String = GetParamString(dicParameters, "CompletedPath")
        Dim strFailedPath As String = GetParamString(dicParameters, "FailedPath")

        Dim blnDryRun As Boolean = GetParamBool(dicParameters, "DryRun", False)

        ' Patterns are split on the pipe, so "*.xml|*.txt" searches the pickup path with two
        ' patterns.
        Dim strFiles As String() = GetFilesForPatterns(strPickUpPath, strPickUpPattern.Split("|"c))

        ' With nothing to import, the task returns before any database connection is opened.
        If strFiles.Length <= 0 Then Exit Function

        Dim strDataBaseConnectionString As String = pspServiceProvider.GetService(Of IPluginDatabaseService)().PcsConnectionString
        Using scPcsConnection As New SqlConnection(strDataBaseConnectionString)
            Await scPcsConnection.OpenAsync()

            ' Loaded once after the connection opens and reused for every file.
            Dim tdTaskData As TaskData = TaskData.Load(dicParameters)
            For Each strSourceFile As String In strFiles
                Dim strFileName As String = IO.Path.GetFileName(strSourceFile)
                m_plsLogger?.LogDebug($"Importing WMP-format transfer XML file ""{strFileName}""")

                Try
                    ' Deserialising inside the Try means an unreadable file is moved to the failed
                    ' path (outside dry runs) without stopping the other files.
                    Dim lstOrders As List(Of WmpSalesOrder) = WmpSalesOrder.DeserializeList(ModelHandling.LoadXml(strSourceFile))

                    ' One transaction per file, so all orders in a file are committed or rolled
                    ' back together.
                    Using stPcsTransaction As SqlTransaction = scPcsConnection.BeginTransaction()
                        Dim lstErrorLog As List(Of String) = Await ProcessTransfers(strFileName, lstOrders, tdTaskData, scPcsConnection, stPcsTransaction)
                        ' A dry run does all the lookups and saves, then discards them and leaves
                        ' the file where it is.
                        If blnDryRun Then
                            stPcsTransaction.Rollback()
                        Else
                            stPcsTransaction.Commit()

                            ' Missing cartons do not undo the file's other changes; they are
                            ' already committed here, and the file only lands in the failed path
                            ' with its messages joined by CRLF.
                            If lstErrorLog.Count > 0 Then
                                MoveFileToFailed(strSourceFile, String.Join(vbCrLf, lstErrorLog), strFailedPath)
                            Else
                                MoveFileToComplete(strSourceFile, strCompletedPath)
                            End If
                        End If
                    End Using
                Catch ex As Exception
                    ' A transaction not yet committed is discarded with this file's changes when
                    ' it is disposed; the loop carries on with the next file.
                    If Not blnDryRun Then MoveFileToFailed(strSourceFile, $"{ex.GetType().Name}: {ex.Message}{vbCrLf}{ex.StackTrace}", strFailedPath)
                    m_plsLogger?.LogError("Failed to import WMP transfer data", ex)
                End Try
            Next
            ' Explicit close; the Using block would also dispose the connection.
            scPcsConnection.Close()
        End Using
    End Function

    ''' <summary>
    ''' Returns the not-found messages for every order in the file. The two change lists are created
    ''' outside the order loop, so they build up across orders, and each order's Save call gets
    ''' every record queued so far in this file.
    ''' </summary>
    Private Async Function ProcessTransfers(strSourceFile As String, lstOrders As List(Of WmpSalesOrder), tdTaskData As TaskData, scPcsConnection As SqlConnection, stPcsTransaction As SqlTransaction) As Task(Of List(Of String))
        Dim lstErrorLog As New List(Of String)

        Dim lstTransactions As New List(Of DbPcsTransaction)
        Dim lstTransactionAdditionals As New List(Of DbPcsTransactionAdditional)

        ' The index only labels the per-order log lines.
        For iOrderIndex As Integer = 0 To lstOrders.Count - 1
            Dim wsoSource As WmpSalesOrder = lstOrders(iOrderIndex)
            Dim iUpdated As Integer = 0
            Dim iUnchanged As Integer = 0
            Dim lstOrderErrorLog As New List(Of String)

            ' Lookup failures go into a per-order list so they can be logged with this order, then
            ' are added to the file's list.
            Dim lstTransactionPairs As List(Of TransactionPair) = Await LoadTransactionsListAsync(strSourceFile, lstOrderErrorLog, wsoSource, scPcsConnection, stPcsTransaction)
            lstErrorLog.AddRange(lstOrderErrorLog)

            If lstTransactionPairs.Count > 0 Then
                For Each tpTransaction As TransactionPair In lstTransactionPairs
                    Dim blnTransactionChanged As Boolean = False
                    Dim blnTransactionAdditionalChanged As Boolean = False

                    ' fldTransactionSold is nullable: Nothing and False are both left alone, and
                    ' only a True value is cleared, and only when MarkUnsold is set.
                    If tdTaskData.MarkUnsold AndAlso tpTransaction.Transaction.fldTransactionSold IsNot Nothing AndAlso tpTransaction.Transaction.fldTransactionSold Then
                        tpTransaction.Transaction.fldTransactionSold = False
                        ' The Contains check stops the same record being queued twice when its
                        ' barcode appears more than once in the file.
                        If Not lstTransactions.Contains(tpTransaction.Transaction) Then
                            lstTransactions.Add(tpTransaction.Transaction)
                        End If

                        blnTransactionChanged = True
                    End If

                    ' Example: a carton at location 12 with target 40 gets previous location 12
                    ' and location 40; a carton already at 40 is left unchanged, so a re-imported
                    ' file does not overwrite its previous location.
                    If tpTransaction.TransactionAdditional.fldPalletLocationID <> tdTaskData.TransferLocationID Then
                        tpTransaction.TransactionAdditional.fldPreviousLocationID = tpTransaction.TransactionAdditional.fldPalletLocationID
                        tpTransaction.TransactionAdditional.fldPalletLocationID = tdTaskData.TransferLocationID
                        If Not lstTransactionAdditionals.Contains(tpTransaction.TransactionAdditional) Then
                            lstTransactionAdditionals.Add(tpTransaction.TransactionAdditional)
                        End If

                        blnTransactionAdditionalChanged = True
                    End If

                    ' When ApplyOverrides reports True for the transaction, it is queued unless
                    ' the unsold step above already queued it for this carton.
                    If ModelHandling.ApplyOverrides("T.", tpTransaction.Transaction, tdTaskData.Params) Then
                        If Not blnTransactionChanged Then lstTransactions.Add(tpTransaction.Transaction)
                        blnTransactionChanged = True
                    End If

                    ' Same for the additional record, guarded by Contains as for the location
                    ' change.
                    If ModelHandling.ApplyOverrides("TA.", tpTransaction.TransactionAdditional, tdTaskData.Params) Then
                        If Not lstTransactionAdditionals.Contains(tpTransaction.TransactionAdditional) Then lstTransactionAdditionals.Add(tpTransaction.TransactionAdditional)
                        blnTransactionAdditionalChanged = True
                    End If

                    ' A carton counts as updated if either of its records changed in any step
                    ' above.
                    If blnTransactionChanged OrElse blnTransactionAdditionalChanged Then
                        iUpdated += 1
                    Else
                        iUnchanged += 1
                    End If
                Next
            End If

            ' Saves run once per order, inside the file's transaction, so nothing is visible until
            ' the caller commits.
            DbPcsTransaction.Save(lstTransactions, scPcsConnection, stPcsTransaction)

            DbPcsTransactionAdditional.Save(lstTransactionAdditionals, scPcsConnection, stPcsTransaction)

            ' An order with no lookup failures logs one success line; otherwise each failure is
            ' logged as a warning before a partial summary.
            If lstOrderErrorLog.Count = 0 Then
                m_plsLogger?.LogInfo($"Successfully imported WMP transfer data: ""{strSourceFile}"", order index {iOrderIndex}. {iUpdated} cartons updated, {iUnchanged} cartons unchanged.")
            Else
                For Each strWarning In lstOrderErrorLog
                    m_plsLogger?.LogWarning(strWarning)
                Next
                ' The "not found" count covers both failure kinds from LoadTransactionsListAsync:
                ' barcode unknown and additional record missing.
                m_plsLogger?.LogInfo($"Partially imported WMP transfer data: ""{strSourceFile}"", order index {iOrderIndex}. {lstOrderErrorLog.Count} cartons not found, {iUpdated} cartons updated, {iUnchanged} cartons unchanged.")
            End If
        Next

        Return lstErrorLog
    End Function

    ''' <summary>
    ''' Resolves every barcode on every pallet in the order. It looks up the transaction by external
    ''' serial, then its additional record by transaction ID, and passes the open SQL transaction to
    ''' each loader. Pairs come back in pallet-then-barcode order.
    ''' </summary>
    Private Shared Async Function LoadTransactionsListAsync(strSourceFile As String, lstErrorLog As List(Of String), wsoSource As WmpSalesOrder, scPcsConnection As SqlConnection, Optional stPcsTransaction As SqlTransaction = Nothing) As Task(Of List(Of TransactionPair))
        Dim lstTransactionPairs As New List(Of TransactionPair)

        For Each wspPallet As WmpSalesPallet In wsoSource.Pallets
            For Each strBarcode As String In wspPallet.Barcodes
                Dim tTransaction As DbPcsTransaction = Await DbPcsTransaction.LoadByExternalSerialAsync(strBarcode, scPcsConnection, stPcsTransaction)
                Dim strError As String

                ' An unknown barcode is recorded and skipped, so one missing carton does not stop
                ' the rest of the order.
                If tTransaction Is Nothing Then
                    strError = $"File ""{strSourceFile}"", PalletID {wspPallet.PalletID}, barcode ""{strBarcode}"" was not found in PCS transactions (missing carton data?)"
                    lstErrorLog.Add(strError)
                    Continue For
                End If

                Dim taTransactionAdditional As DbPcsTransactionAdditional = Await DbPcsTransactionAdditional.LoadByTransactionIDAsync(tTransaction.fldTransactionID, scPcsConnection, stPcsTransaction)
                ' A transaction without its additional record cannot be moved, so it is recorded
                ' and skipped as well.
                If taTransactionAdditional Is Nothing Then
                    strError = $"File ""{strSourceFile}"", PalletID {wspPallet.PalletID}, barcode ""{strBarcode}"" was found but is missing additional data (no TransactionAdditional record)"
                    lstErrorLog.Add(strError)
                    Continue For
                End If

                lstTransactionPairs.Add(New TransactionPair(tTransaction, taTransactionAdditional))
            Next
        Next

        Return lstTransactionPairs
    End Function

End Class
