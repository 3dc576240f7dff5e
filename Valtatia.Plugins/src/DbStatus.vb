' Maps rows of the SQL Server [Status] table to objects with a GUID key and a nullable
' description, and writes them back one at a time or in bulk. Each object tracks whether it is new
' or dirty, and the single-record Save chooses INSERT or UPDATE from those flags. The list methods
' bulk-copy records into a session temp table [#Source], run a MERGE or a joined DELETE against
' [Status], and then drop the temp table. Loading goes through CreateSelect and a reader
' constructor that reads columns by the fixed Ordinals, so the SELECT column order and Ordinals
' must stay in step. Each database operation has a synchronous and an Async form, and the optional
' transaction is passed to every command and bulk copy.
Option Compare Text
Option Strict On
Option Explicit On
Imports System.Data.SqlClient


''' <summary>
''' IMPORTANT - AVOID EDITING - STANDARDISED - ONLY CHANGE PARAMS AND SELECT STRING
''' </summary>
Public Class DbStatus
    Implements System.ComponentModel.INotifyPropertyChanged

#Region "Properties"

    ''' <summary>
    ''' Raised only by the property setters, and only when a value actually changes; loading, saving
    ''' and bulk operations never raise it.
    ''' </summary>
    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Primary key of the record, used as the sole match column in UPDATE, DELETE, MERGE and bulk
    ''' delete.
    ''' </summary>
    Private m_gStatusID As System.Guid
    ''' <summary>
    ''' May be Nothing, which is written to the database as NULL.
    ''' </summary>
    Private m_strStatusDescription As String
    ''' <summary>
    ''' True until the record has been inserted; it makes Save choose INSERT and makes Delete do
    ''' nothing.
    ''' </summary>
    Private m_blnIsNew As Boolean
    ''' <summary>
    ''' Set only by the StatusDescription setter and cleared after any successful save; Save issues
    ''' an UPDATE for an existing record only when this is True.
    ''' </summary>
    Private m_blnIsDirty As Boolean

    ''' <summary>
    ''' Changing the key raises PropertyChanged, but unlike StatusDescription it does not set the
    ''' dirty flag.
    ''' </summary>
    Public Property StatusID As System.Guid
        Get
            Return m_gStatusID
        End Get
        Set(value As System.Guid)
            ' Object.Equals compares strings ordinally, so it is not affected by Option Compare
            ' Text; a GUID is compared by value.
            If (Not Object.Equals(m_gStatusID, value)) Then
                m_gStatusID = value
                RaisePropertyChanged("StatusID")
            End If
        End Set
    End Property

    Public Property StatusDescription As String
        Get
            Return m_strStatusDescription
        End Get
        Set(value As String)
            ' Because this comparison is ordinal, a case-only change such as "open" to "Open"
            ' still counts as a change and marks the record dirty.
            If (Not Object.Equals(m_strStatusDescription, value)) Then
                m_strStatusDescription = value
                m_blnIsDirty = True
                RaisePropertyChanged("StatusDescription")
            End If
        End Set
    End Property

