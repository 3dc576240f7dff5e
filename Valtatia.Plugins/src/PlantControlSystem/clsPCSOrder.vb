' Shared ADO.NET helpers that read, insert and update rows of the [Order] table in SQL Server.
' Every command is built through SqlCommandFactory.Create with a connection the caller supplies.
' An optional transaction is passed along where the method accepts one, and none of these methods
' opens or closes the connection. GetID and CheckByOrderNumber look an order up by its OrderNumber
' and return Guid.Empty when nothing matches. Insert and InsertOrderEDI write one full row under a
' freshly generated OrderID, and Update rewrites only the columns the caller names through
' SqlParameters. The insert and update methods wrap any failure in an ApplicationException that
' keeps the original as InnerException, while the two lookups let exceptions propagate unchanged.
Imports System
Imports System.Data
Imports System.Collections.Generic
Imports System.Data.SqlClient
Imports Valtatia.Plugins.PlantControlSystem.SqlCommandFactory

Namespace PlantControlSystem
''' <summary>
''' Holds only Shared members and no fields, so no state carries over between calls; each call
''' builds, runs and disposes its own command.
''' </summary>
Public Class clsPCSOrder

#Region " Methods "

#Region " GetID(SqlConnection, Me.strOrderNumber) "
    ''' <summary>
    ''' Returns the OrderID of the row whose OrderNumber equals the given text, or Guid.Empty when
    ''' no row matches or the matching OrderID is NULL. The transaction goes to the factory
    ''' unchanged, so a caller inside a transaction can pass it here and see its own uncommitted
    ''' inserts.
    ''' </summary>
    Friend Shared Function GetID(ByVal SqlConnection As SqlClient.SqlConnection, ByVal strPurchaseOrderNumber As String, Optional ByVal stTransaction As SqlClient.SqlTransaction = Nothing) As System.Guid

        ' Assigning Nothing to a Guid result gives Guid.Empty, which is the not-found value a
        ' caller sees if the loop below never assigns.
        GetID = Nothing
        Using Sqlcmd As SqlCommand = SqlCommandFactory.Create("SELECT OrderID FROM [Order] WHERE (OrderNumber = @OrderNumber)", SqlConnection, stTransaction)
            Sqlcmd.Parameters.AddWithValue("@OrderNumber", strPurchaseOrderNumber)
            Using Dr As SqlClient.SqlDataReader = Sqlcmd.ExecuteReader()
                ' Every returned row is read and each one overwrites the result, so if several
                ' orders share the same number the last row the server returns wins.
                While Dr.Read()
                    ' A NULL OrderID is skipped rather than cast, because CType of DBNull to Guid
                    ' would throw an InvalidCastException.
                    If Dr.Item(0) IsNot DBNull.Value Then
                        GetID = CType(Dr.Item(0), Guid)
                    End If
                End While
                ' Closing here releases the reader before the command's Using block ends; the
                ' reader's own Using would also dispose it.
                Dr.Close()
            End Using
        End Using
    End Function
