' Shared data-access helpers for the Bag table: one lookup that turns a BagID into its BagGuid,
' and several ways to insert a single Bag row. The Insert overloads take each column as its own
' argument and map unset Nullable values and a Nothing note to DBNull. InsertAutoKeys and
' InsertManualKeys copy every column straight from a clsDrBag row instead. Every command is built
' by SqlCommandFactory.Create on the caller's connection, and only the last overload passes a
' transaction. Insert failures surface as ApplicationException, with ThreadAbortException rethrown
' as is, while GetID logs any error and returns Guid.Empty.
Imports Valtatia.Logging
Imports System.Data.SqlClient


Partial Public Class clsBag


    ''' <summary>
    ''' Looks up the BagGuid of the record identified by the given bag ID.
    ''' </summary>
    ''' <param name="strBagID">The value for the ID field to search for.</param>
    ''' <returns>The BagGuid of the record if found, or an empty Guid otherwise.</returns>
    ''' <remarks>Errors are logged and an empty Guid is returned.</remarks>
    Friend Shared Function GetID(SqlConnection As SqlClient.SqlConnection, strBagID As String) As Guid

        ' Guid is a value type, so this starts as Guid.Empty and stays that way when no row
        ' matches, when every matching value is NULL, or when an exception is caught.
        Dim lngReturn As Guid

        Try


            ' The query filters on BagID only and has no ORDER BY, and nothing here makes BagID
            ' unique, so the reader may return several rows in no set order.
            Dim sSQL As String = "SELECT BagGuid FROM Bag WHERE (BagID = @BagID)"
            Using cmdToExecute As SqlClient.SqlCommand = SqlCommandFactory.Create(sSQL, SqlConnection, Nothing)

                ' AddWithValue infers the parameter type from the .NET value, so a String becomes
                ' NVarChar. If strBagID is Nothing the parameter carries no value, SqlClient
                ' rejects the command, and the error ends up in the catch below.
                cmdToExecute.Parameters.AddWithValue("@BagID", strBagID)

                Using drResults As SqlDataReader = cmdToExecute.ExecuteReader

                    ' Every row is read and each non-null value overwrites the previous one, so
                    ' the last non-null row wins. For example, rows A then NULL give A, and rows A
                    ' then B give B.
                    While drResults.Read
                        ' Without this check, assigning DBNull to a Guid would throw an invalid
                        ' cast, which would be logged and turn the result into Guid.Empty.
                        If drResults(0) IsNot System.DBNull.Value Then
                            ' drResults(0) is an Object, and this assignment relies on implicit
                            ' conversion from the boxed uniqueidentifier value to Guid.
                            lngReturn = drResults(0)
                        End If
                    End While
                    drResults.Close()

                End Using

            End Using
        Catch ex As Exception
            ' The full exception text, including the stack, goes to the log and is not rethrown.
            ' Callers therefore get the same Guid.Empty for "not found" and for a failed query.
            Log.LogError(ex.ToString)
        End Try

        Return lngReturn

    End Function
    ''' <summary>
    ''' The caller supplies the BagGuid key, and the row is inserted with no transaction. BagID,
    ''' ProductCode, BagWeight and LocationID are sent exactly as given. Each other column becomes
    ''' NULL when its Nullable argument has no value, or when strBagNote is Nothing.
    ''' </summary>
    Friend Shared Sub Insert(scConnection As SqlConnection, guidBagGuid As Guid, strBagID As String, guidSampleGuid As Nullable(Of Guid), strProductCode As String, decBagWeight As Decimal, guidLocationID As Guid, guidLoadingDetailID As Nullable(Of Guid), guidTruckID As Nullable(Of Guid), guidOrderDetailID As Nullable(Of Guid), guidStatusID As Nullable(Of Guid), strBagNote As String, guidTrailerID As Nullable(Of Guid), blnIsManuallyCreated As Nullable(Of Boolean), decBagFC As Nullable(Of Decimal))

        'Add the parameters to the SQL for the insert command
        Try
            Using cmdToExecute As SqlCommand = SqlCommandFactory.Create("INSERT INTO [Bag] ([BagGuid], [BagID], [SampleGuid], [ProductCode], [BagWeight], [LocationID], [LoadingDetailID], [TruckID], [OrderDetailID], [StatusID], [BagNote], [TrailerID], [IsManuallyCreated], [BagFC]) VALUES (@BagGuid, @BagID, @SampleGuid, @ProductCode, @BagWeight, @LocationID, @LoadingDetailID, @TruckID, @OrderDetailID, @StatusID, @BagNote, @TrailerID, @IsManuallyCreated, @BagFC)", scConnection, Nothing)
                ' Parameters are added with an explicit SqlDbType rather than inferred, so a
                ' DBNull value still carries a column type. The parameter names must match the
                ' placeholders in the INSERT text one for one.
                cmdToExecute.Parameters.Add("@BagGuid", SqlDbType.UniqueIdentifier).Value = guidBagGuid
                ' No size is given for NVarChar, so SqlClient sizes it from the value. A Nothing
                ' strBagID leaves the parameter without a value and makes the insert fail, and
                ' that failure is wrapped below.
                cmdToExecute.Parameters.Add("@BagID", SqlDbType.NVarChar).Value = strBagID
                ' When HasValue is False, DBNull.Value is sent so the column is stored as NULL.
                ' Otherwise the boxed Nullable yields its underlying Guid.
                If Not guidSampleGuid.HasValue Then
                    cmdToExecute.Parameters.Add("@SampleGuid", SqlDbType.UniqueIdentifier).Value = System.DBNull.Value
                Else
                    cmdToExecute.Parameters.Add("@SampleGuid", SqlDbType.UniqueIdentifier).Value = guidSampleGuid
                End If
                ' ProductCode gets no Nothing check, unlike BagNote, so a Nothing value here fails
                ' the insert instead of storing NULL.
                cmdToExecute.Parameters.Add("@ProductCode", SqlDbType.NVarChar).Value = strProductCode
                cmdToExecute.Parameters.Add("@BagWeight", SqlDbType.Decimal).Value = decBagWeight
                cmdToExecute.Parameters.Add("@LocationID", SqlDbType.UniqueIdentifier).Value = guidLocationID
                If Not guidLoadingDetailID.HasValue Then
                    cmdToExecute.Parameters.Add("@LoadingDetailID", SqlDbType.UniqueIdentifier).Value = System.DBNull.Value
                Else
                    cmdToExecute.Parameters.Add("@LoadingDetailID", SqlDbType.UniqueIdentifier).Value = guidLoadingDetailID
                End If
                If Not guidTruckID.HasValue Then
                    cmdToExecute.Parameters.Add("@TruckID", SqlDbType.UniqueIdentifier).Value = System.DBNull.Value
                Else
                    cmdToExecute.Parameters.Add("@TruckID", SqlDbType.UniqueIdentifier).Value = guidTruckID
                End If
                If Not guidOrderDetailID.HasValue Then
                    cmdToExecute.Parameters.Add("@OrderDetailID", SqlDbType.UniqueIdentifier).Value = System.DBNull.Value
                Else
                    cmdToExecute.Parameters.Add("@OrderDetailID", SqlDbType.UniqueIdentifier).Value = guidOrderDetailID
                End If
                If Not guidStatusID.HasValue Then
                    cmdToExecute.Parameters.Add("@StatusID", SqlDbType.UniqueIdentifier).Value = System.DBNull.Value
                Else
                    cmdToExecute.Parameters.Add("@StatusID", SqlDbType.UniqueIdentifier).Value = guidStatusID
                End If
                ' String is a reference type, so the test is Is Nothing rather than HasValue. An
                ' empty string is sent as an empty string, not NULL.
                If strBagNote Is Nothing Then
                    cmdToExecute.Parameters.Add("@BagNote", SqlDbType.NVarChar).Value = System.DBNull.Value
                Else
                    cmdToExecute.Parameters.Add("@BagNote", SqlDbType.NVarChar).Value = strBagNote
                End If
                If Not guidTrailerID.HasValue Then
                    cmdToExecute.Parameters.Add("@TrailerID", SqlDbType.UniqueIdentifier).Value = System.DBNull.Value
                Else
                    cmdToExecute.Parameters.Add("@TrailerID", SqlDbType.UniqueIdentifier).Value = guidTrailerID
                End If
                ' True is stored as 1 and False as 0, while an unset value stores NULL.
                If Not blnIsManuallyCreated.HasValue Then
                    cmdToExecute.Parameters.Add("@IsManuallyCreated", SqlDbType.Bit).Value = System.DBNull.Value
                Else
                    cmdToExecute.Parameters.Add("@IsManuallyCreated", SqlDbType.Bit).Value = blnIsManuallyCreated
                End If
                ' No precision or scale is set on this Decimal parameter, so SqlClient derives
                ' them from the value passed.
                If Not decBagFC.HasValue Then
                    cmdToExecute.Parameters.Add("@BagFC", SqlDbType.Decimal).Value = System.DBNull.Value
                Else
                    cmdToExecute.Parameters.Add("@BagFC", SqlDbType.Decimal).Value = decBagFC
                End If
                ' The affected-row count is discarded. A constraint violation, such as a duplicate
                ' key, raises a SqlException that the generic catch below wraps.
                cmdToExecute.ExecuteNonQuery()
            End Using
        Catch ex As System.Threading.ThreadAbortException
            ' Rethrowing with a bare Throw keeps a thread abort as it is, with its original stack,
            ' instead of letting the generic catch wrap it in ApplicationException.
            Throw
        Catch ex As Exception
            ' The original exception is kept as InnerException, and its message is appended after
            ' the table name, so callers can still inspect the underlying SqlException.
            Throw New System.ApplicationException("clsDBBag.Insert: Error inserting record to table ""Bag"": " & ex.Message, ex)
        End Try

    End Sub


    ''' <summary>
    ''' This overload matches the Sub above but creates the BagGuid itself and returns it. The
    ''' caller only receives a key when the insert succeeded, because any failure throws before the
    ''' Return.
    ''' </summary>
    Friend Shared Function Insert(scConnection As SqlConnection, strBagID As String, guidSampleGuid As Nullable(Of Guid), strProductCode As String, decBagWeight As Decimal, guidLocationID As Guid, guidLoadingDetailID As Nullable(Of Guid), guidTruckID As Nullable(Of Guid), guidOrderDetailID As Nullable(Of Guid), guidStatusID As Nullable(Of Guid), strBagNote As String, guidTrailerID As Nullable(Of Guid), blnIsManuallyCreated As Nullable(Of Boolean), decBagFC As Nullable(Of Decimal)) As Guid

        'Add the parameters to the SQL for the insert command
        Dim sSQL As String

        Dim guidBagGuid_ As Guid
        Try
            sSQL = "INSERT INTO [Bag] ([BagGuid], [BagID], [SampleGuid], [ProductCode], [BagWeight], [LocationID], [LoadingDetailID], [TruckID], [OrderDetailID], [StatusID], [BagNote], [TrailerID], [IsManuallyCreated], [BagFC]) VALUES (@BagGuid, @BagID, @SampleGuid, @ProductCode, @BagWeight, @LocationID, @LoadingDetailID, @TruckID, @OrderDetailID, @StatusID, @BagNote, @TrailerID, @IsManuallyCreated, @BagFC)"
            ' The key is generated on the client before the command runs, so it can be returned
            ' without reading anything back from the database.
            guidBagGuid_ = Guid.NewGuid
            ' Nothing is passed as the transaction, so this insert runs in whatever context
            ' SqlCommandFactory.Create sets up for a Nothing transaction.
            Using cmdToExecute As SqlCommand = SqlCommandFactory.Create(sSQL, scConnection, Nothing)
                cmdToExecute.Parameters.Add("@BagGuid", SqlDbType.UniqueIdentifier).Value = guidBagGuid_
                cmdToExecute.Parameters.Add("@BagID", SqlDbType.NVarChar).Value = strBagID
                ' Same NULL mapping as the first overload: an unset Nullable sends DBNull, and a
                ' set one sends its value.
                If Not guidSampleGuid.HasValue Then
                    cmdToExecute.Parameters.Add("@SampleGuid", SqlDbType.UniqueIdentifier).Value = System.DBNull.Value
                Else
                    cmdToExecute.Parameters.Add("@SampleGuid", SqlDbType.UniqueIdentifier).Value = guidSampleGuid
                End If
                cmdToExecute.Parameters.Add("@ProductCode", SqlDbType.NVarChar).Value = strProductCode
                cmdToExecute.Parameters.Add("@BagWeight", SqlDbType.Decimal).Value = decBagWeight
                cmdToExecute.Parameters.Add("@LocationID", SqlDbType.UniqueIdentifier).Value = guidLocationID
                If Not guidLoadingDetailID.HasValue Then
                    cmdToExecute.Parameters.Add("@LoadingDetailID", SqlDbType.UniqueIdentifier).Value = System.DBNull.Value
                Else
                    cmdToExecute.Parameters.Add("@LoadingDetailID", SqlDbType.UniqueIdentifier).Value = guidLoadingDetailID
                End If
                If Not guidTruckID.HasValue Then
                    cmdToExecute.Parameters.Add("@TruckID", SqlDbType.UniqueIdentifier).Value = System.DBNull.Value
                Else
                    cmdToExecute.Parameters.Add("@TruckID", SqlDbType.UniqueIdentifier).Value = guidTruckID
                End If
                If Not guidOrderDetailID.HasValue Then
                    cmdToExecute.Parameters.Add("@OrderDetailID", SqlDbType.UniqueIdentifier).Value = System.DBNull.Value
                Else
                    cmdToExecute.Parameters.Add("@OrderDetailID", SqlDbType.UniqueIdentifier).Value = guidOrderDetailID
                End If
                If Not guidStatusID.HasValue Then
                    cmdToExecute.Parameters.Add("@StatusID", SqlDbType.UniqueIdentifier).Value = System.DBNull.Value
                Else
                    cmdToExecute.Parameters.Add("@StatusID", SqlDbType.UniqueIdentifier).Value = guidStatusID
                End If
                ' A Nothing note is stored as NULL, while an empty string is stored as an empty
                ' string.
                If strBagNote Is Nothing Then
                    cmdToExecute.Parameters.Add("@BagNote", SqlDbType.NVarChar).Value = System.DBNull.Value
                Else
                    cmdToExecute.Parameters.Add("@BagNote", SqlDbType.NVarChar).Value = strBagNote
                End If
                If Not guidTrailerID.HasValue Then
                    cmdToExecute.Parameters.Add("@TrailerID", SqlDbType.UniqueIdentifier).Value = System.DBNull.Value
                Else
                    cmdToExecute.Parameters.Add("@TrailerID", SqlDbType.UniqueIdentifier).Value = guidTrailerID
                End If
                If Not blnIsManuallyCreated.HasValue Then
                    cmdToExecute.Parameters.Add("@IsManuallyCreated", SqlDbType.Bit).Value = System.DBNull.Value
                Else
                    cmdToExecute.Parameters.Add("@IsManuallyCreated", SqlDbType.Bit).Value = blnIsManuallyCreated
                End If
                If Not decBagFC.HasValue Then
                    cmdToExecute.Parameters.Add("@BagFC", SqlDbType.Decimal).Value = System.DBNull.Value
                Else
                    cmdToExecute.Parameters.Add("@BagFC", SqlDbType.Decimal).Value = decBagFC
                End If
                ' If this throws, guidBagGuid_ has already been generated but is never returned,
                ' because control leaves through the wrapped exception.
                cmdToExecute.ExecuteNonQuery()
            End Using
        Catch ex As System.Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            Throw New System.ApplicationException("clsDBBag.Insert: Error inserting record to table ""Bag"": " & ex.Message, ex)
        End Try

        ' Reaching this line means ExecuteNonQuery completed, so the returned Guid is the key of
        ' the row just written.
        Return guidBagGuid_

    End Function


    ''' <summary>
    ''' Takes every column value except the key from drRow, generates a new BagGuid, and writes that
    ''' key back into the row once the insert has run.
    ''' </summary>
    Friend Shared Sub InsertAutoKeys(scConnection As SqlConnection, drRow As clsDrBag)
        Dim sSQL As String
        Dim guidBagGuid As Guid

        'Add the parameters to the SQL for the insert command
        Try
            'new Guid, all keys are auto generated
            sSQL = "INSERT INTO [Bag] ([BagGuid], [BagID], [SampleGuid], [ProductCode], [BagWeight], [LocationID], [LoadingDetailID], [TruckID], [OrderDetailID], [StatusID], [BagNote], [TrailerID], [IsManuallyCreated], [BagFC]) VALUES (@BagGuid, @BagID, @SampleGuid, @ProductCode, @BagWeight, @LocationID, @LoadingDetailID, @TruckID, @OrderDetailID, @StatusID, @BagNote, @TrailerID, @IsManuallyCreated, @BagFC)"
            ' Any BagGuid already held in drRow is ignored and replaced by this new value.
            guidBagGuid = Guid.NewGuid
            Using cmdToExecute As SqlCommand = SqlCommandFactory.Create(sSQL, scConnection, Nothing)
                cmdToExecute.Parameters.Add("@BagGuid", SqlDbType.UniqueIdentifier).Value = guidBagGuid
                ' Values are passed through from drRow unchanged, with none of the
                ' Nothing-to-DBNull mapping the Insert overloads do. Each of these column names
                ' must be readable from drRow, or the lookup throws and the error is wrapped
                ' below.
                cmdToExecute.Parameters.Add("@BagID", SqlDbType.NVarChar).Value = drRow("BagID")
                cmdToExecute.Parameters.Add("@SampleGuid", SqlDbType.UniqueIdentifier).Value = drRow("SampleGuid")
                cmdToExecute.Parameters.Add("@ProductCode", SqlDbType.NVarChar).Value = drRow("ProductCode")
                cmdToExecute.Parameters.Add("@BagWeight", SqlDbType.Decimal).Value = drRow("BagWeight")
                cmdToExecute.Parameters.Add("@LocationID", SqlDbType.UniqueIdentifier).Value = drRow("LocationID")
                cmdToExecute.Parameters.Add("@LoadingDetailID", SqlDbType.UniqueIdentifier).Value = drRow("LoadingDetailID")
                cmdToExecute.Parameters.Add("@TruckID", SqlDbType.UniqueIdentifier).Value = drRow("TruckID")
                cmdToExecute.Parameters.Add("@OrderDetailID", SqlDbType.UniqueIdentifier).Value = drRow("OrderDetailID")
                cmdToExecute.Parameters.Add("@StatusID", SqlDbType.UniqueIdentifier).Value = drRow("StatusID")
                cmdToExecute.Parameters.Add("@BagNote", SqlDbType.NVarChar).Value = drRow("BagNote")
                cmdToExecute.Parameters.Add("@TrailerID", SqlDbType.UniqueIdentifier).Value = drRow("TrailerID")
                cmdToExecute.Parameters.Add("@IsManuallyCreated", SqlDbType.Bit).Value = drRow("IsManuallyCreated")
                cmdToExecute.Parameters.Add("@BagFC", SqlDbType.Decimal).Value = drRow("BagFC")
                ' The assignment that follows runs only after ExecuteNonQuery returns, so drRow
                ' receives the new key only when the row was written. A failed insert leaves the
                ' row's previous BagGuid in place.
                cmdToExecute.ExecuteNonQuery()
                'return new values
                drRow("BagGuid") = guidBagGuid
            End Using
        Catch ex As System.Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            ' The original exception is kept as InnerException, and its message is appended to the
            ' prefix.
            Throw New System.ApplicationException("clsDBBag.InsertAutoKeys: Error inserting record to table ""Bag"": " & ex.Message, ex)
        End Try

    End Sub


    ''' <summary>
    ''' Inserts drRow using the BagGuid it already holds. The row is only read, never modified, and
    ''' the connection is used with no transaction.
    ''' </summary>
    Friend Shared Sub InsertManualKeys(scConnection As SqlConnection, drRow As clsDrBag)
        Dim sSQL As String

        'Add the parameters to the SQL for the insert command
        Try
            sSQL = "INSERT INTO [Bag] ([BagGuid], [BagID], [SampleGuid], [ProductCode], [BagWeight], [LocationID], [LoadingDetailID], [TruckID], [OrderDetailID], [StatusID], [BagNote], [TrailerID], [IsManuallyCreated], [BagFC]) VALUES (@BagGuid, @BagID, @SampleGuid, @ProductCode, @BagWeight, @LocationID, @LoadingDetailID, @TruckID, @OrderDetailID, @StatusID, @BagNote, @TrailerID, @IsManuallyCreated, @BagFC)"
            Using cmdToExecute As SqlCommand = SqlCommandFactory.Create(sSQL, scConnection, Nothing)
                ' The key comes from the row, so the caller must set BagGuid before calling. A
                ' value that already exists in the table would fail the insert if the key is
                ' constrained.
                cmdToExecute.Parameters.Add("@BagGuid", SqlDbType.UniqueIdentifier).Value = drRow("BagGuid")
                cmdToExecute.Parameters.Add("@BagID", SqlDbType.NVarChar).Value = drRow("BagID")
                cmdToExecute.Parameters.Add("@SampleGuid", SqlDbType.UniqueIdentifier).Value = drRow("SampleGuid")
                cmdToExecute.Parameters.Add("@ProductCode", SqlDbType.NVarChar).Value = drRow("ProductCode")
                cmdToExecute.Parameters.Add("@BagWeight", SqlDbType.Decimal).Value = drRow("BagWeight")
                cmdToExecute.Parameters.Add("@LocationID", SqlDbType.UniqueIdentifier).Value = drRow("LocationID")
                cmdToExecute.Parameters.Add("@LoadingDetailID", SqlDbType.UniqueIdentifier).Value = drRow("LoadingDetailID")
                cmdToExecute.Parameters.Add("@TruckID", SqlDbType.UniqueIdentifier).Value = drRow("TruckID")
                cmdToExecute.Parameters.Add("@OrderDetailID", SqlDbType.UniqueIdentifier).Value = drRow("OrderDetailID")
                cmdToExecute.Parameters.Add("@StatusID", SqlDbType.UniqueIdentifier).Value = drRow("StatusID")
                cmdToExecute.Parameters.Add("@BagNote", SqlDbType.NVarChar).Value = drRow("BagNote")
                cmdToExecute.Parameters.Add("@TrailerID", SqlDbType.UniqueIdentifier).Value = drRow("TrailerID")
                cmdToExecute.Parameters.Add("@IsManuallyCreated", SqlDbType.Bit).Value = drRow("IsManuallyCreated")
                cmdToExecute.Parameters.Add("@BagFC", SqlDbType.Decimal).Value = drRow("BagFC")
                ' The affected-row count is discarded, and any database error goes to the generic
                ' catch below.
                cmdToExecute.ExecuteNonQuery()
            End Using
        Catch ex As System.Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            ' The original exception is kept as InnerException, and its message is appended to the
            ' prefix.
            Throw New System.ApplicationException("clsDBBag.Insert: Error inserting record to table ""Bag"": " & ex.Message, ex)
        End Try

    End Sub


    ''' <summary>
    ''' Like the key-generating Insert, but the command runs inside stTransaction. Commit or
    ''' rollback is left to the caller, so the returned key names a row that becomes durable only
    ''' when that transaction commits.
    ''' </summary>
    Friend Shared Function Insert(scConnection As SqlConnection, stTransaction As SqlTransaction, strBagID As String, guidSampleGuid As Nullable(Of Guid), strProductCode As String, decBagWeight As Decimal, guidLocationID As Guid, guidLoadingDetailID As Nullable(Of Guid), guidTruckID As Nullable(Of Guid), guidOrderDetailID As Nullable(Of Guid), guidStatusID As Nullable(Of Guid), strBagNote As String, guidTrailerID As Nullable(Of Guid), blnIsManuallyCreated As Nullable(Of Boolean), decBagFC As Nullable(Of Decimal)) As Guid

        Dim sSQL As String
        ' The key is created on the client, as in the other key-generating overloads, so no
        ' read-back query is needed inside the transaction.
        Dim guidBagGuid As Guid

        'Add the parameters to the SQL for the insert command
        Try
            sSQL = "INSERT INTO [Bag] ([BagGuid], [BagID], [SampleGuid], [ProductCode], [BagWeight], [LocationID], [LoadingDetailID], [TruckID], [OrderDetailID], [StatusID], [BagNote], [TrailerID], [IsManuallyCreated], [BagFC]) VALUES (@BagGuid, @BagID, @SampleGuid, @ProductCode, @BagWeight, @LocationID, @LoadingDetailID, @TruckID, @OrderDetailID, @StatusID, @BagNote, @TrailerID, @IsManuallyCreated, @BagFC)"
            guidBagGuid = Guid.NewGuid
            ' This is the only call here that passes a real transaction to
            ' SqlCommandFactory.Create. SqlClient requires a command on a connection with a
            ' pending local transaction to be enlisted in it.
            Using cmdToExecute As SqlCommand = SqlCommandFactory.Create(sSQL, scConnection, stTransaction)
                cmdToExecute.Parameters.Add("@BagGuid", SqlDbType.UniqueIdentifier).Value = guidBagGuid
                cmdToExecute.Parameters.Add("@BagID", SqlDbType.NVarChar).Value = strBagID
                ' Each optional column follows the same rule as before: an unset Nullable sends
                ' DBNull, and a set one sends its value.
                If Not guidSampleGuid.HasValue Then
                    cmdToExecute.Parameters.Add("@SampleGuid", SqlDbType.UniqueIdentifier).Value = System.DBNull.Value
                Else
                    cmdToExecute.Parameters.Add("@SampleGuid", SqlDbType.UniqueIdentifier).Value = guidSampleGuid
                End If
                cmdToExecute.Parameters.Add("@ProductCode", SqlDbType.NVarChar).Value = strProductCode
                cmdToExecute.Parameters.Add("@BagWeight", SqlDbType.Decimal).Value = decBagWeight
                cmdToExecute.Parameters.Add("@LocationID", SqlDbType.UniqueIdentifier).Value = guidLocationID
                If Not guidLoadingDetailID.HasValue Then
                    cmdToExecute.Parameters.Add("@LoadingDetailID", SqlDbType.UniqueIdentifier).Value = System.DBNull.Value
                Else
                    cmdToExecute.Parameters.Add("@LoadingDetailID", SqlDbType.UniqueIdentifier).Value = guidLoadingDetailID
                End If
                If Not guidTruckID.HasValue Then
                    cmdToExecute.Parameters.Add("@TruckID", SqlDbType.UniqueIdentifier).Value = System.DBNull.Value
                Else
                    cmdToExecute.Parameters.Add("@TruckID", SqlDbType.UniqueIdentifier).Value = guidTruckID
                End If
                If Not guidOrderDetailID.HasValue Then
                    cmdToExecute.Parameters.Add("@OrderDetailID", SqlDbType.UniqueIdentifier).Value = System.DBNull.Value
                Else
                    cmdToExecute.Parameters.Add("@OrderDetailID", SqlDbType.UniqueIdentifier).Value = guidOrderDetailID
                End If
                If Not guidStatusID.HasValue Then
                    cmdToExecute.Parameters.Add("@StatusID", SqlDbType.UniqueIdentifier).Value = System.DBNull.Value
                Else
                    cmdToExecute.Parameters.Add("@StatusID", SqlDbType.UniqueIdentifier).Value = guidStatusID
                End If
                ' A Nothing note is stored as NULL, while an empty string is stored as an empty
                ' string.
                If strBagNote Is Nothing Then
                    cmdToExecute.Parameters.Add("@BagNote", SqlDbType.NVarChar).Value = System.DBNull.Value
                Else
                    cmdToExecute.Parameters.Add("@BagNote", SqlDbType.NVarChar).Value = strBagNote
                End If
                If Not guidTrailerID.HasValue Then
                    cmdToExecute.Parameters.Add("@TrailerID", SqlDbType.UniqueIdentifier).Value = System.DBNull.Value
                Else
                    cmdToExecute.Parameters.Add("@TrailerID", SqlDbType.UniqueIdentifier).Value = guidTrailerID
                End If
                If Not blnIsManuallyCreated.HasValue Then
                    cmdToExecute.Parameters.Add("@IsManuallyCreated", SqlDbType.Bit).Value = System.DBNull.Value
                Else
                    cmdToExecute.Parameters.Add("@IsManuallyCreated", SqlDbType.Bit).Value = blnIsManuallyCreated
                End If
                If Not decBagFC.HasValue Then
                    cmdToExecute.Parameters.Add("@BagFC", SqlDbType.Decimal).Value = System.DBNull.Value
                Else
                    cmdToExecute.Parameters.Add("@BagFC", SqlDbType.Decimal).Value = decBagFC
                End If
                ' A failure here does not roll back stTransaction. The wrapped exception
                ' propagates, and the caller decides what happens to the transaction.
                cmdToExecute.ExecuteNonQuery()
            End Using
        Catch ex As System.Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            ' The original exception is kept as InnerException, and its message is appended after
            ' the table name.
            Throw New System.ApplicationException("clsDBBag.Insert: Error inserting record to table ""Bag"": " & ex.Message, ex)
        End Try

        ' The returned Guid is only useful once the caller commits, because a rollback discards
        ' the row it refers to.
        Return guidBagGuid

    End Function

End Class
