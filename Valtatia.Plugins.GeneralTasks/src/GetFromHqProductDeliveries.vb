' Imports stock shipped from remote sites through HQ into the local PCS Product table, and records
' each handled HQ order so it is not imported twice. RunTaskAsync asks
' GetRemoteSiteCompletedOrderIDs for the IDs of recent HQ orders of the configured company, minus
' those already listed in CompletedRemoteHQOrders. For each ID it pulls per-product totals from
' the HQ web service and, when enabled, passes them to RecordDelivery, which updates replenishment
' tables in the separate SMS database. It then adds the totals to local stock inside a locking
' transaction, retrying on deadlock, and finally calls RecordRemoteSiteOrderComplete. One open PCS
' connection serves the order lookup, the stock update and the completion insert.
Imports System.Data.SqlClient
Imports System.Threading
Imports Valtatia.Logging
Imports PlantControlSystem.Service.DataContracts

''' <summary>
''' Gets new delivery information from HQ orders where orders are sent from remote sites to HQ defined by
''' <see cref="Configuration.SMS.PluginConfiguration.RemoteOrdersRemoteSMSCompanyID"/>, and increases local site
''' stock levels by the quantities shipped by the remote sites.
''' </summary>
''' <remarks>
''' <para>
''' This relies on the availability of <see cref="Configuration.SMS.PluginConfiguration.DefaultHQWebService"/>, and
''' will therefore not work in airgapped environments where HQ web services is not available. Also, any stock sent
''' from the remote site to HQ will add the delivered weight/count to HQ stock, and likely force an adjustment to
''' HQ stock to remove the corresponding amount before sending the stock down to the local remote site.
''' </para>
''' <para>
''' This task tracks completed orders in the <c>CompletedRemoteHQOrders</c> table
''' so not to import duplicate delivery information. This will, however, mean that incorrectly received shipments
''' will need to remove these imports manually by clearing the <c>CompletedRemoteHQOrders</c>
''' table records and removing stock quantities directly through a PCS Lite or "standard" SMS stock adjustment.
''' </para>
''' </remarks>
<ScheduledTask2Attribute("Get From HQ Product Deliveries", Nothing, False)>
Public Class GetFromHqProductDeliveries
    Implements IScheduledTask2

    ''' <summary>
    ''' Holds one local product's levels as read under lock, plus the increase to apply. The new
    ''' levels are derived, not stored: with CurrentLevelCount 10 and IncreseLevelCount 4,
    ''' NewLevelCount reads 14.
    ''' </summary>
    Private Class UpdatedProduct
        Public ReadOnly Property ProductCode As String
        Public ReadOnly Property Active As Boolean
        Public ReadOnly Property CurrentLevelCount As Decimal
        Public ReadOnly Property CurrentLevelWeight As Decimal
        Public Property IncreseLevelCount As Decimal
        Public Property IncreaseLevelWeight As Decimal

        Public ReadOnly Property NewLevelCount As Decimal
            Get
                Return CurrentLevelCount + IncreseLevelCount
            End Get
        End Property

        Public ReadOnly Property NewLevelWeight As Decimal
            Get
                Return CurrentLevelWeight + IncreaseLevelWeight
            End Get
        End Property

        ''' <summary>
        ''' Only products whose count or weight increase is non-zero are written to the database and
        ''' logged. A negative increase also counts as dirty.
        ''' </summary>
        Public ReadOnly Property Dirty As Boolean
            Get
                Return IncreseLevelCount <> 0 OrElse IncreaseLevelWeight <> 0
            End Get
        End Property

        Public Sub New(strProductCode As String, blnActive As Boolean, decCurrentCount As Decimal, decCurrentWeight As Decimal)
            Me.ProductCode = strProductCode
            Me.Active = blnActive
            Me.CurrentLevelCount = decCurrentCount
            Me.CurrentLevelWeight = decCurrentWeight
        End Sub

        ''' <summary>
        ''' Assigns the increase rather than adding to it. Each product code appears only once per
        ''' order, because the HQ query groups by product code, and the dictionary is rebuilt before
        ''' each attempt, so no earlier increase is lost.
        ''' </summary>
        Public Sub AddStock(decCount As Decimal, decWeight As Decimal)
            Me.IncreseLevelCount = decCount
            Me.IncreaseLevelWeight = decWeight
        End Sub

        ''' <summary>
        ''' Expects a table that already has the seven columns built in RunTaskAsync; a missing
        ''' column makes the indexer throw.
        ''' </summary>
        Public Sub AddLogRow(dtLog As DataTable)
            Dim drNewLogRow As DataRow = dtLog.NewRow
            drNewLogRow("ProductCode") = Me.ProductCode
            drNewLogRow("OrigCount") = Me.CurrentLevelCount
            drNewLogRow("OrigWeight") = Me.CurrentLevelWeight
            drNewLogRow("AddCount") = Me.IncreseLevelCount
            drNewLogRow("AddWeight") = Me.IncreaseLevelWeight
            drNewLogRow("NewCount") = Me.NewLevelCount
            drNewLogRow("NewWeight") = Me.NewLevelWeight
            dtLog.Rows.Add(drNewLogRow)
        End Sub
    End Class

    ''' <summary>
    ''' Does all its work synchronously and then returns an already completed task, so any exception
    ''' reaches the caller directly instead of through a faulted task.
    ''' </summary>
    Public Function RunTaskAsync(dTriggerTimestamp As Date, dicParameters As Generic.Dictionary(Of String, String), pspServiceProvider As IPluginServiceProvider) As Threading.Tasks.Task Implements IScheduledTask2.RunTaskAsync
        Dim psServices As New PluginServices(pspServiceProvider)

        Dim strSQL As String
        Dim intRetries As Integer
        Dim lngDeliveryOrderID As Long
        Dim drOrderRow As DataRow
        ' Reused for every order and every retry. It is cleared before each load, so it only ever
        ' reflects the latest locked read.
        Dim dicProducts As New Dictionary(Of String, UpdatedProduct)
        Dim pProduct As UpdatedProduct

        Log.LogDebug("Using date/time: " & dTriggerTimestamp.ToString("yyyy/MM/dd HH:mm:ss"))

        ' This single connection is shared by the already-completed lookup, the stock transaction
        ' and the completion insert. No reader may be left open on it between these steps.
        Using scSMS As New SqlConnection(psServices.DatabaseService.PcsConnectionString)
            scSMS.Open()

            Log.LogInfo("Querying HQ for completed orders...")

            ' Get the completed orders to process
            Dim lstDeliveriesToProcess As List(Of Long) = GetRemoteSiteCompletedOrderIDs(psServices, scSMS, dTriggerTimestamp, psServices.Config.RemoteOrdersRemoteSMSCompanyID, psServices.Config.RemoteOrdersIgnorePackagedFlag)

            ' The list can be empty. The loop below then does nothing and only the connection is
            ' opened and closed.
            Log.LogInfo("Found " & lstDeliveriesToProcess.Count & " deliveries to process: " & String.Join(", ", lstDeliveriesToProcess))

            For Each lngDeliveryOrderID In lstDeliveriesToProcess
                Log.LogInfo("Processing OrderID " & lngDeliveryOrderID)

                ' The returned table has one row per product code in the order, carrying OrderID,
                ' fldProductCode, TotalQTY and TotalWeight.
                Using dsRemoteSiteSMS As DataSet = GetRemoteSiteDeliverySMSByOrderID(psServices, lngDeliveryOrderID)
                    ' When HQ returns no table or no rows, stock is left unchanged, but the order
                    ' is still marked complete below, so it is not fetched again.
                    If Not dsRemoteSiteSMS Is Nothing AndAlso dsRemoteSiteSMS.Tables.Count > 0 AndAlso dsRemoteSiteSMS.Tables(0).Rows.Count() > 0 Then
                        Log.LogInfo("Got " & dsRemoteSiteSMS.Tables(0).Rows.Count() & " order lines from remote server.")
                        Log.LogDebugTable("Order data to import:", dsRemoteSiteSMS.Tables(0))

                        ' RecordDelivery uses its own SMS connection outside the stock transaction
                        ' and runs only once per order, before the retry loop. Its writes are
                        ' therefore neither repeated on a retry nor undone if the stock update
                        ' later fails.
                        If psServices.Config.EnableReplenishmentRecording Then
                            Log.LogInfo("Recording replenishment delivery information...")
                            RecordDelivery(psServices, dsRemoteSiteSMS.Tables(0))
                        End If

                        ' Reset for each order, so each order gets its own full set of deadlock
                        ' retries.
                        intRetries = 0

                        ' The loop is left only through Exit While after a commit, or by an
                        ' exception rethrown from the Catch block.
                        While True
                            Try
                                ' If anything throws before Commit, disposing the transaction
                                ' rolls it back. A retry therefore starts from the levels the
                                ' database actually holds.
                                Using sdTrans As SqlTransaction = scSMS.BeginTransaction()
                                    Log.LogInfo("Loading local product data for update...")

                                    ' Load required records for update
                                    strSQL = "SELECT [fldProductCode], [fldProductActive], [fldProductLevel], [fldProductLevelWeight] FROM [Product] WITH (UPDLOCK,ROWLOCK)"

                                    ' UPDLOCK with ROWLOCK on an unfiltered select takes update
                                    ' locks on every product row until commit. Another writer
                                    ' holding some of those rows can then deadlock with this one,
                                    ' which produces SQL error 1205, handled below.
                                    Using scLoadStockLevels As New SqlCommand(strSQL, scSMS, sdTrans)
                                        Using rsLoadStockLevels As SqlDataReader = scLoadStockLevels.ExecuteReader()
                                            ' Clearing here means a retry re-reads current levels
                                            ' under the new lock instead of reusing values from
                                            ' the rolled-back attempt.
                                            dicProducts.Clear()

                                            Try
                                                While rsLoadStockLevels.Read()
                                                    ' If the table holds duplicate product codes, the
                                                    ' first row read is kept and later ones are ignored.
                                                    If Not dicProducts.ContainsKey(CStr(rsLoadStockLevels(0))) Then
                                                        dicProducts.Add(CStr(rsLoadStockLevels(0)), New UpdatedProduct(CStr(rsLoadStockLevels(0)), CBool(rsLoadStockLevels(1)), CDec(rsLoadStockLevels(2)), CDec(rsLoadStockLevels(3))))
                                                    End If
                                                End While
                                            Finally
                                                ' Closes the reader even when a conversion throws.
                                                ' Without multiple active result sets, the update
                                                ' command below cannot run on this connection while
                                                ' the reader is open.
                                                rsLoadStockLevels.Close()
                                            End Try
                                        End Using
                                    End Using

                                    Log.LogInfo("Loaded " & dicProducts.Count & " local products. Processing order in-memory...")

                                    Dim totalAdditionalCount As Decimal = 0
                                    Dim totalAdditionaWeight As Decimal = 0

                                    For Each drOrderRow In dsRemoteSiteSMS.Tables(0).Rows
                                        ' Matches the HQ PLU code, aliased as fldProductCode,
                                        ' against the local fldProductCode. Codes with no local
                                        ' product are skipped with only a warning, so their stock
                                        ' is never imported.
                                        If dicProducts.ContainsKey(drOrderRow.Item("fldProductCode")) Then
                                            pProduct = dicProducts(drOrderRow.Item("fldProductCode"))
                                            If Not pProduct.Active Then
                                                Log.LogWarning("Product """ & pProduct.ProductCode & """ in order is inactive in local product list. Importing anyway.")
                                            End If
                                            ' For example, a product at 10 count and 25.5 weight,
                                            ' with an order row of TotalQTY 4 and TotalWeight 8.2,
                                            ' gets a new level of 14 and 33.7.
                                            pProduct.AddStock(drOrderRow.Item("TotalQTY"), drOrderRow.Item("TotalWeight"))
                                            ' These running totals are only used in the log line,
                                            ' and they include only products that matched a local
                                            ' code.
                                            totalAdditionalCount += drOrderRow.Item("TotalQTY")
                                            totalAdditionaWeight += drOrderRow.Item("TotalWeight")
                                        Else
                                            Log.LogWarning("Product """ & drOrderRow.Item("fldProductCode") & """ in order was not found on local product list. Product skipped.")
                                        End If
                                    Next

                                    Log.LogInfo("Added " & totalAdditionalCount & " stock counts and " & totalAdditionaWeight & " stock weight to in-memory products. Staging changes to database...")
                                    Dim intProductUpdates As Integer = 0

                                    ' Now write all changes to server
                                    strSQL = "UPDATE [Product] SET [fldProductLevel] = @fldProductLevel, [fldProductLevelWeight] = @fldProductLevelWeight WHERE [fldProductCode] = @fldProductCode;"

                                    ' The three parameters are created once and their values
                                    ' overwritten for each dirty product, so one prepared command
                                    ' serves every update.
                                    Using scProductUpdates As New SqlCommand(strSQL, scSMS, sdTrans)
                                        scProductUpdates.Parameters.Add("@fldProductCode", SqlDbType.NVarChar)
                                        scProductUpdates.Parameters.Add("@fldProductLevel", SqlDbType.Decimal)
                                        scProductUpdates.Parameters.Add("@fldProductLevelWeight", SqlDbType.Decimal)

                                        ' Only dirty products are written. With 500 products
                                        ' loaded and an order touching 3 matched codes, three
                                        ' UPDATE statements run and intProductUpdates ends at 3.
                                        For Each kvpProduct As KeyValuePair(Of String, UpdatedProduct) In dicProducts
                                            If kvpProduct.Value.Dirty Then
                                                scProductUpdates.Parameters("@fldProductCode").Value = kvpProduct.Value.ProductCode
                                                scProductUpdates.Parameters("@fldProductLevel").Value = kvpProduct.Value.NewLevelCount
                                                scProductUpdates.Parameters("@fldProductLevelWeight").Value = kvpProduct.Value.NewLevelWeight
                                                scProductUpdates.ExecuteNonQuery()
                                                intProductUpdates += 1
                                            End If
                                        Next
                                    End Using

                                    Log.LogInfo("Staged " & intProductUpdates & " local products with new stock. Committing changes...")

                                    ' The locks taken by the select are held until this commit.
                                    ' Until then, other sessions cannot take update locks on any
                                    ' product row.
                                    sdTrans.Commit()
                                End Using
                                Exit While
                            Catch seDeadlock As SqlException
                                ' Only a deadlock victim error is retried, after a 100 ms pause.
                                ' intRetries goes 0 to 4 on failures one to five, so there are at
                                ' most six attempts; a sixth deadlock rethrows.
                                If seDeadlock.Number = 1205 Then    ' 1205 = Deadlock
                                    If intRetries < 5 Then
                                        Log.LogWarning("Deadlock detected! Waiting 100ms before trying again (try " & intRetries + 1 & " of 5).")
                                        Thread.Sleep(100)
                                        intRetries += 1
                                    Else
                                        Log.LogWarning("Deadlock detected! Try limit exceeded. Aborting with error...")
                                        ' The rethrow leaves RunTaskAsync. This order is not
                                        ' marked complete and later orders are not processed, so
                                        ' they are picked up again on the next run if still inside
                                        ' the window. Orders already marked stay marked.
                                        Throw
                                    End If
                                Else
                                    Throw
                                End If
                            End Try
                        End While

                        ' Built after a successful commit from the dictionary of the committed
                        ' attempt, so it shows exactly the levels that were written.
                        Using dtChanges As New DataTable()
                            dtChanges.Columns.Add("ProductCode", GetType(String))
                            dtChanges.Columns.Add("OrigCount", GetType(Decimal))
                            dtChanges.Columns.Add("OrigWeight", GetType(Decimal))
                            dtChanges.Columns.Add("AddCount", GetType(Decimal))
                            dtChanges.Columns.Add("AddWeight", GetType(Decimal))
                            dtChanges.Columns.Add("NewCount", GetType(Decimal))
                            dtChanges.Columns.Add("NewWeight", GetType(Decimal))

                            For Each kvpChanged As KeyValuePair(Of String, UpdatedProduct) In dicProducts
                                If kvpChanged.Value.Dirty Then
                                    kvpChanged.Value.AddLogRow(dtChanges)
                                End If
                            Next

                            Log.LogDebugTable("Import changes:", dtChanges)
                        End Using
                    Else
                        Log.LogInfo("No delivery data to import")
                    End If
                End Using

                ' Mark order as complete
                RecordRemoteSiteOrderComplete(scSMS, dTriggerTimestamp, lngDeliveryOrderID)
            Next

            scSMS.Close()
        End Using

        Return Task.CompletedTask
    End Function

    ''' <summary>
    ''' Gets the available orders that haven't been completed in the configured cutoff period--this is done by
    ''' querying the web service (which will reflect the state of the orders at the remote site), and then removing
    ''' Order IDs from that collection that have been recorded as complete in <c>CompletedRemoteHQOrders</c>.
    ''' </summary>
    ''' <param name="psServices">Plugin services object</param>
    ''' <param name="scConnection">Connection to local site PCS database server to check for already-processesd orders</param>
    ''' <param name="dtNow">Current date and time</param>
    ''' <param name="lngCompanyID">Company ID associated with the remote site orders in HQ</param>
    ''' <param name="blnIgnorePackaged">When False, only pick orders that are marked as packaged, so order counts reflect what had been sent to the remote site</param>
    Private Function GetRemoteSiteCompletedOrderIDs(psServices As PluginServices, scConnection As SqlConnection, dtNow As Date, lngCompanyID As Long, blnIgnorePackaged As Boolean) As List(Of Long)
        Dim lstCompletedOrderIDs As New List(Of Long)
        Dim sbSQL As New Text.StringBuilder

        sbSQL.Append("SELECT [OrderID] ")
        sbSQL.Append("FROM [Orders] ")
        ' The lower bound is midnight, seven days plus the configured extra days before the
        ' trigger date. With extra days of 3, a trigger on day D selects orders checked out from
        ' midnight of D minus 10.
        sbSQL.Append("WHERE [OrderCheckoutDate] >=  '" & dtNow.AddDays(-7 - psServices.Config.RemoteOrdersCheckoutAddDays).Date.ToString("yyyy/MM/dd HH:mm:ss") & "' ")
        If Not blnIgnorePackaged Then
            sbSQL.Append("AND [OrderPackaged] = 1 ")
        End If
        ' Restricts the result to orders placed under the configured HQ company ID.
        sbSQL.Append("AND [CompanyID] = " & lngCompanyID.ToString())

        ' The query runs at HQ through the web service. The code assumes the returned DataSet has
        ' at least one table.
        Using wsSQL As New PCSWS.PCSWebServices With {.Url = psServices.Config.DefaultHQWebService}
            Using dsCompletedOrders As DataSet = wsSQL.GetDataSetSMS(sbSQL.ToString())
                For Each drCompletedOrder As DataRow In dsCompletedOrders.Tables(0).Rows
                    ' The first column holds OrderID, converted implicitly to Long.
                    lstCompletedOrderIDs.Add(drCompletedOrder(0))
                Next
            End Using
        End Using


        sbSQL = New Text.StringBuilder

        sbSQL.Append("SELECT [OrderID] FROM [CompletedRemoteHQOrders] WHERE [CompletedDate] >= @CutoffDate")

        Using scCheckCompleted As New SqlCommand(sbSQL.ToString(), scConnection)
            ' This cutoff is one day earlier than the HQ window, with minus 8 instead of minus 7.
            ' Every completion recorded for an order still inside that window is therefore seen.
            ' With extra days of 3, HQ returns orders from D minus 10 and completions are read
            ' from D minus 11.
            scCheckCompleted.Parameters.Add("@CutoffDate", SqlDbType.DateTime2).Value = dtNow.Date.AddDays(-8 - psServices.Config.RemoteOrdersCheckoutAddDays)

            Using rsCheckCompleted As SqlDataReader = scCheckCompleted.ExecuteReader()
                Try
                    While rsCheckCompleted.Read()
                        ' An ID that is already complete is removed from the HQ list. Completion
                        ' rows whose IDs are not in the list are ignored.
                        If lstCompletedOrderIDs.Contains(CLng(rsCheckCompleted(0))) Then
                            lstCompletedOrderIDs.Remove(CLng(rsCheckCompleted(0)))
                        End If
                    End While
                Finally
                    rsCheckCompleted.Close()
                End Try
            End Using
        End Using

        Return lstCompletedOrderIDs
    End Function

    ''' <summary>
    ''' Sums quantity and weight per PLU code for one HQ order, so each product appears at most
    ''' once. RunTaskAsync depends on this when it calls AddStock.
    ''' </summary>
    Private Function GetRemoteSiteDeliverySMSByOrderID(psServices As PluginServices, lngOrderID As Long) As DataSet
        Dim dsRemoteSMS As DataSet

        Dim strOrdersQuery As String

        strOrdersQuery = "SELECT o.[OrderID], p.[ProductPLUCode] AS fldProductCode, SUM(od.[OrderItemQuantity]) AS 'TotalQTY', SUM(od.[OrderItemWeight]) AS 'TotalWeight' " &
                         "FROM [Orders] o INNER JOIN [OrdersDetails] od ON od.[OrderID] = o.[OrderID] INNER JOIN [Product] p ON p.[ProductID] = od.[ProductID] " &
                         "WHERE o.[OrderID] = " & lngOrderID.ToString() & " GROUP BY o.[OrderID], p.[ProductPLUCode]"

        ' The URL is set from configuration before the call. Any web service or SQL error
        ' propagates to RunTaskAsync unhandled.
        Using scPull As New PCSWS.PCSWebServices
            scPull.Url = psServices.Config.DefaultHQWebService

            dsRemoteSMS = scPull.GetDataSetSMS(strOrdersQuery)
        End Using

        Return dsRemoteSMS
    End Function

    ''' <summary>
    ''' Runs on the shared connection outside the stock transaction, after the commit or after an
    ''' empty fetch.
    ''' </summary>
    Private Sub RecordRemoteSiteOrderComplete(scConnection As SqlConnection, dtNow As Date, lngOrderID As Long)
        Dim strInsertCompletedOrder As String

        strInsertCompletedOrder = "INSERT INTO [CompletedRemoteHQOrders] ([OrderID], [CompletedDate]) VALUES (@OrderID, @CompletedDate)"

        Using scInsert As New SqlCommand(strInsertCompletedOrder, scConnection)
            scInsert.Parameters.Add("@OrderID", SqlDbType.BigInt).Value = lngOrderID
            ' Only the date part is stored, at midnight. GetRemoteSiteCompletedOrderIDs compares
            ' it against its date-based cutoff.
            scInsert.Parameters.Add("@CompletedDate", SqlDbType.DateTime2).Value = dtNow.Date
            scInsert.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Writes to the SMS database, not the PCS one, through its own connection. It first gathers
    ''' the distinct OrderIDs in the table; here the table comes from a single-order query, so that
    ''' list holds one ID.
    ''' </summary>
    Private Sub RecordDelivery(psServices As PluginServices, dtDelivery As DataTable)
        Dim lstRemoteOrderIDs As New List(Of Integer)
        Dim intOrderID As Integer
        Dim gReplenishmentID As Guid
        Dim drDelivery As DataRow

        If dtDelivery.Rows.Count > 0 Then
            ' Assemble list of order IDs in the delivery
            For Each drDelivery In dtDelivery.Rows
                If Not lstRemoteOrderIDs.Contains(drDelivery.Item("OrderID")) Then
                    lstRemoteOrderIDs.Add(drDelivery.Item("OrderID"))
                End If
            Next

            ' For each order in the delivery, get the matching replenishment order ID, and update it in the database
            Using scSMS As New SqlConnection(psServices.DatabaseService.SmsConnectionString)
                scSMS.Open()

                ' Built once per delivery and used to turn each row's PLU code into an SMS
                ' ProductID.
                Dim dicProductIDs As Generic.Dictionary(Of String, Integer) = GetProductCodeToProductIDDictionary(scSMS)

                For Each intOrderID In lstRemoteOrderIDs
                    gReplenishmentID = GetReplenishmentIDByOrderID(scSMS, intOrderID)

                    ' Only update orders that have a matching replenishment
                    If gReplenishmentID <> System.Guid.Empty Then
                        ' The received stamp is the current clock time, not the task's trigger
                        ' timestamp.
                        UpdateReplenishmentReceived(scSMS, gReplenishmentID, DateTime.Now())

                        For Each drDelivery In dtDelivery.Rows
                            ' Only rows of the current order are used, and only when they have a
                            ' non-null product code that exists in the SMS product table.
                            If CInt(drDelivery.Item("OrderID")) = intOrderID AndAlso Not drDelivery.IsNull("fldProductCode") AndAlso dicProductIDs.ContainsKey(drDelivery.Item("fldProductCode")) Then
                                RecordReplenishmentReceived(scSMS, gReplenishmentID, dicProductIDs(drDelivery.Item("fldProductCode")), drDelivery.Item("TotalQTY"), drDelivery.Item("TotalWeight"))
                            End If
                        Next
                    End If
                Next

                scSMS.Close()
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Reads inactive products first and active ones second. For a shared PLU code, the active
    ''' ProductID therefore overwrites the inactive one. For example, inactive ID 5 and active ID 9
    ''' for one code yield 9. Within the same status, the last row read wins.
    ''' </summary>
    Private Function GetProductCodeToProductIDDictionary(scConnectionSMS As SqlConnection) As Generic.Dictionary(Of String, Integer)
        Dim strSQL As String, dicProductIDs As New Generic.Dictionary(Of String, Integer)

        strSQL = "SELECT [ProductPLUCode], [ProductID] FROM [PRODUCT] WHERE [ProductInactive] = 1;"

        Using scInactiveProducts As New SqlCommand(strSQL, scConnectionSMS)
            Using rsReplenishment As SqlDataReader = scInactiveProducts.ExecuteReader
                While rsReplenishment.Read()
                    If dicProductIDs.ContainsKey(rsReplenishment(0)) Then
                        dicProductIDs.Item(rsReplenishment(0)) = CInt(rsReplenishment(1))
                    Else
                        dicProductIDs.Add(CStr(rsReplenishment(0)), CInt(rsReplenishment(1)))
                    End If
                End While

                rsReplenishment.Close()
            End Using
        End Using

        strSQL = "SELECT [ProductPLUCode], [ProductID] FROM [PRODUCT] WHERE [ProductInactive] = 0;"

        Using scActiveProducts As New SqlCommand(strSQL, scConnectionSMS)
            Using rsReplenishment As SqlDataReader = scActiveProducts.ExecuteReader
                While rsReplenishment.Read()
                    If dicProductIDs.ContainsKey(rsReplenishment(0)) Then
                        dicProductIDs.Item(rsReplenishment(0)) = CInt(rsReplenishment(1))
                    Else
                        dicProductIDs.Add(CStr(rsReplenishment(0)), CInt(rsReplenishment(1)))
                    End If
                End While

                rsReplenishment.Close()
            End Using
        End Using

        Return dicProductIDs
    End Function

    ''' <summary>
    ''' Returns the first matching ReplenishmentID. It returns the default empty GUID when no row
    ''' matches, which RecordDelivery treats as no replenishment.
    ''' </summary>
    Private Function GetReplenishmentIDByOrderID(scConnection As SqlConnection, intOrderID As Integer) As Guid
        Dim gReplenishmentID As Guid, strSQL As String

        strSQL = "SELECT [ReplenishmentID]" & vbCrLf &
                 "FROM [Replenishment]" & vbCrLf &
                 "WHERE [ReplenishmentOrderID] = @ReplenishmentOrderID"

        Using scReplenishment As New SqlCommand(strSQL, scConnection)
            scReplenishment.Parameters.Add("@ReplenishmentOrderID", SqlDbType.Int).Value = intOrderID

            Using rsReplenishment As SqlDataReader = scReplenishment.ExecuteReader
                If rsReplenishment.Read() Then
                    gReplenishmentID = rsReplenishment.GetGuid(0)
                End If

                rsReplenishment.Close()
            End Using
        End Using

        Return gReplenishmentID
    End Function

    ''' <summary>
    ''' Sets only the received date on the replenishment header; its item rows are handled by
    ''' RecordReplenishmentReceived.
    ''' </summary>
    Private Sub UpdateReplenishmentReceived(scConnection As SqlConnection, gReplenishmentID As Guid, dtReceivedDate As Date)
        Dim strSQL As String
        strSQL = "UPDATE [Replenishment]" & vbCrLf &
                 "SET [ReplenishmentReceived] = @ReplenishmentReceived" & vbCrLf &
                 "WHERE [ReplenishmentID] = @ReplenishmentID;"

        Using scUpdateReplenishment As New SqlCommand(strSQL, scConnection)
            scUpdateReplenishment.Parameters.Add("@ReplenishmentID", SqlDbType.UniqueIdentifier).Value = gReplenishmentID
            scUpdateReplenishment.Parameters.Add("@ReplenishmentReceived", SqlDbType.DateTime).Value = dtReceivedDate
            scUpdateReplenishment.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Acts as an upsert for one product on one replenishment. Received quantity and weight
    ''' overwrite any earlier values rather than adding to them.
    ''' </summary>
    Private Sub RecordReplenishmentReceived(scConnection As SqlConnection, gReplenishmentID As Guid, intProductID As Integer, intQuantity As Integer, decWeight As Decimal)
        Dim strSQL As String, intRecordsUpdated As Integer

        ' Try updating replenishment record
        strSQL = "UPDATE [ReplenishmentItem] SET [ReplenishmentItemRecQty] = @ReplenishmentItemRecQty, [ReplenishmentItemRecWgt] = @ReplenishmentItemRecWgt WHERE [ReplenishmentID] = @ReplenishmentID AND [ReplenishmentItemProductID] = @ReplenishmentItemProductID"

        Using scUpdateExisting As New SqlCommand(strSQL, scConnection)
            scUpdateExisting.Parameters.Add("@ReplenishmentID", SqlDbType.UniqueIdentifier).Value = gReplenishmentID
            scUpdateExisting.Parameters.Add("@ReplenishmentItemProductID", SqlDbType.Int).Value = intProductID
            scUpdateExisting.Parameters.Add("@ReplenishmentItemRecQty", SqlDbType.Int).Value = intQuantity
            scUpdateExisting.Parameters.Add("@ReplenishmentItemRecWgt", SqlDbType.Decimal).Value = decWeight
            intRecordsUpdated = scUpdateExisting.ExecuteNonQuery()
        End Using

        ' ExecuteNonQuery returns the number of rows changed. When several item rows match, all of
        ' them get the same received values and nothing is inserted. The inserted row gets a fresh
        ' GUID and NULL ordered quantity and weight.
        If intRecordsUpdated = 0 Then
            ' No replenishment record exists, create new one
            strSQL = "INSERT INTO [ReplenishmentItem] ([ReplenishmentItemID], [ReplenishmentID], [ReplenishmentItemProductID], [ReplenishmentItemOrdQty], [ReplenishmentItemOrdWgt], [ReplenishmentItemRecQty], [ReplenishmentItemRecWgt])" & vbCrLf &
                     "VALUES (@ReplenishmentItemID, @ReplenishmentID, @ReplenishmentItemProductID, NULL, NULL, @ReplenishmentItemRecQty, @ReplenishmentItemRecWgt);"

            Using scInsertNew As New SqlCommand(strSQL, scConnection)
                scInsertNew.Parameters.Add("@ReplenishmentItemID", SqlDbType.UniqueIdentifier).Value = System.Guid.NewGuid()
                scInsertNew.Parameters.Add("@ReplenishmentID", SqlDbType.UniqueIdentifier).Value = gReplenishmentID
                scInsertNew.Parameters.Add("@ReplenishmentItemProductID", SqlDbType.Int).Value = intProductID
                scInsertNew.Parameters.Add("@ReplenishmentItemRecQty", SqlDbType.Int).Value = intQuantity
                scInsertNew.Parameters.Add("@ReplenishmentItemRecWgt", SqlDbType.Decimal).Value = decWeight
                scInsertNew.ExecuteNonQuery()
            End Using
        End If
    End Sub
End Class
