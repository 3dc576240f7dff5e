' Maps rows of the SampleState table to objects that raise change notifications and track whether
' each one is new or edited, and moves them to and from SQL Server through ADO.NET. Single-record
' loads build SELECT commands and read rows through the reader constructor, while Save and Delete
' on one instance pick INSERT, UPDATE or DELETE from the two tracking flags. The list operations
' copy records into a connection-scoped temp table named #Source with SqlBulkCopy, run one MERGE
' or joined DELETE against it, and drop it in a Finally block, so the create, upload, run, drop
' order must be kept. Async members mirror the synchronous ones step for step.
Option Compare Text

Imports System.ComponentModel

''' <summary>
''' Column positions are shared by several members: Ordinals for reading, the parameter indexes
''' added by CreateInsert and CreateUpdate, and the DataTable columns built by CreateBulkMergeTable
''' and CreateBulkDeleteTable, so adding a column means changing all of them together.
''' </summary>
Public Class DbSampleState
    Implements INotifyPropertyChanged

#Region "---------- Fields ----------"

    ''' <summary>
    ''' Raised by the property setters only when the value actually changes, so bound views refresh
    ''' without spurious notifications.
    ''' </summary>
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Primary key of the row; new objects get a freshly generated Guid, so an insert never needs a
    ''' key assigned by the server.
    ''' </summary>
    Private m_gSampleStateID As Guid
    Private m_strSampleStateDescription As String

    ''' <summary>
    ''' True only for objects built with the public constructor; Save and the bulk merges clear it
    ''' once the row has been written, and Delete sends nothing while it is True.
    ''' </summary>
    Private m_blnIsNew As Boolean
    ''' <summary>
    ''' Set only by the description setter; together with m_blnIsNew it decides whether Save writes
    ''' anything and which records the shared Save uploads.
    ''' </summary>
    Private m_blnIsDirty As Boolean

#End Region

#Region "---------- Properties ----------"

    Public Property SampleStateID As Guid
        Get
            Return m_gSampleStateID
        End Get
        Set(value As Guid)
            ' Object.Equals boxes both Guids and compares their values, so assigning the same ID
            ' raises no event. Unlike the description setter this one does not set m_blnIsDirty,
            ' so changing only the ID is not picked up by Save or by the new-or-dirty filter of
            ' the list Save.
            If (Not Object.Equals(m_gSampleStateID, value)) Then
                m_gSampleStateID = value
                RaisePropertyChanged("SampleStateID")
            End If
        End Set
    End Property

    Public Property SampleStateDescription As String
        Get
            Return m_strSampleStateDescription
        End Get
        Set(value As String)
            ' Object.Equals treats two Nothing values as equal and compares strings by value and
            ' case-sensitively, so setting "abc" over "abc" does nothing while setting "ABC" over
            ' "abc" marks the record dirty.
            If (Not Object.Equals(m_strSampleStateDescription, value)) Then
                m_strSampleStateDescription = value
                m_blnIsDirty = True
                RaisePropertyChanged("SampleStateDescription")
            End If
        End Set
    End Property

#End Region

#Region "---------- Constructors ----------"

    ''' <summary>
    ''' Creates an unsaved record: the new Guid becomes its key and m_blnIsNew makes the next Save
    ''' an INSERT.
    ''' </summary>
    Public Sub New()
        m_gSampleStateID = Guid.NewGuid
        m_blnIsNew = True
    End Sub

    ''' <summary>
    ''' Builds a record from the current row of a reader whose columns follow Ordinals, as the
    ''' SELECT from CreateSelect does. Both flags stay False, so a loaded record is neither inserted
    ''' nor updated until its description changes.
    ''' </summary>
    Protected Sub New(drReader As SqlClient.SqlDataReader)
        ' The boxed column value is converted to Guid on assignment, so this column must not be
        ' NULL in the result set.
        m_gSampleStateID = drReader(Ordinals.SampleStateID)
        ' A NULL description becomes Nothing, which SetParamsInsert and SetParamsUpdate turn back
        ' into DBNull.Value when writing.
        m_strSampleStateDescription = If(drReader.IsDBNull(Ordinals.SampleStateDescription), Nothing, drReader.GetString(Ordinals.SampleStateDescription))
    End Sub

#End Region

#Region "---------- Methods ----------"

    ''' <summary>
    ''' Protected so derived classes can raise the event for their own properties; the name passed
    ''' must match the property name for bindings to react.
    ''' </summary>
    Protected Sub RaisePropertyChanged(strPropertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(strPropertyName))
    End Sub

