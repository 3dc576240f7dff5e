' Reads and writes rows of the OrdersDetails table, where each row is one product line of an order
' keyed by OrderID and ProductID, plus one price lookup that combines other pricing sources. Every
' member is a stateless shared method that builds its SQL with named parameters and hands the
' text, the caller's connection and either the caller's transaction or Nothing to
' SqlCommandFactory.Create. Reads come back as a DataTable, DataSet, count or ByRef outputs, and
' writes insert, overwrite, increment or delete lines matched on the order and product pair. Most
' methods use a connection the caller already holds, while DeleteZeroOrderedQty opens and closes
' its own from a connection string. Failures are handled in one of three ways: some methods log
' and return a default, the insert, update and delete methods wrap the error in an
' ApplicationException, and the rest let it propagate.
Imports System.Data.SqlClient
Imports Valtatia.Logging

Namespace SMSWinForm
''' <summary>
''' Methods that take no SqlTransaction pass Nothing to the factory, and SqlClient refuses to run
''' such a command on a connection with a pending local transaction. Inside a transaction, call the
''' overloads that accept one: CheckOrderLineExisting, Update, AddMoreOrderQty and Insert.
''' </summary>
Public Class clsSMSOrdersDetails

#Region "Methods"

  ''' <summary>
  ''' Returns every column of every line of one order, sorted by OrderDetailsID, in a DataTable
  ''' named "Orders". An order with no lines gives an empty table with the columns still filled in,
  ''' not Nothing.
  ''' </summary>
  Friend Shared Function GetOrderDetails(ByVal sqlConn As SqlConnection, ByVal intOrderID As Integer) As DataTable
    Using sqlComm As SqlCommand = SqlCommandFactory.Create("SELECT * " & _
                                        " FROM OrdersDetails " & _
                                        " WHERE OrderID=@OrderID ORDER BY OrderDetailsID", sqlConn, Nothing)
      ' AddWithValue infers the SQL type from the argument, so an Integer argument is sent as an
      ' int parameter.
      sqlComm.Parameters.AddWithValue("@OrderID", intOrderID)

      Using sqlAdap As New SqlDataAdapter(sqlComm)
        Dim dtbOrders As New DataTable("Orders")
        ' A data adapter opens a closed connection for the duration of Fill and closes it again,
        ' so this method works whether or not the caller has opened sqlConn.
        sqlAdap.Fill(dtbOrders)
        ' Returning from inside both Using blocks disposes the adapter and command, but the rows
        ' have already been copied into dtbOrders, so the table stays usable.
        Return dtbOrders
      End Using
    End Using
  End Function

  ''' <summary>
  ''' Tallies several orders at once, one result row per active product with summed
  ''' OrderItemQuantity and OrderItemWeight. OrderItemType and ItemQuantity are taken from the
  ''' product's line in the highest OrderID of the set. lstOrderIDs must be non-null and hold at
  ''' least one ID, because every IN list is built only from it. lstExcludePLUCodes may be Nothing
  ''' or empty, and then no PLU filter is added.
  ''' </summary>
  Friend Shared Function GetOrderDetailsTallyTable(ByVal sqlConn As SqlConnection, ByVal lstOrderIDs As List(Of String), ByVal lstExcludePLUCodes As List(Of String)) As DataTable
    Dim lstOrderIDParams As New List(Of String)
    For intIndex As Integer = 0 To lstOrderIDs.Count - 1
      ' Builds one placeholder per order. For example, three IDs give @OrderID0, @OrderID1 and
      ' @OrderID2, which are joined below into "@OrderID0,@OrderID1,@OrderID2".
      lstOrderIDParams.Add("@OrderID" & intIndex)
    Next
    Dim lstExcludeParams As New List(Of String)
    ' Exclusion placeholders are only made when a list is given, so lstExcludeParams stays empty
    ' for Nothing and the binding loop further down never indexes into a null list.
    If lstExcludePLUCodes IsNot Nothing Then
      For intIndex As Integer = 0 To lstExcludePLUCodes.Count - 1
        lstExcludeParams.Add("@ExcludePLUCode" & intIndex)
      Next
    End If
    ' The same joined placeholder text is pasted into three IN clauses: both correlated subqueries
    ' and the main WHERE. SQL Server allows a named parameter to be referenced several times, so
    ' each value is bound only once.
    Dim strOrderIDParams As String = String.Join(",", lstOrderIDParams)

    ' Each subquery orders the product's rows among the chosen orders by OrderID descending and
    ' keeps the first one. If one order holds two lines for the same product, which of the two is
    ' taken is not fixed. The Product join drops lines whose product is inactive.
    ' ProductDescription is in the GROUP BY only so the final ORDER BY may sort on it.
    Using sqlComm As SqlCommand = SqlCommandFactory.Create(
        "SELECT OrdersDetails.ProductID, " &
        "SUM(OrdersDetails.OrderItemQuantity) AS TotalQuantity, " &
        "SUM(OrdersDetails.OrderItemWeight) AS TotalWeight " &
        " ,(SELECT TOP 1 odLatest.OrderItemType " &
              "       FROM OrdersDetails odLatest " &
              "       WHERE odLatest.ProductID = OrdersDetails.ProductID " &
              "       AND odLatest.OrderID IN (" & strOrderIDParams & ") " &
              "       ORDER BY odLatest.OrderID DESC) AS OrderItemType " &
        " ,(SELECT TOP 1 odLatestQty.ItemQuantity " &
              "       FROM OrdersDetails odLatestQty " &
              "       WHERE odLatestQty.ProductID = OrdersDetails.ProductID " &
              "       AND odLatestQty.OrderID IN (" & strOrderIDParams & ") " &
              "       ORDER BY odLatestQty.OrderID DESC) AS LatestItemQuantity " &
        " FROM OrdersDetails " &
        " INNER JOIN [Product] ON OrdersDetails.ProductID = [Product].ProductID " &
        " WHERE OrdersDetails.OrderID IN (" & strOrderIDParams & ") AND [Product].ProductInactive = 0" &
        If(lstExcludePLUCodes IsNot Nothing AndAlso lstExcludePLUCodes.Count > 0,
            " AND [Product].ProductPLUCode NOT IN (" & String.Join(",", lstExcludeParams) & ")", "") &
        " GROUP BY OrdersDetails.ProductID, [Product].ProductDescription" &
        " ORDER BY [Product].ProductDescription", sqlConn, Nothing)

      ' lstOrderIDParams was built with one entry per element of lstOrderIDs, so the two lists
      ' line up index by index. The IDs are bound as strings, and the server converts them when
      ' comparing against OrderID.
      For intIndex As Integer = 0 To lstOrderIDParams.Count - 1
        sqlComm.Parameters.AddWithValue(lstOrderIDParams(intIndex), lstOrderIDs(intIndex))
      Next
      ' A Nothing entry in the exclusion list is bound as an empty string, because a parameter
      ' whose value is Nothing would not be sent at all.
      For intIndex As Integer = 0 To lstExcludeParams.Count - 1
        sqlComm.Parameters.AddWithValue(lstExcludeParams(intIndex), If(lstExcludePLUCodes(intIndex), String.Empty))
      Next

      Dim sqlAda As New SqlClient.SqlDataAdapter(sqlComm)
      Dim dtbOrdersDetailsTally As New DataTable("OrdersDetails")

      ' With no matching lines, or with every product inactive or excluded, the table still comes
      ' back with its five columns and no rows.
      sqlAda.Fill(dtbOrdersDetailsTally)

      Return dtbOrdersDetailsTally
    End Using
  End Function

  ''' <summary>
  ''' Reads the best-before range and batch number of one order line into the ByRef arguments. An
  ''' argument is left as the caller passed it when its column is NULL or no row matches. For a
  ''' single row, the result is True only when both the min and max dates are present. With several
  ''' rows, later rows overwrite the outputs. For example, if row one has both dates and row two has
  ''' no max date, the result ends False while dtBBDMax still holds row one's value.
  ''' </summary>
  Friend Shared Function GetAdditionalInfo(ByVal SQLConnection As SqlConnection, ByVal lngOrderID As Long, ByVal lngProductID As Long, ByRef dtBBDMin As Date, ByRef dtBBDMax As Date, ByRef strBatchNo As String) As Boolean
    Dim blnReturn As Boolean = False
    Try
      Dim sqlComm As SqlCommand = SqlCommandFactory.Create("SELECT OrdersDetailMinBBD, OrdersDetailMaxBBD, OrdersDetailBatchNo " &
                                                           "FROM OrdersDetails " &
                                                           "WHERE (OrderID = @OrderID) And (ProductID = @ProductID)", SQLConnection, Nothing)
      sqlComm.Parameters.AddWithValue("@OrderID", lngOrderID)
      sqlComm.Parameters.AddWithValue("@ProductID", lngProductID)
      ' ExecuteReader needs an open connection, and it ties that connection up until the reader is
      ' closed, which is why Close follows the loop.
      Dim sqlDr As SqlDataReader = sqlComm.ExecuteReader

      While sqlDr.Read
        ' Setting True here and clearing it only on a missing max date means a row that has a max
        ' date but no min date keeps whatever an earlier row decided.
        If sqlDr("OrdersDetailMinBBD") IsNot DBNull.Value Then
          dtBBDMin = CType(sqlDr("OrdersDetailMinBBD"), Date)
          blnReturn = True
        End If
        If sqlDr("OrdersDetailMaxBBD") IsNot DBNull.Value Then
          dtBBDMax = CType(sqlDr("OrdersDetailMaxBBD"), Date)
        Else
          blnReturn = False
        End If
        If sqlDr("OrdersDetailBatchNo") IsNot DBNull.Value Then
          strBatchNo = CStr(sqlDr("OrdersDetailBatchNo"))
        End If
      End While
      sqlDr.Close()
    Catch ex As Exception
      ' Any error is only logged. The caller then gets whatever blnReturn held at that moment, and
      ' the outputs may be partly filled.
      Log.LogError(ex.ToString)
    End Try
    Return blnReturn
  End Function

  ''' <summary>
  ''' Returns a DataSet holding one table, "OrdersDetails", with the carton count of every line of
  ''' the order. An order without lines gives an empty table.
  ''' </summary>
  Friend Shared Function GetDataSetCartonCount(ByVal SQLConnection As SqlConnection, ByVal lngOrderID As Long) As DataSet
    Using sqlComm As SqlCommand = SqlCommandFactory.Create("SELECT OrderID, ProductID, OrdersDetailCartonCount FROM OrdersDetails WHERE (OrderID = @OrderID)", SQLConnection, Nothing)
      sqlComm.Parameters.AddWithValue("@OrderID", lngOrderID)
      Dim sqlAdp As New SqlClient.SqlDataAdapter(sqlComm)
      Dim dtsOrdersDetails As New System.Data.DataSet()
      sqlAdp.Fill(dtsOrdersDetails, "OrdersDetails")
      Return dtsOrdersDetails
    End Using
  End Function

  ''' <summary>
  ''' Counts the lines for one order and product pair. Because COUNT without GROUP BY always yields
  ''' one row, ExecuteScalar returns 0 rather than Nothing when the pair is absent. A result above 1
  ''' means duplicate lines, and Update, AddMoreOrderQty and DeleteOrderDetail would all act on
  ''' every one of them, since they match on the same two columns.
  ''' </summary>
  Friend Shared Function CheckOrderLineExisting(ByVal sqlConn As SqlConnection, ByVal lngOrderID As Long, ByVal intProductID As Integer) As Integer
    Dim intReturn As Integer = 0
    Using sqlComm As SqlCommand = SqlCommandFactory.Create("SELECT Count(ProductID) FROM OrdersDetails WHERE (OrderID = @OrderID) And (ProductID = @ProductID) ", sqlConn, Nothing)
      With sqlComm
        .Parameters.AddWithValue("@OrderID", lngOrderID)
        .Parameters.AddWithValue("@ProductID", intProductID)
        intReturn = clsGeneralMethods.ParseInteger(sqlComm.ExecuteScalar(), -1)
      End With
    End Using
    Return intReturn
  End Function

  ''' <summary>
  ''' Same count as the overload above, run inside stTransaction. This lets it see uncommitted
  ''' inserts made earlier in that transaction and lets it run while the transaction is pending.
  ''' </summary>
  Friend Shared Function CheckOrderLineExisting(ByVal sqlConn As SqlConnection, ByVal stTransaction As SqlTransaction, ByVal lngOrderID As Long, ByVal intProductID As Integer) As Integer
    Dim intReturn As Integer = 0
    Using sqlComm As SqlCommand = SqlCommandFactory.Create("SELECT Count(ProductID) FROM OrdersDetails WHERE (OrderID = @OrderID) And (ProductID = @ProductID) ", sqlConn, stTransaction)
      With sqlComm
        .Parameters.AddWithValue("@OrderID", lngOrderID)
        .Parameters.AddWithValue("@ProductID", intProductID)
        intReturn = clsGeneralMethods.ParseInteger(sqlComm.ExecuteScalar(), -1)
      End With
    End Using
    Return intReturn
  End Function

  ''' <summary>
  ''' Opens its own connection and deletes zero-quantity lines across every order, not just one,
  ''' returning the number of rows removed. Rows whose ItemQuantity is NULL are kept, because NULL =
  ''' 0 is not true in SQL. On any error the failure is logged and the result is the Integer default
  ''' of 0, so 0 can mean either nothing to delete or a failure.
  ''' </summary>
  Friend Shared Function DeleteZeroOrderedQty(ByVal strConnectionString_SMS As String) As Integer
    Dim intReturn As Integer
    Try
      Using sqlConn As New SqlConnection(strConnectionString_SMS)
        sqlConn.Open()
        Using sqlComm As SqlCommand = SqlCommandFactory.Create("DELETE FROM OrdersDetails WHERE (ItemQuantity = 0)", sqlConn, Nothing)
          intReturn = sqlComm.ExecuteNonQuery()
        End Using
        sqlConn.Close()
      End Using
    Catch ex As Exception
      Log.LogError(ex.ToString)
    End Try
    Return intReturn
  End Function

  ''' <summary>
  ''' Turns only NULL OrderItemReady values of one order into False and leaves lines already True or
  ''' False alone. It returns the number of lines changed, so a second call on the same order
  ''' returns 0.
  ''' </summary>
  Friend Shared Function SetItemReadyStatusNullToFalse(ByVal sqlConn As SqlConnection, ByVal lngOrderID As Long) As Integer
    Dim intReturn As Integer
    Using sqlComm As SqlCommand = SqlCommandFactory.Create("UPDATE OrdersDetails SET OrderItemReady = @OrderItemReady WHERE (OrderID = @OrderID) AND (OrderItemReady IS NULL)", sqlConn, Nothing)
      sqlComm.Parameters.AddWithValue("@OrderID", lngOrderID)
      sqlComm.Parameters.AddWithValue("@OrderItemReady", False)
      intReturn = sqlComm.ExecuteNonQuery()
    End Using
    Return intReturn
  End Function

  ''' <summary>
  ''' Updates record in table "OrdersDetails"
  ''' </summary>
  ''' <param name="scConnection"></param>
  ''' <param name="intOrderID"></param>
  ''' <param name="intProductID"></param>
  ''' <param name="strOrderItemType"></param>
  ''' <param name="decItemUnitPrice"></param>
  ''' <param name="decItemQuantity"></param>
  ''' <param name="decOrderItemWeight"></param>
  ''' <param name="blnProductPick"></param>
  ''' <param name="strPriceChangeReason"></param>
  ''' <param name="blnOrderItemWeightBased"></param>
  ''' <param name="blnInPickingList"></param>
  ''' <param name="strOrderItemNote"></param>
  ''' <remarks>
  ''' </remarks>
  Friend Shared Sub Update(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction, _
                           ByVal intOrderID As Integer, _
                           ByVal intProductID As Integer, _
                           ByVal strOrderItemType As String, _
                           ByVal decItemUnitPrice As Decimal, _
                           ByVal decItemQuantity As Decimal, _
                           ByVal decOrderItemWeight As Decimal, _
                           ByVal blnProductPick As Boolean, _
                           ByVal strPriceChangeReason As String, _
                           ByVal blnOrderItemWeightBased As Boolean, _
                           ByVal blnInPickingList As Boolean, _
                           ByVal strOrderItemNote As String, _
                           ByVal decOrderItemQuantity As Nullable(Of Decimal), _
                           ByVal intOrderDetailsID As Nullable(Of Integer), _
                           ByVal strOrderItemPickInfo As String, _
                           ByVal strOrderItemStatusCode As String, _
                           ByVal blnOrderItemReady As Nullable(Of Boolean), _
                           ByVal decOrderItemCost As Nullable(Of Decimal))

    ' Overwrites every listed column of each line matching OrderID and ProductID, OrderDetailsID
    ' included. A nullable argument left as Nothing writes NULL instead of keeping the stored
    ' value, so changing only some columns needs the ParamArray overload. strOrderItemType,
    ' strPriceChangeReason and strOrderItemNote are bound as given, so they must not be Nothing;
    ' an empty string stores as empty. No row matching the pair is not an error: nothing changes.
    Try
      Using sqlComm As SqlCommand = SqlCommandFactory.Create("UPDATE " & _
                                                             "[OrdersDetails] " & _
                                                             "SET " & _
                                                               "[OrderItemType] = @OrderItemType, " & _
                                                               "[ItemUnitPrice] = @ItemUnitPrice, " & _
                                                               "[ItemQuantity] = @ItemQuantity, " & _
                                                               "[OrderItemWeight] = @OrderItemWeight, " & _
                                                               "[ProductPick] = @ProductPick, " & _
                                                               "[PriceChangeReason] = @PriceChangeReason, " & _
                                                               "[OrderItemWeightBased] = @OrderItemWeightBased, " & _
                                                               "[InPickingList] = @InPickingList, " & _
                                                               "[OrderItemNote] = @OrderItemNote, " & _
                                                               "[OrderItemQuantity] = @OrderItemQuantity, " & _
                                                               "[OrderDetailsID] = @OrderDetailsID, " & _
                                                               "[OrderItemPickInfo] = @OrderItemPickInfo, " & _
                                                               "[OrderItemStatusCode] = @OrderItemStatusCode, " & _
                                                               "[OrderItemReady] = @OrderItemReady, " & _
                                                               "[OrderItemCost] = @OrderItemCost " & _
                                                             "WHERE " & _
                                                               "[OrderID] = @OrderID AND " & _
                                                               "[ProductID] = @ProductID", scConnection, stTransaction)
        '---define the type of values being passed to sqlComm in the following------
        sqlComm.Parameters.Add("@OrderID", SqlDbType.Int).Value = intOrderID
        sqlComm.Parameters.Add("@ProductID", SqlDbType.Int).Value = intProductID
        sqlComm.Parameters.Add("@OrderItemType", SqlDbType.NVarChar).Value = strOrderItemType
        ' Quantity and weight go in as SqlDbType.Money, which keeps four decimal places, so finer
        ' fractions are not stored.
        sqlComm.Parameters.Add("@ItemUnitPrice", SqlDbType.Money).Value = decItemUnitPrice
        sqlComm.Parameters.Add("@ItemQuantity", SqlDbType.Money).Value = decItemQuantity
        sqlComm.Parameters.Add("@OrderItemWeight", SqlDbType.Money).Value = decOrderItemWeight
        sqlComm.Parameters.Add("@ProductPick", SqlDbType.Bit).Value = blnProductPick
        sqlComm.Parameters.Add("@PriceChangeReason", SqlDbType.NVarChar).Value = strPriceChangeReason
        sqlComm.Parameters.Add("@OrderItemWeightBased", SqlDbType.Bit).Value = blnOrderItemWeightBased
        sqlComm.Parameters.Add("@InPickingList", SqlDbType.Bit).Value = blnInPickingList
        sqlComm.Parameters.Add("@OrderItemNote", SqlDbType.NVarChar).Value = strOrderItemNote
        ' Each nullable value is turned into DBNull.Value when it is Nothing, because a
        ' SqlParameter whose Value is Nothing is treated as not supplied and the statement would
        ' fail.
        If decOrderItemQuantity Is Nothing Then sqlComm.Parameters.Add("@OrderItemQuantity", SqlDbType.Money).Value = DBNull.Value Else sqlComm.Parameters.Add("@OrderItemQuantity", SqlDbType.Money).Value = decOrderItemQuantity
        If intOrderDetailsID Is Nothing Then sqlComm.Parameters.Add("@OrderDetailsID", SqlDbType.Int).Value = DBNull.Value Else sqlComm.Parameters.Add("@OrderDetailsID", SqlDbType.Int).Value = intOrderDetailsID
        If strOrderItemPickInfo Is Nothing Then sqlComm.Parameters.Add("@OrderItemPickInfo", SqlDbType.NVarChar).Value = DBNull.Value Else sqlComm.Parameters.Add("@OrderItemPickInfo", SqlDbType.NVarChar).Value = strOrderItemPickInfo
        If strOrderItemStatusCode Is Nothing Then sqlComm.Parameters.Add("@OrderItemStatusCode", SqlDbType.NVarChar).Value = DBNull.Value Else sqlComm.Parameters.Add("@OrderItemStatusCode", SqlDbType.NVarChar).Value = strOrderItemStatusCode
        If blnOrderItemReady Is Nothing Then sqlComm.Parameters.Add("@OrderItemReady", SqlDbType.Bit).Value = DBNull.Value Else sqlComm.Parameters.Add("@OrderItemReady", SqlDbType.Bit).Value = blnOrderItemReady
        If decOrderItemCost Is Nothing Then sqlComm.Parameters.Add("@OrderItemCost", SqlDbType.Decimal).Value = DBNull.Value Else sqlComm.Parameters.Add("@OrderItemCost", SqlDbType.Decimal).Value = decOrderItemCost

        '---execute command---
        sqlComm.ExecuteNonQuery()
      End Using
    Catch ex As Exception
      ' Every failure, including a bad parameter, comes out as an ApplicationException whose
      ' message starts with the method name. The original exception is kept as InnerException for
      ' the log.
      Throw New ApplicationException("clsSMSOrdersDetails.Update: Error updating record in table ""OrdersDetails"": " & ex.Message, ex)
    End Try

  End Sub


  ''' <summary>
  ''' Updates record in table "OrdersDetails" with variable field/values
  ''' </summary>
  ''' <param name="scConnection"></param>
  ''' <param name="intOrderID"></param>
  ''' <param name="intProductID"></param>
  ''' <param name="aspParams">
  ''' Use like this:
  ''' OrdersDetails.Update(Connection, 1, 1, _
  ''' New SqlParameter("@ProductQty", SqlDbType.Int) With {.Value = Integer}, _
  ''' New SqlParameter("@ProductPrice", SqlDbType.Decimal) With {.Value = Decimal})
  ''' </param>
  ''' <remarks>
  ''' </remarks>
  Friend Shared Sub Update(ByVal scConnection As SqlConnection,
                           ByVal intOrderID As Integer,
                           ByVal intProductID As Integer,
                           ByVal ParamArray aspParams() As SqlParameter)
    ' Builds the SET list from the callers' parameter names, so each name must be "@" followed by
    ' an existing OrdersDetails column. At least one parameter is needed, otherwise the statement
    ' reads "SET  WHERE" and the server rejects it. The names @OrderID and @ProductID are taken by
    ' the WHERE clause.
    Dim lstUpdateFields As New List(Of String)

    Try
      '---Generate parameterized parts of update statement and check parameters---
      For Each sqlParam As SqlParameter In aspParams
        ' This check throws inside the Try, so the caller receives it wrapped by the Catch below,
        ' with the method-name prefix added.
        If Not sqlParam.ParameterName.StartsWith("@") Then
          Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & sqlParam.ParameterName)
        End If

        ' TrimStart strips every leading "@", so "@ItemQuantity" yields "[ItemQuantity] =
        ' @ItemQuantity". The brackets let the column name be used as written.
        lstUpdateFields.Add("[" & sqlParam.ParameterName.TrimStart("@"c) & "] = " & sqlParam.ParameterName)
      Next sqlParam

      ' For two parameters, @ItemQuantity and @OrderItemNote, the text becomes "UPDATE
      ' [OrdersDetails] SET [ItemQuantity] = @ItemQuantity, [OrderItemNote] = @OrderItemNote WHERE
      ' [OrderID] = @OrderID AND [ProductID] = @ProductID".
      Using sqlComm As SqlCommand = SqlCommandFactory.Create("UPDATE [OrdersDetails] SET " & String.Join(", ", lstUpdateFields.ToArray()) & " WHERE [OrderID] = @OrderID AND [ProductID] = @ProductID", scConnection, Nothing)
        '---define the type of values being passed to sqlComm in the following------
        sqlComm.Parameters.Add("@OrderID", SqlDbType.Int).Value = intOrderID
        ' After the two keys, the caller's parameter objects are attached as they are. A
        ' SqlParameter can belong to only one parameter collection, so the same instances cannot
        ' be passed to a second call; build new ones each time.
        sqlComm.Parameters.Add("@ProductID", SqlDbType.Int).Value = intProductID

        '---add the custom parameters that were passed in---
        sqlComm.Parameters.AddRange(aspParams)

        '---execute command---
        sqlComm.ExecuteNonQuery()
      End Using
    Catch ex As Exception
      Throw New ApplicationException("clsSMSOrdersDetails.Update: Error updating record in table ""OrdersDetails"": " & ex.Message, ex)
    End Try
  End Sub

  ''' <summary>
  ''' Updates record in table "OrdersDetails" with variable field/values
  ''' </summary>
  ''' <param name="scConnection"></param>
  ''' <param name="intOrderID"></param>
  ''' <param name="intProductID"></param>
  ''' <param name="aspParams">
  ''' Use like this:
  ''' OrdersDetails.Update(Connection, Transaction, 1, 1, _
  ''' New SqlParameter("@ProductQty", SqlDbType.Int) With {.Value = Integer}, _
  ''' New SqlParameter("@ProductPrice", SqlDbType.Decimal) With {.Value = Decimal})
  ''' </param>
  ''' <remarks>
  ''' </remarks>
  Friend Shared Sub Update(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction,
                           ByVal intOrderID As Integer,
                           ByVal intProductID As Integer,
                           ByVal ParamArray aspParams() As SqlParameter)
    ' Same partial update as the overload above, but run inside stTransaction so it commits or
    ' rolls back with the caller's other statements.
    Dim lstUpdateFields As New List(Of String)

    Try
      '---Generate parameterized parts of update statement and check parameters---
      For Each sqlParam As SqlParameter In aspParams
        ' Names are checked before any SQL is built, so one bad parameter stops the whole update
        ' and nothing is sent to the server.
        If Not sqlParam.ParameterName.StartsWith("@") Then
          Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & sqlParam.ParameterName)
        End If

        lstUpdateFields.Add("[" & sqlParam.ParameterName.TrimStart("@"c) & "] = " & sqlParam.ParameterName)
      Next sqlParam

      ' Only the transaction argument differs from the non-transaction overload; the SET list is
      ' built the same way.
      Using sqlComm As SqlCommand = SqlCommandFactory.Create("UPDATE [OrdersDetails] SET " & String.Join(", ", lstUpdateFields.ToArray()) & " WHERE [OrderID] = @OrderID AND [ProductID] = @ProductID", scConnection, stTransaction)
        '---define the type of values being passed to sqlComm in the following------
        sqlComm.Parameters.Add("@OrderID", SqlDbType.Int).Value = intOrderID
        sqlComm.Parameters.Add("@ProductID", SqlDbType.Int).Value = intProductID

        '---add the custom parameters that were passed in---
        sqlComm.Parameters.AddRange(aspParams)

        '---execute command---
        sqlComm.ExecuteNonQuery()
      End Using
    Catch ex As Exception
      Throw New ApplicationException("clsSMSOrdersDetails.Update: Error updating record in table ""OrdersDetails"": " & ex.Message, ex)
    End Try
  End Sub

  ''' <summary>
  ''' Adds decAddingQty to the stored ItemQuantity of the matching line or lines. For example, 5
  ''' plus 2.5 becomes 7.5, and a negative amount reduces the quantity. If no line matches, nothing
  ''' changes and no error is raised. A NULL ItemQuantity stays NULL, because NULL plus a number is
  ''' NULL.
  ''' </summary>
  Friend Shared Sub AddMoreOrderQty(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction,
                           ByVal intOrderID As Integer,
                           ByVal intProductID As Integer,
                           ByVal decAddingQty As Decimal)
    Dim lstUpdateFields As New List(Of String)

    Try
      ' The addition happens inside the UPDATE itself, so the new value is computed from what is
      ' stored at that moment rather than from a copy read earlier by the client.
      Using sqlComm As SqlCommand = SqlCommandFactory.Create("UPDATE [OrdersDetails] SET [ItemQuantity]= [ItemQuantity] + @AddingQuantity" & " WHERE [OrderID] = @OrderID AND [ProductID] = @ProductID", scConnection, stTransaction)
        '---define the type of values being passed to sqlComm in the following------
        sqlComm.Parameters.Add("@OrderID", SqlDbType.Int).Value = intOrderID
        sqlComm.Parameters.Add("@ProductID", SqlDbType.Int).Value = intProductID
        ' The increment is sent as SqlDbType.Decimal, and the server converts the sum to
        ' ItemQuantity's own type when storing it.
        sqlComm.Parameters.Add("@AddingQuantity", SqlDbType.Decimal).Value = decAddingQty

        '---execute command---
        sqlComm.ExecuteNonQuery()
      End Using
    Catch ex As Exception
      Throw New ApplicationException("clsSMSOrdersDetails.Update: Error updating record in table ""OrdersDetails"": " & ex.Message, ex)
    End Try
  End Sub
  ''' <summary>
  ''' Deletes data from table "OrdersDetails"
  ''' </summary>
  ''' <param name="scConnection"></param>
  ''' <remarks>
  ''' </remarks>
  Friend Shared Sub DeleteOrderDetail(ByVal scConnection As SqlConnection,
                                     ByVal intOrderID As Integer)

    ' Removes every line of the order in one statement, with no transaction. An order with no
    ' lines is not an error.
    Try
      Using sqlComm As SqlCommand = SqlCommandFactory.Create("DELETE FROM " & _
                                                             "[OrdersDetails] WHERE [OrderID] = @OrderID ", scConnection, Nothing)

        sqlComm.Parameters.AddWithValue("@OrderID", intOrderID)
        '---execute command---
        sqlComm.ExecuteNonQuery()
      End Using
    Catch ex As Exception
      Throw New ApplicationException("clsSMSOrdersDetails.DeleteOrder: Error deleting data from table ""OrdersDetails"": " & ex.Message, ex)
    End Try
  End Sub
  ''' <summary>
  ''' Removes only the lines of one product within the order. Any duplicates of that pair are
  ''' removed together.
  ''' </summary>
  Friend Shared Sub DeleteOrderDetail(ByVal scConnection As SqlConnection,
                                     ByVal intOrderID As Integer, intProductID As Integer)

    Try
      Using sqlComm As SqlCommand = SqlCommandFactory.Create("DELETE FROM " & _
                                                             "[OrdersDetails] WHERE [OrderID] = @OrderID AND [ProductID] = @ProductID", scConnection, Nothing)

        sqlComm.Parameters.AddWithValue("@OrderID", intOrderID)
        sqlComm.Parameters.AddWithValue("@ProductID", intProductID)
        '---execute command---
        sqlComm.ExecuteNonQuery()
      End Using
    Catch ex As Exception
      Throw New ApplicationException("clsSMSOrdersDetails.DeleteOrder: Error deleting data from table ""OrdersDetails"": " & ex.Message, ex)
    End Try
  End Sub


  ''' <summary>
  ''' Inserts record to table "OrdersDetails"
  ''' </summary>
  ''' <param name="scConnection"></param>
  ''' <param name="intOrderID"></param>
  ''' <param name="intProductID"></param>
  ''' <param name="strOrderItemType"></param>
  ''' <param name="decItemUnitPrice"></param>
  ''' <param name="decItemQuantity"></param>
  ''' <param name="decOrderItemWeight"></param>
  ''' <param name="blnProductPick"></param>
  ''' <param name="strPriceChangeReason"></param>
  ''' <param name="blnOrderItemWeightBased"></param>
  ''' <param name="blnInPickingList"></param>
  ''' <param name="strOrderItemNote"></param>
  ''' <remarks>
  ''' </remarks>
  Friend Shared Sub InsertOrderDetail(ByVal scConnection As SqlConnection, ByVal intOrderID As Integer, ByVal intProductID As Integer, ByVal strOrderItemType As String, ByVal decItemUnitPrice As Decimal, ByVal decItemQuantity As Decimal, ByVal decOrderItemWeight As Decimal, ByVal blnProductPick As Boolean, ByVal strPriceChangeReason As String, ByVal blnOrderItemWeightBased As Boolean, ByVal blnInPickingList As Boolean, ByVal strOrderItemNote As String, Optional ByVal decOrderItemQuantity As Nullable(Of Decimal) = Nothing, Optional ByVal intOrderDetailsID As Nullable(Of Integer) = Nothing, Optional ByVal strOrderItemPickInfo As String = Nothing, Optional ByVal strOrderItemStatusCode As String = Nothing, Optional ByVal blnOrderItemReady As Nullable(Of Boolean) = Nothing, Optional ByVal decOrderItemCost As Nullable(Of Decimal) = Nothing, Optional blnOrderDetailMarkProduction As Nullable(Of Boolean) = Nothing, Optional ByVal decItemQuantityOriginal As Decimal? = Nothing, Optional strOrdersDetailEANCode As String = Nothing, Optional strOrdersDetailItemRefNo As String = Nothing, Optional strOrdersDetailItemVendorRefNo As String = Nothing, Optional strOrdersDetailUOM As String = Nothing, Optional intOrdersDetailUnitPerLayer As Integer? = Nothing, Optional intOrdersDetailLayerPerPallet As Integer? = Nothing, Optional strOrdersDetailConsumerUnit As String = Nothing)
    ' Inserts a line with the extended column set, outside any transaction, so it cannot run on a
    ' connection with a pending transaction; use Insert for that. Optional arguments left as
    ' Nothing store NULL, except OrderDetailMarkProduction, which stores False.
    Try
      Using sqlComm As SqlCommand = SqlCommandFactory.Create("INSERT INTO " & _
                                                               "[OrdersDetails] " & _
                                                               " ([OrderID], [ProductID], " & _
                                                               "[OrderItemType], [ItemUnitPrice], " & _
                                                               "[ItemQuantity], [OrderItemWeight], " & _
                                                               "[ProductPick], [PriceChangeReason], " & _
                                                               "[OrderItemWeightBased], [InPickingList], " & _
                                                               "[OrderItemNote], " & _
                                                               "[OrderItemQuantity], [OrderDetailsID], " & _
                                                               "[OrderItemPickInfo], [OrderItemStatusCode], " & _
                                                               "[OrderItemReady], [OrderItemCost], [OrderDetailMarkProduction], " &
                                                                "ItemQuantityOriginal, OrdersDetailEANCode, OrdersDetailItemRefNo, OrdersDetailItemVendorRefNo, OrdersDetailUOM, OrdersDetailUnitPerLayer, OrdersDetailLayerPerPallet, OrdersDetailConsumerUnit)" & _
                                                               " VALUES " & _
                                                               "(@OrderID, @ProductID, " & _
                                                               "@OrderItemType, @ItemUnitPrice, " & _
                                                               "@ItemQuantity, @OrderItemWeight, " & _
                                                               "@ProductPick, @PriceChangeReason, " & _
                                                               "@OrderItemWeightBased, @InPickingList, " & _
                                                               "@OrderItemNote, " & _
                                                               "@OrderItemQuantity, @OrderDetailsID, " & _
                                                               "@OrderItemPickInfo, @OrderItemStatusCode, " & _
                                                               "@OrderItemReady, @OrderItemCost, @OrderDetailMarkProduction, " &
                                                               "@ItemQuantityOriginal, @OrdersDetailEANCode, @OrdersDetailItemRefNo, @OrdersDetailItemVendorRefNo, @OrdersDetailUOM, @OrdersDetailUnitPerLayer, @OrdersDetailLayerPerPallet, @OrdersDetailConsumerUnit)",
                                                              scConnection, Nothing)

        '---define the type of values being passed to sqlComm in the following------
        sqlComm.Parameters.Add("@OrderID", SqlDbType.Int).Value = intOrderID
        sqlComm.Parameters.Add("@ProductID", SqlDbType.Int).Value = intProductID
        sqlComm.Parameters.Add("@OrderItemType", SqlDbType.NVarChar).Value = strOrderItemType
        sqlComm.Parameters.Add("@ItemUnitPrice", SqlDbType.Money).Value = decItemUnitPrice
        ' As in Update, quantity and weight are sent as Money, so only four decimal places reach
        ' the table.
        sqlComm.Parameters.Add("@ItemQuantity", SqlDbType.Money).Value = decItemQuantity
        sqlComm.Parameters.Add("@OrderItemWeight", SqlDbType.Money).Value = decOrderItemWeight
        sqlComm.Parameters.Add("@ProductPick", SqlDbType.Bit).Value = blnProductPick
        sqlComm.Parameters.Add("@PriceChangeReason", SqlDbType.NVarChar).Value = strPriceChangeReason
        sqlComm.Parameters.Add("@OrderItemWeightBased", SqlDbType.Bit).Value = blnOrderItemWeightBased
        sqlComm.Parameters.Add("@InPickingList", SqlDbType.Bit).Value = blnInPickingList
        sqlComm.Parameters.Add("@OrderItemNote", SqlDbType.NVarChar).Value = strOrderItemNote

        ' Each optional value becomes DBNull.Value when it is Nothing; a parameter holding Nothing
        ' would count as not supplied and the insert would fail.
        If decOrderItemQuantity Is Nothing Then sqlComm.Parameters.Add("@OrderItemQuantity", SqlDbType.Money).Value = DBNull.Value Else sqlComm.Parameters.Add("@OrderItemQuantity", SqlDbType.Money).Value = decOrderItemQuantity
        If intOrderDetailsID Is Nothing Then sqlComm.Parameters.Add("@OrderDetailsID", SqlDbType.Int).Value = DBNull.Value Else sqlComm.Parameters.Add("@OrderDetailsID", SqlDbType.Int).Value = intOrderDetailsID
        If strOrderItemPickInfo Is Nothing Then sqlComm.Parameters.Add("@OrderItemPickInfo", SqlDbType.NVarChar).Value = DBNull.Value Else sqlComm.Parameters.Add("@OrderItemPickInfo", SqlDbType.NVarChar).Value = strOrderItemPickInfo
        If strOrderItemStatusCode Is Nothing Then sqlComm.Parameters.Add("@OrderItemStatusCode", SqlDbType.NVarChar).Value = DBNull.Value Else sqlComm.Parameters.Add("@OrderItemStatusCode", SqlDbType.NVarChar).Value = strOrderItemStatusCode
        If blnOrderItemReady Is Nothing Then sqlComm.Parameters.Add("@OrderItemReady", SqlDbType.Bit).Value = DBNull.Value Else sqlComm.Parameters.Add("@OrderItemReady", SqlDbType.Bit).Value = blnOrderItemReady
        If decOrderItemCost Is Nothing Then sqlComm.Parameters.Add("@OrderItemCost", SqlDbType.Decimal).Value = DBNull.Value Else sqlComm.Parameters.Add("@OrderItemCost", SqlDbType.Decimal).Value = decOrderItemCost
        ' This is the one optional value with a fallback: a missing production flag is written as
        ' False, so new lines never carry NULL in OrderDetailMarkProduction.
        If blnOrderDetailMarkProduction Is Nothing Then sqlComm.Parameters.Add("@OrderDetailMarkProduction", SqlDbType.Bit).Value = False Else sqlComm.Parameters.Add("@OrderDetailMarkProduction", SqlDbType.Bit).Value = blnOrderDetailMarkProduction
        If decItemQuantityOriginal Is Nothing Then sqlComm.Parameters.Add("@ItemQuantityOriginal", SqlDbType.Decimal).Value = DBNull.Value Else sqlComm.Parameters.Add("@ItemQuantityOriginal", SqlDbType.Decimal).Value = decItemQuantityOriginal
        If strOrdersDetailEANCode Is Nothing Then sqlComm.Parameters.Add("@OrdersDetailEANCode", SqlDbType.NVarChar).Value = DBNull.Value Else sqlComm.Parameters.Add("@OrdersDetailEANCode", SqlDbType.NVarChar).Value = strOrdersDetailEANCode
        If strOrdersDetailItemRefNo Is Nothing Then sqlComm.Parameters.Add("@OrdersDetailItemRefNo", SqlDbType.NVarChar).Value = DBNull.Value Else sqlComm.Parameters.Add("@OrdersDetailItemRefNo", SqlDbType.NVarChar).Value = strOrdersDetailItemRefNo
        If strOrdersDetailItemVendorRefNo Is Nothing Then sqlComm.Parameters.Add("@OrdersDetailItemVendorRefNo", SqlDbType.NVarChar).Value = DBNull.Value Else sqlComm.Parameters.Add("@OrdersDetailItemVendorRefNo", SqlDbType.NVarChar).Value = strOrdersDetailItemVendorRefNo
        If strOrdersDetailUOM Is Nothing Then sqlComm.Parameters.Add("@OrdersDetailUOM", SqlDbType.NVarChar).Value = DBNull.Value Else sqlComm.Parameters.Add("@OrdersDetailUOM", SqlDbType.NVarChar).Value = strOrdersDetailUOM
        If intOrdersDetailUnitPerLayer Is Nothing Then sqlComm.Parameters.Add("@OrdersDetailUnitPerLayer", SqlDbType.Int).Value = DBNull.Value Else sqlComm.Parameters.Add("@OrdersDetailUnitPerLayer", SqlDbType.Int).Value = intOrdersDetailUnitPerLayer
        If intOrdersDetailLayerPerPallet Is Nothing Then sqlComm.Parameters.Add("@OrdersDetailLayerPerPallet", SqlDbType.Int).Value = DBNull.Value Else sqlComm.Parameters.Add("@OrdersDetailLayerPerPallet", SqlDbType.Int).Value = intOrdersDetailLayerPerPallet
        If strOrdersDetailConsumerUnit Is Nothing Then sqlComm.Parameters.Add("@OrdersDetailConsumerUnit", SqlDbType.NVarChar).Value = DBNull.Value Else sqlComm.Parameters.Add("@OrdersDetailConsumerUnit", SqlDbType.NVarChar).Value = strOrdersDetailConsumerUnit

        '---execute command---
        sqlComm.ExecuteNonQuery()
      End Using

    Catch ex As Exception
      ' Errors, including duplicate-key or constraint failures from the server, are rethrown as an
      ' ApplicationException with the original kept as InnerException.
      Throw New ApplicationException("clsSMSOrdersDetails.Insert: Error inserting record to table ""OrdersDetails"": " & ex.Message, ex)
    End Try

  End Sub

  Friend Shared Sub Insert(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction, _
                           ByVal intOrderID As Integer, _
                           ByVal intProductID As Integer, _
                           ByVal strOrderItemType As String, _
                           ByVal decItemUnitPrice As Decimal, _
                           ByVal decItemQuantity As Decimal, _
                           ByVal decOrderItemWeight As Decimal, _
                           ByVal blnProductPick As Boolean, _
                           ByVal strPriceChangeReason As String, _
                           ByVal blnOrderItemWeightBased As Boolean, _
                           ByVal blnInPickingList As Boolean, _
                           ByVal strOrderItemNote As String, _
                           ByVal decOrderItemQuantity As Nullable(Of Decimal), _
                           ByVal intOrderDetailsID As Nullable(Of Integer), _
                           ByVal strOrderItemPickInfo As String, _
                           ByVal strOrderItemStatusCode As String, _
                           ByVal blnOrderItemReady As Nullable(Of Boolean), _
                           ByVal decOrderItemCost As Nullable(Of Decimal))
    ' Inserts inside the caller's transaction with the shorter column list.
    ' OrderDetailMarkProduction, ItemQuantityOriginal and the later OrdersDetail columns are left
    ' out of the statement, so they take the table's own defaults. All nullable arguments are
    ' required here, with Nothing stored as NULL.
    Try
      Using sqlComm As SqlCommand = SqlCommandFactory.Create("INSERT INTO " & _
                                                               "[OrdersDetails] " & _
                                                               " ([OrderID], [ProductID], " & _
                                                               "[OrderItemType], [ItemUnitPrice], " & _
                                                               "[ItemQuantity], [OrderItemWeight], " & _
                                                               "[ProductPick], [PriceChangeReason], " & _
                                                               "[OrderItemWeightBased], [InPickingList], " & _
                                                               "[OrderItemNote], " & _
                                                               "[OrderItemQuantity], [OrderDetailsID], " & _
                                                               "[OrderItemPickInfo], [OrderItemStatusCode], " & _
                                                               "[OrderItemReady], [OrderItemCost])" & _
                                                               " VALUES " & _
                                                               "(@OrderID, @ProductID, " & _
                                                               "@OrderItemType, @ItemUnitPrice, " & _
                                                               "@ItemQuantity, @OrderItemWeight, " & _
                                                               "@ProductPick, @PriceChangeReason, " & _
                                                               "@OrderItemWeightBased, @InPickingList, " & _
                                                               "@OrderItemNote, " & _
                                                               "@OrderItemQuantity, @OrderDetailsID, " & _
                                                               "@OrderItemPickInfo, @OrderItemStatusCode, " & _
                                                               "@OrderItemReady, @OrderItemCost)", scConnection, stTransaction)

        '---define the type of values being passed to sqlComm in the following------
        sqlComm.Parameters.Add("@OrderID", SqlDbType.Int).Value = intOrderID
        sqlComm.Parameters.Add("@ProductID", SqlDbType.Int).Value = intProductID
        sqlComm.Parameters.Add("@OrderItemType", SqlDbType.NVarChar).Value = strOrderItemType
        sqlComm.Parameters.Add("@ItemUnitPrice", SqlDbType.Money).Value = decItemUnitPrice
        sqlComm.Parameters.Add("@ItemQuantity", SqlDbType.Money).Value = decItemQuantity
        sqlComm.Parameters.Add("@OrderItemWeight", SqlDbType.Money).Value = decOrderItemWeight
        sqlComm.Parameters.Add("@ProductPick", SqlDbType.Bit).Value = blnProductPick
        sqlComm.Parameters.Add("@PriceChangeReason", SqlDbType.NVarChar).Value = strPriceChangeReason
        sqlComm.Parameters.Add("@OrderItemWeightBased", SqlDbType.Bit).Value = blnOrderItemWeightBased
        sqlComm.Parameters.Add("@InPickingList", SqlDbType.Bit).Value = blnInPickingList
        sqlComm.Parameters.Add("@OrderItemNote", SqlDbType.NVarChar).Value = strOrderItemNote

        ' The same Nothing-to-DBNull rule as InsertOrderDetail applies, because an unset parameter
        ' value would make the server report the parameter as missing.
        If decOrderItemQuantity Is Nothing Then sqlComm.Parameters.Add("@OrderItemQuantity", SqlDbType.Money).Value = DBNull.Value Else sqlComm.Parameters.Add("@OrderItemQuantity", SqlDbType.Money).Value = decOrderItemQuantity
        If intOrderDetailsID Is Nothing Then sqlComm.Parameters.Add("@OrderDetailsID", SqlDbType.Int).Value = DBNull.Value Else sqlComm.Parameters.Add("@OrderDetailsID", SqlDbType.Int).Value = intOrderDetailsID
        If strOrderItemPickInfo Is Nothing Then sqlComm.Parameters.Add("@OrderItemPickInfo", SqlDbType.NVarChar).Value = DBNull.Value Else sqlComm.Parameters.Add("@OrderItemPickInfo", SqlDbType.NVarChar).Value = strOrderItemPickInfo
        If strOrderItemStatusCode Is Nothing Then sqlComm.Parameters.Add("@OrderItemStatusCode", SqlDbType.NVarChar).Value = DBNull.Value Else sqlComm.Parameters.Add("@OrderItemStatusCode", SqlDbType.NVarChar).Value = strOrderItemStatusCode
        If blnOrderItemReady Is Nothing Then sqlComm.Parameters.Add("@OrderItemReady", SqlDbType.Bit).Value = DBNull.Value Else sqlComm.Parameters.Add("@OrderItemReady", SqlDbType.Bit).Value = blnOrderItemReady
        If decOrderItemCost Is Nothing Then sqlComm.Parameters.Add("@OrderItemCost", SqlDbType.Decimal).Value = DBNull.Value Else sqlComm.Parameters.Add("@OrderItemCost", SqlDbType.Decimal).Value = decOrderItemCost

        '---execute command---
        sqlComm.ExecuteNonQuery()
      End Using

    Catch ex As Exception
      ' Wrapped the same way as InsertOrderDetail, so callers can catch ApplicationException for
      ' either insert path.
      Throw New ApplicationException("clsSMSOrdersDetails.Insert: Error inserting record to table ""OrdersDetails"": " & ex.Message, ex)
    End Try

  End Sub

  ''' <summary>
  ''' Picks a sell price in priority order: company product exception, then special, then price
  ''' level, then the product's base price. A source counts only when its value is above 0.001, so
  ''' zero or negative values fall through to the next one. For example, exception 0, special 4.50
  ''' and level 5.00 give 4.50.
  ''' </summary>
  Friend Shared Function GetSellPricePrioritiseExcSpecial(SqlConnection As SqlConnection, stTransaction As SqlTransaction, intCompanyID As Integer, intProductID As Integer) As Decimal
    Dim decReturn As Decimal
    ' The exception and special prices are always fetched, even when a higher-priority value
    ' already decides the result, and all four reads use the caller's transaction.
    Dim decPriceException As Decimal = clsSMSProductException.GetPrice(SqlConnection, stTransaction, intCompanyID, intProductID)
    Dim decPriceSpecials As Decimal = clsSMSSpecials.GetPrice(SqlConnection, stTransaction, intCompanyID, intProductID)
    Dim decPriceLevel As Decimal = 0
    Dim decProductPrice As Decimal

    Dim intPriceLevel As Integer = clsSMSCompany.GetPriceLevel(SqlConnection, stTransaction, intCompanyID)
    ' A price level of 0 or less means the company has no level, so decPriceLevel stays 0 and that
    ' step is skipped in the choice below.
    If intPriceLevel > 0 Then
      Dim strProductPLUCode As String = Valtatia.Plugins.SMSWinForm.clsSMSProduct.GetPLUCode(SqlConnection, stTransaction, intProductID)
      ' The level price is looked up by PLU code rather than product ID, which is why the PLU code
      ' is fetched first.
      decPriceLevel = Valtatia.Plugins.SMSWinForm.clsSMSProduct.GetPriceLevel(SqlConnection, stTransaction, strProductPLUCode, intPriceLevel)
    End If

    ' The base price is the final fallback. It is returned as read, even when it is 0.
    decProductPrice = Valtatia.Plugins.SMSWinForm.clsSMSProduct.GetPrice(SqlConnection, stTransaction, intProductID)
    If decPriceException > 0.001 Then
      decReturn = decPriceException
    ElseIf decPriceSpecials > 0.001 Then
      decReturn = decPriceSpecials
    ElseIf decPriceLevel > 0.001 Then
      decReturn = decPriceLevel
    Else
      decReturn = decProductPrice
    End If
    Return decReturn
  End Function

#End Region ' Methods

End Class
End Namespace
