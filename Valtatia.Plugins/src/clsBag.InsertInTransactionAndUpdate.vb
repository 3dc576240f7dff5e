' Writes rows of the Bag table through parameterized INSERT and UPDATE statements, each built by
' SqlCommandFactory.Create from fixed SQL text plus the caller's connection and, where given, a
' transaction. Inserts come from explicit values, or from a clsDrBag row either with a key
' generated here and written back to the row or with the key the row already holds. Updates
' replace every non-key column by explicit values or row values, or set only the columns named by
' caller-supplied SqlParameter objects. The caller owns the connection and any transaction;
' nothing here opens, commits or rolls back. Each failure except ThreadAbortException is rethrown
' as an ApplicationException that keeps the original as InnerException.
Imports System.Data.SqlClient

Partial Public Class clsBag

#Region "Insert records"

#Region "WriteXml"
#End Region

#Region "Insert"

    ''' <summary>
    ''' Inserts one Bag row from explicit values inside the caller's transaction. Nullable arguments
    ''' and strBagNote become SQL NULL when empty. strBagID and strProductCode get no such mapping,
    ''' so callers must pass non-Nothing strings. SqlClient treats a parameter whose Value is
    ''' Nothing as not supplied, and the statement then fails.
    ''' </summary>
    Friend Shared Sub Insert(scConnection As SqlConnection, stTransaction As SqlTransaction, guidBagGuid As Guid, strBagID As String, guidSampleGuid As Guid?, strProductCode As String, decBagWeight As Decimal, guidLocationID As Guid, guidLoadingDetailID As Guid?, guidTruckID As Guid?, guidOrderDetailID As Guid?, guidStatusID As Guid?, strBagNote As String, guidTrailerID As Guid?, blnIsManuallyCreated As Boolean?, decBagFC As Decimal?)

        Try

            ' The column list and the VALUES list pair up by position, so a column added or moved
            ' in one must be matched in the other. Each @name also needs exactly one
            ' Parameters.Add below.
            Using scCmd As SqlCommand = SqlCommandFactory.Create("INSERT INTO [Bag] ([BagGuid], [BagID], [SampleGuid], [ProductCode], [BagWeight], [LocationID], [LoadingDetailID], [TruckID], [OrderDetailID], [StatusID], [BagNote], [TrailerID], [IsManuallyCreated], [BagFC]) VALUES (@BagGuid, @BagID, @SampleGuid, @ProductCode, @BagWeight, @LocationID, @LoadingDetailID, @TruckID, @OrderDetailID, @StatusID, @BagNote, @TrailerID, @IsManuallyCreated, @BagFC)", scConnection, stTransaction)

                ' The key is supplied by the caller rather than generated, so a caller inserting
                ' the same guidBagGuid twice gets whatever the table does with a repeated value.
                scCmd.Parameters.Add("@BagGuid", SqlDbType.UniqueIdentifier).Value = guidBagGuid

                scCmd.Parameters.Add("@BagID", SqlDbType.NVarChar).Value = strBagID

                ' An empty Nullable boxed into Value would be Nothing, which SqlClient treats as a
                ' missing parameter. DBNull.Value is what sends an explicit SQL NULL, and every
                ' nullable argument below is handled the same way.
                If Not guidSampleGuid.HasValue Then
                    scCmd.Parameters.Add("@SampleGuid", SqlDbType.UniqueIdentifier).Value = DBNull.Value
                Else
                    scCmd.Parameters.Add("@SampleGuid", SqlDbType.UniqueIdentifier).Value = guidSampleGuid
                End If

                scCmd.Parameters.Add("@ProductCode", SqlDbType.NVarChar).Value = strProductCode

                ' No Precision or Scale is set, so SqlClient takes them from the decimal value
                ' itself. decBagWeight is never Nothing because its type is not nullable.
                scCmd.Parameters.Add("@BagWeight", SqlDbType.Decimal).Value = decBagWeight

                ' guidLocationID is a plain Guid, so an unset value reaches the table as
                ' Guid.Empty rather than NULL.
                scCmd.Parameters.Add("@LocationID", SqlDbType.UniqueIdentifier).Value = guidLocationID

                If Not guidLoadingDetailID.HasValue Then
                    scCmd.Parameters.Add("@LoadingDetailID", SqlDbType.UniqueIdentifier).Value = DBNull.Value
                Else
                    scCmd.Parameters.Add("@LoadingDetailID", SqlDbType.UniqueIdentifier).Value = guidLoadingDetailID
                End If

                If Not guidTruckID.HasValue Then
                    scCmd.Parameters.Add("@TruckID", SqlDbType.UniqueIdentifier).Value = DBNull.Value
                Else
                    scCmd.Parameters.Add("@TruckID", SqlDbType.UniqueIdentifier).Value = guidTruckID
                End If

                If Not guidOrderDetailID.HasValue Then
                    scCmd.Parameters.Add("@OrderDetailID", SqlDbType.UniqueIdentifier).Value = DBNull.Value
                Else
                    scCmd.Parameters.Add("@OrderDetailID", SqlDbType.UniqueIdentifier).Value = guidOrderDetailID
                End If

                If Not guidStatusID.HasValue Then
                    scCmd.Parameters.Add("@StatusID", SqlDbType.UniqueIdentifier).Value = DBNull.Value
                Else
                    scCmd.Parameters.Add("@StatusID", SqlDbType.UniqueIdentifier).Value = guidStatusID
                End If

                ' strBagNote is a reference type, so the test is Is Nothing rather than HasValue.
                ' An empty string is not Nothing and is stored as an empty NVarChar.
                If strBagNote Is Nothing Then
                    scCmd.Parameters.Add("@BagNote", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    scCmd.Parameters.Add("@BagNote", SqlDbType.NVarChar).Value = strBagNote
                End If

                If Not guidTrailerID.HasValue Then
                    scCmd.Parameters.Add("@TrailerID", SqlDbType.UniqueIdentifier).Value = DBNull.Value
                Else
                    scCmd.Parameters.Add("@TrailerID", SqlDbType.UniqueIdentifier).Value = guidTrailerID
                End If

                ' A Boolean? maps to a Bit parameter. True and False are sent as 1 and 0, and an
                ' empty value becomes NULL.
                If Not blnIsManuallyCreated.HasValue Then
                    scCmd.Parameters.Add("@IsManuallyCreated", SqlDbType.Bit).Value = DBNull.Value
                Else
                    scCmd.Parameters.Add("@IsManuallyCreated", SqlDbType.Bit).Value = blnIsManuallyCreated
                End If

                If Not decBagFC.HasValue Then
                    scCmd.Parameters.Add("@BagFC", SqlDbType.Decimal).Value = DBNull.Value
                Else
                    scCmd.Parameters.Add("@BagFC", SqlDbType.Decimal).Value = decBagFC
                End If

                ' The affected-row count is ignored. Any server error, such as a rejected value or
                ' constraint, surfaces as an exception and is wrapped below.
                scCmd.ExecuteNonQuery()

            End Using

        Catch ex As System.Threading.ThreadAbortException
            ' A ThreadAbortException is rethrown as is, so an aborting thread keeps that exception
            ' type instead of having it hidden inside an ApplicationException.
            Throw
        Catch ex As Exception
            ' The server's message is appended to the text, and the original exception stays
            ' reachable through InnerException for callers that need the SqlException details.
            Throw New ApplicationException("clsDBBag.Insert: Error inserting record to table ""Bag"": " & ex.Message, ex)
        End Try

    End Sub

#End Region

#Region "InsertAutoKeys"

    ''' <summary>
    ''' Inserts the values held in drRow under a newly generated BagGuid, then stores that key back
    ''' into drRow. Any BagGuid already in drRow is neither read nor sent.
    ''' </summary>
    Friend Shared Sub InsertAutoKeys(scConnection As SqlConnection, stTransaction As SqlTransaction, drRow As clsDrBag)

        Try

            ' The SQL text matches Insert's column order exactly. A change to the Bag columns has
            ' to be made in each of the copies in this file.
            Dim strSQL As String = "INSERT INTO [Bag] ([BagGuid], [BagID], [SampleGuid], [ProductCode], [BagWeight], [LocationID], [LoadingDetailID], [TruckID], [OrderDetailID], [StatusID], [BagNote], [TrailerID], [IsManuallyCreated], [BagFC]) VALUES (@BagGuid, @BagID, @SampleGuid, @ProductCode, @BagWeight, @LocationID, @LoadingDetailID, @TruckID, @OrderDetailID, @StatusID, @BagNote, @TrailerID, @IsManuallyCreated, @BagFC)"

            ' The key is created before the command so the same value is both sent in @BagGuid and
            ' written back to the row afterwards.
            Dim guidBagGuid As Guid = Guid.NewGuid()

            Using scCmd As SqlCommand = SqlCommandFactory.Create(strSQL, scConnection, stTransaction)

                scCmd.Parameters.Add("@BagGuid", SqlDbType.UniqueIdentifier).Value = guidBagGuid

                ' Row values go to the parameters exactly as drRow returns them, with none of the
                ' Nothing-to-DBNull mapping Insert does. Whatever the row holds for a column
                ' decides what the server receives.
                scCmd.Parameters.Add("@BagID", SqlDbType.NVarChar).Value = drRow("BagID")

                scCmd.Parameters.Add("@SampleGuid", SqlDbType.UniqueIdentifier).Value = drRow("SampleGuid")

                scCmd.Parameters.Add("@ProductCode", SqlDbType.NVarChar).Value = drRow("ProductCode")

                scCmd.Parameters.Add("@BagWeight", SqlDbType.Decimal).Value = drRow("BagWeight")

                scCmd.Parameters.Add("@LocationID", SqlDbType.UniqueIdentifier).Value = drRow("LocationID")

                scCmd.Parameters.Add("@LoadingDetailID", SqlDbType.UniqueIdentifier).Value = drRow("LoadingDetailID")

                scCmd.Parameters.Add("@TruckID", SqlDbType.UniqueIdentifier).Value = drRow("TruckID")

                scCmd.Parameters.Add("@OrderDetailID", SqlDbType.UniqueIdentifier).Value = drRow("OrderDetailID")

                scCmd.Parameters.Add("@StatusID", SqlDbType.UniqueIdentifier).Value = drRow("StatusID")

                scCmd.Parameters.Add("@BagNote", SqlDbType.NVarChar).Value = drRow("BagNote")

                scCmd.Parameters.Add("@TrailerID", SqlDbType.UniqueIdentifier).Value = drRow("TrailerID")

                scCmd.Parameters.Add("@IsManuallyCreated", SqlDbType.Bit).Value = drRow("IsManuallyCreated")

                scCmd.Parameters.Add("@BagFC", SqlDbType.Decimal).Value = drRow("BagFC")

                ' If this throws, control jumps to the Catch blocks and the write-back below never
                ' runs. drRow then keeps its previous BagGuid.
                scCmd.ExecuteNonQuery()

                ' The write-back happens only after a successful execute. If the caller later
                ' rolls back the transaction, drRow still holds a key that no stored row has.
                drRow("BagGuid") = guidBagGuid

            End Using

        Catch ex As System.Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            ' The message names InsertAutoKeys, so it can be told apart from failures in the other
            ' insert paths.
            Throw New ApplicationException("clsDBBag.InsertAutoKeys: Error inserting record to table ""Bag"": " & ex.Message, ex)
        End Try

    End Sub

#End Region

#Region "InsertManualKeys"

    ''' <summary>
    ''' Inserts drRow as it stands, including the BagGuid the row already holds. Unlike
    ''' InsertAutoKeys, nothing is generated or written back, so the row must carry its key before
    ''' the call.
    ''' </summary>
    Friend Shared Sub InsertManualKeys(scConnection As SqlConnection, stTransaction As SqlTransaction, drRow As clsDrBag)

        Try

            Using scCmd As SqlCommand = SqlCommandFactory.Create("INSERT INTO [Bag] ([BagGuid], [BagID], [SampleGuid], [ProductCode], [BagWeight], [LocationID], [LoadingDetailID], [TruckID], [OrderDetailID], [StatusID], [BagNote], [TrailerID], [IsManuallyCreated], [BagFC]) VALUES (@BagGuid, @BagID, @SampleGuid, @ProductCode, @BagWeight, @LocationID, @LoadingDetailID, @TruckID, @OrderDetailID, @StatusID, @BagNote, @TrailerID, @IsManuallyCreated, @BagFC)", scConnection, stTransaction)

                ' The key is read from the row. Whatever value the row holds, including one
                ' already used, is what the server receives.
                scCmd.Parameters.Add("@BagGuid", SqlDbType.UniqueIdentifier).Value = drRow("BagGuid")

                scCmd.Parameters.Add("@BagID", SqlDbType.NVarChar).Value = drRow("BagID")

                scCmd.Parameters.Add("@SampleGuid", SqlDbType.UniqueIdentifier).Value = drRow("SampleGuid")

                scCmd.Parameters.Add("@ProductCode", SqlDbType.NVarChar).Value = drRow("ProductCode")

                scCmd.Parameters.Add("@BagWeight", SqlDbType.Decimal).Value = drRow("BagWeight")

                scCmd.Parameters.Add("@LocationID", SqlDbType.UniqueIdentifier).Value = drRow("LocationID")

                scCmd.Parameters.Add("@LoadingDetailID", SqlDbType.UniqueIdentifier).Value = drRow("LoadingDetailID")

                scCmd.Parameters.Add("@TruckID", SqlDbType.UniqueIdentifier).Value = drRow("TruckID")

                scCmd.Parameters.Add("@OrderDetailID", SqlDbType.UniqueIdentifier).Value = drRow("OrderDetailID")

                scCmd.Parameters.Add("@StatusID", SqlDbType.UniqueIdentifier).Value = drRow("StatusID")

                scCmd.Parameters.Add("@BagNote", SqlDbType.NVarChar).Value = drRow("BagNote")

                scCmd.Parameters.Add("@TrailerID", SqlDbType.UniqueIdentifier).Value = drRow("TrailerID")

                scCmd.Parameters.Add("@IsManuallyCreated", SqlDbType.Bit).Value = drRow("IsManuallyCreated")

                scCmd.Parameters.Add("@BagFC", SqlDbType.Decimal).Value = drRow("BagFC")

                ' As in the other inserts, the row count is discarded and only an exception
                ' signals failure.
                scCmd.ExecuteNonQuery()

            End Using

        Catch ex As System.Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            ' The message prefix is the same one Insert uses, so a log search for it matches
            ' failures from both methods.
            Throw New ApplicationException("clsDBBag.Insert: Error inserting record to table ""Bag"": " & ex.Message, ex)
        End Try

    End Sub

#End Region

#End Region

#Region "Update records"

#Region "Update - individual fields"
#End Region

#Region "Update - data row"

    ''' <summary>
    ''' Overwrites every non-key column of the row whose BagGuid matches, using explicit values, and
    ''' passes no transaction. SqlClient refuses to execute a command without a transaction on a
    ''' connection that has a pending local transaction, so inside a transaction the overload that
    ''' takes stTransaction must be used.
    ''' </summary>
    Friend Shared Sub Update(scConnection As SqlConnection, guidBagGuid As Guid, strBagID As String, guidSampleGuid As Guid?, strProductCode As String, decBagWeight As Decimal, guidLocationID As Guid, guidLoadingDetailID As Guid?, guidTruckID As Guid?, guidOrderDetailID As Guid?, guidStatusID As Guid?, strBagNote As String, guidTrailerID As Guid?, blnIsManuallyCreated As Boolean?, decBagFC As Decimal?)

        Try

            ' BagGuid appears only in WHERE, so the key itself is never changed. If no row
            ' matches, zero rows are affected and, with the count ignored, the call returns
            ' without any error.
            Using scCmd As SqlCommand = SqlCommandFactory.Create("UPDATE [Bag] SET [BagID] = @BagID, [SampleGuid] = @SampleGuid, [ProductCode] = @ProductCode, [BagWeight] = @BagWeight, [LocationID] = @LocationID, [LoadingDetailID] = @LoadingDetailID, [TruckID] = @TruckID, [OrderDetailID] = @OrderDetailID, [StatusID] = @StatusID, [BagNote] = @BagNote, [TrailerID] = @TrailerID, [IsManuallyCreated] = @IsManuallyCreated, [BagFC] = @BagFC WHERE [BagGuid] = @BagGuid", scConnection, Nothing)

                scCmd.Parameters.Add("@BagGuid", SqlDbType.UniqueIdentifier).Value = guidBagGuid

                scCmd.Parameters.Add("@BagID", SqlDbType.NVarChar).Value = strBagID

                ' Nullable arguments become DBNull here just as in Insert. An empty argument
                ' therefore clears the stored column rather than leaving it unchanged.
                If Not guidSampleGuid.HasValue Then
                    scCmd.Parameters.Add("@SampleGuid", SqlDbType.UniqueIdentifier).Value = DBNull.Value
                Else
                    scCmd.Parameters.Add("@SampleGuid", SqlDbType.UniqueIdentifier).Value = guidSampleGuid
                End If

                scCmd.Parameters.Add("@ProductCode", SqlDbType.NVarChar).Value = strProductCode

                ' Every listed column is rewritten each call, so a caller changing one field must
                ' still pass the current values of all the others.
                scCmd.Parameters.Add("@BagWeight", SqlDbType.Decimal).Value = decBagWeight

                scCmd.Parameters.Add("@LocationID", SqlDbType.UniqueIdentifier).Value = guidLocationID

                If Not guidLoadingDetailID.HasValue Then
                    scCmd.Parameters.Add("@LoadingDetailID", SqlDbType.UniqueIdentifier).Value = DBNull.Value
                Else
                    scCmd.Parameters.Add("@LoadingDetailID", SqlDbType.UniqueIdentifier).Value = guidLoadingDetailID
                End If

                If Not guidTruckID.HasValue Then
                    scCmd.Parameters.Add("@TruckID", SqlDbType.UniqueIdentifier).Value = DBNull.Value
                Else
                    scCmd.Parameters.Add("@TruckID", SqlDbType.UniqueIdentifier).Value = guidTruckID
                End If

                If Not guidOrderDetailID.HasValue Then
                    scCmd.Parameters.Add("@OrderDetailID", SqlDbType.UniqueIdentifier).Value = DBNull.Value
                Else
                    scCmd.Parameters.Add("@OrderDetailID", SqlDbType.UniqueIdentifier).Value = guidOrderDetailID
                End If

                If Not guidStatusID.HasValue Then
                    scCmd.Parameters.Add("@StatusID", SqlDbType.UniqueIdentifier).Value = DBNull.Value
                Else
                    scCmd.Parameters.Add("@StatusID", SqlDbType.UniqueIdentifier).Value = guidStatusID
                End If

                If strBagNote Is Nothing Then
                    scCmd.Parameters.Add("@BagNote", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    scCmd.Parameters.Add("@BagNote", SqlDbType.NVarChar).Value = strBagNote
                End If

                If Not guidTrailerID.HasValue Then
                    scCmd.Parameters.Add("@TrailerID", SqlDbType.UniqueIdentifier).Value = DBNull.Value
                Else
                    scCmd.Parameters.Add("@TrailerID", SqlDbType.UniqueIdentifier).Value = guidTrailerID
                End If

                If Not blnIsManuallyCreated.HasValue Then
                    scCmd.Parameters.Add("@IsManuallyCreated", SqlDbType.Bit).Value = DBNull.Value
                Else
                    scCmd.Parameters.Add("@IsManuallyCreated", SqlDbType.Bit).Value = blnIsManuallyCreated
                End If

                If Not decBagFC.HasValue Then
                    scCmd.Parameters.Add("@BagFC", SqlDbType.Decimal).Value = DBNull.Value
                Else
                    scCmd.Parameters.Add("@BagFC", SqlDbType.Decimal).Value = decBagFC
                End If

                ' The returned count would tell 0 (no matching BagGuid) from 1, but it is
                ' discarded.
                scCmd.ExecuteNonQuery()

            End Using

        Catch ex As System.Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            Throw New ApplicationException("clsDBBag.Update: Error updating record in table ""Bag"": " & ex.Message, ex)
        End Try

    End Sub

    ''' <summary>
    ''' Same full-column update as the explicit-value overload, with values and key taken from drRow
    ''' as stored. It also runs with no transaction, so the same rule about pending transactions
    ''' applies.
    ''' </summary>
    Friend Shared Sub Update(scConnection As SqlConnection, drRow As clsDrBag)

        Try

            Using scCmd As SqlCommand = SqlCommandFactory.Create("UPDATE [Bag] SET [BagID] = @BagID, [SampleGuid] = @SampleGuid, [ProductCode] = @ProductCode, [BagWeight] = @BagWeight, [LocationID] = @LocationID, [LoadingDetailID] = @LoadingDetailID, [TruckID] = @TruckID, [OrderDetailID] = @OrderDetailID, [StatusID] = @StatusID, [BagNote] = @BagNote, [TrailerID] = @TrailerID, [IsManuallyCreated] = @IsManuallyCreated, [BagFC] = @BagFC WHERE [BagGuid] = @BagGuid", scConnection, Nothing)

                ' The WHERE key comes from the row's own BagGuid. A row whose BagGuid is not in
                ' the table updates nothing.
                scCmd.Parameters.Add("@BagGuid", SqlDbType.UniqueIdentifier).Value = drRow("BagGuid")

                scCmd.Parameters.Add("@BagID", SqlDbType.NVarChar).Value = drRow("BagID")

                scCmd.Parameters.Add("@SampleGuid", SqlDbType.UniqueIdentifier).Value = drRow("SampleGuid")

                scCmd.Parameters.Add("@ProductCode", SqlDbType.NVarChar).Value = drRow("ProductCode")

                scCmd.Parameters.Add("@BagWeight", SqlDbType.Decimal).Value = drRow("BagWeight")

                scCmd.Parameters.Add("@LocationID", SqlDbType.UniqueIdentifier).Value = drRow("LocationID")

                scCmd.Parameters.Add("@LoadingDetailID", SqlDbType.UniqueIdentifier).Value = drRow("LoadingDetailID")

                scCmd.Parameters.Add("@TruckID", SqlDbType.UniqueIdentifier).Value = drRow("TruckID")

                scCmd.Parameters.Add("@OrderDetailID", SqlDbType.UniqueIdentifier).Value = drRow("OrderDetailID")

                scCmd.Parameters.Add("@StatusID", SqlDbType.UniqueIdentifier).Value = drRow("StatusID")

                scCmd.Parameters.Add("@BagNote", SqlDbType.NVarChar).Value = drRow("BagNote")

                scCmd.Parameters.Add("@TrailerID", SqlDbType.UniqueIdentifier).Value = drRow("TrailerID")

                scCmd.Parameters.Add("@IsManuallyCreated", SqlDbType.Bit).Value = drRow("IsManuallyCreated")

                scCmd.Parameters.Add("@BagFC", SqlDbType.Decimal).Value = drRow("BagFC")

                ' Zero matched rows pass silently here as well, because the count is not checked.
                scCmd.ExecuteNonQuery()

            End Using

        Catch ex As System.Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            Throw New ApplicationException("clsDBBag.Update: Error updating record in table ""Bag"": " & ex.Message, ex)
        End Try

    End Sub

#End Region

#Region "Update - binary large object fields"
#End Region

#Region "Update - db key and parameter array"

    Friend Shared Sub Update(scConnection As SqlConnection, guidBagGuid As Guid, ParamArray aspParams As SqlParameter())

        ' Holds one "[Column] = @Column" fragment per parameter, in the order the parameters were
        ' passed.
        Dim strSetClauses As New List(Of String)

        Try

            ' With no parameters the loop adds nothing and the SET clause comes out empty. The
            ' statement then fails on the server and is wrapped in an ApplicationException like
            ' any other error.
            For Each spParam As SqlParameter In aspParams

                ' Names are checked before any SQL is built, so one bad name stops the whole call
                ' and nothing is sent.
                If Not spParam.ParameterName.StartsWith("@") Then
                    Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & spParam.ParameterName)
                End If
                ' TrimStart removes every leading @, not just one, so "@@X" would name column [X]
                ' while still binding @@X as the parameter.
                strSetClauses.Add("[" & spParam.ParameterName.TrimStart("@"c) & "] = " & spParam.ParameterName)

            Next

            ' This overload also passes no transaction, so it can't run on a connection that has a
            ' pending local transaction.
            Using scCmd As SqlCommand = SqlCommandFactory.Create("UPDATE [Bag] SET " & String.Join(", ", strSetClauses.ToArray) & " WHERE [BagGuid] = @BagGuid", scConnection, Nothing)

                ' The key is added under the name @BagGuid. A caller parameter with that same name
                ' would give the command the name twice.
                scCmd.Parameters.Add("@BagGuid", SqlDbType.UniqueIdentifier).Value = guidBagGuid

                ' The caller's SqlParameter objects are added as they are, keeping their own types
                ' and values. SqlClient rejects a parameter that already belongs to another
                ' command's collection, so fresh objects are needed for each call.
                scCmd.Parameters.AddRange(aspParams)

                ' Only the named columns change; every other column of the row keeps its stored
                ' value.
                scCmd.ExecuteNonQuery()

            End Using

        Catch ex As System.Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            ' All three non-transactional Update overloads use this same message text, so the
            ' message alone does not show which one failed.
            Throw New ApplicationException("clsDBBag.Update: Error updating record in table ""Bag"": " & ex.Message, ex)
        End Try

    End Sub