#End Region

    ''' <summary>
    ''' Looks an order up by number and returns its OrderID, filling the three ByRef arguments with
    ''' its exported flag, its inactive flag and the total received quantity over its detail lines.
    ''' The ByRef arguments are written only when a row is read. When nothing matches, the method
    ''' returns Guid.Empty and the caller's variables keep whatever values they held before the
    ''' call.
    ''' </summary>
    Friend Shared Function CheckByOrderNumber(ByVal sqlConn As SqlClient.SqlConnection, ByVal strOrderNumber As String, ByRef blnOrderExported As Boolean,
                                              ByRef blnOrderInactive As Boolean, ByRef decOrderDetailsQTYReceived As Decimal) As Guid
        ' Guid.Empty is the not-found result, returned when the query yields no rows.
        CheckByOrderNumber = Guid.Empty

        ' The INNER JOIN drops any order that has no OrderDetail rows, so such an order also
        ' yields Guid.Empty here even though GetID would find it. GROUP BY produces one row per
        ' matching order, and SUM adds OrderDetailsQTYReceived across its detail lines, skipping
        ' NULLs. For example, detail quantities 4, NULL and 6 give 10.
        Using sqlCmdOrder As SqlCommand = SqlCommandFactory.Create("SELECT [Order].OrderID, [Order].OrderIsExported, [Order].OrderIsInactive, SUM([OrderDetail].OrderDetailsQTYReceived) AS OrderDetailsQTYReceived " &
                                                                   "FROM [Order] " &
                                                                   " INNER JOIN [OrderDetail] ON [Order].OrderID = [OrderDetail].OrderID " &
                                                                   " WHERE [Order].OrderNumber = @OrderNumber " &
                                                                   " GROUP BY [Order].OrderID, [Order].OrderNumber, [Order].OrderIsExported, [Order].OrderIsInactive", sqlConn, Nothing)
            ' The order number is sent as a parameter, so its text never becomes part of the SQL
            ' string.
            sqlCmdOrder.Parameters.AddWithValue("@OrderNumber", strOrderNumber)
            Using sqlDrOrder As SqlDataReader = sqlCmdOrder.ExecuteReader()
                ' With several orders under one number, each row overwrites the result and all
                ' three outputs, so the last group read is what the caller receives.
                While sqlDrOrder.Read
                    ' OrderID comes from the join key and so cannot be NULL here, which is why it
                    ' is cast directly without a DBNull check.
                    CheckByOrderNumber = CType(sqlDrOrder.Item("OrderID"), Guid)

                    blnOrderExported = clsGeneralMethods.ParseBoolean(sqlDrOrder.Item("OrderIsExported"), False)
                    ' OrderIsInactive is read as a decimal and then passed through
                    ' Convert.ToBoolean, which maps zero to False and any nonzero value to True.
                    ' For example, 1 gives True and 0 gives False.
                    blnOrderInactive = Convert.ToBoolean(clsGeneralMethods.ParseDecimal(sqlDrOrder.Item("OrderIsInactive"), -1, Decimal.Zero))
                    ' The summed quantity is NULL when every detail line's quantity is NULL, so it
                    ' is read through the same ParseDecimal helper rather than cast directly.
                    decOrderDetailsQTYReceived = clsGeneralMethods.ParseDecimal(sqlDrOrder.Item("OrderDetailsQTYReceived"), -1, Decimal.Zero)
                End While

                sqlDrOrder.Close()
            End Using

        End Using

    End Function


#Region " Insert(...) "
    ''' <summary>
    ''' Inserts one [Order] row with 29 columns: a new OrderID plus the 28 supplied values, in the
    ''' same order as the column list. It returns the new OrderID. No transaction is passed, so the
    ''' insert runs outside any transaction. The method does not check whether the order number
    ''' already exists; a duplicate number makes GetID and CheckByOrderNumber return whichever
    ''' matching row is read last.
    ''' </summary>
    Friend Shared Function Insert(ByVal scConnection As SqlClient.SqlConnection, _
                           ByVal dtOrderDate As Nullable(Of DateTime), ByVal dtOrderRequiredDate As Nullable(Of DateTime), ByVal dtOrderReceivedDate As Nullable(Of DateTime), ByVal decOperatorCode As Nullable(Of Decimal), ByVal blnOrderIsCompleted As Nullable(Of Boolean), _
                           ByVal strOrderNote As String, ByVal blnOrderIsExported As Nullable(Of Boolean), ByVal blnOrderIsLocked As Nullable(Of Boolean), ByVal dtOrderLockDatetime As Nullable(Of DateTime), ByVal blnOrderIsInactive As Nullable(Of Boolean), _
                           ByVal strSupplierCode As String, ByVal strOrderNumber As String, ByVal strOrderInvoiceNumber As String, ByVal strOrderBillTo As String, ByVal strOrderShipTo As String, _
                           ByVal decOrderShippingCost As Nullable(Of Decimal), ByVal decOrderOtherCost As Nullable(Of Decimal), ByVal strOrderInternalNote As String, ByVal strOrderShipTo1 As String, ByVal strOrderShipTo2 As String, _
                           ByVal strOrderShipTo3 As String, ByVal blnOrderIsCollect As Nullable(Of Boolean), ByVal decOrderTemperature As Nullable(Of Decimal), ByVal blnOrderIsCredit As Nullable(Of Boolean), ByVal guidOrderParentID As Nullable(Of Guid), _
                           ByVal blnOrderIsHalal As Nullable(Of Boolean), ByVal strOrderBatchDescription As String, ByVal strOrderBatchComment As String) As Guid

        ' Everything, including parameter building, sits inside the Try, so any failure reaches
        ' the caller as an ApplicationException carrying the original error.
        Try
            Dim strSqlInsert As String
            ' Column names and @-parameter names match one for one. A column added here needs both
            ' a matching parameter below and a new method argument, or SQL Server rejects the
            ' statement.
            strSqlInsert = "INSERT INTO [Order] ([OrderID], [OrderDate], [OrderRequiredDate], [OrderReceivedDate], [OperatorCode], [OrderIsCompleted], [OrderNote], [OrderIsExported], [OrderIsLocked], [OrderLockDatetime], [OrderIsInactive], [SupplierCode], [OrderNumber], [OrderInvoiceNumber], [OrderBillTo], [OrderShipTo], [OrderShippingCost], [OrderOtherCost], [OrderInternalNote], [OrderShipTo1], [OrderShipTo2], [OrderShipTo3], [OrderIsCollect], [OrderTemperature], [OrderIsCredit], [OrderParentID], [OrderIsHalal], [OrderBatchDescription], [OrderBatchComment]) VALUES (@OrderID, @OrderDate, @OrderRequiredDate, @OrderReceivedDate, @OperatorCode, @OrderIsCompleted, @OrderNote, @OrderIsExported, @OrderIsLocked, @OrderLockDatetime, @OrderIsInactive, @SupplierCode, @OrderNumber, @OrderInvoiceNumber, @OrderBillTo, @OrderShipTo, @OrderShippingCost, @OrderOtherCost, @OrderInternalNote, @OrderShipTo1, @OrderShipTo2, @OrderShipTo3, @OrderIsCollect, @OrderTemperature, @OrderIsCredit, @OrderParentID, @OrderIsHalal, @OrderBatchDescription, @OrderBatchComment)"
            ' The key is generated on the client, so the caller gets the new row's ID without
            ' reading it back from the database.
            Dim gOrderID As Guid = Guid.NewGuid()
            Using sqlCMD As SqlCommand = SqlCommandFactory.Create(strSqlInsert, scConnection, Nothing)

                sqlCMD.Parameters.Add("@OrderID", SqlDbType.UniqueIdentifier).Value = gOrderID
                ' Each optional value follows the same pattern: a Nullable with no value is sent
                ' as DBNull.Value. This matters because SqlClient treats a parameter whose Value
                ' is Nothing as not supplied and fails the command, rather than storing NULL.
                If dtOrderDate.HasValue = False Then
                    sqlCMD.Parameters.Add("@OrderDate", SqlDbType.DateTime).Value = DBNull.Value
                Else
                    ' When the Nullable has a value, it is boxed as its underlying DateTime, so
                    ' the parameter receives a plain date.
                    sqlCMD.Parameters.Add("@OrderDate", SqlDbType.DateTime).Value = dtOrderDate
                End If
                If dtOrderRequiredDate.HasValue = False Then
                    sqlCMD.Parameters.Add("@OrderRequiredDate", SqlDbType.DateTime).Value = DBNull.Value
                Else
                    sqlCMD.Parameters.Add("@OrderRequiredDate", SqlDbType.DateTime).Value = dtOrderRequiredDate
                End If
                If dtOrderReceivedDate.HasValue = False Then
                    sqlCMD.Parameters.Add("@OrderReceivedDate", SqlDbType.DateTime).Value = DBNull.Value
                Else
                    sqlCMD.Parameters.Add("@OrderReceivedDate", SqlDbType.DateTime).Value = dtOrderReceivedDate
                End If
                If decOperatorCode.HasValue = False Then
                    sqlCMD.Parameters.Add("@OperatorCode", SqlDbType.Decimal).Value = DBNull.Value
                Else
                    sqlCMD.Parameters.Add("@OperatorCode", SqlDbType.Decimal).Value = decOperatorCode
                End If
                If blnOrderIsCompleted.HasValue = False Then
                    sqlCMD.Parameters.Add("@OrderIsCompleted", SqlDbType.Bit).Value = DBNull.Value
                Else
                    sqlCMD.Parameters.Add("@OrderIsCompleted", SqlDbType.Bit).Value = blnOrderIsCompleted
                End If
                ' For strings, only Nothing becomes NULL; an empty string is stored as an empty
                ' string.
                If strOrderNote Is Nothing Then
                    sqlCMD.Parameters.Add("@OrderNote", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    sqlCMD.Parameters.Add("@OrderNote", SqlDbType.NVarChar).Value = strOrderNote
                End If
                If blnOrderIsExported.HasValue = False Then
                    sqlCMD.Parameters.Add("@OrderIsExported", SqlDbType.Bit).Value = DBNull.Value
                Else
                    sqlCMD.Parameters.Add("@OrderIsExported", SqlDbType.Bit).Value = blnOrderIsExported
                End If
                If blnOrderIsLocked.HasValue = False Then
                    sqlCMD.Parameters.Add("@OrderIsLocked", SqlDbType.Bit).Value = DBNull.Value
                Else
                    sqlCMD.Parameters.Add("@OrderIsLocked", SqlDbType.Bit).Value = blnOrderIsLocked
                End If
                If dtOrderLockDatetime.HasValue = False Then
                    sqlCMD.Parameters.Add("@OrderLockDatetime", SqlDbType.DateTime).Value = DBNull.Value
                Else
                    sqlCMD.Parameters.Add("@OrderLockDatetime", SqlDbType.DateTime).Value = dtOrderLockDatetime
                End If
                If blnOrderIsInactive.HasValue = False Then
                    sqlCMD.Parameters.Add("@OrderIsInactive", SqlDbType.Bit).Value = DBNull.Value
                Else
                    sqlCMD.Parameters.Add("@OrderIsInactive", SqlDbType.Bit).Value = blnOrderIsInactive
                End If
                If strSupplierCode Is Nothing Then
                    sqlCMD.Parameters.Add("@SupplierCode", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    sqlCMD.Parameters.Add("@SupplierCode", SqlDbType.NVarChar).Value = strSupplierCode
                End If
                ' OrderNumber is the column GetID and CheckByOrderNumber search on, so the value
                ' stored here is what later lookups must match exactly.
                If strOrderNumber Is Nothing Then
                    sqlCMD.Parameters.Add("@OrderNumber", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    sqlCMD.Parameters.Add("@OrderNumber", SqlDbType.NVarChar).Value = strOrderNumber
                End If
                If strOrderInvoiceNumber Is Nothing Then
                    sqlCMD.Parameters.Add("@OrderInvoiceNumber", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    sqlCMD.Parameters.Add("@OrderInvoiceNumber", SqlDbType.NVarChar).Value = strOrderInvoiceNumber
                End If
                If strOrderBillTo Is Nothing Then
                    sqlCMD.Parameters.Add("@OrderBillTo", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    sqlCMD.Parameters.Add("@OrderBillTo", SqlDbType.NVarChar).Value = strOrderBillTo
                End If
                If strOrderShipTo Is Nothing Then
                    sqlCMD.Parameters.Add("@OrderShipTo", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    sqlCMD.Parameters.Add("@OrderShipTo", SqlDbType.NVarChar).Value = strOrderShipTo
                End If
                If decOrderShippingCost.HasValue = False Then
                    sqlCMD.Parameters.Add("@OrderShippingCost", SqlDbType.Decimal).Value = DBNull.Value
                Else
                    sqlCMD.Parameters.Add("@OrderShippingCost", SqlDbType.Decimal).Value = decOrderShippingCost
                End If
                If decOrderOtherCost.HasValue = False Then
                    sqlCMD.Parameters.Add("@OrderOtherCost", SqlDbType.Decimal).Value = DBNull.Value
                Else
                    sqlCMD.Parameters.Add("@OrderOtherCost", SqlDbType.Decimal).Value = decOrderOtherCost
                End If
                If strOrderInternalNote Is Nothing Then
                    sqlCMD.Parameters.Add("@OrderInternalNote", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    sqlCMD.Parameters.Add("@OrderInternalNote", SqlDbType.NVarChar).Value = strOrderInternalNote
                End If
                If strOrderShipTo1 Is Nothing Then
                    sqlCMD.Parameters.Add("@OrderShipTo1", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    sqlCMD.Parameters.Add("@OrderShipTo1", SqlDbType.NVarChar).Value = strOrderShipTo1
                End If
                If strOrderShipTo2 Is Nothing Then
                    sqlCMD.Parameters.Add("@OrderShipTo2", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    sqlCMD.Parameters.Add("@OrderShipTo2", SqlDbType.NVarChar).Value = strOrderShipTo2
                End If
                If strOrderShipTo3 Is Nothing Then
                    sqlCMD.Parameters.Add("@OrderShipTo3", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    sqlCMD.Parameters.Add("@OrderShipTo3", SqlDbType.NVarChar).Value = strOrderShipTo3
                End If
                If blnOrderIsCollect.HasValue = False Then
                    sqlCMD.Parameters.Add("@OrderIsCollect", SqlDbType.Bit).Value = DBNull.Value
                Else
                    sqlCMD.Parameters.Add("@OrderIsCollect", SqlDbType.Bit).Value = blnOrderIsCollect
                End If
                If decOrderTemperature.HasValue = False Then
                    sqlCMD.Parameters.Add("@OrderTemperature", SqlDbType.Decimal).Value = DBNull.Value
                Else
                    sqlCMD.Parameters.Add("@OrderTemperature", SqlDbType.Decimal).Value = decOrderTemperature
                End If
                If blnOrderIsCredit.HasValue = False Then
                    sqlCMD.Parameters.Add("@OrderIsCredit", SqlDbType.Bit).Value = DBNull.Value
                Else
                    sqlCMD.Parameters.Add("@OrderIsCredit", SqlDbType.Bit).Value = blnOrderIsCredit
                End If
                ' A missing parent ID is stored as NULL rather than Guid.Empty, so rows without a
                ' parent can be told apart in SQL with IS NULL.
                If guidOrderParentID.HasValue = False Then
                    sqlCMD.Parameters.Add("@OrderParentID", SqlDbType.UniqueIdentifier).Value = DBNull.Value
                Else
                    sqlCMD.Parameters.Add("@OrderParentID", SqlDbType.UniqueIdentifier).Value = guidOrderParentID
                End If
                If blnOrderIsHalal.HasValue = False Then
                    sqlCMD.Parameters.Add("@OrderIsHalal", SqlDbType.Bit).Value = DBNull.Value
                Else
                    sqlCMD.Parameters.Add("@OrderIsHalal", SqlDbType.Bit).Value = blnOrderIsHalal
                End If
                If strOrderBatchDescription Is Nothing Then
                    sqlCMD.Parameters.Add("@OrderBatchDescription", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    sqlCMD.Parameters.Add("@OrderBatchDescription", SqlDbType.NVarChar).Value = strOrderBatchDescription
                End If
                If strOrderBatchComment Is Nothing Then
                    sqlCMD.Parameters.Add("@OrderBatchComment", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    sqlCMD.Parameters.Add("@OrderBatchComment", SqlDbType.NVarChar).Value = strOrderBatchComment
                End If

                ' The affected-row count is not checked; a failed insert surfaces as an exception
                ' from this call instead.
                sqlCMD.ExecuteNonQuery()
            End Using
            ' The ID is returned only after ExecuteNonQuery succeeds, so a caller never receives
            ' the key of a row that was not written.
            Return gOrderID
        Catch ex As Exception
            ' The original exception is kept as InnerException, and its message is appended, so
            ' SQL error details survive the wrapping.
            Throw New ApplicationException("clsPCSOrder.Insert: Error inserting record to table ""Order"": " & ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' Writes the same 29 columns with the same null handling as Insert, but runs the INSERT inside
    ''' the caller's transaction. The row therefore commits or rolls back together with the caller's
    ''' other work, such as detail rows inserted under the returned OrderID.
    ''' </summary>
    Friend Shared Function InsertOrderEDI(ByVal scConnection As SqlClient.SqlConnection, ByVal stTransaction As SqlClient.SqlTransaction, _
                           ByVal dtOrderDate As Nullable(Of DateTime), ByVal dtOrderRequiredDate As Nullable(Of DateTime), ByVal dtOrderReceivedDate As Nullable(Of DateTime), ByVal decOperatorCode As Nullable(Of Decimal), ByVal blnOrderIsCompleted As Nullable(Of Boolean), _
                           ByVal strOrderNote As String, ByVal blnOrderIsExported As Nullable(Of Boolean), ByVal blnOrderIsLocked As Nullable(Of Boolean), ByVal dtOrderLockDatetime As Nullable(Of DateTime), ByVal blnOrderIsInactive As Nullable(Of Boolean), _
                           ByVal strSupplierCode As String, ByVal strOrderNumber As String, ByVal strOrderInvoiceNumber As String, ByVal strOrderBillTo As String, ByVal strOrderShipTo As String, _
                           ByVal decOrderShippingCost As Nullable(Of Decimal), ByVal decOrderOtherCost As Nullable(Of Decimal), ByVal strOrderInternalNote As String, ByVal strOrderShipTo1 As String, ByVal strOrderShipTo2 As String, _
                           ByVal strOrderShipTo3 As String, ByVal blnOrderIsCollect As Nullable(Of Boolean), ByVal decOrderTemperature As Nullable(Of Decimal), ByVal blnOrderIsCredit As Nullable(Of Boolean), ByVal guidOrderParentID As Nullable(Of Guid), _
                           ByVal blnOrderIsHalal As Nullable(Of Boolean), ByVal strOrderBatchDescription As String, ByVal strOrderBatchComment As String) As Guid

        Try
            Dim strSqlInsert As String
            strSqlInsert = "INSERT INTO [Order] ([OrderID], [OrderDate], [OrderRequiredDate], [OrderReceivedDate], [OperatorCode], [OrderIsCompleted], [OrderNote], [OrderIsExported], [OrderIsLocked], [OrderLockDatetime], [OrderIsInactive], [SupplierCode], [OrderNumber], [OrderInvoiceNumber], [OrderBillTo], [OrderShipTo], [OrderShippingCost], [OrderOtherCost], [OrderInternalNote], [OrderShipTo1], [OrderShipTo2], [OrderShipTo3], [OrderIsCollect], [OrderTemperature], [OrderIsCredit], [OrderParentID], [OrderIsHalal], [OrderBatchDescription], [OrderBatchComment]) VALUES (@OrderID, @OrderDate, @OrderRequiredDate, @OrderReceivedDate, @OperatorCode, @OrderIsCompleted, @OrderNote, @OrderIsExported, @OrderIsLocked, @OrderLockDatetime, @OrderIsInactive, @SupplierCode, @OrderNumber, @OrderInvoiceNumber, @OrderBillTo, @OrderShipTo, @OrderShippingCost, @OrderOtherCost, @OrderInternalNote, @OrderShipTo1, @OrderShipTo2, @OrderShipTo3, @OrderIsCollect, @OrderTemperature, @OrderIsCredit, @OrderParentID, @OrderIsHalal, @OrderBatchDescription, @OrderBatchComment)"
            Dim gOrderID As Guid = Guid.NewGuid()
            ' The transaction is handed to the factory; this is the only difference from Insert's
            ' command.
            Using sqlCMD As SqlCommand = SqlCommandFactory.Create(strSqlInsert, scConnection, stTransaction)

                ' As in Insert, the generated OrderID is the first parameter and the value
                ' returned on success.
                sqlCMD.Parameters.Add("@OrderID", SqlDbType.UniqueIdentifier).Value = gOrderID
                ' Null handling matches Insert: an empty Nullable or a Nothing string is sent as
                ' DBNull.Value.
                If dtOrderDate.HasValue = False Then
                    sqlCMD.Parameters.Add("@OrderDate", SqlDbType.DateTime).Value = DBNull.Value
                Else
                    sqlCMD.Parameters.Add("@OrderDate", SqlDbType.DateTime).Value = dtOrderDate
                End If
                If dtOrderRequiredDate.HasValue = False Then
                    sqlCMD.Parameters.Add("@OrderRequiredDate", SqlDbType.DateTime).Value = DBNull.Value
                Else
                    sqlCMD.Parameters.Add("@OrderRequiredDate", SqlDbType.DateTime).Value = dtOrderRequiredDate
                End If
                If dtOrderReceivedDate.HasValue = False Then
                    sqlCMD.Parameters.Add("@OrderReceivedDate", SqlDbType.DateTime).Value = DBNull.Value
                Else
                    sqlCMD.Parameters.Add("@OrderReceivedDate", SqlDbType.DateTime).Value = dtOrderReceivedDate
                End If
                If decOperatorCode.HasValue = False Then
                    sqlCMD.Parameters.Add("@OperatorCode", SqlDbType.Decimal).Value = DBNull.Value
                Else
                    sqlCMD.Parameters.Add("@OperatorCode", SqlDbType.Decimal).Value = decOperatorCode
                End If
                If blnOrderIsCompleted.HasValue = False Then
                    sqlCMD.Parameters.Add("@OrderIsCompleted", SqlDbType.Bit).Value = DBNull.Value
                Else
                    sqlCMD.Parameters.Add("@OrderIsCompleted", SqlDbType.Bit).Value = blnOrderIsCompleted
                End If
                If strOrderNote Is Nothing Then
                    sqlCMD.Parameters.Add("@OrderNote", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    sqlCMD.Parameters.Add("@OrderNote", SqlDbType.NVarChar).Value = strOrderNote
                End If
                If blnOrderIsExported.HasValue = False Then
                    sqlCMD.Parameters.Add("@OrderIsExported", SqlDbType.Bit).Value = DBNull.Value
                Else
                    sqlCMD.Parameters.Add("@OrderIsExported", SqlDbType.Bit).Value = blnOrderIsExported
                End If
                If blnOrderIsLocked.HasValue = False Then
                    sqlCMD.Parameters.Add("@OrderIsLocked", SqlDbType.Bit).Value = DBNull.Value
                Else
                    sqlCMD.Parameters.Add("@OrderIsLocked", SqlDbType.Bit).Value = blnOrderIsLocked
                End If
                If dtOrderLockDatetime.HasValue = False Then
                    sqlCMD.Parameters.Add("@OrderLockDatetime", SqlDbType.DateTime).Value = DBNull.Value
                Else
                    sqlCMD.Parameters.Add("@OrderLockDatetime", SqlDbType.DateTime).Value = dtOrderLockDatetime
                End If
                If blnOrderIsInactive.HasValue = False Then
                    sqlCMD.Parameters.Add("@OrderIsInactive", SqlDbType.Bit).Value = DBNull.Value
                Else
                    sqlCMD.Parameters.Add("@OrderIsInactive", SqlDbType.Bit).Value = blnOrderIsInactive
                End If
                If strSupplierCode Is Nothing Then
                    sqlCMD.Parameters.Add("@SupplierCode", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    sqlCMD.Parameters.Add("@SupplierCode", SqlDbType.NVarChar).Value = strSupplierCode
                End If
                If strOrderNumber Is Nothing Then
                    sqlCMD.Parameters.Add("@OrderNumber", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    sqlCMD.Parameters.Add("@OrderNumber", SqlDbType.NVarChar).Value = strOrderNumber
                End If
                If strOrderInvoiceNumber Is Nothing Then
                    sqlCMD.Parameters.Add("@OrderInvoiceNumber", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    sqlCMD.Parameters.Add("@OrderInvoiceNumber", SqlDbType.NVarChar).Value = strOrderInvoiceNumber
                End If
                If strOrderBillTo Is Nothing Then
                    sqlCMD.Parameters.Add("@OrderBillTo", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    sqlCMD.Parameters.Add("@OrderBillTo", SqlDbType.NVarChar).Value = strOrderBillTo
                End If
                If strOrderShipTo Is Nothing Then
                    sqlCMD.Parameters.Add("@OrderShipTo", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    sqlCMD.Parameters.Add("@OrderShipTo", SqlDbType.NVarChar).Value = strOrderShipTo
                End If
                If decOrderShippingCost.HasValue = False Then
                    sqlCMD.Parameters.Add("@OrderShippingCost", SqlDbType.Decimal).Value = DBNull.Value
                Else
                    sqlCMD.Parameters.Add("@OrderShippingCost", SqlDbType.Decimal).Value = decOrderShippingCost
                End If
                If decOrderOtherCost.HasValue = False Then
                    sqlCMD.Parameters.Add("@OrderOtherCost", SqlDbType.Decimal).Value = DBNull.Value
                Else
                    sqlCMD.Parameters.Add("@OrderOtherCost", SqlDbType.Decimal).Value = decOrderOtherCost
                End If
                If strOrderInternalNote Is Nothing Then
                    sqlCMD.Parameters.Add("@OrderInternalNote", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    sqlCMD.Parameters.Add("@OrderInternalNote", SqlDbType.NVarChar).Value = strOrderInternalNote
                End If
                If strOrderShipTo1 Is Nothing Then
                    sqlCMD.Parameters.Add("@OrderShipTo1", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    sqlCMD.Parameters.Add("@OrderShipTo1", SqlDbType.NVarChar).Value = strOrderShipTo1
                End If
                If strOrderShipTo2 Is Nothing Then
                    sqlCMD.Parameters.Add("@OrderShipTo2", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    sqlCMD.Parameters.Add("@OrderShipTo2", SqlDbType.NVarChar).Value = strOrderShipTo2
                End If
                If strOrderShipTo3 Is Nothing Then
                    sqlCMD.Parameters.Add("@OrderShipTo3", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    sqlCMD.Parameters.Add("@OrderShipTo3", SqlDbType.NVarChar).Value = strOrderShipTo3
                End If
                If blnOrderIsCollect.HasValue = False Then
                    sqlCMD.Parameters.Add("@OrderIsCollect", SqlDbType.Bit).Value = DBNull.Value
                Else
                    sqlCMD.Parameters.Add("@OrderIsCollect", SqlDbType.Bit).Value = blnOrderIsCollect
                End If
                If decOrderTemperature.HasValue = False Then
                    sqlCMD.Parameters.Add("@OrderTemperature", SqlDbType.Decimal).Value = DBNull.Value
                Else
                    sqlCMD.Parameters.Add("@OrderTemperature", SqlDbType.Decimal).Value = decOrderTemperature
                End If
                If blnOrderIsCredit.HasValue = False Then
                    sqlCMD.Parameters.Add("@OrderIsCredit", SqlDbType.Bit).Value = DBNull.Value
                Else
                    sqlCMD.Parameters.Add("@OrderIsCredit", SqlDbType.Bit).Value = blnOrderIsCredit
                End If
                If guidOrderParentID.HasValue = False Then
                    sqlCMD.Parameters.Add("@OrderParentID", SqlDbType.UniqueIdentifier).Value = DBNull.Value
                Else
                    sqlCMD.Parameters.Add("@OrderParentID", SqlDbType.UniqueIdentifier).Value = guidOrderParentID
                End If
                If blnOrderIsHalal.HasValue = False Then
                    sqlCMD.Parameters.Add("@OrderIsHalal", SqlDbType.Bit).Value = DBNull.Value
                Else
                    sqlCMD.Parameters.Add("@OrderIsHalal", SqlDbType.Bit).Value = blnOrderIsHalal
                End If
                If strOrderBatchDescription Is Nothing Then
                    sqlCMD.Parameters.Add("@OrderBatchDescription", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    sqlCMD.Parameters.Add("@OrderBatchDescription", SqlDbType.NVarChar).Value = strOrderBatchDescription
                End If
                If strOrderBatchComment Is Nothing Then
                    sqlCMD.Parameters.Add("@OrderBatchComment", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    sqlCMD.Parameters.Add("@OrderBatchComment", SqlDbType.NVarChar).Value = strOrderBatchComment
                End If

                ' If the caller's transaction is later rolled back, this row disappears even
                ' though its OrderID has already been returned.
                sqlCMD.ExecuteNonQuery()
            End Using
            Return gOrderID
        Catch ex As Exception
            ' The wrapped message uses the same "clsPCSOrder.Insert" prefix as Insert.
            Throw New ApplicationException("clsPCSOrder.Insert: Error inserting record to table ""Order"": " & ex.Message, ex)
        End Try
    End Function
#End Region

#Region " Update(SqlConnection, OrderID, SqlParameters) "
    Friend Shared Sub Update(ByVal scConnection As SqlClient.SqlConnection, ByVal guidOrderID As Guid, ParamArray aspParams As System.Data.SqlClient.SqlParameter())

        ' Holds one "[Column] = @Column" clause per parameter, in the order the parameters were
        ' passed.
        Dim lstSetClauses As New System.Collections.Generic.List(Of String)
        Try
            For Each sParam As System.Data.SqlClient.SqlParameter In aspParams
                ' A name without @ could not be matched to a SQL parameter, so it is rejected
                ' before any SQL is built; this exception is also wrapped by the Catch below.
                If sParam.ParameterName.StartsWith("@") = False Then Throw New System.ApplicationException("Parameter name missing leading '@'. Parameter: " & sParam.ParameterName)
                ' TrimStart removes every leading @, so "@OrderNote" gives the column [OrderNote].
                ' The brackets let column names that clash with SQL keywords still work.
                lstSetClauses.Add("[" & sParam.ParameterName.TrimStart("@"c) & "] = " & sParam.ParameterName)
            Next
            ' The update runs without a transaction, so it commits on its own even when the caller
            ' holds one open elsewhere.
            Using cmd As SqlCommand = SqlCommandFactory.Create("UPDATE [Order] SET " & String.Join(", ", lstSetClauses.ToArray) & " WHERE [OrderID] = @OrderID", scConnection, Nothing)
                ' @OrderID is added by this method for the WHERE clause, so callers supply only
                ' the columns to change.
                cmd.Parameters.Add("@OrderID", SqlDbType.UniqueIdentifier).Value = guidOrderID
                ' The caller's SqlParameter objects are added directly rather than copied, so each
                ' one must not already belong to another command's parameter collection; SqlClient
                ' rejects that with an ArgumentException.
                cmd.Parameters.AddRange(aspParams)
                ' The affected-row count is ignored, so an OrderID that matches no row completes
                ' without any error and changes nothing.
                cmd.ExecuteNonQuery()
            End Using
        Catch Ex As Exception
            ' Failures from name checking, SQL building or execution all surface as one
            ' ApplicationException whose InnerException holds the original error.
            Throw New ApplicationException("clsPCSOrder.Update: Error updating record in table ""Order"": " & Ex.Message, Ex)
        End Try
    End Sub
#End Region

#End Region

End Class
End Namespace