#Region "---------- Record Methods ----------"

    Protected Sub SetParamsInsert(scCommand As SqlClient.SqlCommand)
        scCommand.Parameters(0).Value = m_gSampleStateID
        scCommand.Parameters(1).Value = If(m_strSampleStateDescription, CObj(DBNull.Value))
    End Sub

    ''' <summary>
    ''' Same positions as the insert, because CreateUpdate adds its parameters in the same order
    ''' even though its SQL text names them the other way round.
    ''' </summary>
    Protected Sub SetParamsUpdate(scCommand As SqlClient.SqlCommand)
        scCommand.Parameters(0).Value = m_gSampleStateID
        scCommand.Parameters(1).Value = If(m_strSampleStateDescription, CObj(DBNull.Value))
    End Sub

    ''' <summary>
    ''' CreateDelete adds only the key parameter, at index 0.
    ''' </summary>
    Protected Sub SetParamsDelete(scCommand As SqlClient.SqlCommand)
        scCommand.Parameters(0).Value = m_gSampleStateID
    End Sub

    ''' <summary>
    ''' Writes into a row from CreateBulkMergeTable, whose column 0 is the ID and column 1 the
    ''' description.
    ''' </summary>
    Protected Sub SetRowMerge(drRow As DataRow)
        drRow(0) = m_gSampleStateID
        drRow(1) = m_strSampleStateDescription
    End Sub

    ''' <summary>
    ''' Only the key is needed, matching the single column of CreateBulkDeleteTable.
    ''' </summary>
    Protected Sub SetRowDelete(drRow As DataRow)
        drRow(0) = m_gSampleStateID
    End Sub

    ''' <summary>
    ''' Reads every row of SampleState with no filter or sort, so row order is whatever the server
    ''' returns; an empty table gives an empty list, not Nothing.
    ''' </summary>
    Public Shared Function LoadAll(scConnection As SqlClient.SqlConnection, Optional stTransaction As SqlClient.SqlTransaction = Nothing) As List(Of DbSampleState)

        Using scCommand As SqlClient.SqlCommand = CreateSelect(Nothing, Nothing, Nothing, scConnection, stTransaction)
            Return LoadFromCommandList(scCommand)
        End Using

    End Function

    ''' <summary>
    ''' The ID travels as a UniqueIdentifier parameter rather than in the SQL text. Returns Nothing
    ''' when no row has that ID; if several rows matched, only the first one read is used.
    ''' </summary>
    Public Shared Function LoadByID(gSampleStateID As Guid, scConnection As SqlClient.SqlConnection, Optional stTransaction As SqlClient.SqlTransaction = Nothing) As DbSampleState

        Using scCommand As SqlClient.SqlCommand = CreateSelect({"[SampleStateID] = @SampleStateID"}, {CreateParam("@SampleStateID", SqlDbType.UniqueIdentifier, gSampleStateID)}, Nothing, scConnection, stTransaction)
            Return LoadFromCommand(scCommand)
        End Using

    End Function

    ''' <summary>
    ''' Chooses the statement from the flags: new records are inserted, saved records with a changed
    ''' description are updated, and records that are neither cause no database call. The flags are
    ''' cleared only after ExecuteNonQuery returns, so a failing command leaves the record still
    ''' marked for the next attempt.
    ''' </summary>
    Public Sub Save(scConnection As SqlClient.SqlConnection, Optional stTransaction As SqlClient.SqlTransaction = Nothing)

        If (m_blnIsNew) Then

            ' Perform an insert.
            Using scCommand As SqlClient.SqlCommand = CreateInsert(scConnection, stTransaction)

                ' Set the parameter values.
                SetParamsInsert(scCommand)

                ' Execute the command.
                scCommand.ExecuteNonQuery()

                ' Mark as having been saved.
                m_blnIsNew = False
                m_blnIsDirty = False

            End Using

        ElseIf (m_blnIsDirty) Then

            ' Perform an update.
            Using scCommand As SqlClient.SqlCommand = CreateUpdate(scConnection, stTransaction)

                ' Set the parameter values.
                SetParamsUpdate(scCommand)

                ' Execute the command.
                scCommand.ExecuteNonQuery()

                ' Mark as having been saved.
                m_blnIsNew = False
                m_blnIsDirty = False

            End Using

        End If

    End Sub

    Public Sub Delete(scConnection As SqlClient.SqlConnection, Optional stTransaction As SqlClient.SqlTransaction = Nothing)

        ' A record that was never saved has no row to remove, so nothing is sent. The flags are
        ' not changed afterwards, so a later Save on the same instance issues an UPDATE if it is
        ' dirty rather than an INSERT.
        If (Not m_blnIsNew) Then

            ' Perform a delete.
            Using scCommand As SqlClient.SqlCommand = CreateDelete(scConnection, stTransaction)

                ' Set the parameter values.
                SetParamsDelete(scCommand)

                ' Execute the command.
                scCommand.ExecuteNonQuery()

            End Using

        End If

    End Sub

    ''' <summary>
    ''' Uploads only records that are new or dirty, inserting missing IDs and updating changed
    ''' descriptions; table rows absent from the list are left alone. For example, with one new, one
    ''' dirty and one unchanged record, two rows go to #Source and the result is at most Inserted 1,
    ''' Updated 1, Total 2, with Updated 0 if the dirty description already matches the stored one.
    ''' </summary>
    Public Shared Function Save(lstRecords As List(Of DbSampleState), scConnection As SqlClient.SqlConnection, Optional stTransaction As SqlClient.SqlTransaction = Nothing) As Changes

        ' Populate a list of database records that are either new, or have been modified.
        Dim lstTargets As LinkedList(Of DbSampleState) = New LinkedList(Of DbSampleState)
        For Each dtRecord As DbSampleState In lstRecords
            ' Reads the private flags of other instances directly, which is allowed because the
            ' code runs inside the same class.
            If (dtRecord.m_blnIsNew OrElse dtRecord.m_blnIsDirty) Then lstTargets.AddLast(dtRecord)
        Next dtRecord

        ' Upload the record changes.
        Return BulkMerge(lstTargets.ToArray, True, True, False, scConnection, stTransaction)

    End Function

    ''' <summary>
    ''' Makes the table match the list: every record is uploaded regardless of flags, missing IDs
    ''' are inserted, changed descriptions updated, and because deletes are on with no partition
    ''' fields, every SampleState row whose ID is absent from the list is deleted. Passing an empty
    ''' list therefore deletes every row of the table.
    ''' </summary>
    Public Shared Function Sync(lstRecords As List(Of DbSampleState), scConnection As SqlClient.SqlConnection, Optional stTransaction As SqlClient.SqlTransaction = Nothing) As Changes

        ' Upload the record changes.
        Return BulkMerge(lstRecords.ToArray, True, True, True, scConnection, stTransaction)

    End Function

    ''' <summary>
    ''' Deletes the rows whose IDs appear in the list and returns how many rows the server removed;
    ''' IDs with no row are skipped silently and the records' flags are not touched.
    ''' </summary>
    Public Shared Function Delete(lstRecords As List(Of DbSampleState), scConnection As SqlClient.SqlConnection, Optional stTransaction As SqlClient.SqlTransaction = Nothing) As Integer

        ' Upload the record changes.
        Return BulkDelete(lstRecords.ToArray, scConnection, stTransaction)

    End Function

    ''' <summary>
    ''' The temp table is created before the Try so that a failed CREATE never leads to a DROP of a
    ''' table that does not exist, while any failure after it still drops #Source in the Finally.
    ''' Because an error propagates out of the Try, the loop that clears the flags runs only after a
    ''' successful merge.
    ''' </summary>
    Private Shared Function BulkMerge(atRecords As DbSampleState(), blnInsert As Boolean, blnUpdate As Boolean, blnDelete As Boolean, scConnection As SqlClient.SqlConnection, stTransaction As SqlClient.SqlTransaction) As Changes

        ' Create a temp table to copy our data into.
        CreateMergeSourceTempTable(scConnection, stTransaction)

        Dim chgResult As Changes

        Try

            ' Bulk copy data from the records into the temp table.
            UploadMergeRecordsToTemp(atRecords, scConnection, stTransaction)

            ' Execute 'MERGE' statement into target table.
            Using scCommand As SqlClient.SqlCommand = CreateBulkMerge(blnInsert, blnUpdate, blnDelete, Nothing, scConnection, stTransaction)
                ' ProcessMerge executes the batch and tallies the actions the MERGE reports; the
                ' command is disposed when the reading is done.
                chgResult = ProcessMerge(atRecords, scCommand, scConnection, stTransaction)
            End Using

        Finally

            ' Drop the source temp table.
            DropSourceTempTable(scConnection, stTransaction)

        End Try

        ' Mark the records as having been saved.
        For Each dtRecord As DbSampleState In atRecords
            ' Every record passed in is marked saved, including ones the MERGE left unchanged
            ' because their description already matched.
            dtRecord.m_blnIsNew = False
            dtRecord.m_blnIsDirty = False
        Next dtRecord

        Return chgResult

    End Function

    ''' <summary>
    ''' Same create, upload, run, drop sequence as BulkMerge, but #Source holds only IDs and the
    ''' result is the DELETE's row count rather than a Changes summary.
    ''' </summary>
    Private Shared Function BulkDelete(atRecords As DbSampleState(), scConnection As SqlClient.SqlConnection, stTransaction As SqlClient.SqlTransaction) As Integer

        ' Create a temp table to copy our data into.
        CreateDeleteSourceTempTable(scConnection, stTransaction)

        Try

            Dim drRecord As DataRow

            ' Create a temporary in-memory table to copy data into.
            Using dtBatch As DataTable = CreateBulkDeleteTable

                ' Copy the records into the temp datatable.
                For Each dtRecord As DbSampleState In atRecords
                    ' NewRow only gives the row the table's shape; Rows.Add is what puts it into
                    ' the batch that gets copied.
                    drRecord = dtBatch.NewRow
                    dtRecord.SetRowDelete(drRecord)
                    dtBatch.Rows.Add(drRecord)
                Next dtRecord

                ' Bulk copy data from the records into the temp table.
                Using scBulkCopy As New SqlClient.SqlBulkCopy(scConnection, SqlClient.SqlBulkCopyOptions.Default, stTransaction)
                    ' The # prefix names a local temporary table visible only to this connection's
                    ' session, which is why every step must be given the same connection and
                    ' transaction.
                    scBulkCopy.DestinationTableName = "#Source"
                    For Each dtColumn As DataColumn In dtBatch.Columns
                        ' Columns are mapped by name, not position, so the DataTable column names
                        ' must match the #Source column names exactly.
                        scBulkCopy.ColumnMappings.Add(New SqlClient.SqlBulkCopyColumnMapping(dtColumn.ColumnName, dtColumn.ColumnName))
                    Next dtColumn
                    scBulkCopy.WriteToServer(dtBatch)
                End Using

            End Using

            ' Execute 'DELETE' statement into target table.
            Using scCommand As SqlClient.SqlCommand = CreateBulkDelete(scConnection, stTransaction)
                ' The Return runs inside the Try, so the Finally still drops #Source before the
                ' count reaches the caller.
                Return scCommand.ExecuteNonQuery
            End Using

        Finally

            ' Drop the source temp table.
            DropSourceTempTable(scConnection, stTransaction)

        End Try

    End Function

    ''' <summary>
    ''' Reads the rows produced by the final SELECT of the MERGE batch, one per affected target row,
    ''' and counts them by action.
    ''' </summary>
    Private Shared Function ProcessMerge(atRecords As DbSampleState(), scMerge As SqlClient.SqlCommand, scConnection As SqlClient.SqlConnection, stTransaction As SqlClient.SqlTransaction) As Changes

        Dim intInserted As Integer
        Dim intUpdated As Integer
        Dim intDeleted As Integer

        Using drReader As SqlClient.SqlDataReader = scMerge.ExecuteReader

            Try

                ' Read the merge output.
                Do While (drReader.Read)
                    ' Column 0 is __Action__ from @Output, holding the $action text; lower-casing
                    ' lets the Case labels match and any other value is ignored. For output rows
                    ' INSERT, UPDATE, UPDATE the result is Inserted 1, Updated 2, Deleted 0, Total
                    ' 3.
                    Select Case CStr(drReader(0)).ToLower
                        Case "insert"
                            intInserted += 1
                        Case "update"
                            intUpdated += 1
                        Case "delete"
                            intDeleted += 1
                    End Select
                Loop

            Finally
                drReader.Close()
            End Try

        End Using

        ' Return a summary of the changes.
        Return New Changes(intInserted, intUpdated, intDeleted)

    End Function

    ''' <summary>
    ''' Copies the records into #Source in one bulk operation. Only the two mapped columns are
    ''' written; __RecordIndex__ is not in the DataTable, so the server fills it from its
    ''' IDENTITY(0, 1) definition, starting at 0.
    ''' </summary>
    Private Shared Sub UploadMergeRecordsToTemp(atRecords As DbSampleState(), scConnection As SqlClient.SqlConnection, stTransaction As SqlClient.SqlTransaction)

        Dim drRecord As DataRow

        ' Create a temporary in-memory table to copy data into.
        Using dtBatch As DataTable = CreateBulkMergeTable

            ' Copy the records into the temp datatable.
            For Each dtRecord As DbSampleState In atRecords
                drRecord = dtBatch.NewRow
                dtRecord.SetRowMerge(drRecord)
                dtBatch.Rows.Add(drRecord)
            Next dtRecord

            ' Bulk copy data from the records into the temp table.
            Using scBulkCopy As New SqlClient.SqlBulkCopy(scConnection, SqlClient.SqlBulkCopyOptions.Default, stTransaction)
                scBulkCopy.DestinationTableName = "#Source"
                For Each dtColumn As DataColumn In dtBatch.Columns
                    scBulkCopy.ColumnMappings.Add(New SqlClient.SqlBulkCopyColumnMapping(dtColumn.ColumnName, dtColumn.ColumnName))
                Next dtColumn
                scBulkCopy.WriteToServer(dtBatch)
            End Using

        End Using

    End Sub

    ''' <summary>
    ''' #Source must not already exist on the connection, or this CREATE fails; DropSourceTempTable
    ''' is what removes it. NVARCHAR(MAX) accepts descriptions of any length, and __RecordIndex__ is
    ''' the value the MERGE OUTPUT clause reports for each source row.
    ''' </summary>
    Protected Shared Sub CreateMergeSourceTempTable(scConnection As SqlClient.SqlConnection, stTransaction As SqlClient.SqlTransaction)

        ' Create a temp table to upload our records into.
        Using scCommand As SqlClient.SqlCommand = SqlCommandFactory.Create("CREATE TABLE [#Source] ([SampleStateID] UNIQUEIDENTIFIER, [SampleStateDescription] NVARCHAR(MAX), [__RecordIndex__] BIGINT IDENTITY(0, 1))", scConnection, stTransaction)
            scCommand.ExecuteNonQuery()
        End Using

    End Sub

    ''' <summary>
    ''' The delete variant holds only the key column that CreateBulkDelete joins on.
    ''' </summary>
    Protected Shared Sub CreateDeleteSourceTempTable(scConnection As SqlClient.SqlConnection, stTransaction As SqlClient.SqlTransaction)

        ' Create a temp table to upload our records into.
        Using scCommand As SqlClient.SqlCommand = SqlCommandFactory.Create("CREATE TABLE [#Source] ([SampleStateID] UNIQUEIDENTIFIER)", scConnection, stTransaction)
            scCommand.ExecuteNonQuery()
        End Using

    End Sub

    ''' <summary>
    ''' Called from Finally blocks, so it runs after both successful and failed bulk operations.
    ''' </summary>
    Protected Shared Sub DropSourceTempTable(scConnection As SqlClient.SqlConnection, stTransaction As SqlClient.SqlTransaction)

        ' Delete the temp table.
        Using scCommand As SqlClient.SqlCommand = SqlCommandFactory.Create("DROP TABLE [#Source]", scConnection, stTransaction)
            scCommand.ExecuteNonQuery()
        End Using

    End Sub

    ''' <summary>
    ''' Column names and order here are what SetRowMerge fills by position and what the bulk copy
    ''' maps by name to #Source; the DataTable's own name plays no part in the copy.
    ''' </summary>
    Private Shared Function CreateBulkMergeTable() As DataTable
        Dim dtBatch As New DataTable("SampleState")
        dtBatch.Columns.Add("SampleStateID", GetType(Guid))
        dtBatch.Columns.Add("SampleStateDescription", GetType(String))
        Return dtBatch
    End Function

    ''' <summary>
    ''' Single-column shape filled by SetRowDelete and mapped by name onto the delete variant of
    ''' #Source.
    ''' </summary>
    Private Shared Function CreateBulkDeleteTable() As DataTable
        Dim dtBatch As New DataTable("SampleState")
        dtBatch.Columns.Add("SampleStateID", GetType(Guid))
        Return dtBatch
    End Function

    ''' <summary>
    ''' Returns the record built from the first row only, or Nothing when the command yields no
    ''' rows.
    ''' </summary>
    Protected Shared Function LoadFromCommand(scCommand As SqlClient.SqlCommand) As DbSampleState
        Dim dtRecord As DbSampleState = Nothing
        Using drReader As SqlClient.SqlDataReader = scCommand.ExecuteReader
            Try
                If (drReader.Read) Then dtRecord = New DbSampleState(drReader)
            Finally
                drReader.Close()
            End Try
        End Using
        Return dtRecord
    End Function

    ''' <summary>
    ''' Builds one record per row in reader order; with no rows the list is empty.
    ''' </summary>
    Protected Shared Function LoadFromCommandList(scCommand As SqlClient.SqlCommand) As List(Of DbSampleState)
        Dim lstRecords As New List(Of DbSampleState)
        Using drReader As SqlClient.SqlDataReader = scCommand.ExecuteReader
            Try
                Do While (drReader.Read)
                    lstRecords.Add(New DbSampleState(drReader))
                Loop
            Finally
                drReader.Close()
            End Try
        End Using
        Return lstRecords
    End Function

    ''' <summary>
    ''' Value is set in the initializer, so the parameter carries both the given SQL type and the
    ''' value when added to a command.
    ''' </summary>
    Protected Shared Function CreateParam(strName As String, sdtType As SqlDbType, objValue As Object) As SqlClient.SqlParameter
        Return New SqlClient.SqlParameter(strName, sdtType) With {.Value = objValue}
    End Function

    Protected Shared Function CreateSelect(astrWhere As String(), aspParams As SqlClient.SqlParameter(), astrSort As String(), scConnection As SqlClient.SqlConnection, stTransaction As SqlClient.SqlTransaction) As SqlClient.SqlCommand

        ' The column order here is the order Ordinals indexes.
        Dim strSql As String = "SELECT [SampleStateID], [SampleStateDescription]" & vbCrLf & "FROM [SampleState]"

        If (astrWhere IsNot Nothing AndAlso astrWhere.Length > 0) Then
            strSql = strSql & vbCrLf & "WHERE (" & String.Join(")" & vbCrLf & "AND (", astrWhere) & ")"
        End If

        If (astrSort IsNot Nothing AndAlso astrSort.Length > 0) Then
            strSql = strSql & vbCrLf & "ORDER BY " & String.Join(", ", astrSort)
        End If

        Dim scCommand As SqlClient.SqlCommand = SqlCommandFactory.Create(strSql, scConnection, stTransaction)
        If (aspParams IsNot Nothing AndAlso aspParams.Length > 0) Then
            scCommand.Parameters.AddRange(aspParams)
        End If
        Return scCommand

    End Function

    ''' <summary>
    ''' Parameters are declared with a type but no value; SetParamsInsert fills them by index, so
    ''' the Add order must stay ID then description.
    ''' </summary>
    Private Shared Function CreateInsert(scConnection As SqlClient.SqlConnection, stTransaction As SqlClient.SqlTransaction) As SqlClient.SqlCommand
        Dim scCommand As SqlClient.SqlCommand = SqlCommandFactory.Create("INSERT INTO [SampleState] ([SampleStateID], [SampleStateDescription])" & vbCrLf & "VALUES (@SampleStateID, @SampleStateDescription)", scConnection, stTransaction)
        scCommand.Parameters.Add("@SampleStateID", SqlDbType.UniqueIdentifier)
        scCommand.Parameters.Add("@SampleStateDescription", SqlDbType.NVarChar)
        Return scCommand
    End Function

    ''' <summary>
    ''' Index 0 must remain the ID and index 1 the description, because SetParamsUpdate fills them
    ''' by position; the SQL text refers to them by name, so its order does not matter.
    ''' </summary>
    Private Shared Function CreateUpdate(scConnection As SqlClient.SqlConnection, stTransaction As SqlClient.SqlTransaction) As SqlClient.SqlCommand
        Dim scCommand As SqlClient.SqlCommand = SqlCommandFactory.Create("UPDATE [SampleState]" & vbCrLf & "SET [SampleStateDescription] = @SampleStateDescription" & vbCrLf & "WHERE [SampleStateID] = @SampleStateID", scConnection, stTransaction)
        scCommand.Parameters.Add("@SampleStateID", SqlDbType.UniqueIdentifier)
        scCommand.Parameters.Add("@SampleStateDescription", SqlDbType.NVarChar)
        Return scCommand
    End Function

    ''' <summary>
    ''' The single key parameter is filled by SetParamsDelete at index 0.
    ''' </summary>
    Private Shared Function CreateDelete(scConnection As SqlClient.SqlConnection, stTransaction As SqlClient.SqlTransaction) As SqlClient.SqlCommand
        Dim scCommand As SqlClient.SqlCommand = SqlCommandFactory.Create("DELETE FROM [SampleState]" & vbCrLf & "WHERE [SampleStateID] = @SampleStateID", scConnection, stTransaction)
        scCommand.Parameters.Add("@SampleStateID", SqlDbType.UniqueIdentifier)
        Return scCommand
    End Function

    ''' <summary>
    ''' Builds one batch: a table variable to collect output, a MERGE from #Source into SampleState
    ''' keyed on ID, then a SELECT of the collected rows for ProcessMerge. At least one of the three
    ''' flags must be True, because a MERGE needs a WHEN clause. Partition fields, when given, add
    ''' equality conditions to the match and limit deletes to rows whose fields equal @-parameters
    ''' of the same name, which the caller would have to add to the command; the callers in this
    ''' class pass Nothing.
    ''' </summary>
    Private Shared Function CreateBulkMerge(blnInsert As Boolean, blnUpdate As Boolean, blnDelete As Boolean, astrPartitionFields As String(), scConnection As SqlClient.SqlConnection, stTransaction As SqlClient.SqlTransaction) As SqlClient.SqlCommand

        Dim strSql As String = "DECLARE @Output TABLE([__Action__] NVARCHAR(10), [__RecordIndex__] BIGINT);" & vbCrLf & "MERGE INTO [SampleState] AS d" & vbCrLf & "USING [#Source] AS s" & vbCrLf & "ON (d.[SampleStateID] = s.[SampleStateID])" & vbCrLf

        ' With fields {"F"} this appends AND (d.[F] = s.[F]) to the ON clause, so source and
        ' target rows must agree on F as well as on the ID to match.
        If (astrPartitionFields IsNot Nothing AndAlso astrPartitionFields.Length > 0) Then
            strSql = strSql & "AND (" & String.Join(") AND (", astrPartitionFields.Select(Function(strField As String) "d.[" & strField & "] = s.[" & strField & "]").ToArray) & ")" & vbCrLf
        End If

        If (blnInsert) Then
            strSql &= "WHEN NOT MATCHED BY TARGET" & vbCrLf
            strSql &= "    THEN INSERT ([SampleStateID], [SampleStateDescription])" & vbCrLf
            strSql &= "    VALUES (s.[SampleStateID], s.[SampleStateDescription])" & vbCrLf
        End If

        ' Without partition fields, NOT MATCHED BY SOURCE covers every target row whose ID is
        ' missing from #Source, which is the whole table minus the uploaded IDs.
        If (blnDelete) Then
            If (astrPartitionFields IsNot Nothing AndAlso astrPartitionFields.Length > 0) Then
                strSql = strSql & "WHEN NOT MATCHED BY SOURCE AND (" & String.Join(") AND (", astrPartitionFields.Select(Function(strField As String) "d.[" & strField & "] = @" & strField).ToArray) & ")" & vbCrLf
            Else
                strSql &= "WHEN NOT MATCHED BY SOURCE" & vbCrLf
            End If
            strSql &= "    THEN DELETE" & vbCrLf
        End If

        If (blnUpdate) Then
            ' Updates only when the descriptions differ, treating two NULLs as equal: d NULL and s
            ' NULL gives NOT(false OR true), no update; d NULL and s 'x' gives NOT(false OR
            ' false), update. COLLATE DATABASE_DEFAULT puts both sides on one collation, since
            ' #Source lives in tempdb; under a case-insensitive database collation 'Abc' and 'abc'
            ' count as equal and are not updated.
            strSql &= "WHEN MATCHED AND ((NOT ((d.[SampleStateDescription] IS NOT NULL AND s.[SampleStateDescription] IS NOT NULL AND d.[SampleStateDescription] COLLATE DATABASE_DEFAULT = s.[SampleStateDescription] COLLATE DATABASE_DEFAULT) OR (d.[SampleStateDescription] IS NULL AND s.[SampleStateDescription] IS NULL))))" & vbCrLf
            strSql &= "    THEN UPDATE SET d.[SampleStateDescription] = s.[SampleStateDescription]" & vbCrLf
        End If

        ' $action yields INSERT, UPDATE or DELETE for each affected row; a deleted row has no
        ' source row, so its __RecordIndex__ is NULL. The semicolon terminates the MERGE, which
        ' SQL Server requires.
        strSql &= "OUTPUT $action, s.[__RecordIndex__] INTO @Output;" & vbCrLf
        strSql &= "SELECT * FROM @Output"

        Return SqlCommandFactory.Create(strSql, scConnection, stTransaction)

    End Function

    ''' <summary>
    ''' The inner join limits the delete to IDs present in #Source, and ExecuteNonQuery on this
    ''' command reports the rows removed from SampleState.
    ''' </summary>
    Private Shared Function CreateBulkDelete(scConnection As SqlClient.SqlConnection, stTransaction As SqlClient.SqlTransaction) As SqlClient.SqlCommand
        Return SqlCommandFactory.Create("DELETE d" & vbCrLf & "FROM [SampleState] d" & vbCrLf & "INNER JOIN [#Source] s ON d.[SampleStateID] = s.[SampleStateID]", scConnection, stTransaction)
    End Function

    ''' <summary>
    ''' Positions of the columns in the SELECT built by CreateSelect, used by the reader
    ''' constructor; the private constructor only exists to stop instances.
    ''' </summary>
    Protected NotInheritable Class Ordinals

        Private Sub New()
            ' No construction permitted.
        End Sub

        Public Const SampleStateID As Integer = 0
        Public Const SampleStateDescription As Integer = 1

    End Class

    ''' <summary>
    ''' Summary returned by the bulk merges. Total is computed once in the constructor, so assigning
    ''' the public fields afterwards does not update it; New Changes(2, 1, 0) gives Total 3.
    ''' </summary>
    Public Structure Changes

        Public Total As Integer
        Public Inserted As Integer
        Public Updated As Integer
        Public Deleted As Integer

        Public Sub New(intInserted As Integer, intUpdated As Integer, intDeleted As Integer)
            Total = intInserted + intUpdated + intDeleted
            Inserted = intInserted
            Updated = intUpdated
            Deleted = intDeleted
        End Sub

    End Structure