#End Region

#Region "Update - with transaction"

    ''' <summary>
    ''' Full-column update like the first Update overload, but it enlists in the caller's
    ''' stTransaction. It is the overload to use on a connection with a pending transaction, and its
    ''' change commits or rolls back with the rest of that transaction.
    ''' </summary>
    Friend Shared Sub Update(scConnection As SqlConnection, stTransaction As SqlTransaction, guidBagGuid As Guid, strBagID As String, guidSampleGuid As Guid?, strProductCode As String, decBagWeight As Decimal, guidLocationID As Guid, guidLoadingDetailID As Guid?, guidTruckID As Guid?, guidOrderDetailID As Guid?, guidStatusID As Guid?, strBagNote As String, guidTrailerID As Guid?, blnIsManuallyCreated As Boolean?, decBagFC As Decimal?)

        Try

            ' Identical SQL to the non-transactional overloads. Only the transaction argument
            ' passed to the factory differs.
            Using scCmd As SqlCommand = SqlCommandFactory.Create("UPDATE [Bag] SET [BagID] = @BagID, [SampleGuid] = @SampleGuid, [ProductCode] = @ProductCode, [BagWeight] = @BagWeight, [LocationID] = @LocationID, [LoadingDetailID] = @LoadingDetailID, [TruckID] = @TruckID, [OrderDetailID] = @OrderDetailID, [StatusID] = @StatusID, [BagNote] = @BagNote, [TrailerID] = @TrailerID, [IsManuallyCreated] = @IsManuallyCreated, [BagFC] = @BagFC WHERE [BagGuid] = @BagGuid", scConnection, stTransaction)

                scCmd.Parameters.Add("@BagGuid", SqlDbType.UniqueIdentifier).Value = guidBagGuid

                scCmd.Parameters.Add("@BagID", SqlDbType.NVarChar).Value = strBagID

                ' An empty Nullable is sent as DBNull, so it clears the column, exactly as in the
                ' other overloads.
                If Not guidSampleGuid.HasValue Then
                    scCmd.Parameters.Add("@SampleGuid", SqlDbType.UniqueIdentifier).Value = DBNull.Value
                Else
                    scCmd.Parameters.Add("@SampleGuid", SqlDbType.UniqueIdentifier).Value = guidSampleGuid
                End If

                scCmd.Parameters.Add("@ProductCode", SqlDbType.NVarChar).Value = strProductCode

                scCmd.Parameters.Add("@BagWeight", SqlDbType.Decimal).Value = decBagWeight

                scCmd.Parameters.Add("@LocationID", SqlDbType.UniqueIdentifier).Value = guidLocationID

                If Not guidLoadingDetailID.HasValue Then
                    scCmd.Parameters.Add("@LoadingDetailID", SqlDbType.UniqueIdentifier).Value = DBNull.Value
                Else
                    scCmd.Parameters.Add("@LoadingDetailID", SqlDbType.UniqueIdentifier).Value = guidLoadingDetailID
                End If

                If Not guidTruckID.HasValue Then
                    scCmd.Parameters.Add("@TruckID", SqlDbType.UniqueIdentifier).Value = DBNull.Value
                Else
                    scCmd.Parameters.Add("@TruckID", SqlDbType.UniqueIdentifier).Value = guidTruckID
                End If

                If Not guidOrderDetailID.HasValue Then
                    scCmd.Parameters.Add("@OrderDetailID", SqlDbType.UniqueIdentifier).Value = DBNull.Value
                Else
                    scCmd.Parameters.Add("@OrderDetailID", SqlDbType.UniqueIdentifier).Value = guidOrderDetailID
                End If

                If Not guidStatusID.HasValue Then
                    scCmd.Parameters.Add("@StatusID", SqlDbType.UniqueIdentifier).Value = DBNull.Value
                Else
                    scCmd.Parameters.Add("@StatusID", SqlDbType.UniqueIdentifier).Value = guidStatusID
                End If

                If strBagNote Is Nothing Then
                    scCmd.Parameters.Add("@BagNote", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    scCmd.Parameters.Add("@BagNote", SqlDbType.NVarChar).Value = strBagNote
                End If

                If Not guidTrailerID.HasValue Then
                    scCmd.Parameters.Add("@TrailerID", SqlDbType.UniqueIdentifier).Value = DBNull.Value
                Else
                    scCmd.Parameters.Add("@TrailerID", SqlDbType.UniqueIdentifier).Value = guidTrailerID
                End If

                If Not blnIsManuallyCreated.HasValue Then
                    scCmd.Parameters.Add("@IsManuallyCreated", SqlDbType.Bit).Value = DBNull.Value
                Else
                    scCmd.Parameters.Add("@IsManuallyCreated", SqlDbType.Bit).Value = blnIsManuallyCreated
                End If

                If Not decBagFC.HasValue Then
                    scCmd.Parameters.Add("@BagFC", SqlDbType.Decimal).Value = DBNull.Value
                Else
                    scCmd.Parameters.Add("@BagFC", SqlDbType.Decimal).Value = decBagFC
                End If

                ' A failure here leaves the transaction open. Rolling it back is up to the caller,
                ' since only the exception is passed on.
                scCmd.ExecuteNonQuery()

            End Using

        Catch ex As System.Threading.ThreadAbortException
            Throw
        Catch ex As Exception
            ' Wrapped the same way as the other overloads, with the server error kept as
            ' InnerException.
            Throw New ApplicationException("clsDBBag.Update: Error updating record in table ""Bag"": " & ex.Message, ex)
        End Try

    End Sub

#End Region

#End Region

End Class
