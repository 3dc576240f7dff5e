' Writes DbPcsTransaction records to the [Transaction] table in bulk and builds the single-row SQL
' commands and readers the class uses. Save, Sync and Delete stage rows in a session temp table
' [#Source] with SqlBulkCopy, then run a merge or delete command against it. Each bulk call has to
' run in a fixed order on one connection: create #Source, upload, run the command, then drop
' #Source. Merge result rows carry an array index, so generated IDs and row versions are written
' back onto the matching in-memory record. The remaining helpers build parameterized COUNT,
' SELECT, INSERT, UPDATE and DELETE commands and turn reader rows into records.
Imports System.Data.SqlClient
Imports System.ComponentModel

Partial Public Class DbPcsTransaction
    Implements INotifyPropertyChanged

    ' Command Timeouts

    Public Shared Function Save(lstRecords As List(Of DbPcsTransaction), scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Changes
        ' A LinkedList gathers the pending records because their count is unknown until the scan
        ' ends; ToArray later fixes their order, and merge results are matched back by that order.
        Dim llstRecords As New LinkedList(Of DbPcsTransaction)

        For Each odbRecord As DbPcsTransaction In lstRecords
            ' Only records flagged as new or dirty are sent. If none qualify, BulkMerge still runs
            ' with an empty array, so the temp table is created, merged and dropped, and the
            ' result is whatever the merge reports for no source rows.
            If odbRecord.m_blnIsNew OrElse odbRecord.m_blnIsDirty Then _
                llstRecords.AddLast(odbRecord)
        Next

        ' Insert and update are on and delete is off, so records missing from the list are left as
        ' they are.
        Return BulkMerge(llstRecords.ToArray, True, True, False, scConnection, stTransaction)
    End Function

    Public Shared Function Sync(lstRecords As List(Of DbPcsTransaction), scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Changes
        ' Unlike Save, every record in the list is sent, whatever its flags, and the delete flag
        ' is passed as True to CreateBulkMerge.
        Return BulkMerge(lstRecords.ToArray, True, True, True, scConnection, stTransaction)
    End Function

    Public Shared Function Delete(lstRecords As List(Of DbPcsTransaction), scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Integer
        ' Returns the row count reported by the bulk delete command, not the number of records
        ' passed in.
        Return BulkDelete(lstRecords.ToArray, scConnection, stTransaction)
    End Function

    ''' <summary>
    ''' The caller's array order is the key to write-back: ProcessMerge indexes atRecords with a
    ''' value from each merge result row, so the array must not change between upload and result
    ''' processing.
    ''' </summary>
    Protected Shared Function BulkMerge(atRecords As DbPcsTransaction(), blnInsert As Boolean, blnUpdate As Boolean, blnDelete As Boolean, scConnection As SqlConnection, stTransaction As SqlTransaction) As Changes
        Dim objChanges As Changes

        Dim exError As Exception = Nothing

        ' Creation is outside the Try, so if it fails nothing is dropped and the exception
        ' propagates directly. If #Source already exists on this connection, CREATE TABLE fails
        ' here.
        CreateMergeSourceTempTable(scConnection, stTransaction)
        Try
            UploadMergeRecordsToTemp(atRecords, scConnection, stTransaction)
            ' The trailing Nothing is passed through to CreateBulkMerge unchanged; the merge runs
            ' against the rows just uploaded to #Source.
            Using scMerge As SqlCommand = CreateBulkMerge(blnInsert, blnUpdate, blnDelete, Nothing, scConnection, stTransaction)
                objChanges = ProcessMerge(atRecords, scMerge, scConnection, stTransaction)
            End Using
        Catch ex As Exception
            exError = ex
        Finally
            ' On success the table is always dropped. On failure it is dropped only when there is
            ' no caller transaction; inside a transaction the drop is skipped, and SQL Server
            ' removes the table when that transaction is rolled back, since it was created inside
            ' it.
            If exError Is Nothing OrElse stTransaction Is Nothing Then _
                DropSourceTempTable(scConnection, stTransaction)
        End Try
        ' The error is rethrown only after cleanup, so the IsNew/IsDirty flags below stay
        ' unchanged on any failure.
        If exError IsNot Nothing Then _
            Throw exError

        ' Update data related fields based on any changes
        For Each odbRecord As DbPcsTransaction In atRecords
            ' Every record in the array is marked clean, including rows the merge reported no
            ' action for, so a later Save skips them until they change again.
            odbRecord.m_blnIsNew = False
            odbRecord.m_blnIsDirty = False
        Next

        Return objChanges
    End Function

    ''' <summary>
    ''' Mirrors BulkMerge, but #Source holds only transaction IDs, and the result is the
    ''' affected-row count from ExecuteNonQuery rather than a Changes tally.
    ''' </summary>
    Protected Shared Function BulkDelete(atRecords As DbPcsTransaction(), scConnection As SqlConnection, stTransaction As SqlTransaction) As Integer
        Dim intRows As Integer

        Dim exError As Exception = Nothing

        ' Same ordering rule as the merge: the ID-only #Source must exist before the bulk copy and
        ' is dropped in the Finally below.
        CreateDeleteSourceTempTable(scConnection, stTransaction)
        Try
            ' Each record fills its own DataRow through SetRowDelete, so the table gets one row
            ' per input record, duplicates included.
            Using odtSource As DataTable = CreateBulkDeleteTable()

                Dim odrSource As DataRow
                For Each odbRecord As DbPcsTransaction In atRecords
                    odrSource = odtSource.NewRow()
                    odbRecord.SetRowDelete(odrSource)
                    odtSource.Rows.Add(odrSource)
                Next

                ' Passing stTransaction makes the bulk copy run inside the caller's transaction
                ' when there is one, on the same connection that owns #Source.
                Using scBulk As New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)
                    scBulk.DestinationTableName = "#Source"
                    ' Columns are mapped by name, so each DataTable column name must exist in
                    ' #Source.
                    For Each ocColumn As DataColumn In odtSource.Columns
                        scBulk.ColumnMappings.Add(New SqlBulkCopyColumnMapping(ocColumn.ColumnName, ocColumn.ColumnName))
                    Next
                    scBulk.WriteToServer(odtSource)
                End Using
            End Using

            ' Runs only after the upload has finished, so the delete sees every staged ID.
            Using scDelete As SqlCommand = CreateBulkDelete(scConnection, stTransaction)
                intRows = scDelete.ExecuteNonQuery
            End Using
        Catch ex As Exception
            exError = ex
        Finally
            ' Same cleanup rule as BulkMerge: the drop is skipped only when a failure happened
            ' inside a caller transaction.
            If exError Is Nothing OrElse stTransaction Is Nothing Then _
                DropSourceTempTable(scConnection, stTransaction)
        End Try
        If exError IsNot Nothing Then _
            Throw exError

        Return intRows
    End Function

    ''' <summary>
    ''' Reads the merge result set row by row. Column 0 is the table ID, column 1 the row version
    ''' bytes, column 2 the action name, and column 3 an index into atRecords. For example, rows
    ''' (insert, index 0) and (update, index 2) give Changes(1, 1, 0), and only atRecords(0) and
    ''' atRecords(2) get new values.
    ''' </summary>
    Protected Shared Function ProcessMerge(atRecords() As DbPcsTransaction, scMerge As SqlCommand, scConnection As SqlConnection, stTransaction As SqlTransaction) As Changes
        Dim intInserted As Integer
        Dim intUpdated As Integer
        Dim intDeleted As Integer

        Using srdMerge As SqlDataReader = scMerge.ExecuteReader
            Try

                While srdMerge.Read

                    ' A null index means the row maps to no input record, for example a row
                    ' removed by a Sync merge, so nothing is written back; the row is still
                    ' counted below.
                    If Not srdMerge.IsDBNull(3) Then
                        ' Return Merge Values
                        With atRecords(CInt(srdMerge.Item(3)))
                            ' Writing the key back lets a newly inserted record learn its
                            ' generated ID, so a later Save updates that row instead of inserting
                            ' another.
                            .fldTransactionID = CLng(srdMerge.Item(0))
                            ' The new row version replaces the cached one, so the record matches
                            ' the database after the merge.
                            .TransactionRowVersion = GetRowVersion(CType(srdMerge.Item(1), Byte()))
                        End With
                    End If

                    ' Matching ignores case because of ToLower; any other action text is silently
                    ' left out of all three counts.
                    Select Case CStr(srdMerge.Item(2)).ToLower
                        Case "insert"
                            intInserted += 1
                        Case "update"
                            intUpdated += 1
                        Case "delete"
                            intDeleted += 1
                    End Select

                End While

            Finally
                srdMerge.Close()
            End Try
        End Using

        Return New Changes(intInserted, intUpdated, intDeleted)
    End Function

    ''' <summary>
    ''' Builds an in-memory DataTable with one row per record, each filled by SetRowMerge, and
    ''' bulk-copies it into #Source. Rows are added in array order, and the IDENTITY(0, 1)
    ''' __RecordIndex__ column numbers uploaded rows from 0 in that order.
    ''' </summary>
    Protected Shared Sub UploadMergeRecordsToTemp(atRecords() As DbPcsTransaction, scConnection As SqlConnection, stTransaction As SqlTransaction)
        Using odtSource As DataTable = CreateBulkMergeTable()

            For Each odbRecord As DbPcsTransaction In atRecords
                Dim odrSource As DataRow = odtSource.NewRow()
                odbRecord.SetRowMerge(odrSource)
                odtSource.Rows.Add(odrSource)
            Next

            ' Must run on the same connection and transaction that created #Source; a local temp
            ' table is not visible to other connections.
            Using scBulk As New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)
                scBulk.DestinationTableName = "#Source"
                ' Mapping by name rather than by position lets the DataTable omit the identity
                ' __RecordIndex__ column, which the server fills on insert.
                For Each ocColumn As DataColumn In odtSource.Columns
                    scBulk.ColumnMappings.Add(New SqlBulkCopyColumnMapping(ocColumn.ColumnName, ocColumn.ColumnName))
                Next
                scBulk.WriteToServer(odtSource)
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Creates the session-scoped staging table for merges. Its columns mirror CreateBulkMergeTable
    ''' by name, plus __RecordIndex__ for write-back and a NOT NULL __MODIFIED__ flag, so every
    ''' uploaded row needs a value in the flag column.
    ''' </summary>
    Protected Shared Sub CreateMergeSourceTempTable(scConnection As SqlConnection, stTransaction As SqlTransaction)
        Dim strCommand As String

        ' String columns are VARCHAR(MAX) here, except the two NVARCHAR(MAX) columns, so staged
        ' text follows these column types rather than the single-row commands' NVarChar
        ' parameters.
        strCommand = _
            "CREATE TABLE [#Source] ([fldTransactionID] BIGINT, [fldProductCode] VARCHAR(MAX), [fldGradeCode] VARCHAR(MAX), [fldTransactionFresh] BIT, [fldPackageCode] VARCHAR(MAX), [fldTransactionDateTime] DATETIME, [fldTransactionExpiryOffset] INT, [fldTransactionExpiryDate] DATETIME, [fldTransactionPieces] INT, [fldTransactionNetWeight] MONEY, [fldTransactionExport] BIT, [fldOperatorCode] SMALLINT, [fldTransactionCarton] BIT, [fldProductEAN] BIGINT, [fldTransactionStateID] BIGINT, [fldTransactionSold] BIT, [fldTransactionPC] VARCHAR(MAX), [fldBatchID] BIGINT, [fldTrasnactionMark] BIT, [fldTrasnactionNote] VARCHAR(MAX), [fldTransactionSupplier] VARCHAR(MAX), [fldTransactionTareWeight] MONEY, [fldTransactionCustomer] VARCHAR(MAX), [fldTransactionPrice] SMALLMONEY, [fldExternalSerial] NVARCHAR(MAX), [fldIsProcessed] BIT, [fldTransactionActualWeight] DECIMAL(29,9), [fldTransactionSubOp] BIT, [NonTraceableNote] VARCHAR(MAX), [StockQty] DECIMAL(29,9), [StockConsumed] DECIMAL(29,9), [fldTransactionOrderID] INT, [fldKillNumber] BIGINT, [fldTemperature] DECIMAL(29,9), [ProcessorID] BIGINT, [ExternalBatchId] NVARCHAR(MAX), [fldTransactionAllocatedNote] VARCHAR(MAX), [fldTransactionAllocated] BIT, [__RecordIndex__] BIGINT IDENTITY(0, 1), [__MODIFIED__] BIT NOT NULL)"

        Using scCommand As New SqlCommand(strCommand, scConnection, stTransaction)
            scCommand.CommandTimeout = SQLTIMEOUT
            scCommand.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Staging table for BulkDelete: a single ID column that matches CreateBulkDeleteTable.
    ''' </summary>
    Protected Shared Sub CreateDeleteSourceTempTable(scConnection As SqlConnection, stTransaction As SqlTransaction)
        Dim strCommand As String

        strCommand = _
            "CREATE TABLE [#Source] ([fldTransactionID] BIGINT)"

        Using scCommand As New SqlCommand(strCommand, scConnection, stTransaction)
            scCommand.CommandTimeout = SQLTIMEOUT
            scCommand.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Shared by both bulk paths, because they both use the #Source name. It fails if #Source does
    ''' not exist on this connection.
    ''' </summary>
    Protected Shared Sub DropSourceTempTable(scConnection As SqlConnection, stTransaction As SqlTransaction)
        Dim strCommand As String

        strCommand = _
            "DROP TABLE [#Source]"

        Using scCommand As New SqlCommand(strCommand, scConnection, stTransaction)
            scCommand.CommandTimeout = SQLTIMEOUT
            scCommand.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Column names and types must match #Source by name for the bulk copy mapping.
    ''' TransactionRowVersion is left out because the server produces it and it comes back through
    ''' the merge results.
    ''' </summary>
    Protected Shared Function CreateBulkMergeTable() As DataTable
        Dim odtSource As DataTable = New DataTable("Transaction")
        With odtSource.Columns
            .Add("fldTransactionID", GetType(Long))
            .Add("fldProductCode", GetType(String))
            .Add("fldGradeCode", GetType(String))
            .Add("fldTransactionFresh", GetType(Boolean))
            .Add("fldPackageCode", GetType(String))
            .Add("fldTransactionDateTime", GetType(Date))
            .Add("fldTransactionExpiryOffset", GetType(Integer))
            .Add("fldTransactionExpiryDate", GetType(Date))
            .Add("fldTransactionPieces", GetType(Integer))
            .Add("fldTransactionNetWeight", GetType(Decimal))
            .Add("fldTransactionExport", GetType(Boolean))
            .Add("fldOperatorCode", GetType(Short))
            .Add("fldTransactionCarton", GetType(Boolean))
            .Add("fldProductEAN", GetType(Long))
            .Add("fldTransactionStateID", GetType(Long))
            .Add("fldTransactionSold", GetType(Boolean))
            .Add("fldTransactionPC", GetType(String))
            .Add("fldBatchID", GetType(Long))
            .Add("fldTrasnactionMark", GetType(Boolean))
            .Add("fldTrasnactionNote", GetType(String))
            .Add("fldTransactionSupplier", GetType(String))
            .Add("fldTransactionTareWeight", GetType(Decimal))
            .Add("fldTransactionCustomer", GetType(String))
            .Add("fldTransactionPrice", GetType(Decimal))
            .Add("fldExternalSerial", GetType(String))
            .Add("fldIsProcessed", GetType(Boolean))
            .Add("fldTransactionActualWeight", GetType(Decimal))
            .Add("fldTransactionSubOp", GetType(Boolean))
            .Add("NonTraceableNote", GetType(String))
            .Add("StockQty", GetType(Decimal))
            .Add("StockConsumed", GetType(Decimal))
            .Add("fldTransactionOrderID", GetType(Integer))
            .Add("fldKillNumber", GetType(Long))
            .Add("fldTemperature", GetType(Decimal))
            .Add("ProcessorID", GetType(Long))
            .Add("ExternalBatchId", GetType(String))
            .Add("fldTransactionAllocatedNote", GetType(String))
            .Add("fldTransactionAllocated", GetType(Boolean))
            ' The flag column name comes from a shared constant; the bulk copy maps it by that
            ' name, so the constant must match a #Source column.
            .Add(BULK_MERGE_MODIFIED_FLAG_FIELD, GetType(Boolean))
        End With

        Return odtSource
    End Function

    ''' <summary>
    ''' ID-only source table for bulk deletes; the name "Transaction" is only the DataTable label,
    ''' since the copy always targets #Source.
    ''' </summary>
    Protected Shared Function CreateBulkDeleteTable() As DataTable
        Dim odtSource As DataTable = New DataTable("Transaction")
        With odtSource.Columns
            .Add("fldTransactionID", GetType(Long))
        End With

        Return odtSource
    End Function

    Protected Shared Function LoadFromScalar(scCommand As SqlCommand) As Object
        ' Returns the first column of the first row, or Nothing when the query returns no rows.
        Return scCommand.ExecuteScalar()
    End Function

    ''' <summary>
    ''' Reads at most one row: the first row builds the record, any further rows are ignored, and an
    ''' empty result returns Nothing.
    ''' </summary>
    Protected Shared Function LoadFromCommand(scCommand As SqlCommand) As DbPcsTransaction
        Dim odbRecord As DbPcsTransaction = Nothing

        Using srdReader As SqlDataReader = scCommand.ExecuteReader
            Try
                ' Building the record straight from the reader means the constructor reads the
                ' columns the command selected, so the command should select the same columns as
                ' CreateSelect.
                If srdReader.Read Then _
                    odbRecord = New DbPcsTransaction(srdReader)
            Finally
                srdReader.Close()
            End Try
        End Using
        Return odbRecord
    End Function

    ''' <summary>
    ''' Makes one record per reader row, in the order the query returns them; no rows gives an empty
    ''' list, not Nothing.
    ''' </summary>
    Protected Shared Function LoadFromCommandList(scCommand As SqlCommand) As List(Of DbPcsTransaction)
        Dim lstRecord As New List(Of DbPcsTransaction)

        Using srdReader As SqlDataReader = scCommand.ExecuteReader
            Try
                While srdReader.Read
                    lstRecord.Add(New DbPcsTransaction(srdReader))
                End While
            Finally
                srdReader.Close()
            End Try
        End Using
        Return lstRecord
    End Function

    Protected Shared Function CreateParam(strName As String, sdtType As SqlDbType, objValue As Object) As SqlParameter
        ' The value is assigned as given; in ADO.NET a parameter whose Value is Nothing is not
        ' sent, so pass DBNull.Value to send SQL NULL.
        Return New SqlParameter(strName, sdtType) With {.Value = objValue}
    End Function

    ''' <summary>
    ''' The caller owns and must dispose the returned command. WHERE fragments are inserted into the
    ''' SQL text as written, so values should go in through aspParams.
    ''' </summary>
    Protected Shared Function CreateCount(astrWhere() As String, aspParams() As SqlParameter, scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
        Dim strCommand As String
        Dim scCommand As SqlCommand

        strCommand = _
            "SELECT COUNT(*)" & vbCrLf & _
            "FROM [Transaction]"

        ' Each fragment is wrapped in parentheses and joined with AND. For example, {"a = @a", "b
        ' = 1 OR c = 2"} becomes WHERE (a = @a) AND (b = 1 OR c = 2), so an OR inside one fragment
        ' cannot spread to the others.
        If astrWhere IsNot Nothing AndAlso astrWhere.Length > 0 Then _
            strCommand &= vbCrLf & "WHERE (" & String.Join(")" & vbCrLf & "AND (", astrWhere) & ")"

        scCommand = New SqlCommand(strCommand, scConnection, stTransaction)

        scCommand.CommandTimeout = SQLTIMEOUT

        ' Parameters are attached only when given. A SqlParameter can belong to only one command's
        ' collection at a time, so the same array cannot be attached to a second command while the
        ' first still holds it.
        If aspParams IsNot Nothing AndAlso aspParams.Length > 0 Then _
            scCommand.Parameters.AddRange(aspParams)

        Return scCommand
    End Function

    Protected Shared Function CreateSelect(astrWhere() As String, aspParams() As SqlParameter, astrSort() As String, scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
        ' A limit of -1 means no TOP clause, so every matching row is returned.
        Return CreateSelect(astrWhere, aspParams, astrSort, -1, scConnection, stTransaction)
    End Function

    Protected Shared Function CreateSelect(astrWhere() As String, aspParams() As SqlParameter, astrSort() As String, intLimit As Integer, scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
        Dim strCommand As String
        Dim scCommand As SqlCommand

        ' A negative limit drops TOP. Zero still produces TOP (0), which returns no rows; for
        ' example, 5 gives "SELECT TOP (5) ".
        If intLimit < 0 Then
            strCommand = "SELECT "
        Else
            strCommand = "SELECT TOP (" & CStr(intLimit) & ") "
        End If

        ' The column list includes TransactionRowVersion, unlike #Source, so records loaded here
        ' carry their current row version.
        strCommand &= _
            "[fldTransactionID], [fldProductCode], [fldGradeCode], [fldTransactionFresh], [fldPackageCode], [fldTransactionDateTime], [fldTransactionExpiryOffset], [fldTransactionExpiryDate], [fldTransactionPieces], [fldTransactionNetWeight], [fldTransactionExport], [fldOperatorCode], [fldTransactionCarton], [fldProductEAN], [fldTransactionStateID], [fldTransactionSold], [fldTransactionPC], [fldBatchID], [fldTrasnactionMark], [fldTrasnactionNote], [fldTransactionSupplier], [fldTransactionTareWeight], [fldTransactionCustomer], [fldTransactionPrice], [fldExternalSerial], [fldIsProcessed], [fldTransactionActualWeight], [fldTransactionSubOp], [NonTraceableNote], [StockQty], [StockConsumed], [fldTransactionOrderID], [fldKillNumber], [fldTemperature], [ProcessorID], [ExternalBatchId], [TransactionRowVersion], [fldTransactionAllocatedNote], [fldTransactionAllocated]" & vbCrLf & _
            "FROM [Transaction]"

        If astrWhere IsNot Nothing AndAlso astrWhere.Length > 0 Then _
            strCommand &= vbCrLf & "WHERE (" & String.Join(")" & vbCrLf & "AND (", astrWhere) & ")"

        ' Sort fragments are joined with commas as written, so each may include ASC or DESC; with
        ' no sort the row order is not guaranteed.
        If astrSort IsNot Nothing AndAlso astrSort.Length > 0 Then _
            strCommand &= vbCrLf & "ORDER BY " & String.Join(", ", astrSort)

        scCommand = New SqlCommand(strCommand, scConnection, stTransaction)

        scCommand.CommandTimeout = SQLTIMEOUT

        If aspParams IsNot Nothing AndAlso aspParams.Length > 0 Then _
            scCommand.Parameters.AddRange(aspParams)

        Return scCommand
    End Function

    ''' <summary>
    ''' Builds a single-row insert. Each parameter is created with a type but no value, so the
    ''' caller must set every Value, using DBNull.Value for nulls, before executing.
    ''' fldTransactionID is absent because the server generates it.
    ''' </summary>
    Protected Shared Function CreateInsert(scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
        Dim scCommand As SqlCommand
        Dim strCommand As String

        ' OUTPUT goes into the @Output table variable and is then selected, so the new ID and row
        ' version come back as one result row. SQL Server rejects a plain OUTPUT clause on a table
        ' with enabled triggers, and this form works either way.
        strCommand = _
            "DECLARE @Output TABLE([fldTransactionID] BIGINT, [TransactionRowVersion] VARBINARY(8));" & vbCrLf & _
            "INSERT INTO [Transaction] ([fldProductCode], [fldGradeCode], [fldTransactionFresh], [fldPackageCode], [fldTransactionDateTime], [fldTransactionExpiryOffset], [fldTransactionExpiryDate], [fldTransactionPieces], [fldTransactionNetWeight], [fldTransactionExport], [fldOperatorCode], [fldTransactionCarton], [fldProductEAN], [fldTransactionStateID], [fldTransactionSold], [fldTransactionPC], [fldBatchID], [fldTrasnactionMark], [fldTrasnactionNote], [fldTransactionSupplier], [fldTransactionTareWeight], [fldTransactionCustomer], [fldTransactionPrice], [fldExternalSerial], [fldIsProcessed], [fldTransactionActualWeight], [fldTransactionSubOp], [NonTraceableNote], [StockQty], [StockConsumed], [fldTransactionOrderID], [fldKillNumber], [fldTemperature], [ProcessorID], [ExternalBatchId], [fldTransactionAllocatedNote], [fldTransactionAllocated])" & vbCrLf & _
            "OUTPUT INSERTED.[fldTransactionID], INSERTED.[TransactionRowVersion] INTO @Output" & vbCrLf & _
            "VALUES (@fldProductCode, @fldGradeCode, @fldTransactionFresh, @fldPackageCode, @fldTransactionDateTime, @fldTransactionExpiryOffset, @fldTransactionExpiryDate, @fldTransactionPieces, @fldTransactionNetWeight, @fldTransactionExport, @fldOperatorCode, @fldTransactionCarton, @fldProductEAN, @fldTransactionStateID, @fldTransactionSold, @fldTransactionPC, @fldBatchID, @fldTrasnactionMark, @fldTrasnactionNote, @fldTransactionSupplier, @fldTransactionTareWeight, @fldTransactionCustomer, @fldTransactionPrice, @fldExternalSerial, @fldIsProcessed, @fldTransactionActualWeight, @fldTransactionSubOp, @NonTraceableNote, @StockQty, @StockConsumed, @fldTransactionOrderID, @fldKillNumber, @fldTemperature, @ProcessorID, @ExternalBatchId, @fldTransactionAllocatedNote, @fldTransactionAllocated);" & vbCrLf & _
            "SELECT * FROM @Output"

        scCommand = New SqlCommand(strCommand, scConnection, stTransaction)

        scCommand.CommandTimeout = SQLTIMEOUT

        ' Names must match the @ placeholders in the SQL text; SqlClient binds them by name, so
        ' the order they are added in does not matter.
        With scCommand.Parameters
            .Add("@fldProductCode", SqlDbType.NVarChar)
            .Add("@fldGradeCode", SqlDbType.NVarChar)
            .Add("@fldTransactionFresh", SqlDbType.Bit)
            .Add("@fldPackageCode", SqlDbType.NVarChar)
            .Add("@fldTransactionDateTime", SqlDbType.DateTime)
            .Add("@fldTransactionExpiryOffset", SqlDbType.Int)
            .Add("@fldTransactionExpiryDate", SqlDbType.DateTime)
            .Add("@fldTransactionPieces", SqlDbType.Int)
            .Add("@fldTransactionNetWeight", SqlDbType.Money)
            .Add("@fldTransactionExport", SqlDbType.Bit)
            .Add("@fldOperatorCode", SqlDbType.SmallInt)
            .Add("@fldTransactionCarton", SqlDbType.Bit)
            .Add("@fldProductEAN", SqlDbType.BigInt)
            .Add("@fldTransactionStateID", SqlDbType.BigInt)
            .Add("@fldTransactionSold", SqlDbType.Bit)
            .Add("@fldTransactionPC", SqlDbType.NVarChar)
            .Add("@fldBatchID", SqlDbType.BigInt)
            .Add("@fldTrasnactionMark", SqlDbType.Bit)
            .Add("@fldTrasnactionNote", SqlDbType.NVarChar)
            .Add("@fldTransactionSupplier", SqlDbType.NVarChar)
            .Add("@fldTransactionTareWeight", SqlDbType.Money)
            .Add("@fldTransactionCustomer", SqlDbType.NVarChar)
            .Add("@fldTransactionPrice", SqlDbType.SmallMoney)
            .Add("@fldExternalSerial", SqlDbType.NVarChar)
            .Add("@fldIsProcessed", SqlDbType.Bit)
            .Add("@fldTransactionActualWeight", SqlDbType.Decimal)
            .Add("@fldTransactionSubOp", SqlDbType.Bit)
            .Add("@NonTraceableNote", SqlDbType.NVarChar)
            .Add("@StockQty", SqlDbType.Decimal)
            .Add("@StockConsumed", SqlDbType.Decimal)
            .Add("@fldTransactionOrderID", SqlDbType.Int)
            .Add("@fldKillNumber", SqlDbType.BigInt)
            .Add("@fldTemperature", SqlDbType.Decimal)
            .Add("@ProcessorID", SqlDbType.BigInt)
            .Add("@ExternalBatchId", SqlDbType.NVarChar)
            .Add("@fldTransactionAllocatedNote", SqlDbType.NVarChar)
            .Add("@fldTransactionAllocated", SqlDbType.Bit)
        End With

        Return scCommand
    End Function

    Protected Shared Function CreateUpdate(scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
        Dim scCommand As SqlCommand
        Dim strCommand As String

        ' Every column is overwritten from its parameter, so each parameter must be set, even for
        ' fields that did not change.
        strCommand = _
            "DECLARE @Output TABLE([TransactionRowVersion] VARBINARY(8));" & vbCrLf & _
            "UPDATE [Transaction]" & vbCrLf & _
            "SET [fldProductCode] = @fldProductCode, [fldGradeCode] = @fldGradeCode, [fldTransactionFresh] = @fldTransactionFresh, [fldPackageCode] = @fldPackageCode, [fldTransactionDateTime] = @fldTransactionDateTime, [fldTransactionExpiryOffset] = @fldTransactionExpiryOffset, [fldTransactionExpiryDate] = @fldTransactionExpiryDate, [fldTransactionPieces] = @fldTransactionPieces, [fldTransactionNetWeight] = @fldTransactionNetWeight, [fldTransactionExport] = @fldTransactionExport, [fldOperatorCode] = @fldOperatorCode, [fldTransactionCarton] = @fldTransactionCarton, [fldProductEAN] = @fldProductEAN, [fldTransactionStateID] = @fldTransactionStateID, [fldTransactionSold] = @fldTransactionSold, [fldTransactionPC] = @fldTransactionPC, [fldBatchID] = @fldBatchID, [fldTrasnactionMark] = @fldTrasnactionMark, [fldTrasnactionNote] = @fldTrasnactionNote, [fldTransactionSupplier] = @fldTransactionSupplier, [fldTransactionTareWeight] = @fldTransactionTareWeight, [fldTransactionCustomer] = @fldTransactionCustomer, [fldTransactionPrice] = @fldTransactionPrice, [fldExternalSerial] = @fldExternalSerial, [fldIsProcessed] = @fldIsProcessed, [fldTransactionActualWeight] = @fldTransactionActualWeight, [fldTransactionSubOp] = @fldTransactionSubOp, [NonTraceableNote] = @NonTraceableNote, [StockQty] = @StockQty, [StockConsumed] = @StockConsumed, [fldTransactionOrderID] = @fldTransactionOrderID, [fldKillNumber] = @fldKillNumber, [fldTemperature] = @fldTemperature, [ProcessorID] = @ProcessorID, [ExternalBatchId] = @ExternalBatchId, [fldTransactionAllocatedNote] = @fldTransactionAllocatedNote, [fldTransactionAllocated] = @fldTransactionAllocated" & vbCrLf & _
            "OUTPUT INSERTED.[TransactionRowVersion] INTO @Output" & vbCrLf & _
            "WHERE [fldTransactionID] = @fldTransactionID;" & vbCrLf & _
            "SELECT * FROM @Output"

        scCommand = New SqlCommand(strCommand, scConnection, stTransaction)

        scCommand.CommandTimeout = SQLTIMEOUT

        With scCommand.Parameters
            ' The key parameter is used only in the WHERE clause, not in SET, so the update cannot
            ' change the ID.
            .Add("@fldTransactionID", SqlDbType.BigInt)
            .Add("@fldProductCode", SqlDbType.NVarChar)
            .Add("@fldGradeCode", SqlDbType.NVarChar)
            .Add("@fldTransactionFresh", SqlDbType.Bit)
            .Add("@fldPackageCode", SqlDbType.NVarChar)
            .Add("@fldTransactionDateTime", SqlDbType.DateTime)
            .Add("@fldTransactionExpiryOffset", SqlDbType.Int)
            .Add("@fldTransactionExpiryDate", SqlDbType.DateTime)
            .Add("@fldTransactionPieces", SqlDbType.Int)
            .Add("@fldTransactionNetWeight", SqlDbType.Money)
            .Add("@fldTransactionExport", SqlDbType.Bit)
            .Add("@fldOperatorCode", SqlDbType.SmallInt)
            .Add("@fldTransactionCarton", SqlDbType.Bit)
            .Add("@fldProductEAN", SqlDbType.BigInt)
            .Add("@fldTransactionStateID", SqlDbType.BigInt)
            .Add("@fldTransactionSold", SqlDbType.Bit)
            .Add("@fldTransactionPC", SqlDbType.NVarChar)
            .Add("@fldBatchID", SqlDbType.BigInt)
            .Add("@fldTrasnactionMark", SqlDbType.Bit)
            .Add("@fldTrasnactionNote", SqlDbType.NVarChar)
            .Add("@fldTransactionSupplier", SqlDbType.NVarChar)
            .Add("@fldTransactionTareWeight", SqlDbType.Money)
            .Add("@fldTransactionCustomer", SqlDbType.NVarChar)
            .Add("@fldTransactionPrice", SqlDbType.SmallMoney)
            .Add("@fldExternalSerial", SqlDbType.NVarChar)
            .Add("@fldIsProcessed", SqlDbType.Bit)
            .Add("@fldTransactionActualWeight", SqlDbType.Decimal)
            .Add("@fldTransactionSubOp", SqlDbType.Bit)
            .Add("@NonTraceableNote", SqlDbType.NVarChar)
            .Add("@StockQty", SqlDbType.Decimal)
            .Add("@StockConsumed", SqlDbType.Decimal)
            .Add("@fldTransactionOrderID", SqlDbType.Int)
            .Add("@fldKillNumber", SqlDbType.BigInt)
            .Add("@fldTemperature", SqlDbType.Decimal)
            .Add("@ProcessorID", SqlDbType.BigInt)
            .Add("@ExternalBatchId", SqlDbType.NVarChar)
            .Add("@fldTransactionAllocatedNote", SqlDbType.NVarChar)
            .Add("@fldTransactionAllocated", SqlDbType.Bit)
        End With

        Return scCommand
    End Function

    Protected Shared Function CreateDelete(scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
        Dim scCommand As SqlCommand
        Dim strCommand As String

        strCommand = _
            "DELETE FROM [Transaction]" & vbCrLf & _
            "WHERE [fldTransactionID] = @fldTransactionID"

        scCommand = New SqlCommand(strCommand, scConnection, stTransaction)

        scCommand.CommandTimeout = SQLTIMEOUT

        With scCommand.Parameters
            .Add("@fldTransactionID", SqlDbType.BigInt)
        End With

        Return scCommand
    End Function

End Class