#End Region

#Region "---------- Async Methods ----------"

    ''' <summary>
    ''' Async twin of LoadAll; the Using keeps the command alive until the awaited read has
    ''' finished.
    ''' </summary>
    Public Shared Async Function LoadAllAsync(scConnection As SqlClient.SqlConnection, Optional stTransaction As SqlClient.SqlTransaction = Nothing) As Task(Of List(Of DbSampleState))
        Using scCommand As SqlClient.SqlCommand = CreateSelect(Nothing, Nothing, Nothing, scConnection, stTransaction)
            Return Await LoadFromCommandListAsync(scCommand)
        End Using
    End Function

    ''' <summary>
    ''' Async twin of LoadByID, returning Nothing when no row has the ID.
    ''' </summary>
    Public Shared Async Function LoadByIDAsync(gSampleStateID As Guid, scConnection As SqlClient.SqlConnection, Optional stTransaction As SqlClient.SqlTransaction = Nothing) As Task(Of DbSampleState)
        Using scCommand As SqlClient.SqlCommand = CreateSelect({"[SampleStateID] = @SampleStateID"}, {CreateParam("@SampleStateID", SqlDbType.UniqueIdentifier, gSampleStateID)}, Nothing, scConnection, stTransaction)
            Return Await LoadFromCommandAsync(scCommand)
        End Using
    End Function

    ''' <summary>
    ''' Same flag logic as Save; the flags are cleared only after the awaited command completes
    ''' without error.
    ''' </summary>
    Public Async Function SaveAsync(scConnection As SqlClient.SqlConnection, Optional stTransaction As SqlClient.SqlTransaction = Nothing) As Task
        If (m_blnIsNew) Then
            Using scCommand As SqlClient.SqlCommand = CreateInsert(scConnection, stTransaction)
                SetParamsInsert(scCommand)
                Await scCommand.ExecuteNonQueryAsync()
                m_blnIsNew = False
                m_blnIsDirty = False
            End Using
        ElseIf (m_blnIsDirty) Then
            Using scCommand As SqlClient.SqlCommand = CreateUpdate(scConnection, stTransaction)
                SetParamsUpdate(scCommand)
                Await scCommand.ExecuteNonQueryAsync()
                m_blnIsNew = False
                m_blnIsDirty = False
            End Using
        End If
    End Function

    ''' <summary>
    ''' Same rule as Delete: nothing is sent for a record that was never saved, and the flags are
    ''' left unchanged.
    ''' </summary>
    Public Async Function DeleteAsync(scConnection As SqlClient.SqlConnection, Optional stTransaction As SqlClient.SqlTransaction = Nothing) As Task
        If (Not m_blnIsNew) Then
            Using scCommand As SqlClient.SqlCommand = CreateDelete(scConnection, stTransaction)
                SetParamsDelete(scCommand)
                Await scCommand.ExecuteNonQueryAsync()
            End Using
        End If
    End Function

    ''' <summary>
    ''' Same new-or-dirty filter as the shared Save before the records are merged.
    ''' </summary>
    Public Shared Async Function SaveAsync(lstRecords As List(Of DbSampleState), scConnection As SqlClient.SqlConnection, Optional stTransaction As SqlClient.SqlTransaction = Nothing) As Task(Of Changes)
        Dim lstTargets As LinkedList(Of DbSampleState) = New LinkedList(Of DbSampleState)
        For Each dtRecord As DbSampleState In lstRecords
            If (dtRecord.m_blnIsNew OrElse dtRecord.m_blnIsDirty) Then lstTargets.AddLast(dtRecord)
        Next dtRecord
        Return Await BulkMergeAsync(lstTargets.ToArray, True, True, False, scConnection, stTransaction)
    End Function

    ''' <summary>
    ''' Same whole-table sync as Sync, including deleting every row when the list is empty.
    ''' </summary>
    Public Shared Async Function SyncAsync(lstRecords As List(Of DbSampleState), scConnection As SqlClient.SqlConnection, Optional stTransaction As SqlClient.SqlTransaction = Nothing) As Task(Of Changes)
        Return Await BulkMergeAsync(lstRecords.ToArray, True, True, True, scConnection, stTransaction)
    End Function

    Public Shared Async Function DeleteAsync(lstRecords As List(Of DbSampleState), scConnection As SqlClient.SqlConnection, Optional stTransaction As SqlClient.SqlTransaction = Nothing) As Task(Of Integer)
        Return Await BulkDeleteAsync(lstRecords.ToArray, scConnection, stTransaction)
    End Function

    ''' <summary>
    ''' Only creating the temp table and running the MERGE are awaited; the bulk upload and the DROP
    ''' run synchronously on the same connection and transaction.
    ''' </summary>
    Private Shared Async Function BulkMergeAsync(atRecords As DbSampleState(), blnInsert As Boolean, blnUpdate As Boolean, blnDelete As Boolean, scConnection As SqlClient.SqlConnection, stTransaction As SqlClient.SqlTransaction) As Task(Of Changes)
        Dim chgResult As Changes
        Await CreateMergeSourceTempTableAsync(scConnection, stTransaction)
        Try
            UploadMergeRecordsToTemp(atRecords, scConnection, stTransaction)
            Using scCommand As SqlClient.SqlCommand = CreateBulkMerge(blnInsert, blnUpdate, blnDelete, Nothing, scConnection, stTransaction)
                chgResult = Await ProcessMergeAsync(atRecords, scCommand, scConnection, stTransaction)
            End Using
        Finally
            DropSourceTempTable(scConnection, stTransaction)
        End Try
        For Each dtRecord As DbSampleState In atRecords
            dtRecord.m_blnIsNew = False
            dtRecord.m_blnIsDirty = False
        Next dtRecord
        Return chgResult
    End Function

    ''' <summary>
    ''' Same steps as BulkDelete, with the temp table creation and the final DELETE awaited.
    ''' </summary>
    Private Shared Async Function BulkDeleteAsync(atRecords As DbSampleState(), scConnection As SqlClient.SqlConnection, stTransaction As SqlClient.SqlTransaction) As Task(Of Integer)
        Await CreateDeleteSourceTempTableAsync(scConnection, stTransaction)
        Try
            Dim drRecord As DataRow
            Using dtBatch As DataTable = CreateBulkDeleteTable
                For Each dtRecord As DbSampleState In atRecords
                    drRecord = dtBatch.NewRow
                    dtRecord.SetRowDelete(drRecord)
                    dtBatch.Rows.Add(drRecord)
                Next dtRecord
                Using scBulkCopy As New SqlClient.SqlBulkCopy(scConnection, SqlClient.SqlBulkCopyOptions.Default, stTransaction)
                    scBulkCopy.DestinationTableName = "#Source"
                    For Each dtColumn As DataColumn In dtBatch.Columns
                        scBulkCopy.ColumnMappings.Add(New SqlClient.SqlBulkCopyColumnMapping(dtColumn.ColumnName, dtColumn.ColumnName))
                    Next dtColumn
                    scBulkCopy.WriteToServer(dtBatch)
                End Using
            End Using
            Using scCommand As SqlClient.SqlCommand = CreateBulkDelete(scConnection, stTransaction)
                ' As in BulkDelete, returning inside the Try still runs the DROP before the task
                ' completes.
                Return Await scCommand.ExecuteNonQueryAsync
            End Using
        Finally
            DropSourceTempTable(scConnection, stTransaction)
        End Try
    End Function

    ''' <summary>
    ''' Async twin of ProcessMerge, counting the same action values from the batch output.
    ''' </summary>
    Private Shared Async Function ProcessMergeAsync(atRecords As DbSampleState(), scMerge As SqlClient.SqlCommand, scConnection As SqlClient.SqlConnection, stTransaction As SqlClient.SqlTransaction) As Task(Of Changes)
        Dim intInserted As Integer
        Dim intUpdated As Integer
        Dim intDeleted As Integer
        Using drReader As SqlClient.SqlDataReader = Await scMerge.ExecuteReaderAsync
            Try
                Do While (Await drReader.ReadAsync)
                    Select Case CStr(drReader(0)).ToLower
                        Case "insert"
                            intInserted += 1
                        Case "update"
                            intUpdated += 1
                        Case "delete"
                            intDeleted += 1
                    End Select
                Loop
            Finally
                drReader.Close()
            End Try
        End Using
        Return New Changes(intInserted, intUpdated, intDeleted)
    End Function

    ''' <summary>
    ''' Async form of CreateMergeSourceTempTable, with the same table definition.
    ''' </summary>
    Protected Shared Async Function CreateMergeSourceTempTableAsync(scConnection As SqlClient.SqlConnection, stTransaction As SqlClient.SqlTransaction) As Task
        Using scCommand As SqlClient.SqlCommand = SqlCommandFactory.Create("CREATE TABLE [#Source] ([SampleStateID] UNIQUEIDENTIFIER, [SampleStateDescription] NVARCHAR(MAX), [__RecordIndex__] BIGINT IDENTITY(0, 1))", scConnection, stTransaction)
            Await scCommand.ExecuteNonQueryAsync()
        End Using
    End Function

    ''' <summary>
    ''' Async form of CreateDeleteSourceTempTable, with the same single key column.
    ''' </summary>
    Protected Shared Async Function CreateDeleteSourceTempTableAsync(scConnection As SqlClient.SqlConnection, stTransaction As SqlClient.SqlTransaction) As Task
        Using scCommand As SqlClient.SqlCommand = SqlCommandFactory.Create("CREATE TABLE [#Source] ([SampleStateID] UNIQUEIDENTIFIER)", scConnection, stTransaction)
            Await scCommand.ExecuteNonQueryAsync()
        End Using
    End Function

    ''' <summary>
    ''' Async form of DropSourceTempTable.
    ''' </summary>
    Protected Shared Async Function DropSourceTempTableAsync(scConnection As SqlClient.SqlConnection, stTransaction As SqlClient.SqlTransaction) As Task
        Using scCommand As SqlClient.SqlCommand = SqlCommandFactory.Create("DROP TABLE [#Source]", scConnection, stTransaction)
            Await scCommand.ExecuteNonQueryAsync()
        End Using
    End Function

    ''' <summary>
    ''' Async twin of LoadFromCommand: first row only, or Nothing when there are no rows.
    ''' </summary>
    Protected Shared Async Function LoadFromCommandAsync(scCommand As SqlClient.SqlCommand) As Task(Of DbSampleState)
        Dim dtRecord As DbSampleState = Nothing
        Using drReader As SqlClient.SqlDataReader = Await scCommand.ExecuteReaderAsync
            Try
                If (Await drReader.ReadAsync) Then dtRecord = New DbSampleState(drReader)
            Finally
                drReader.Close()
            End Try
        End Using
        Return dtRecord
    End Function

    ''' <summary>
    ''' Async twin of LoadFromCommandList: one record per row, or an empty list.
    ''' </summary>
    Protected Shared Async Function LoadFromCommandListAsync(scCommand As SqlClient.SqlCommand) As Task(Of List(Of DbSampleState))
        Dim lstRecords As New List(Of DbSampleState)
        Using drReader As SqlClient.SqlDataReader = Await scCommand.ExecuteReaderAsync
            Try
                Do While (Await drReader.ReadAsync)
                    lstRecords.Add(New DbSampleState(drReader))
                Loop
            Finally
                drReader.Close()
            End Try
        End Using
        Return lstRecords
    End Function

#End Region

#End Region

End Class
