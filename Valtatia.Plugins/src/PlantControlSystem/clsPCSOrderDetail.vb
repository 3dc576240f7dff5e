Imports System.Data.SqlClient
Imports Valtatia.Logging


Namespace PlantControlSystem
    ''' <summary>
    ''' Data access for the OrderDetail table. Every method is Shared and runs on the open
    ''' connection the caller passes in.
    ''' </summary>
    Public Class clsPCSOrderDetail
        ''' <summary>
        ''' Returns the number of rows changed. On any error it logs and returns 0, so a caller
        ''' cannot tell a failure from an ID that matched no row.
        ''' </summary>
        Friend Shared Function Update(ByVal SqlConnection As SqlConnection, ByVal guidDetailID As Guid _
                                        , ByVal decQty As Decimal, ByVal blnResetReceivedQty As Boolean) As Integer
            ' strsql holds one of two fixed UPDATE texts. The quantity, date and ID always travel
            ' as parameters, so the only thing that varies between the two texts is whether
            ' OrderDetailsQTYReceived appears in the SET list.
            Dim strsql As String

            ' The Try covers building, running and disposing the command. The Catch does not
            ' rethrow, so when anything in here throws, the function's return value keeps its
            ' default of 0.
            Try

                ' Both forms clear OrderDetailsItemPicked and stamp the date. Only a reset also
                ' sets OrderDetailsQTYReceived back to 0.
                If blnResetReceivedQty Then
                    ' Worked example: Update(conn, id, 12D, True) leaves the line with quantity
                    ' 12, received 0, not picked, and the current date.
                    strsql = "UPDATE OrderDetail SET OrderDetailsQTY = @Qty, OrderDetailDate = @OrderDetailDate, OrderDetailsQTYReceived = 0, OrderDetailsItemPicked = 0 WHERE (OrderDetailID = @OrderDetailID)"
                Else
                    ' In this form the received quantity stays as it is. A line that had received
                    ' 5 of 10 and is then updated to 12 still shows 5 received, so received can
                    ' end up above or below the new quantity.
                    strsql = "UPDATE OrderDetail SET OrderDetailsQTY = @Qty, OrderDetailDate = @OrderDetailDate, OrderDetailsItemPicked = 0 WHERE (OrderDetailID = @OrderDetailID)"
                End If
                ' The Using disposes the command on both the normal path and the exception path,
                ' before control reaches the Catch.
                Using UpdateCommand As SqlCommand = SqlCommandFactory.Create(strsql, SqlConnection, Nothing)

                    ' AddWithValue infers the SQL type from the .NET value, so the Guid is sent as
                    ' a uniqueidentifier and compared by equality against OrderDetailID.
                    UpdateCommand.Parameters.AddWithValue("@OrderDetailID", guidDetailID)
                    ' The Decimal is sent as a SQL decimal. If the value does not fit the column,
                    ' the server error is caught below and the caller only sees a return of 0.
                    UpdateCommand.Parameters.AddWithValue("@Qty", decQty)
                    ' Now is the clock of the machine running this code, not the database server's
                    ' clock.
                    UpdateCommand.Parameters.AddWithValue("@OrderDetailDate", Now)

                    ' Assigning to the function name sets the return value without leaving the
                    ' block. The Using still disposes the command afterwards, and the count is
                    ' returned as ExecuteNonQuery reported it.
                    Update = UpdateCommand.ExecuteNonQuery()
                End Using

            Catch exp As Exception
                ' Only the exception text is logged and the error is swallowed. Every other method
                ' in this class rethrows wrapped in ApplicationException instead.
                Log.LogError(exp.ToString)
            End Try

        End Function
        ''' <summary>
        ''' Returns Guid.Empty when no row matches, and decQty then keeps the value the caller
        ''' passed in. Errors are logged and rethrown as ApplicationException with the original as
        ''' the inner exception. The product code is used as a LIKE pattern, so % and _
        ''' in it act as wildcards. If several lines match, the values of the last row read are
        ''' returned.
        ''' </summary>
        Friend Shared Function GetID(ByVal SqlConnection As SqlConnection, ByVal guidOrderID As Guid _
                                          , ByVal strProductCode As String, ByRef decQty As Decimal) As Guid

            ' The Try wraps both the query and the row reading. A failed conversion of a column
            ' value while reading also ends in the Catch.
            Try
                ' The query has no ORDER BY. When several lines of the order match the pattern,
                ' the order in which rows arrive is not fixed, so which one counts as the last row
                ' read can differ between runs.
                Using selectCommand As SqlCommand = SqlCommandFactory.Create("SELECT OrderDetailID, OrderDetailsQTY FROM OrderDetail WHERE (OrderID = @OrderID) And (ProductCode Like @ProductCode)", SqlConnection, Nothing)

                    With selectCommand
                        .Parameters.AddWithValue("@OrderID", guidOrderID)
                        ' If strProductCode is Nothing, the parameter's Value is Nothing and
                        ' ADO.NET treats it as not supplied. The query then fails and the caller
                        ' gets the ApplicationException from the Catch.
                        .Parameters.AddWithValue("@ProductCode", strProductCode)
                    End With

                    ' While this reader is open, the same connection cannot run another command
                    ' unless multiple active result sets are enabled. This matters if a caller
                    ' interleaves calls on one connection.
                    Using reader As SqlDataReader = selectCommand.ExecuteReader()
                        ' Every row is read and each row with a non-null ID overwrites both
                        ' outputs. For example, rows (A, 5) then (B, 8) return B with decQty 8.
                        While reader.Read()

                            ' Rows with a null OrderDetailID are skipped, so they never overwrite
                            ' a result already found.
                            If reader(0) IsNot DBNull.Value Then
                                ' The reader returns an Object, which is converted to Guid when it
                                ' is assigned to the function's return value.
                                GetID = reader("OrderDetailID")
                                ' If OrderDetailsQTY is NULL while the ID is not, converting
                                ' DBNull to Decimal throws and the caller gets the wrapped
                                ' exception. Because decQty is ByRef, a caller's variable may
                                ' already hold a quantity written from an earlier row when that
                                ' happens.
                                decQty = reader("OrderDetailsQTY")
                            End If

                        End While
                        ' Closing here frees the connection for the caller's next command on the
                        ' normal path. On an exception, the Using closes the reader instead.
                        reader.Close()
                    End Using
                End Using

            Catch exp As Exception
                ' The log receives the full exception text including the stack trace. The
                ' exception thrown next carries only exp.Message in its text.
                Log.LogError(exp.ToString)
                ' Callers that catch this wrapper reach the original SqlException or cast error
                ' through InnerException.
                Throw New ApplicationException("clsPCSOrderDetail.GetID: Error reading record from table ""OrderDetail"": " & exp.Message, exp)
            End Try

        End Function

        ''' <summary>
        ''' Inserts one order line and returns its new OrderDetailID. The ID is made here, not by
        ''' the database. Each argument that is Nothing or has no value is stored as NULL. Errors
        ''' are rethrown as ApplicationException with the original as the inner exception.
        ''' </summary>
        Friend Shared Function Insert(ByVal scConnection As SqlConnection, ByVal guidOrderID As Nullable(Of Guid), ByVal strProductCode As String, ByVal decOrderDetailsUnitPrice As Nullable(Of Decimal), ByVal decOrderDetailsQTYReceived As Nullable(Of Decimal), ByVal strOrderDetailsItemNote As String, ByVal decOrderDetailsQTYWeightReceived As Nullable(Of Decimal), ByVal decOrderDetailsQTY As Nullable(Of Decimal), ByVal strOrderDetailsItemType As String, ByVal blnOrderDetailsItemWeightBase As Nullable(Of Boolean), ByVal blnOrderDetailsItemPicked As Nullable(Of Boolean), ByVal blnOrderDetailsItemTax As Nullable(Of Boolean), ByVal dtOrderDetailDate As Nullable(Of Date), ByVal blnOrderDetailComplete As Nullable(Of Boolean), ByVal blnOrderDetailCommitted As Nullable(Of Boolean), ByVal blnOrderDetailIsAveCalc As Nullable(Of Boolean), ByVal decOrderDetailEstUnit As Nullable(Of Decimal), ByVal blnOrderDetailUpdatePrice As Nullable(Of Boolean)) As Guid
            ' The Try covers parameter building as well as execution, so an exception while adding
            ' any of the parameters is also wrapped by the Catch below.
            Try
                Dim strCommandText As String
                ' Eighteen columns and eighteen placeholders are listed in the same order.
                ' Parameters are matched by name, not position, so a new column needs both an
                ' entry in this text and a matching Parameters.Add below.
                strCommandText = "INSERT INTO [OrderDetail] ([OrderDetailID], [OrderID], [ProductCode], [OrderDetailsUnitPrice], [OrderDetailsQTYReceived], [OrderDetailsItemNote], [OrderDetailsQTYWeightReceived], [OrderDetailsQTY], [OrderDetailsItemType], [OrderDetailsItemWeightBase], [OrderDetailsItemPicked], [OrderDetailsItemTax], [OrderDetailDate], [OrderDetailComplete], [OrderDetailCommitted], [OrderDetailIsAveCalc], [OrderDetailEstUnit], [OrderDetailUpdatePrice]) VALUES (@OrderDetailID, @OrderID, @ProductCode, @OrderDetailsUnitPrice, @OrderDetailsQTYReceived, @OrderDetailsItemNote, @OrderDetailsQTYWeightReceived, @OrderDetailsQTY, @OrderDetailsItemType, @OrderDetailsItemWeightBase, @OrderDetailsItemPicked, @OrderDetailsItemTax, @OrderDetailDate, @OrderDetailComplete, @OrderDetailCommitted, @OrderDetailIsAveCalc, @OrderDetailEstUnit, @OrderDetailUpdatePrice)"
                ' The ID is set before the command runs so that the returned value is the one
                ' written to the row. If the insert fails, the exception means the caller never
                ' receives it.
                Insert = System.Guid.NewGuid
                ' No transaction is handed to the command here. The insert therefore stands on its
                ' own, unlike InsertOrderDetailEDI, which joins the caller's transaction.
                Using insertCommand As SqlCommand = SqlCommandFactory.Create(strCommandText, scConnection, Nothing)
                    With insertCommand
                        ' Every parameter in this method is added with an explicit SqlDbType
                        ' rather than inferred with AddWithValue as in Update and GetID. A value
                        ' of the wrong kind therefore fails conversion instead of silently
                        ' changing type.
                        .Parameters.Add("@OrderDetailID", SqlDbType.UniqueIdentifier).Value = Insert
                        ' ADO.NET treats a parameter whose Value is Nothing as not supplied and
                        ' the command fails, so a missing value has to be sent as DBNull.Value to
                        ' store NULL.
                        If Not guidOrderID.HasValue Then
                            .Parameters.Add("@OrderID", SqlDbType.UniqueIdentifier).Value = DBNull.Value
                        Else
                            ' Boxing a Nullable that has a value yields the plain Guid, so the
                            ' parameter receives the Guid itself and not a Nullable wrapper.
                            .Parameters.Add("@OrderID", SqlDbType.UniqueIdentifier).Value = guidOrderID
                        End If
                        If strProductCode Is Nothing Then
                            .Parameters.Add("@ProductCode", SqlDbType.NVarChar).Value = DBNull.Value
                        Else
                            ' No Size is set on the NVarChar parameter, so SqlClient takes it from
                            ' the string's length. An empty string is stored as an empty string,
                            ' not as NULL.
                            .Parameters.Add("@ProductCode", SqlDbType.NVarChar).Value = strProductCode
                        End If
                        If Not decOrderDetailsUnitPrice.HasValue Then
                            .Parameters.Add("@OrderDetailsUnitPrice", SqlDbType.Decimal).Value = DBNull.Value
                        Else
                            ' No precision or scale is set on the Decimal parameter, so they come
                            ' from the value. A value too large for the column raises a server
                            ' error that the Catch wraps.
                            .Parameters.Add("@OrderDetailsUnitPrice", SqlDbType.Decimal).Value = decOrderDetailsUnitPrice
                        End If
                        If Not decOrderDetailsQTYReceived.HasValue Then
                            .Parameters.Add("@OrderDetailsQTYReceived", SqlDbType.Decimal).Value = DBNull.Value
                        Else
                            ' The received quantity is taken as given. Insert does not check it
                            ' against OrderDetailsQTY, so a line can be created with more received
                            ' than ordered.
                            .Parameters.Add("@OrderDetailsQTYReceived", SqlDbType.Decimal).Value = decOrderDetailsQTYReceived
                        End If
                        If strOrderDetailsItemNote Is Nothing Then
                            .Parameters.Add("@OrderDetailsItemNote", SqlDbType.NVarChar).Value = DBNull.Value
                        Else
                            .Parameters.Add("@OrderDetailsItemNote", SqlDbType.NVarChar).Value = strOrderDetailsItemNote
                        End If
                        If Not decOrderDetailsQTYWeightReceived.HasValue Then
                            .Parameters.Add("@OrderDetailsQTYWeightReceived", SqlDbType.Decimal).Value = DBNull.Value
                        Else
                            .Parameters.Add("@OrderDetailsQTYWeightReceived", SqlDbType.Decimal).Value = decOrderDetailsQTYWeightReceived
                        End If
                        If Not decOrderDetailsQTY.HasValue Then
                            .Parameters.Add("@OrderDetailsQTY", SqlDbType.Decimal).Value = DBNull.Value
                        Else
                            .Parameters.Add("@OrderDetailsQTY", SqlDbType.Decimal).Value = decOrderDetailsQTY
                        End If
                        If strOrderDetailsItemType Is Nothing Then
                            .Parameters.Add("@OrderDetailsItemType", SqlDbType.NVarChar).Value = DBNull.Value
                        Else
                            .Parameters.Add("@OrderDetailsItemType", SqlDbType.NVarChar).Value = strOrderDetailsItemType
                        End If
                        If Not blnOrderDetailsItemWeightBase.HasValue Then
                            .Parameters.Add("@OrderDetailsItemWeightBase", SqlDbType.Bit).Value = DBNull.Value
                        Else
                            ' A Boolean sent as Bit is stored as 1 for True and 0 for False.
                            ' Nothing is stored as NULL, so each flag column can hold three
                            ' states.
                            .Parameters.Add("@OrderDetailsItemWeightBase", SqlDbType.Bit).Value = blnOrderDetailsItemWeightBase
                        End If
                        If Not blnOrderDetailsItemPicked.HasValue Then
                            .Parameters.Add("@OrderDetailsItemPicked", SqlDbType.Bit).Value = DBNull.Value
                        Else
                            .Parameters.Add("@OrderDetailsItemPicked", SqlDbType.Bit).Value = blnOrderDetailsItemPicked
                        End If
                        If Not blnOrderDetailsItemTax.HasValue Then
                            .Parameters.Add("@OrderDetailsItemTax", SqlDbType.Bit).Value = DBNull.Value
                        Else
                            .Parameters.Add("@OrderDetailsItemTax", SqlDbType.Bit).Value = blnOrderDetailsItemTax
                        End If
                        ' SQL Server datetime cannot hold dates before 1753 and rounds times to
                        ' about 3 milliseconds.
                        If Not dtOrderDetailDate.HasValue Then
                            .Parameters.Add("@OrderDetailDate", SqlDbType.DateTime).Value = DBNull.Value
                        Else
                            ' The date is stored exactly as the caller passes it. Unlike the
                            ' Function Update, which always stamps Now, Insert never fills in the
                            ' current time itself.
                            .Parameters.Add("@OrderDetailDate", SqlDbType.DateTime).Value = dtOrderDetailDate
                        End If
                        If Not blnOrderDetailComplete.HasValue Then
                            .Parameters.Add("@OrderDetailComplete", SqlDbType.Bit).Value = DBNull.Value
                        Else
                            .Parameters.Add("@OrderDetailComplete", SqlDbType.Bit).Value = blnOrderDetailComplete
                        End If
                        If Not blnOrderDetailCommitted.HasValue Then
                            .Parameters.Add("@OrderDetailCommitted", SqlDbType.Bit).Value = DBNull.Value
                        Else
                            .Parameters.Add("@OrderDetailCommitted", SqlDbType.Bit).Value = blnOrderDetailCommitted
                        End If
                        If Not blnOrderDetailIsAveCalc.HasValue Then
                            .Parameters.Add("@OrderDetailIsAveCalc", SqlDbType.Bit).Value = DBNull.Value
                        Else
                            .Parameters.Add("@OrderDetailIsAveCalc", SqlDbType.Bit).Value = blnOrderDetailIsAveCalc
                        End If
                        If Not decOrderDetailEstUnit.HasValue Then
                            .Parameters.Add("@OrderDetailEstUnit", SqlDbType.Decimal).Value = DBNull.Value
                        Else
                            .Parameters.Add("@OrderDetailEstUnit", SqlDbType.Decimal).Value = decOrderDetailEstUnit
                        End If
                        If Not blnOrderDetailUpdatePrice.HasValue Then
                            .Parameters.Add("@OrderDetailUpdatePrice", SqlDbType.Bit).Value = DBNull.Value
                        Else
                            .Parameters.Add("@OrderDetailUpdatePrice", SqlDbType.Bit).Value = blnOrderDetailUpdatePrice
                        End If
                        ' The row count from ExecuteNonQuery is not checked. Success is taken to
                        ' mean that no exception occurred, and the Guid assigned above is then
                        ' returned.
                        .ExecuteNonQuery()
                    End With
                End Using
            Catch ex As Exception
                ' Unlike GetID and the Function Update, this Catch does not log. Reporting the
                ' error is left to whoever catches the ApplicationException.
                Throw New ApplicationException("clsPCSOrderDetail.Insert: Error inserting record to table ""OrderDetail"": " & ex.Message, ex)
            End Try
        End Function
        ''' <summary>
        ''' Same as Insert, but it also stores ExternalLineNumber and runs inside the caller's
        ''' transaction. The line is committed or rolled back with the rest of that transaction, and
        ''' the caller owns the commit.
        ''' </summary>
        Friend Shared Function InsertOrderDetailEDI(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction, ByVal guidOrderID As Nullable(Of Guid), ByVal strProductCode As String, ByVal decOrderDetailsUnitPrice As Nullable(Of Decimal), ByVal decOrderDetailsQTYReceived As Nullable(Of Decimal), ByVal strOrderDetailsItemNote As String, ByVal decOrderDetailsQTYWeightReceived As Nullable(Of Decimal), ByVal decOrderDetailsQTY As Nullable(Of Decimal), ByVal strOrderDetailsItemType As String, ByVal blnOrderDetailsItemWeightBase As Nullable(Of Boolean), ByVal blnOrderDetailsItemPicked As Nullable(Of Boolean), ByVal blnOrderDetailsItemTax As Nullable(Of Boolean), ByVal dtOrderDetailDate As Nullable(Of Date), ByVal blnOrderDetailComplete As Nullable(Of Boolean), ByVal blnOrderDetailCommitted As Nullable(Of Boolean), ByVal blnOrderDetailIsAveCalc As Nullable(Of Boolean), ByVal decOrderDetailEstUnit As Nullable(Of Decimal), ByVal blnOrderDetailUpdatePrice As Nullable(Of Boolean), ByVal strExternalLineNumber As String) As Guid
            ' stTransaction must belong to scConnection. SqlClient refuses to run a command whose
            ' transaction was begun on a different connection, and that error is wrapped by the
            ' Catch below.
            Try
                Dim strCommandText As String
                ' Nineteen columns are listed: the same eighteen as in Insert, with
                ' ExternalLineNumber added last. Placeholders still match by name, so the order
                ' only needs to agree between the column list and the VALUES list.
                strCommandText = "INSERT INTO [OrderDetail] ([OrderDetailID], [OrderID], [ProductCode], [OrderDetailsUnitPrice], [OrderDetailsQTYReceived], [OrderDetailsItemNote], [OrderDetailsQTYWeightReceived], [OrderDetailsQTY], [OrderDetailsItemType], [OrderDetailsItemWeightBase], [OrderDetailsItemPicked], [OrderDetailsItemTax], [OrderDetailDate], [OrderDetailComplete], [OrderDetailCommitted], [OrderDetailIsAveCalc], [OrderDetailEstUnit], [OrderDetailUpdatePrice], [ExternalLineNumber]) VALUES (@OrderDetailID, @OrderID, @ProductCode, @OrderDetailsUnitPrice, @OrderDetailsQTYReceived, @OrderDetailsItemNote, @OrderDetailsQTYWeightReceived, @OrderDetailsQTY, @OrderDetailsItemType, @OrderDetailsItemWeightBase, @OrderDetailsItemPicked, @OrderDetailsItemTax, @OrderDetailDate, @OrderDetailComplete, @OrderDetailCommitted, @OrderDetailIsAveCalc, @OrderDetailEstUnit, @OrderDetailUpdatePrice, @ExternalLineNumber)"
                ' As in Insert, the ID is fixed before the command runs. The caller receives it
                ' only if the insert succeeds, and the row itself exists only once the caller
                ' commits.
                InsertOrderDetailEDI = System.Guid.NewGuid
                ' The transaction is passed to the command so the insert joins the caller's unit
                ' of work on this connection.
                Using insertCommand As SqlCommand = SqlCommandFactory.Create(strCommandText, scConnection, stTransaction)
                    With insertCommand
                        ' The parameter gets the Guid assigned above, so the returned ID and the
                        ' stored OrderDetailID are the same value.
                        .Parameters.Add("@OrderDetailID", SqlDbType.UniqueIdentifier).Value = InsertOrderDetailEDI
                        If Not guidOrderID.HasValue Then
                            .Parameters.Add("@OrderID", SqlDbType.UniqueIdentifier).Value = DBNull.Value
                        Else
                            .Parameters.Add("@OrderID", SqlDbType.UniqueIdentifier).Value = guidOrderID
                        End If
                        If strProductCode Is Nothing Then
                            .Parameters.Add("@ProductCode", SqlDbType.NVarChar).Value = DBNull.Value
                        Else
                            .Parameters.Add("@ProductCode", SqlDbType.NVarChar).Value = strProductCode
                        End If
                        If Not decOrderDetailsUnitPrice.HasValue Then
                            .Parameters.Add("@OrderDetailsUnitPrice", SqlDbType.Decimal).Value = DBNull.Value
                        Else
                            .Parameters.Add("@OrderDetailsUnitPrice", SqlDbType.Decimal).Value = decOrderDetailsUnitPrice
                        End If
                        If Not decOrderDetailsQTYReceived.HasValue Then
                            .Parameters.Add("@OrderDetailsQTYReceived", SqlDbType.Decimal).Value = DBNull.Value
                        Else
                            .Parameters.Add("@OrderDetailsQTYReceived", SqlDbType.Decimal).Value = decOrderDetailsQTYReceived
                        End If
                        If strOrderDetailsItemNote Is Nothing Then
                            .Parameters.Add("@OrderDetailsItemNote", SqlDbType.NVarChar).Value = DBNull.Value
                        Else
                            .Parameters.Add("@OrderDetailsItemNote", SqlDbType.NVarChar).Value = strOrderDetailsItemNote
                        End If
                        If Not decOrderDetailsQTYWeightReceived.HasValue Then
                            .Parameters.Add("@OrderDetailsQTYWeightReceived", SqlDbType.Decimal).Value = DBNull.Value
                        Else
                            .Parameters.Add("@OrderDetailsQTYWeightReceived", SqlDbType.Decimal).Value = decOrderDetailsQTYWeightReceived
                        End If
                        If Not decOrderDetailsQTY.HasValue Then
                            .Parameters.Add("@OrderDetailsQTY", SqlDbType.Decimal).Value = DBNull.Value
                        Else
                            .Parameters.Add("@OrderDetailsQTY", SqlDbType.Decimal).Value = decOrderDetailsQTY
                        End If
                        If strOrderDetailsItemType Is Nothing Then
                            .Parameters.Add("@OrderDetailsItemType", SqlDbType.NVarChar).Value = DBNull.Value
                        Else
                            .Parameters.Add("@OrderDetailsItemType", SqlDbType.NVarChar).Value = strOrderDetailsItemType
                        End If
                        If Not blnOrderDetailsItemWeightBase.HasValue Then
                            .Parameters.Add("@OrderDetailsItemWeightBase", SqlDbType.Bit).Value = DBNull.Value
                        Else
                            .Parameters.Add("@OrderDetailsItemWeightBase", SqlDbType.Bit).Value = blnOrderDetailsItemWeightBase
                        End If
                        If Not blnOrderDetailsItemPicked.HasValue Then
                            .Parameters.Add("@OrderDetailsItemPicked", SqlDbType.Bit).Value = DBNull.Value
                        Else
                            .Parameters.Add("@OrderDetailsItemPicked", SqlDbType.Bit).Value = blnOrderDetailsItemPicked
                        End If
                        If Not blnOrderDetailsItemTax.HasValue Then
                            .Parameters.Add("@OrderDetailsItemTax", SqlDbType.Bit).Value = DBNull.Value
                        Else
                            .Parameters.Add("@OrderDetailsItemTax", SqlDbType.Bit).Value = blnOrderDetailsItemTax
                        End If
                        If Not dtOrderDetailDate.HasValue Then
                            .Parameters.Add("@OrderDetailDate", SqlDbType.DateTime).Value = DBNull.Value
                        Else
                            .Parameters.Add("@OrderDetailDate", SqlDbType.DateTime).Value = dtOrderDetailDate
                        End If
                        If Not blnOrderDetailComplete.HasValue Then
                            .Parameters.Add("@OrderDetailComplete", SqlDbType.Bit).Value = DBNull.Value
                        Else
                            .Parameters.Add("@OrderDetailComplete", SqlDbType.Bit).Value = blnOrderDetailComplete
                        End If
                        If Not blnOrderDetailCommitted.HasValue Then
                            .Parameters.Add("@OrderDetailCommitted", SqlDbType.Bit).Value = DBNull.Value
                        Else
                            .Parameters.Add("@OrderDetailCommitted", SqlDbType.Bit).Value = blnOrderDetailCommitted
                        End If
                        If Not blnOrderDetailIsAveCalc.HasValue Then
                            .Parameters.Add("@OrderDetailIsAveCalc", SqlDbType.Bit).Value = DBNull.Value
                        Else
                            .Parameters.Add("@OrderDetailIsAveCalc", SqlDbType.Bit).Value = blnOrderDetailIsAveCalc
                        End If
                        If Not decOrderDetailEstUnit.HasValue Then
                            .Parameters.Add("@OrderDetailEstUnit", SqlDbType.Decimal).Value = DBNull.Value
                        Else
                            .Parameters.Add("@OrderDetailEstUnit", SqlDbType.Decimal).Value = decOrderDetailEstUnit
                        End If
                        If Not blnOrderDetailUpdatePrice.HasValue Then
                            .Parameters.Add("@OrderDetailUpdatePrice", SqlDbType.Bit).Value = DBNull.Value
                        Else
                            .Parameters.Add("@OrderDetailUpdatePrice", SqlDbType.Bit).Value = blnOrderDetailUpdatePrice
                        End If

                        ' Null handling is the same as for the other text columns: Nothing is
                        ' stored as NULL.
                        If strExternalLineNumber Is Nothing Then
                            .Parameters.Add("@ExternalLineNumber", SqlDbType.NVarChar).Value = DBNull.Value
                        Else
                            ' ExternalLineNumber is stored as text even when it looks numeric. A
                            ' value such as 001 keeps its leading zeros.
                            .Parameters.Add("@ExternalLineNumber", SqlDbType.NVarChar).Value = strExternalLineNumber
                        End If
                        ' Nothing here rolls back on failure. The exception propagates and the
                        ' caller must roll back stTransaction itself, which also discards any
                        ' other work done in that transaction.
                        .ExecuteNonQuery()
                    End With
                End Using
            Catch ex As Exception
                ' The wrapped exception keeps the original as InnerException, so a caller can
                ' still inspect the SqlException, for example a constraint error, before deciding
                ' to roll back.
                Throw New ApplicationException("clsPCSOrderDetail.Insert: Error inserting record to table ""OrderDetail"": " & ex.Message, ex)
            End Try
        End Function


        Friend Shared Sub Update(ByVal scConnection As SqlConnection, ByVal guidOrderDetailID As Guid, ByVal ParamArray aspParams() As SqlParameter)
            ' lstPars collects one fragment per parameter, in the order the parameters were given,
            ' and that order carries into the SET clause.
            Dim lstPars As New Collections.Generic.List(Of String)
            Dim strSetClause As String

            ' The Try covers the name check as well as the command, so a rejected parameter name
            ' reaches the caller as the InnerException of the Update wrapper.
            Try
                'Create update string
                For Each spParam As SqlParameter In aspParams
                    ' The name is used both as the placeholder and, once the @ is removed, as the
                    ' column. A name without @ is rejected before any SQL is sent, and the error
                    ' is wrapped by the Catch below.
                    If Not spParam.ParameterName.StartsWith("@") Then
                        Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & spParam.ParameterName)
                    Else
                        ' TrimStart removes every leading @, and the brackets quote the column
                        ' name. For example, @OrderDetailsQTY becomes "[OrderDetailsQTY] =
                        ' @OrderDetailsQTY".
                        lstPars.Add("[" & spParam.ParameterName.TrimStart("@"c) & "] = " & spParam.ParameterName)
                    End If
                Next
                ' With two parameters the clause reads "[A] = @A, [B] = @B".
                strSetClause = String.Join(", ", lstPars.ToArray)

                'Execute update command
                Using updateCommand As SqlCommand = SqlCommandFactory.Create("UPDATE [OrderDetail] " _
                        & "SET " & strSetClause & " " _
                        & "WHERE [OrderDetailID] = @OrderDetailID", scConnection, Nothing)

                    ' This parameter is added first and is always present, so no caller parameter
                    ' may also be named @OrderDetailID.
                    updateCommand.Parameters.Add("@OrderDetailID", SqlDbType.UniqueIdentifier).Value = guidOrderDetailID
                    ' A SqlParameter can belong to only one command's collection at a time, so
                    ' callers need fresh parameter objects for each call.
                    updateCommand.Parameters.AddRange(aspParams)
                    ' The row count is not checked. An OrderDetailID that matches no row updates
                    ' nothing and raises no error.
                    updateCommand.ExecuteNonQuery()

                End Using

            Catch ex As Exception
                ' The original exception, including the one thrown for a name without @, is kept
                ' as InnerException.
                Throw New ApplicationException("clsPCSOrderDetail.Update: Error updating record in table ""OrderDetail"": " & ex.Message, ex)
            End Try
        End Sub

        ''' <summary>
        ''' Deletes every line of the given order, not a single line. Zero matching rows is not an
        ''' error.
        ''' </summary>
        Friend Shared Sub DeleteOrderDetail(ByVal scConnection As SqlConnection, ByVal guidOrderID As Guid)

            ' The Try covers creating and running the command, so a failed delete reaches the
            ' caller only as a wrapped ApplicationException.
            Try
                ' No transaction is handed to the command. The lines are deleted on their own,
                ' apart from any change the caller makes to the order itself.
                Using deleteCommand As SqlCommand = SqlCommandFactory.Create("DELETE FROM [OrderDetail] " & _
                        "WHERE [OrderID] = @OrderID ", scConnection, Nothing)
                    ' AddWithValue sends the Guid as a uniqueidentifier, so every row whose
                    ' OrderID equals it is matched.
                    deleteCommand.Parameters.AddWithValue("@OrderID", guidOrderID)
                    ' The number of deleted rows is discarded, so the caller cannot tell an order
                    ' that had five lines from one that had none.
                    deleteCommand.ExecuteNonQuery()
                End Using
            Catch ex As Exception
                ' The original exception stays reachable through InnerException, for example to
                ' tell a constraint error from a lost connection.
                Throw New ApplicationException("clsPCSOrderDetail.DeleteOrderDetail: Error deleting data from table ""OrdersDetail\"": " & ex.Message, ex)
            End Try

        End Sub
    End Class
End Namespace