#End Region

    ''' <summary>
    ''' The key is generated on the client, so a new record already has its final ID before the
    ''' first Save inserts it.
    ''' </summary>
    Public Sub New()
        m_gStatusID = System.Guid.NewGuid
        m_blnIsNew = True
    End Sub

    ''' <summary>
    ''' Used only by the load helpers, one call per row the reader is positioned on; the caller must
    ''' have called Read first.
    ''' </summary>
    Protected Sub New(drReader As SqlDataReader)
        ' These ordinals depend on the column order in CreateSelect (StatusID, then
        ' StatusDescription). Loaded records are neither new nor dirty. A NULL description
        ' loads as Nothing.
        m_gStatusID = CType(drReader(Ordinals.StatusID), System.Guid)
        m_strStatusDescription = CStr(If(drReader.IsDBNull(Ordinals.StatusDescription), Nothing, drReader(Ordinals.StatusDescription)))
    End Sub

    Protected Sub RaisePropertyChanged(strPropertyName As String)
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(strPropertyName))
    End Sub

    Protected Sub SetParamsInsert(scCommand As SqlCommand)
        scCommand.Parameters(0).Value = m_gStatusID
        ' CObj lets If fall back to DBNull.Value when the description is Nothing, since a
        ' parameter value of Nothing would not be sent as NULL.
        scCommand.Parameters(1).Value = If(CObj(m_strStatusDescription), DBNull.Value)
    End Sub

    Protected Sub SetParamsUpdate(scCommand As SqlCommand)
        scCommand.Parameters(0).Value = m_gStatusID
        scCommand.Parameters(1).Value = If(CObj(m_strStatusDescription), DBNull.Value)
    End Sub

    Protected Sub SetParamsDelete(scCommand As SqlCommand)
        scCommand.Parameters(0).Value = m_gStatusID
    End Sub

    ''' <summary>
    ''' Column positions follow CreateBulkMergeTable: 0 is StatusID and 1 is StatusDescription.
    ''' </summary>
    Protected Sub SetRowMerge(drRow As DataRow)
        drRow(0) = m_gStatusID
        drRow(1) = m_strStatusDescription
    End Sub

    Protected Sub SetRowDelete(drRow As DataRow)
        drRow(0) = m_gStatusID
    End Sub

    ''' <summary>
    ''' Runs the SELECT with no filter or sort, so row order is whatever the server returns.
    ''' </summary>
    Public Shared Function LoadAll(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As List(Of DbStatus)
        Using scCommand As SqlCommand = CreateSelect(Nothing, Nothing, Nothing, scConnection, stTransaction)
            Return LoadFromCommandList(scCommand)
        End Using
    End Function

    ''' <summary>
    ''' Returns Nothing when no row has the given ID.
    ''' </summary>
    Public Shared Function LoadByID(gStatusID As System.Guid, scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As DbStatus
        Using scCommand As SqlCommand = CreateSelect({"[StatusID] = @StatusID"}, {CreateParam("@StatusID", SqlDbType.UniqueIdentifier, gStatusID)}, Nothing, scConnection, stTransaction)
            Return LoadFromCommand(scCommand)
        End Using
    End Function

    ''' <summary>
    ''' New records are inserted, existing dirty records are updated, and clean existing records
    ''' cause no database call. The flags are cleared only after the command succeeds, so a failed
    ''' call leaves the record marked for retry.
    ''' </summary>
    Public Sub Save(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing)
        If (m_blnIsNew) Then
            Using scCommand As SqlCommand = CreateInsert(scConnection, stTransaction)
                SetParamsInsert(scCommand)
                scCommand.ExecuteNonQuery()
                m_blnIsNew = False
                m_blnIsDirty = False
            End Using

        ElseIf (m_blnIsDirty) Then
            Using scCommand As SqlCommand = CreateUpdate(scConnection, stTransaction)
                SetParamsUpdate(scCommand)
                scCommand.ExecuteNonQuery()
                m_blnIsNew = False
                m_blnIsDirty = False
            End Using

        End If

    End Sub

    ''' <summary>
    ''' A record that has never been inserted has no row to remove, so it returns without touching
    ''' the database. The flags are left unchanged after the delete.
    ''' </summary>
    Public Sub Delete(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing)
        If (m_blnIsNew) Then : Return : End If

        Using scCommand As SqlCommand = CreateDelete(scConnection, stTransaction)
            SetParamsDelete(scCommand)
            scCommand.ExecuteNonQuery()
        End Using

    End Sub

    ''' <summary>
    ''' Only new or dirty records are sent, and the merge is run with delete disabled, so rows in
    ''' [Status] that are missing from the list are left alone. For example, a list of 5 records
    ''' with 2 changed uploads 2 rows.
    ''' </summary>
    Public Shared Function Save(lstRecords As List(Of DbStatus), scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Changes
        Dim tDirty As New LinkedList(Of DbStatus)
        For Each tRecord In lstRecords
            If (tRecord.m_blnIsNew OrElse tRecord.m_blnIsDirty) Then : tDirty.AddLast(tRecord) : End If
        Next

        ' The merge inserts rows whose StatusID is absent from [Status] and updates those that
        ' exist; the per-record flag decides only whether a record is sent, not which action it
        ' gets.
        Return BulkMerge(tDirty.ToArray(), True, True, False, scConnection, stTransaction)
    End Function

    ''' <summary>
    ''' Sends every record and enables WHEN NOT MATCHED BY SOURCE, so any [Status] row whose ID is
    ''' not in the list is deleted. Passing an empty list therefore deletes every row in the table.
    ''' </summary>
    Public Shared Function Sync(lstRecords As List(Of DbStatus), scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Changes
        Return BulkMerge(lstRecords.ToArray(), True, True, True, scConnection, stTransaction)
    End Function

    ''' <summary>
    ''' Returns the number of table rows removed, which can be lower than the list size when some
    ''' IDs are not present.
    ''' </summary>
    Public Shared Function Delete(lstRecords As List(Of DbStatus), scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Integer
        Return BulkDelete(lstRecords.ToArray(), scConnection, stTransaction)
    End Function

    ''' <summary>
    ''' The order matters: the temp table must exist before the upload, and the upload must finish
    ''' before the MERGE reads it. All of this must happen on the same connection, because [#Source]
    ''' is visible only to that session.
    ''' </summary>
    Private Shared Function BulkMerge(atRecords As DbStatus(), blnInsert As Boolean, blnUpdate As Boolean, blnDelete As Boolean, scConnection As SqlConnection, stTransaction As SqlTransaction) As Changes
        ' Called outside the Try, so if creation fails there is nothing to drop. If a previous
        ' [#Source] was left on this connection, this CREATE fails.
        CreateMergeSourceTempTable(scConnection, stTransaction)

        Dim tChanges As Changes
        Try
            UploadMergeRecordsToTemp(atRecords, scConnection, stTransaction)

            Using scCommand As SqlCommand = CreateBulkMerge(blnInsert, blnUpdate, blnDelete, Nothing, scConnection, stTransaction)
                ' Process the records
                tChanges = ProcessMerge(atRecords, scCommand, scConnection, stTransaction)
            End Using
        Finally
            ' Dropping in Finally lets a later bulk call on the same connection create [#Source]
            ' again, even after a failed merge.
            DropSourceTempTable(scConnection, stTransaction)
        End Try

        ' Flag all the objects as saved
        For Each tRecord In atRecords
            ' These lines are reached only when the merge succeeded; on an exception the records
            ' keep their flags.
            tRecord.m_blnIsNew = False
            tRecord.m_blnIsDirty = False
        Next

        Return tChanges
    End Function

    ''' <summary>
    ''' Uploads only the IDs into a one-column [#Source] and deletes the matching table rows with a
    ''' join, so a single statement removes them all.
    ''' </summary>
    Private Shared Function BulkDelete(atRecords() As DbStatus, scConnection As SqlConnection, stTransaction As SqlTransaction) As Integer
        CreateDeleteSourceTempTable(scConnection, stTransaction)

        Try
            Dim rtRow As DataRow
            Using dtTable As DataTable = CreateBulkDeleteTable()
                For Each tRecord In atRecords
                    rtRow = dtTable.NewRow()
                    tRecord.SetRowDelete(rtRow)
                    dtTable.Rows.Add(rtRow)
                Next

                ' The bulk copy is passed the same transaction so that it sees, and is part of,
                ' the same unit of work as the temp table and the delete.
                Using scCopy As New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)
                    scCopy.DestinationTableName = "#Source"
                    For Each drColumn As DataColumn In dtTable.Columns
                        scCopy.ColumnMappings.Add(New SqlBulkCopyColumnMapping(drColumn.ColumnName, drColumn.ColumnName))
                    Next

                    scCopy.WriteToServer(dtTable)
                End Using
            End Using

            ' ExecuteNonQuery returns the rows affected by the DELETE, which is the count this
            ' function returns.
            Using scCommand As SqlCommand = CreateBulkDelete(scConnection, stTransaction)
                Return scCommand.ExecuteNonQuery()
            End Using

        Finally
            DropSourceTempTable(scConnection, stTransaction)
        End Try

    End Function

    ''' <summary>
    ''' Counts the rows of the MERGE OUTPUT by action; only column 0 ($action) is read, and any
    ''' other action text is ignored. For example, 2 inserted and 1 updated rows give Changes(2, 1,
    ''' 0) with Total 3.
    ''' </summary>
    Private Shared Function ProcessMerge(atRecords As DbStatus(), scMerge As SqlCommand, scConnection As SqlConnection, stTransaction As SqlTransaction) As Changes
        Dim intInserted As Integer
        Dim intUpdated As Integer
        Dim intDeleted As Integer

        Using drReader As SqlDataReader = scMerge.ExecuteReader

            Try
                Do While (drReader.Read())
                    ' SQL Server reports $action as INSERT, UPDATE or DELETE; lowering it matches
                    ' these lowercase cases, and Option Compare Text would also compare them
                    ' case-insensitively.
                    Select Case CStr(drReader(0)).ToLower()
                        Case "insert" : intInserted += 1
                        Case "update" : intUpdated += 1
                        Case "delete" : intDeleted += 1
                    End Select
                Loop

            Finally
                drReader.Close()
            End Try

        End Using

        Return New Changes(intInserted, intUpdated, intDeleted)
    End Function

    ''' <summary>
    ''' Builds an in-memory table with one row per record, then bulk-copies it into [#Source] in
    ''' array order. The identity column assigns __RecordIndex__ 0, 1, 2, and so on, in that order.
    ''' </summary>
    Private Shared Sub UploadMergeRecordsToTemp(atRecords() As DbStatus, scConnection As SqlConnection, stTransaction As SqlTransaction)
        Using dtTable As DataTable = CreateBulkMergeTable()
            Dim rtRow As DataRow
            For Each tRecord In atRecords
                rtRow = dtTable.NewRow()
                tRecord.SetRowMerge(rtRow)
                dtTable.Rows.Add(rtRow)
            Next

            Using scCopy As New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)
                scCopy.DestinationTableName = "#Source"
                For Each drColumn As DataColumn In dtTable.Columns
                    ' Mapping by column name lets the two uploaded columns land in the matching
                    ' [#Source] columns while the server fills the unmapped __RecordIndex__
                    ' identity itself.
                    scCopy.ColumnMappings.Add(New SqlBulkCopyColumnMapping(drColumn.ColumnName, drColumn.ColumnName))
                Next

                scCopy.WriteToServer(dtTable)
            End Using
        End Using

    End Sub

    Protected Shared Sub CreateMergeSourceTempTable(scConnection As SqlConnection, stTransaction As SqlTransaction)
        ' [__RecordIndex__] starts at 0 and steps by 1, so it is the record's position in the
        ' uploaded array; the MERGE OUTPUT returns it for inserted and updated rows. NVARCHAR(MAX)
        ' is used so that no description is truncated during upload.
        Using scCreate As SqlCommand = SqlCommandFactory.Create("CREATE TABLE [#Source] ([StatusID] UNIQUEIDENTIFIER, [StatusDescription] NVARCHAR(MAX), [__RecordIndex__] BIGINT IDENTITY(0, 1))", scConnection, stTransaction)
            scCreate.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Holds only the keys needed for the joined delete.
    ''' </summary>
    Protected Shared Sub CreateDeleteSourceTempTable(scConnection As SqlConnection, stTransaction As SqlTransaction)
        Using scCreate As SqlCommand = SqlCommandFactory.Create("CREATE TABLE [#Source] ([StatusID] UNIQUEIDENTIFIER)", scConnection, stTransaction)
            scCreate.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Used by both merge and delete, since both create a temp table with the same name.
    ''' </summary>
    Protected Shared Sub DropSourceTempTable(scConnection As SqlConnection, stTransaction As SqlTransaction)
        Using scDrop As SqlCommand = SqlCommandFactory.Create("DROP TABLE [#Source]", scConnection, stTransaction)
            scDrop.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' The column names must match the [#Source] column names, because the bulk copy maps columns
    ''' by name.
    ''' </summary>
    Private Shared Function CreateBulkMergeTable() As DataTable
        Dim dtTable As New DataTable("Status")
        dtTable.Columns.Add("StatusID", GetType(System.Guid))
        dtTable.Columns.Add("StatusDescription", GetType(String))
        Return dtTable
    End Function

    Private Shared Function CreateBulkDeleteTable() As DataTable
        Dim dtTable As New DataTable("Status")
        dtTable.Columns.Add("StatusID", GetType(System.Guid))
        Return dtTable
    End Function

    ''' <summary>
    ''' The fields are public and Total is computed only in the constructor, so assigning one of the
    ''' counts later does not update Total.
    ''' </summary>
    Public Structure Changes
        Public Total As Integer
        Public Inserted As Integer
        Public Updated As Integer
        Public Deleted As Integer

        Public Sub New(intInserted As Integer, intUpdated As Integer, intDeleted As Integer)
            ' For example, New Changes(2, 1, 3) gives Total = 6.
            Total = intInserted + intUpdated + intDeleted
            Inserted = intInserted
            Updated = intUpdated
            Deleted = intDeleted
        End Sub
    End Structure

    ''' <summary>
    ''' Reads only the first row, and returns Nothing when the result is empty.
    ''' </summary>
    Protected Shared Function LoadFromCommand(scCommand As SqlCommand) As DbStatus
        Dim tDbStatus As DbStatus = Nothing
        Using drReader As SqlDataReader = scCommand.ExecuteReader
            Try
                ' A record built from a reader is neither new nor dirty, because the Boolean
                ' fields default to False.
                If (drReader.Read()) Then : tDbStatus = New DbStatus(drReader) : End If
            Finally
                drReader.Close()
            End Try
        End Using
        Return tDbStatus
    End Function

    ''' <summary>
    ''' Returns an empty list, never Nothing, when the query yields no rows.
    ''' </summary>
    Protected Shared Function LoadFromCommandList(scCommand As SqlCommand) As List(Of DbStatus)
        Dim tDbStatusList As New List(Of DbStatus)
        Using drReader As SqlDataReader = scCommand.ExecuteReader
            Try
                Do While (drReader.Read())
                    tDbStatusList.Add(New DbStatus(drReader))
                Loop
            Finally
                drReader.Close()
            End Try
        End Using

        Return tDbStatusList
    End Function

    Protected Shared Function CreateParam(strName As String, sdtType As SqlDbType, objValue As Object) As SqlParameter
        Dim scParamIn As New SqlParameter(strName, sdtType)
        scParamIn.Value = objValue
        Return scParamIn
    End Function

    ''' <summary>
    ''' WHERE fragments are inserted as raw SQL text and values should travel through aspParams. For
    ''' example, {"A = 1", "B = 2"} gives "WHERE (A = 1)", a new line, then "AND (B = 2)". Nothing
    ''' or an empty array for either the filter or the sort omits that clause.
    ''' </summary>
    Protected Shared Function CreateSelect(astrWhere As String(), aspParams As SqlParameter(), astrSort As String(), scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
        Dim strCommand As String = "SELECT [StatusID], [StatusDescription]" & vbCrLf &
                                   "FROM [Status]"

        If (Not astrWhere Is Nothing AndAlso astrWhere.Length > 0) Then
            strCommand &= vbCrLf & "WHERE (" & String.Join(")" & vbCrLf & "AND (", astrWhere) & ")"
        End If

        If (Not astrSort Is Nothing AndAlso astrSort.Length > 0) Then
            ' Sort entries are joined with commas, so {"[StatusDescription] DESC", "[StatusID]"}
            ' gives "ORDER BY [StatusDescription] DESC, [StatusID]".
            strCommand &= vbCrLf & "ORDER BY " & String.Join(", ", astrSort)
        End If

        Dim tCommand As SqlCommand = SqlCommandFactory.Create(strCommand, scConnection, stTransaction)

        ' Parameters are attached after the text is built; their names must match the placeholders
        ' in the WHERE fragments.
        If (Not aspParams Is Nothing AndAlso aspParams.Length > 0) Then
            tCommand.Parameters.AddRange(aspParams)
        End If

        Return tCommand
    End Function

    ''' <summary>
    ''' Parameters are created empty here, and SetParamsInsert fills them by index before execution.
    ''' </summary>
    Private Shared Function CreateInsert(scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
        Dim tCommand As SqlCommand = SqlCommandFactory.Create("INSERT INTO [Status] ([StatusID], [StatusDescription])" & vbCrLf &
                                                              "VALUES (@StatusID, @StatusDescription)", scConnection, stTransaction)
        tCommand.Parameters.Add("@StatusID", SqlDbType.UniqueIdentifier)
        tCommand.Parameters.Add("@StatusDescription", SqlDbType.NVarChar)
        Return tCommand
    End Function

    Private Shared Function CreateUpdate(scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
        Dim tCommand As SqlCommand = SqlCommandFactory.Create("UPDATE [Status]" & vbCrLf &
                                                              "SET [StatusDescription] = @StatusDescription" & vbCrLf &
                                                              "WHERE [StatusID] = @StatusID", scConnection, stTransaction)
        ' Added in this order so that SetParamsUpdate can address @StatusID at 0 and
        ' @StatusDescription at 1.
        tCommand.Parameters.Add("@StatusID", SqlDbType.UniqueIdentifier)
        tCommand.Parameters.Add("@StatusDescription", SqlDbType.NVarChar)
        Return tCommand
    End Function

    ''' <summary>
    ''' The single parameter at index 0 is filled by SetParamsDelete.
    ''' </summary>
    Private Shared Function CreateDelete(scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
        Dim tCommand As SqlCommand = SqlCommandFactory.Create("DELETE FROM [Status]" & vbCrLf &
                                                              "WHERE [StatusID] = @StatusID", scConnection, stTransaction)
        tCommand.Parameters.Add("@StatusID", SqlDbType.UniqueIdentifier)
        Return tCommand
    End Function

    ''' <summary>
    ''' Builds one batch that merges [#Source] into [Status] on StatusID, captures each action in a
    ''' table variable, and returns it as a result set. Each flag adds its own WHEN clause, so
    ''' turning all three off leaves a MERGE that changes nothing.
    ''' </summary>
    Private Shared Function CreateBulkMerge(blnInsert As Boolean, blnUpdate As Boolean, blnDelete As Boolean, astrPartitionFields() As String, scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
        ' OUTPUT is routed into @Output and then selected, so the action rows come back as a
        ' normal result set for ProcessMerge to read.
        Dim strCommand As String = "DECLARE @Output TABLE([__Action__] NVARCHAR(10), [__RecordIndex__] BIGINT);" & vbCrLf &
                                   "MERGE INTO [Status] AS d" & vbCrLf &
                                   "USING [#Source] AS s" & vbCrLf &
                                   "ON (d.[StatusID] = s.[StatusID])" & vbCrLf

        If (Not astrPartitionFields Is Nothing AndAlso astrPartitionFields.Length > 0) Then
            ' Each partition field adds an equality to the match, e.g. {"A"} appends "AND (d.[A] =
            ' s.[A])".
            strCommand &= "AND (" & String.Join(") AND (", astrPartitionFields.Select(Function(strField) "d.[" & strField & "] = s.[" & strField & "]").ToArray()) & ")" & vbCrLf
        End If

        If (blnInsert) Then
            strCommand &= "WHEN NOT MATCHED BY TARGET" & vbCrLf
            strCommand &= "    THEN INSERT ([StatusID], [StatusDescription])" & vbCrLf
            strCommand &= "    VALUES (s.[StatusID], s.[StatusDescription])" & vbCrLf
        End If

        If (blnDelete) Then
            If (Not astrPartitionFields Is Nothing AndAlso astrPartitionFields.Length > 0) Then
                ' With partition fields, deletion is limited to target rows whose field equals a
                ' parameter named @ plus the field name, which the command must then carry.
                strCommand &= "WHEN NOT MATCHED BY SOURCE AND (" & String.Join(") AND (", astrPartitionFields.Select(Function(strField) "d.[" & strField & "] = @" & strField).ToArray()) & ")" & vbCrLf
            Else
                strCommand &= "WHEN NOT MATCHED BY SOURCE" & vbCrLf
            End If

            strCommand &= "    THEN DELETE" & vbCrLf
        End If

        If (blnUpdate) Then
            ' An update happens only when the descriptions differ, with two NULLs counted as equal
            ' and NULL against a value counted as different. For example, d NULL and s 'x' makes
            ' the inner test false, so the row is updated. Both sides use COLLATE DATABASE_DEFAULT
            ' so that the temp table and [Status] collations do not conflict; whether a case-only
            ' change counts as different depends on that collation.
            strCommand &= "WHEN MATCHED AND ((NOT ((d.[StatusDescription] IS NOT NULL AND s.[StatusDescription] IS NOT NULL AND d.[StatusDescription] COLLATE DATABASE_DEFAULT = s.[StatusDescription] COLLATE DATABASE_DEFAULT) OR (d.[StatusDescription] IS NULL AND s.[StatusDescription] IS NULL))))" & vbCrLf
            strCommand &= "    THEN UPDATE SET d.[StatusDescription] = s.[StatusDescription]" & vbCrLf
        End If

        ' For deleted rows there is no source row, so s.[__RecordIndex__] is NULL in the output.
        strCommand &= "OUTPUT $action, s.[__RecordIndex__] INTO @Output;" & vbCrLf
        strCommand &= "SELECT * FROM @Output"

        Return SqlCommandFactory.Create(strCommand, scConnection, stTransaction)
    End Function

    Private Shared Function CreateBulkDelete(scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
        ' Rows in [Status] without a matching ID in [#Source] are untouched, and duplicate IDs in
        ' the upload do not delete a row twice.
        Return SqlCommandFactory.Create("DELETE d" & vbCrLf &
                                        "FROM [Status] d" & vbCrLf &
                                        "INNER JOIN [#Source] s ON d.[StatusID] = s.[StatusID]", scConnection, stTransaction)
    End Function

    ''' <summary>
    ''' The constants must equal the column positions in CreateSelect's SELECT list, which the
    ''' reader constructor relies on.
    ''' </summary>
    Protected NotInheritable Class Ordinals
        Public Const StatusID As Integer = 0
        Public Const StatusDescription As Integer = 1

        Private Sub New()
        End Sub
    End Class

    ''' <summary>
    ''' Async counterpart of LoadAll, built from the same CreateSelect command.
    ''' </summary>
    Public Shared Async Function LoadAllAsync(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of List(Of DbStatus))
        Using scCommand As SqlCommand = CreateSelect(Nothing, Nothing, Nothing, scConnection, stTransaction)
            Return Await LoadFromCommandListAsync(scCommand)
        End Using
    End Function

    Public Shared Async Function LoadByIDAsync(gStatusID As System.Guid, scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of DbStatus)
        Using scCommand As SqlCommand = CreateSelect({"[StatusID] = @StatusID"}, {CreateParam("@StatusID", SqlDbType.UniqueIdentifier, gStatusID)}, Nothing, scConnection, stTransaction)
            Return Await LoadFromCommandAsync(scCommand)
        End Using
    End Function

    ''' <summary>
    ''' Follows the same INSERT, UPDATE or skip choice as Save, clearing the flags only after the
    ''' awaited command completes.
    ''' </summary>
    Public Async Function SaveAsync(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task
        If (m_blnIsNew) Then
            Using scCommand As SqlCommand = CreateInsert(scConnection, stTransaction)
                SetParamsInsert(scCommand)
                Await scCommand.ExecuteNonQueryAsync()
                m_blnIsNew = False
                m_blnIsDirty = False
            End Using

        ElseIf (m_blnIsDirty) Then
            Using scCommand As SqlCommand = CreateUpdate(scConnection, stTransaction)
                SetParamsUpdate(scCommand)
                Await scCommand.ExecuteNonQueryAsync()
                m_blnIsNew = False
                m_blnIsDirty = False
            End Using

        End If

    End Function

    Public Async Function DeleteAsync(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task
        If (m_blnIsNew) Then : Return : End If

        Using scCommand As SqlCommand = CreateDelete(scConnection, stTransaction)
            SetParamsDelete(scCommand)
            Await scCommand.ExecuteNonQueryAsync()
        End Using

    End Function

    ''' <summary>
    ''' Chooses the new or dirty records exactly as the synchronous Save does, so the same merge
    ''' rules and counts apply.
    ''' </summary>
    Public Shared Async Function SaveAsync(lstRecords As List(Of DbStatus), scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of Changes)
        Dim tDirty As New LinkedList(Of DbStatus)
        For Each tRecord In lstRecords
            If (tRecord.m_blnIsNew OrElse tRecord.m_blnIsDirty) Then : tDirty.AddLast(tRecord) : End If
        Next

        Return Await BulkMergeAsync(tDirty.ToArray(), True, True, False, scConnection, stTransaction)
    End Function

    Public Shared Async Function SyncAsync(lstRecords As List(Of DbStatus), scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of Changes)
        Return Await BulkMergeAsync(lstRecords.ToArray(), True, True, True, scConnection, stTransaction)
    End Function

    Public Shared Async Function DeleteAsync(lstRecords As List(Of DbStatus), scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of Integer)
        Return Await BulkDeleteAsync(lstRecords.ToArray(), scConnection, stTransaction)
    End Function

    ''' <summary>
    ''' Same sequence as BulkMerge; the temp table creation and merge are awaited, while the upload
    ''' and drop run synchronously on the same connection.
    ''' </summary>
    Private Shared Async Function BulkMergeAsync(atRecords As DbStatus(), blnInsert As Boolean, blnUpdate As Boolean, blnDelete As Boolean, scConnection As SqlConnection, stTransaction As SqlTransaction) As Task(Of Changes)
        Await CreateMergeSourceTempTableAsync(scConnection, stTransaction)

        Dim tChanges As Changes
        Try
            ' Must complete before the merge starts, since the MERGE reads [#Source].
            UploadMergeRecordsToTemp(atRecords, scConnection, stTransaction)

            Using scCommand As SqlCommand = CreateBulkMerge(blnInsert, blnUpdate, blnDelete, Nothing, scConnection, stTransaction)
                ' Process the records
                tChanges = Await ProcessMergeAsync(atRecords, scCommand, scConnection, stTransaction)
            End Using
        Finally
            DropSourceTempTable(scConnection, stTransaction)
        End Try

        ' Flag all the objects as saved
        For Each tRecord In atRecords
            tRecord.m_blnIsNew = False
            tRecord.m_blnIsDirty = False
        Next

        Return tChanges
    End Function

    ''' <summary>
    ''' Same steps as BulkDelete; the count is kept in a local so that it can be returned after the
    ''' Finally drops the temp table.
    ''' </summary>
    Private Shared Async Function BulkDeleteAsync(atRecords() As DbStatus, scConnection As SqlConnection, stTransaction As SqlTransaction) As Task(Of Integer)
        Await CreateDeleteSourceTempTableAsync(scConnection, stTransaction)

        Dim intDeleted As Integer
        Try
            Dim rtRow As DataRow
            Using dtTable As DataTable = CreateBulkDeleteTable()
                For Each tRecord In atRecords
                    rtRow = dtTable.NewRow()
                    tRecord.SetRowDelete(rtRow)
                    dtTable.Rows.Add(rtRow)
                Next

                Using scCopy As New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)
                    scCopy.DestinationTableName = "#Source"
                    For Each drColumn As DataColumn In dtTable.Columns
                        scCopy.ColumnMappings.Add(New SqlBulkCopyColumnMapping(drColumn.ColumnName, drColumn.ColumnName))
                    Next

                    scCopy.WriteToServer(dtTable)
                End Using
            End Using

            Using scCommand As SqlCommand = CreateBulkDelete(scConnection, stTransaction)
                intDeleted = Await scCommand.ExecuteNonQueryAsync()
            End Using

        Finally
            DropSourceTempTable(scConnection, stTransaction)
        End Try

        Return intDeleted
    End Function

    ''' <summary>
    ''' Counts the OUTPUT rows in the same way as ProcessMerge, reading rows asynchronously.
    ''' </summary>
    Private Shared Async Function ProcessMergeAsync(atRecords As DbStatus(), scMerge As SqlCommand, scConnection As SqlConnection, stTransaction As SqlTransaction) As Task(Of Changes)
        Dim intInserted As Integer
        Dim intUpdated As Integer
        Dim intDeleted As Integer

        Using drReader As SqlDataReader = Await scMerge.ExecuteReaderAsync()

            Try
                Do While (Await drReader.ReadAsync())
                    Select Case CStr(drReader(0)).ToLower()
                        Case "insert" : intInserted += 1
                        Case "update" : intUpdated += 1
                        Case "delete" : intDeleted += 1
                    End Select
                Loop

            Finally
                drReader.Close()
            End Try

        End Using

        Return New Changes(intInserted, intUpdated, intDeleted)
    End Function

    ''' <summary>
    ''' Creates the same [#Source] layout as CreateMergeSourceTempTable; the two must stay
    ''' identical, because the shared upload and MERGE code expect those columns.
    ''' </summary>
    Protected Shared Async Function CreateMergeSourceTempTableAsync(scConnection As SqlConnection, stTransaction As SqlTransaction) As Task
        Using scCreate As SqlCommand = SqlCommandFactory.Create("CREATE TABLE [#Source] ([StatusID] UNIQUEIDENTIFIER, [StatusDescription] NVARCHAR(MAX), [__RecordIndex__] BIGINT IDENTITY(0, 1))", scConnection, stTransaction)
            Await scCreate.ExecuteNonQueryAsync()
        End Using
    End Function

    Protected Shared Async Function CreateDeleteSourceTempTableAsync(scConnection As SqlConnection, stTransaction As SqlTransaction) As Task
        Using scCreate As SqlCommand = SqlCommandFactory.Create("CREATE TABLE [#Source] ([StatusID] UNIQUEIDENTIFIER)", scConnection, stTransaction)
            Await scCreate.ExecuteNonQueryAsync()
        End Using
    End Function

    Protected Shared Async Function DropSourceTempTableAsync(scConnection As SqlConnection, stTransaction As SqlTransaction) As Task
        Using scDrop As SqlCommand = SqlCommandFactory.Create("DROP TABLE [#Source]", scConnection, stTransaction)
            Await scDrop.ExecuteNonQueryAsync()
        End Using
    End Function

    ''' <summary>
    ''' Like LoadFromCommand, this reads only the first row and returns Nothing when the result is
    ''' empty.
    ''' </summary>
    Protected Shared Async Function LoadFromCommandAsync(scCommand As SqlCommand) As Task(Of DbStatus)
        Dim tDbStatus As DbStatus = Nothing
        Using drReader As SqlDataReader = Await scCommand.ExecuteReaderAsync()
            Try
                If (Await drReader.ReadAsync()) Then : tDbStatus = New DbStatus(drReader) : End If
            Finally
                drReader.Close()
            End Try
        End Using
        Return tDbStatus
    End Function

    ''' <summary>
    ''' Like LoadFromCommandList, this returns an empty list when the result has no rows.
    ''' </summary>
    Protected Shared Async Function LoadFromCommandListAsync(scCommand As SqlCommand) As Task(Of List(Of DbStatus))
        Dim tDbStatusList As New List(Of DbStatus)
        Using drReader As SqlDataReader = Await scCommand.ExecuteReaderAsync()
            Try
                Do While (Await drReader.ReadAsync())
                    tDbStatusList.Add(New DbStatus(drReader))
                Loop
            Finally
                drReader.Close()
            End Try
        End Using

        Return tDbStatusList
    End Function

End Class
