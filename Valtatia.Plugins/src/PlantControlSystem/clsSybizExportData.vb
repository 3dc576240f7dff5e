Option Compare Text
Imports PlantControlSystem.Service.DataContracts
Imports Valtatia.Barcoding
Imports Valtatia.Logging
Imports System.Data.SqlClient
Namespace PlantControlSystem
''' <summary>
''' Copies finished work from the PCS and SMS databases into Sybiz. Purchase order receipts become
''' purchase deliveries, exported SMS sales orders become sales deliveries, stocktake counts become
''' one stocktake per location, and grouped stock movements become stock transfers. Each export
''' reads the ConnectionStringSybiz and ConnectionStringSybizTransfer settings from PCS config,
''' loads its source rows and lookups (Sybiz orders, locations, products) into DataSets, then writes
''' headers and lines through the transfer connection. A header is created on the first row that
''' needs it and closed by an update after its lines. Source rows are then flagged (exported,
''' inactive, Committed, PalletID -99) so the next run's filters skip them.
''' </summary>
Public Class clsSybizExportData

    ''' <summary>
    ''' Exports each PCS purchase order that is completed but not yet exported as a purchase
    ''' delivery, then flags the order. Returns True on success and also when the
    ''' ConnectionStringSybiz setting is empty, because the result is set before the early exit.
    ''' Returns False only when an exception reaches the outer Catch. strSMSConnectionString is used
    ''' only to turn a linked sale order id into its number for the delivery note.
    ''' </summary>
    Friend Shared Function Export_PurchaseOrders(strPCSConnectionString As String, strSMSConnectionString As String) As Boolean
        Dim strSybizConnectionString As String
        Dim strQuery As String
        Dim dstOrder As DataSet
        Dim dstOrderDetail As DataSet
        Dim dstProduct As DataSet
        Dim guidOrderID As Guid
        Dim strOrderNumber As String
        Dim datOrderReceivedDate As Date
        Dim dstPO As DataSet
        Dim lngSupplierId As Integer
        Dim strSupplierReference As String
        Dim intSybizPurchaseDeliveryId As Integer
        Dim strDeliveryNote As String
        Dim strSONumber As String
        Dim intPurchaseOrderId As Integer
        Dim intPurchaseOrderLineId As Integer
        Dim intProductId As Integer
        Dim decQTY As Decimal
        Dim rows() As DataRow
        Dim strLocationRow() As DataRow
        Dim dstLocation As DataSet
        Dim strProductCode As String
        Dim strSerialNumber As String
        Dim strLocationName As String
        Dim intLocationId As Integer
        Dim intTimeDelay As Integer
        Dim strSybizTransferConnectionString As String

        Try
            ' Set first, so every exit except the outer Catch reports success, including the exit
            ' for an empty setting just below.
            Export_PurchaseOrders = True

            Using sqlPCSConnection As New SqlConnection(strPCSConnectionString)

                sqlPCSConnection.Open()

                strSybizConnectionString = clsPcsConfig.GetValue(sqlPCSConnection, "ConnectionStringSybiz")

                ' With no Sybiz connection string there is nowhere to export to, so the function
                ' leaves before reading any order data.
                If String.IsNullOrEmpty(strSybizConnectionString) Then
                    Exit Function
                End If

                ' The Sybiz connection is used only for reads. Every delivery insert and update
                ' goes through a connection built from this second setting.
                strSybizTransferConnectionString = clsPcsConfig.GetValue(sqlPCSConnection, "ConnectionStringSybizTransfer")

                'Retrieve supplier order
                'Check which are completed.
                strQuery = "SELECT OrderID, OrderNumber, OrderReceivedDate, OrderIsExported, OrderIsCompleted FROM " _
                    & "[Order] WHERE (OrderIsExported = @OrderIsExported) AND " _
                    & "(OrderIsCompleted = @OrderIsCompleted)"

                ' Header rows drive the per-order loop below. They use the same filter (not
                ' exported, completed) as the detail query, so both sets describe the same orders.
                Using sqlSupplierOrder As SqlCommand = SqlCommandFactory.Create(strQuery, sqlPCSConnection, Nothing)
                    With sqlSupplierOrder
                        .Parameters.AddWithValue("@OrderIsExported", False)
                        .Parameters.AddWithValue("@OrderIsCompleted", True)
                        Dim adp As SqlDataAdapter = New SqlDataAdapter(sqlSupplierOrder)
                        dstOrder = New DataSet
                        adp.Fill(dstOrder, "tTransactions")
                    End With
                End Using

                ' Detail rows for all pending orders are loaded once and filtered in memory per
                ' order and product. OrderShipTo2 supplies the receiving location name and
                ' SaleOrderID the linked sale order.
                strQuery = "SELECT [Order].OrderNumber, [Order].OrderShipTo2, OrderDetail.OrderDetailsQTY, OrderDetail.OrderDetailsQTYReceived, OrderDetail.OrderDetailsQTYWeightReceived, OrderDetail.ProductCode, [Order].OrderIsExported, [Order].OrderIsCompleted, OrderDetail.SaleOrderID " _
                            & "FROM [Order] INNER JOIN OrderDetail ON [Order].OrderID = OrderDetail.OrderID " _
                            & "WHERE ([Order].OrderIsExported = @OrderIsExported) And ([Order].OrderIsCompleted = @OrderIsCompleted)"

                Using sqlSupplierOrderDetail As SqlCommand = SqlCommandFactory.Create(strQuery, sqlPCSConnection, Nothing)
                    With sqlSupplierOrderDetail
                        .Parameters.AddWithValue("@OrderIsExported", False)
                        .Parameters.AddWithValue("@OrderIsCompleted", True)
                        Dim adp As SqlDataAdapter = New SqlDataAdapter(sqlSupplierOrderDetail)
                        dstOrderDetail = New DataSet
                        adp.Fill(dstOrderDetail, "tTransactions")
                    End With
                End Using

                'Retrieve Product Code
                strQuery = "SELECT Product.fldProductCode, ProductAdditional.ProductTraceble, " _
                           & "Product.fldProductDescription " _
                           & "FROM Product INNER JOIN ProductAdditional ON Product.fldProductCode = ProductAdditional.ProductCode"

                ' Only codes present in both Product and ProductAdditional are loaded. A PO line
                ' gets serial numbers only when its product code appears here exactly once.
                Using sqlProduct As SqlCommand = SqlCommandFactory.Create(strQuery, sqlPCSConnection, Nothing)
                    Dim adp As SqlDataAdapter = New SqlDataAdapter(sqlProduct)
                    dstProduct = New DataSet
                    adp.Fill(dstProduct, "Product")
                End Using

                ' All PCS data the loop needs is now in memory. Later PCS access opens fresh
                ' connections, per line for serials and per order for the exported flag.
                sqlPCSConnection.Close()
            End Using

            strDeliveryNote = ""

            Using sqlSybizConnection As New SqlConnection(strSybizConnectionString)

                sqlSybizConnection.Open()

                'Retrieve Locations
                strQuery = "SELECT LocationId, Code, Description FROM ic.Location"

                ' Sybiz locations are loaded once. A line's OrderShipTo2 text is matched against
                ' their Description, not their Code.
                Using sqlLocation As SqlCommand = SqlCommandFactory.Create(strQuery, sqlSybizConnection, Nothing)
                    Dim adp As SqlDataAdapter = New SqlDataAdapter(sqlLocation)
                    dstLocation = New DataSet
                    adp.Fill(dstLocation, "Location")
                End Using

                ' Produces one purchase delivery per PCS order. An exception inside this loop ends
                ' the remaining orders through the outer Catch, while orders already processed
                ' stay flagged as exported.
                For Each dtrOrder As DataRow In dstOrder.Tables(0).Rows

                    guidOrderID = dtrOrder("OrderID")
                    strOrderNumber = dtrOrder("OrderNumber")
                    datOrderReceivedDate = dtrOrder("OrderReceivedDate")

                    'Check if the entire record has been shipped.
                    strQuery = "SELECT PO.PurchaseOrderId, PO.SupplierId, PO.Reference, PO.PurchaseOrderNumber, " _
                        & "POL.PurchaseOrderLineId, POL.ProductCode, POL.ProductID FROM cr.PurchaseOrderExpanded AS PO " _
                        & "INNER JOIN cr.PurchaseOrderLineExpanded AS POL ON PO.PurchaseOrderId = POL.PurchaseOrderId " _
                        & "WHERE (PO.PurchaseOrderNumber = @PurchaseOrderNumber)"

                    ' Joins the Sybiz purchase order header to its lines by the PCS order number.
                    ' This gives one row per PO line, with SupplierId and Reference repeated on
                    ' every row.
                    Using sqlPO As SqlCommand = SqlCommandFactory.Create(strQuery, sqlSybizConnection, Nothing)
                        sqlPO.Parameters.AddWithValue("@PurchaseOrderNumber", strOrderNumber)
                        Dim adp As SqlDataAdapter = New SqlDataAdapter(sqlPO)
                        dstPO = New DataSet
                        adp.Fill(dstPO, "tPO")
                    End Using

                    ' Reset per order so the first PO row of this order creates a new delivery
                    ' header instead of adding to the previous order's delivery.
                    intSybizPurchaseDeliveryId = 0

                    ' A transfer connection is opened per order and held for the header, its lines
                    ' and the closing update.
                    Using sqlSybizTransferConnection As New SqlConnection(strSybizTransferConnectionString)

                        sqlSybizTransferConnection.Open()

                        For Each dtrPO As DataRow In dstPO.Tables(0).Rows
                            ' The header is created only when Sybiz returned at least one PO row,
                            ' using the supplier and reference of that first row. Once the id is
                            ' non-zero, the remaining rows of the same order add lines to it.
                            If intSybizPurchaseDeliveryId = 0 Then

                                lngSupplierId = dtrPO("SupplierId")
                                strSupplierReference = dtrPO("Reference")

                                'Create PurchaseDelivery
                                intTimeDelay = 7
                                ' The PCS received date and the fixed delay argument 7 go to
                                ' clsSybiz.PurchaseDeliveryInsert. Its returned id keys every line
                                ' insert and the closing update for this order.
                                intSybizPurchaseDeliveryId = clsSybiz.PurchaseDeliveryInsert(sqlSybizTransferConnection, lngSupplierId, strSupplierReference, datOrderReceivedDate, strDeliveryNote, intTimeDelay)
                            End If

                            ' PO lines without a ProductID produce no delivery line and are not
                            ' logged.
                            If dtrPO("ProductID") IsNot DBNull.Value Then

                                intPurchaseOrderId = dtrPO("PurchaseOrderId")
                                intPurchaseOrderLineId = dtrPO("PurchaseOrderLineId")
                                intProductId = dtrPO("ProductID")
                                strProductCode = dtrPO("ProductCode")

                                strSerialNumber = ""

                                ' Filters the preloaded PCS details in memory. For example, order
                                ' PO100 with code ABC keeps only detail rows with OrderNumber
                                ' PO100, ProductCode ABC and a received quantity above zero.
                                rows = dstOrderDetail.Tables(0).Select("(OrderNumber = '" & strOrderNumber & "') AND (ProductCode = '" & strProductCode & "') AND (OrderDetailsQTYReceived > 0)")

                                ' Exactly one matching detail row is required. No match, or
                                ' several, falls to the Else branch, which logs the line as not
                                ' exported.
                                If rows.Length = 1 Then

                                    ' OrderShipTo2 holds the receiving location as a name, which
                                    ' is looked up by description below.
                                    strLocationName = rows(0)("OrderShipTo2")

                                    'Look Up the Location in the database
                                    strLocationRow = dstLocation.Tables(0).Select("Description = '" & strLocationName & "'")

                                    ' If the name matches no Sybiz location, the delivery keeps
                                    ' its current location. With several matches the first is
                                    ' used. The location is set once per exported line, so the
                                    ' last line that matches decides it.
                                    If strLocationRow.Length > 0 Then
                                        intLocationId = strLocationRow(0)("LocationId")

                                        ' Update the Purchase Delivery Location
                                        clsSybiz.PurchaseDeliveryUpdateLocation(sqlSybizTransferConnection, intSybizPurchaseDeliveryId, intLocationId)
                                    End If


                                    'UPDATE Sale Order FOR the Purchase Delivery.
                                    strDeliveryNote = ""
                                    ' A positive SaleOrderID links the receipt to an SMS sale
                                    ' order, whose number becomes the delivery note. The note is
                                    ' reset for each matched line, so the value that reaches
                                    ' PurchaseDeliveryUpdate after the loop comes from the last
                                    ' matched line.
                                    If rows(0)("SaleOrderID") > 0 Then
                                        strDeliveryNote = Valtatia.Plugins.SMSWinForm.clsSMSOrders.GetSONumber(strSMSConnectionString, rows(0)("SaleOrderID"))
                                    End If

                                    ' The delivered quantity is the received quantity from PCS,
                                    ' not the ordered quantity.
                                    decQTY = rows(0)("OrderDetailsQTYReceived")

                                    If decQTY = 0 Then
                                        'do nothing
                                    Else
                                        ' Serial lookup runs only for products that appear exactly
                                        ' once in the PCS product join. Otherwise the line is
                                        ' inserted with an empty serial list.
                                        If dstProduct.Tables(0).Select("fldProductCode = '" & strProductCode & "'").Length = 1 Then
                                            ' Transactions are tied to the order by a LIKE on the
                                            ' supplier text. Order number 100 becomes the pattern
                                            ' %100%, which accepts any supplier text that contains
                                            ' 100.
                                            strQuery = "SELECT fldExternalSerial FROM [TRANSACTION] WHERE " _
                                                        & "(fldTransactionSupplier Like @Supplier) And " _
                                                        & "(fldProductCode = @ProductCode)"

                                            ' Opens its own PCS connection for each line, because
                                            ' the connection used for the initial loads is already
                                            ' closed.
                                            Using sqlConnection As New SqlConnection(strPCSConnectionString)

                                                sqlConnection.Open()

                                                Using sqlCommand As SqlCommand = SqlCommandFactory.Create(strQuery, sqlConnection, Nothing)
                                                    With sqlCommand
                                                        .Parameters.AddWithValue("@Supplier", "%" & strOrderNumber & "%")
                                                        .Parameters.AddWithValue("@ProductCode", strProductCode)

                                                        Using sdrSerial As SqlDataReader = sqlCommand.ExecuteReader()
                                                            ' Builds a comma-separated list in reader order and
                                                            ' skips NULL serials. For example, serials A, NULL,
                                                            ' B give A,B.
                                                            While sdrSerial.Read()
                                                                If sdrSerial.Item(0) IsNot DBNull.Value Then
                                                                    If String.IsNullOrEmpty(strSerialNumber) Then
                                                                        strSerialNumber = sdrSerial.Item(0)
                                                                    Else
                                                                        strSerialNumber = strSerialNumber & "," & sdrSerial.Item(0)
                                                                    End If
                                                                End If
                                                            End While

                                                            sdrSerial.Close()
                                                        End Using
                                                    End With
                                                End Using

                                                sqlConnection.Close()
                                            End Using
                                        End If

                                        ' This inner Try limits an insert failure to the current
                                        ' line. The error and the SQL text are logged, and the
                                        ' loop continues with the next PO row.
                                        Try
                                            ' The ids and the quantity are written into the SQL
                                            ' text. Only the serial list is passed as a parameter.
                                            strQuery = "INSERT INTO ABS.PurchaseDeliveryLine " _
                                                & "(PurchaseDeliveryId, " _
                                                & "SourceOrderId, " _
                                                & "SourceOrderLineId, " _
                                                & "ProductId, " _
                                                & "QuantityDeliver, " _
                                                & "SerialNumbers) VALUES (" _
                                                & intSybizPurchaseDeliveryId & ", " _
                                                & intPurchaseOrderId & ", " _
                                                & intPurchaseOrderLineId & ", " _
                                                & intProductId & ", " _
                                                & decQTY & ", " _
                                                & "@SerialNumbers)"

                                            Using sqlPurchaseDeliveryLine As SqlCommand = SqlCommandFactory.Create(strQuery, sqlSybizTransferConnection, Nothing)
                                                sqlPurchaseDeliveryLine.Parameters.AddWithValue("@SerialNumbers", strSerialNumber)
                                                ' ExecuteScalar runs the insert, and its return
                                                ' value is not used.
                                                sqlPurchaseDeliveryLine.ExecuteScalar()
                                            End Using
                                        Catch ex As Exception
                                            Log.LogError(ex.ToString)
                                            Log.LogInfo("INSERT PurchaseDeliveryLine  - " & strQuery)
                                        End Try

                                    End If
                                Else
                                    ' Reached for zero or several matching detail rows, so this
                                    ' message also appears for a product received on more than one
                                    ' detail row.
                                    Log.LogInfo(strOrderNumber & "," & strProductCode & " - Did not export received qty = 0")
                                End If
                            End If
                        Next

                        'Update the PurchaseOrder Sale Order Number
                        clsSybiz.PurchaseDeliveryUpdate(sqlSybizTransferConnection, intSybizPurchaseDeliveryId, strDeliveryNote)

                        sqlSybizTransferConnection.Close()
                    End Using

                    ' The PCS order is flagged inactive and exported once its delivery writes
                    ' finish, regardless of each line's outcome, so the next run's OrderIsExported
                    ' = False filter skips it. This also happens when Sybiz returned no PO rows
                    ' for the order number.
                    Using sqlPCSConnection As New SqlConnection(strPCSConnectionString)
                        sqlPCSConnection.Open()

                        clsPCSOrder.Update(sqlPCSConnection, guidOrderID, New SqlParameter() {New SqlParameter("@OrderIsInactive", True), New SqlParameter("@OrderIsExported", True)})
                        sqlPCSConnection.Close()
                    End Using
                Next

                sqlSybizConnection.Close()
            End Using

        Catch ex As Exception
            ' Reports failure for the run. Orders flagged before the exception keep their exported
            ' flag, and their Sybiz deliveries stay written.
            Export_PurchaseOrders = False
            Log.LogError(ex.ToString)
        End Try

    End Function

    ''' <summary>
    ''' Turns SMS orders that are inactive but not yet exported into Sybiz sales deliveries, matched
    ''' to the Sybiz sales order with the same number. Each SMS order is flagged as exported, and
    ''' the method then sleeps for the configured delay. Returns True on success or when
    ''' ConnectionStringSybiz is empty, and False when an exception reaches the outer Catch.
    ''' </summary>
    Friend Shared Function Export_SaleOrders(strPCSConnectionString As String, strSMSConnectionString As String) As Boolean
        Dim strSybizConnectionString As String
        Dim strQuery As String
        Dim dstOrder As DataSet
        Dim dstOrderDetail As DataSet
        Dim dstProduct As DataSet
        Dim intOrderID As Integer
        Dim strOrderNumber As String
        Dim strCompanyCode As String
        Dim datOrderCheckoutDate As Date
        Dim dstSO As DataSet
        Dim intSybizSalesDeliveryId As Integer
        Dim intSybizCustomerId As Integer
        Dim strReference As String
        Dim intSalesOrderId As Integer
        Dim intSalesOrderLineId As Integer
        Dim intProductId As Integer
        Dim decQTY As Decimal
        Dim rows() As DataRow
        Dim strProductCode As String
        Dim strNote As String
        Dim strSerialIDs() As String
        Dim strSerialText As String
        Dim intTimeDelay As Integer

        Dim strSybizTransferConnectionString As String

        Try
            ' Set first, so the early exit for an empty setting also reports success.
            Export_SaleOrders = True

            'Get last export date
            Using sqlPCSConnection As New SqlConnection(strPCSConnectionString)

                sqlPCSConnection.Open()
                strSybizConnectionString = clsPcsConfig.GetValue(sqlPCSConnection, "ConnectionStringSybiz")

                If String.IsNullOrEmpty(strSybizConnectionString) Then
                    Exit Function
                End If

                strSybizTransferConnectionString = clsPcsConfig.GetValue(sqlPCSConnection, "ConnectionStringSybizTransfer")

                Dim dblIntervalInSecond As Double
                dblIntervalInSecond = clsPcsConfig.GetValue(sqlPCSConnection, "SybizDelayAfterExport")
                ' SybizDelayAfterExport is in seconds and may be fractional. It is converted to
                ' milliseconds for the Sleep at the end; for example, 2.5 becomes 2500.
                intTimeDelay = dblIntervalInSecond * 1000

                sqlPCSConnection.Close()
            End Using


            'Retrieve SMS Orders and Detail
            Using sqlConnection As New SqlConnection(strSMSConnectionString)

                ' Both SMS queries use the same filter (inactive, not exported), so the in-memory
                ' detail lookup covers exactly the orders in the outer loop.
                sqlConnection.Open()

                'Retrieve supplier order
                'Check which are completed.
                strQuery = "SELECT Orders.OrderID, Company.CompanyID, Company.CompanyCode, Orders.OrderNo, " _
                            & "Orders.OrderCheckoutDate, Orders.OrderAccountID, " _
                            & "Orders.OrderExportedDate, Orders.OrderExported, Orders.OrderInactive " _
                            & "FROM Orders INNER JOIN Company ON Orders.CompanyID = " _
                            & "Company.CompanyID WHERE (Orders.OrderInactive = @OrderInactive) " _
                            & "And (Orders.OrderExported = @OrderExported)"

                Using sqlOrder As SqlCommand = SqlCommandFactory.Create(strQuery, sqlConnection, Nothing)
                    With sqlOrder
                        .Parameters.AddWithValue("@OrderExported", False)
                        .Parameters.AddWithValue("@OrderInactive", True)
                        Dim adp As SqlDataAdapter = New SqlDataAdapter(sqlOrder)
                        dstOrder = New DataSet
                        adp.Fill(dstOrder, "tTransactions")
                    End With
                End Using

                ' ProductPLUCode is the key later matched against the Sybiz line's ProductCode.
                ' OrderItemNote carries the serial text parsed below.
                strQuery = "SELECT Orders.OrderNo, Product.ProductPLUCode, " _
                            & "OrdersDetails.OrderItemQuantity, OrdersDetails.OrderItemNote " _
                            & "FROM Orders INNER JOIN OrdersDetails ON Orders.OrderID = " _
                            & "OrdersDetails.OrderID INNER JOIN Product ON " _
                            & "OrdersDetails.ProductID = Product.ProductID WHERE " _
                            & "(Orders.OrderInactive = @OrderInactive) And " _
                            & "(Orders.OrderExported = @OrderExported)"

                Using sqlOrderDetail As SqlCommand = SqlCommandFactory.Create(strQuery, sqlConnection, Nothing)
                    With sqlOrderDetail
                        .Parameters.AddWithValue("@OrderExported", False)
                        .Parameters.AddWithValue("@OrderInactive", True)
                        Dim adp As SqlDataAdapter = New SqlDataAdapter(sqlOrderDetail)
                        dstOrderDetail = New DataSet
                        adp.Fill(dstOrderDetail, "tTransactions")
                    End With
                End Using

                sqlConnection.Close()
            End Using

            Using sqlSybizConnection As New SqlConnection(strSybizConnectionString)
                sqlSybizConnection.Open()

                ' Produces one sales delivery per SMS order, written on its own transfer
                ' connection, after which the SMS order is flagged as exported.
                For Each dtrOrder As DataRow In dstOrder.Tables(0).Rows

                    intOrderID = dtrOrder("OrderID")
                    strOrderNumber = dtrOrder("OrderNo")
                    strCompanyCode = dtrOrder("CompanyCode")
                    datOrderCheckoutDate = dtrOrder("OrderCheckoutDate")
                    Log.LogInfo("Sale No.:" & strOrderNumber)
                    'Check if the entire record has been shipped.
                    strQuery = "SELECT SO.SalesOrderNumber, SO.OrderCustomerId, SO.DeliveryCustomerId, SO.InvoiceCustomerCode, SO.OrderCustomerCode, " _
                        & "SO.SalesOrderId, SOL.SalesOrderLineId, SOL.ProductId, SOL.ProductCode, SOL.ProductDescription, SO.Reference " _
                        & "FROM dr.SalesOrderExpanded AS SO INNER JOIN dr.SalesOrderLineExpanded AS SOL ON SO.SalesOrderId = SOL.SalesOrderId " _
                        & "WHERE (SO.SalesOrderNumber = @SalesOrderNumber)"

                    ' Looks up the Sybiz sales order lines by the SMS order number.
                    ' OrderCustomerId and Reference repeat on each row and are taken from the
                    ' first one.
                    Using sqlSO As SqlCommand = SqlCommandFactory.Create(strQuery, sqlSybizConnection, Nothing)
                        sqlSO.Parameters.AddWithValue("@SalesOrderNumber", strOrderNumber)
                        Dim adp As SqlDataAdapter = New SqlDataAdapter(sqlSO)
                        dstSO = New DataSet
                        adp.Fill(dstSO, "tSO")
                    End Using

                    ' Reset per order so the first Sybiz row of this order creates a new delivery
                    ' header.
                    intSybizSalesDeliveryId = 0

                    Using sqlSybizTransferConnection As New SqlConnection(strSybizTransferConnectionString)
                        sqlSybizTransferConnection.Open()

                        For Each dtrSO As DataRow In dstSO.Tables(0).Rows
                            ' The header is inserted on the first Sybiz row only. If Sybiz has no
                            ' sales order with this number, no header and no lines are written.
                            If intSybizSalesDeliveryId = 0 Then

                                intSybizCustomerId = dtrSO("OrderCustomerId")
                                strReference = dtrSO("Reference")

                                'Create SalesDelivery
                                strQuery = "INSERT INTO ABS.SalesDelivery" _
                                    & "(CustomerId, " _
                                    & "Reference, " _
                                    & "TransactionDate, " _
                                    & "DeliveryDate, " _
                                    & "IsSynced) " _
                                    & "VALUES (" & intSybizCustomerId & ", " _
                                    & "@Reference, " _
                                    & "CONVERT(DATETIME, '" & Format(Now(), "yyyy-MM-dd HH:mm:ss") & "', 102), " _
                                    & "CONVERT(DATETIME, '" & Format(datOrderCheckoutDate, "yyyy-MM-dd HH:mm:ss") & "', 102), " _
                                    & "1); " _
                                    & "SELECT SCOPE_IDENTITY() AS [ID]"


                                ' The insert is followed by SELECT SCOPE_IDENTITY() in the same
                                ' batch, so ExecuteScalar returns the new SalesDeliveryId.
                                ' TransactionDate is the export time and DeliveryDate is the SMS
                                ' checkout time, both written as yyyy-MM-dd HH:mm:ss text.
                                ' IsSynced starts at 1 and is set to 0 only after all lines are
                                ' written.
                                Using sqlInvoice As SqlCommand = SqlCommandFactory.Create(strQuery, sqlSybizTransferConnection, Nothing)
                                    sqlInvoice.Parameters.AddWithValue("@Reference", strReference)
                                    intSybizSalesDeliveryId = sqlInvoice.ExecuteScalar()
                                End Using
                            End If

                            ' Lines without a ProductId are skipped.
                            If dtrSO("ProductId") IsNot DBNull.Value Then


                                intSalesOrderId = dtrSO("SalesOrderId")
                                intSalesOrderLineId = dtrSO("SalesOrderLineId")
                                intProductId = dtrSO("ProductId")
                                strProductCode = dtrSO("ProductCode")

                                ' Matches the SMS detail row by order number and PLU code. Unlike
                                ' the purchase export there is no quantity filter, so
                                ' zero-quantity rows can match here and are then skipped below.
                                rows = dstOrderDetail.Tables(0).Select("(OrderNo = '" & strOrderNumber & "') AND (ProductPLUCode = '" & strProductCode & "')")


                                ' With no match, or several, this Sybiz line gets no delivery line
                                ' and nothing is logged.
                                If rows.Length = 1 Then
                                    decQTY = rows(0)("OrderItemQuantity")

                                    ' Reset for each line so the serials of the previous line do
                                    ' not carry over.
                                    strSerialText = ""

                                    ' A zero quantity writes no delivery line.
                                    If decQTY = 0 Then
                                        'do nothing
                                    Else
                                        ' The note lists PCS transaction ids after a SERIAL NO:
                                        ' prefix, written with or without a space before the
                                        ' colon. For example, "SERIAL NO: 12, 34, x" loses the
                                        ' prefix, splits into " 12", " 34" and " x", and keeps
                                        ' only the trimmed numeric parts, giving 12,34.
                                        strNote = rows(0)("OrderItemNote")
                                        If Not String.IsNullOrEmpty(strNote) Then
                                            strNote = strNote.Replace("SERIAL NO:", "")
                                            strNote = strNote.Replace("SERIAL NO :", "")
                                            strSerialIDs = strNote.Split(",")
                                            strNote = ""
                                            For intCount As Integer = 0 To strSerialIDs.Length - 1
                                                ' Non-numeric pieces, such as leftover words, are
                                                ' dropped from the id list.
                                                If IsNumeric(strSerialIDs(intCount).Trim()) Then
                                                    If String.IsNullOrEmpty(strNote) Then
                                                        strNote = strSerialIDs(intCount).Trim()
                                                    Else
                                                        strNote = strNote & "," & strSerialIDs(intCount).Trim()
                                                    End If
                                                End If
                                            Next

                                            ' When no numeric id remains, the IN query is skipped
                                            ' and the line is written with an empty serial list.
                                            If Not String.IsNullOrEmpty(strNote) Then
                                                ' The numeric ids are placed straight into the IN
                                                ' list, so each id selects its transaction's
                                                ' external serial.
                                                strQuery = "SELECT fldExternalSerial FROM [TRANSACTION] WHERE (fldTransactionID IN (" & strNote & "))"

                                                Using sqlConnection As New SqlConnection(strPCSConnectionString)

                                                    sqlConnection.Open()

                                                    Using sqlCommand As SqlCommand = SqlCommandFactory.Create(strQuery, sqlConnection, Nothing)
                                                        Using sdrSerial As SqlDataReader = sqlCommand.ExecuteReader()
                                                            ' Joins the serials with commas and skips NULLs, the
                                                            ' same way the purchase export does. There is no
                                                            ' ORDER BY, so the order of the serials is whatever
                                                            ' the reader returns.
                                                            While sdrSerial.Read()
                                                                If sdrSerial.Item(0) IsNot DBNull.Value Then
                                                                    If String.IsNullOrEmpty(strSerialText) Then
                                                                        strSerialText = sdrSerial.Item(0)
                                                                    Else
                                                                        strSerialText = strSerialText & "," & sdrSerial.Item(0)
                                                                    End If
                                                                End If
                                                            End While

                                                            sdrSerial.Close()
                                                        End Using

                                                    End Using

                                                    sqlConnection.Close()
                                                End Using
                                            End If
                                        End If

                                        ' The delivery line refers back to the Sybiz sales order
                                        ' and the order line it fulfils.
                                        strQuery = "INSERT INTO ABS.SalesDeliveryLine " _
                                            & "(SalesDeliveryId, " _
                                            & "SourceOrderId, " _
                                            & "SourceOrderLineId, " _
                                            & "ProductId, " _
                                            & "QuantityDeliver," _
                                            & "SerialNumbers) " _
                                            & "VALUES (" & intSybizSalesDeliveryId & ", " _
                                            & intSalesOrderId & ", " _
                                            & intSalesOrderLineId & ", " _
                                            & intProductId & ", " _
                                            & decQTY & ", " _
                                            & "@SerialNumbers)"

                                        Using sqlCreditNote As SqlCommand = SqlCommandFactory.Create(strQuery, sqlSybizTransferConnection, Nothing)
                                            sqlCreditNote.Parameters.AddWithValue("@SerialNumbers", strSerialText)
                                            ' Unlike the purchase export, a failure of this insert
                                            ' is not caught per line, so it ends the whole run
                                            ' through the outer Catch.
                                            sqlCreditNote.ExecuteNonQuery()
                                        End Using
                                    End If
                                End If
                            End If
                        Next

                        ' Sets IsSynced to 0 once the header has all its lines. The update runs
                        ' even when no header was created, in which case @SalesDeliveryId is 0.
                        strQuery = "UPDATE ABS.SalesDelivery SET IsSynced = 0 WHERE (SalesDeliveryId = @SalesDeliveryId)"

                        Using sqlCommand As SqlCommand = SqlCommandFactory.Create(strQuery, sqlSybizTransferConnection, Nothing)
                            sqlCommand.Parameters.AddWithValue("@SalesDeliveryId", intSybizSalesDeliveryId)
                            sqlCommand.ExecuteNonQuery()
                        End Using

                        sqlSybizTransferConnection.Close()
                    End Using

                    ' The SMS order is flagged only after its Sybiz writes finish. An exception
                    ' before this point leaves the order unflagged, so the next run selects it
                    ' again.
                    Using sqlConnection As SqlConnection = New SqlConnection(strSMSConnectionString)
                        sqlConnection.Open()
                        Valtatia.Plugins.SMSWinForm.clsSMSOrders.Update(sqlConnection, intOrderID, New SqlParameter() {New SqlParameter("@OrderExported", True)})
                        sqlConnection.Close()
                    End Using

                Next

                sqlSybizConnection.Close()

            End Using

            ' The pause runs once, after all orders, and only when no exception occurred.
            System.Threading.Thread.Sleep(intTimeDelay)

        Catch ex As Exception
            ' SMS orders flagged before the exception stay exported.
            Export_SaleOrders = False
            Log.LogError(ex.ToString)
        End Try
    End Function

    ''' <summary>
    ''' Exports today's PCS stocktake rows that have no note to Sybiz, as one stocktake per Sybiz
    ''' location with one line per row. Each exported row is marked Committed so later runs skip it.
    ''' Errors are logged and not rethrown.
    ''' </summary>
    Friend Shared Function Export_Stocktake(strPCSConnection As String) As Boolean
        Dim strSybizConnection As String
        Dim dstStockTake As DataSet
        Dim dstProduct As DataSet
        Dim dstLocation As DataSet
        Dim strProductCode As String
        Dim strSerialNumbers As String
        Dim qty As Integer
        Dim intSybizStockLocationId As Integer
        Dim intSybizStockTakeId As Integer
        Dim intSybizProductId As Integer
        Dim barcodeScanned As String
        Dim pcsTransactionSerialNo As Long
        Dim idPCSStockTake As Long
        Dim strSybizTransferConnectionString As String


        Try

            Using sqlConnection As SqlConnection = New SqlConnection(strPCSConnection)
                sqlConnection.Open()

                strSybizConnection = clsPcsConfig.GetValue(sqlConnection, "ConnectionStringSybiz")

                If String.IsNullOrEmpty(strSybizConnection) Then
                    Exit Function
                End If

                strSybizTransferConnectionString = clsPcsConfig.GetValue(sqlConnection, "ConnectionStringSybizTransfer")

                clsPCSStocktake.LoadProductDetails(strPCSConnection, Now(), Now())

                ' The date window is built as text from Now(), from midnight to 23:59:59 of the
                ' current day. StockTakeNote IS NULL excludes rows already marked Committed. Rows
                ' are ordered by product code, so lines reach Sybiz in code order within each
                ' location.
                Using cmdStockTake As SqlCommand = SqlCommandFactory.Create("SELECT StockTake.fldStockTakeID, StockTake.fldStockTakeDate, " _
                                                                            & "StockTake.fldStockTakeProductCode AS Code, StockTake.StockTakeScannedCode, " _
                                                                            & "PalletLocation.fldPalletLocationDescription, " _
                                                                            & "StockTake.fldStockTakeLocationID, StockTake.fldStockTakeProductQty AS Qty, " _
                                                                            & "ProductAdditional.ProductTraceble " _
                                                                            & "FROM StockTake INNER JOIN PalletLocation ON " _
                                                                            & "StockTake.fldStockTakeLocationID = " _
                                                                            & "PalletLocation.fldPalletLocationID INNER JOIN ProductAdditional ON " _
                                                                            & "StockTake.fldStockTakeProductCode = " _
                                                                            & "ProductAdditional.ProductCode WHERE (" _
                                                                            & "StockTake.fldStockTakeDate BETWEEN CONVERT(DATETIME, '" & Format(Now(), "yyyy-MM-dd") & " 00:00:00', 102) " _
                                                                            & "AND CONVERT(DATETIME, '" & Format(Now(), "yyyy-MM-dd") & " 23:59:59', 102)) " _
                                                                            & "AND (StockTakeNote IS NULL) " _
                                                                            & "ORDER BY Code", sqlConnection, Nothing)
                    Dim adp As SqlDataAdapter = New SqlDataAdapter(cmdStockTake)
                    dstStockTake = New DataSet
                    adp.Fill(dstStockTake, "STOCKTAKE")
                End Using

                sqlConnection.Close()
            End Using

            ' Sybiz locations and products are read once and used only as in-memory lookups.
            Using sqlSybizConnection As New SqlConnection(strSybizConnection)
                sqlSybizConnection.Open()

                'Retrieve Locations
                Using sqlLocation As SqlCommand = SqlCommandFactory.Create("SELECT LocationId, Code, Description FROM ic.Location", sqlSybizConnection, Nothing)
                    Dim adp As SqlDataAdapter = New SqlDataAdapter(sqlLocation)
                    dstLocation = New DataSet
                    adp.Fill(dstLocation, "Location")
                End Using


                'Retrieve Products
                Using sqlProduct As SqlCommand = SqlCommandFactory.Create("SELECT ProductId, Code FROM ic.Product", sqlSybizConnection, Nothing)
                    Dim adp As SqlDataAdapter = New SqlDataAdapter(sqlProduct)
                    dstProduct = New DataSet
                    adp.Fill(dstProduct, "Product")
                End Using

                sqlSybizConnection.Close()
            End Using

            ' All stocktake writes go through the transfer connection. A PCS connection stays open
            ' alongside it for serial lookups and Committed marks.
            Using sqlSybizTransferConnection As New SqlConnection(strSybizTransferConnectionString)
                sqlSybizTransferConnection.Open()


                Using sqlPCSConnection As New SqlConnection(strPCSConnection)
                    sqlPCSConnection.Open()

                    ' The loop runs over Sybiz locations, not over stocktake rows. A PCS row whose
                    ' pallet location description matches no Sybiz location Description is neither
                    ' exported nor marked.
                    For Each dtrLocation As DataRow In dstLocation.Tables(0).Rows

                        ' Reset per location so each location gets its own stocktake header.
                        intSybizStockTakeId = 0
                        intSybizStockLocationId = dtrLocation("LocationId")
                        ' Selects the rows counted at this location by comparing the PCS pallet
                        ' location text with the Sybiz description.
                        For Each dtrStockTake As DataRow In dstStockTake.Tables(0).Select("fldPalletLocationDescription = '" & dtrLocation("Description") & "'")

                            strProductCode = dtrStockTake("Code")
                            strSerialNumbers = ""

                            ' Traceable products are exported one scan at a time with quantity 1.
                            ' The scanned barcode is parsed as EAN128, and when it carries a
                            ' serial number, that value is passed to
                            ' clsPCSTransaction.GetExternalSerial, whose result becomes the line's
                            ' serial list.
                            If dtrStockTake("ProductTraceble") Then
                                If String.IsNullOrEmpty(strSerialNumbers) Then
                                    barcodeScanned = dtrStockTake("StockTakeScannedCode")
                                    Dim parsedCode As New Barcoding.Parsing.EAN128(barcodeScanned, False)
                                    ' A barcode with no serial leaves the serial list empty, but
                                    ' the line is still exported with quantity 1.
                                    If parsedCode.HasSerialNo Then
                                        pcsTransactionSerialNo = parsedCode.ValueSerialNo
                                        strSerialNumbers = clsPCSTransaction.GetExternalSerial(sqlPCSConnection, pcsTransactionSerialNo)
                                    End If
                                Else
                                    barcodeScanned = dtrStockTake("StockTakeScannedCode")
                                    Dim parsedCode As New Barcoding.Parsing.EAN128(barcodeScanned, False)
                                    If parsedCode.HasSerialNo Then
                                        pcsTransactionSerialNo = parsedCode.ValueSerialNo
                                        strSerialNumbers = strSerialNumbers & "," & clsPCSTransaction.GetExternalSerial(sqlPCSConnection, pcsTransactionSerialNo)
                                    End If
                                End If
                                qty = 1
                            Else
                                ' Non-traceable rows export the counted quantity with no serials.
                                qty = dtrStockTake("Qty")
                                strSerialNumbers = ""
                            End If

                            ' The header is created on the first row of the location, with the
                            ' location id and a description that includes today's date as
                            ' dd/MM/yyyy. Locations with no matching rows get no header.
                            If intSybizStockTakeId = 0 Then
                                intSybizStockTakeId = clsSybiz.StocktakeInsert(sqlSybizTransferConnection, "Stocktake on:" & Format(Now(), "dd/MM/yyyy"), Now(), intSybizStockLocationId, True)
                            End If

                            ' Resolves the Sybiz ProductId by product code. With several matches,
                            ' the last one wins.
                            For Each dtr In dstProduct.Tables(0).Select("Code = '" & strProductCode & "'")
                                intSybizProductId = dtr("ProductId")
                            Next

                            ' Each PCS row becomes its own line, so two scans of the same product
                            ' at one location give two lines.
                            clsSybiz.StocktakeLineInsert(sqlSybizTransferConnection,
                                                        intSybizStockTakeId,
                                                        intSybizProductId,
                                                        qty,
                                                        strSerialNumbers)

                            ' Update the PCSStocktake as exported to SybizODBC
                            idPCSStockTake = dtrStockTake("fldStockTakeID")

                            ' Marking the row Committed right after its line is written keeps it
                            ' out of the next run's StockTakeNote IS NULL filter. If a later row
                            ' fails, earlier rows stay marked and their lines stay in Sybiz.
                            clsPCSStocktake.Update(sqlPCSConnection, idPCSStockTake, New SqlParameter() {New SqlParameter("@StockTakeNote", "Committed")})
                        Next

                        ' Closes this location's stocktake with the False flag once all of its
                        ' rows are written. The call is made once per Sybiz location.
                        clsSybiz.StocktakeUpdate(sqlSybizTransferConnection, intSybizStockTakeId, False)
                    Next
                    sqlPCSConnection.Close()

                End Using

                sqlSybizTransferConnection.Close()

            End Using


        Catch ex As Exception
            ' Failures are only logged. Rows already marked Committed stay marked.
            Log.LogError(ex.ToString)
        End Try

    End Function

    ''' <summary>
    ''' Performs the same export as Export_Stocktake, except that non-traceable products are summed
    ''' per product and location before export. Traceable products still export one line per scan.
    ''' </summary>
    Friend Shared Function Export_Stocktake_Sum(strPCSConnection As String) As Boolean
        Dim strSybizConnection As String
        Dim dstStockTake As DataSet
        Dim dstProduct As DataSet
        Dim dstLocation As DataSet
        Dim strProductCode As String
        Dim strSerialNumbers As String
        Dim qty As Integer
        Dim intSybizStockLocationId As Integer
        Dim intSybizStockTakeId As Integer
        Dim intSybizProductId As Integer
        Dim barcodeScanned As String
        Dim pcsTransactionSerialNo As Long
        Dim idPCSStockTake As Long
        Dim strSybizTransferConnectionString As String


        Try

            Using sqlConnection As SqlConnection = New SqlConnection(strPCSConnection)
                sqlConnection.Open()

                strSybizConnection = clsPcsConfig.GetValue(sqlConnection, "ConnectionStringSybiz")

                If String.IsNullOrEmpty(strSybizConnection) Then
                    Exit Function
                End If

                strSybizTransferConnectionString = clsPcsConfig.GetValue(sqlConnection, "ConnectionStringSybizTransfer")

                clsPCSStocktake.LoadProductDetails(strPCSConnection, Now(), Now())

                ' The first SELECT groups non-traceable rows with no note by product and location
                ' and sums their quantities. MAX(fldStockTakeID) supplies one id per group for the
                ' Committed mark, and an empty string stands in as the scanned code. HAVING keeps
                ' a group when its latest count falls today, so counts of 5 yesterday and 3 today
                ' export as 8. The second SELECT returns today's traceable rows unchanged, and
                ' UNION combines both into one table with the same columns.
                Using cmdStockTake As SqlCommand = SqlCommandFactory.Create("SELECT MAX(s.[fldStockTakeID]) AS [fldStockTakeID], MAX(s.[fldStockTakeDate]) AS [fldStockTakeDate], s.[fldStockTakeProductCode] AS [Code], '' AS [StockTakeScannedCode],
                                pl.[fldPalletLocationDescription], s.[fldStockTakeLocationID], SUM(s.[fldStockTakeProductQty]) AS [Qty], pa.[ProductTraceble]
                                FROM [StockTake] s
                                INNER JOIN [PalletLocation] pl ON pl.[fldPalletLocationID] = s.[fldStockTakeLocationID]
                                INNER JOIN [ProductAdditional] pa ON pa.[ProductCode] = s.[fldStockTakeProductCode]
                                WHERE [StockTakeNote] IS NULL AND pa.ProductTraceble = 0
                                GROUP BY s.fldStockTakeProductCode, pl.[fldPalletLocationDescription], s.[fldStockTakeLocationID], pa.[ProductTraceble]
                                HAVING (MAX(s.[fldStockTakeDate]) BETWEEN CONVERT(DATETIME, '" & Format(Now(), "yyyy-MM-dd") & " 00:00:00', 102) AND CONVERT(DATETIME, '" & Format(Now(), "yyyy-MM-dd") & " 23:59:59', 102))

                                UNION

                                SELECT s.[fldStockTakeID], s.[fldStockTakeDate], s.[fldStockTakeProductCode] AS [Code], s.[StockTakeScannedCode],
                                pl.[fldPalletLocationDescription], s.[fldStockTakeLocationID], s.[fldStockTakeProductQty] AS [Qty], pa.[ProductTraceble]
                                FROM [StockTake] s
                                INNER JOIN [PalletLocation] pl ON pl.[fldPalletLocationID] = s.[fldStockTakeLocationID]
                                INNER JOIN [ProductAdditional] pa ON pa.[ProductCode] = s.[fldStockTakeProductCode]
                                WHERE [StockTakeNote] IS NULL AND pa.ProductTraceble = 1 AND 
                                (s.fldStockTakeDate BETWEEN CONVERT(DATETIME, '" & Format(Now(), "yyyy-MM-dd") & " 00:00:00', 102) AND CONVERT(DATETIME, '" & Format(Now(), "yyyy-MM-dd") & " 23:59:59', 102));", sqlConnection, Nothing)
                    Dim adp As SqlDataAdapter = New SqlDataAdapter(cmdStockTake)
                    dstStockTake = New DataSet
                    adp.Fill(dstStockTake, "STOCKTAKE")
                End Using

                sqlConnection.Close()
            End Using

            Using sqlSybizConnection As New SqlConnection(strSybizConnection)
                sqlSybizConnection.Open()

                'Retrieve Locations
                Using sqlLocation As SqlCommand = SqlCommandFactory.Create("SELECT LocationId, Code, Description FROM ic.Location", sqlSybizConnection, Nothing)
                    Dim adp As SqlDataAdapter = New SqlDataAdapter(sqlLocation)
                    dstLocation = New DataSet
                    adp.Fill(dstLocation, "Location")
                End Using


                'Retrieve Products
                Using sqlProduct As SqlCommand = SqlCommandFactory.Create("SELECT ProductId, Code FROM ic.Product", sqlSybizConnection, Nothing)
                    Dim adp As SqlDataAdapter = New SqlDataAdapter(sqlProduct)
                    dstProduct = New DataSet
                    adp.Fill(dstProduct, "Product")
                End Using

                sqlSybizConnection.Close()
            End Using

            Using sqlSybizTransferConnection As New SqlConnection(strSybizTransferConnectionString)
                sqlSybizTransferConnection.Open()


                Using sqlPCSConnection As New SqlConnection(strPCSConnection)
                    sqlPCSConnection.Open()

                    ' Loops per Sybiz location, as in Export_Stocktake.
                    For Each dtrLocation As DataRow In dstLocation.Tables(0).Rows

                        intSybizStockTakeId = 0
                        intSybizStockLocationId = dtrLocation("LocationId")
                        For Each dtrStockTake As DataRow In dstStockTake.Tables(0).Select("fldPalletLocationDescription = '" & dtrLocation("Description") & "'")

                            strProductCode = dtrStockTake("Code")
                            strSerialNumbers = ""

                            ' Summed rows are non-traceable and take the Qty branch. Only rows
                            ' from the second SELECT parse a barcode.
                            If dtrStockTake("ProductTraceble") Then
                                If String.IsNullOrEmpty(strSerialNumbers) Then
                                    barcodeScanned = dtrStockTake("StockTakeScannedCode")
                                    Dim parsedCode As New Barcoding.Parsing.EAN128(barcodeScanned, False)
                                    If parsedCode.HasSerialNo Then
                                        pcsTransactionSerialNo = parsedCode.ValueSerialNo
                                        strSerialNumbers = clsPCSTransaction.GetExternalSerial(sqlPCSConnection, pcsTransactionSerialNo)
                                    End If
                                Else
                                    barcodeScanned = dtrStockTake("StockTakeScannedCode")
                                    Dim parsedCode As New Barcoding.Parsing.EAN128(barcodeScanned, False)
                                    If parsedCode.HasSerialNo Then
                                        pcsTransactionSerialNo = parsedCode.ValueSerialNo
                                        strSerialNumbers = strSerialNumbers & "," & clsPCSTransaction.GetExternalSerial(sqlPCSConnection, pcsTransactionSerialNo)
                                    End If
                                End If
                                qty = 1
                            Else
                                ' For a summed row this is the group total; for example, counts of
                                ' 5 and 3 export as 8.
                                qty = dtrStockTake("Qty")
                                strSerialNumbers = ""
                            End If

                            ' One header per location, created on its first row.
                            If intSybizStockTakeId = 0 Then
                                intSybizStockTakeId = clsSybiz.StocktakeInsert(sqlSybizTransferConnection, "Stocktake on:" & Format(Now(), "dd/MM/yyyy"), Now(), intSybizStockLocationId, True)
                            End If

                            For Each dtr In dstProduct.Tables(0).Select("Code = '" & strProductCode & "'")
                                intSybizProductId = dtr("ProductId")
                            Next

                            ' Writes one line per summed group for non-traceable products and one
                            ' line per scan for traceable ones.
                            clsSybiz.StocktakeLineInsert(sqlSybizTransferConnection,
                                                        intSybizStockTakeId,
                                                        intSybizProductId,
                                                        qty,
                                                        strSerialNumbers)

                            ' Update the PCSStocktake as exported to SybizODBC
                            idPCSStockTake = dtrStockTake("fldStockTakeID")

                            ' Marks the row whose id the query returned. For a summed group, that
                            ' is the highest fldStockTakeID in the group.
                            clsPCSStocktake.Update(sqlPCSConnection, idPCSStockTake, New SqlParameter() {New SqlParameter("@StockTakeNote", "Committed")})
                        Next

                        ' Closes the location's stocktake after its rows.
                        clsSybiz.StocktakeUpdate(sqlSybizTransferConnection, intSybizStockTakeId, False)
                    Next
                    sqlPCSConnection.Close()

                End Using

                sqlSybizTransferConnection.Close()

            End Using


        Catch ex As Exception
            ' Failures are only logged, and rows already marked stay marked.
            Log.LogError(ex.ToString)
        End Try

    End Function

    ''' <summary>
    ''' Exports committed stocktake counts from the last three days through today, summed per
    ''' product and location, into one Sybiz stocktake per location. Each exported row is then
    ''' marked Committed.
    ''' </summary>
    Friend Shared Function Export_Stocktake_Commit(strPCSConnection As String) As Boolean
        Dim strSybizConnection As String
        Dim dstStockTake As DataSet
        Dim dstProduct As DataSet
        Dim dstLocation As DataSet
        Dim strProductCode As String
        Dim strSerialNumbers As String
        Dim qty As Integer
        Dim intSybizStockLocationId As Integer
        Dim intSybizStockTakeId As Integer
        Dim intSybizProductId As Integer
        Dim barcodeScanned As String
        Dim pcsTransactionSerialNo As Long
        Dim idPCSStockTake As Long
        Dim strSybizTransferConnectionString As String


        Try

            Using sqlConnection As SqlConnection = New SqlConnection(strPCSConnection)
                sqlConnection.Open()

                strSybizConnection = clsPcsConfig.GetValue(sqlConnection, "ConnectionStringSybiz")

                If String.IsNullOrEmpty(strSybizConnection) Then
                    Exit Function
                End If

                strSybizTransferConnectionString = clsPcsConfig.GetValue(sqlConnection, "ConnectionStringSybizTransfer")

                clsPCSStocktake.LoadProductDetails(strPCSConnection, Now(), Now())

                ' The window starts at midnight three days ago (Now().AddDays(-3)) and ends at
                ' 23:59:59 today. A row counts only when StocktakeCommit and
                ' StocktakeCommitDateTime are both set and StockTakeNote is empty. The nested join
                ' syntax joins StockTake to PalletLocation first, then joins that result to
                ' ProductAdditional.
                Using cmdStockTake As SqlCommand = SqlCommandFactory.Create("SELECT StockTake.fldStockTakeProductCode AS Code, " _
                                                                            & "PalletLocation.fldPalletLocationDescription, " _
                                                                            & "StockTake.fldStockTakeLocationID, " _
                                                                            & "SUM(StockTake.fldStockTakeProductQty) AS Qty, " _
                                                                            & "ProductAdditional.ProductTraceble " _
                                                                            & "FROM ProductAdditional INNER JOIN StockTake INNER JOIN " _
                                                                            & "PalletLocation ON StockTake.fldStockTakeLocationID = " _
                                                                            & "PalletLocation.fldPalletLocationID ON ProductAdditional.ProductCode = " _
                                                                            & "StockTake.fldStockTakeProductCode WHERE (" _
                                                                            & "StockTake.fldStockTakeDate BETWEEN CONVERT(DATETIME, '" & Format(Now().AddDays(-3), "yyyy-MM-dd 00:00:00") & "', 102) " _
                                                                            & "AND CONVERT(DATETIME, '" & Format(Now(), "yyyy-MM-dd 23:59:59") & "', 102)) " _
                                                                            & "AND (NOT (StockTake.StocktakeCommit IS NULL))" _
                                                                            & " AND (Not (StockTake.StocktakeCommitDateTime Is NULL))" _
                                                                            & " And (StockTake.StockTakeNote Is NULL) " _
                                                                            & "GROUP BY StockTake.fldStockTakeProductCode, " _
                                                                            & "PalletLocation.fldPalletLocationDescription, " _
                                                                            & "StockTake.fldStockTakeLocationID, " _
                                                                            & "ProductAdditional.ProductTraceble", sqlConnection, Nothing)
                    Dim adp As SqlDataAdapter = New SqlDataAdapter(cmdStockTake)
                    dstStockTake = New DataSet
                    adp.Fill(dstStockTake, "STOCKTAKE")
                End Using

                sqlConnection.Close()
            End Using

            Using sqlSybizConnection As New SqlConnection(strSybizConnection)
                sqlSybizConnection.Open()

                'Retrieve Locations
                Using sqlLocation As SqlCommand = SqlCommandFactory.Create("SELECT LocationId, Code, Description FROM ic.Location", sqlSybizConnection, Nothing)
                    Dim adp As SqlDataAdapter = New SqlDataAdapter(sqlLocation)
                    dstLocation = New DataSet
                    adp.Fill(dstLocation, "Location")
                End Using


                'Retrieve Products
                Using sqlProduct As SqlCommand = SqlCommandFactory.Create("SELECT ProductId, Code FROM ic.Product", sqlSybizConnection, Nothing)
                    Dim adp As SqlDataAdapter = New SqlDataAdapter(sqlProduct)
                    dstProduct = New DataSet
                    adp.Fill(dstProduct, "Product")
                End Using

                sqlSybizConnection.Close()
            End Using

            Using sqlSybizTransferConnection As New SqlConnection(strSybizTransferConnectionString)
                sqlSybizTransferConnection.Open()


                Using sqlPCSConnection As New SqlConnection(strPCSConnection)
                    sqlPCSConnection.Open()

                    ' Uses the same per-location loop as the other stocktake exports, matching
                    ' rows by pallet location description.
                    For Each dtrLocation As DataRow In dstLocation.Tables(0).Rows

                        intSybizStockTakeId = 0
                        intSybizStockLocationId = dtrLocation("LocationId")
                        For Each dtrStockTake As DataRow In dstStockTake.Tables(0).Select("fldPalletLocationDescription = '" & dtrLocation("Description") & "'")

                            strProductCode = dtrStockTake("Code")
                            strSerialNumbers = ""

                            If dtrStockTake("ProductTraceble") Then
                                If String.IsNullOrEmpty(strSerialNumbers) Then
                                    barcodeScanned = dtrStockTake("StockTakeScannedCode")
                                    Dim parsedCode As New Barcoding.Parsing.EAN128(barcodeScanned, False)
                                    If parsedCode.HasSerialNo Then
                                        pcsTransactionSerialNo = parsedCode.ValueSerialNo
                                        strSerialNumbers = clsPCSTransaction.GetExternalSerial(sqlPCSConnection, pcsTransactionSerialNo)
                                    End If
                                Else
                                    barcodeScanned = dtrStockTake("StockTakeScannedCode")
                                    Dim parsedCode As New Barcoding.Parsing.EAN128(barcodeScanned, False)
                                    If parsedCode.HasSerialNo Then
                                        pcsTransactionSerialNo = parsedCode.ValueSerialNo
                                        strSerialNumbers = strSerialNumbers & "," & clsPCSTransaction.GetExternalSerial(sqlPCSConnection, pcsTransactionSerialNo)
                                    End If
                                End If
                                qty = 1
                            Else
                                ' Qty is the summed committed quantity for the product at this
                                ' location.
                                qty = dtrStockTake("Qty")
                                strSerialNumbers = ""
                            End If

                            If intSybizStockTakeId = 0 Then
                                ' One header per location, created on its first row.
                                intSybizStockTakeId = clsSybiz.StocktakeInsert(sqlSybizTransferConnection, "Stocktake on:" & Format(Now(), "dd/MM/yyyy"), Now(), intSybizStockLocationId, True)
                            End If

                            For Each dtr In dstProduct.Tables(0).Select("Code = '" & strProductCode & "'")
                                intSybizProductId = dtr("ProductId")
                            Next

                            clsSybiz.StocktakeLineInsert(sqlSybizTransferConnection,
                                                        intSybizStockTakeId,
                                                        intSybizProductId,
                                                        qty,
                                                        strSerialNumbers)

                            ' Update the PCSStocktake as exported to SybizODBC
                            idPCSStockTake = dtrStockTake("fldStockTakeID")

                            clsPCSStocktake.Update(sqlPCSConnection, idPCSStockTake, New SqlParameter() {New SqlParameter("@StockTakeNote", "Committed")})
                        Next

                        ' Closes the location's stocktake after its rows.
                        clsSybiz.StocktakeUpdate(sqlSybizTransferConnection, intSybizStockTakeId, False)
                    Next
                    sqlPCSConnection.Close()

                End Using

                sqlSybizTransferConnection.Close()

            End Using


        Catch ex As Exception
            ' Failures are only logged.
            Log.LogError(ex.ToString)
        End Try

    End Function

    ''' <summary>
    ''' Finds each grouping of completed stock transfers still waiting for export (PalletID 0) and
    ''' hands each group to StockTransfer. The result is that of the last group processed: True when
    ''' there are no groups, or False when an exception occurs here.
    ''' </summary>
    Friend Shared Function Export_StockTransfer(strPCSConnectionString As String) As Boolean
        Dim strQuery As String
        Dim dstExportGroupID As DataSet
        Dim guidGroupID As Guid

        Try

            ' Stays True when no group is waiting.
            Export_StockTransfer = True

            Using sqlPCSConnection As New SqlConnection(strPCSConnectionString)

                sqlPCSConnection.Open()

                ' Search Unique Group IDs
                strQuery = "SELECT GroupingID FROM StockTransfer WHERE (StockTransferComplete = 1) AND (PalletID = 0) GROUP BY GroupingID"

                ' Each distinct GroupingID becomes one Sybiz stock transfer. StockTransfer sets
                ' PalletID to -99 on the group's rows, which takes them out of this query's
                ' PalletID = 0 filter.
                Using sqlSybizConnection As SqlCommand = SqlCommandFactory.Create(strQuery, sqlPCSConnection, Nothing)
                    Dim adp As SqlDataAdapter = New SqlDataAdapter(sqlSybizConnection)
                    dstExportGroupID = New DataSet
                    adp.Fill(dstExportGroupID, "StockTransfer")
                End Using


                ' Start Export Stock Transfer in 1 Group of the same day only
                For Each dtrExportGroupID As DataRow In dstExportGroupID.Tables(0).Rows

                    guidGroupID = dtrExportGroupID.Item("GroupingID")

                    ' The result is overwritten for each group, so the caller sees the outcome of
                    ' the last group.
                    Export_StockTransfer = StockTransfer(strPCSConnectionString, guidGroupID)

                Next

                sqlPCSConnection.Close()

            End Using

        Catch ex As Exception
            Export_StockTransfer = False
            Log.LogError(ex.ToString)
        End Try

    End Function


    ''' <summary>
    ''' Returns the SalesOrderNumber of the Transfer linked to the StockTransfer row of one PCS
    ''' transaction. Returns an empty string when there is no such row, no linked Transfer, or only
    ''' NULL values. Uses the caller's open connection and leaves it open.
    ''' </summary>
    Friend Shared Function GetSalesOrderNumber(sqlConnection As SqlConnection,
                                               lngTransactionID As Long) As String
        Dim strQuery As String
        GetSalesOrderNumber = ""

        ' The LEFT OUTER JOIN keeps the StockTransfer row even when no Transfer matches. The
        ' column is then NULL and is skipped below.
        strQuery = "SELECT Transfer.SalesOrderNumber FROM StockTransfer " _
                    & "LEFT OUTER JOIN Transfer ON " _
                    & "StockTransfer.TransferID = " _
                    & "Transfer.TransferID WHERE (StockTransfer.fldTransactionID = @fldTransactionID)"

        Using sqlCommand As SqlCommand = SqlCommandFactory.Create(strQuery, sqlConnection, Nothing)
            With sqlCommand
                .Parameters.AddWithValue("@fldTransactionID", lngTransactionID)

                Using sdrSerial As SqlDataReader = sqlCommand.ExecuteReader()

                    ' Each non-NULL value overwrites the previous one, so with several
                    ' StockTransfer rows the last one read wins.
                    While sdrSerial.Read()
                        If sdrSerial.Item(0) IsNot DBNull.Value Then
                            GetSalesOrderNumber = sdrSerial.Item(0)
                        End If
                    End While

                    sdrSerial.Close()

                End Using
            End With
        End Using
    End Function

    ''' <summary>
    ''' Exports the stock transfer rows of one GroupingID as a single Sybiz stock transfer, with one
    ''' line per underlying PCS transaction. When StockTransfer has a TransferID column, it then
    ''' exports each distinct linked Transfer through clsPCSTransfer.Export. Returns True only after
    ''' every step finishes, and False on an empty ConnectionStringSybiz setting or any exception.
    ''' </summary>
    Friend Shared Function StockTransfer(strPCSConnectionString As String,
                                         guidGroup As Guid) As Boolean

        Dim strSybizConnectionString As String
        Dim strQuery As String
        Dim dstGroup As DataSet
        Dim dstStockTransferTransaction As DataSet
        Dim dstLocation As DataSet
        Dim dstProduct As DataSet
        Dim intSybizStockTransferId As Integer
        Dim strDescription As String
        Dim strProductCode As String
        Dim intProductID As Integer
        Dim strExternalSerial As String
        Dim intSybizLocationID As Integer
        Dim intSybizFromLocationID As Integer
        Dim strLocationName As String
        Dim decQty As Decimal
        Dim rows() As DataRow
        Dim strTransactionID As String
        Dim strSybizTransferConnectionString As String
        Dim blnTransferIDExists As Boolean
        Dim strSalesOrderNumber As String

        ' Defaults to failure, so the early exit for a missing setting reports False here, unlike
        ' the Export_ entry points.
        StockTransfer = False
        blnTransferIDExists = False

        Try

            Using sqlPCSConnection As New SqlConnection(strPCSConnectionString)

                sqlPCSConnection.Open()

                strSybizConnectionString = clsPcsConfig.GetValue(sqlPCSConnection, "ConnectionStringSybiz")

                If String.IsNullOrEmpty(strSybizConnectionString) Then
                    Exit Function
                End If

                strSybizTransferConnectionString = clsPcsConfig.GetValue(sqlPCSConnection, "ConnectionStringSybizTransfer")



                ' Checks the schema for a TransferID column on StockTransfer. The query returns a
                ' row only when the column exists, and the resulting flag decides which SELECT
                ' runs and whether linked Transfers are exported at the end.
                strQuery = "SELECT COLUMN_NAME FROM INFORMATION_SCHEMA.COLUMNS WHERE TABLE_NAME = 'StockTransfer' AND COLUMN_NAME = 'TransferID'"

                Using sqlCommand As SqlCommand = SqlCommandFactory.Create(strQuery, sqlPCSConnection, Nothing)
                    Using sdrColumn As SqlDataReader = sqlCommand.ExecuteReader
                        While sdrColumn.Read
                            If sdrColumn.Item(0) IsNot DBNull.Value Then
                                blnTransferIDExists = True
                            End If
                        End While
                        sdrColumn.Close()
                    End Using
                End Using

                ' Both queries return the group's rows ordered by date. Only this one includes
                ' TransferID, which the final export step reads from these rows.
                If blnTransferIDExists Then
                    strQuery = "SELECT StockTransferID, StockTransferDate, " _
                                & "fldTransactionID, fldStockTakeLocationID, " _
                                & "StockTransferType, PalletID, GroupingID, " _
                                & "fldOperatorCode, " _
                                & "StockTransferComplete, " _
                                & "TransferID " _
                                & "FROM StockTransfer " _
                                & "WHERE (GroupingID = @GroupingID) ORDER BY StockTransferDate"
                Else
                    strQuery = "SELECT StockTransferID, StockTransferDate, " _
                                & "fldTransactionID, fldStockTakeLocationID, " _
                                & "StockTransferType, PalletID, GroupingID, " _
                                & "fldOperatorCode, " _
                                & "StockTransferComplete " _
                                & "FROM StockTransfer " _
                                & "WHERE (GroupingID = @GroupingID) ORDER BY StockTransferDate"
                End If

                Log.LogInfo(strQuery)

                'Retrieve Stock Transfers
                Using sqlStockTransferCommand As SqlCommand = SqlCommandFactory.Create(strQuery, sqlPCSConnection, Nothing)
                    ' The group's rows are loaded before any of them is changed, so the tagging
                    ' loop below works on this snapshot.
                    sqlStockTransferCommand.Parameters.AddWithValue("@GroupingID", guidGroup)
                    Dim adp As SqlDataAdapter = New SqlDataAdapter(sqlStockTransferCommand)
                    dstGroup = New DataSet
                    adp.Fill(dstGroup, "StockTransfer")
                End Using

                'Tag the stock transfer as processing....
                For Each dtrRow As DataRow In dstGroup.Tables(0).Rows

                    ' Setting PalletID to -99 before the export takes the group out of
                    ' Export_StockTransfer's PalletID = 0 filter. The rows are therefore not
                    ' picked up again, even if this export later fails.
                    strQuery = "UPDATE StockTransfer SET " _
                        & "PalletID = - 99 " _
                        & "WHERE (StockTransferID = @StockTransferID)"


                    Using sqlCommand As SqlCommand = SqlCommandFactory.Create(strQuery, sqlPCSConnection, Nothing)
                        sqlCommand.Parameters.AddWithValue("@StockTransferID", dtrRow("StockTransferID"))
                        sqlCommand.ExecuteNonQuery()
                    End Using

                    ' Builds a comma-separated id list for the IN clause below; for example, ids
                    ' 101 and 102 give 101,102. The string starts unassigned, and IsNullOrEmpty
                    ' treats it as empty for the first row.
                    If String.IsNullOrEmpty(strTransactionID) Then
                        strTransactionID = dtrRow("fldTransactionID")
                    Else
                        strTransactionID = strTransactionID & "," & dtrRow("fldTransactionID")
                    End If
                Next


                ' A group with no rows produces no list, so the transaction query is skipped.
                If Not String.IsNullOrEmpty(strTransactionID) Then
                    ' Joins each PCS transaction to its StockTransfer row and to PalletLocation
                    ' twice. The join on fldStockTakeLocationID gives the destination name
                    ' (ToLocation), and the join on FromPalletLocationID gives the source name
                    ' (FromLocation). Transactions without a TransactionAdditional row drop out,
                    ' and rows come highest transaction id first.
                    strQuery = "SELECT [TRANSACTION].fldTransactionID, [TRANSACTION].fldProductCode, " _
                        & "[TRANSACTION].NonTraceableNote, " _
                        & "[TRANSACTION].StockQty, " _
                        & "[TRANSACTION].StockConsumed, " _
                        & "[TRANSACTION].fldTransactionPieces, " _
                        & "[TRANSACTION].fldTransactionNetWeight, " _
                        & "[TRANSACTION].fldExternalSerial, " _
                        & "PalletLocation.fldPalletLocationDescription AS ToLocation, " _
                        & "PalletLocation_1.fldPalletLocationDescription AS FromLocation " _
                        & "FROM [TRANSACTION] INNER JOIN TransactionAdditional ON " _
                        & "[TRANSACTION].fldTransactionID = " _
                        & "TransactionAdditional.fldTransactionID INNER JOIN " _
                        & "StockTransfer ON " _
                        & "[TRANSACTION].fldTransactionID = " _
                        & "StockTransfer.fldTransactionID INNER JOIN PalletLocation ON " _
                        & "StockTransfer.fldStockTakeLocationID = " _
                        & "PalletLocation.fldPalletLocationID INNER JOIN PalletLocation " _
                        & "AS PalletLocation_1 ON " _
                        & "StockTransfer.FromPalletLocationID = PalletLocation_1.fldPalletLocationID WHERE " _
                        & "([TRANSACTION].fldTransactionID IN " _
                        & "(" & strTransactionID & "))" _
                        & " ORDER BY [TRANSACTION].fldTransactionID DESC"

                    Log.LogInfo(strQuery)


                    Using sqlCommand As SqlCommand = SqlCommandFactory.Create(strQuery, sqlPCSConnection, Nothing)
                        Dim adp As SqlDataAdapter = New SqlDataAdapter(sqlCommand)
                        dstStockTransferTransaction = New DataSet
                        adp.Fill(dstStockTransferTransaction, "tTransaction")
                    End Using
                End If

                sqlPCSConnection.Close()
            End Using


            ' Sybiz locations and products are loaded once as in-memory lookups for the lines.
            Using sqlSybizConnection As New SqlConnection(strSybizConnectionString)
                sqlSybizConnection.Open()

                strQuery = "SELECT LocationId, Code, Description FROM ic.Location"

                'Retrieve Locations
                Using sqlLocation As SqlCommand = SqlCommandFactory.Create(strQuery, sqlSybizConnection, Nothing)
                    Dim adp As SqlDataAdapter = New SqlDataAdapter(sqlLocation)
                    dstLocation = New DataSet
                    adp.Fill(dstLocation, "Location")
                End Using

                strQuery = "SELECT ProductId, Code FROM ic.Product"

                'Retrieve Products
                Using sqlProduct As SqlCommand = SqlCommandFactory.Create(strQuery, sqlSybizConnection, Nothing)
                    Dim adp As SqlDataAdapter = New SqlDataAdapter(sqlProduct)
                    dstProduct = New DataSet
                    adp.Fill(dstProduct, "Product")
                End Using

                sqlSybizConnection.Close()
            End Using

            Using sqlSybizTransferConnection As New SqlConnection(strSybizTransferConnectionString)
                sqlSybizTransferConnection.Open()

                Using sqlPCSConnection As New SqlConnection(strPCSConnectionString)
                    sqlPCSConnection.Open()

                    ' One Sybiz stock transfer per group, created on the first transaction row
                    ' with a description that includes today's date as dd/MM/yy.
                    intSybizStockTransferId = 0
                    For Each dtrStockTransaction As DataRow In dstStockTransferTransaction.Tables(0).Rows
                        If intSybizStockTransferId = 0 Then
                            strDescription = "Stock transfer  - " & Format(Now(), "dd/MM/yy")
                            intSybizStockTransferId = clsSybiz.StockTransferInsert(sqlSybizTransferConnection,
                                                                                    strDescription,
                                                                                    Now(), True)
                        End If

                        strProductCode = dtrStockTransaction("fldProductCode")

                        ' The product code must match exactly one Sybiz product; otherwise the
                        ' transaction is skipped without a log entry. The header is created before
                        ' this check, so a group whose products all fail still gets an empty
                        ' header.
                        rows = dstProduct.Tables(0).Select("Code = '" & strProductCode & "'")

                        If rows.Length = 1 Then
                            intProductID = rows(0)("ProductId")

                            strLocationName = dtrStockTransaction("ToLocation")
                            ' Both location names must exist in the Sybiz location list. When the
                            ' Select finds nothing, indexing its first result throws, which sends
                            ' the whole group to the Catch while its rows stay at PalletID -99.
                            intSybizLocationID = dstLocation.Tables(0).Select("Description = '" & strLocationName & "'")(0)("LocationId")

                            strLocationName = dtrStockTransaction("FromLocation")
                            intSybizFromLocationID = dstLocation.Tables(0).Select("Description = '" & strLocationName & "'")(0)("LocationId")

                            ' The quantity comes from StockQty rather than pieces or net weight,
                            ' and the serial comes from fldExternalSerial.
                            decQty = dtrStockTransaction("StockQty")
                            strExternalSerial = dtrStockTransaction("fldExternalSerial")
                            ' Uses the PCS connection opened for this loop, because
                            ' GetSalesOrderNumber runs on the caller's connection.
                            strSalesOrderNumber = clsSybizExportData.GetSalesOrderNumber(sqlPCSConnection, dtrStockTransaction("fldTransactionID"))
                            clsSybiz.StockTransferLineInsert(sqlSybizTransferConnection,
                                                        intSybizStockTransferId,
                                                        intProductID,
                                                        intSybizFromLocationID,
                                                        intSybizLocationID,
                                                        decQty,
                                                        strExternalSerial,
                                                        strSalesOrderNumber)
                        End If

                    Next
                    sqlPCSConnection.Close()
                End Using

                ' Closes the Sybiz stock transfer with the False flag after all of its lines are
                ' written.
                clsSybiz.StockTransferUpdate(sqlSybizTransferConnection, intSybizStockTransferId, False)

                sqlSybizTransferConnection.Close()
            End Using

            ' Extract the Transfer ID from the StockTransfer record
            If blnTransferIDExists Then

                ' Collects the distinct TransferIDs of the group. An id already in the list is
                ' skipped by the InStr check, which compares as text and so ignores case. For
                ' example, rows with TransferIDs A, B, A give A,B.
                Dim strTransferIDs As String = ""
                Dim strTransferIDArray() As String

                Using sqlPCSConnection As New SqlConnection(strPCSConnectionString)

                    sqlPCSConnection.Open()

                    For Each dtrStockTransfer As DataRow In dstGroup.Tables(0).Rows

                        If dtrStockTransfer("TransferID") IsNot DBNull.Value Then
                            If String.IsNullOrEmpty(strTransferIDs) Then
                                strTransferIDs = dtrStockTransfer("TransferID").ToString
                            Else
                                If InStr(strTransferIDs, dtrStockTransfer("TransferID").ToString, CompareMethod.Text) <= 0 Then
                                    strTransferIDs = strTransferIDs & "," & dtrStockTransfer("TransferID").ToString
                                End If
                            End If
                        End If

                    Next

                    If Not String.IsNullOrEmpty(strTransferIDs) Then
                        ' Each id is parsed back into a Guid and exported on the PCS connection
                        ' opened here.
                        strTransferIDArray = Split(strTransferIDs, ",", , CompareMethod.Text)

                        For intTransCount As Integer = 0 To strTransferIDArray.Length - 1
                            Dim guidTransferID = New Guid(strTransferIDArray(intTransCount).ToString)
                            clsPCSTransfer.Export(sqlPCSConnection, guidTransferID)
                        Next
                    End If

                    sqlPCSConnection.Close()

                End Using
            End If

            ' Success is reported only after the optional Transfer export finishes.
            StockTransfer = True

        Catch ex As Exception
            ' On failure, the group's rows keep PalletID -99 and are not selected again by
            ' Export_StockTransfer.
            StockTransfer = False
            Log.LogError(ex.ToString)
        End Try

    End Function

    ''' <summary>
    ''' Returns the pallet location description recorded in TransactionAdditional for one PCS
    ''' transaction. Returns an empty string when the transaction, its additional row or the
    ''' location is missing. Unlike GetSalesOrderNumber, it opens and closes its own PCS connection.
    ''' </summary>
    Friend Shared Function GetLocation(strPCSConnectionString As String,
                                       lngTransactionID As Long) As String
        Dim strQuery As String

        GetLocation = ""

        ' The inner joins mean the transaction needs both a TransactionAdditional row and a
        ' matching PalletLocation row to return anything.
        strQuery = "SELECT PalletLocation.fldPalletLocationDescription FROM " _
                & "[TRANSACTION] " _
                & "INNER JOIN " _
                & "TransactionAdditional " _
                & "ON [TRANSACTION].fldTransactionID = TransactionAdditional.fldTransactionID " _
                & "INNER JOIN " _
                & "PalletLocation ON " _
                & "TransactionAdditional.fldPalletLocationID = PalletLocation.fldPalletLocationID " _
                & "WHERE ([TRANSACTION].fldTransactionID = @fldTransactionID)"

        Using sqlPCSConnection As New SqlConnection(strPCSConnectionString)
            sqlPCSConnection.Open()
            Using sqlCommand As SqlCommand = SqlCommandFactory.Create(strQuery, sqlPCSConnection, Nothing)
                With sqlCommand
                    .Parameters.AddWithValue("@fldTransactionID", lngTransactionID)

                    Using sdrSerial As SqlDataReader = sqlCommand.ExecuteReader()

                        ' The last non-NULL description read is the one returned.
                        While sdrSerial.Read()
                            If sdrSerial.Item(0) IsNot DBNull.Value Then
                                GetLocation = sdrSerial.Item(0)
                            End If
                        End While

                        sdrSerial.Close()

                    End Using
                End With
            End Using
            sqlPCSConnection.Close()
        End Using

    End Function

End Class
End Namespace
