' Marks pallets, cartons and transactions as sold in the plant control (PCS) database, using
' orders read from a second (SMS) database, and then recalculates the product, quantity and weight
' data stored on each pallet. The order pass runs first. It splits order item notes on commas,
' reduces each piece to its digits, and uses the result as a transaction ID or a pallet ID. The
' pallet pass then runs over recent pallets, so its totals see the sold flags set by the order
' pass. A failure on one order is logged, but a failure on one note piece or one ID is ignored
' without a log entry.
Imports System.Data.SqlClient
Imports System.Collections.Generic
Imports System.Text
Imports System.Threading.Tasks
Imports Valtatia.Logging
Imports PlantControlSystem.Service.DataContracts
<ScheduledTask2Attribute("Update Pallets Cartons Sold", Nothing, False)>
Public Class UpdatePalletsCartonsSold
    Implements IScheduledTask2

    ''' <summary>
    ''' All work runs synchronously before the completed task is returned, so a caller awaiting it
    ''' sees completion only after both passes. The order of the two calls matters, because
    ''' UpdatePalletInformation counts the fldPalletCartonSold flags that the order pass has just
    ''' set.
    ''' </summary>
    Public Function RunTaskAsync(ByVal dTriggerTimestamp As Date,
                                 ByVal dicParameters As Dictionary(Of String, String),
                                 ByVal pspServiceProvider As IPluginServiceProvider) As Task Implements IScheduledTask2.RunTaskAsync

        Dim psServices As PluginServices = New PluginServices(pspServiceProvider)

        Log.LogDebug("Using date/time: " & dTriggerTimestamp.ToString("yyyy/MM/dd HH:mm:ss"))

        UpdatePalletsCartonsSoldFromOrders(psServices, dTriggerTimestamp)

        UpdatePalletInformation(psServices, dTriggerTimestamp)

        Return Task.CompletedTask
    End Function

    ''' <summary>
    ''' The window runs from midnight 120 days before the trigger day up to, but not including,
    ''' midnight after it. For a trigger at 15:30 on day D, orders checked out between D-120 00:00
    ''' and D+1 00:00 are processed, so the whole trigger day is covered.
    ''' </summary>
    Sub UpdatePalletsCartonsSoldFromOrders(ByVal psServices As PluginServices, ByVal dtDate As Date)
        ' Both connections stay open for the whole order loop and are passed to every helper, so
        ' the helpers reuse them instead of opening their own.
        Using scConnectionPCS As New SqlConnection(psServices.DatabaseService.PcsConnectionString)
            Using scConnectionSMS As New SqlConnection(psServices.DatabaseService.SmsConnectionString)

                scConnectionPCS.Open()
                scConnectionSMS.Open()

                Dim strSQL As String

                strSQL = "SELECT OrderID FROM Orders WHERE OrderCheckoutDate >= @StartDate AND OrderCheckoutDate < @EndDate"

                Using dt_Orders As DataTable = Database.ExecuteDataTable(scConnectionSMS, strSQL, {
                    Database.Param("@StartDate", SqlDbType.DateTime, dtDate.Date.AddDays(-120)),
                    Database.Param("@EndDate", SqlDbType.DateTime, dtDate.Date.AddDays(1))
                })
                    ' Each order gets its own try block, so one failing order is logged and the
                    ' loop moves on to the next. Cartons and transactions are handled before
                    ' pallets for each order.
                    For Each drOrder As DataRow In dt_Orders.Rows
                        Try
                            ' Update cartons.
                            UpdatePalletCartonSoldFromOrder(scConnectionPCS, scConnectionSMS, CLng(drOrder.Item("OrderID")))

                            ' Update Pallet Sold.
                            UpdatePalletSoldFromOrder(scConnectionPCS, scConnectionSMS, CLng(drOrder.Item("OrderID")))

                        Catch ex As Exception
                            Log.LogError("Failed to update sold pallets/cartons for order " & CStr(drOrder.Item("OrderID")), ex)
                        End Try
                    Next
                End Using

                scConnectionSMS.Close()
                scConnectionPCS.Close()

            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Reads the item notes of one order that mention "transaction" or "serial" and treats each
    ''' comma-separated piece as a transaction ID. For example, the note "Serial 1234, 5678" becomes
    ''' the pieces "Serial 1234" and " 5678", which give the IDs 1234 and 5678.
    ''' </summary>
    Private Sub UpdatePalletCartonSoldFromOrder(scConnectionPCS As SqlConnection, scConnectionSMS As SqlConnection, lngOrderID As Long)
        Dim strSQL As String
        Dim strData As String
        Dim strSerialNo As String
        Dim arrDataSplit() As String

        strSQL = "SELECT OrderItemNote FROM dbo.OrdersDetails WHERE (OrderID = @OrderID) AND ((OrderItemNote LIKE '%transaction%') OR (OrderItemNote LIKE '%serial%'))"

        Using dtOrderDetail As DataTable = Database.ExecuteDataTable(scConnectionSMS, strSQL, {
            Database.Param("@OrderID", SqlDbType.Int, lngOrderID)
        })
            For Each drOrderDetails As DataRow In dtOrderDetail.Rows
                If Not IsDBNull(drOrderDetails.Item("OrderItemNote")) Then
                    Try
                        ' Remove all non-number characters.
                        arrDataSplit = Split(CStr(drOrderDetails.Item("OrderItemNote")), ",")
                        For Each strData In arrDataSplit
                            ' A piece with no digits becomes an empty string, so Long.Parse
                            ' throws. The surrounding catch swallows that, and the piece is
                            ' skipped.
                            strSerialNo = RemoveNonNumericCharacters(strData)

                            ' Every PalletDetails row that carries this transaction gets its
                            ' carton flag set. If no row matches, the statement simply changes
                            ' nothing.
                            Try
                                ' Update the Transacation under the Pallet Details.
                                Database.ExecuteNonQuery(scConnectionPCS, "UPDATE PalletDetails SET fldPalletCartonSold = 1 WHERE fldTransactionID = @fldTransactionID",
                        {
                            Database.Param("@fldTransactionID", SqlDbType.Int, Long.Parse(strSerialNo))
                        })


                            Catch ex As Exception
                                ' The serial number seems to be wrong.
                            End Try

                            ' The customer name is fetched again from SMS for every ID, and it
                            ' overwrites any existing transaction note. This update has its own
                            ' try block, so a failure of the PalletDetails update above does not
                            ' stop it.
                            Try
                                ' Update the Transaction information.
                                Database.ExecuteNonQuery(scConnectionPCS, "UPDATE [TRANSACTION] SET fldTransactionSold = 1, fldTransactionStateID = 3, fldTrasnactionNote = @fldTrasnactionNote WHERE fldTransactionID = @fldTransactionID",
                        {
                            Database.Param("@fldTrasnactionNote", SqlDbType.NVarChar, "Order No: " & CStr(lngOrderID) & " / Customer: " & GetOrderCustomer_SMS(scConnectionSMS, lngOrderID)),
                            Database.Param("@fldTransactionID", SqlDbType.Int, Long.Parse(strSerialNo))
                        })

                            Catch ex As Exception

                            End Try
                        Next
                    Catch ex As Exception

                    End Try
                End If
            Next
        End Using
    End Sub

    ''' <summary>
    ''' Reads the item notes of one order that mention "pallet" and treats each comma-separated
    ''' digit string as a pallet ID. For each one it sets the pallet's state and location, then
    ''' marks every transaction on that pallet as sold with the order note.
    ''' </summary>
    Private Sub UpdatePalletSoldFromOrder(scConnectionPCS As SqlConnection, scConnectionSMS As SqlConnection, lngOrderID As Long)
        Dim strSQL As String
        Dim strData As String
        Dim strPallet As String
        Dim drOrderDetail As DataRow
        Dim arrDataSplit() As String

        strSQL = "SELECT OrderItemNote FROM dbo.OrdersDetails WHERE (OrderID = @OrderID) AND (OrderItemNote LIKE '%pallet%')"

        Using dtOrderDetail As DataTable = Database.ExecuteDataTable(scConnectionSMS, strSQL, {
            Database.Param("@OrderID", SqlDbType.Int, lngOrderID)
        })
            For Each drOrderDetail In dtOrderDetail.Rows
                Try
                    ' Remove all non-number characters.
                    arrDataSplit = Split(CStr(drOrderDetail.Item("OrderItemNote")), ",")
                    For Each strData In arrDataSplit
                        strPallet = RemoveNonNumericCharacters(strData)

                        ' A pallet ID that matches no row updates nothing. A piece without digits
                        ' makes Long.Parse throw, and that piece is skipped.
                        Try
                            ' Update the Pallet if necessary.
                            Database.ExecuteNonQuery(scConnectionPCS, "UPDATE Pallet SET fldPalletState = 1, fldPalletLocationID = 1 WHERE fldPalletID = @fldPalletID",
                       {
                            Database.Param("@fldPalletID", SqlDbType.Int, Long.Parse(strPallet))
                       })


                        Catch ex As Exception
                            ' The pallet number seems to be wrong.
                        End Try

                        ' CLng of an empty string also throws here, so the transaction update runs
                        ' only for pieces that contain digits.
                        Try
                            ' Update the Transacation under the Pallet Details.
                            Call UpdatePalletCartonSoldWithOrderInfo(scConnectionPCS, scConnectionSMS, CLng(strPallet), lngOrderID)

                        Catch ex As Exception

                        End Try
                    Next
                Catch ex As Exception

                End Try
            Next
        End Using
    End Sub

    ''' <summary>
    ''' Marks every transaction listed under the pallet in PalletDetails as sold and writes the
    ''' order and customer note on each. The customer is looked up once per call, and a single
    ''' command is built and reused with new parameter values for each row. The PalletDetails carton
    ''' flags are not changed here. CheckPalletData later sets them for pallets whose state is 1, if
    ''' the pallet falls inside its 18-month window.
    ''' </summary>
    Private Sub UpdatePalletCartonSoldWithOrderInfo(scConnectionPCS As SqlConnection, scConnectionSMS As SqlConnection, lngPalletID As Long, lngOrderID As Long)
        Dim strOrderCustomer As String
        Dim strSQL As String

        strOrderCustomer = GetOrderCustomer_SMS(scConnectionSMS, lngOrderID)

        strSQL = "SELECT fldPalletID, fldTransactionID, fldPalletCartonSold FROM PalletDetails WHERE fldPalletID = @fldPalletID"

        Using dt_PalletDetails As DataTable = Database.ExecuteDataTable(scConnectionPCS, strSQL, {
            Database.Param("@fldPalletID", SqlDbType.Int, lngPalletID)
        })
            strSQL = "UPDATE [TRANSACTION] SET fldTransactionSold = 1, fldTransactionStateID = 3, fldTrasnactionNote = @fldTrasnactionNote WHERE fldTransactionID = @fldTransactionID"
            Using cSQLCommand As New SqlCommand(strSQL, scConnectionPCS)

                cSQLCommand.Parameters.Add(New SqlParameter("@fldTrasnactionNote", SqlDbType.NVarChar))
                cSQLCommand.Parameters.Add(New SqlParameter("@fldTransactionID", SqlDbType.Int))

                For Each drData As DataRow In dt_PalletDetails.Rows
                    cSQLCommand.Parameters("@fldTrasnactionNote").Value = "Order No: " & CStr(lngOrderID) & " / Customer: " & strOrderCustomer
                    ' The value comes straight from the DataRow. A NULL transaction ID is
                    ' therefore passed as SQL NULL and matches no transaction.
                    cSQLCommand.Parameters("@fldTransactionID").Value = drData.Item("fldTransactionID")
                    cSQLCommand.ExecuteNonQuery()
                Next
            End Using
        End Using


    End Sub

    ''' <summary>
    ''' Rechecks every pallet dated from midnight 18 months before the trigger day up to midnight
    ''' after it. CheckPalletData opens a new connection for each pallet.
    ''' </summary>
    Private Sub UpdatePalletInformation(ByVal psServices As PluginServices, ByVal dtDate As Date)

        ' Loop through all the Pallets, and do the following:
        '     TASK 1: Add the Pallet Quantities.
        'This task will make sure that all numbers are correct.
        Using dt_Pallet As DataTable = Database.ExecuteDataTablePCS(psServices, "SELECT * FROM Pallet WHERE fldPalletDateTime >= @DateFrom AND fldPalletDateTime < @DateTo", {
            Database.Param("@DateFrom", SqlDbType.DateTime, dtDate.Date.AddMonths(-18)),
            Database.Param("@DateTo", SqlDbType.DateTime, dtDate.Date.AddDays(1))
            })

            For Each dr_Pallet As DataRow In dt_Pallet.Rows
                CheckPalletData(psServices, CLng(dr_Pallet.Item("fldPalletID")))
            Next
        End Using

    End Sub

    ''' <summary>
    ''' Brings one pallet's stored data in line with its cartons. It fills NULL flags with 0,
    ''' propagates a sold pallet state to its cartons, and refreshes the product code and
    ''' description. It then either zeroes a fully sold pallet or recomputes quantity and weight
    ''' from its unsold cartons.
    ''' </summary>
    Public Sub CheckPalletData(ByVal psServices As PluginServices, ByVal lngPalletID As Long)
        Dim strSQL As String
        Dim oProductCode As Object
        Dim strProductCode As String
        Dim strProductDescription As String


        Using scConnection As New SqlConnection(psServices.DatabaseService.PcsConnectionString)
            scConnection.Open()

            ' Update Pallet and PalletDetails tables which have a NULL value under the fldPalletCartonSold column to 0.
            Database.ExecuteNonQuery(scConnection, "UPDATE PalletDetails SET fldPalletCartonSold = 0 WHERE fldPalletCartonSold IS NULL", New SqlParameter() {})
            ' These two updates fill NULL flags across the whole tables, not only this pallet, and
            ' they repeat for every pallet checked. Afterwards, CBool below reads 0 or 1 rather
            ' than DBNull. The "<> 1" filters further down also need this, because a NULL flag
            ' would match neither "= 1" nor "<> 1".
            Database.ExecuteNonQuery(scConnection, "UPDATE Pallet SET fldPalletState = 0 WHERE fldPalletState IS NULL", New SqlParameter() {})

            ' First Check if Pallet State = 1, because if is SOLD, then the details need to be update.
            ' NOTE: Please note that the Trigger updates the connected Cartons under PalletDetails.
            If CBool(Database.ExecuteScalar(scConnection, "SELECT [fldPalletState] FROM [Pallet] WHERE [fldPalletID] = @fldPalletID",
                {
                Database.Param("@fldPalletID", SqlDbType.Int, lngPalletID)
            })) Then
                ' Once every carton row of a sold pallet is flagged, the unsold count below is
                ' zero, and the pallet takes the sold branch.
                Database.ExecuteNonQuery(scConnection, "UPDATE PalletDetails SET fldPalletCartonSold = 1 WHERE fldPalletID = @fldPalletID",
                    {
                        Database.Param("@fldPalletID", SqlDbType.Int, lngPalletID)
                    })
            End If

            ' TASK 1: Determine the Product Code
            strSQL = "SELECT t.[fldProductCode] FROM [PalletDetails] pd INNER JOIN [TRANSACTION] t ON pd.[fldTransactionID] = t.[fldTransactionID] WHERE pd.[fldPalletID] = @fldPalletID GROUP BY t.[fldProductCode]"
            ' GROUP BY yields one row per distinct product code on the pallet, and ExecuteScalar
            ' keeps only the first. With mixed products, only one code is used, and no ORDER BY
            ' fixes which one. A pallet with no joined details gives no value, and its existing
            ' code is kept.
            oProductCode = Database.ExecuteScalar(scConnection, strSQL, {
                Database.Param("@fldPalletID", SqlDbType.Int, lngPalletID)
            })

            If oProductCode IsNot Nothing AndAlso Not (TypeOf (oProductCode) Is DBNull) Then
                ' TASK 2: Update the Pallet Product Code.
                strSQL = "UPDATE Pallet SET fldPalletProductCode = @fldPalletProductCode WHERE fldPalletID = @fldPalletID"
                ' The code is then read back from Pallet, with NULL turned into an empty string,
                ' and used to look up the product description. If no product matches, CStr yields
                ' Nothing, and the If expression writes NULL into the pallet's description.
                Database.ExecuteNonQuery(scConnection, strSQL, {
                    Database.Param("@fldPalletProductCode", SqlDbType.NVarChar, oProductCode),
                    Database.Param("@fldPalletID", SqlDbType.Int, lngPalletID)
                })
            End If

            ' TASK 3: Collect the Product Code.
            strProductCode = CStr(ConvertNullToEmptyString(Database.ExecuteScalar(scConnection, "SELECT [fldPalletProductCode] FROM [Pallet] WHERE [fldPalletID] = @fldPalletID",
                {
            Database.Param("@fldPalletID", SqlDbType.Int, lngPalletID)
            })))

            ' TASK 4: Collect the Product Description.
            strProductDescription = CStr(Database.ExecuteScalar(scConnection, "SELECT [fldProductDescription] FROM [Product] WHERE [fldProductCode] = @fldProductCode",
                {
            Database.Param("@fldProductCode", SqlDbType.NVarChar, strProductCode)
            }))


            ' TASK 4: Update the Pallet Product Description.
            Database.ExecuteNonQuery(scConnection, "UPDATE Pallet SET fldPalletProductDescription = @fldPalletProductDescription WHERE fldPalletID = @fldPalletID",
                {
            Database.Param("@fldPalletProductDescription", SqlDbType.NVarChar, If(CObj(strProductDescription), DBNull.Value)),
            Database.Param("@fldPalletID", SqlDbType.Int, lngPalletID)
            })


            ' Counts cartons that are not marked sold. The count is also zero when the pallet has
            ' no PalletDetails rows at all, so an empty pallet is treated as sold. For example,
            ' three detail rows all flagged 1 give 0 and take the sold branch.
            strSQL = "SELECT COUNT(*) FROM PalletDetails WHERE fldPalletCartonSold <> 1 AND fldPalletID = @fldPalletID"
            If CInt(Database.ExecuteScalar(scConnection, strSQL,
                {
                Database.Param("@fldPalletID", SqlDbType.Int, lngPalletID)
            })) = 0 Then
                ' Pallet must be sold, and that all Cartons are sold. Therefore will make sure that there wont be any Cartons under the Pallet Details.
                strSQL = "UPDATE Pallet SET fldPalletQuantity = 0, fldPalletWeight = 0, fldPalletState = 1, fldPalletLocationID = 1 WHERE fldPalletID = @fldPalletID"
                ' A sold pallet keeps no quantity or weight, and its state and location are set to
                ' the same values the order pass uses for sold pallets.
                Database.ExecuteNonQuery(scConnection, strSQL,
                    {
                Database.Param("@fldPalletID", SqlDbType.Int, lngPalletID)
                    })
            Else
                ' Pallet is not sold.
                strSQL = "SELECT SUM(t.fldTransactionNetWeight) AS TotalWeight, COUNT(pd.fldTransactionID) AS TotalCount FROM PalletDetails pd INNER JOIN [TRANSACTION] t ON pd.fldTransactionID = t.fldTransactionID WHERE pd.fldPalletCartonSold <> 1 AND pd.fldPalletID = @fldPalletID"

                ' The aggregate has no GROUP BY, so it returns exactly one row. If the join finds
                ' no transactions, that row has a NULL weight and a count of 0.
                Using dt As DataTable = Database.ExecuteDataTable(scConnection, strSQL,
                        {
                        Database.Param("@fldPalletID", SqlDbType.Int, lngPalletID)
                        })
                    If dt.Rows.Count > 0 Then
                        ' Total Carton Weight.
                        strSQL = "UPDATE Pallet SET fldPalletQuantity = @fldPalletQuantity , fldPalletWeight = @fldPalletWeight WHERE fldPalletID = @fldPalletID"
                        ' For example, two unsold cartons with net weights 10.5 and 12 set the
                        ' quantity to 2 and the weight to 22.5.
                        Database.ExecuteNonQuery(scConnection, strSQL,
                                        {
                                        Database.Param("@fldPalletQuantity", SqlDbType.Int, dt.Rows(0).Item("TotalCount")),
                                            Database.Param("@fldPalletWeight", SqlDbType.Decimal, dt.Rows(0).Item("TotalWeight")),
                                        Database.Param("@fldPalletID", SqlDbType.Int, lngPalletID)
                                        })
                    End If
                End Using
            End If

            scConnection.Close()
        End Using


    End Sub

    ''' <summary>
    ''' Every non-digit is removed and the digits are joined, so "P-00123" gives "00123", which
    ''' parses to 123, and "T12-34" gives "1234". A new Regex is built on each call.
    ''' </summary>
    Private Function RemoveNonNumericCharacters(strData As String) As String
        Dim objRegEx As New System.Text.RegularExpressions.Regex("[^0-9]")
        Return objRegEx.Replace(strData, String.Empty)
    End Function

    Private Function GetOrderCustomer_SMS(scConnectionSMS As SqlConnection, lngOrderID As Long) As String
        '================================================================
        ' PURPOSE:   Get the Order customer by passing the Order ID
        '================================================================

        Dim strSQL As String

        strSQL = "SELECT dbo.Company.CompanyName FROM dbo.Orders INNER JOIN dbo.Company ON dbo.Orders.CompanyID = dbo.Company.CompanyID WHERE (dbo.Orders.OrderID = @OrderID)"

        Using dt As DataTable = Database.ExecuteDataTable(scConnectionSMS, strSQL, {
            Database.Param("@OrderID", SqlDbType.Int, lngOrderID)
        })
            ' Returns an empty string both when the order has no matching company row and when the
            ' company name is NULL, so callers can always concatenate the result.
            If dt.Rows.Count > 0 Then
                GetOrderCustomer_SMS = CStr(ConvertNullToEmptyString(dt.Rows(0).Item("CompanyName")))
            Else
                GetOrderCustomer_SMS = String.Empty
            End If
        End Using
    End Function

    ''' <summary>
    ''' Returns an empty string for Nothing or DBNull and returns any other value unchanged. The
    ''' result is typed Object, so callers still apply CStr.
    ''' </summary>
    Private Function ConvertNullToEmptyString(objData As Object) As Object
        If objData Is Nothing OrElse TypeOf (objData) Is DBNull Then
            ConvertNullToEmptyString = String.Empty
        Else
            ConvertNullToEmptyString = objData
        End If
    End Function
End Class
