Option Compare Text
Option Explicit On

Imports System.Data.SqlClient
Imports System.Data
Imports System.Text
Imports Valtatia.Logging

Namespace SMSWinForm
''' <summary>
''' Shared data-access methods for the Orders table, plus a typed table and row for it. Methods that
''' call ExecuteReader need the connection already open. Methods that only call SqlDataAdapter.Fill
''' open a closed connection and close it again. GetSONumber and GetID open their own connection
''' from a connection string.
''' </summary>
Public Class clsSMSOrders
    '===========================================================================
    ' Sample Order Table Methods
    '==========================================================================='

    Friend Shared Function GetPickedDataForArrowTenciaExporting(ByVal sqlConn As SqlClient.SqlConnection) As DataTable
        ' Export rows for orders not yet exported (OrderExported NULL or 0), with OrderInactive =
        ' 1 and an OrderSource containing "EDI Importing". There is one row per order line,
        ' ordered by OrderID then OrderDetailsID, so each order's lines are contiguous.
        ' Weight-based lines send OrderItemWeight as the entered quantity; others send
        ' OrderItemQuantity. The delivery date column is dd/MM/yyyy text from FORMAT, not a date.
        Using sqlComm As SqlCommand = SqlCommandFactory.Create("SELECT Orders.OrderID, Orders.OrderManualDiscount, Orders.[OrderID] AS [DOC_HEADS_REFERENCE_NBR], FORMAT (Orders.OrderCheckoutDate, 'dd/MM/yyyy') AS [DOC_HEADS_DELIVERY_DATE], Orders.[OrderAccountID] AS [DOC_HEADS_SALES_ORDER_NBR], '1' AS [DOC_HEADS_SALES_ORDER_DUP], OrdersDetails.OrderDetailsID AS [TRANS_LINE_SALES_ORDER_LINE], 'STORE' AS [TRANS_LINE_STOCK_LOCATION], Product.ProductPLUCode AS [TRANS_LINE_STOCK_CODE], CASE WHEN OrdersDetails.OrderItemWeightBased =1 THEN OrdersDetails.OrderItemWeight ELSE OrdersDetails.OrderItemQuantity END AS [TRANS_LINE_ENTERED_QTY], OrdersDetails.ItemUnitPrice AS [TRANS_LINE_UNIT_PRICE], 'S' AS [LINE_TYPE], '' AS [BLOCK_TEXT], OrdersDetails.ItemQuantity , OrdersDetails.OrderItemNote  FROM Orders " & _
                                                    " INNER JOIN OrdersDetails ON Orders.OrderID=OrdersDetails.OrderID  INNER JOIN Product ON OrdersDetails.ProductID=Product.ProductID  LEFT JOIN OrdersDelivery ON Orders.OrderID = OrdersDelivery.OrderID  WHERE (Orders.OrderExported IS NULL OR Orders.OrderExported=0) AND Orders.OrderInactive=1 AND Orders.OrderSource Like '%EDI Importing%' ORDER BY Orders.[OrderID], OrdersDetails.OrderDetailsID", sqlConn, Nothing)
            ' Wraps the export query in an adapter whose only job is the Fill below. The adapter
            ' is given no insert, update or delete commands, so nothing in this table can be
            ' written back through it.
            Dim sdaOrdersSO As New SqlClient.SqlDataAdapter(sqlComm)
            ' Assigning to the function name sets the return value. The table is named "Orders",
            ' but its columns are the query's aliases, so the order ID appears twice: once as
            ' OrderID and once as DOC_HEADS_REFERENCE_NBR, with the same value.
            GetPickedDataForArrowTenciaExporting = New DataTable("Orders")

            ' Fill adds one column per result column and one row per result row. When no order
            ' qualifies for export, the table still gets its columns but has no rows. There is no
            ' Try here, so a SQL or connection error reaches the caller.
            sdaOrdersSO.Fill(GetPickedDataForArrowTenciaExporting)
        End Using
    End Function

    ''' <summary>
    ''' Uses the same not-exported and "EDI Importing" filters, but does not test OrderInactive.
    ''' Lines whose OrderItemQuantity is NULL, 0 or negative are left out by the ISNULL(...,0) &gt;
    ''' 0 test. TotalAmount always comes back as 0 from this query.
    ''' </summary>
    Friend Shared Function GetPickedDataForNAVExporting(ByVal sqlConn As SqlClient.SqlConnection) As DataTable
        ' The query has no ORDER BY, so lines of different orders can arrive interleaved, and a
        ' caller that needs them grouped must sort or group them itself. The unqualified
        ' OrderItemWeight must stay unique among the joined tables, or SQL Server rejects the
        ' query as ambiguous.
        Using sqlComm As SqlCommand = SqlCommandFactory.Create("SELECT Orders.OrderID, Company.CompanyCode, Product.ProductPLUCode, OrdersDetails.OrderItemQuantity, OrderItemWeight, 0 AS [TotalAmount]  FROM Orders INNER JOIN Company ON Orders.CompanyID=Company.CompanyID INNER JOIN OrdersDetails ON Orders.OrderID=OrdersDetails.OrderID INNER JOIN Product ON OrdersDetails.ProductID=Product.ProductID WHERE (Orders.OrderExported IS NULL OR Orders.OrderExported=0) AND Orders.OrderSource Like '%EDI Importing%' AND (ISNULL(OrdersDetails.OrderItemQuantity,0) >0)", sqlConn, Nothing)
            Dim sdaOrdersSO As New SqlClient.SqlDataAdapter(sqlComm)
            ' The result columns are OrderID, CompanyCode, ProductPLUCode, OrderItemQuantity,
            ' OrderItemWeight and TotalAmount, in the SELECT's order.
            GetPickedDataForNAVExporting = New DataTable("Orders")

            ' No Try: errors reach the caller. An empty result gives a table with its columns and
            ' no rows.
            sdaOrdersSO.Fill(GetPickedDataForNAVExporting)
        End Using
    End Function

    ''' <summary>
    ''' Returns up to intNumberOfRecentOrders OrderIDs with OrderInactive = 1 for the company,
    ''' latest checkout first.
    ''' </summary>
    Friend Shared Function GetCompanyRecentOrders(ByVal sqlConn As SqlClient.SqlConnection, lngCompanyID As Long, intNumberOfRecentOrders As Integer) As DataTable

        ' TOP must be written with parentheses to take a parameter. A count of 0 returns an empty
        ' table, and a negative count makes SQL Server raise an error during Fill. Orders with
        ' equal OrderCheckoutDate come back in no fixed order among themselves.
        Using sqlComm As SqlCommand = SqlCommandFactory.Create("SELECT TOP (@NumberOfRecentOrders) Orders.OrderID FROM Orders " & _
                                                      " WHERE (Orders.OrderInactive=1) AND (Orders.CompanyID = @CompanyID) ORDER BY Orders.OrderCheckoutDate DESC", sqlConn, Nothing)

            ' AddWithValue infers the SQL type from the Visual Basic value, so the Integer count
            ' is sent as int. For example, a count of 5 returns at most five OrderIDs.
            sqlComm.Parameters.AddWithValue("@NumberOfRecentOrders", intNumberOfRecentOrders)
            ' The Long company ID is inferred as bigint, so SQL Server compares CompanyID against
            ' a bigint value.
            sqlComm.Parameters.AddWithValue("@CompanyID", lngCompanyID)
            Dim sdaOrdersSO As New SqlClient.SqlDataAdapter(sqlComm)
            ' The result table is named "Orders" and holds a single OrderID column.
            GetCompanyRecentOrders = New DataTable("Orders")

            ' Rows keep the ORDER BY order, so row 0 is the order with the latest
            ' OrderCheckoutDate. No Try: a failure, including a negative count, reaches the
            ' caller.
            sdaOrdersSO.Fill(GetCompanyRecentOrders)
        End Using

    End Function

    ''' <summary>
    ''' True only when the order's OrderTotal is below 0. A NULL total, no matching order, or any
    ''' exception gives False, and exceptions are not reported.
    ''' </summary>
    Public Shared Function CheckOrderCredit(SqlConnection As SqlClient.SqlConnection, lngOrderID As Long) As Boolean
        ' Set before the Try, so every path that never finds a negative total returns False,
        ' including a thrown exception.
        CheckOrderCredit = False

        Try
            ' The order ID goes in as a parameter, so the SQL text is the same for every call.
            Using scOrders As SqlCommand = SqlCommandFactory.Create("SELECT  OrderID, OrderInstructions, OrderTotal FROM Orders WHERE (OrderID = @OrderID)", SqlConnection, Nothing)
                ' AddWithValue infers bigint from the Long lngOrderID.
                scOrders.Parameters.AddWithValue("@OrderID", lngOrderID)
                ' ExecuteReader needs SqlConnection to be open already; Fill would open it, but a
                ' reader will not.
                Using drOrders As SqlClient.SqlDataReader = scOrders.ExecuteReader
                    ' Each row with a non-NULL total overwrites the result, so if several rows
                    ' came back, the last one read would decide. With no rows the loop body never
                    ' runs and False stands.
                    Do While drOrders.Read
                        ' DBNull.Value is one shared instance, so a reference test with IsNot is
                        ' enough to detect NULL. A NULL total skips both branches and leaves the
                        ' result from any earlier row.
                        If drOrders("OrderTotal") IsNot DBNull.Value Then
                            ' Compares the boxed value late-bound. A total of -12.50 gives True; 0
                            ' or a positive total gives False.
                            If drOrders("OrderTotal") < 0 Then
                                CheckOrderCredit = True
                            Else
                                ' Setting False explicitly matters only when an earlier row had
                                ' already set True.
                                CheckOrderCredit = False
                            End If
                        End If
                    Loop
                    ' Closing the reader before the Using ends frees the connection for the
                    ' caller's next command. Dispose at End Using would close it too.
                    drOrders.Close()
                End Using
            End Using
        Catch ex As Exception
        End Try

    End Function

    ''' <summary>
    ''' Applies the company's percentage discount to the order's line totals and stores the amount
    ''' in OrderDiscount. Returns True whenever no exception occurred, including when no discount
    ''' applied. Returns False on any error.
    ''' </summary>
    Friend Shared Function CalculateDiscount(sqlConn As SqlClient.SqlConnection, lngOrderID As Long) As Boolean
        ' Declared outside the Using so the rows filled inside it stay reachable for the
        ' calculation that follows.
        Dim dsOrders As DataSet
        ' Every failure below lands in the Catch and returns False. That includes a conversion
        ' error in the late-bound arithmetic and the ApplicationException that Update throws.
        Try
            '' ADD Discount
            Using sqlComm As SqlCommand = SqlCommandFactory.Create("SELECT Company.CompanyID, Company.CompanyName, " & _
                                                                   "Company.CompanyDiscount, Orders.OrderID, " & _
                                                                   "OrdersDetails.OrderItemWeightBased, OrdersDetails.OrderItemQuantity, " & _
                                                                   "OrdersDetails.OrderItemWeight, OrdersDetails.ItemUnitPrice FROM Company " & _
                                                                   "INNER JOIN Orders ON Company.CompanyID = Orders.CompanyID " & _
                                                                   "INNER JOIN OrdersDetails ON Orders.OrderID = OrdersDetails.OrderID " & _
                                                                   "INNER JOIN Product ON OrdersDetails.ProductID = Product.ProductID " & _
                                                                   "WHERE (Orders.OrderID = @OrderID)", sqlConn, Nothing)

                ' The Long order ID is sent as a bigint parameter.
                sqlComm.Parameters.AddWithValue("@OrderID", lngOrderID)
                ' Fill opens a closed connection and closes it again, but the Update at the end
                ' uses the connection as it finds it. So when a discount applies, the caller must
                ' pass an open connection; a closed one makes Update throw and this method return
                ' False.
                Dim sdaOrdersSO As New SqlClient.SqlDataAdapter(sqlComm)
                ' A new DataSet on each call. The rows go into a table named "tOrders", which is
                ' Tables(0) below because it is the only table.
                dsOrders = New DataSet
                sdaOrdersSO.Fill(dsOrders, "tOrders")
            End Using

            '' Calculate
            Dim curDiscountTotal As Decimal
            ' Given no initial value; a Decimal local starts at 0, so the line sum begins at 0.
            Dim curOrderItemsTotal As Decimal
            Dim curOrderDiscount As Decimal

            ' curDiscountTotal ends up holding the company's percentage rate, such as 5, not a
            ' money amount.
            curDiscountTotal = 0
            ' Stays 0 unless a positive rate is found. It only reaches the database through the
            ' Update inside the rate test below.
            curOrderDiscount = 0

            ' One row per order line. When the rate is NULL or 0, the test exits on the first row,
            ' so the line sum is only built up for a company with a non-zero rate.
            For Each drOrdersDetails As DataRow In dsOrders.Tables(0).Rows
                ' All rows carry the same company's CompanyDiscount, so the first row decides.
                ' NULL or 0 leaves the loop with curDiscountTotal at 0, the Update below is
                ' skipped, and any OrderDiscount already stored is left as it was.
                If drOrdersDetails("CompanyDiscount") Is DBNull.Value Then
                    curDiscountTotal = 0
                    Exit For
                Else
                    ' Late-bound comparison of the boxed value with 0. A negative rate passes this
                    ' test and its lines are summed, but the later check for a rate above 0 then
                    ' skips the write, and True is returned.
                    If drOrdersDetails("CompanyDiscount") = 0 Then
                        curDiscountTotal = 0
                        Exit For
                    Else
                        ' Assigned on every line, but every line carries the same company's rate,
                        ' so the value after the loop is that rate. For example, a CompanyDiscount
                        ' of 5 leaves 5 here.
                        curDiscountTotal = drOrdersDetails("CompanyDiscount")

                        ' The boxed bit is converted to Boolean late-bound. A NULL here cannot
                        ' convert, so it throws and the method returns False.
                        If drOrdersDetails("OrderItemWeightBased") Then
                            ' Weight-based lines round the weight to 2 places with FormatNumber,
                            ' which returns text, and that text is converted back when multiplied.
                            ' For example, 1.236 kg at 12.00 counts as 1.24 × 12.00 = 14.88.
                            ' Quantity lines are used unrounded.
                            curOrderItemsTotal = curOrderItemsTotal + (drOrdersDetails("ItemUnitPrice") * FormatNumber(drOrdersDetails("OrderItemWeight"), 2))
                        Else
                            ' Quantity lines multiply the unit price by the stored quantity with
                            ' no rounding. For example, 10 at 2.50 adds 25.00 to the sum.
                            curOrderItemsTotal = curOrderItemsTotal + (drOrdersDetails("ItemUnitPrice") * drOrdersDetails("OrderItemQuantity"))
                        End If

                    End If
                End If
            Next

            '' Update
            If curDiscountTotal > 0 Then

                ' Worked example: lines of 10 × 2.50 = 25.00 and 1.24 kg × 12.00 = 14.88 total
                ' 39.88. At a rate of 5, that gives 39.88 × 0.05 = 1.994, which is stored as 1.99.
                curOrderDiscount = FormatNumber(curOrderItemsTotal * (curDiscountTotal / 100), 2)
            ' This overload takes an Integer order ID, so lngOrderID is narrowed here. A value
            ' outside the Integer range throws, ends in the Catch, and returns False. Only
            ' OrderDiscount is written, never OrderCompanyDiscount.
            Update(sqlConn, lngOrderID, _
                New SqlClient.SqlParameter("@OrderDiscount", curOrderDiscount))
            End If

            ' Also reached when the query returned no rows, for example when no order has this ID
            ' or it has no lines. Nothing is written and True is still returned.
            CalculateDiscount = True

        Catch ex As Exception
            ' The exception itself is discarded: nothing is logged or rethrown, and the caller
            ' sees only False.
            CalculateDiscount = False

        End Try
    End Function

    ''' <summary>
    ''' Returns the discount amount for the order and writes both the percentage
    ''' (OrderCompanyDiscount) and the amount (OrderDiscount). Returns 0 in several cases: the
    ''' company's discount is NULL or not positive; the mode's filter excludes the order; the amount
    ''' rounds to 0; or any error occurs. The two digit and rounding arguments are passed straight
    ''' to the line calculation.
    ''' </summary>
    Friend Shared Function CalculateOrderCompanyDiscount(sqlConn As SqlClient.SqlConnection, lngOrderID As Long, intDefaultAccountingAccuracyDigits As Integer, Optional intLineTotalRoundingDecimalPlaces As Integer = 2, Optional blnForceRecalculateDiscount As Boolean = False) As Decimal
        ' Built from fixed text in two parts: the base query, then one extra condition chosen by
        ' blnForceRecalculateDiscount.
        Dim strQuery As String
        ' Filled by the single query below; its only table is read by index.
        Dim dsOrders As DataSet
        ' Holds the percentage rate taken from the first line, not an amount.
        Dim curDiscountTotal As Decimal
        Dim curCompanyDiscount As Decimal

        ' Preset to 0, so every path that skips the write returns 0, and so does every exception.
        CalculateOrderCompanyDiscount = 0

        ' The Try covers the query, the per-line calculation and the Update. A failure in any of
        ' them returns 0 with no message.
        Try
            '' Get Orders
            strQuery = "SELECT Company.CompanyID, Company.CompanyName, " & _
                        "Company.CompanyDiscount, Orders.OrderID, " & _
                        "Orders.OrderDiscount, Orders.OrderCompanyDiscount, " & _
                        "Product.ProductPLUCode, Product.ProductTax  , " & _
                        "OrdersDetails.OrderItemWeightBased, OrdersDetails.OrderItemQuantity, " & _
                        "OrdersDetails.OrderItemWeight,OrdersDetails.ItemUnitPrice, " & _
                        "OrdersDetails.OrderItemPieces, OrdersDetails.OrderItemType  " & _
                        "FROM Orders " & _
                        "INNER JOIN OrdersDetails ON Orders.OrderID = OrdersDetails.OrderID " & _
                        "INNER JOIN Company ON Company.CompanyID = Orders.CompanyID " & _
                        "INNER JOIN Product ON OrdersDetails.ProductID = Product.ProductID  " & _
                        "WHERE (Orders.OrderID = @OrderID) AND ISNULL(Company.CompanyDiscount, 0) >0 "

            ' Force mode recalculates only orders that already carry a positive
            ' OrderCompanyDiscount, whatever their export state, and reuses that stored
            ' percentage. Normal mode covers only orders not yet exported and takes the company's
            ' current CompanyDiscount. So a forced recalculation keeps the rate first applied,
            ' even if the company's rate has changed since.
            If blnForceRecalculateDiscount Then
                ' Force mode selects only orders that already have a stored percentage. Export
                ' state is not tested here, so an exported order can be recalculated and
                ' rewritten.
                strQuery = strQuery + " AND ISNULL(Orders.OrderCompanyDiscount, 0) >0"
            Else
                ' Normal mode selects only orders with OrderExported 0 or NULL. For an exported
                ' order the query returns no rows, and the method returns 0 without touching it.
                strQuery = strQuery + " AND (Orders.OrderExported=0 OR OrderExported IS NULL)"
            End If


            ' The query text is built only from fixed strings; the order ID always goes in as a
            ' parameter.
            Using sqlComm As SqlCommand = New SqlCommand(strQuery, sqlConn)
                ' The Long order ID is inferred as bigint.
                sqlComm.Parameters.AddWithValue("@OrderID", lngOrderID)

                ' Fill opens a closed connection for the read. The Update at the end runs on this
                ' same connection with ExecuteNonQuery, so the connection must be open by then for
                ' a discount to be saved.
                Dim sdaOrdersSO As New SqlClient.SqlDataAdapter(sqlComm)
                ' A new DataSet on each call. The rows go into table "tOrders" and are read back
                ' as Tables(0).
                dsOrders = New DataSet
                sdaOrdersSO.Fill(dsOrders, "tOrders")
            End Using


            '' Calculate
            Dim curOrderItemsTotal As Decimal = 0
            ' Passed to the line calculation for each row and reset to 0 before each call.
            Dim decLineAmountExGT As Decimal

            ' Stays 0 when the query returns no rows, so the method then returns 0 and writes
            ' nothing.
            curDiscountTotal = 0
            curCompanyDiscount = 0

            ' An index loop rather than For Each, so the first row can be recognised by i = 0.
            For i As Integer = 0 To dsOrders.Tables(0).Rows.Count - 1
                ' With lets the field reads below use .Item on the current row.
                With dsOrders.Tables(0).Rows(i)
                    ' Cleared so each line's calculation starts from 0.
                    decLineAmountExGT = 0

                    ' The casts on ProductPLUCode, ItemUnitPrice, OrderItemWeight,
                    ' OrderItemQuantity, OrderItemType, OrderItemWeightBased and ProductTax throw
                    ' on a NULL. One NULL on any line sends the whole order to the Catch, and it
                    ' returns 0. OrderItemPieces is passed uncast, so a NULL there does not stop
                    ' the loop.
                    curOrderItemsTotal = curOrderItemsTotal + clsAccountingFunctions.CalculateOrderLineAmountExGT(sqlConn,
                                                                              CStr(.Item("ProductPLUCode")),
                                                                              CDec(.Item("ItemUnitPrice")),
                                                                              CDec(.Item("OrderItemWeight")),
                                                                              CDec(.Item("OrderItemQuantity")),
                                                                              .Item("OrderItemPieces"),
                                                                              CStr(.Item("OrderItemType")),
                                                                              CBool(.Item("OrderItemWeightBased")),
                                                                              CBool(.Item("ProductTax")),
                                                                              intDefaultAccountingAccuracyDigits,
                                                                              decLineAmountExGT,
                                                                              intLineTotalRoundingDecimalPlaces)

                    ' The percentage is read from the first row only. Every row is a line of the
                    ' same order and company, so each carries the same OrderCompanyDiscount and
                    ' CompanyDiscount.
                    If i = 0 Then
                        
                        ' Both filters demand a positive value in the column read here. Force mode
                        ' adds ISNULL(OrderCompanyDiscount,0) > 0, and both modes require
                        ' ISNULL(CompanyDiscount,0) > 0. So whenever a row exists, the CDec
                        ' succeeds and curDiscountTotal is positive.
                        If blnForceRecalculateDiscount Then
                            ' Force mode reuses the percentage stored on the order. For example,
                            ' an order stored at 7.5 keeps 7.5 even if the company's rate is now
                            ' 10.
                            curDiscountTotal = CDec(.Item("OrderCompanyDiscount"))
                        Else
                            ' Normal mode takes the company's current rate from the Company row.
                            curDiscountTotal = CDec(.Item("CompanyDiscount"))
                        End If
                        
                    End If
                End With
            Next

            '' Update
            If curDiscountTotal > 0 Then
                ' Worked example: line amounts of 120.00 and 80.00 give 200.00. At a rate of 7.5,
                ' that is 200.00 × 0.075 = 15.00, which is returned and stored as OrderDiscount,
                ' while 7.5 is stored as OrderCompanyDiscount.
                CalculateOrderCompanyDiscount = clsAccountingFunctions.RoundCommon(curOrderItemsTotal * (curDiscountTotal / 100), 2)

                ' An amount that rounds to 0 writes nothing. For example, 0.10 at 2 gives 0.002,
                ' which is 0.00 to two places, so the order row keeps its previous values.
                If CalculateOrderCompanyDiscount <> 0 Then
                    ' The percentage and the amount are written in one UPDATE, so they change
                    ' together. The Long order ID is narrowed to Integer for this overload. CObj
                    ' selects the SqlParameter(name, value) constructor.
                    Update(sqlConn, lngOrderID, _
                        New SqlClient.SqlParameter("@OrderCompanyDiscount", CObj(curDiscountTotal)), _
                        New SqlClient.SqlParameter("@OrderDiscount", CalculateOrderCompanyDiscount))
                End If

            End If

        Catch ex As Exception
            ' Any exception returns 0, the same value as "no discount". The return value alone
            ' does not tell a failure from a company without a discount.
            CalculateOrderCompanyDiscount = 0

        End Try
    End Function
    ''' <summary>
    ''' Strips a "&lt;number&gt; CARTONS" and then a "&lt;number&gt; HOOKS" count from a note. A
    ''' note without them comes back unchanged, and Nothing comes back as Nothing. On an error the
    ''' note is returned as processed up to that point.
    ''' </summary>
    Friend Shared Function RemoveCartonHookFromOrderNote(ByVal strNote As String) As String
        ' Holds the pieces on either side of the keyword, and is reused for the hook step.
        Dim strTemp() As String
        ' The number plus keyword to remove, rebuilt from a numeric piece.
        Dim strIsNumeric As String
        ' Set before the Try and overwritten at once with strNote.
        RemoveCartonHookFromOrderNote = ""
        Try
            ' The note is worked on in the return value, so the hook step sees the carton step's
            ' output. For Nothing, InStr finds no match, both steps are skipped, and Nothing comes
            ' back.
            RemoveCartonHookFromOrderNote = strNote
            '' ---
            '' Remove Carton Count
            '' ---
            If InStr(UCase(RemoveCartonHookFromOrderNote), "CARTONS", CompareMethod.Text) > 0 Then
                ' The split runs on an upper-cased copy. A length of 2 means the keyword occurs
                ' exactly once, so a note that mentions it twice is left alone. A piece is removed
                ' only when it is wholly a number. For example, "12 CARTONS" splits into "12 " and
                ' "", and since "12 " is numeric, "12 CARTONS" is removed and "" is returned.
                ' "Fragile 12 CARTONS" is unchanged, because its first piece "FRAGILE 12 " is not
                ' numeric.
                strTemp = UCase(RemoveCartonHookFromOrderNote).Split(New String() {"CARTONS"}, StringSplitOptions.None)
                ' A length of 2 means the keyword occurs exactly once. Any further occurrence
                ' gives more pieces, and the note is left as it is.
                If strTemp.Length = 2 Then
                    ' Both the piece before and the piece after the keyword are tested. For
                    ' "CARTONS 12", the piece " 12" is numeric, but the rebuilt text "12 CARTONS"
                    ' does not occur in the note, so only a Trim is applied.
                    For i As Integer = 0 To strTemp.Length - 1
                        ' IsNumeric ignores surrounding spaces and rejects "", so the empty piece
                        ' left after a trailing keyword never counts as the number.
                        If IsNumeric(strTemp(i)) Then
                            ' The text to remove is rebuilt as the number, one space, then the
                            ' keyword. It only matches a note written with exactly one space
                            ' before the keyword. "12  CARTONS", with two spaces, is not stripped.
                            strIsNumeric = strTemp(i).Trim + " CARTONS"
                            ' Replace with CompareMethod.Text ignores case, so the upper-cased
                            ' search text still matches the note as written, such as "12 cartons".
                            ' It replaces every occurrence, then Trim removes the spaces left at
                            ' the ends.
                            RemoveCartonHookFromOrderNote = Replace(RemoveCartonHookFromOrderNote, strIsNumeric, "", Compare:=CompareMethod.Text).Trim
                        End If
                    Next

                End If
            End If
            '' ----
            '' Remove Hook Count
            '' ----
            If InStr(UCase(RemoveCartonHookFromOrderNote), "HOOKS", CompareMethod.Text) > 0 Then
                ' This step works on the output of the carton step. For example, "4 CARTONS 2
                ' HOOKS" becomes "2 HOOKS" after the carton step and "" after this one. The same
                ' rules apply: exactly one occurrence, a wholly numeric piece, and one space.
                strTemp = UCase(RemoveCartonHookFromOrderNote).Split(New String() {"HOOKS"}, StringSplitOptions.None)
                ' The same single-occurrence rule, now for the hook keyword.
                If strTemp.Length = 2 Then
                    For i As Integer = 0 To strTemp.Length - 1
                        ' A wholly numeric piece on either side of HOOKS qualifies, as in the
                        ' carton step.
                        If IsNumeric(strTemp(i)) Then
                            strIsNumeric = strTemp(i).Trim + " HOOKS"
                            ' For example, "2 hooks" upper-cases to "2 HOOKS", splits into "2 "
                            ' and "", and the case-insensitive Replace removes "2 HOOKS" from the
                            ' original, leaving "".
                            RemoveCartonHookFromOrderNote = Replace(RemoveCartonHookFromOrderNote, strIsNumeric, "", Compare:=CompareMethod.Text).Trim
                        End If
                    Next

                End If
            End If
        Catch ex As Exception
            '' do nothing
        End Try
    End Function

    ''' <summary>
    ''' One row per line of the order, in the "OrdersDetails" table, with order, company, address,
    ''' employee and product fields repeated on each row. Company-side lookups are LEFT joins, so
    ''' absent ones give NULLs. Product, ProductType and ProductPackaging are INNER joins, so a line
    ''' whose product has no such match is dropped. An order with no lines gives an empty table.
    ''' </summary>
    Friend Shared Function OrderReportDataSet(ByVal sqlConn As SqlClient.SqlConnection, lngOrderID As Long) As DataSet

        ' Errors are swallowed. The function returns Nothing if the failure comes before the
        ' DataSet is created, or the DataSet as filled so far if it comes later.
        Try
            ' The filter is on OrdersDetails.OrderID; through the INNER join to Orders, this
            ' selects the same rows as filtering on Orders.OrderID. Names that clash with SQL
            ' keywords, such as State and Group, are bracketed.
            Using scOrders As SqlCommand = SqlCommandFactory.Create("SELECT OrdersDetails.OrderID, Orders.OrderAccountID, " & _
                                                                    "CreditReason.CreditReasonDescription, Orders.CreditInvoiceNum, " & _
                                                                    "Orders.CreditNote, Orders.EmployeeID, " & _
                                                                    "[Employee].EmployeeFirstName, [Employee].EmployeeLastName, " & _
                                                                    "Orders.CompanyID , Company.CompanyCode, Company.CompanyName, " & _
                                                                    "Company.CompanyAddress, Company.CompanyStatus, " & _
                                                                    "Company.CompanyTruckRunNo, Company.CompanyDeliveryPriority, " & _
                                                                    "Company.CompanyCreditDays, Company.CompanyRebate, " & _
                                                                    "Company.CompanyDiscount , Company.CompanyCustomText1, " & _
                                                                    "Company.CompanyCustomText2, Company.CompanyCustomText3, " & _
                                                                    "Company.CompanyCustomText4, Company.CompanyCustomText5, " & _
                                                                    "Suburb.SuburbName, Suburb.SuburbPostcode, [State].StateName , " & _
                                                                    "Company.CompanyPostalAddress, Company.CompanyTel, Company.CompanyFax, " & _
                                                                    "Company.CompanyEmailAddress,  Orders.OrderNo, Company.GroupID, " & _
                                                                    "[Group].GroupName, Orders.OrderedDate, Orders.OrderCheckoutDate, " & _
                                                                    "Orders.OrderInstructions , Orders.OrderNote, Orders.OrderDiscount, " & _
                                                                    "Orders.OrderHalfPackaged, Orders.OrderPackaged, " & _
                                                                    "Orders.OrderDelivery, Orders.OrderReady,  Orders.OrderExported, " & _
                                                                    "Orders.OrderInactive, OrdersDetails.ProductID, " & _
                                                                    "[Product].ProductPLUCode , [Product].ProductDescription, " & _
                                                                    "[Product].ProductWeight, [Product].CyhperType, " & _
                                                                    "CompanyType.CompanyTypeDesc, [ProductType].ProductType, " & _
                                                                    "[ProductPackaging].ProductPackaging, [Product].ProductTax,  " & _
                                                                    "[Product].ProductCustomText1 , [Product].ProductCustomText2, " & _
                                                                    "[Product].ProductCustomerCode, " & _
                                                                    "OrdersDetails.OrderItemWeightBased, OrdersDetails.OrderItemType, " & _
                                                                    "OrdersDetails.ItemUnitPrice, OrdersDetails.ItemQuantity, " & _
                                                                    "OrdersDetails.OrderItemWeight, OrdersDetails.OrderItemQuantity , " & _
                                                                    "OrdersDetails.ProductPick,  OrdersDetails.PriceChangeReason, " & _
                                                                    "OrdersDetails.OrderItemNote, OrdersDetails.InPickingList, " & _
                                                                    "Orders.OrderCartonCount, Orders.OrderHookCount, " & _
                                                                    "OrdersDetails.OrderDetailsID, Company.SuburbID, Company.StateID, " & _
                                                                    "Orders.CreditReasonID , [Product].ProductTypeID, [Product].ProductPackagingID,  " & _
                                                                    "Company.CompanyTypeID, Orders.OrderConNoteNo, Orders.OrderPurchaseOrderNo  " & _
                                                                    "FROM OrdersDetails INNER JOIN Orders " & _
                                                                    "ON Orders.OrderID = OrdersDetails.OrderID  " & _
                                                                    "LEFT OUTER JOIN CreditReason ON CreditReason.CreditReasonID = Orders.CreditReasonID  " & _
                                                                    "LEFT OUTER JOIN Company ON Company.CompanyID = Orders.CompanyID " & _
                                                                    "LEFT OUTER JOIN Suburb ON Suburb.SuburbID = Company.SuburbID " & _
                                                                    "LEFT OUTER JOIN [State] ON [State].StateID = Company.StateID " & _
                                                                    "LEFT OUTER JOIN CompanyType ON CompanyType.CompanyTypeID = Company.CompanyTypeID " & _
                                                                    "LEFT OUTER JOIN [Group] ON [Group].GroupID = Company.GroupID " & _
                                                                    "LEFT OUTER JOIN Employee ON [Employee].EmployeeID = Orders.EmployeeID " & _
                                                                    "INNER JOIN Product ON [Product].ProductID = OrdersDetails.ProductID " & _
                                                                    "INNER JOIN ProductType ON [ProductType].ProductTypeID = [Product].ProductTypeID  " & _
                                                                    "INNER JOIN ProductPackaging ON [ProductPackaging].ProductPackagingID = [Product].ProductPackagingID " & _
                                                                    "WHERE (OrdersDetails.OrderID = @OrderID)", sqlConn, Nothing)

                ' The Long order ID is sent as bigint.
                scOrders.Parameters.AddWithValue("@OrderID", lngOrderID)

                ' A read-only adapter for the single SELECT.
                Dim sdaOrders As New SqlClient.SqlDataAdapter(scOrders)
                ' The DataSet is assigned to the return value before Fill runs, which is why a
                ' failure inside Fill still returns this DataSet rather than Nothing.
                OrderReportDataSet = New DataSet
                ' The result table is named "OrdersDetails"; a caller reads it by that name or as
                ' Tables(0).
                sdaOrders.Fill(OrderReportDataSet, "OrdersDetails")
            End Using
        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Opens and closes its own connection from the connection string. Returns "" when no order has
    ''' this ID or its OrderNo is NULL. Exceptions reach the caller.
    ''' </summary>
    Friend Shared Function GetSONumber(ByVal strConnectionString As String, ByVal lngSaleOrderID As Long) As String
        ' Starts empty and is then set to fixed query text; only OrderID varies, as a parameter.
        Dim strSQLOrders As String = String.Empty
        ' The default result when no row comes back or OrderNo is NULL.
        GetSONumber = ""

        strSQLOrders = "SELECT OrderNo FROM Orders WHERE (OrderID = @OrderID)"
        ' This method owns the connection. Using disposes it, and so closes it, even when an
        ' exception leaves the block.
        Using sqlConn As New SqlConnection(strConnectionString)
            ' Open is needed because ExecuteReader below does not open a connection itself. A bad
            ' connection string or an unreachable server throws here and reaches the caller.
            sqlConn.Open()
            Using scOrders As SqlCommand = SqlCommandFactory.Create(strSQLOrders, sqlConn, Nothing)
                scOrders.Parameters.AddWithValue("@OrderID", lngSaleOrderID)
                Using drOrders As SqlClient.SqlDataReader = scOrders.ExecuteReader
                    Do While drOrders.Read
                        ' Item(0) is OrderNo, the only column selected.
                        If drOrders.Item(0) IsNot DBNull.Value Then
                            ' Each non-NULL row overwrites the result, so with several matches the
                            ' last one read wins.
                            GetSONumber = CStr(drOrders.Item(0))
                        End If
                    Loop
                    drOrders.Close()
                End Using
            End Using
            ' Explicit close before End Using; Dispose would close the connection anyway.
            sqlConn.Close()
        End Using
    End Function

    '' get courier
    Friend Shared Function GetCourier(ByVal sqlConn As SqlClient.SqlConnection, ByVal lngSelectOrderID As Long) As String
        ' Returns "" when the order has no freight company, because the INNER JOIN then yields no
        ' row. The connection must already be open, and exceptions reach the caller.
        GetCourier = ""

        ' FreightCompanyDescription is the only column and is read as Item(0) below.
        Using scDataComm As SqlCommand = SqlCommandFactory.Create("SELECT FreightCompany.FreightCompanyDescription FROM Orders " & _
                                                        "INNER JOIN FreightCompany ON Orders.FreightCompanyID = FreightCompany.FreightCompanyID " & _
                                                        "WHERE (Orders.OrderID = @OrderID)", sqlConn, Nothing)
            ' The Long order ID is sent as bigint.
            scDataComm.Parameters.AddWithValue("@OrderID", lngSelectOrderID)
            ' Needs the caller's connection to be open already.
            Using drDataReader As SqlClient.SqlDataReader = scDataComm.ExecuteReader
                Do While drDataReader.Read
                    ' There is no DBNull test here, so a NULL FreightCompanyDescription makes CStr
                    ' throw, and the exception reaches the caller. With several rows, the last one
                    ' read wins.
                    GetCourier = CStr(drDataReader.Item(0))
                Loop
                ' Closing the reader frees the connection for the caller's next command.
                drDataReader.Close()
            End Using
        End Using
    End Function

    '' get credit note
    Friend Shared Function GetCreditNote(ByVal sqlConn As SqlClient.SqlConnection, lngOrderID As Long) As String
        ' Returns "" when there is no such order, when CreditNote is NULL, or on any error.
        Try
            ' The first statement inside the Try, so a failure anywhere below still returns "".
            GetCreditNote = ""

            ' Runs on the caller's connection, which must be open for the reader.
            Using sqlCommOrders As SqlCommand = SqlCommandFactory.Create("SELECT CreditNote FROM Orders WHERE (OrderID = @OrderID)", sqlConn, Nothing)
                sqlCommOrders.Parameters.AddWithValue("@OrderID", lngOrderID)
                Using drOrders As SqlClient.SqlDataReader = sqlCommOrders.ExecuteReader
                    Do While drOrders.Read
                        ' A NULL CreditNote leaves the "" default.
                        If drOrders.Item(0) IsNot DBNull.Value Then
                            ' Each non-NULL row overwrites the result, so the last one read wins.
                            GetCreditNote = CStr(drOrders.Item(0))
                        End If
                    Loop
                    drOrders.Close()
                End Using
            End Using

        Catch ex As Exception
            '' Do nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the stored OrderDiscount, or 0 when the order is absent or the value is NULL. The
    ''' connection must be open, and exceptions reach the caller.
    ''' </summary>
    Friend Shared Function GetDiscount(ByVal SqlConnection As SqlClient.SqlConnection, _
                                       lngOrderID As Long) As Decimal

        ' Declared without Using; the reader is closed explicitly at the end.
        Dim drDataReader As SqlClient.SqlDataReader
        Dim scDataComm As SqlCommand

        ' 0 is the answer both for a missing order and for a NULL discount, so the caller cannot
        ' tell them apart.
        GetDiscount = 0

        ' The order ID goes in as a parameter; OrderDiscount is the only column read.
        scDataComm = SqlCommandFactory.Create("SELECT OrderDiscount FROM Orders WHERE (OrderID = @OrderID)", SqlConnection, Nothing)
        scDataComm.Parameters.AddWithValue("@OrderID", lngOrderID)

        ' The caller's connection must be open. An error here or in Read reaches the caller.
        drDataReader = scDataComm.ExecuteReader

        Do While drDataReader.Read
            If drDataReader.Item(0) IsNot DBNull.Value Then
                ' CDec converts the stored money value. Each non-NULL row overwrites the result,
                ' so the last one read wins.
                GetDiscount = CDec(drDataReader.Item(0))
            End If
        Loop

        ' Closing the reader frees the connection for the caller's next command.
        drDataReader.Close()
    End Function

    '' get carton count
    Friend Shared Function GetCartonCount(sqlConn As SqlClient.SqlConnection, lngOrderID As Long, ByRef intHookCount As Integer, ByRef intCartonFreshCount As Integer, ByRef intCartonFrozenCount As Integer, ByRef intPalletCount As Integer, ByRef decTotalWgt As Decimal) As Integer
        ' Returns OrderCartonCount, or 0 when it is NULL or the order is absent. Each ByRef count
        ' is assigned only when its column is not NULL, so it otherwise keeps whatever the caller
        ' passed in. Errors are swallowed, and any values read before the failure stay set.
        Dim dsDataSet As New DataSet
        ' Set before the Try, so a failure before the carton column is read returns 0.
        GetCartonCount = 0
        
        Try
            ' One query returns all five counts, and they are read by column name below.
            Using scDataComm As SqlCommand = SqlCommandFactory.Create("SELECT OrderID, OrderHookCount, OrderCartonCount, OrderFreshCarton, OrderFrozenCarton, OrderPalletCount FROM Orders WHERE (OrderID = @OrderID)", sqlConn, Nothing)
                scDataComm.Parameters.AddWithValue("@OrderID", lngOrderID)
                ' Needs an open connection. The reader is closed after the loop.
                Dim drDataReader As SqlClient.SqlDataReader = scDataComm.ExecuteReader
                Do While drDataReader.Read
                    If drDataReader.Item("OrderCartonCount") IsNot DBNull.Value Then
                        ' CInt converts the stored value. A value outside the Integer range throws
                        ' and ends in the Catch, keeping everything set so far.
                        GetCartonCount = CInt(drDataReader.Item("OrderCartonCount"))
                    End If

                    If drDataReader.Item("OrderHookCount") IsNot DBNull.Value Then
                        ' ByRef, so the caller's variable is written directly, and a value set
                        ' here survives even if a later step fails.
                        intHookCount = CInt(drDataReader.Item("OrderHookCount"))
                    End If

                    If drDataReader.Item("OrderFreshCarton") IsNot DBNull.Value Then
                        ' Written only when OrderFreshCarton is not NULL.
                        intCartonFreshCount = CInt(drDataReader.Item("OrderFreshCarton"))
                    End If

                    If drDataReader.Item("OrderFrozenCarton") IsNot DBNull.Value Then
                        ' Written only when OrderFrozenCarton is not NULL.
                        intCartonFrozenCount = CInt(drDataReader.Item("OrderFrozenCarton"))
                    End If

                    If drDataReader.Item("OrderPalletCount") IsNot DBNull.Value Then
                        ' The pallet count is the last value read from the order row.
                        intPalletCount = CInt(drDataReader.Item("OrderPalletCount"))
                    End If
                Loop
                ' Closed before the next command runs on the same connection; a connection without
                ' multiple active result sets cannot start another command while a reader is open.
                drDataReader.Close()
            End Using


            ' Loads each line's note and type for the order into the local DataSet's
            ' "OrdersDetails" table.
            Using scDataComm As SqlCommand = SqlCommandFactory.Create("Select OrderItemNote, OrderItemType FROM OrdersDetails WHERE (OrderID = @OrderID)", sqlConn, Nothing)
                scDataComm.Parameters.AddWithValue("@OrderID", lngOrderID)
                Dim sdaCartons As New SqlClient.SqlDataAdapter(scDataComm)

                ' The connection is already open from the reader above, so Fill runs on it and
                ' leaves it open.
                sdaCartons.Fill(dsDataSet, "OrdersDetails")
            End Using

        Catch ex As Exception
            '' Do nothing
        End Try
    End Function

    '' get id
    Friend Shared Function GetID(ByVal strConnectionString As String, ByVal strSONumber As String) As Long
        ' Opens its own connection. Returns -1 when no order has this OrderNo or on error; errors
        ' are logged, not rethrown. With duplicate OrderNo values, the query has no ORDER BY, so
        ' which OrderID is returned is not fixed.
        Dim strSQLOrders As String = String.Empty
        ' -1 marks "not found" and "failed", since no real OrderID is expected to be -1.
        GetID = -1

        Try
            ' Matches on OrderNo, the text sales-order number, not on OrderID.
            strSQLOrders = "SELECT OrderID FROM Orders WHERE (OrderNo = @OrderNo)"
            Using sqlConn As New SqlConnection(strConnectionString)
                ' Opened here because the reader below needs an open connection. An open failure
                ' is logged and -1 is returned.
                sqlConn.Open()
                Using scOrders As SqlCommand = SqlCommandFactory.Create(strSQLOrders, sqlConn, Nothing)
                    ' Sent as nvarchar. A Nothing value leaves the parameter unsupplied, so the
                    ' query fails, and that failure is logged.
                    scOrders.Parameters.AddWithValue("@OrderNo", strSONumber)
                    Using drOrders As SqlClient.SqlDataReader = scOrders.ExecuteReader
                        Do While drOrders.Read
                            If drOrders.Item(0) IsNot DBNull.Value Then
                                ' CLng converts the ID. Each non-NULL row overwrites the result.
                                GetID = CLng(drOrders.Item(0))
                            End If
                        Loop
                        drOrders.Close()
                    End Using
                End Using
                ' Explicit close; the Using would close the connection anyway.
                sqlConn.Close()
            End Using
        Catch ex As Exception
            ' Logs the full exception text through Log.LogError. The caller sees only -1.
            Log.LogError(ex.ToString)
        End Try


    End Function

    '' check by sales order number
    Friend Shared Function CheckByOrderNumber(ByVal sqlConn As SqlClient.SqlConnection, intCompanyID As Integer, strOrderNumber As String) As Integer
        ' Returns 0 when no order matches both the number and the company.
        CheckByOrderNumber = 0
        ' Needs an open connection. There is no Try, so errors reach the caller.
        Using scOrders As SqlCommand = SqlCommandFactory.Create("SELECT OrderID FROM Orders " & _
                                                                "WHERE (OrderNo = @OrderNo) And (CompanyID = @CompanyID) ORDER BY OrderID DESC", sqlConn, Nothing)
            ' OrderNo is matched as nvarchar text.
            scOrders.Parameters.AddWithValue("@OrderNo", strOrderNumber)
            ' The Integer company ID is inferred as int.
            scOrders.Parameters.AddWithValue("@CompanyID", intCompanyID)
            Using drOrders As SqlClient.SqlDataReader = scOrders.ExecuteReader
                Do While drOrders.Read
                    ' Rows come back in OrderID DESC order and every row overwrites the result, so
                    ' the value left after the loop is the last row read, which is the smallest
                    ' matching OrderID. For example, matches 812 and 640 return 640. Returns 0
                    ' when nothing matches.
                    CheckByOrderNumber = CInt(drOrders.Item(0))
                Loop
                ' Closing the reader frees the connection for the caller.
                drOrders.Close()
            End Using
        End Using
    End Function

    '' check by saleordercode
    Friend Shared Function CheckByOrderAccountID(ByVal sqlConn As SqlClient.SqlConnection, strOrderAccountID As String, ByRef blnOrderExported As Boolean, ByRef decOrderItemPicked As Decimal) As Integer
        ' Groups to one row per matching order. Thanks to the LEFT JOIN, an order with no lines
        ' still matches, with TotalPickedQty NULL. When nothing matches, the result is 0 and both
        ' ByRef values keep what the caller passed in.
        CheckByOrderAccountID = 0
        ' GROUP BY OrderID and OrderExported gives one row per order, and SUM adds
        ' OrderItemQuantity over that order's lines, ignoring NULL quantities. For example, lines
        ' of 3, NULL and 2 give 5.
        Using scOrders As SqlCommand = SqlCommandFactory.Create("SELECT Orders.OrderID, Orders.OrderExported, SUM(OrdersDetails.OrderItemQuantity) AS [TotalPickedQty] " & _
                                                                "FROM Orders  LEFT OUTER JOIN OrdersDetails ON Orders.OrderID= OrdersDetails.OrderID WHERE (Orders.OrderAccountID = @OrderAccountID) " & _
                                                                " GROUP BY Orders.OrderID, Orders.OrderExported ORDER BY Orders.OrderID DESC", sqlConn, Nothing)
            ' Matched as text against OrderAccountID.
            scOrders.Parameters.AddWithValue("@OrderAccountID", strOrderAccountID)
            Using drOrders As SqlClient.SqlDataReader = scOrders.ExecuteReader
                Do While drOrders.Read
                    ' Same descending read with overwrite as CheckByOrderNumber, so the smallest
                    ' matching OrderID wins. blnOrderExported and decOrderItemPicked are set from
                    ' that same row, because all three are overwritten together on each pass.
                    CheckByOrderAccountID = CInt(drOrders.Item("OrderID"))
                    ' The raw OrderExported value, which may be NULL, goes to
                    ' clsGeneralMethods.ParseBoolean with False as the other argument.
                    blnOrderExported = clsGeneralMethods.ParseBoolean(drOrders.Item("OrderExported"), False)
                    ' TotalPickedQty is NULL for an order with no lines or only NULL quantities.
                    ' The raw value goes to clsGeneralMethods.ParseDecimal with -1 and 0.
                    decOrderItemPicked = clsGeneralMethods.ParseDecimal(drOrders.Item("TotalPickedQty"), -1, 0)
                Loop
                ' Closing the reader frees the connection for the caller.
                drOrders.Close()
            End Using
        End Using
    End Function

    '' check by sales order number
    Friend Shared Function CheckByOrderNumber(ByVal sqlConn As SqlClient.SqlConnection, intCompanyID As Integer, strOrderNumber As String, ByRef blnOrderExported As Boolean, ByRef decOrderItemPicked As Decimal) As Integer
        ' Unlike CheckByOrderAccountID, the picked quantity comes from the stored
        ' Orders.OrderItemsPicked, not from summing the lines. Both ByRef values are left
        ' untouched when nothing matches.
        CheckByOrderNumber = 0
        ' Reads the picked quantity stored on the order row itself. There is no join, so the line
        ' table is not consulted.
        Using scOrders As SqlCommand = SqlCommandFactory.Create("SELECT OrderID, OrderExported, OrderItemsPicked FROM Orders " & _
                                                                "WHERE (OrderNo = @OrderNo) And (CompanyID = @CompanyID) ORDER BY OrderID DESC", sqlConn, Nothing)
            scOrders.Parameters.AddWithValue("@OrderNo", strOrderNumber)
            ' The Integer company ID is inferred as int.
            scOrders.Parameters.AddWithValue("@CompanyID", intCompanyID)
            Using drOrders As SqlClient.SqlDataReader = scOrders.ExecuteReader
                Do While drOrders.Read
                    ' Rows are read in descending order and each one overwrites the last, so the
                    ' smallest matching OrderID is returned. The two ByRef values come from that
                    ' same order's row.
                    CheckByOrderNumber = CInt(drOrders.Item("OrderID"))
                    ' Same ParseBoolean call as in CheckByOrderAccountID, on OrderExported.
                    blnOrderExported = clsGeneralMethods.ParseBoolean(drOrders.Item("OrderExported"), False)
                    ' OrderItemsPicked may be NULL; the raw value goes to ParseDecimal with -1 and
                    ' 0.
                    decOrderItemPicked = clsGeneralMethods.ParseDecimal(drOrders.Item("OrderItemsPicked"), -1, 0)
                Loop
                ' Closing the reader frees the connection for the caller.
                drOrders.Close()
            End Using
        End Using
    End Function

    '' check by saleforce order sfid
    Friend Shared Function CheckBySalesForeSFID(ByVal sqlConn As SqlClient.SqlConnection, strSalesForceOrderSFID As String) As Integer
        ' Returns 0 when no order carries this SalesForce SFID. The closing parenthesis ends the
        ' condition, so no space is needed before ORDER BY.
        CheckBySalesForeSFID = 0
        ' Matches on SalesForceOrderSFID text. Needs an open connection, and errors reach the
        ' caller.
        Using scOrders As SqlCommand = SqlCommandFactory.Create("SELECT OrderID FROM Orders " & _
                                                                "WHERE (SalesForceOrderSFID = @SalesForceOrderSFID)ORDER BY OrderID DESC", sqlConn, Nothing)
            ' The SFID is sent as nvarchar. A Nothing value would leave the parameter unsupplied
            ' and the query would fail.
            scOrders.Parameters.AddWithValue("@SalesForceOrderSFID", strSalesForceOrderSFID)
            Using drOrders As SqlClient.SqlDataReader = scOrders.ExecuteReader
                Do While drOrders.Read
                    ' Rows are read in descending order and each one overwrites the last, so the
                    ' smallest matching OrderID is kept. Returns 0 when no order has this SFID.
                    CheckBySalesForeSFID = CInt(drOrders.Item(0))
                Loop
                ' Closing the reader frees the connection for the caller.
                drOrders.Close()
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Inserts one order without a transaction and returns the new OrderID. This is the only insert
    ''' that writes OrderBuyerCode, OrderSupplierCode, OrderShipToDCCode and OrderVersionNo. Any
    ''' failure becomes an ApplicationException with the original as the inner exception.
    ''' </summary>
    Friend Shared Function InsertOrder( _
           ByVal scConnection As SqlClient.SqlConnection, _
           ByVal intEmployeeID As Integer, _
           ByVal dtOrderedDate As Date, _
           ByVal strOrderInstructions As String, _
           ByVal blnOrderPackaged As Boolean, _
           ByVal blnOrderPickup As Boolean, _
           ByVal dtOrderCheckoutDate As Date, _
           ByVal blnOrderInactive As Boolean, _
           ByVal strOrderNo As String, _
           ByVal blnOrderHalfPackaged As Boolean, _
           ByVal intCompanyID As Nullable(Of Integer), _
           ByVal strOrderNote As String, _
           ByVal blnOrderDelivery As Boolean, _
           ByVal blnOrderReady As Nullable(Of Boolean), _
           ByVal blnOrderExported As Nullable(Of Boolean), _
           ByVal intOrderHookCount As Nullable(Of Integer), _
           ByVal intOrderCartonCount As Nullable(Of Integer), _
           ByVal strOrderAccountID As String, _
           Optional ByVal blnOrderSlip As Nullable(Of Boolean) = Nothing, _
           Optional ByVal dtOrderLockDateTime As Nullable(Of Date) = Nothing, _
           Optional ByVal blnOrderLocked As Nullable(Of Boolean) = Nothing, _
           Optional ByVal intOrdersLocationID As Nullable(Of Integer) = Nothing, _
           Optional ByVal blnOrderPrinted As Nullable(Of Boolean) = Nothing, _
           Optional ByVal strCreditInvoiceNum As String = Nothing, _
           Optional ByVal strCreditNote As String = Nothing, _
           Optional ByVal intCreditReasonID As Nullable(Of Integer) = Nothing, _
           Optional ByVal intSalesRepID As Nullable(Of Integer) = Nothing, _
           Optional ByVal intFreightCompanyID As Nullable(Of Integer) = Nothing, _
           Optional ByVal decOrderDiscount As Nullable(Of Decimal) = Nothing, _
           Optional ByVal blnOrderUploaded As Nullable(Of Boolean) = Nothing, _
           Optional ByVal dtOrderUpdatePackedDate As Nullable(Of Date) = Nothing, _
           Optional ByVal decOrderItemsOrdered As Nullable(Of Decimal) = Nothing, _
           Optional ByVal decOrderItemsPicked As Nullable(Of Decimal) = Nothing, _
           Optional ByVal decOrderTotal As Nullable(Of Decimal) = Nothing, _
           Optional ByVal dtOrderExportedDate As Nullable(Of Date) = Nothing, _
           Optional ByVal strOrderSource As String = Nothing, _
           Optional ByVal decOrderTotalInc As Nullable(Of Decimal) = Nothing, _
           Optional ByVal decOrderCreditID As Nullable(Of Decimal) = Nothing,
           Optional ByVal strOrderBuyerCode As String = Nothing,
           Optional ByVal strOrderSupplierCode As String = Nothing,
           Optional ByVal strOrderShipToDCCode As String = Nothing,
           Optional ByVal strOrderVersionNo As String = Nothing) As Integer
        ' The insert and the identity read share one Try, so every failure comes out as the same
        ' ApplicationException type.
        Try
            ' OrderID is not in the column list, so the database assigns it. Each column pairs by
            ' position with the @name at the same place in VALUES, and every @name needs a
            ' matching Add below or SQL Server rejects the statement.
            Using scInsert As SqlCommand = SqlCommandFactory.Create("INSERT INTO [Orders] " & _
                "([EmployeeID], [OrderedDate], [OrderInstructions], [OrderPackaged], [OrderPickup], " & _
                "[OrderCheckoutDate], [OrderInactive], [OrderNo], [OrderHalfPackaged], [CompanyID], " & _
                "[OrderNote], [OrderDelivery], [OrderReady], [OrderExported], [OrderHookCount], " & _
                "[OrderCartonCount], [OrderAccountID], [OrderSlip], [OrderLockDateTime], [OrderLocked], " & _
                "[OrdersLocationID], [OrderPrinted], [CreditInvoiceNum], [CreditNote], [CreditReasonID], " & _
                "[SalesRepID], [FreightCompanyID], [OrderDiscount], [OrderUploaded], [OrderUpdatePackedDate], " & _
                "[OrderItemsOrdered], [OrderItemsPicked], [OrderTotal], [OrderExportedDate], [OrderSource], " & _
                "[OrderTotalInc], [OrderCreditID], [OrderBuyerCode], " & _
                "[OrderSupplierCode], [OrderShipToDCCode], [OrderVersionNo]" & _
                ") VALUES (" & _
                "@EmployeeID, @OrderedDate, @OrderInstructions, @OrderPackaged, @OrderPickup, " & _
                "@OrderCheckoutDate, @OrderInactive, @OrderNo, @OrderHalfPackaged, @CompanyID, " & _
                "@OrderNote, @OrderDelivery, @OrderReady, @OrderExported, @OrderHookCount, " & _
                "@OrderCartonCount, @OrderAccountID, @OrderSlip, @OrderLockDateTime, @OrderLocked, " & _
                "@OrdersLocationID, @OrderPrinted, @CreditInvoiceNum, @CreditNote, @CreditReasonID, " & _
                "@SalesRepID, @FreightCompanyID, @OrderDiscount, @OrderUploaded, @OrderUpdatePackedDate, " & _
                "@OrderItemsOrdered, @OrderItemsPicked, @OrderTotal, @OrderExportedDate, @OrderSource, " & _
                "@OrderTotalInc, @OrderCreditID, @OrderBuyerCode, " & _
                "@OrderSupplierCode, @OrderShipToDCCode, @OrderVersionNo" & _
                ")", scConnection, Nothing)

                ' EmployeeID is a required Integer and is always sent as a value; this insert
                ' cannot store NULL there.
                scInsert.Parameters.Add("@EmployeeID", SqlDbType.Int).Value = intEmployeeID
                ' SqlDbType.DateTime accepts dates from the year 1753 on. An uninitialised Date,
                ' which has year 1, is rejected when the insert executes and ends in the Catch.
                scInsert.Parameters.Add("@OrderedDate", SqlDbType.DateTime).Value = dtOrderedDate
                ' strOrderInstructions, strOrderNo and strOrderNote are used without a Nothing
                ' check. A parameter whose Value is Nothing counts as not supplied, so the insert
                ' fails if any of them is Nothing. An empty string is stored as an empty string,
                ' not NULL.
                scInsert.Parameters.Add("@OrderInstructions", SqlDbType.NVarChar).Value = strOrderInstructions
                ' Plain Boolean flags are sent as bit 1 or 0.
                scInsert.Parameters.Add("@OrderPackaged", SqlDbType.Bit).Value = blnOrderPackaged
                scInsert.Parameters.Add("@OrderPickup", SqlDbType.Bit).Value = blnOrderPickup
                ' The checkout date has the same 1753 lower limit. GetCompanyRecentOrders sorts on
                ' this column.
                scInsert.Parameters.Add("@OrderCheckoutDate", SqlDbType.DateTime).Value = dtOrderCheckoutDate
                ' Stored as given. The ArrowTencia export and GetCompanyRecentOrders select only
                ' rows with OrderInactive = 1.
                scInsert.Parameters.Add("@OrderInactive", SqlDbType.Bit).Value = blnOrderInactive
                ' NVarChar with no size set, so SqlClient sizes the parameter from the string's
                ' length. GetID and CheckByOrderNumber look orders up by this value.
                scInsert.Parameters.Add("@OrderNo", SqlDbType.NVarChar).Value = strOrderNo
                scInsert.Parameters.Add("@OrderHalfPackaged", SqlDbType.Bit).Value = blnOrderHalfPackaged
                ' From here on, a Nullable without a value, or a string that is Nothing, is sent
                ' as DBNull so the column stores NULL.
                If Not intCompanyID.HasValue Then
                    ' No company: the column stores NULL. The Add calls can come in any order,
                    ' because parameters are matched by name.
                    scInsert.Parameters.Add("@CompanyID", SqlDbType.Int).Value = DBNull.Value
                Else
                    ' .Value unwraps the Integer.
                    scInsert.Parameters.Add("@CompanyID", SqlDbType.Int).Value = intCompanyID.Value
                End If
                scInsert.Parameters.Add("@OrderNote", SqlDbType.NVarChar).Value = strOrderNote
                scInsert.Parameters.Add("@OrderDelivery", SqlDbType.Bit).Value = blnOrderDelivery
                If Not blnOrderReady.HasValue Then
                    ' Tri-state flag: a Nullable without a value stores NULL rather than False.
                    scInsert.Parameters.Add("@OrderReady", SqlDbType.Bit).Value = DBNull.Value
                Else
                    scInsert.Parameters.Add("@OrderReady", SqlDbType.Bit).Value = blnOrderReady.Value
                End If
                If Not blnOrderExported.HasValue Then
                    ' A NULL OrderExported counts as not exported for the export and discount
                    ' queries above, which test IS NULL OR = 0.
                    scInsert.Parameters.Add("@OrderExported", SqlDbType.Bit).Value = DBNull.Value
                Else
                    scInsert.Parameters.Add("@OrderExported", SqlDbType.Bit).Value = blnOrderExported.Value
                End If
                If Not intOrderHookCount.HasValue Then
                    ' With a NULL hook count, GetCartonCount leaves the caller's hook variable
                    ' unchanged for this order.
                    scInsert.Parameters.Add("@OrderHookCount", SqlDbType.Int).Value = DBNull.Value
                Else
                    scInsert.Parameters.Add("@OrderHookCount", SqlDbType.Int).Value = intOrderHookCount.Value
                End If
                If Not intOrderCartonCount.HasValue Then
                    ' With a NULL carton count, GetCartonCount returns 0 for this order.
                    scInsert.Parameters.Add("@OrderCartonCount", SqlDbType.Int).Value = DBNull.Value
                Else
                    scInsert.Parameters.Add("@OrderCartonCount", SqlDbType.Int).Value = intOrderCartonCount.Value
                End If
                If strOrderAccountID Is Nothing Then
                    ' A Nothing account ID stores NULL, while an empty string is stored as an
                    ' empty string. CheckByOrderAccountID's equality test can match a stored
                    ' string but never a NULL.
                    scInsert.Parameters.Add("@OrderAccountID", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    scInsert.Parameters.Add("@OrderAccountID", SqlDbType.NVarChar).Value = strOrderAccountID
                End If
                If Not blnOrderSlip.HasValue Then
                    ' An absent slip flag stores NULL.
                    scInsert.Parameters.Add("@OrderSlip", SqlDbType.Bit).Value = DBNull.Value
                Else
                    scInsert.Parameters.Add("@OrderSlip", SqlDbType.Bit).Value = blnOrderSlip.Value
                End If
                If Not dtOrderLockDateTime.HasValue Then
                    ' An absent lock time stores NULL.
                    scInsert.Parameters.Add("@OrderLockDateTime", SqlDbType.DateTime).Value = DBNull.Value
                Else
                    ' This runs only when HasValue is True. Boxing a Nullable(Of Date) that has a
                    ' value stores the Date itself, so the parameter gets a plain date.
                    scInsert.Parameters.Add("@OrderLockDateTime", SqlDbType.DateTime).Value = dtOrderLockDateTime
                End If
                If Not blnOrderLocked.HasValue Then
                    ' An absent lock flag stores NULL.
                    scInsert.Parameters.Add("@OrderLocked", SqlDbType.Bit).Value = DBNull.Value
                Else
                    scInsert.Parameters.Add("@OrderLocked", SqlDbType.Bit).Value = blnOrderLocked.Value
                End If
                If Not intOrdersLocationID.HasValue Then
                    scInsert.Parameters.Add("@OrdersLocationID", SqlDbType.Int).Value = DBNull.Value
                Else
                    scInsert.Parameters.Add("@OrdersLocationID", SqlDbType.Int).Value = intOrdersLocationID.Value
                End If
                If Not blnOrderPrinted.HasValue Then
                    scInsert.Parameters.Add("@OrderPrinted", SqlDbType.Bit).Value = DBNull.Value
                Else
                    scInsert.Parameters.Add("@OrderPrinted", SqlDbType.Bit).Value = blnOrderPrinted.Value
                End If
                If strCreditInvoiceNum Is Nothing Then
                    ' A Nothing credit invoice number stores NULL.
                    scInsert.Parameters.Add("@CreditInvoiceNum", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    scInsert.Parameters.Add("@CreditInvoiceNum", SqlDbType.NVarChar).Value = strCreditInvoiceNum
                End If
                If strCreditNote Is Nothing Then
                    ' A NULL CreditNote is later read back as "" by GetCreditNote.
                    scInsert.Parameters.Add("@CreditNote", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    scInsert.Parameters.Add("@CreditNote", SqlDbType.NVarChar).Value = strCreditNote
                End If
                If Not intCreditReasonID.HasValue Then
                    ' An absent credit reason stores NULL; the report query's LEFT JOIN then gives
                    ' a NULL description.
                    scInsert.Parameters.Add("@CreditReasonID", SqlDbType.Int).Value = DBNull.Value
                Else
                    scInsert.Parameters.Add("@CreditReasonID", SqlDbType.Int).Value = intCreditReasonID.Value
                End If
                If Not intSalesRepID.HasValue Then
                    ' An absent sales rep stores NULL.
                    scInsert.Parameters.Add("@SalesRepID", SqlDbType.Int).Value = DBNull.Value
                Else
                    scInsert.Parameters.Add("@SalesRepID", SqlDbType.Int).Value = intSalesRepID.Value
                End If
                If Not intFreightCompanyID.HasValue Then
                    scInsert.Parameters.Add("@FreightCompanyID", SqlDbType.Int).Value = DBNull.Value
                Else
                    ' With a FreightCompanyID set, GetCourier can find the description through its
                    ' join; a NULL gives it no row and it returns "".
                    scInsert.Parameters.Add("@FreightCompanyID", SqlDbType.Int).Value = intFreightCompanyID.Value
                End If
                If Not decOrderDiscount.HasValue Then
                    ' SqlDbType.Money holds four decimal places. A Decimal with more places is
                    ' rounded as it is sent.
                    scInsert.Parameters.Add("@OrderDiscount", SqlDbType.Money).Value = DBNull.Value
                Else
                    ' A supplied discount is stored as given. CalculateDiscount and
                    ' CalculateOrderCompanyDiscount may later overwrite it through Update.
                    scInsert.Parameters.Add("@OrderDiscount", SqlDbType.Money).Value = decOrderDiscount.Value
                End If
                If Not blnOrderUploaded.HasValue Then
                    scInsert.Parameters.Add("@OrderUploaded", SqlDbType.Bit).Value = DBNull.Value
                Else
                    ' An absent upload flag stores NULL.
                    scInsert.Parameters.Add("@OrderUploaded", SqlDbType.Bit).Value = blnOrderUploaded.Value
                End If
                If Not dtOrderUpdatePackedDate.HasValue Then
                    scInsert.Parameters.Add("@OrderUpdatePackedDate", SqlDbType.DateTime).Value = DBNull.Value
                Else
                    ' Reached only when HasValue is True, so the boxed value is the Date itself.
                    scInsert.Parameters.Add("@OrderUpdatePackedDate", SqlDbType.DateTime).Value = dtOrderUpdatePackedDate
                End If
                If Not decOrderItemsOrdered.HasValue Then
                    scInsert.Parameters.Add("@OrderItemsOrdered", SqlDbType.[Decimal]).Value = DBNull.Value
                Else
                    ' SqlDbType.Decimal with no precision or scale set, so SqlClient infers them
                    ' from the Decimal value being sent.
                    scInsert.Parameters.Add("@OrderItemsOrdered", SqlDbType.[Decimal]).Value = decOrderItemsOrdered.Value
                End If
                If Not decOrderItemsPicked.HasValue Then
                    scInsert.Parameters.Add("@OrderItemsPicked", SqlDbType.[Decimal]).Value = DBNull.Value
                Else
                    ' OrderItemsPicked is what the second CheckByOrderNumber overload reads back.
                    scInsert.Parameters.Add("@OrderItemsPicked", SqlDbType.[Decimal]).Value = decOrderItemsPicked.Value
                End If
                If Not decOrderTotal.HasValue Then
                    scInsert.Parameters.Add("@OrderTotal", SqlDbType.[Decimal]).Value = DBNull.Value
                Else
                    ' An OrderTotal below 0 is what CheckOrderCredit reports as a credit.
                    scInsert.Parameters.Add("@OrderTotal", SqlDbType.[Decimal]).Value = decOrderTotal.Value
                End If
                If Not dtOrderExportedDate.HasValue Then
                    scInsert.Parameters.Add("@OrderExportedDate", SqlDbType.DateTime).Value = DBNull.Value
                Else
                    ' The export date is stored only when one is given.
                    scInsert.Parameters.Add("@OrderExportedDate", SqlDbType.DateTime).Value = dtOrderExportedDate
                End If
                If strOrderSource Is Nothing Then
                    scInsert.Parameters.Add("@OrderSource", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    ' The export queries above select orders whose source contains "EDI
                    ' Importing", so this text decides whether those exports pick the order up.
                    scInsert.Parameters.Add("@OrderSource", SqlDbType.NVarChar).Value = strOrderSource
                End If
                If Not decOrderTotalInc.HasValue Then
                    scInsert.Parameters.Add("@OrderTotalInc", SqlDbType.[Decimal]).Value = DBNull.Value
                Else
                    ' An absent total including tax stores NULL.
                    scInsert.Parameters.Add("@OrderTotalInc", SqlDbType.[Decimal]).Value = decOrderTotalInc.Value
                End If
                If Not decOrderCreditID.HasValue Then
                    scInsert.Parameters.Add("@OrderCreditID", SqlDbType.[Decimal]).Value = DBNull.Value
                Else
                    ' OrderCreditID is sent as a Decimal.
                    scInsert.Parameters.Add("@OrderCreditID", SqlDbType.[Decimal]).Value = decOrderCreditID.Value
                End If

                If strOrderBuyerCode Is Nothing Then
                    scInsert.Parameters.Add("@OrderBuyerCode", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    ' The buyer code follows the same Nothing-to-NULL rule as the other optional
                    ' strings.
                    scInsert.Parameters.Add("@OrderBuyerCode", SqlDbType.NVarChar).Value = strOrderBuyerCode
                End If

                If strOrderSupplierCode Is Nothing Then
                    scInsert.Parameters.Add("@OrderSupplierCode", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    ' The supplier code follows the same rule.
                    scInsert.Parameters.Add("@OrderSupplierCode", SqlDbType.NVarChar).Value = strOrderSupplierCode
                End If

                If strOrderShipToDCCode Is Nothing Then
                    scInsert.Parameters.Add("@OrderShipToDCCode", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    ' The ship-to code follows the same rule.
                    scInsert.Parameters.Add("@OrderShipToDCCode", SqlDbType.NVarChar).Value = strOrderShipToDCCode
                End If

                If strOrderVersionNo Is Nothing Then
                    scInsert.Parameters.Add("@OrderVersionNo", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    ' The version number is the last parameter, matching the last column in the
                    ' list.
                    scInsert.Parameters.Add("@OrderVersionNo", SqlDbType.NVarChar).Value = strOrderVersionNo
                End If

                ' Runs the insert. A constraint or type error here is wrapped by the Catch, and no
                ' ID is read.
                scInsert.ExecuteNonQuery()
            End Using

            ' Now get the recently inserted auto-generated field OrderID
            Using scRetrieve As SqlCommand = SqlCommandFactory.Create("SELECT @@Identity", scConnection, Nothing)
                ' @@Identity gives the last identity value generated on this connection. So this
                ' must run on the same connection straight after the insert, with nothing else
                ' inserted in between. CInt throws if the value is beyond the Integer range, and
                ' the Catch then wraps that.
                Return CInt(scRetrieve.ExecuteScalar())
            End Using
        Catch ex As Exception
            ' Every insert method uses the same "clsSMSOrders.Insert" text. The inner exception's
            ' stack trace shows which one failed.
            Throw New ApplicationException("clsSMSOrders.Insert: Error inserting record to table ""Orders"": " & ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' Same columns as InsertOrder except the four code columns, run inside stTransaction. This
    ''' method neither commits nor rolls back; the transaction's outcome belongs to the caller.
    ''' </summary>
    Friend Shared Function InsertOrderEDI( _
           ByVal scConnection As SqlClient.SqlConnection, _
           ByVal stTransaction As SqlClient.SqlTransaction, _
           ByVal intEmployeeID As Integer, _
           ByVal dtOrderedDate As Date, _
           ByVal strOrderInstructions As String, _
           ByVal blnOrderPackaged As Boolean, _
           ByVal blnOrderPickup As Boolean, _
           ByVal dtOrderCheckoutDate As Date, _
           ByVal blnOrderInactive As Boolean, _
           ByVal strOrderNo As String, _
           ByVal blnOrderHalfPackaged As Boolean, _
           ByVal intCompanyID As Nullable(Of Integer), _
           ByVal strOrderNote As String, _
           ByVal blnOrderDelivery As Boolean, _
           ByVal blnOrderReady As Nullable(Of Boolean), _
           ByVal blnOrderExported As Nullable(Of Boolean), _
           ByVal intOrderHookCount As Nullable(Of Integer), _
           ByVal intOrderCartonCount As Nullable(Of Integer), _
           ByVal strOrderAccountID As String, _
           ByVal blnOrderSlip As Nullable(Of Boolean), _
           ByVal dtOrderLockDateTime As Nullable(Of Date), _
           ByVal blnOrderLocked As Nullable(Of Boolean), _
           ByVal intOrdersLocationID As Nullable(Of Integer), _
           ByVal blnOrderPrinted As Nullable(Of Boolean), _
           ByVal strCreditInvoiceNum As String, _
           ByVal strCreditNote As String, _
           ByVal intCreditReasonID As Nullable(Of Integer), _
           ByVal intSalesRepID As Nullable(Of Integer), _
           ByVal intFreightCompanyID As Nullable(Of Integer), _
           ByVal decOrderDiscount As Nullable(Of Decimal), _
           ByVal blnOrderUploaded As Nullable(Of Boolean), _
           ByVal dtOrderUpdatePackedDate As Nullable(Of Date), _
           ByVal decOrderItemsOrdered As Nullable(Of Decimal), _
           ByVal decOrderItemsPicked As Nullable(Of Decimal), _
           ByVal decOrderTotal As Nullable(Of Decimal), _
           ByVal dtOrderExportedDate As Nullable(Of Date), _
           ByVal strOrderSource As String, _
           ByVal decOrderTotalInc As Nullable(Of Decimal), _
           ByVal decOrderCreditID As Nullable(Of Decimal)) As Integer
        ' The insert and the identity read share one Try. A failure in either is wrapped, and
        ' stTransaction is left exactly as it was.
        Try
            ' stTransaction goes to SqlCommandFactory.Create along with the connection. The column
            ' list ends at OrderCreditID, and OrderID comes from the table's identity.
            Using scInsert As SqlCommand = SqlCommandFactory.Create("INSERT INTO [Orders] " & _
                "([EmployeeID], [OrderedDate], [OrderInstructions], [OrderPackaged], [OrderPickup], " & _
                "[OrderCheckoutDate], [OrderInactive], [OrderNo], [OrderHalfPackaged], [CompanyID], " & _
                "[OrderNote], [OrderDelivery], [OrderReady], [OrderExported], [OrderHookCount], " & _
                "[OrderCartonCount], [OrderAccountID], [OrderSlip], [OrderLockDateTime], [OrderLocked], " & _
                "[OrdersLocationID], [OrderPrinted], [CreditInvoiceNum], [CreditNote], [CreditReasonID], " & _
                "[SalesRepID], [FreightCompanyID], [OrderDiscount], [OrderUploaded], [OrderUpdatePackedDate], " & _
                "[OrderItemsOrdered], [OrderItemsPicked], [OrderTotal], [OrderExportedDate], [OrderSource], " & _
                "[OrderTotalInc], [OrderCreditID]" & _
                ") VALUES (" & _
                "@EmployeeID, @OrderedDate, @OrderInstructions, @OrderPackaged, @OrderPickup, " & _
                "@OrderCheckoutDate, @OrderInactive, @OrderNo, @OrderHalfPackaged, @CompanyID, " & _
                "@OrderNote, @OrderDelivery, @OrderReady, @OrderExported, @OrderHookCount, " & _
                "@OrderCartonCount, @OrderAccountID, @OrderSlip, @OrderLockDateTime, @OrderLocked, " & _
                "@OrdersLocationID, @OrderPrinted, @CreditInvoiceNum, @CreditNote, @CreditReasonID, " & _
                "@SalesRepID, @FreightCompanyID, @OrderDiscount, @OrderUploaded, @OrderUpdatePackedDate, " & _
                "@OrderItemsOrdered, @OrderItemsPicked, @OrderTotal, @OrderExportedDate, @OrderSource, " & _
                "@OrderTotalInc, @OrderCreditID" & _
                ")", scConnection, stTransaction)


                ' Required values are sent without Nothing or range checks. An out-of-range
                ' DateTime or a Nothing string fails the insert, and the failure is wrapped.
                scInsert.Parameters.Add("@EmployeeID", SqlDbType.Int).Value = intEmployeeID
                scInsert.Parameters.Add("@OrderedDate", SqlDbType.DateTime).Value = dtOrderedDate
                ' A Nothing OrderInstructions leaves the parameter unsupplied and the insert
                ' fails, as in InsertOrder.
                scInsert.Parameters.Add("@OrderInstructions", SqlDbType.NVarChar).Value = strOrderInstructions
                scInsert.Parameters.Add("@OrderPackaged", SqlDbType.Bit).Value = blnOrderPackaged
                scInsert.Parameters.Add("@OrderPickup", SqlDbType.Bit).Value = blnOrderPickup
                scInsert.Parameters.Add("@OrderCheckoutDate", SqlDbType.DateTime).Value = dtOrderCheckoutDate
                scInsert.Parameters.Add("@OrderInactive", SqlDbType.Bit).Value = blnOrderInactive
                ' Stored as text; the lookups by OrderNo compare against it exactly.
                scInsert.Parameters.Add("@OrderNo", SqlDbType.NVarChar).Value = strOrderNo
                scInsert.Parameters.Add("@OrderHalfPackaged", SqlDbType.Bit).Value = blnOrderHalfPackaged
                ' From the company ID on, optional values follow one pattern: no value means
                ' DBNull, so the column stores NULL.
                If Not intCompanyID.HasValue Then
                    scInsert.Parameters.Add("@CompanyID", SqlDbType.Int).Value = DBNull.Value
                Else
                    scInsert.Parameters.Add("@CompanyID", SqlDbType.Int).Value = intCompanyID.Value
                End If
                scInsert.Parameters.Add("@OrderNote", SqlDbType.NVarChar).Value = strOrderNote
                scInsert.Parameters.Add("@OrderDelivery", SqlDbType.Bit).Value = blnOrderDelivery
                If Not blnOrderReady.HasValue Then
                    scInsert.Parameters.Add("@OrderReady", SqlDbType.Bit).Value = DBNull.Value
                Else
                    scInsert.Parameters.Add("@OrderReady", SqlDbType.Bit).Value = blnOrderReady.Value
                End If
                If Not blnOrderExported.HasValue Then
                    ' A NULL OrderExported counts as not exported for the export and discount
                    ' queries above.
                    scInsert.Parameters.Add("@OrderExported", SqlDbType.Bit).Value = DBNull.Value
                Else
                    scInsert.Parameters.Add("@OrderExported", SqlDbType.Bit).Value = blnOrderExported.Value
                End If
                If Not intOrderHookCount.HasValue Then
                    scInsert.Parameters.Add("@OrderHookCount", SqlDbType.Int).Value = DBNull.Value
                Else
                    scInsert.Parameters.Add("@OrderHookCount", SqlDbType.Int).Value = intOrderHookCount.Value
                End If
                If Not intOrderCartonCount.HasValue Then
                    scInsert.Parameters.Add("@OrderCartonCount", SqlDbType.Int).Value = DBNull.Value
                Else
                    scInsert.Parameters.Add("@OrderCartonCount", SqlDbType.Int).Value = intOrderCartonCount.Value
                End If
                If strOrderAccountID Is Nothing Then
                    ' A Nothing account ID stores NULL and cannot be found by
                    ' CheckByOrderAccountID.
                    scInsert.Parameters.Add("@OrderAccountID", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    scInsert.Parameters.Add("@OrderAccountID", SqlDbType.NVarChar).Value = strOrderAccountID
                End If
                If Not blnOrderSlip.HasValue Then
                    scInsert.Parameters.Add("@OrderSlip", SqlDbType.Bit).Value = DBNull.Value
                Else
                    scInsert.Parameters.Add("@OrderSlip", SqlDbType.Bit).Value = blnOrderSlip.Value
                End If
                If Not dtOrderLockDateTime.HasValue Then
                    scInsert.Parameters.Add("@OrderLockDateTime", SqlDbType.DateTime).Value = DBNull.Value
                Else
                    ' The boxed Nullable with a value carries the Date itself.
                    scInsert.Parameters.Add("@OrderLockDateTime", SqlDbType.DateTime).Value = dtOrderLockDateTime
                End If
                If Not blnOrderLocked.HasValue Then
                    scInsert.Parameters.Add("@OrderLocked", SqlDbType.Bit).Value = DBNull.Value
                Else
                    scInsert.Parameters.Add("@OrderLocked", SqlDbType.Bit).Value = blnOrderLocked.Value
                End If
                If Not intOrdersLocationID.HasValue Then
                    scInsert.Parameters.Add("@OrdersLocationID", SqlDbType.Int).Value = DBNull.Value
                Else
                    scInsert.Parameters.Add("@OrdersLocationID", SqlDbType.Int).Value = intOrdersLocationID.Value
                End If
                If Not blnOrderPrinted.HasValue Then
                    scInsert.Parameters.Add("@OrderPrinted", SqlDbType.Bit).Value = DBNull.Value
                Else
                    scInsert.Parameters.Add("@OrderPrinted", SqlDbType.Bit).Value = blnOrderPrinted.Value
                End If
                If strCreditInvoiceNum Is Nothing Then
                    scInsert.Parameters.Add("@CreditInvoiceNum", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    scInsert.Parameters.Add("@CreditInvoiceNum", SqlDbType.NVarChar).Value = strCreditInvoiceNum
                End If
                If strCreditNote Is Nothing Then
                    scInsert.Parameters.Add("@CreditNote", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    ' The credit note text, read back later by GetCreditNote.
                    scInsert.Parameters.Add("@CreditNote", SqlDbType.NVarChar).Value = strCreditNote
                End If
                If Not intCreditReasonID.HasValue Then
                    scInsert.Parameters.Add("@CreditReasonID", SqlDbType.Int).Value = DBNull.Value
                Else
                    scInsert.Parameters.Add("@CreditReasonID", SqlDbType.Int).Value = intCreditReasonID.Value
                End If
                If Not intSalesRepID.HasValue Then
                    scInsert.Parameters.Add("@SalesRepID", SqlDbType.Int).Value = DBNull.Value
                Else
                    scInsert.Parameters.Add("@SalesRepID", SqlDbType.Int).Value = intSalesRepID.Value
                End If
                If Not intFreightCompanyID.HasValue Then
                    scInsert.Parameters.Add("@FreightCompanyID", SqlDbType.Int).Value = DBNull.Value
                Else
                    ' The freight company that GetCourier joins on.
                    scInsert.Parameters.Add("@FreightCompanyID", SqlDbType.Int).Value = intFreightCompanyID.Value
                End If
                If Not decOrderDiscount.HasValue Then
                    scInsert.Parameters.Add("@OrderDiscount", SqlDbType.Money).Value = DBNull.Value
                Else
                    ' Sent as SqlDbType.Money, which keeps four decimal places.
                    scInsert.Parameters.Add("@OrderDiscount", SqlDbType.Money).Value = decOrderDiscount.Value
                End If
                If Not blnOrderUploaded.HasValue Then
                    scInsert.Parameters.Add("@OrderUploaded", SqlDbType.Bit).Value = DBNull.Value
                Else
                    scInsert.Parameters.Add("@OrderUploaded", SqlDbType.Bit).Value = blnOrderUploaded.Value
                End If
                If Not dtOrderUpdatePackedDate.HasValue Then
                    scInsert.Parameters.Add("@OrderUpdatePackedDate", SqlDbType.DateTime).Value = DBNull.Value
                Else
                    scInsert.Parameters.Add("@OrderUpdatePackedDate", SqlDbType.DateTime).Value = dtOrderUpdatePackedDate
                End If
                If Not decOrderItemsOrdered.HasValue Then
                    scInsert.Parameters.Add("@OrderItemsOrdered", SqlDbType.[Decimal]).Value = DBNull.Value
                Else
                    scInsert.Parameters.Add("@OrderItemsOrdered", SqlDbType.[Decimal]).Value = decOrderItemsOrdered.Value
                End If
                If Not decOrderItemsPicked.HasValue Then
                    scInsert.Parameters.Add("@OrderItemsPicked", SqlDbType.[Decimal]).Value = DBNull.Value
                Else
                    ' The stored picked quantity that the second CheckByOrderNumber overload
                    ' returns.
                    scInsert.Parameters.Add("@OrderItemsPicked", SqlDbType.[Decimal]).Value = decOrderItemsPicked.Value
                End If
                If Not decOrderTotal.HasValue Then
                    scInsert.Parameters.Add("@OrderTotal", SqlDbType.[Decimal]).Value = DBNull.Value
                Else
                    ' A negative OrderTotal is what CheckOrderCredit reports as a credit.
                    scInsert.Parameters.Add("@OrderTotal", SqlDbType.[Decimal]).Value = decOrderTotal.Value
                End If
                If Not dtOrderExportedDate.HasValue Then
                    scInsert.Parameters.Add("@OrderExportedDate", SqlDbType.DateTime).Value = DBNull.Value
                Else
                    scInsert.Parameters.Add("@OrderExportedDate", SqlDbType.DateTime).Value = dtOrderExportedDate
                End If
                If strOrderSource Is Nothing Then
                    scInsert.Parameters.Add("@OrderSource", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    ' The EDI export queries select orders whose OrderSource contains "EDI
                    ' Importing", so an order inserted here is picked up by them only when this
                    ' text contains that phrase.
                    scInsert.Parameters.Add("@OrderSource", SqlDbType.NVarChar).Value = strOrderSource
                End If
                If Not decOrderTotalInc.HasValue Then
                    scInsert.Parameters.Add("@OrderTotalInc", SqlDbType.[Decimal]).Value = DBNull.Value
                Else
                    scInsert.Parameters.Add("@OrderTotalInc", SqlDbType.[Decimal]).Value = decOrderTotalInc.Value
                End If
                If Not decOrderCreditID.HasValue Then
                    scInsert.Parameters.Add("@OrderCreditID", SqlDbType.[Decimal]).Value = DBNull.Value
                Else
                    scInsert.Parameters.Add("@OrderCreditID", SqlDbType.[Decimal]).Value = decOrderCreditID.Value
                End If

                ' Executes inside stTransaction, so a later rollback by the caller removes this
                ' row along with everything else in that transaction.
                scInsert.ExecuteNonQuery()
            End Using

            ' Now get the recently inserted auto-generated field OrderID
            Using scRetrieve As SqlCommand = SqlCommandFactory.Create("SELECT @@Identity", scConnection, stTransaction)
                ' Runs on the same connection and transaction as the insert, so @@Identity reads
                ' the OrderID just created. Any failure, including an identity beyond Integer
                ' range, is wrapped below.
                Return CInt(scRetrieve.ExecuteScalar())
            End Using
        Catch ex As Exception
            ' The same message text as InsertOrder; the inner exception holds the SQL error.
            Throw New ApplicationException("clsSMSOrders.Insert: Error inserting record to table ""Orders"": " & ex.Message, ex)
        End Try

    End Function

    ''' <summary>
    ''' Same as the overload above, plus OrderDeliveryDate. A Nothing delivery date stores NULL.
    ''' </summary>
    Friend Shared Function InsertOrderEDI( _
           ByVal scConnection As SqlClient.SqlConnection, _
           ByVal stTransaction As SqlClient.SqlTransaction, _
           ByVal intEmployeeID As Integer, _
           ByVal dtOrderedDate As Date, _
           ByVal strOrderInstructions As String, _
           ByVal blnOrderPackaged As Boolean, _
           ByVal blnOrderPickup As Boolean, _
           ByVal dtOrderCheckoutDate As Date, _
           ByVal blnOrderInactive As Boolean, _
           ByVal strOrderNo As String, _
           ByVal blnOrderHalfPackaged As Boolean, _
           ByVal intCompanyID As Nullable(Of Integer), _
           ByVal strOrderNote As String, _
           ByVal blnOrderDelivery As Boolean, _
           ByVal blnOrderReady As Nullable(Of Boolean), _
           ByVal blnOrderExported As Nullable(Of Boolean), _
           ByVal intOrderHookCount As Nullable(Of Integer), _
           ByVal intOrderCartonCount As Nullable(Of Integer), _
           ByVal strOrderAccountID As String, _
           ByVal blnOrderSlip As Nullable(Of Boolean), _
           ByVal dtOrderLockDateTime As Nullable(Of Date), _
           ByVal blnOrderLocked As Nullable(Of Boolean), _
           ByVal intOrdersLocationID As Nullable(Of Integer), _
           ByVal blnOrderPrinted As Nullable(Of Boolean), _
           ByVal strCreditInvoiceNum As String, _
           ByVal strCreditNote As String, _
           ByVal intCreditReasonID As Nullable(Of Integer), _
           ByVal intSalesRepID As Nullable(Of Integer), _
           ByVal intFreightCompanyID As Nullable(Of Integer), _
           ByVal decOrderDiscount As Nullable(Of Decimal), _
           ByVal blnOrderUploaded As Nullable(Of Boolean), _
           ByVal dtOrderUpdatePackedDate As Nullable(Of Date), _
           ByVal decOrderItemsOrdered As Nullable(Of Decimal), _
           ByVal decOrderItemsPicked As Nullable(Of Decimal), _
           ByVal decOrderTotal As Nullable(Of Decimal), _
           ByVal dtOrderExportedDate As Nullable(Of Date), _
           ByVal strOrderSource As String, _
           ByVal decOrderTotalInc As Nullable(Of Decimal), _
           ByVal decOrderCreditID As Nullable(Of Decimal), _
           ByVal dtOrderDeliveryDate As Nullable(Of Date)) As Integer
        ' The same flow as the first InsertOrderEDI; the only additions are the OrderDeliveryDate
        ' column and its parameter.
        Try
            ' OrderDeliveryDate is the last column and @OrderDeliveryDate the last value, so the
            ' list and the VALUES positions stay paired.
            Using scInsert As SqlCommand = SqlCommandFactory.Create("INSERT INTO [Orders] " & _
                "([EmployeeID], [OrderedDate], [OrderInstructions], [OrderPackaged], [OrderPickup], " & _
                "[OrderCheckoutDate], [OrderInactive], [OrderNo], [OrderHalfPackaged], [CompanyID], " & _
                "[OrderNote], [OrderDelivery], [OrderReady], [OrderExported], [OrderHookCount], " & _
                "[OrderCartonCount], [OrderAccountID], [OrderSlip], [OrderLockDateTime], [OrderLocked], " & _
                "[OrdersLocationID], [OrderPrinted], [CreditInvoiceNum], [CreditNote], [CreditReasonID], " & _
                "[SalesRepID], [FreightCompanyID], [OrderDiscount], [OrderUploaded], [OrderUpdatePackedDate], " & _
                "[OrderItemsOrdered], [OrderItemsPicked], [OrderTotal], [OrderExportedDate], [OrderSource], " & _
                "[OrderTotalInc], [OrderCreditID], [OrderDeliveryDate]" & _
                ") VALUES (" & _
                "@EmployeeID, @OrderedDate, @OrderInstructions, @OrderPackaged, @OrderPickup, " & _
                "@OrderCheckoutDate, @OrderInactive, @OrderNo, @OrderHalfPackaged, @CompanyID, " & _
                "@OrderNote, @OrderDelivery, @OrderReady, @OrderExported, @OrderHookCount, " & _
                "@OrderCartonCount, @OrderAccountID, @OrderSlip, @OrderLockDateTime, @OrderLocked, " & _
                "@OrdersLocationID, @OrderPrinted, @CreditInvoiceNum, @CreditNote, @CreditReasonID, " & _
                "@SalesRepID, @FreightCompanyID, @OrderDiscount, @OrderUploaded, @OrderUpdatePackedDate, " & _
                "@OrderItemsOrdered, @OrderItemsPicked, @OrderTotal, @OrderExportedDate, @OrderSource, " & _
                "@OrderTotalInc, @OrderCreditID, @OrderDeliveryDate" & _
                ")", scConnection, stTransaction)


                ' Required values come first and are all sent as given.
                scInsert.Parameters.Add("@EmployeeID", SqlDbType.Int).Value = intEmployeeID
                scInsert.Parameters.Add("@OrderedDate", SqlDbType.DateTime).Value = dtOrderedDate
                scInsert.Parameters.Add("@OrderInstructions", SqlDbType.NVarChar).Value = strOrderInstructions
                scInsert.Parameters.Add("@OrderPackaged", SqlDbType.Bit).Value = blnOrderPackaged
                scInsert.Parameters.Add("@OrderPickup", SqlDbType.Bit).Value = blnOrderPickup
                scInsert.Parameters.Add("@OrderCheckoutDate", SqlDbType.DateTime).Value = dtOrderCheckoutDate
                scInsert.Parameters.Add("@OrderInactive", SqlDbType.Bit).Value = blnOrderInactive
                ' Stored as text; GetID and CheckByOrderNumber look orders up by this value.
                scInsert.Parameters.Add("@OrderNo", SqlDbType.NVarChar).Value = strOrderNo
                scInsert.Parameters.Add("@OrderHalfPackaged", SqlDbType.Bit).Value = blnOrderHalfPackaged
                If Not intCompanyID.HasValue Then
                    scInsert.Parameters.Add("@CompanyID", SqlDbType.Int).Value = DBNull.Value
                Else
                    scInsert.Parameters.Add("@CompanyID", SqlDbType.Int).Value = intCompanyID.Value
                End If
                scInsert.Parameters.Add("@OrderNote", SqlDbType.NVarChar).Value = strOrderNote
                scInsert.Parameters.Add("@OrderDelivery", SqlDbType.Bit).Value = blnOrderDelivery
                If Not blnOrderReady.HasValue Then
                    scInsert.Parameters.Add("@OrderReady", SqlDbType.Bit).Value = DBNull.Value
                Else
                    scInsert.Parameters.Add("@OrderReady", SqlDbType.Bit).Value = blnOrderReady.Value
                End If
                If Not blnOrderExported.HasValue Then
                    ' A NULL OrderExported counts as not exported for the export and discount
                    ' queries above.
                    scInsert.Parameters.Add("@OrderExported", SqlDbType.Bit).Value = DBNull.Value
                Else
                    scInsert.Parameters.Add("@OrderExported", SqlDbType.Bit).Value = blnOrderExported.Value
                End If
                If Not intOrderHookCount.HasValue Then
                    scInsert.Parameters.Add("@OrderHookCount", SqlDbType.Int).Value = DBNull.Value
                Else
                    scInsert.Parameters.Add("@OrderHookCount", SqlDbType.Int).Value = intOrderHookCount.Value
                End If
                If Not intOrderCartonCount.HasValue Then
                    scInsert.Parameters.Add("@OrderCartonCount", SqlDbType.Int).Value = DBNull.Value
                Else
                    scInsert.Parameters.Add("@OrderCartonCount", SqlDbType.Int).Value = intOrderCartonCount.Value
                End If
                If strOrderAccountID Is Nothing Then
                    scInsert.Parameters.Add("@OrderAccountID", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    ' The value CheckByOrderAccountID matches on.
                    scInsert.Parameters.Add("@OrderAccountID", SqlDbType.NVarChar).Value = strOrderAccountID
                End If
                If Not blnOrderSlip.HasValue Then
                    scInsert.Parameters.Add("@OrderSlip", SqlDbType.Bit).Value = DBNull.Value
                Else
                    scInsert.Parameters.Add("@OrderSlip", SqlDbType.Bit).Value = blnOrderSlip.Value
                End If
                If Not dtOrderLockDateTime.HasValue Then
                    scInsert.Parameters.Add("@OrderLockDateTime", SqlDbType.DateTime).Value = DBNull.Value
                Else
                    scInsert.Parameters.Add("@OrderLockDateTime", SqlDbType.DateTime).Value = dtOrderLockDateTime
                End If
                If Not blnOrderLocked.HasValue Then
                    scInsert.Parameters.Add("@OrderLocked", SqlDbType.Bit).Value = DBNull.Value
                Else
                    scInsert.Parameters.Add("@OrderLocked", SqlDbType.Bit).Value = blnOrderLocked.Value
                End If
                If Not intOrdersLocationID.HasValue Then
                    scInsert.Parameters.Add("@OrdersLocationID", SqlDbType.Int).Value = DBNull.Value
                Else
                    scInsert.Parameters.Add("@OrdersLocationID", SqlDbType.Int).Value = intOrdersLocationID.Value
                End If
                If Not blnOrderPrinted.HasValue Then
                    scInsert.Parameters.Add("@OrderPrinted", SqlDbType.Bit).Value = DBNull.Value
                Else
                    scInsert.Parameters.Add("@OrderPrinted", SqlDbType.Bit).Value = blnOrderPrinted.Value
                End If
                If strCreditInvoiceNum Is Nothing Then
                    scInsert.Parameters.Add("@CreditInvoiceNum", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    scInsert.Parameters.Add("@CreditInvoiceNum", SqlDbType.NVarChar).Value = strCreditInvoiceNum
                End If
                If strCreditNote Is Nothing Then
                    scInsert.Parameters.Add("@CreditNote", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    scInsert.Parameters.Add("@CreditNote", SqlDbType.NVarChar).Value = strCreditNote
                End If
                If Not intCreditReasonID.HasValue Then
                    scInsert.Parameters.Add("@CreditReasonID", SqlDbType.Int).Value = DBNull.Value
                Else
                    scInsert.Parameters.Add("@CreditReasonID", SqlDbType.Int).Value = intCreditReasonID.Value
                End If
                If Not intSalesRepID.HasValue Then
                    scInsert.Parameters.Add("@SalesRepID", SqlDbType.Int).Value = DBNull.Value
                Else
                    scInsert.Parameters.Add("@SalesRepID", SqlDbType.Int).Value = intSalesRepID.Value
                End If
                If Not intFreightCompanyID.HasValue Then
                    scInsert.Parameters.Add("@FreightCompanyID", SqlDbType.Int).Value = DBNull.Value
                Else
                    scInsert.Parameters.Add("@FreightCompanyID", SqlDbType.Int).Value = intFreightCompanyID.Value
                End If
                If Not decOrderDiscount.HasValue Then
                    scInsert.Parameters.Add("@OrderDiscount", SqlDbType.Money).Value = DBNull.Value
                Else
                    ' Sent as SqlDbType.Money.
                    scInsert.Parameters.Add("@OrderDiscount", SqlDbType.Money).Value = decOrderDiscount.Value
                End If
                If Not blnOrderUploaded.HasValue Then
                    scInsert.Parameters.Add("@OrderUploaded", SqlDbType.Bit).Value = DBNull.Value
                Else
                    scInsert.Parameters.Add("@OrderUploaded", SqlDbType.Bit).Value = blnOrderUploaded.Value
                End If
                If Not dtOrderUpdatePackedDate.HasValue Then
                    scInsert.Parameters.Add("@OrderUpdatePackedDate", SqlDbType.DateTime).Value = DBNull.Value
                Else
                    scInsert.Parameters.Add("@OrderUpdatePackedDate", SqlDbType.DateTime).Value = dtOrderUpdatePackedDate
                End If
                If Not decOrderItemsOrdered.HasValue Then
                    scInsert.Parameters.Add("@OrderItemsOrdered", SqlDbType.[Decimal]).Value = DBNull.Value
                Else
                    scInsert.Parameters.Add("@OrderItemsOrdered", SqlDbType.[Decimal]).Value = decOrderItemsOrdered.Value
                End If
                If Not decOrderItemsPicked.HasValue Then
                    scInsert.Parameters.Add("@OrderItemsPicked", SqlDbType.[Decimal]).Value = DBNull.Value
                Else
                    scInsert.Parameters.Add("@OrderItemsPicked", SqlDbType.[Decimal]).Value = decOrderItemsPicked.Value
                End If
                If Not decOrderTotal.HasValue Then
                    scInsert.Parameters.Add("@OrderTotal", SqlDbType.[Decimal]).Value = DBNull.Value
                Else
                    scInsert.Parameters.Add("@OrderTotal", SqlDbType.[Decimal]).Value = decOrderTotal.Value
                End If
                If Not dtOrderExportedDate.HasValue Then
                    scInsert.Parameters.Add("@OrderExportedDate", SqlDbType.DateTime).Value = DBNull.Value
                Else
                    scInsert.Parameters.Add("@OrderExportedDate", SqlDbType.DateTime).Value = dtOrderExportedDate
                End If
                If strOrderSource Is Nothing Then
                    scInsert.Parameters.Add("@OrderSource", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    ' OrderSource decides whether the EDI export queries pick this order up.
                    scInsert.Parameters.Add("@OrderSource", SqlDbType.NVarChar).Value = strOrderSource
                End If
                If Not decOrderTotalInc.HasValue Then
                    scInsert.Parameters.Add("@OrderTotalInc", SqlDbType.[Decimal]).Value = DBNull.Value
                Else
                    scInsert.Parameters.Add("@OrderTotalInc", SqlDbType.[Decimal]).Value = decOrderTotalInc.Value
                End If
                If Not decOrderCreditID.HasValue Then
                    scInsert.Parameters.Add("@OrderCreditID", SqlDbType.[Decimal]).Value = DBNull.Value
                Else
                    scInsert.Parameters.Add("@OrderCreditID", SqlDbType.[Decimal]).Value = decOrderCreditID.Value
                End If

                If Not dtOrderDeliveryDate.HasValue Then
                    ' No delivery date: the column stores NULL.
                    scInsert.Parameters.Add("@OrderDeliveryDate", SqlDbType.DateTime).Value = DBNull.Value
                Else
                    ' This runs only when HasValue is True. The boxed Nullable carries the Date
                    ' itself.
                    scInsert.Parameters.Add("@OrderDeliveryDate", SqlDbType.DateTime).Value = dtOrderDeliveryDate
                End If

                ' Inside stTransaction, so a rollback by the caller removes the row along with
                ' anything else in that transaction.
                scInsert.ExecuteNonQuery()
            End Using

            ' Now get the recently inserted auto-generated field OrderID
            Using scRetrieve As SqlCommand = SqlCommandFactory.Create("SELECT @@Identity", scConnection, stTransaction)
                ' Reads the new OrderID on the same connection and transaction as the insert.
                ' Nothing may run on the connection in between, or @@Identity would report another
                ' row's identity.
                Return CInt(scRetrieve.ExecuteScalar())
            End Using
        Catch ex As Exception
            ' Wrapped with the original as the inner exception.
            Throw New ApplicationException("clsSMSOrders.Insert: Error inserting record to table ""Orders"": " & ex.Message, ex)
        End Try

    End Function

    ''' <summary>
    ''' Builds one UPDATE from the parameters' names, so the caller decides at run time which
    ''' columns are written.
    ''' </summary>
    Friend Shared Sub Update(ByVal scConnection As SqlClient.SqlConnection, _
           ByVal stTransaction As SqlClient.SqlTransaction, _
           ByVal intOrderID As Integer, ByVal ParamArray aspParams() As SqlClient.SqlParameter)
        ' Collects the SET items in the order the parameters were passed.
        Dim strUpdateFields As New List(Of String)
        Try
            ' Every name is checked before any SQL runs, so one bad name stops the whole update.
            For Each aspParam As SqlClient.SqlParameter In aspParams
                ' Make sure the parameter name leads with a "@"
                If Not aspParam.ParameterName.StartsWith("@") Then
                    ' Thrown inside the Try, so the Catch wraps it again, and this exception
                    ' becomes the inner exception.
                    Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & aspParam.ParameterName)
                End If
                ' Each parameter becomes one SET item named after itself without the leading "@".
                ' For example, "@OrderDiscount" gives "[OrderDiscount] = @OrderDiscount". So every
                ' name must be "@" followed by an existing Orders column name, or the statement
                ' fails when it runs.
                strUpdateFields.Add("[" & aspParam.ParameterName.TrimStart("@"c) & "] = " & aspParam.ParameterName)
            Next

            ' The SET list needs at least one item. With no parameters the text reads "SET
            ' WHERE", which is a syntax error, and it surfaces as the ApplicationException below.
            ' An OrderID that matches no row updates nothing and is not an error.
            Using scUpdate As SqlCommand = SqlCommandFactory.Create("UPDATE [Orders] SET " & String.Join(", ", strUpdateFields.ToArray) & " WHERE [OrderID] = @OrderID", scConnection, stTransaction)
                ' @OrderID is added first, as int; the passed parameters follow.
                scUpdate.Parameters.Add("@OrderID", SqlDbType.Int).Value = intOrderID
                ' An SqlParameter can belong to only one command's collection. The objects passed
                ' in are now owned by this command, so callers must build new ones for each call.
                ' Passing "@OrderID" among them adds it a second time and the command fails.
                scUpdate.Parameters.AddRange(aspParams)
                ' The affected-row count is discarded, so an order ID that matches nothing is
                ' silent.
                scUpdate.ExecuteNonQuery()
            End Using
        Catch ex As Exception
            ' Every failure, including the name check above, comes out as this
            ' ApplicationException with the cause inside.
            Throw New ApplicationException("clsSMSOrders.Update: Error updating record in table ""Orders"": " & ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Same as the overload above but without a transaction. CalculateDiscount and
    ''' CalculateOrderCompanyDiscount use this one.
    ''' </summary>
    Friend Shared Sub Update(ByVal scConnection As SqlClient.SqlConnection, _
                       ByVal intOrderID As Integer, ByVal ParamArray aspParams() As SqlClient.SqlParameter)
        ' The same SET-list building as the overload above.
        Dim strUpdateFields As New List(Of String)
        Try
            For Each aspParam As SqlClient.SqlParameter In aspParams
                ' Make sure the parameter name leads with a "@"
                If Not aspParam.ParameterName.StartsWith("@") Then
                    ' Also wrapped again by the Catch below.
                    Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & aspParam.ParameterName)
                End If
                ' For example, "@OrderCompanyDiscount" gives "[OrderCompanyDiscount] =
                ' @OrderCompanyDiscount".
                strUpdateFields.Add("[" & aspParam.ParameterName.TrimStart("@"c) & "] = " & aspParam.ParameterName)
            Next

            ' Passes Nothing as the transaction. With no parameters, the text is invalid here too.
            Using scUpdate As SqlCommand = SqlCommandFactory.Create("UPDATE [Orders] SET " & String.Join(", ", strUpdateFields.ToArray) & " WHERE [OrderID] = @OrderID", scConnection, Nothing)
                ' Typed int; a Long from a caller is narrowed before it reaches this parameter.
                scUpdate.Parameters.Add("@OrderID", SqlDbType.Int).Value = intOrderID
                ' The passed parameters join this command's collection and cannot be reused for
                ' another command.
                scUpdate.Parameters.AddRange(aspParams)
                ' Needs an open connection; a closed one throws and is wrapped.
                scUpdate.ExecuteNonQuery()
            End Using
        Catch ex As Exception
            Throw New ApplicationException("clsSMSOrders.Update: Error updating record in table ""Orders"": " & ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the first Orders row whose columns equal all the given parameters, joined with AND.
    ''' Each parameter name is "@" plus an Orders column name. The same name rules as Update apply,
    ''' and the parameter objects become owned by this command.
    ''' </summary>
    Friend Shared Function GetDataRow(ByVal scConnection As SqlClient.SqlConnection, _
           ByVal stTransaction As SqlClient.SqlTransaction, _
           ByVal ParamArray aspParams() As SqlClient.SqlParameter) As clsDrOrders
        ' The result when no row matches.
        GetDataRow = Nothing
        Try
            Dim strSQL As String
            Dim aspParam As SqlClient.SqlParameter

            ' The WHERE conditions, joined with AND in the order they were passed.
            Dim strWhereFields As New List(Of String)
            ' The select list holds the same columns the typed table defines, so Fill maps every
            ' one of them. OrderDeliveryDate and the four code columns are not read.
            strSQL = "SELECT [OrderID], [EmployeeID], [OrderedDate], " & _
                "[OrderInstructions], [OrderPackaged], [OrderPickup], " & _
                "[OrderCheckoutDate], [OrderInactive], [OrderNo], " & _
                "[OrderHalfPackaged], [CompanyID], [OrderNote], " & _
                "[OrderDelivery], [OrderReady], [OrderExported], " & _
                "[OrderHookCount], [OrderCartonCount], [OrderAccountID], " & _
                "[OrderSlip], [OrderLockDateTime], [OrderLocked], " & _
                "[OrdersLocationID], [OrderPrinted], [CreditInvoiceNum], " & _
                "[CreditNote], [CreditReasonID], [SalesRepID], " & _
                "[FreightCompanyID], [OrderDiscount], [OrderUploaded], " & _
                "[OrderUpdatePackedDate], [OrderItemsOrdered], [OrderItemsPicked], " & _
                "[OrderTotal], [OrderExportedDate], [OrderSource], " & _
                "[OrderTotalInc], [OrderCreditID] " & _
                "FROM [Orders]"

            ' All names are checked before the query is built.
            For Each aspParam In aspParams
                ' Make sure the parameter name leads with a "@"
                If Not aspParam.ParameterName.StartsWith("@") Then
                    ' Wrapped again by the Catch below.
                    Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & aspParam.ParameterName)
                End If
                ' Trim removes "@" from both ends, where Update uses TrimStart. For example,
                ' "@OrderNo" gives "[OrderNo] = @OrderNo". A parameter whose value is DBNull
                ' matches no row under default ANSI_NULLS, because "= NULL" is never true.
                strWhereFields.Add("[" & aspParam.ParameterName.Trim("@"c) & "] = " & aspParam.ParameterName)
            Next

            ' With no parameters there is no WHERE clause and no ORDER BY. The row returned is
            ' then simply the first one SQL Server sends back.
            If strWhereFields.Count > 0 Then strSQL = strSQL & " WHERE " & Join(strWhereFields.ToArray, " AND ")

            Using scSelect As SqlCommand = SqlCommandFactory.Create(strSQL, scConnection, stTransaction)
                ' The caller's parameter objects become part of this command, so a new set is
                ' needed for each call.
                scSelect.Parameters.AddRange(aspParams)
                ' The adapter opens a closed connection for the Fill and closes it again
                ' afterwards.
                Using sdaAdapter As New SqlDataAdapter(scSelect)
                    ' The typed table supplies the columns and creates clsDrOrders rows, which is
                    ' what makes the cast below valid.
                    Using dtDataTable As New clsDtOrders
                        ' Fill maps by column name into the typed columns, so this SELECT list
                        ' must keep the names used in InitClass. A NULL in a column that rejects
                        ' NULL makes the fill fail, and that failure is wrapped below.
                        sdaAdapter.Fill(dtDataTable)
                        ' Returns Nothing when no row matches.
                        If dtDataTable.Rows.Count > 0 Then Return DirectCast(dtDataTable.Rows(0), clsDrOrders)
                    End Using
                End Using
            End Using
        Catch ex As System.Threading.ThreadAbortException
            'annoying bug
            Throw
        Catch ex As Exception
            ' ThreadAbortException is rethrown above as it is. Every other error is wrapped, with
            ' the original kept as the inner exception.
            Throw New ApplicationException("clsSMSOrders.GetDataRow: Error retrieving data from table ""Orders"": " & ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' Same columns and transaction handling as the first InsertOrderEDI. The only difference is
    ''' that ThreadAbortException passes through unwrapped.
    ''' </summary>
    Friend Shared Function Insert( _
          ByVal scConnection As SqlClient.SqlConnection, _
          ByVal stTransaction As SqlClient.SqlTransaction, _
          ByVal intEmployeeID As Integer, _
          ByVal dtOrderedDate As Date, _
          ByVal strOrderInstructions As String, _
          ByVal blnOrderPackaged As Boolean, _
          ByVal blnOrderPickup As Boolean, _
          ByVal dtOrderCheckoutDate As Date, _
          ByVal blnOrderInactive As Boolean, _
          ByVal strOrderNo As String, _
          ByVal blnOrderHalfPackaged As Boolean, _
          ByVal intCompanyID As Nullable(Of Integer), _
          ByVal strOrderNote As String, _
          ByVal blnOrderDelivery As Boolean, _
          ByVal blnOrderReady As Nullable(Of Boolean), _
          ByVal blnOrderExported As Nullable(Of Boolean), _
          ByVal intOrderHookCount As Nullable(Of Integer), _
          ByVal intOrderCartonCount As Nullable(Of Integer), _
          ByVal strOrderAccountID As String, _
          ByVal blnOrderSlip As Nullable(Of Boolean), _
          ByVal dtOrderLockDateTime As Nullable(Of Date), _
          ByVal blnOrderLocked As Nullable(Of Boolean), _
          ByVal intOrdersLocationID As Nullable(Of Integer), _
          ByVal blnOrderPrinted As Nullable(Of Boolean), _
          ByVal strCreditInvoiceNum As String, _
          ByVal strCreditNote As String, _
          ByVal intCreditReasonID As Nullable(Of Integer), _
          ByVal intSalesRepID As Nullable(Of Integer), _
          ByVal intFreightCompanyID As Nullable(Of Integer), _
          ByVal decOrderDiscount As Nullable(Of Decimal), _
          ByVal blnOrderUploaded As Nullable(Of Boolean), _
          ByVal dtOrderUpdatePackedDate As Nullable(Of Date), _
          ByVal decOrderItemsOrdered As Nullable(Of Decimal), _
          ByVal decOrderItemsPicked As Nullable(Of Decimal), _
          ByVal decOrderTotal As Nullable(Of Decimal), _
          ByVal dtOrderExportedDate As Nullable(Of Date), _
          ByVal strOrderSource As String, _
          ByVal decOrderTotalInc As Nullable(Of Decimal), _
          ByVal decOrderCreditID As Nullable(Of Decimal)) As Integer
        ' The same structure as InsertOrderEDI: one Try around the insert and the identity read.
        Try
            ' The column list ends with OrderCreditID, so OrderDeliveryDate and the four code
            ' columns are not written by this method.
            Using scInsert As SqlCommand = SqlCommandFactory.Create("INSERT INTO [Orders] " & _
                "([EmployeeID], [OrderedDate], [OrderInstructions], [OrderPackaged], [OrderPickup], " & _
                "[OrderCheckoutDate], [OrderInactive], [OrderNo], [OrderHalfPackaged], [CompanyID], " & _
                "[OrderNote], [OrderDelivery], [OrderReady], [OrderExported], [OrderHookCount], " & _
                "[OrderCartonCount], [OrderAccountID], [OrderSlip], [OrderLockDateTime], [OrderLocked], " & _
                "[OrdersLocationID], [OrderPrinted], [CreditInvoiceNum], [CreditNote], [CreditReasonID], " & _
                "[SalesRepID], [FreightCompanyID], [OrderDiscount], [OrderUploaded], [OrderUpdatePackedDate], " & _
                "[OrderItemsOrdered], [OrderItemsPicked], [OrderTotal], [OrderExportedDate], [OrderSource], " & _
                "[OrderTotalInc], [OrderCreditID]" & _
                ") VALUES (" & _
                "@EmployeeID, @OrderedDate, @OrderInstructions, @OrderPackaged, @OrderPickup, " & _
                "@OrderCheckoutDate, @OrderInactive, @OrderNo, @OrderHalfPackaged, @CompanyID, " & _
                "@OrderNote, @OrderDelivery, @OrderReady, @OrderExported, @OrderHookCount, " & _
                "@OrderCartonCount, @OrderAccountID, @OrderSlip, @OrderLockDateTime, @OrderLocked, " & _
                "@OrdersLocationID, @OrderPrinted, @CreditInvoiceNum, @CreditNote, @CreditReasonID, " & _
                "@SalesRepID, @FreightCompanyID, @OrderDiscount, @OrderUploaded, @OrderUpdatePackedDate, " & _
                "@OrderItemsOrdered, @OrderItemsPicked, @OrderTotal, @OrderExportedDate, @OrderSource, " & _
                "@OrderTotalInc, @OrderCreditID" & _
                ")", scConnection, stTransaction)


                ' Required values are sent as given, with no Nothing or range checks.
                scInsert.Parameters.Add("@EmployeeID", SqlDbType.Int).Value = intEmployeeID
                scInsert.Parameters.Add("@OrderedDate", SqlDbType.DateTime).Value = dtOrderedDate
                scInsert.Parameters.Add("@OrderInstructions", SqlDbType.NVarChar).Value = strOrderInstructions
                scInsert.Parameters.Add("@OrderPackaged", SqlDbType.Bit).Value = blnOrderPackaged
                scInsert.Parameters.Add("@OrderPickup", SqlDbType.Bit).Value = blnOrderPickup
                scInsert.Parameters.Add("@OrderCheckoutDate", SqlDbType.DateTime).Value = dtOrderCheckoutDate
                scInsert.Parameters.Add("@OrderInactive", SqlDbType.Bit).Value = blnOrderInactive
                ' Stored as text; the lookups by OrderNo compare against it.
                scInsert.Parameters.Add("@OrderNo", SqlDbType.NVarChar).Value = strOrderNo
                scInsert.Parameters.Add("@OrderHalfPackaged", SqlDbType.Bit).Value = blnOrderHalfPackaged
                If Not intCompanyID.HasValue Then
                    scInsert.Parameters.Add("@CompanyID", SqlDbType.Int).Value = DBNull.Value
                Else
                    scInsert.Parameters.Add("@CompanyID", SqlDbType.Int).Value = intCompanyID.Value
                End If
                scInsert.Parameters.Add("@OrderNote", SqlDbType.NVarChar).Value = strOrderNote
                scInsert.Parameters.Add("@OrderDelivery", SqlDbType.Bit).Value = blnOrderDelivery
                If Not blnOrderReady.HasValue Then
                    scInsert.Parameters.Add("@OrderReady", SqlDbType.Bit).Value = DBNull.Value
                Else
                    scInsert.Parameters.Add("@OrderReady", SqlDbType.Bit).Value = blnOrderReady.Value
                End If
                If Not blnOrderExported.HasValue Then
                    scInsert.Parameters.Add("@OrderExported", SqlDbType.Bit).Value = DBNull.Value
                Else
                    ' A NULL OrderExported counts as not exported for the export and discount
                    ' queries above.
                    scInsert.Parameters.Add("@OrderExported", SqlDbType.Bit).Value = blnOrderExported.Value
                End If
                If Not intOrderHookCount.HasValue Then
                    scInsert.Parameters.Add("@OrderHookCount", SqlDbType.Int).Value = DBNull.Value
                Else
                    scInsert.Parameters.Add("@OrderHookCount", SqlDbType.Int).Value = intOrderHookCount.Value
                End If
                If Not intOrderCartonCount.HasValue Then
                    scInsert.Parameters.Add("@OrderCartonCount", SqlDbType.Int).Value = DBNull.Value
                Else
                    scInsert.Parameters.Add("@OrderCartonCount", SqlDbType.Int).Value = intOrderCartonCount.Value
                End If
                If strOrderAccountID Is Nothing Then
                    scInsert.Parameters.Add("@OrderAccountID", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    scInsert.Parameters.Add("@OrderAccountID", SqlDbType.NVarChar).Value = strOrderAccountID
                End If
                If Not blnOrderSlip.HasValue Then
                    scInsert.Parameters.Add("@OrderSlip", SqlDbType.Bit).Value = DBNull.Value
                Else
                    scInsert.Parameters.Add("@OrderSlip", SqlDbType.Bit).Value = blnOrderSlip.Value
                End If
                If Not dtOrderLockDateTime.HasValue Then
                    scInsert.Parameters.Add("@OrderLockDateTime", SqlDbType.DateTime).Value = DBNull.Value
                Else
                    scInsert.Parameters.Add("@OrderLockDateTime", SqlDbType.DateTime).Value = dtOrderLockDateTime
                End If
                If Not blnOrderLocked.HasValue Then
                    scInsert.Parameters.Add("@OrderLocked", SqlDbType.Bit).Value = DBNull.Value
                Else
                    scInsert.Parameters.Add("@OrderLocked", SqlDbType.Bit).Value = blnOrderLocked.Value
                End If
                If Not intOrdersLocationID.HasValue Then
                    scInsert.Parameters.Add("@OrdersLocationID", SqlDbType.Int).Value = DBNull.Value
                Else
                    scInsert.Parameters.Add("@OrdersLocationID", SqlDbType.Int).Value = intOrdersLocationID.Value
                End If
                If Not blnOrderPrinted.HasValue Then
                    scInsert.Parameters.Add("@OrderPrinted", SqlDbType.Bit).Value = DBNull.Value
                Else
                    scInsert.Parameters.Add("@OrderPrinted", SqlDbType.Bit).Value = blnOrderPrinted.Value
                End If
                If strCreditInvoiceNum Is Nothing Then
                    scInsert.Parameters.Add("@CreditInvoiceNum", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    scInsert.Parameters.Add("@CreditInvoiceNum", SqlDbType.NVarChar).Value = strCreditInvoiceNum
                End If
                If strCreditNote Is Nothing Then
                    scInsert.Parameters.Add("@CreditNote", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    scInsert.Parameters.Add("@CreditNote", SqlDbType.NVarChar).Value = strCreditNote
                End If
                If Not intCreditReasonID.HasValue Then
                    scInsert.Parameters.Add("@CreditReasonID", SqlDbType.Int).Value = DBNull.Value
                Else
                    scInsert.Parameters.Add("@CreditReasonID", SqlDbType.Int).Value = intCreditReasonID.Value
                End If
                If Not intSalesRepID.HasValue Then
                    scInsert.Parameters.Add("@SalesRepID", SqlDbType.Int).Value = DBNull.Value
                Else
                    scInsert.Parameters.Add("@SalesRepID", SqlDbType.Int).Value = intSalesRepID.Value
                End If
                If Not intFreightCompanyID.HasValue Then
                    scInsert.Parameters.Add("@FreightCompanyID", SqlDbType.Int).Value = DBNull.Value
                Else
                    scInsert.Parameters.Add("@FreightCompanyID", SqlDbType.Int).Value = intFreightCompanyID.Value
                End If
                If Not decOrderDiscount.HasValue Then
                    scInsert.Parameters.Add("@OrderDiscount", SqlDbType.Money).Value = DBNull.Value
                Else
                    ' Sent as SqlDbType.Money.
                    scInsert.Parameters.Add("@OrderDiscount", SqlDbType.Money).Value = decOrderDiscount.Value
                End If
                If Not blnOrderUploaded.HasValue Then
                    scInsert.Parameters.Add("@OrderUploaded", SqlDbType.Bit).Value = DBNull.Value
                Else
                    scInsert.Parameters.Add("@OrderUploaded", SqlDbType.Bit).Value = blnOrderUploaded.Value
                End If
                If Not dtOrderUpdatePackedDate.HasValue Then
                    scInsert.Parameters.Add("@OrderUpdatePackedDate", SqlDbType.DateTime).Value = DBNull.Value
                Else
                    scInsert.Parameters.Add("@OrderUpdatePackedDate", SqlDbType.DateTime).Value = dtOrderUpdatePackedDate
                End If
                If Not decOrderItemsOrdered.HasValue Then
                    scInsert.Parameters.Add("@OrderItemsOrdered", SqlDbType.[Decimal]).Value = DBNull.Value
                Else
                    scInsert.Parameters.Add("@OrderItemsOrdered", SqlDbType.[Decimal]).Value = decOrderItemsOrdered.Value
                End If
                If Not decOrderItemsPicked.HasValue Then
                    scInsert.Parameters.Add("@OrderItemsPicked", SqlDbType.[Decimal]).Value = DBNull.Value
                Else
                    scInsert.Parameters.Add("@OrderItemsPicked", SqlDbType.[Decimal]).Value = decOrderItemsPicked.Value
                End If
                If Not decOrderTotal.HasValue Then
                    scInsert.Parameters.Add("@OrderTotal", SqlDbType.[Decimal]).Value = DBNull.Value
                Else
                    scInsert.Parameters.Add("@OrderTotal", SqlDbType.[Decimal]).Value = decOrderTotal.Value
                End If
                If Not dtOrderExportedDate.HasValue Then
                    scInsert.Parameters.Add("@OrderExportedDate", SqlDbType.DateTime).Value = DBNull.Value
                Else
                    scInsert.Parameters.Add("@OrderExportedDate", SqlDbType.DateTime).Value = dtOrderExportedDate
                End If
                If strOrderSource Is Nothing Then
                    scInsert.Parameters.Add("@OrderSource", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    ' The export queries filter on this text with LIKE '%EDI Importing%'.
                    scInsert.Parameters.Add("@OrderSource", SqlDbType.NVarChar).Value = strOrderSource
                End If
                If Not decOrderTotalInc.HasValue Then
                    scInsert.Parameters.Add("@OrderTotalInc", SqlDbType.[Decimal]).Value = DBNull.Value
                Else
                    scInsert.Parameters.Add("@OrderTotalInc", SqlDbType.[Decimal]).Value = decOrderTotalInc.Value
                End If
                If Not decOrderCreditID.HasValue Then
                    scInsert.Parameters.Add("@OrderCreditID", SqlDbType.[Decimal]).Value = DBNull.Value
                Else
                    scInsert.Parameters.Add("@OrderCreditID", SqlDbType.[Decimal]).Value = decOrderCreditID.Value
                End If

                ' Runs inside stTransaction. If the caller rolls back, the row is removed, but the
                ' identity value it used is not handed out again.
                scInsert.ExecuteNonQuery()
            End Using

            ' Now get the recently inserted auto-generated field OrderID
            Using scRetrieve As SqlCommand = SqlCommandFactory.Create("SELECT @@Identity", scConnection, stTransaction)
                ' Same connection and transaction as the insert, so @@Identity returns the OrderID
                ' just added. CInt throws on values outside the Integer range.
                Return CInt(scRetrieve.ExecuteScalar())
            End Using
        Catch ex As System.Threading.ThreadAbortException
            'annoying bug
            Throw
        Catch ex As Exception
            ' ThreadAbortException has already been rethrown above as it was; every other error is
            ' wrapped here.
            Throw New ApplicationException("clsSMSOrders.Insert: Error inserting record to table ""Orders"": " & ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' Typed DataTable for Orders rows, filled by GetDataRow. A new column has to be added in
    ''' InitClass, InitVars, AddOrdersRow (at the matching position) and clsDrOrders, and in
    ''' GetDataRow's SELECT list, to stay in step.
    ''' </summary>
    Friend Class clsDtOrders
        Inherits TypedTableBase(Of clsDrOrders)

        ''' <summary>
        ''' Each field caches one DataColumn so the row properties can index by column object.
        ''' InitClass creates them, and InitVars binds them again by name after a clone or
        ''' deserialization.
        ''' </summary>
        Private m_dcOrderID As DataColumn
        Private m_dcEmployeeID As DataColumn
        Private m_dcOrderedDate As DataColumn
        Private m_dcOrderInstructions As DataColumn
        Private m_dcOrderPackaged As DataColumn
        Private m_dcOrderPickup As DataColumn
        Private m_dcOrderCheckoutDate As DataColumn
        Private m_dcOrderInactive As DataColumn
        Private m_dcOrderNo As DataColumn
        Private m_dcOrderHalfPackaged As DataColumn
        ''' <summary>
        ''' CompanyID is an Integer column that allows NULL, matching the Nullable(Of Integer) the
        ''' inserts accept.
        ''' </summary>
        Private m_dcCompanyID As DataColumn
        Private m_dcOrderNote As DataColumn
        Private m_dcOrderDelivery As DataColumn
        Private m_dcOrderReady As DataColumn
        Private m_dcOrderExported As DataColumn
        Private m_dcOrderHookCount As DataColumn
        Private m_dcOrderCartonCount As DataColumn
        Private m_dcOrderAccountID As DataColumn
        Private m_dcOrderSlip As DataColumn
        Private m_dcOrderLockDateTime As DataColumn
        Private m_dcOrderLocked As DataColumn
        Private m_dcOrdersLocationID As DataColumn
        Private m_dcOrderPrinted As DataColumn
        Private m_dcCreditInvoiceNum As DataColumn
        Private m_dcCreditNote As DataColumn
        Private m_dcCreditReasonID As DataColumn
        Private m_dcSalesRepID As DataColumn
        Private m_dcFreightCompanyID As DataColumn
        ''' <summary>
        ''' A Decimal column. Its row property throws on NULL, so IsOrderDiscountNull must be
        ''' checked first.
        ''' </summary>
        Private m_dcOrderDiscount As DataColumn
        Private m_dcOrderUploaded As DataColumn
        Private m_dcOrderUpdatePackedDate As DataColumn
        Private m_dcOrderItemsOrdered As DataColumn
        Private m_dcOrderItemsPicked As DataColumn
        Private m_dcOrderTotal As DataColumn
        Private m_dcOrderExportedDate As DataColumn
        Private m_dcOrderSource As DataColumn
        Private m_dcOrderTotalInc As DataColumn
        ''' <summary>
        ''' OrderCreditID is typed Decimal, the same type the inserts use for it.
        ''' </summary>
        Private m_dcOrderCreditID As DataColumn

        ''' <summary>
        ''' Builds an empty table named "Orders" with every column. BeginInit and EndInit bracket
        ''' the schema setup.
        ''' </summary>
        Public Sub New()
            ' The parameterless base constructor creates an empty table.
            MyBase.New()
            ' The name is set first, and InitClass then adds the columns.
            Me.TableName = "Orders"
            Me.BeginInit()
            Me.InitClass()
            Me.EndInit()
        End Sub

        ''' <summary>
        ''' Copies settings from an existing table. It creates no columns and does not call
        ''' InitVars, so the column fields stay Nothing until columns exist and InitVars runs.
        ''' </summary>
        Friend Sub New(ByVal table As DataTable)
            MyBase.New()
            ' Takes over the source table's name.
            Me.TableName = table.TableName
            ' Reads table.DataSet, so the table passed in must belong to a DataSet. Only table
            ' settings are copied; no columns are created here.
            If table.CaseSensitive <> table.DataSet.CaseSensitive Then Me.CaseSensitive = table.CaseSensitive
            ' Locales are compared by their names, and only one that differs from the DataSet's is
            ' copied.
            If table.Locale.ToString <> table.DataSet.Locale.ToString Then Me.Locale = table.Locale
            If table.Namespace <> table.DataSet.Namespace Then Me.Namespace = table.Namespace
            ' Prefix and MinimumCapacity are always copied.
            Me.Prefix = table.Prefix
            Me.MinimumCapacity = table.MinimumCapacity
        End Sub

        ''' <summary>
        ''' The base constructor restores the columns from serialized data, and InitVars then binds
        ''' the fields to them by name.
        ''' </summary>
        Protected Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
            ' Restores the schema and data from the serialization info.
            MyBase.New(info, context)
            ' The base constructor does not restore the column fields, so they are bound again
            ' here by name.
            Me.InitVars()
        End Sub

        ''' <summary>
        ''' Returns the cached column object. It is Nothing only if InitVars found no column of that
        ''' name.
        ''' </summary>
        Public ReadOnly Property OrderIDColumn() As DataColumn
            Get
                Return Me.m_dcOrderID
            End Get
        End Property

        Public ReadOnly Property EmployeeIDColumn() As DataColumn
            Get
                Return Me.m_dcEmployeeID
            End Get
        End Property

        Public ReadOnly Property OrderedDateColumn() As DataColumn
            Get
                Return Me.m_dcOrderedDate
            End Get
        End Property

        Public ReadOnly Property OrderInstructionsColumn() As DataColumn
            Get
                Return Me.m_dcOrderInstructions
            End Get
        End Property

        Public ReadOnly Property OrderPackagedColumn() As DataColumn
            Get
                Return Me.m_dcOrderPackaged
            End Get
        End Property

        Public ReadOnly Property OrderPickupColumn() As DataColumn
            Get
                Return Me.m_dcOrderPickup
            End Get
        End Property

        Public ReadOnly Property OrderCheckoutDateColumn() As DataColumn
            Get
                Return Me.m_dcOrderCheckoutDate
            End Get
        End Property

        Public ReadOnly Property OrderInactiveColumn() As DataColumn
            Get
                Return Me.m_dcOrderInactive
            End Get
        End Property

        Public ReadOnly Property OrderNoColumn() As DataColumn
            Get
                Return Me.m_dcOrderNo
            End Get
        End Property

        Public ReadOnly Property OrderHalfPackagedColumn() As DataColumn
            Get
                Return Me.m_dcOrderHalfPackaged
            End Get
        End Property

        ''' <summary>
        ''' The column that IsCompanyIDNull and SetCompanyIDNull use.
        ''' </summary>
        Public ReadOnly Property CompanyIDColumn() As DataColumn
            Get
                Return Me.m_dcCompanyID
            End Get
        End Property

        Public ReadOnly Property OrderNoteColumn() As DataColumn
            Get
                Return Me.m_dcOrderNote
            End Get
        End Property

        Public ReadOnly Property OrderDeliveryColumn() As DataColumn
            Get
                Return Me.m_dcOrderDelivery
            End Get
        End Property

        Public ReadOnly Property OrderReadyColumn() As DataColumn
            Get
                Return Me.m_dcOrderReady
            End Get
        End Property

        ''' <summary>
        ''' The column behind OrderExported, IsOrderExportedNull and SetOrderExportedNull.
        ''' </summary>
        Public ReadOnly Property OrderExportedColumn() As DataColumn
            Get
                Return Me.m_dcOrderExported
            End Get
        End Property

        Public ReadOnly Property OrderHookCountColumn() As DataColumn
            Get
                Return Me.m_dcOrderHookCount
            End Get
        End Property

        Public ReadOnly Property OrderCartonCountColumn() As DataColumn
            Get
                Return Me.m_dcOrderCartonCount
            End Get
        End Property

        Public ReadOnly Property OrderAccountIDColumn() As DataColumn
            Get
                Return Me.m_dcOrderAccountID
            End Get
        End Property

        Public ReadOnly Property OrderSlipColumn() As DataColumn
            Get
                Return Me.m_dcOrderSlip
            End Get
        End Property

        Public ReadOnly Property OrderLockDateTimeColumn() As DataColumn
            Get
                Return Me.m_dcOrderLockDateTime
            End Get
        End Property

        Public ReadOnly Property OrderLockedColumn() As DataColumn
            Get
                Return Me.m_dcOrderLocked
            End Get
        End Property

        Public ReadOnly Property OrdersLocationIDColumn() As DataColumn
            Get
                Return Me.m_dcOrdersLocationID
            End Get
        End Property

        Public ReadOnly Property OrderPrintedColumn() As DataColumn
            Get
                Return Me.m_dcOrderPrinted
            End Get
        End Property

        Public ReadOnly Property CreditInvoiceNumColumn() As DataColumn
            Get
                Return Me.m_dcCreditInvoiceNum
            End Get
        End Property

        Public ReadOnly Property CreditNoteColumn() As DataColumn
            Get
                Return Me.m_dcCreditNote
            End Get
        End Property

        Public ReadOnly Property CreditReasonIDColumn() As DataColumn
            Get
                Return Me.m_dcCreditReasonID
            End Get
        End Property

        Public ReadOnly Property SalesRepIDColumn() As DataColumn
            Get
                Return Me.m_dcSalesRepID
            End Get
        End Property

        Public ReadOnly Property FreightCompanyIDColumn() As DataColumn
            Get
                Return Me.m_dcFreightCompanyID
            End Get
        End Property

        ''' <summary>
        ''' The column behind OrderDiscount and its NULL helpers.
        ''' </summary>
        Public ReadOnly Property OrderDiscountColumn() As DataColumn
            Get
                Return Me.m_dcOrderDiscount
            End Get
        End Property

        Public ReadOnly Property OrderUploadedColumn() As DataColumn
            Get
                Return Me.m_dcOrderUploaded
            End Get
        End Property

        Public ReadOnly Property OrderUpdatePackedDateColumn() As DataColumn
            Get
                Return Me.m_dcOrderUpdatePackedDate
            End Get
        End Property

        Public ReadOnly Property OrderItemsOrderedColumn() As DataColumn
            Get
                Return Me.m_dcOrderItemsOrdered
            End Get
        End Property

        Public ReadOnly Property OrderItemsPickedColumn() As DataColumn
            Get
                Return Me.m_dcOrderItemsPicked
            End Get
        End Property

        ''' <summary>
        ''' The column behind OrderTotal and its NULL helpers.
        ''' </summary>
        Public ReadOnly Property OrderTotalColumn() As DataColumn
            Get
                Return Me.m_dcOrderTotal
            End Get
        End Property

        Public ReadOnly Property OrderExportedDateColumn() As DataColumn
            Get
                Return Me.m_dcOrderExportedDate
            End Get
        End Property

        Public ReadOnly Property OrderSourceColumn() As DataColumn
            Get
                Return Me.m_dcOrderSource
            End Get
        End Property

        Public ReadOnly Property OrderTotalIncColumn() As DataColumn
            Get
                Return Me.m_dcOrderTotalInc
            End Get
        End Property

        Public ReadOnly Property OrderCreditIDColumn() As DataColumn
            Get
                Return Me.m_dcOrderCreditID
            End Get
        End Property

        ''' <summary>
        ''' Read live from Rows.Count, so it includes rows that are marked deleted but not yet
        ''' accepted.
        ''' </summary>
        Public ReadOnly Property Count() As Integer
            Get
                Return Me.Rows.Count
            End Get
        End Property

        ''' <summary>
        ''' Valid indexes run from 0 to Count - 1; others throw. The cast holds because every row is
        ''' created as a clsDrOrders.
        ''' </summary>
        Public Default ReadOnly Property Item(ByVal index As Integer) As clsDrOrders
            Get
                ' A row marked deleted can still be returned, but reading its fields then throws.
                Return DirectCast(Me.Rows(index), clsDrOrders)
            End Get
        End Property

        ''' <summary>
        ''' Typed counterparts of the base row events. Each is raised by the matching On... override
        ''' below, after the base event.
        ''' </summary>
        Public Event OrdersRowChanging As OrdersRowChangeEventHandler
        Public Event OrdersRowChanged As OrdersRowChangeEventHandler
        Public Event OrdersRowDeleting As OrdersRowChangeEventHandler
        Public Event OrdersRowDeleted As OrdersRowChangeEventHandler

        ''' <summary>
        ''' Adds a row made by NewOrdersRow. Rows.Add throws if the row already belongs to a table,
        ''' or if a column that rejects NULL is still empty.
        ''' </summary>
        Public Overloads Sub AddOrdersRow(ByVal row As clsDrOrders)
            Me.Rows.Add(row)
        End Sub

        ''' <summary>
        ''' Every column needs a value here, including the nullable ones, so this overload cannot
        ''' store NULL. To leave a nullable column empty, use NewOrdersRow, call the SetXxxNull
        ''' methods, then add the row with the other overload.
        ''' </summary>
        Public Overloads Function AddOrdersRow(ByVal OrderID As Integer, ByVal EmployeeID As Integer, ByVal OrderedDate As Date, ByVal OrderInstructions As String, ByVal OrderPackaged As Boolean, ByVal OrderPickup As Boolean, ByVal OrderCheckoutDate As Date, ByVal OrderInactive As Boolean, ByVal OrderNo As String, ByVal OrderHalfPackaged As Boolean, ByVal CompanyID As Integer, ByVal OrderNote As String, ByVal OrderDelivery As Boolean, ByVal OrderReady As Boolean, ByVal OrderExported As Boolean, ByVal OrderHookCount As Integer, ByVal OrderCartonCount As Integer, ByVal OrderAccountID As String, ByVal OrderSlip As Boolean, ByVal OrderLockDateTime As Date, ByVal OrderLocked As Boolean, ByVal OrdersLocationID As Integer, ByVal OrderPrinted As Boolean, ByVal CreditInvoiceNum As String, ByVal CreditNote As String, ByVal CreditReasonID As Integer, ByVal SalesRepID As Integer, ByVal FreightCompanyID As Integer, ByVal OrderDiscount As Decimal, ByVal OrderUploaded As Boolean, ByVal OrderUpdatePackedDate As Date, ByVal OrderItemsOrdered As Decimal, ByVal OrderItemsPicked As Decimal, ByVal OrderTotal As Decimal, ByVal OrderExportedDate As Date, ByVal OrderSource As String, ByVal OrderTotalInc As Decimal, ByVal OrderCreditID As Decimal) As clsDrOrders
            ' NewRow goes through NewRowFromBuilder, so the row is a clsDrOrders and the CType
            ' holds.
            Dim rowOrders As clsDrOrders = CType(Me.NewRow, clsDrOrders)
            ' ItemArray assigns by position. This array must list values in exactly the column
            ' order set up in InitClass, or values land in the wrong columns or fail type
            ' conversion.
            Dim columnValuesArray() As Object = New Object() {OrderID, EmployeeID, OrderedDate, OrderInstructions, OrderPackaged, OrderPickup, OrderCheckoutDate, OrderInactive, OrderNo, OrderHalfPackaged, CompanyID, OrderNote, OrderDelivery, OrderReady, OrderExported, OrderHookCount, OrderCartonCount, OrderAccountID, OrderSlip, OrderLockDateTime, OrderLocked, OrdersLocationID, OrderPrinted, CreditInvoiceNum, CreditNote, CreditReasonID, SalesRepID, FreightCompanyID, OrderDiscount, OrderUploaded, OrderUpdatePackedDate, OrderItemsOrdered, OrderItemsPicked, OrderTotal, OrderExportedDate, OrderSource, OrderTotalInc, OrderCreditID}
            ' Setting ItemArray converts each value to its column's type. An incompatible value
            ' throws before the row is added.
            rowOrders.ItemArray = columnValuesArray
            ' Adding raises RowChanging and RowChanged with the Add action, and so the typed
            ' events when handlers are attached.
            Me.Rows.Add(rowOrders)
            Return rowOrders
        End Function

        Public Overrides Function Clone() As DataTable
            ' MyBase.Clone copies the schema only, not the rows.
            Dim cln As clsDtOrders = CType(MyBase.Clone, clsDtOrders)
            ' The base Clone builds a new instance through CreateInstance and copies the schema.
            ' InitVars then points the column fields at the clone's own columns instead of leaving
            ' them unset.
            cln.InitVars()
            Return cln
        End Function

        Protected Overrides Function CreateInstance() As DataTable
            ' The base Clone calls this to create the new table, so a clone is also a clsDtOrders.
            Return New clsDtOrders
        End Function

        ''' <summary>
        ''' Binds each field to the column of the same name. Columns(name) returns Nothing for an
        ''' absent name, so a renamed column leaves its field Nothing, and the matching row property
        ''' fails when used.
        ''' </summary>
        Friend Sub InitVars()
            ' Looked up by name. If the table holds differently named columns, the lookup returns
            ' Nothing.
            Me.m_dcOrderID = MyBase.Columns("OrderID")
            Me.m_dcEmployeeID = MyBase.Columns("EmployeeID")
            Me.m_dcOrderedDate = MyBase.Columns("OrderedDate")
            Me.m_dcOrderInstructions = MyBase.Columns("OrderInstructions")
            Me.m_dcOrderPackaged = MyBase.Columns("OrderPackaged")
            Me.m_dcOrderPickup = MyBase.Columns("OrderPickup")
            Me.m_dcOrderCheckoutDate = MyBase.Columns("OrderCheckoutDate")
            Me.m_dcOrderInactive = MyBase.Columns("OrderInactive")
            Me.m_dcOrderNo = MyBase.Columns("OrderNo")
            Me.m_dcOrderHalfPackaged = MyBase.Columns("OrderHalfPackaged")
            Me.m_dcCompanyID = MyBase.Columns("CompanyID")
            Me.m_dcOrderNote = MyBase.Columns("OrderNote")
            Me.m_dcOrderDelivery = MyBase.Columns("OrderDelivery")
            Me.m_dcOrderReady = MyBase.Columns("OrderReady")
            Me.m_dcOrderExported = MyBase.Columns("OrderExported")
            Me.m_dcOrderHookCount = MyBase.Columns("OrderHookCount")
            Me.m_dcOrderCartonCount = MyBase.Columns("OrderCartonCount")
            Me.m_dcOrderAccountID = MyBase.Columns("OrderAccountID")
            Me.m_dcOrderSlip = MyBase.Columns("OrderSlip")
            Me.m_dcOrderLockDateTime = MyBase.Columns("OrderLockDateTime")
            Me.m_dcOrderLocked = MyBase.Columns("OrderLocked")
            Me.m_dcOrdersLocationID = MyBase.Columns("OrdersLocationID")
            Me.m_dcOrderPrinted = MyBase.Columns("OrderPrinted")
            Me.m_dcCreditInvoiceNum = MyBase.Columns("CreditInvoiceNum")
            Me.m_dcCreditNote = MyBase.Columns("CreditNote")
            Me.m_dcCreditReasonID = MyBase.Columns("CreditReasonID")
            Me.m_dcSalesRepID = MyBase.Columns("SalesRepID")
            Me.m_dcFreightCompanyID = MyBase.Columns("FreightCompanyID")
            Me.m_dcOrderDiscount = MyBase.Columns("OrderDiscount")
            Me.m_dcOrderUploaded = MyBase.Columns("OrderUploaded")
            Me.m_dcOrderUpdatePackedDate = MyBase.Columns("OrderUpdatePackedDate")
            Me.m_dcOrderItemsOrdered = MyBase.Columns("OrderItemsOrdered")
            Me.m_dcOrderItemsPicked = MyBase.Columns("OrderItemsPicked")
            Me.m_dcOrderTotal = MyBase.Columns("OrderTotal")
            Me.m_dcOrderExportedDate = MyBase.Columns("OrderExportedDate")
            Me.m_dcOrderSource = MyBase.Columns("OrderSource")
            Me.m_dcOrderTotalInc = MyBase.Columns("OrderTotalInc")
            ' The last binding. InitVars must list every column that InitClass creates.
            Me.m_dcOrderCreditID = MyBase.Columns("OrderCreditID")
        End Sub

        ''' <summary>
        ''' Creates the columns in the fixed order that AddOrdersRow's ItemArray relies on. OrderID,
        ''' EmployeeID, OrderedDate, OrderInstructions, OrderPackaged, OrderPickup,
        ''' OrderCheckoutDate, OrderInactive, OrderNo, OrderHalfPackaged, OrderNote and
        ''' OrderDelivery reject NULL, whether it comes from Fill or from code. Every other column
        ''' allows NULL and has IsXxxNull and SetXxxNull on the row.
        ''' </summary>
        Private Sub InitClass()
            ' OrderID is not set as AutoIncrement. Rows get their ID from the database on Fill,
            ' and rows built in code must supply one.
            Me.m_dcOrderID = New DataColumn("OrderID", GetType(Integer), Nothing, System.Data.MappingType.Element)
            ' A column that rejects NULL: assigning DBNull, or adding a row that leaves it empty,
            ' throws.
            Me.m_dcOrderID.AllowDBNull = False
            MyBase.Columns.Add(Me.m_dcOrderID)
            Me.m_dcEmployeeID = New DataColumn("EmployeeID", GetType(Integer), Nothing, System.Data.MappingType.Element)
            Me.m_dcEmployeeID.AllowDBNull = False
            MyBase.Columns.Add(Me.m_dcEmployeeID)
            Me.m_dcOrderedDate = New DataColumn("OrderedDate", GetType(Date), Nothing, System.Data.MappingType.Element)
            Me.m_dcOrderedDate.AllowDBNull = False
            MyBase.Columns.Add(Me.m_dcOrderedDate)
            Me.m_dcOrderInstructions = New DataColumn("OrderInstructions", GetType(String), Nothing, System.Data.MappingType.Element)
            Me.m_dcOrderInstructions.AllowDBNull = False
            MyBase.Columns.Add(Me.m_dcOrderInstructions)
            Me.m_dcOrderPackaged = New DataColumn("OrderPackaged", GetType(Boolean), Nothing, System.Data.MappingType.Element)
            Me.m_dcOrderPackaged.AllowDBNull = False
            MyBase.Columns.Add(Me.m_dcOrderPackaged)
            Me.m_dcOrderPickup = New DataColumn("OrderPickup", GetType(Boolean), Nothing, System.Data.MappingType.Element)
            Me.m_dcOrderPickup.AllowDBNull = False
            MyBase.Columns.Add(Me.m_dcOrderPickup)
            Me.m_dcOrderCheckoutDate = New DataColumn("OrderCheckoutDate", GetType(Date), Nothing, System.Data.MappingType.Element)
            Me.m_dcOrderCheckoutDate.AllowDBNull = False
            MyBase.Columns.Add(Me.m_dcOrderCheckoutDate)
            Me.m_dcOrderInactive = New DataColumn("OrderInactive", GetType(Boolean), Nothing, System.Data.MappingType.Element)
            Me.m_dcOrderInactive.AllowDBNull = False
            MyBase.Columns.Add(Me.m_dcOrderInactive)
            Me.m_dcOrderNo = New DataColumn("OrderNo", GetType(String), Nothing, System.Data.MappingType.Element)
            Me.m_dcOrderNo.AllowDBNull = False
            MyBase.Columns.Add(Me.m_dcOrderNo)
            Me.m_dcOrderHalfPackaged = New DataColumn("OrderHalfPackaged", GetType(Boolean), Nothing, System.Data.MappingType.Element)
            Me.m_dcOrderHalfPackaged.AllowDBNull = False
            MyBase.Columns.Add(Me.m_dcOrderHalfPackaged)
            Me.m_dcCompanyID = New DataColumn("CompanyID", GetType(Integer), Nothing, System.Data.MappingType.Element)
            ' CompanyID allows NULL, so orders stored without a company can be loaded.
            Me.m_dcCompanyID.AllowDBNull = True
            MyBase.Columns.Add(Me.m_dcCompanyID)
            Me.m_dcOrderNote = New DataColumn("OrderNote", GetType(String), Nothing, System.Data.MappingType.Element)
            Me.m_dcOrderNote.AllowDBNull = False
            MyBase.Columns.Add(Me.m_dcOrderNote)
            Me.m_dcOrderDelivery = New DataColumn("OrderDelivery", GetType(Boolean), Nothing, System.Data.MappingType.Element)
            Me.m_dcOrderDelivery.AllowDBNull = False
            MyBase.Columns.Add(Me.m_dcOrderDelivery)
            Me.m_dcOrderReady = New DataColumn("OrderReady", GetType(Boolean), Nothing, System.Data.MappingType.Element)
            Me.m_dcOrderReady.AllowDBNull = True
            MyBase.Columns.Add(Me.m_dcOrderReady)
            Me.m_dcOrderExported = New DataColumn("OrderExported", GetType(Boolean), Nothing, System.Data.MappingType.Element)
            Me.m_dcOrderExported.AllowDBNull = True
            MyBase.Columns.Add(Me.m_dcOrderExported)
            Me.m_dcOrderHookCount = New DataColumn("OrderHookCount", GetType(Integer), Nothing, System.Data.MappingType.Element)
            Me.m_dcOrderHookCount.AllowDBNull = True
            MyBase.Columns.Add(Me.m_dcOrderHookCount)
            Me.m_dcOrderCartonCount = New DataColumn("OrderCartonCount", GetType(Integer), Nothing, System.Data.MappingType.Element)
            Me.m_dcOrderCartonCount.AllowDBNull = True
            MyBase.Columns.Add(Me.m_dcOrderCartonCount)
            Me.m_dcOrderAccountID = New DataColumn("OrderAccountID", GetType(String), Nothing, System.Data.MappingType.Element)
            Me.m_dcOrderAccountID.AllowDBNull = True
            MyBase.Columns.Add(Me.m_dcOrderAccountID)
            Me.m_dcOrderSlip = New DataColumn("OrderSlip", GetType(Boolean), Nothing, System.Data.MappingType.Element)
            Me.m_dcOrderSlip.AllowDBNull = True
            MyBase.Columns.Add(Me.m_dcOrderSlip)
            Me.m_dcOrderLockDateTime = New DataColumn("OrderLockDateTime", GetType(Date), Nothing, System.Data.MappingType.Element)
            Me.m_dcOrderLockDateTime.AllowDBNull = True
            MyBase.Columns.Add(Me.m_dcOrderLockDateTime)
            Me.m_dcOrderLocked = New DataColumn("OrderLocked", GetType(Boolean), Nothing, System.Data.MappingType.Element)
            Me.m_dcOrderLocked.AllowDBNull = True
            MyBase.Columns.Add(Me.m_dcOrderLocked)
            Me.m_dcOrdersLocationID = New DataColumn("OrdersLocationID", GetType(Integer), Nothing, System.Data.MappingType.Element)
            Me.m_dcOrdersLocationID.AllowDBNull = True
            MyBase.Columns.Add(Me.m_dcOrdersLocationID)
            Me.m_dcOrderPrinted = New DataColumn("OrderPrinted", GetType(Boolean), Nothing, System.Data.MappingType.Element)
            Me.m_dcOrderPrinted.AllowDBNull = True
            MyBase.Columns.Add(Me.m_dcOrderPrinted)
            Me.m_dcCreditInvoiceNum = New DataColumn("CreditInvoiceNum", GetType(String), Nothing, System.Data.MappingType.Element)
            Me.m_dcCreditInvoiceNum.AllowDBNull = True
            MyBase.Columns.Add(Me.m_dcCreditInvoiceNum)
            Me.m_dcCreditNote = New DataColumn("CreditNote", GetType(String), Nothing, System.Data.MappingType.Element)
            Me.m_dcCreditNote.AllowDBNull = True
            MyBase.Columns.Add(Me.m_dcCreditNote)
            Me.m_dcCreditReasonID = New DataColumn("CreditReasonID", GetType(Integer), Nothing, System.Data.MappingType.Element)
            Me.m_dcCreditReasonID.AllowDBNull = True
            MyBase.Columns.Add(Me.m_dcCreditReasonID)
            Me.m_dcSalesRepID = New DataColumn("SalesRepID", GetType(Integer), Nothing, System.Data.MappingType.Element)
            Me.m_dcSalesRepID.AllowDBNull = True
            MyBase.Columns.Add(Me.m_dcSalesRepID)
            Me.m_dcFreightCompanyID = New DataColumn("FreightCompanyID", GetType(Integer), Nothing, System.Data.MappingType.Element)
            Me.m_dcFreightCompanyID.AllowDBNull = True
            MyBase.Columns.Add(Me.m_dcFreightCompanyID)
            ' Money values come in as Decimal.
            Me.m_dcOrderDiscount = New DataColumn("OrderDiscount", GetType(Decimal), Nothing, System.Data.MappingType.Element)
            Me.m_dcOrderDiscount.AllowDBNull = True
            MyBase.Columns.Add(Me.m_dcOrderDiscount)
            Me.m_dcOrderUploaded = New DataColumn("OrderUploaded", GetType(Boolean), Nothing, System.Data.MappingType.Element)
            Me.m_dcOrderUploaded.AllowDBNull = True
            MyBase.Columns.Add(Me.m_dcOrderUploaded)
            Me.m_dcOrderUpdatePackedDate = New DataColumn("OrderUpdatePackedDate", GetType(Date), Nothing, System.Data.MappingType.Element)
            Me.m_dcOrderUpdatePackedDate.AllowDBNull = True
            MyBase.Columns.Add(Me.m_dcOrderUpdatePackedDate)
            Me.m_dcOrderItemsOrdered = New DataColumn("OrderItemsOrdered", GetType(Decimal), Nothing, System.Data.MappingType.Element)
            Me.m_dcOrderItemsOrdered.AllowDBNull = True
            MyBase.Columns.Add(Me.m_dcOrderItemsOrdered)
            Me.m_dcOrderItemsPicked = New DataColumn("OrderItemsPicked", GetType(Decimal), Nothing, System.Data.MappingType.Element)
            Me.m_dcOrderItemsPicked.AllowDBNull = True
            MyBase.Columns.Add(Me.m_dcOrderItemsPicked)
            Me.m_dcOrderTotal = New DataColumn("OrderTotal", GetType(Decimal), Nothing, System.Data.MappingType.Element)
            Me.m_dcOrderTotal.AllowDBNull = True
            MyBase.Columns.Add(Me.m_dcOrderTotal)
            Me.m_dcOrderExportedDate = New DataColumn("OrderExportedDate", GetType(Date), Nothing, System.Data.MappingType.Element)
            Me.m_dcOrderExportedDate.AllowDBNull = True
            MyBase.Columns.Add(Me.m_dcOrderExportedDate)
            Me.m_dcOrderSource = New DataColumn("OrderSource", GetType(String), Nothing, System.Data.MappingType.Element)
            Me.m_dcOrderSource.AllowDBNull = True
            MyBase.Columns.Add(Me.m_dcOrderSource)
            Me.m_dcOrderTotalInc = New DataColumn("OrderTotalInc", GetType(Decimal), Nothing, System.Data.MappingType.Element)
            Me.m_dcOrderTotalInc.AllowDBNull = True
            MyBase.Columns.Add(Me.m_dcOrderTotalInc)
            Me.m_dcOrderCreditID = New DataColumn("OrderCreditID", GetType(Decimal), Nothing, System.Data.MappingType.Element)
            Me.m_dcOrderCreditID.AllowDBNull = True
            ' The last column added; its position is the last entry in AddOrdersRow's value array.
            MyBase.Columns.Add(Me.m_dcOrderCreditID)
        End Sub

        Public Function NewOrdersRow() As clsDrOrders
            ' Creates a detached row with default values. It is not in the table until
            ' AddOrdersRow(row) adds it.
            Return CType(Me.NewRow, clsDrOrders)
        End Function

        ''' <summary>
        ''' Every row this table creates is a clsDrOrders. The DirectCast in Item and in GetDataRow
        ''' depends on this.
        ''' </summary>
        Protected Overrides Function NewRowFromBuilder(ByVal builder As DataRowBuilder) As DataRow
            ' Called by the base table for every new row, including rows created by Fill.
            Return New clsDrOrders(builder)
        End Function

        Protected Overrides Function GetRowType() As System.Type
            ' Tells the base table which row type this table holds.
            Return GetType(clsDrOrders)
        End Function

        Protected Overrides Sub OnRowChanged(ByVal e As DataRowChangeEventArgs)
            ' Running the base first raises the plain RowChanged before the typed event.
            MyBase.OnRowChanged(e)
            ' OrdersRowChangedEvent is the hidden field Visual Basic creates for the event. It is
            ' Nothing when no handler is attached, so the typed event args are built only when
            ' someone listens. The base handler runs first, so the plain RowChanged fires before
            ' the typed event.
            If Not Me.OrdersRowChangedEvent Is Nothing Then
                RaiseEvent OrdersRowChanged(Me, New clsDtOrdersRowChangeEventArgs(CType(e.Row, clsDrOrders), e.Action))
            End If
        End Sub

        Protected Overrides Sub OnRowChanging(ByVal e As DataRowChangeEventArgs)
            ' OrdersRowChangingEvent is the hidden field for OrdersRowChanging, so the typed event
            ' is built only when a handler is attached.
            MyBase.OnRowChanging(e)
            If Not Me.OrdersRowChangingEvent Is Nothing Then
                RaiseEvent OrdersRowChanging(Me, New clsDtOrdersRowChangeEventArgs(CType(e.Row, clsDrOrders), e.Action))
            End If
        End Sub

        Protected Overrides Sub OnRowDeleted(ByVal e As DataRowChangeEventArgs)
            ' After a delete, the row's state is Deleted, so handlers must not read its current
            ' field values.
            MyBase.OnRowDeleted(e)
            If Not Me.OrdersRowDeletedEvent Is Nothing Then
                RaiseEvent OrdersRowDeleted(Me, New clsDtOrdersRowChangeEventArgs(CType(e.Row, clsDrOrders), e.Action))
            End If
        End Sub

        Protected Overrides Sub OnRowDeleting(ByVal e As DataRowChangeEventArgs)
            ' Raised before the row is marked deleted, so its values can still be read here.
            MyBase.OnRowDeleting(e)
            If Not Me.OrdersRowDeletingEvent Is Nothing Then
                RaiseEvent OrdersRowDeleting(Me, New clsDtOrdersRowChangeEventArgs(CType(e.Row, clsDrOrders), e.Action))
            End If
        End Sub

        ''' <summary>
        ''' Rows.Remove takes the row out of the table entirely rather than marking it deleted. A
        ''' later adapter update would issue no DELETE for it.
        ''' </summary>
        Public Sub RemoveOrdersRow(ByVal row As clsDrOrders)
            Me.Rows.Remove(row)
        End Sub

        ''' <summary>
        ''' The signature for the four typed events. The sender is this table, and the event args
        ''' carry the typed row and the action.
        ''' </summary>
        Public Delegate Sub OrdersRowChangeEventHandler(ByVal sender As Object, ByVal e As clsDtOrdersRowChangeEventArgs)

    End Class

    ''' <summary>
    ''' Typed row with a property per Orders column. Nullable columns also get IsXxxNull and
    ''' SetXxxNull.
    ''' </summary>
    Friend Class clsDrOrders
        Inherits DataRow

        ''' <summary>
        ''' The owning typed table, kept so each property can reach its cached DataColumn.
        ''' </summary>
        Private m_dtOrders As clsDtOrders

        Friend Sub New(ByVal rb As DataRowBuilder)
            ' The builder ties the row to the table that created it.
            MyBase.New(rb)
            ' The constructor casts Table to clsDtOrders, so a row can only be created by
            ' clsDtOrders through NewRowFromBuilder.
            Me.m_dtOrders = CType(Me.Table, clsDtOrders)
        End Sub

        Public Property OrderID() As Integer
            Get
                ' Columns that reject NULL are read with a plain cast, since a filled or added row
                ' always holds a value for them.
                Return CType(Me(Me.m_dtOrders.OrderIDColumn), Integer)
            End Get
            Set(ByVal Value As Integer)
                ' Setting a value on a row that is in the table marks it Modified until
                ' AcceptChanges. By itself, this changes nothing in the database.
                Me(Me.m_dtOrders.OrderIDColumn) = Value
            End Set
        End Property

        Public Property EmployeeID() As Integer
            Get
                ' The column rejects NULL, so the plain cast does not meet DBNull on a row that
                ' passed the add checks.
                Return CType(Me(Me.m_dtOrders.EmployeeIDColumn), Integer)
            End Get
            Set(ByVal Value As Integer)
                Me(Me.m_dtOrders.EmployeeIDColumn) = Value
            End Set
        End Property

        Public Property OrderedDate() As Date
            Get
                Return CType(Me(Me.m_dtOrders.OrderedDateColumn), Date)
            End Get
            Set(ByVal Value As Date)
                Me(Me.m_dtOrders.OrderedDateColumn) = Value
            End Set
        End Property

        Public Property OrderInstructions() As String
            Get
                ' The column rejects NULL, so a stored row always holds a string here, possibly an
                ' empty one.
                Return CType(Me(Me.m_dtOrders.OrderInstructionsColumn), String)
            End Get
            Set(ByVal Value As String)
                Me(Me.m_dtOrders.OrderInstructionsColumn) = Value
            End Set
        End Property

        Public Property OrderPackaged() As Boolean
            Get
                Return CType(Me(Me.m_dtOrders.OrderPackagedColumn), Boolean)
            End Get
            Set(ByVal Value As Boolean)
                Me(Me.m_dtOrders.OrderPackagedColumn) = Value
            End Set
        End Property

        Public Property OrderPickup() As Boolean
            Get
                Return CType(Me(Me.m_dtOrders.OrderPickupColumn), Boolean)
            End Get
            Set(ByVal Value As Boolean)
                Me(Me.m_dtOrders.OrderPickupColumn) = Value
            End Set
        End Property

        Public Property OrderCheckoutDate() As Date
            Get
                Return CType(Me(Me.m_dtOrders.OrderCheckoutDateColumn), Date)
            End Get
            Set(ByVal Value As Date)
                Me(Me.m_dtOrders.OrderCheckoutDateColumn) = Value
            End Set
        End Property

        Public Property OrderInactive() As Boolean
            Get
                Return CType(Me(Me.m_dtOrders.OrderInactiveColumn), Boolean)
            End Get
            Set(ByVal Value As Boolean)
                Me(Me.m_dtOrders.OrderInactiveColumn) = Value
            End Set
        End Property

        Public Property OrderNo() As String
            Get
                ' The value that GetID and CheckByOrderNumber look up.
                Return CType(Me(Me.m_dtOrders.OrderNoColumn), String)
            End Get
            Set(ByVal Value As String)
                Me(Me.m_dtOrders.OrderNoColumn) = Value
            End Set
        End Property

        Public Property OrderHalfPackaged() As Boolean
            Get
                Return CType(Me(Me.m_dtOrders.OrderHalfPackagedColumn), Boolean)
            End Get
            Set(ByVal Value As Boolean)
                Me(Me.m_dtOrders.OrderHalfPackagedColumn) = Value
            End Set
        End Property

        Public Property CompanyID() As Integer
            Get
                ' For a nullable column, reading a NULL throws a StrongTypingException that wraps
                ' the InvalidCastException. Call IsCompanyIDNull first instead of catching it.
                Try
                    ' A NULL makes CType throw InvalidCastException, which the Catch turns into
                    ' the typed exception.
                    Return CType(Me(Me.m_dtOrders.CompanyIDColumn), Integer)
                Catch e As InvalidCastException
                    Throw New StrongTypingException("The value for column 'CompanyID' in table 'dtDataTable' is DBNull.", e)
                End Try
            End Get
            Set(ByVal Value As Integer)
                Me(Me.m_dtOrders.CompanyIDColumn) = Value
            End Set
        End Property

        Public Function IsCompanyIDNull() As Boolean
            ' True for a NULL CompanyID. Test this before reading the CompanyID property.
            Return Me.IsNull(Me.m_dtOrders.CompanyIDColumn)
        End Function

        ''' <summary>
        ''' Allowed because CompanyID was created with AllowDBNull = True.
        ''' </summary>
        Public Sub SetCompanyIDNull()
            ' System.Convert.DBNull is the DBNull.Value instance.
            Me(Me.m_dtOrders.CompanyIDColumn) = System.Convert.DBNull
        End Sub

        Public Property OrderNote() As String
            Get
                Return CType(Me(Me.m_dtOrders.OrderNoteColumn), String)
            End Get
            Set(ByVal Value As String)
                Me(Me.m_dtOrders.OrderNoteColumn) = Value
            End Set
        End Property

        Public Property OrderDelivery() As Boolean
            Get
                Return CType(Me(Me.m_dtOrders.OrderDeliveryColumn), Boolean)
            End Get
            Set(ByVal Value As Boolean)
                Me(Me.m_dtOrders.OrderDeliveryColumn) = Value
            End Set
        End Property

        Public Property OrderReady() As Boolean
            Get
                Try
                    ' OrderReady allows NULL, and a NULL read throws, so IsOrderReadyNull comes
                    ' first.
                    Return CType(Me(Me.m_dtOrders.OrderReadyColumn), Boolean)
                Catch e As InvalidCastException
                    Throw New StrongTypingException("The value for column 'OrderReady' in table 'dtDataTable' is DBNull.", e)
                End Try
            End Get
            Set(ByVal Value As Boolean)
                Me(Me.m_dtOrders.OrderReadyColumn) = Value
            End Set
        End Property

        Public Function IsOrderReadyNull() As Boolean
            Return Me.IsNull(Me.m_dtOrders.OrderReadyColumn)
        End Function

        Public Sub SetOrderReadyNull()
            Me(Me.m_dtOrders.OrderReadyColumn) = System.Convert.DBNull
        End Sub

        Public Property OrderExported() As Boolean
            Get
                Try
                    ' NULL and False differ here: NULL throws on read, while False returns False.
                    ' The export queries treat both as not exported.
                    Return CType(Me(Me.m_dtOrders.OrderExportedColumn), Boolean)
                Catch e As InvalidCastException
                    Throw New StrongTypingException("The value for column 'OrderExported' in table 'dtDataTable' is DBNull.", e)
                End Try
            End Get
            Set(ByVal Value As Boolean)
                Me(Me.m_dtOrders.OrderExportedColumn) = Value
            End Set
        End Property

        Public Function IsOrderExportedNull() As Boolean
            Return Me.IsNull(Me.m_dtOrders.OrderExportedColumn)
        End Function

        Public Sub SetOrderExportedNull()
            Me(Me.m_dtOrders.OrderExportedColumn) = System.Convert.DBNull
        End Sub

        Public Property OrderHookCount() As Integer
            Get
                Try
                    ' A NULL hook count throws here, where GetCartonCount instead leaves the
                    ' caller's value alone.
                    Return CType(Me(Me.m_dtOrders.OrderHookCountColumn), Integer)
                Catch e As InvalidCastException
                    Throw New StrongTypingException("The value for column 'OrderHookCount' in table 'dtDataTable' is DBNull.", e)
                End Try
            End Get
            Set(ByVal Value As Integer)
                Me(Me.m_dtOrders.OrderHookCountColumn) = Value
            End Set
        End Property

        Public Function IsOrderHookCountNull() As Boolean
            Return Me.IsNull(Me.m_dtOrders.OrderHookCountColumn)
        End Function

        Public Sub SetOrderHookCountNull()
            Me(Me.m_dtOrders.OrderHookCountColumn) = System.Convert.DBNull
        End Sub

        Public Property OrderCartonCount() As Integer
            Get
                Try
                    Return CType(Me(Me.m_dtOrders.OrderCartonCountColumn), Integer)
                Catch e As InvalidCastException
                    Throw New StrongTypingException("The value for column 'OrderCartonCount' in table 'dtDataTable' is DBNull.", e)
                End Try
            End Get
            Set(ByVal Value As Integer)
                Me(Me.m_dtOrders.OrderCartonCountColumn) = Value
            End Set
        End Property

        Public Function IsOrderCartonCountNull() As Boolean
            Return Me.IsNull(Me.m_dtOrders.OrderCartonCountColumn)
        End Function

        Public Sub SetOrderCartonCountNull()
            Me(Me.m_dtOrders.OrderCartonCountColumn) = System.Convert.DBNull
        End Sub

        Public Property OrderAccountID() As String
            Get
                Try
                    ' A NULL string column also throws here; it does not return Nothing or "".
                    ' Test IsOrderAccountIDNull before reading.
                    Return CType(Me(Me.m_dtOrders.OrderAccountIDColumn), String)
                Catch e As InvalidCastException
                    Throw New StrongTypingException("The value for column 'OrderAccountID' in table 'dtDataTable' is DBNull.", e)
                End Try
            End Get
            Set(ByVal Value As String)
                Me(Me.m_dtOrders.OrderAccountIDColumn) = Value
            End Set
        End Property

        Public Function IsOrderAccountIDNull() As Boolean
            Return Me.IsNull(Me.m_dtOrders.OrderAccountIDColumn)
        End Function

        Public Sub SetOrderAccountIDNull()
            Me(Me.m_dtOrders.OrderAccountIDColumn) = System.Convert.DBNull
        End Sub

        Public Property OrderSlip() As Boolean
            Get
                Try
                    Return CType(Me(Me.m_dtOrders.OrderSlipColumn), Boolean)
                Catch e As InvalidCastException
                    Throw New StrongTypingException("The value for column 'OrderSlip' in table 'dtDataTable' is DBNull.", e)
                End Try
            End Get
            Set(ByVal Value As Boolean)
                Me(Me.m_dtOrders.OrderSlipColumn) = Value
            End Set
        End Property

        Public Function IsOrderSlipNull() As Boolean
            Return Me.IsNull(Me.m_dtOrders.OrderSlipColumn)
        End Function

        Public Sub SetOrderSlipNull()
            Me(Me.m_dtOrders.OrderSlipColumn) = System.Convert.DBNull
        End Sub

        Public Property OrderLockDateTime() As Date
            Get
                Try
                    ' The lock time is read as a Date; a NULL throws.
                    Return CType(Me(Me.m_dtOrders.OrderLockDateTimeColumn), Date)
                Catch e As InvalidCastException
                    Throw New StrongTypingException("The value for column 'OrderLockDateTime' in table 'dtDataTable' is DBNull.", e)
                End Try
            End Get
            Set(ByVal Value As Date)
                Me(Me.m_dtOrders.OrderLockDateTimeColumn) = Value
            End Set
        End Property

        Public Function IsOrderLockDateTimeNull() As Boolean
            Return Me.IsNull(Me.m_dtOrders.OrderLockDateTimeColumn)
        End Function

        Public Sub SetOrderLockDateTimeNull()
            Me(Me.m_dtOrders.OrderLockDateTimeColumn) = System.Convert.DBNull
        End Sub

        Public Property OrderLocked() As Boolean
            Get
                Try
                    Return CType(Me(Me.m_dtOrders.OrderLockedColumn), Boolean)
                Catch e As InvalidCastException
                    Throw New StrongTypingException("The value for column 'OrderLocked' in table 'dtDataTable' is DBNull.", e)
                End Try
            End Get
            Set(ByVal Value As Boolean)
                Me(Me.m_dtOrders.OrderLockedColumn) = Value
            End Set
        End Property

        Public Function IsOrderLockedNull() As Boolean
            Return Me.IsNull(Me.m_dtOrders.OrderLockedColumn)
        End Function

        Public Sub SetOrderLockedNull()
            Me(Me.m_dtOrders.OrderLockedColumn) = System.Convert.DBNull
        End Sub

        Public Property OrdersLocationID() As Integer
            Get
                Try
                    Return CType(Me(Me.m_dtOrders.OrdersLocationIDColumn), Integer)
                Catch e As InvalidCastException
                    Throw New StrongTypingException("The value for column 'OrdersLocationID' in table 'dtDataTable' is DBNull.", e)
                End Try
            End Get
            Set(ByVal Value As Integer)
                Me(Me.m_dtOrders.OrdersLocationIDColumn) = Value
            End Set
        End Property

        Public Function IsOrdersLocationIDNull() As Boolean
            Return Me.IsNull(Me.m_dtOrders.OrdersLocationIDColumn)
        End Function

        Public Sub SetOrdersLocationIDNull()
            Me(Me.m_dtOrders.OrdersLocationIDColumn) = System.Convert.DBNull
        End Sub

        Public Property OrderPrinted() As Boolean
            Get
                Try
                    Return CType(Me(Me.m_dtOrders.OrderPrintedColumn), Boolean)
                Catch e As InvalidCastException
                    Throw New StrongTypingException("The value for column 'OrderPrinted' in table 'dtDataTable' is DBNull.", e)
                End Try
            End Get
            Set(ByVal Value As Boolean)
                Me(Me.m_dtOrders.OrderPrintedColumn) = Value
            End Set
        End Property

        Public Function IsOrderPrintedNull() As Boolean
            Return Me.IsNull(Me.m_dtOrders.OrderPrintedColumn)
        End Function

        Public Sub SetOrderPrintedNull()
            Me(Me.m_dtOrders.OrderPrintedColumn) = System.Convert.DBNull
        End Sub

        Public Property CreditInvoiceNum() As String
            Get
                Try
                    Return CType(Me(Me.m_dtOrders.CreditInvoiceNumColumn), String)
                Catch e As InvalidCastException
                    Throw New StrongTypingException("The value for column 'CreditInvoiceNum' in table 'dtDataTable' is DBNull.", e)
                End Try
            End Get
            Set(ByVal Value As String)
                Me(Me.m_dtOrders.CreditInvoiceNumColumn) = Value
            End Set
        End Property

        Public Function IsCreditInvoiceNumNull() As Boolean
            Return Me.IsNull(Me.m_dtOrders.CreditInvoiceNumColumn)
        End Function

        Public Sub SetCreditInvoiceNumNull()
            Me(Me.m_dtOrders.CreditInvoiceNumColumn) = System.Convert.DBNull
        End Sub

        Public Property CreditNote() As String
            Get
                Try
                    Return CType(Me(Me.m_dtOrders.CreditNoteColumn), String)
                Catch e As InvalidCastException
                    Throw New StrongTypingException("The value for column 'CreditNote' in table 'dtDataTable' is DBNull.", e)
                End Try
            End Get
            Set(ByVal Value As String)
                Me(Me.m_dtOrders.CreditNoteColumn) = Value
            End Set
        End Property

        Public Function IsCreditNoteNull() As Boolean
            Return Me.IsNull(Me.m_dtOrders.CreditNoteColumn)
        End Function

        Public Sub SetCreditNoteNull()
            Me(Me.m_dtOrders.CreditNoteColumn) = System.Convert.DBNull
        End Sub

        Public Property CreditReasonID() As Integer
            Get
                Try
                    Return CType(Me(Me.m_dtOrders.CreditReasonIDColumn), Integer)
                Catch e As InvalidCastException
                    Throw New StrongTypingException("The value for column 'CreditReasonID' in table 'dtDataTable' is DBNull.", e)
                End Try
            End Get
            Set(ByVal Value As Integer)
                Me(Me.m_dtOrders.CreditReasonIDColumn) = Value
            End Set
        End Property

        Public Function IsCreditReasonIDNull() As Boolean
            Return Me.IsNull(Me.m_dtOrders.CreditReasonIDColumn)
        End Function

        Public Sub SetCreditReasonIDNull()
            Me(Me.m_dtOrders.CreditReasonIDColumn) = System.Convert.DBNull
        End Sub

        Public Property SalesRepID() As Integer
            Get
                Try
                    Return CType(Me(Me.m_dtOrders.SalesRepIDColumn), Integer)
                Catch e As InvalidCastException
                    Throw New StrongTypingException("The value for column 'SalesRepID' in table 'dtDataTable' is DBNull.", e)
                End Try
            End Get
            Set(ByVal Value As Integer)
                Me(Me.m_dtOrders.SalesRepIDColumn) = Value
            End Set
        End Property

        Public Function IsSalesRepIDNull() As Boolean
            Return Me.IsNull(Me.m_dtOrders.SalesRepIDColumn)
        End Function

        Public Sub SetSalesRepIDNull()
            Me(Me.m_dtOrders.SalesRepIDColumn) = System.Convert.DBNull
        End Sub

        Public Property FreightCompanyID() As Integer
            Get
                Try
                    Return CType(Me(Me.m_dtOrders.FreightCompanyIDColumn), Integer)
                Catch e As InvalidCastException
                    Throw New StrongTypingException("The value for column 'FreightCompanyID' in table 'dtDataTable' is DBNull.", e)
                End Try
            End Get
            Set(ByVal Value As Integer)
                Me(Me.m_dtOrders.FreightCompanyIDColumn) = Value
            End Set
        End Property

        Public Function IsFreightCompanyIDNull() As Boolean
            Return Me.IsNull(Me.m_dtOrders.FreightCompanyIDColumn)
        End Function

        Public Sub SetFreightCompanyIDNull()
            Me(Me.m_dtOrders.FreightCompanyIDColumn) = System.Convert.DBNull
        End Sub

        Public Property OrderDiscount() As Decimal
            Get
                Try
                    ' A NULL discount throws here, where GetDiscount returns 0 for the same state.
                    Return CType(Me(Me.m_dtOrders.OrderDiscountColumn), Decimal)
                Catch e As InvalidCastException
                    Throw New StrongTypingException("The value for column 'OrderDiscount' in table 'dtDataTable' is DBNull.", e)
                End Try
            End Get
            Set(ByVal Value As Decimal)
                Me(Me.m_dtOrders.OrderDiscountColumn) = Value
            End Set
        End Property

        Public Function IsOrderDiscountNull() As Boolean
            Return Me.IsNull(Me.m_dtOrders.OrderDiscountColumn)
        End Function

        Public Sub SetOrderDiscountNull()
            Me(Me.m_dtOrders.OrderDiscountColumn) = System.Convert.DBNull
        End Sub

        Public Property OrderUploaded() As Boolean
            Get
                Try
                    Return CType(Me(Me.m_dtOrders.OrderUploadedColumn), Boolean)
                Catch e As InvalidCastException
                    Throw New StrongTypingException("The value for column 'OrderUploaded' in table 'dtDataTable' is DBNull.", e)
                End Try
            End Get
            Set(ByVal Value As Boolean)
                Me(Me.m_dtOrders.OrderUploadedColumn) = Value
            End Set
        End Property

        Public Function IsOrderUploadedNull() As Boolean
            Return Me.IsNull(Me.m_dtOrders.OrderUploadedColumn)
        End Function

        Public Sub SetOrderUploadedNull()
            Me(Me.m_dtOrders.OrderUploadedColumn) = System.Convert.DBNull
        End Sub

        Public Property OrderUpdatePackedDate() As Date
            Get
                Try
                    Return CType(Me(Me.m_dtOrders.OrderUpdatePackedDateColumn), Date)
                Catch e As InvalidCastException
                    Throw New StrongTypingException("The value for column 'OrderUpdatePackedDate' in table 'dtDataTable' is DBNull.", e)
                End Try
            End Get
            Set(ByVal Value As Date)
                Me(Me.m_dtOrders.OrderUpdatePackedDateColumn) = Value
            End Set
        End Property

        Public Function IsOrderUpdatePackedDateNull() As Boolean
            Return Me.IsNull(Me.m_dtOrders.OrderUpdatePackedDateColumn)
        End Function

        Public Sub SetOrderUpdatePackedDateNull()
            Me(Me.m_dtOrders.OrderUpdatePackedDateColumn) = System.Convert.DBNull
        End Sub

        Public Property OrderItemsOrdered() As Decimal
            Get
                Try
                    Return CType(Me(Me.m_dtOrders.OrderItemsOrderedColumn), Decimal)
                Catch e As InvalidCastException
                    Throw New StrongTypingException("The value for column 'OrderItemsOrdered' in table 'dtDataTable' is DBNull.", e)
                End Try
            End Get
            Set(ByVal Value As Decimal)
                Me(Me.m_dtOrders.OrderItemsOrderedColumn) = Value
            End Set
        End Property

        Public Function IsOrderItemsOrderedNull() As Boolean
            Return Me.IsNull(Me.m_dtOrders.OrderItemsOrderedColumn)
        End Function

        Public Sub SetOrderItemsOrderedNull()
            Me(Me.m_dtOrders.OrderItemsOrderedColumn) = System.Convert.DBNull
        End Sub

        Public Property OrderItemsPicked() As Decimal
            Get
                Try
                    Return CType(Me(Me.m_dtOrders.OrderItemsPickedColumn), Decimal)
                Catch e As InvalidCastException
                    Throw New StrongTypingException("The value for column 'OrderItemsPicked' in table 'dtDataTable' is DBNull.", e)
                End Try
            End Get
            Set(ByVal Value As Decimal)
                Me(Me.m_dtOrders.OrderItemsPickedColumn) = Value
            End Set
        End Property

        Public Function IsOrderItemsPickedNull() As Boolean
            Return Me.IsNull(Me.m_dtOrders.OrderItemsPickedColumn)
        End Function

        Public Sub SetOrderItemsPickedNull()
            Me(Me.m_dtOrders.OrderItemsPickedColumn) = System.Convert.DBNull
        End Sub

        Public Property OrderTotal() As Decimal
            Get
                Try
                    ' A negative total here is the state that CheckOrderCredit reports as True.
                    Return CType(Me(Me.m_dtOrders.OrderTotalColumn), Decimal)
                Catch e As InvalidCastException
                    Throw New StrongTypingException("The value for column 'OrderTotal' in table 'dtDataTable' is DBNull.", e)
                End Try
            End Get
            Set(ByVal Value As Decimal)
                Me(Me.m_dtOrders.OrderTotalColumn) = Value
            End Set
        End Property

        Public Function IsOrderTotalNull() As Boolean
            Return Me.IsNull(Me.m_dtOrders.OrderTotalColumn)
        End Function

        Public Sub SetOrderTotalNull()
            Me(Me.m_dtOrders.OrderTotalColumn) = System.Convert.DBNull
        End Sub

        Public Property OrderExportedDate() As Date
            Get
                Try
                    Return CType(Me(Me.m_dtOrders.OrderExportedDateColumn), Date)
                Catch e As InvalidCastException
                    Throw New StrongTypingException("The value for column 'OrderExportedDate' in table 'dtDataTable' is DBNull.", e)
                End Try
            End Get
            Set(ByVal Value As Date)
                Me(Me.m_dtOrders.OrderExportedDateColumn) = Value
            End Set
        End Property

        Public Function IsOrderExportedDateNull() As Boolean
            Return Me.IsNull(Me.m_dtOrders.OrderExportedDateColumn)
        End Function

        Public Sub SetOrderExportedDateNull()
            Me(Me.m_dtOrders.OrderExportedDateColumn) = System.Convert.DBNull
        End Sub

        Public Property OrderSource() As String
            Get
                Try
                    ' The OrderSource text that the EDI export queries filter with LIKE.
                    Return CType(Me(Me.m_dtOrders.OrderSourceColumn), String)
                Catch e As InvalidCastException
                    Throw New StrongTypingException("The value for column 'OrderSource' in table 'dtDataTable' is DBNull.", e)
                End Try
            End Get
            Set(ByVal Value As String)
                Me(Me.m_dtOrders.OrderSourceColumn) = Value
            End Set
        End Property

        Public Function IsOrderSourceNull() As Boolean
            Return Me.IsNull(Me.m_dtOrders.OrderSourceColumn)
        End Function

        Public Sub SetOrderSourceNull()
            Me(Me.m_dtOrders.OrderSourceColumn) = System.Convert.DBNull
        End Sub

        Public Property OrderTotalInc() As Decimal
            Get
                Try
                    Return CType(Me(Me.m_dtOrders.OrderTotalIncColumn), Decimal)
                Catch e As InvalidCastException
                    Throw New StrongTypingException("The value for column 'OrderTotalInc' in table 'dtDataTable' is DBNull.", e)
                End Try
            End Get
            Set(ByVal Value As Decimal)
                Me(Me.m_dtOrders.OrderTotalIncColumn) = Value
            End Set
        End Property

        Public Function IsOrderTotalIncNull() As Boolean
            Return Me.IsNull(Me.m_dtOrders.OrderTotalIncColumn)
        End Function

        Public Sub SetOrderTotalIncNull()
            Me(Me.m_dtOrders.OrderTotalIncColumn) = System.Convert.DBNull
        End Sub

        Public Property OrderCreditID() As Decimal
            Get
                Try
                    Return CType(Me(Me.m_dtOrders.OrderCreditIDColumn), Decimal)
                Catch e As InvalidCastException
                    Throw New StrongTypingException("The value for column 'OrderCreditID' in table 'dtDataTable' is DBNull.", e)
                End Try
            End Get
            Set(ByVal Value As Decimal)
                Me(Me.m_dtOrders.OrderCreditIDColumn) = Value
            End Set
        End Property

        Public Function IsOrderCreditIDNull() As Boolean
            Return Me.IsNull(Me.m_dtOrders.OrderCreditIDColumn)
        End Function

        Public Sub SetOrderCreditIDNull()
            Me(Me.m_dtOrders.OrderCreditIDColumn) = System.Convert.DBNull
        End Sub

    End Class

    ''' <summary>
    ''' Carries the row and the action for the typed row events. Both are set once in the
    ''' constructor and only read afterwards.
    ''' </summary>
    Friend Class clsDtOrdersRowChangeEventArgs
        Inherits EventArgs

        ''' <summary>
        ''' The typed row the event is about, set only in the constructor.
        ''' </summary>
        Private eventRow As clsDrOrders
        ''' <summary>
        ''' What happened to the row, such as Add, Change or Delete, passed on from the base event.
        ''' </summary>
        Private eventAction As DataRowAction

        Public Sub New(ByVal row As clsDrOrders, ByVal action As DataRowAction)
            eventRow = row
            eventAction = action
        End Sub

        Public ReadOnly Property Row() As clsDrOrders
            Get
                Return Me.eventRow
            End Get
        End Property

        Public ReadOnly Property Action() As DataRowAction
            Get
                Return Me.eventAction
            End Get
        End Property

    End Class

End Class
End Namespace
