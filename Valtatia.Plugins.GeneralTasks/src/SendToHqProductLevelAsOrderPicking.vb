' Builds replenishment orders from local product stock levels and uploads them to a head-office
' web service, then can record what was ordered in a second database. RunTaskAsync reads products
' from the local PCS database and works out an order quantity for each one, based on the trigger
' date's weekday and the configured rules. It then sends either one order for all products or one
' order per species, depending on configuration. After the remote service accepts an order,
' RecordReplenishment can map each EAN to a product ID in the SMS database and insert a header row
' plus one item row per mapped line. The helper functions below RunTaskAsync are called only from
' that chain.
Imports Valtatia.Logging
Imports PlantControlSystem.Service.DataContracts

''' <summary>
''' Registered as a scheduled task; the host calls RunTaskAsync through the IScheduledTask2
''' interface.
''' </summary>
<ScheduledTask2("Sent To HQ Product Level as Order Picking", Nothing)>
Public Class SendToHqProductLevelAsOrderPicking
    Implements IScheduledTask2

    ''' <summary>
    ''' All work runs synchronously inside this call. The trigger timestamp only chooses which
    ''' weekday digit to look for; the checkout date sent upstream is taken from the current clock.
    ''' </summary>
    Public Function RunTaskAsync(dTriggerTimestamp As Date, ByVal dicParameters As Dictionary(Of String, String), ByVal pspServiceProvider As IPluginServiceProvider) As Task Implements IScheduledTask2.RunTaskAsync

        Dim psServices As New PluginServices(pspServiceProvider)

        Log.LogDebug("Using date/time: " & dTriggerTimestamp.ToString("yyyy/MM/dd HH:mm:ss"))

        ' One web-service proxy and one PCS connection are kept for the whole run and disposed at
        ' the end. In the per-species branch, the same proxy is reused for every species upload.
        Using wsWebService As New PCSWS.PCSWebServices()

            Using scPCS As New SqlClient.SqlConnection(psServices.DatabaseService.PcsConnectionString)

                scPCS.Open()

                'Fix up any historical products with image-down null pack sizes
                Log.LogDebug("Fixing Product.fldProductShelfSize defaults")
                ' Runs before any product query, so existing rows report a PackSize of 0 rather
                ' than NULL. The later ConvertNullToZero checks still cover a NULL that appears
                ' between this update and the read.
                Database.ExecuteNonQuery(scPCS, "UPDATE [PRODUCT] SET [fldProductShelfSize] = 0 WHERE [fldProductShelfSize] IS NULL")

                Dim strSQL As String

                Log.LogDebug("DefaultAutoReplenishmentSingleOrder is " & CStr(psServices.Config.DefaultAutoReplenishmentSingleOrder))


                ' Chooses between a single order covering every eligible product and one
                ' query-and-upload cycle per species.
                If psServices.Config.DefaultAutoReplenishmentSingleOrder Then

                    'Original SQL

                    strSQL = "SELECT dbo.PRODUCT.fldProductEANBarcode AS EAN, " & _
                        "dbo.PRODUCT.fldProductDescription AS Product, " & _
                                    " dbo.PRODUCT.fldProductMinLevel AS [Min], " & _
                        "dbo.PRODUCT.fldProductMinLevel2 AS [Min2], " & _
                        "dbo.PRODUCT.fldProductMaxLevel AS [Max], " & _
                        "dbo.PRODUCT.fldProductMaxLevel2 AS [Max2], " & _
                        "CASE WHEN dbo.PRODUCT.fldProductLevel < 0 THEN 0 ELSE dbo.PRODUCT.fldProductLevel END AS [Current], " & _
                        "dbo.PRODUCT.fldProductMaxLevel - dbo.PRODUCT.fldProductMinLevel AS Produce, " & _
                        "dbo.PRODUCT.fldProductMaxLevel - (CASE WHEN dbo.PRODUCT.fldProductLevel < 0 THEN 0 ELSE dbo.PRODUCT.fldProductLevel END) AS QTY, " & _
                        "dbo.PRODUCTTYPE.fldProductTypeDescription AS Type, " & _
                        "dbo.PRODUCT.fldProductLastPrint AS [Print], " & _
                        "dbo.PRODUCT.fldProductLastWarning AS [Warning], " & _
                        "dbo.PRODUCT.fldProductMaxLevel2 - dbo.PRODUCT.fldProductMinLevel2 AS Produce2, " & _
                        "dbo.PRODUCT.fldProductMaxLevel2 - (CASE WHEN dbo.PRODUCT.fldProductLevel < 0 THEN 0 ELSE dbo.PRODUCT.fldProductLevel END) AS QTY2, " & _
                        "dbo.PRODUCT.fldProductLevelDays AS Days1, " & _
                        "dbo.PRODUCT.fldProductLevelDays2 AS Days2, " & _
                        "dbo.PRODUCT.fldProductShelfSize AS PackSize " & _
                    "FROM  dbo.PRODUCT INNER JOIN " & _
                    "dbo.PRODUCTTYPE ON dbo.PRODUCT.fldProductTypeID = dbo.PRODUCTTYPE.fldProductTypeID " & _
                    "WHERE (dbo.PRODUCT.fldProductMaxLevel > 0) AND (dbo.PRODUCT.fldProductActive = 1) " & _
                        "AND ISNULL(dbo.PRODUCT.[fldProductHideReplenishment], 0) = 0 " & _
                    "ORDER BY dbo.PRODUCT.fldSpecieCode, dbo.PRODUCT.fldProductDescription"

                    ' Only the first table of the result set is read.
                    Using dsProducts As DataSet = Database.ExecuteDataSet(scPCS, strSQL)

                        ' With no qualifying products, nothing is logged or sent in this branch.
                        If dsProducts.Tables(0).Rows.Count > 0 Then

                            Using dtOrder As New DataTable("tblProducts")

                                Dim X As Integer
                                Dim Y As Integer
                                Dim drColumn As DataRow

                                ' With Sunday as the first day, Weekday returns 1 for Sunday
                                ' through 7 for Saturday, so a Wednesday trigger gives 4.
                                Dim CheckDay As Integer = Weekday(dTriggerTimestamp, FirstDayOfWeek.Sunday)

                                ' Columns are created from their names only, so they take the
                                ' default String type. Every value copied in, including QTY, is
                                ' held as text in the outgoing table.
                                For X = 0 To dsProducts.Tables(0).Columns.Count - 1
                                    dtOrder.Columns.Add(New DataColumn(dsProducts.Tables(0).Columns(X).ColumnName))
                                Next

                                For Y = 0 To dsProducts.Tables(0).Rows.Count - 1
                                    drColumn = dtOrder.NewRow
                                    For X = 0 To dsProducts.Tables(0).Columns.Count - 1
                                        drColumn(X) = dsProducts.Tables(0).Rows(Y)(X)
                                    Next
                                    ' Resets the copied QTY so that a product whose day strings do
                                    ' not contain today's digit stays at 0 and is left out of the
                                    ' order.
                                    drColumn("QTY") = 0

                                    ' Days1 is treated as a string of weekday digits. Days1 "135"
                                    ' with CheckDay 3 matches, so this level is ordered on Sunday,
                                    ' Tuesday and Thursday.
                                    If InStr(1, dsProducts.Tables(0).Rows(Y)("Days1"), CheckDay.ToString) > 0 Then

                                        If psServices.Config.DefaultAutoReplenishmentUseMin Then

                                            ' With the minimum rule on, an order is placed only
                                            ' when stock is at or below Min; otherwise this level
                                            ' contributes 0.
                                            If dsProducts.Tables(0).Rows(Y)("Min") >= dsProducts.Tables(0).Rows(Y)("Current") Then
                                                If ConvertNullToZero(dsProducts.Tables(0).Rows(Y)("PackSize")) > 0 Then
                                                    ' Rounds the shortfall up to the next whole pack
                                                    ' above it. QTY 17 with PackSize 6 gives Fix(2.83) =
                                                    ' 2, plus 1 is 3, times 6 is 18; QTY 18 gives (3 +
                                                    ' 1) × 6 = 24.
                                                    drColumn("QTY") = (Fix(dsProducts.Tables(0).Rows(Y)("QTY") / dsProducts.Tables(0).Rows(Y)("PackSize")) + 1) * dsProducts.Tables(0).Rows(Y)("PackSize")
                                                Else
                                                    ' A pack size of 0 (or NULL) skips rounding and
                                                    ' orders the raw shortfall.
                                                    drColumn("QTY") = dsProducts.Tables(0).Rows(Y)("QTY")
                                                End If
                                            Else
                                                drColumn("QTY") = 0
                                            End If
                                        Else
                                            If ConvertNullToZero(dsProducts.Tables(0).Rows(Y)("PackSize")) > 0 Then
                                                drColumn("QTY") = (Fix(dsProducts.Tables(0).Rows(Y)("QTY") / dsProducts.Tables(0).Rows(Y)("PackSize")) + 1) * dsProducts.Tables(0).Rows(Y)("PackSize")
                                            Else
                                                drColumn("QTY") = dsProducts.Tables(0).Rows(Y)("QTY")
                                            End If
                                        End If

                                    End If

                                    ' The second level is checked after the first and overwrites
                                    ' QTY. When both day strings contain today, the Days2 result
                                    ' wins, even a 0 from the minimum test.
                                    If InStr(1, dsProducts.Tables(0).Rows(Y)("Days2"), CheckDay.ToString) > 0 Then

                                        If psServices.Config.DefaultAutoReplenishmentUseMin Then

                                            ' The threshold uses Min2, but the quantity comes from
                                            ' QTY2, which is Max2 minus the clamped current level.
                                            If dsProducts.Tables(0).Rows(Y)("Min2") >= dsProducts.Tables(0).Rows(Y)("Current") Then
                                                If ConvertNullToZero(dsProducts.Tables(0).Rows(Y)("PackSize")) > 0 Then
                                                    drColumn("QTY") = (Fix(dsProducts.Tables(0).Rows(Y)("QTY2") / dsProducts.Tables(0).Rows(Y)("PackSize")) + 1) * dsProducts.Tables(0).Rows(Y)("PackSize")
                                                Else
                                                    drColumn("QTY") = dsProducts.Tables(0).Rows(Y)("QTY2")
                                                End If
                                            Else
                                                drColumn("QTY") = 0
                                            End If
                                        Else
                                            If ConvertNullToZero(dsProducts.Tables(0).Rows(Y)("PackSize")) > 0 Then
                                                drColumn("QTY") = (Fix(dsProducts.Tables(0).Rows(Y)("QTY2") / dsProducts.Tables(0).Rows(Y)("PackSize")) + 1) * dsProducts.Tables(0).Rows(Y)("PackSize")
                                            Else
                                                drColumn("QTY") = dsProducts.Tables(0).Rows(Y)("QTY2")
                                            End If
                                        End If

                                    End If

                                    ' QTY holds text, so this comparison relies on late-bound
                                    ' conversion to a number. Only rows with a positive quantity
                                    ' become order lines.
                                    If drColumn("QTY") > 0 Then

                                        dtOrder.Rows.Add(drColumn)

                                    End If

                                Next

                                If dtOrder.Rows.Count > 0 Then

                                    Log.LogInfo("Uploading order to remote site")
                                    Log.LogDebugTable("Data being sent:", dtOrder)
                                    ' The endpoint is read from configuration and set just before
                                    ' each upload.
                                    wsWebService.Url = psServices.Config.DefaultHQWebService

                                    ' Sends the order table, the remote company ID and a checkout
                                    ' date of now plus the configured number of days. A run at
                                    ' 06:00 on a Monday with AddDays 2 sends Wednesday 06:00.
                                    Dim oidResult As PCSWS.OrderInsertDetails = wsWebService.InsertNewOrderWithDate(dtOrder, psServices.Config.RemoteOrdersRemoteSMSCompanyID, Date.Now.AddDays(psServices.Config.RemoteOrdersCheckoutAddDays))

                                    ' Replenishment is recorded only when a result comes back
                                    ' marked successful. The order ID, PO number and ordered date
                                    ' stored locally come from that remote result.
                                    If oidResult IsNot Nothing AndAlso oidResult.Success Then

                                        If psServices.Config.EnableReplenishmentRecording Then
                                            ' record replenishment
                                            ' we must get this from SMS, as 'scPCS' is the locally installed PCS, and EANs may be utilised on a number of disparate systems through the one network
                                            RecordReplenishment(psServices, scPCS, dtOrder, psServices.Config.RemoteOrdersLocalSMSCompanyID, oidResult.OrderID, oidResult.PONumber, oidResult.OrderedDate)
                                        End If

                                        Log.LogInfo(dtOrder.Rows.Count & " order lines uploaded")
                                    Else

                                        ' A rejected or null result is only logged; no exception
                                        ' is raised and the run carries on.
                                        Log.LogError("Order failed to import on remote system")

                                    End If

                                Else

                                    Log.LogInfo("No items to replenish")

                                End If

                            End Using

                        End If

                    End Using

                Else

                    ' Each species row drives its own product query, quantity calculation and
                    ' upload, so one run can create several remote orders.
                    Using dtSpecies As DataTable = Database.ExecuteDataTable(scPCS, "SELECT * FROM SPECIE")

                        For Each drSpecie As DataRow In dtSpecies.Rows

                            ' Unlike the single-order query, levels are not clamped to 0 here and
                            ' Min2 is not selected. The minimum rule below therefore works through
                            ' Produce and Produce2.
                            strSQL = "SELECT dbo.PRODUCT.fldProductEANBarcode AS EAN, " & _
                            "dbo.PRODUCT.fldProductDescription AS Product, " & _
                                        " dbo.PRODUCT.fldProductMinLevel AS [Min], " & _
                            "dbo.PRODUCT.fldProductMaxLevel AS [Max], " & _
                            "dbo.PRODUCT.fldProductLevel AS [Current], " & _
                            "dbo.PRODUCT.fldProductMaxLevel - dbo.PRODUCT.fldProductMinLevel AS Produce, " & _
                            "dbo.PRODUCT.fldProductMaxLevel - dbo.PRODUCT.fldProductLevel AS QTY, " & _
                            "dbo.PRODUCTTYPE.fldProductTypeDescription AS Type, " & _
                            "dbo.PRODUCT.fldProductLastPrint AS [Print], " & _
                            "dbo.PRODUCT.fldProductLastWarning AS [Warning], " & _
                            "dbo.PRODUCT.fldProductMaxLevel2 - dbo.PRODUCT.fldProductMinLevel2 AS Produce2, " & _
                            "dbo.PRODUCT.fldProductMaxLevel2 - dbo.PRODUCT.fldProductLevel AS QTY2, " & _
                            "dbo.PRODUCT.fldProductLevelDays AS Days1, " & _
                            "dbo.PRODUCT.fldProductLevelDays2 AS Days2, " & _
                            "dbo.PRODUCT.fldProductShelfSize AS PackSize " & _
                        "FROM  dbo.PRODUCT INNER JOIN " & _
                        "dbo.PRODUCTTYPE ON dbo.PRODUCT.fldProductTypeID = dbo.PRODUCTTYPE.fldProductTypeID " & _
                        "WHERE (dbo.PRODUCT.fldProductMaxLevel > 0) AND (dbo.PRODUCT.fldProductActive = 1) " & _
                            "AND (dbo.PRODUCT.fldSpecieCode = @fldSpecieCode) " & _
                            "AND ISNULL(dbo.PRODUCT.[fldProductHideReplenishment], 0) = 0 " & _
                        "ORDER BY dbo.PRODUCT.fldSpecieCode, dbo.PRODUCT.fldProductDescription"

                            ' The species code is passed as an Int parameter into the shared query
                            ' text.
                            Using dsProducts As DataSet = Database.ExecuteDataSet(scPCS, strSQL, Database.Param("@fldSpecieCode", SqlDbType.Int, drSpecie("fldSpecieCode")))

                                If dsProducts.Tables(0).Rows.Count > 0 Then

                                    Using dtOrder As New DataTable("tblProducts")

                                        Dim X As Integer
                                        Dim Y As Integer
                                        Dim drColumn As DataRow

                                        Dim CheckDay As Integer = Weekday(dTriggerTimestamp, FirstDayOfWeek.Sunday)

                                        For X = 0 To dsProducts.Tables(0).Columns.Count - 1
                                            dtOrder.Columns.Add(New DataColumn(dsProducts.Tables(0).Columns(X).ColumnName))
                                        Next

                                        For Y = 0 To dsProducts.Tables(0).Rows.Count - 1
                                            drColumn = dtOrder.NewRow
                                            For X = 0 To dsProducts.Tables(0).Columns.Count - 1
                                                drColumn(X) = dsProducts.Tables(0).Rows(Y)(X)
                                            Next
                                            drColumn("QTY") = 0

                                            If InStr(1, dsProducts.Tables(0).Rows(Y)("Days1"), CheckDay.ToString) > 0 Then
                                                If psServices.Config.DefaultAutoReplenishmentUseMin Then

                                                    ' QTY >= Produce means Max − Level >= Max − Min,
                                                    ' which is the same as Level <= Min. Max 50, Min 20,
                                                    ' level 15 gives 35 >= 30, so an order is placed;
                                                    ' level 25 gives 25 < 30, so the quantity is 0.
                                                    If dsProducts.Tables(0).Rows(Y)("QTY") >= dsProducts.Tables(0).Rows(Y)("Produce") Then
                                                        If ConvertNullToZero(dsProducts.Tables(0).Rows(Y)("PackSize")) > 0 Then
                                                            drColumn("QTY") = (Fix(dsProducts.Tables(0).Rows(Y)("QTY") / dsProducts.Tables(0).Rows(Y)("PackSize")) + 1) * dsProducts.Tables(0).Rows(Y)("PackSize")
                                                        Else
                                                            drColumn("QTY") = dsProducts.Tables(0).Rows(Y)("QTY")
                                                        End If
                                                    Else
                                                        drColumn("QTY") = 0
                                                    End If
                                                Else
                                                    If ConvertNullToZero(dsProducts.Tables(0).Rows(Y)("PackSize")) > 0 Then
                                                        drColumn("QTY") = (Fix(dsProducts.Tables(0).Rows(Y)("QTY") / dsProducts.Tables(0).Rows(Y)("PackSize")) + 1) * dsProducts.Tables(0).Rows(Y)("PackSize")
                                                    Else
                                                        drColumn("QTY") = dsProducts.Tables(0).Rows(Y)("QTY")
                                                    End If
                                                End If
                                            End If

                                            ' As in the single-order branch, a Days2 match
                                            ' replaces whatever the Days1 check produced.
                                            If InStr(1, dsProducts.Tables(0).Rows(Y)("Days2"), CheckDay.ToString) > 0 Then
                                                If psServices.Config.DefaultAutoReplenishmentUseMin Then

                                                    ' The same rearrangement applies to the second
                                                    ' level: QTY2 >= Produce2 holds exactly when the
                                                    ' level is at or below Min2.
                                                    If dsProducts.Tables(0).Rows(Y)("QTY2") >= dsProducts.Tables(0).Rows(Y)("Produce2") Then
                                                        If ConvertNullToZero(dsProducts.Tables(0).Rows(Y)("PackSize")) > 0 Then
                                                            drColumn("QTY") = (Fix(dsProducts.Tables(0).Rows(Y)("QTY2") / dsProducts.Tables(0).Rows(Y)("PackSize")) + 1) * dsProducts.Tables(0).Rows(Y)("PackSize")
                                                        Else
                                                            drColumn("QTY") = dsProducts.Tables(0).Rows(Y)("QTY2")
                                                        End If
                                                    Else
                                                        drColumn("QTY") = 0
                                                    End If
                                                Else
                                                    If ConvertNullToZero(dsProducts.Tables(0).Rows(Y)("PackSize")) > 0 Then
                                                        drColumn("QTY") = (Fix(dsProducts.Tables(0).Rows(Y)("QTY2") / dsProducts.Tables(0).Rows(Y)("PackSize")) + 1) * dsProducts.Tables(0).Rows(Y)("PackSize")
                                                    Else
                                                        drColumn("QTY") = dsProducts.Tables(0).Rows(Y)("QTY2")
                                                    End If
                                                End If
                                            End If

                                            ' Only positive quantities are added, so a species
                                            ' whose products are all 0 reaches the "No items" log
                                            ' instead of an upload.
                                            If drColumn("QTY") > 0 Then
                                                dtOrder.Rows.Add(drColumn)
                                            End If

                                        Next

                                        If dtOrder.Rows.Count > 0 Then

                                            Log.LogInfo("Uploading order for """ & drSpecie("fldSpecieDescription") & """ to remote site")
                                            Log.LogDebugTable("Data being sent:", dtOrder)
                                            wsWebService.Url = psServices.Config.DefaultHQWebService

                                            ' Each species is a separate remote order with its own
                                            ' order ID and PO, and each is recorded separately
                                            ' below.
                                            Dim oidResult As PCSWS.OrderInsertDetails = wsWebService.InsertNewOrderWithDate(dtOrder, psServices.Config.RemoteOrdersRemoteSMSCompanyID, Date.Now.AddDays(psServices.Config.RemoteOrdersCheckoutAddDays))

                                            If oidResult IsNot Nothing AndAlso oidResult.Success Then

                                                If psServices.Config.EnableReplenishmentRecording Then
                                                    ' record replenishment
                                                    ' we must get this from SMS, as 'scPCS' is the locally installed PCS, and EANs may be utilised on a number of disparate systems through the one network
                                                    RecordReplenishment(psServices, scPCS, dtOrder, psServices.Config.RemoteOrdersLocalSMSCompanyID, oidResult.OrderID, oidResult.PONumber, oidResult.OrderedDate)
                                                End If

                                                Log.LogInfo(dtOrder.Rows.Count & " order lines uploaded")

                                            Else

                                                Log.LogError("Order failed to import on remote system")

                                            End If

                                        Else

                                            Log.LogInfo("No items to replenish for """ & drSpecie("fldSpecieDescription") & """")

                                        End If


                                    End Using

                                End If

                            End Using

                        Next

                    End Using

                End If

                ' The Using block would also close the connection; the explicit Close just ends it
                ' before the proxy is disposed.
                scPCS.Close()

            End Using

        End Using

        ' Any exception from the work above is thrown directly from this call rather than through
        ' the returned task.
        Return Task.CompletedTask

    End Function

    ''' <summary>
    ''' Turns Nothing or DBNull into 0 and returns any other value unchanged, so the pack-size
    ''' checks compare against a number.
    ''' </summary>
    Private Function ConvertNullToZero(objData As Object) As Object

        If objData Is Nothing OrElse TypeOf objData Is DBNull Then
            Return 0
        Else
            Return objData
        End If

    End Function

    ''' <summary>
    ''' Records Replenishment in the Replenishment and ReplenishmentItem tables.
    ''' </summary>
    Private Sub RecordReplenishment(psServices As PluginServices, scConnectionPCS As SqlClient.SqlConnection, dtOrder As DataTable, intCompanyID As Integer, intOrderID As Integer, strPO As String, dtOrderDate As Date)

        ' A separate SMS connection is opened for the header and item inserts. The PCS connection
        ' passed in is still open and is used only to read EAN-to-code pairs.
        Using scConnectionSMS As New SqlClient.SqlConnection(psServices.DatabaseService.SmsConnectionString)

            scConnectionSMS.Open()

            ' The map is built before the header is inserted, so a failure while reading it leaves
            ' no header row behind.
            Dim dicEANToProductID As Dictionary(Of String, Integer) = GetEANToProductIDDictionary(scConnectionPCS, scConnectionSMS)

            'create replenishment order
            Dim gReplenishmentID As Guid = CreateReplenishment(scConnectionSMS, intOrderID, strPO, intCompanyID, dtOrderDate)

            For Each drItem As DataRow In dtOrder.Rows

                ' Order lines whose EAN has no SMS product ID are skipped without logging, so the
                ' header can end up with fewer items than lines uploaded.
                If dicEANToProductID.ContainsKey(drItem("EAN")) Then

                    ' record replenishment OrderLine
                    RecordReplenishmentOrdered(scConnectionSMS, gReplenishmentID, dicEANToProductID.Item(drItem("EAN")), drItem("QTY"), 0)

                End If

            Next

            scConnectionSMS.Close()

        End Using

    End Sub

    ''' <summary>
    ''' Joins two lookups, EAN to product code from PCS and PLU code to product ID from SMS, into
    ''' one EAN-to-product-ID map. Within each lookup, a later read replaces an earlier value for
    ''' the same key.
    ''' </summary>
    Private Function GetEANToProductIDDictionary(scConnectionPCS As SqlClient.SqlConnection, scConnectionSMS As SqlClient.SqlConnection) As Dictionary(Of String, Integer)

        Dim dicEANToPLU As New Dictionary(Of String, String)
        Dim dicPLUToProductID As New Dictionary(Of String, Integer)
        Dim dicEANToProductID As New Dictionary(Of String, Integer)
        Dim commandText As String

        ' Inactive PCS products are read first so that an active product sharing the same EAN
        ' overwrites them.
        commandText = "SELECT [fldProductEANBarcode], [fldProductCode] FROM [PRODUCT] WHERE [fldProductActive] = 0;"
        Using scmdReadDictionary As New SqlClient.SqlCommand(commandText, scConnectionPCS)
            Using sdrReader As SqlClient.SqlDataReader = scmdReadDictionary.ExecuteReader
                While sdrReader.Read = True
                    If dicEANToPLU.ContainsKey(sdrReader.Item(0)) = True Then
                        dicEANToPLU.Item(sdrReader.Item(0)) = sdrReader.Item(1)
                    Else
                        dicEANToPLU.Add(sdrReader.Item(0), sdrReader.Item(1))
                    End If
                End While
                sdrReader.Close()
            End Using
        End Using

        ' Products whose active flag is neither 0 nor 1 are never read by either query.
        commandText = "SELECT [fldProductEANBarcode], [fldProductCode] FROM [PRODUCT] WHERE [fldProductActive] = 1;"
        Using scmdReadDictionary As New SqlClient.SqlCommand(commandText, scConnectionPCS)
            Using sdrReader As SqlClient.SqlDataReader = scmdReadDictionary.ExecuteReader
                While sdrReader.Read = True
                    If dicEANToPLU.ContainsKey(sdrReader.Item(0)) = True Then
                        dicEANToPLU.Item(sdrReader.Item(0)) = sdrReader.Item(1)
                    Else
                        dicEANToPLU.Add(sdrReader.Item(0), sdrReader.Item(1))
                    End If
                End While
                sdrReader.Close()
            End Using
        End Using

        ' Inactive SMS products are loaded first so that an active product with the same PLU code
        ' takes priority.
        commandText = "SELECT [ProductPLUCode], [ProductID] FROM [PRODUCT] WHERE [ProductInactive] = 1;"
        Using scmdReadPLU As New SqlClient.SqlCommand(commandText, scConnectionSMS)
            Using sdrReader As SqlClient.SqlDataReader = scmdReadPLU.ExecuteReader
                While sdrReader.Read = True
                    If dicPLUToProductID.ContainsKey(sdrReader.Item(0)) = True Then
                        dicPLUToProductID.Item(sdrReader.Item(0)) = sdrReader.Item(1)
                    Else
                        dicPLUToProductID.Add(sdrReader.Item(0), sdrReader.Item(1))
                    End If
                End While
                sdrReader.Close()
            End Using
        End Using

        commandText = "SELECT [ProductPLUCode], [ProductID] FROM [PRODUCT] WHERE [ProductInactive] = 0;"
        Using scmdReadPLU As New SqlClient.SqlCommand(commandText, scConnectionSMS)
            Using sdrReader As SqlClient.SqlDataReader = scmdReadPLU.ExecuteReader
                While sdrReader.Read = True
                    If dicPLUToProductID.ContainsKey(sdrReader.Item(0)) = True Then
                        dicPLUToProductID.Item(sdrReader.Item(0)) = sdrReader.Item(1)
                    Else
                        dicPLUToProductID.Add(sdrReader.Item(0), sdrReader.Item(1))
                    End If
                End While
                sdrReader.Close()
            End Using
        End Using

        ' Only EANs whose product code also exists as an SMS PLU code reach the result. Each EAN
        ' key appears at most once, so Add cannot meet a duplicate here.
        For Each kvpItem As KeyValuePair(Of String, String) In dicEANToPLU
            If dicPLUToProductID.ContainsKey(kvpItem.Value) = True Then
                dicEANToProductID.Add(kvpItem.Key, dicPLUToProductID.Item(kvpItem.Value))
            End If
        Next

        Return dicEANToProductID

    End Function

    ''' <summary>
    ''' Inserts one active replenishment header and returns its ID for the item rows. The created
    ''' date is the ordered date returned by the remote service.
    ''' </summary>
    Private Function CreateReplenishment(scConnection As SqlClient.SqlConnection, intOrderID As Integer, strPO As String, intCompanyID As Integer, dtCreatedDate As Date) As Guid

        ' The ID is generated on the client so it can be returned without reading the row back.
        Dim gReplenishmentID As Guid = System.Guid.NewGuid
        Dim commandText As String

        commandText = "INSERT INTO [Replenishment] ([ReplenishmentID], [ReplenishmentOrderID], [ReplenishmentPO], [ReplenishmentCompanyID], [ReplenishmentIsActive], [ReplenishmentCreated])" & vbCrLf & _
                      "VALUES (@ReplenishmentID, @ReplenishmentOrderID, @ReplenishmentPO, @ReplenishmentCompanyID, @ReplenishmentIsActive, @ReplenishmentCreated);"
        Using scmdExecute As New SqlClient.SqlCommand(commandText, scConnection)
            scmdExecute.Parameters.Add("@ReplenishmentID", SqlDbType.UniqueIdentifier).Value = gReplenishmentID
            scmdExecute.Parameters.Add("@ReplenishmentOrderID", SqlDbType.Int).Value = intOrderID
            scmdExecute.Parameters.Add("@ReplenishmentPO", SqlDbType.NVarChar).Value = strPO
            scmdExecute.Parameters.Add("@ReplenishmentCompanyID", SqlDbType.Int).Value = intCompanyID
            scmdExecute.Parameters.Add("@ReplenishmentIsActive", SqlDbType.Bit).Value = True
            scmdExecute.Parameters.Add("@ReplenishmentCreated", SqlDbType.DateTime).Value = dtCreatedDate
            scmdExecute.ExecuteNonQuery()
        End Using

        Return gReplenishmentID

    End Function

    ''' <summary>
    ''' Inserts one ordered-quantity line under the given header and returns the new item's ID. The
    ''' caller above does not use the return value.
    ''' </summary>
    Private Function RecordReplenishmentOrdered(scConnection As SqlClient.SqlConnection, gReplenishmentID As Guid, intProductID As Integer, intQuantity As Integer, decWeight As Decimal) As Guid

        Dim gReplenishmentItemID As Guid = System.Guid.NewGuid
        Dim commandText As String

        commandText = "INSERT INTO [ReplenishmentItem] ([ReplenishmentItemID], [ReplenishmentID], [ReplenishmentItemProductID], [ReplenishmentItemOrdQty], [ReplenishmentItemOrdWgt])" & vbCrLf & _
                      "VALUES (@ReplenishmentItemID, @ReplenishmentID, @ReplenishmentItemProductID, @ReplenishmentItemOrdQty, @ReplenishmentItemOrdWgt);"
        Using scmdExecute As New SqlClient.SqlCommand(commandText, scConnection)
            scmdExecute.Parameters.Add("@ReplenishmentItemID", SqlDbType.UniqueIdentifier).Value = gReplenishmentItemID
            scmdExecute.Parameters.Add("@ReplenishmentID", SqlDbType.UniqueIdentifier).Value = gReplenishmentID
            scmdExecute.Parameters.Add("@ReplenishmentItemProductID", SqlDbType.Int).Value = intProductID
            scmdExecute.Parameters.Add("@ReplenishmentItemOrdQty", SqlDbType.Int).Value = intQuantity
            scmdExecute.Parameters.Add("@ReplenishmentItemOrdWgt", SqlDbType.Decimal).Value = decWeight
            scmdExecute.ExecuteNonQuery()
        End Using

        Return gReplenishmentItemID

    End Function

End Class
