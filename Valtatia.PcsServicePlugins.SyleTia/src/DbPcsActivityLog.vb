' Maps rows of the SQL Server table [ActivityLog] to change-tracked objects and writes them back.
' Single records go through parameterized INSERT, UPDATE and DELETE commands, while lists go
' through a session temp table [#Source] that SqlBulkCopy fills and a MERGE or joined DELETE
' consumes. Each instance carries a new flag, set only by the public parameterless constructor,
' and a dirty flag, set by the Timestamp, ActivityType and JSON setters; Save chooses insert,
' update or nothing from these flags. The shared loaders build SQL text with CreateSelect or
' CreateCount and turn reader rows into instances through the positional constructor. Each bulk
' call runs create temp table, upload, execute, then drop, in that order and on one connection,
' and clears both flags on success.
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports System.Runtime.CompilerServices
Imports Newtonsoft.Json
Imports System.Threading.Tasks

''' <summary>
''' Each instance holds one table row and raises PropertyChanged from a setter only when the
''' assigned value differs from the stored one.
''' </summary>
Public Class DbPcsActivityLog
  Implements INotifyPropertyChanged

#Region "Vars"
  '--- Fields ---
#Region "ActivityLogID"
  ''' <summary>
  ''' Identity key of the row. It stays 0 on a new object until an insert or merge writes back the
  ''' generated value, and that 0 is also what a never-saved record sends to the merge and delete
  ''' matches.
  ''' </summary>
  Private m_lngActivityLogID As Long
#End Region
#Region "Timestamp"
  Private m_dTimestamp As Date
#End Region
#Region "ActivityType"
  Private m_strActivityType As String
#End Region
#Region "JSON"
  Private m_strJSON As String
#End Region

  Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

  '--- Flags ---
  Private m_blnIsNew As Boolean
  ''' <summary>
  ''' Set by the Timestamp, ActivityType and JSON setters but not by ActivityLogID. Save skips the
  ''' UPDATE when it is False, and the bulk merge copies it into __MODIFIED__ so that unchanged
  ''' matched rows are not rewritten.
  ''' </summary>
  Private m_blnIsDirty As Boolean

  ''' <summary>
  ''' Assigned to SqlCommand.CommandTimeout, which counts seconds, on each SqlCommand this class
  ''' creates.
  ''' </summary>
  Public Const SQLTIMEOUT As Integer = 30000

  ''' <summary>
  ''' This name is shared by the merge DataTable column, the temp table column and the MERGE update
  ''' condition. All three must stay identical, or the by-name bulk copy mapping and the update
  ''' filter stop lining up.
  ''' </summary>
  Protected Const BULK_MERGE_MODIFIED_FLAG_FIELD As String = "__MODIFIED__"

  ''' <summary>
  ''' Bracket-escaped column names in table order. FieldLengths and FieldPrecisions are
  ''' index-aligned with this array, so entry 2 (ActivityType) has length 50 and the other entries
  ''' carry no limit.
  ''' </summary>
  Public Shared ReadOnly EscapedSelectFields As String() = _
      {"[ActivityLogID]", _
       "[Timestamp]", _
       "[ActivityType]", _
       "[JSON]"}
  Public Shared ReadOnly FieldLengths As Integer?() = {Nothing, Nothing, 50, Nothing}
  Public Shared ReadOnly FieldPrecisions As Integer?() = {Nothing, Nothing, Nothing, Nothing}

  Public Shared ReadOnly FieldLength_ActivityType As Integer = 50
#End Region

#Region "Properties"
#Region "ActivityLogID"
  ''' <summary>
  ''' ActivityLogID
  ''' </summary>
  Public Property ActivityLogID() As Long
    Get
      Return m_lngActivityLogID
    End Get
    Set(ByVal value As Long)
      ' Object.Equals boxes both Longs and compares their values, so assigning the same ID raises
      ' no event. Unlike the other setters this one leaves the dirty flag untouched, which lets
      ' Save and ProcessMerge write back a generated ID without scheduling an UPDATE.
      If Not Object.Equals(m_lngActivityLogID, value) Then
        m_lngActivityLogID = value

        RaisePropertyChanged("ActivityLogID")
      End If
    End Set
  End Property
#End Region
#Region "Timestamp"
  ''' <summary>
  ''' Timestamp
  ''' </summary>
  Public Property Timestamp() As Date
    Get
      Return m_dTimestamp
    End Get
    Set(ByVal value As Date)
      If Not Object.Equals(m_dTimestamp, value) Then
        m_dTimestamp = value
        ' Marking dirty here is what makes Save on a loaded record issue an UPDATE and makes the
        ' bulk merge rewrite the matched row.
        m_blnIsDirty = True

        RaisePropertyChanged("Timestamp")
      End If
    End Set
  End Property
#End Region
#Region "ActivityType"
  ''' <summary>
  ''' ActivityType
  ''' </summary>
  Public Property ActivityType() As String
    Get
      Return m_strActivityType
    End Get
    Set(ByVal value As String)
      ' Object.Equals handles Nothing on either side. Switching between Nothing and a string
      ' therefore counts as a change, while Nothing to Nothing does not.
      If Not Object.Equals(m_strActivityType, value) Then
        m_strActivityType = value
        m_blnIsDirty = True

        RaisePropertyChanged("ActivityType")
      End If
    End Set
  End Property
#End Region
#Region "JSON"
  ''' <summary>
  ''' JSON
  ''' </summary>
  Public Property JSON() As String
    Get
      Return m_strJSON
    End Get
    Set(ByVal value As String)
      If Not Object.Equals(m_strJSON, value) Then
        m_strJSON = value
        m_blnIsDirty = True

        RaisePropertyChanged("JSON")
      End If
    End Set
  End Property
#End Region
#End Region

#Region "Classes"
  ''' <summary>
  ''' Resolves column positions by name once per reader. The row constructor can then skip columns a
  ''' query did not return and read result sets whose columns are reordered or extended.
  ''' </summary>
  Public NotInheritable Class Ordinals
    Public FieldActivityLogID As Integer
    Public FieldTimestamp As Integer
    Public FieldActivityType As Integer
    Public FieldJSON As Integer

    Public Sub New(drReader As SqlDataReader, Optional strFieldPrefix As String = Nothing)
      Dim lstFieldNames As New List(Of String)

      ' Names are lowercased before matching, so a prefix must be given in lowercase. With prefix
      ' "a_", a column "A_Timestamp" becomes "a_timestamp" and is found, whereas prefix "A_" would
      ' find nothing.
      For intField As Integer = 0 To drReader.FieldCount - 1
        lstFieldNames.Add(drReader.GetName(intField).ToLower)
      Next

      ' IndexOf returns -1 for a missing column, which the ordinal-based constructor treats as
      ' leaving the field at its default. If the same name appears twice, the first position wins.
      Me.FieldActivityLogID = lstFieldNames.IndexOf(If(strFieldPrefix, String.Empty) & "activitylogid")
      Me.FieldTimestamp = lstFieldNames.IndexOf(If(strFieldPrefix, String.Empty) & "timestamp")
      Me.FieldActivityType = lstFieldNames.IndexOf(If(strFieldPrefix, String.Empty) & "activitytype")
      Me.FieldJSON = lstFieldNames.IndexOf(If(strFieldPrefix, String.Empty) & "json")
    End Sub
  End Class

  ''' <summary>
  ''' Per-action row counts gathered from the MERGE output rows.
  ''' </summary>
  Public Structure Changes
    Public Total As Integer
    Public Inserted As Integer
    Public Updated As Integer
    Public Deleted As Integer

    Public Sub New(intInserted As Integer, intUpdated As Integer, intDeleted As Integer)
      ' Total is the sum of the three counts; for example, 2 inserted, 1 updated and 0 deleted
      ' give Total 3.
      Me.Total = intInserted + intUpdated + intDeleted
      Me.Inserted = intInserted
      Me.Updated = intUpdated
      Me.Deleted = intDeleted
    End Sub
  End Structure
#End Region

  ''' <summary>
  ''' Only this constructor marks a record as new, so Save on such an object inserts a row and reads
  ''' back the generated ID.
  ''' </summary>
  Public Sub New()
    m_blnIsNew = True
  End Sub

#Region "Instantiation"
  ''' <summary>
  ''' Reads by fixed position, so the reader's columns must be ActivityLogID, Timestamp,
  ''' ActivityType, JSON in that order, which is the order CreateSelect emits. Fields are written
  ''' directly, so no PropertyChanged fires and both flags stay False: the object counts as an
  ''' existing, unchanged row.
  ''' </summary>
  Protected Sub New(drReader As SqlDataReader)
#Region "ActivityLogID"
    m_lngActivityLogID = drReader(0)
#End Region
#Region "Timestamp"
    m_dTimestamp = drReader(1)
#End Region
#Region "ActivityType"
    m_strActivityType = drReader(2)
#End Region
#Region "JSON"
    m_strJSON = drReader(3)
#End Region
  End Sub

  ''' <summary>
  ''' Fields whose ordinal is -1 keep their defaults (0, Date.MinValue, Nothing). Like the
  ''' positional constructor, this one leaves both flags False, so the object counts as an existing
  ''' row.
  ''' </summary>
  Public Sub New(drReader As SqlDataReader, oOrdinals As Ordinals)
#Region "ActivityLogID"
    If oOrdinals.FieldActivityLogID > -1 Then
      m_lngActivityLogID = drReader(oOrdinals.FieldActivityLogID)
    End If
#End Region
#Region "Timestamp"
    If oOrdinals.FieldTimestamp > -1 Then
      m_dTimestamp = drReader(oOrdinals.FieldTimestamp)
    End If
#End Region
#Region "ActivityType"
    If oOrdinals.FieldActivityType > -1 Then
      m_strActivityType = drReader(oOrdinals.FieldActivityType)
    End If
#End Region
#Region "JSON"
    If oOrdinals.FieldJSON > -1 Then
      m_strJSON = drReader(oOrdinals.FieldJSON)
    End If
#End Region
  End Sub
#End Region

#Region "Property Notification"
  Protected Sub RaisePropertyChanged(strPropertyName As String)
    RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(strPropertyName))
  End Sub
#End Region

#Region "Insert, Update, Delete"
  ''' <summary>
  ''' Indexes follow the Add order in CreateInsert (Timestamp, ActivityType, JSON); changing one
  ''' without the other sends values to the wrong parameter. ActivityLogID is absent because the
  ''' INSERT leaves it to the database and reads it back.
  ''' </summary>
  Protected Sub SetParamsInsert(ByVal scCommand As SqlCommand)
    scCommand.Parameters(0).Value = m_dTimestamp
    scCommand.Parameters(1).Value = m_strActivityType
    scCommand.Parameters(2).Value = m_strJSON
  End Sub

  ''' <summary>
  ''' Index 0 is the key used in the WHERE clause, matching the order in which CreateUpdate adds its
  ''' parameters.
  ''' </summary>
  Protected Sub SetParamsUpdate(ByVal scCommand As SqlCommand)
    scCommand.Parameters(0).Value = m_lngActivityLogID
    scCommand.Parameters(1).Value = m_dTimestamp
    scCommand.Parameters(2).Value = m_strActivityType
    scCommand.Parameters(3).Value = m_strJSON
  End Sub

  Protected Sub SetParamsDelete(ByVal scCommand As SqlCommand)
    scCommand.Parameters(0).Value = m_lngActivityLogID
  End Sub

  ''' <summary>
  ''' Indexes must match the column order of CreateBulkMergeTable. Index 4 carries the dirty flag
  ''' into __MODIFIED__, which decides whether the MERGE updates a matched row.
  ''' </summary>
  Protected Sub SetRowMerge(ByVal drRow As DataRow)
    drRow(0) = m_lngActivityLogID
    drRow(1) = m_dTimestamp
    drRow(2) = m_strActivityType
    drRow(3) = m_strJSON
    drRow(4) = m_blnIsDirty
  End Sub

  Protected Sub SetRowDelete(ByVal drRow As DataRow)
    drRow(0) = m_lngActivityLogID
  End Sub
#End Region

#Region "Shared Methods"
  ''' <summary>
  ''' COUNT(*) always yields one row; its value comes back as Object and is converted to Integer on
  ''' return.
  ''' </summary>
  Public Shared Function GetCount(ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Integer
    Using scCommand As SqlCommand = DbPcsActivityLog.CreateCount(Nothing, Nothing, scConnection, stTransaction)
      Return DbPcsActivityLog.LoadFromScalar(scCommand)
    End Using
  End Function

  Public Shared Async Function GetCountAsync(ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Task(Of Integer)
    Using scCommand As SqlCommand = DbPcsActivityLog.CreateCount(Nothing, Nothing, scConnection, stTransaction)
      Return Await DbPcsActivityLog.LoadFromScalarAsync(scCommand)
    End Using
  End Function

  ''' <summary>
  ''' Nothing for the filter, parameters and sort selects every row without ORDER BY, so list order
  ''' is whatever the server returns.
  ''' </summary>
  Public Shared Function LoadAll(ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As List(Of DbPcsActivityLog)
    Using scCommand As SqlCommand = DbPcsActivityLog.CreateSelect(Nothing, Nothing, Nothing, scConnection, stTransaction)
      Return LoadFromCommandList(scCommand)
    End Using
  End Function

  Public Shared Async Function LoadAllAsync(ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Task(Of List(Of DbPcsActivityLog))
    Using scCommand As SqlCommand = DbPcsActivityLog.CreateSelect(Nothing, Nothing, Nothing, scConnection, stTransaction)
      Return Await DbPcsActivityLog.LoadFromCommandListAsync(scCommand)
    End Using
  End Function

  ''' <summary>
  ''' The ID is sent as a BigInt parameter rather than as SQL text. The result is Nothing when no
  ''' row matches, and only the first row is read.
  ''' </summary>
  Public Shared Function LoadByID(ByVal lngActivityLogID As Long, ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As DbPcsActivityLog
    Using scCommand As SqlCommand = CreateSelect(New String() {"[ActivityLogID] = @ActivityLogID"}, _
                                                 New SqlParameter() {CreateParam("@ActivityLogID", SqlDbType.BigInt, lngActivityLogID)}, _
                                                 Nothing, scConnection, stTransaction)
      Return LoadFromCommand(scCommand)
    End Using
  End Function

  Public Shared Async Function LoadByIDAsync(ByVal lngActivityLogID As Long, ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Task(Of DbPcsActivityLog)
    Using scCommand As SqlCommand = CreateSelect(New String() {"[ActivityLogID] = @ActivityLogID"}, _
                                                 New SqlParameter() {CreateParam("@ActivityLogID", SqlDbType.BigInt, lngActivityLogID)}, _
                                                 Nothing, scConnection, stTransaction)
      Return Await LoadFromCommandAsync(scCommand)
    End Using
  End Function
#End Region

#Region "Instance Level Methods"
  ''' <summary>
  ''' Three outcomes: a new record is inserted and receives its generated ID, a loaded record with
  ''' changes is updated by ID, and a loaded record without changes causes no database call.
  ''' </summary>
  Public Sub Save(ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing)
    If m_blnIsNew Then
      Using scCommand As SqlCommand = CreateInsert(scConnection, stTransaction)
        SetParamsInsert(scCommand)
        ' The insert batch ends with a SELECT from its output table, so column 0 of the first row
        ' is the generated key. Assigning it through the property raises PropertyChanged but does
        ' not mark the record dirty.
        Using drReader As SqlDataReader = scCommand.ExecuteReader
          Try
            If drReader.Read Then
              ActivityLogID = drReader(0)
            End If
          Finally
            drReader.Close()
          End Try
        End Using

        ' Flags are cleared only after the reader finished without an exception. A failed insert
        ' therefore leaves the record new, and a retry inserts again.
        m_blnIsNew = False
        m_blnIsDirty = False
      End Using
    Else
      If m_blnIsDirty Then
        Using scCommand As SqlCommand = CreateUpdate(scConnection, stTransaction)
          SetParamsUpdate(scCommand)
          scCommand.ExecuteNonQuery()

          m_blnIsNew = False
          m_blnIsDirty = False
        End Using
      End If
    End If
  End Sub

  ''' <summary>
  ''' Same branches and flag handling as Save, with each database call awaited.
  ''' </summary>
  Public Async Function SaveAsync(ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Task
    If m_blnIsNew Then
      Using scCommand As SqlCommand = DbPcsActivityLog.CreateInsert(scConnection, stTransaction)
        SetParamsInsert(scCommand)
        Using drReader As SqlDataReader = Await scCommand.ExecuteReaderAsync()
          Try
            If Await drReader.ReadAsync Then
              ActivityLogID = drReader(0)
            End If
          Finally
            drReader.Close()
          End Try
        End Using

        m_blnIsNew = False
        m_blnIsDirty = False
      End Using
    Else
      If m_blnIsDirty Then
        Using scCommand As SqlCommand = DbPcsActivityLog.CreateUpdate(scConnection, stTransaction)
          SetParamsUpdate(scCommand)
          Await scCommand.ExecuteNonQueryAsync()

          m_blnIsNew = False
          m_blnIsDirty = False
        End Using
      End If
    End If
  End Function

  ''' <summary>
  ''' A record still marked new has no row yet, so nothing is sent. The flags are not changed after
  ''' a delete.
  ''' </summary>
  Public Sub Delete(ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing)
    If Not m_blnIsNew Then
      Using scCommand As SqlCommand = CreateDelete(scConnection, stTransaction)
        SetParamsDelete(scCommand)
        scCommand.ExecuteNonQuery()
      End Using
    End If
  End Sub

  Public Async Function DeleteAsync(ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Task
    If Not m_blnIsNew Then
      Using scCommand As SqlCommand = DbPcsActivityLog.CreateDelete(scConnection, stTransaction)
        SetParamsDelete(scCommand)
        Await scCommand.ExecuteNonQueryAsync()
      End Using
    End If
  End Function
#End Region

#Region "Mass Processing"
  ''' <summary>
  ''' Only new or dirty records are uploaded. The merge may insert or update but never delete, so
  ''' table rows missing from the list are kept. With nothing changed, the full temp-table round
  ''' trip still runs and the counts come back as zeros.
  ''' </summary>
  Public Shared Function Save(lstRecords As List(Of DbPcsActivityLog), scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Changes
    Dim lstChangedRecords As New LinkedList(Of DbPcsActivityLog)

    For Each oRecord In lstRecords
      If oRecord.m_blnIsNew OrElse oRecord.m_blnIsDirty Then
        lstChangedRecords.AddLast(oRecord)
      End If
    Next

    Return BulkMerge(lstChangedRecords.ToArray, True, True, False, scConnection, stTransaction)
  End Function

  Public Shared Async Function SaveAsync(lstRecords As List(Of DbPcsActivityLog), scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of Changes)
    Dim lstChangedRecords As New LinkedList(Of DbPcsActivityLog)

    For Each oRecord In lstRecords
      If oRecord.m_blnIsNew OrElse oRecord.m_blnIsDirty Then
        lstChangedRecords.AddLast(oRecord)
      End If
    Next

    Return Await BulkMergeAsync(lstChangedRecords.ToArray, True, True, False, scConnection, stTransaction)
  End Function

  ''' <summary>
  ''' Uploads every record and enables the delete branch without partition fields, so every table
  ''' row whose ID is not among the records is deleted; an empty list deletes every row in
  ''' [ActivityLog]. Clean records still match but are not rewritten, because their __MODIFIED__
  ''' value is 0.
  ''' </summary>
  Public Shared Function Sync(lstRecords As List(Of DbPcsActivityLog), scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Changes
    Return BulkMerge(lstRecords.ToArray, True, True, True, scConnection, stTransaction)
  End Function

  Public Shared Async Function SyncAsync(lstRecords As List(Of DbPcsActivityLog), scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of Changes)
    Return Await BulkMergeAsync(lstRecords.ToArray, True, True, True, scConnection, stTransaction)
  End Function

  ''' <summary>
  ''' Deletes by ID whatever each record's new flag is, and returns the affected row count from the
  ''' joined DELETE. The objects' flags are left unchanged.
  ''' </summary>
  Public Shared Function Delete(lstRecords As List(Of DbPcsActivityLog), scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Integer
    Return BulkDelete(lstRecords.ToArray, scConnection, stTransaction)
  End Function

  Public Shared Async Function DeleteAsync(lstRecords As List(Of DbPcsActivityLog), scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of Integer)
    Return Await BulkDeleteAsync(lstRecords.ToArray, scConnection, stTransaction)
  End Function

  ''' <summary>
  ''' The temp table is created before the Try, so a failure there propagates without a drop. Any
  ''' later failure is caught, cleanup runs, and the same exception is thrown again afterwards.
  ''' </summary>
  Protected Shared Function BulkMerge(atRecords As DbPcsActivityLog(), blnInsert As Boolean, blnUpdate As Boolean, blnDelete As Boolean, scConnection As SqlConnection, stTransaction As SqlTransaction) As Changes
    Dim tChanges As Changes
    Dim oException As Exception = Nothing

    CreateMergeSourceTempTable(scConnection, stTransaction)
    Try
      UploadMergeRecordsToTemp(atRecords, scConnection, stTransaction)

      Using scMerge As SqlCommand = CreateBulkMerge(blnInsert, blnUpdate, blnDelete, Nothing, scConnection, stTransaction)
        tChanges = ProcessMerge(atRecords, scMerge, scConnection, stTransaction)
      End Using
    Catch oEx As Exception
      oException = oEx

    Finally
      ' Without a transaction the table is always dropped; with one, it is dropped only on
      ' success. After a failure inside a transaction, [#Source] may therefore remain, and the
      ' next CREATE TABLE [#Source] on that session fails while it exists.
      If oException Is Nothing OrElse stTransaction Is Nothing Then
        DropSourceTempTable(scConnection, stTransaction)
      End If
    End Try

    If oException IsNot Nothing Then
      Throw oException
    Else
      ' Every uploaded record now counts as saved and unchanged, including clean records passed to
      ' Sync.
      For Each oRecord In atRecords
        oRecord.m_blnIsNew = False
        oRecord.m_blnIsDirty = False
      Next
    End If

    Return tChanges
  End Function

  ''' <summary>
  ''' Mirrors BulkMerge step for step; the Finally calls the synchronous DropSourceTempTable.
  ''' </summary>
  Protected Shared Async Function BulkMergeAsync(atRecords As DbPcsActivityLog(), blnInsert As Boolean, blnUpdate As Boolean, blnDelete As Boolean, scConnection As SqlConnection, stTransaction As SqlTransaction) As Task(Of Changes)
    Dim tChanges As Changes
    Dim oException As Exception = Nothing

    Await CreateMergeSourceTempTableAsync(scConnection, stTransaction)
    Try
      Await UploadMergeRecordsToTempAsync(atRecords, scConnection, stTransaction)

      Using scMerge As SqlCommand = CreateBulkMerge(blnInsert, blnUpdate, blnDelete, Nothing, scConnection, stTransaction)
        tChanges = Await ProcessMergeAsync(atRecords, scMerge, scConnection, stTransaction)
      End Using
    Catch oEx As Exception
      oException = oEx

    Finally
      If oException Is Nothing OrElse stTransaction Is Nothing Then
        DropSourceTempTable(scConnection, stTransaction)
      End If
    End Try

    If oException IsNot Nothing Then
      Throw oException
    Else
      For Each oRecord In atRecords
        oRecord.m_blnIsNew = False
        oRecord.m_blnIsDirty = False
      Next
    End If

    Return tChanges
  End Function

  ''' <summary>
  ''' Follows the same create, upload, execute, drop sequence as BulkMerge, using a one-column temp
  ''' table of IDs. The Return inside the Try still lets the Finally drop the table before the count
  ''' reaches the caller.
  ''' </summary>
  Protected Shared Function BulkDelete(atRecords As DbPcsActivityLog(), scConnection As SqlConnection, stTransaction As SqlTransaction) As Integer
    Dim oException As Exception = Nothing

    CreateDeleteSourceTempTable(scConnection, stTransaction)
    Try
      Using dt As DataTable = CreateBulkDeleteTable()
        Dim dr As DataRow
        For Each oRecord In atRecords
          dr = dt.NewRow
          oRecord.SetRowDelete(dr)
          dt.Rows.Add(dr)
        Next

        ' Columns are mapped by name, so each DataTable column name must equal a column of
        ' [#Source].
        Using sbc As New SqlClient.SqlBulkCopy(scConnection, SqlClient.SqlBulkCopyOptions.Default, stTransaction)
          sbc.DestinationTableName = "#Source"
          For Each dc As DataColumn In dt.Columns
            sbc.ColumnMappings.Add(New SqlClient.SqlBulkCopyColumnMapping(dc.ColumnName, dc.ColumnName))
          Next
          sbc.WriteToServer(dt)
        End Using
      End Using

      Using scDelete As SqlCommand = CreateBulkDelete(scConnection, stTransaction)
        Return scDelete.ExecuteNonQuery
      End Using

    Catch oEx As Exception
      oException = oEx

    Finally
      If oException Is Nothing OrElse stTransaction Is Nothing Then
        DropSourceTempTable(scConnection, stTransaction)
      End If
    End Try

    ' Reached only after the Try caught an exception, because the success path returns from inside
    ' the Try.
    If oException IsNot Nothing Then Throw oException
  End Function

  Protected Shared Async Function BulkDeleteAsync(atRecords As DbPcsActivityLog(), scConnection As SqlConnection, stTransaction As SqlTransaction) As Task(Of Integer)
    Dim oException As Exception = Nothing

    Await CreateDeleteSourceTempTableAsync(scConnection, stTransaction)
    Try
      Using dt As DataTable = CreateBulkDeleteTable()
        Dim dr As DataRow
        For Each oRecord In atRecords
          dr = dt.NewRow
          oRecord.SetRowDelete(dr)
          dt.Rows.Add(dr)
        Next

        Using sbc As New SqlClient.SqlBulkCopy(scConnection, SqlClient.SqlBulkCopyOptions.Default, stTransaction)
          sbc.DestinationTableName = "#Source"
          For Each dc As DataColumn In dt.Columns
            sbc.ColumnMappings.Add(New SqlClient.SqlBulkCopyColumnMapping(dc.ColumnName, dc.ColumnName))
          Next
          Await sbc.WriteToServerAsync(dt)
        End Using
      End Using

      Using scDelete As SqlCommand = CreateBulkDelete(scConnection, stTransaction)
        Return Await scDelete.ExecuteNonQueryAsync()
      End Using

    Catch oEx As Exception
      oException = oEx

    Finally
      If oException Is Nothing OrElse stTransaction Is Nothing Then
        DropSourceTempTable(scConnection, stTransaction)
      End If
    End Try

    If oException IsNot Nothing Then Throw oException
  End Function

  ''' <summary>
  ''' Each output row holds an ID, the action text and a record index. The index is the temp table's
  ''' identity, which starts at 0 and rises by 1 per row, so it equals the record's array position
  ''' when rows are numbered in upload order. With three records, a new one at index 1 receives its
  ''' generated ID through atRecords(1).
  ''' </summary>
  Protected Shared Function ProcessMerge(atRecords As DbPcsActivityLog(), scMerge As SqlCommand, scConnection As SqlConnection, stTransaction As SqlTransaction) As Changes
    Dim intInserted As Integer
    Dim intUpdated As Integer
    Dim intDeleted As Integer

    Using drdMerge As SqlDataReader = scMerge.ExecuteReader
      Try
        While drdMerge.Read

          ' Deleted target rows have no source row, so their index is NULL and no object is
          ' touched. For updates, the ID written back equals the one already held, so no event
          ' fires.
          If Not drdMerge.IsDBNull(2) Then
            atRecords(drdMerge(2)).ActivityLogID = drdMerge(0)
          End If

          ' $action yields INSERT, UPDATE or DELETE; lowercasing makes the comparison
          ' case-insensitive, and any other text is ignored.
          Select Case CStr(drdMerge(1)).ToLower
            Case "insert" : intInserted += 1
            Case "update" : intUpdated += 1
            Case "delete" : intDeleted += 1
          End Select
        End While
      Finally
        drdMerge.Close()
      End Try
    End Using

    Return New Changes(intInserted, intUpdated, intDeleted)
  End Function

  Protected Shared Async Function ProcessMergeAsync(atRecords As DbPcsActivityLog(), scMerge As SqlCommand, scConnection As SqlConnection, stTransaction As SqlTransaction) As Task(Of Changes)
    Dim intInserted As Integer
    Dim intUpdated As Integer
    Dim intDeleted As Integer

    Using drdMerge As SqlDataReader = Await scMerge.ExecuteReaderAsync()
      Try
        While Await drdMerge.ReadAsync

          If Not drdMerge.IsDBNull(2) Then
            atRecords(drdMerge(2)).ActivityLogID = drdMerge(0)
          End If

          Select Case CStr(drdMerge(1)).ToLower
            Case "insert" : intInserted += 1
            Case "update" : intUpdated += 1
            Case "delete" : intDeleted += 1
          End Select
        End While
      Finally
        drdMerge.Close()
      End Try
    End Using

    Return New Changes(intInserted, intUpdated, intDeleted)
  End Function

  ''' <summary>
  ''' Rows are added in array order, the order that __RecordIndex__ numbering follows. The DataTable
  ''' has no __RecordIndex__ column, so the bulk copy leaves that column to the identity.
  ''' </summary>
  Protected Shared Sub UploadMergeRecordsToTemp(atRecords As DbPcsActivityLog(), scConnection As SqlConnection, stTransaction As SqlTransaction)
    Using dt As DataTable = CreateBulkMergeTable()
      Dim dr As DataRow
      For Each oRecord In atRecords
        dr = dt.NewRow
        oRecord.SetRowMerge(dr)
        dt.Rows.Add(dr)
      Next

      Using sbc As New SqlClient.SqlBulkCopy(scConnection, SqlClient.SqlBulkCopyOptions.Default, stTransaction)
        sbc.DestinationTableName = "#Source"
        For Each dc As DataColumn In dt.Columns
          sbc.ColumnMappings.Add(New SqlClient.SqlBulkCopyColumnMapping(dc.ColumnName, dc.ColumnName))
        Next
        sbc.WriteToServer(dt)
      End Using
    End Using
  End Sub

  Protected Shared Async Function UploadMergeRecordsToTempAsync(atRecords As DbPcsActivityLog(), scConnection As SqlConnection, stTransaction As SqlTransaction) As Task
    Using dt As DataTable = CreateBulkMergeTable()
      Dim dr As DataRow
      For Each oRecord In atRecords
        dr = dt.NewRow
        oRecord.SetRowMerge(dr)
        dt.Rows.Add(dr)
      Next

      Using sbc As New SqlClient.SqlBulkCopy(scConnection, SqlClient.SqlBulkCopyOptions.Default, stTransaction)
        sbc.DestinationTableName = "#Source"
        For Each dc As DataColumn In dt.Columns
          sbc.ColumnMappings.Add(New SqlClient.SqlBulkCopyColumnMapping(dc.ColumnName, dc.ColumnName))
        Next
        Await sbc.WriteToServerAsync(dt)
      End Using
    End Using
  End Function

#Region "Temp Tables"
  Protected Shared Sub CreateMergeSourceTempTable(scConnection As SqlConnection, stTransaction As SqlTransaction)
    ' [#Source] is a local temp table tied to this session, so every step of one bulk call must
    ' use the same connection, and two bulk calls on one connection cannot overlap. __MODIFIED__
    ' is NOT NULL, so every uploaded row must carry a Boolean there.
    Const SQL_CREATE As String = "CREATE TABLE [#Source] ([ActivityLogID] BIGINT, [Timestamp] DATETIME, [ActivityType] VARCHAR(MAX), [JSON] NVARCHAR(MAX), [__RecordIndex__] BIGINT IDENTITY(0, 1), [__MODIFIED__] BIT NOT NULL)"

    Using scCommand As New SqlCommand(SQL_CREATE, scConnection, stTransaction)
      scCommand.CommandTimeout = SQLTIMEOUT
      scCommand.ExecuteNonQuery()
    End Using
  End Sub

  Protected Shared Async Function CreateMergeSourceTempTableAsync(scConnection As SqlConnection, stTransaction As SqlTransaction) As Task
    Const SQL_CREATE As String = "CREATE TABLE [#Source] ([ActivityLogID] BIGINT, [Timestamp] DATETIME, [ActivityType] VARCHAR(MAX), [JSON] NVARCHAR(MAX), [__RecordIndex__] BIGINT IDENTITY(0, 1), [__MODIFIED__] BIT NOT NULL)"

    Using scCommand As New SqlCommand(SQL_CREATE, scConnection, stTransaction)
      scCommand.CommandTimeout = SQLTIMEOUT
      Await scCommand.ExecuteNonQueryAsync()
    End Using
  End Function

  Protected Shared Sub CreateDeleteSourceTempTable(scConnection As SqlConnection, stTransaction As SqlTransaction)
    ' The joined DELETE needs only the key column.
    Const SQL_CREATE As String = "CREATE TABLE [#Source] ([ActivityLogID] BIGINT)"

    Using scCommand As New SqlCommand(SQL_CREATE, scConnection, stTransaction)
      scCommand.CommandTimeout = SQLTIMEOUT
      scCommand.ExecuteNonQuery()
    End Using
  End Sub

  Protected Shared Async Function CreateDeleteSourceTempTableAsync(scConnection As SqlConnection, stTransaction As SqlTransaction) As Task
    Const SQL_CREATE As String = "CREATE TABLE [#Source] ([ActivityLogID] BIGINT)"

    Using scCommand As New SqlCommand(SQL_CREATE, scConnection, stTransaction)
      scCommand.CommandTimeout = SQLTIMEOUT
      Await scCommand.ExecuteNonQueryAsync()
    End Using
  End Function

  ''' <summary>
  ''' Drops whichever [#Source] exists, so it serves both the merge and the delete tables. The
  ''' statement fails when no such table exists.
  ''' </summary>
  Protected Shared Sub DropSourceTempTable(scConnection As SqlConnection, stTransaction As SqlTransaction)
    Const SQL_DROP As String = "DROP TABLE [#Source]"

    Using scCommand As New SqlCommand(SQL_DROP, scConnection, stTransaction)
      scCommand.CommandTimeout = SQLTIMEOUT
      scCommand.ExecuteNonQuery()
    End Using
  End Sub

  Protected Shared Async Function DropSourceTempTableAsync(scConnection As SqlConnection, stTransaction As SqlTransaction) As Task
    Const SQL_DROP As String = "DROP TABLE [#Source]"

    Using scCommand As New SqlCommand(SQL_DROP, scConnection, stTransaction)
      scCommand.CommandTimeout = SQLTIMEOUT
      Await scCommand.ExecuteNonQueryAsync()
    End Using
  End Function
#End Region

#Region "DataTables"
  ''' <summary>
  ''' Column order matches the indexes 0 to 4 used in SetRowMerge, and names match the temp table
  ''' columns; the Boolean column maps onto BIT.
  ''' </summary>
  Protected Shared Function CreateBulkMergeTable() As DataTable
    Dim dt As New DataTable("ActivityLog")
    dt.Columns.Add("ActivityLogID", GetType(Long))
    dt.Columns.Add("Timestamp", GetType(Date))
    dt.Columns.Add("ActivityType", GetType(String))
    dt.Columns.Add("JSON", GetType(String))
    dt.Columns.Add(BULK_MERGE_MODIFIED_FLAG_FIELD, GetType(Boolean))
    Return dt
  End Function

  Protected Shared Function CreateBulkDeleteTable() As DataTable
    Dim dt As New DataTable("ActivityLog")
    dt.Columns.Add("ActivityLogID", GetType(Long))
    Return dt
  End Function
#End Region

#Region "SQL Execution"
  ''' <summary>
  ''' ExecuteScalar returns the first column of the first row, or Nothing when the result set is
  ''' empty.
  ''' </summary>
  Protected Shared Function LoadFromScalar(scCommand As SqlCommand) As Object
    Return scCommand.ExecuteScalar
  End Function

  Protected Shared Async Function LoadFromScalarAsync(scCommand As SqlCommand) As Task(Of Object)
    Return Await scCommand.ExecuteScalarAsync()
  End Function

  ''' <summary>
  ''' Reads at most one row; Nothing means the query returned none.
  ''' </summary>
  Protected Shared Function LoadFromCommand(scCommand As SqlCommand) As DbPcsActivityLog
    Dim oRecord As DbPcsActivityLog = Nothing

    Using drReader As SqlDataReader = scCommand.ExecuteReader
      Try
        If drReader.Read Then
          oRecord = New DbPcsActivityLog(drReader)
        End If
      Finally
        drReader.Close()
      End Try
    End Using

    Return oRecord
  End Function

  Protected Shared Async Function LoadFromCommandAsync(scCommand As SqlCommand) As Task(Of DbPcsActivityLog)
    Dim oRecord As DbPcsActivityLog = Nothing

    Using drReader As SqlDataReader = Await scCommand.ExecuteReaderAsync()
      Try
        If Await drReader.ReadAsync Then
          oRecord = New DbPcsActivityLog(drReader)
        End If
      Finally
        drReader.Close()
      End Try
    End Using

    Return oRecord
  End Function

  ''' <summary>
  ''' One instance per row in reader order. An empty result gives an empty list, not Nothing.
  ''' </summary>
  Protected Shared Function LoadFromCommandList(scCommand As SqlCommand) As List(Of DbPcsActivityLog)
    Dim lstRecords As New List(Of DbPcsActivityLog)

    Using drReader As SqlDataReader = scCommand.ExecuteReader
      Try
        While drReader.Read
          lstRecords.Add(New DbPcsActivityLog(drReader))
        End While
      Finally
        drReader.Close()
      End Try
    End Using

    Return lstRecords
  End Function

  Protected Shared Async Function LoadFromCommandListAsync(scCommand As SqlCommand) As Task(Of List(Of DbPcsActivityLog))
    Dim lstRecords As New List(Of DbPcsActivityLog)

    Using drReader As SqlDataReader = Await scCommand.ExecuteReaderAsync()
      Try
        While Await drReader.ReadAsync
          lstRecords.Add(New DbPcsActivityLog(drReader))
        End While
      Finally
        drReader.Close()
      End Try
    End Using

    Return lstRecords
  End Function

  ''' <summary>
  ''' The SQL type is set explicitly, for example BigInt for IDs, instead of being inferred from the
  ''' boxed value.
  ''' </summary>
  Protected Shared Function CreateParam(strName As String, sdtType As SqlDbType, objValue As Object) As SqlParameter
    Dim oParam As New SqlParameter(strName, sdtType)
    oParam.Value = objValue
    Return oParam
  End Function
#End Region

#Region "SQL Creation"
  Protected Shared Function CreateCount(astrWhere As String(), aspParams As SqlParameter(), _
                                        scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand

    Dim strSQL As String = "SELECT COUNT(*)" & vbNewLine & _
                           "FROM [ActivityLog]"

    If Not astrWhere Is Nothing AndAlso astrWhere.Length > 0 Then
      strSQL &= vbNewLine & "WHERE (" & String.Join(")" & vbNewLine & "AND (", astrWhere) & ")"
    End If

    Dim scCommand As New SqlCommand(strSQL, scConnection, stTransaction)
    scCommand.CommandTimeout = DbPcsActivityLog.SQLTIMEOUT

    If Not aspParams Is Nothing AndAlso aspParams.Length > 0 Then
      scCommand.Parameters.AddRange(aspParams)
    End If

    Return scCommand
  End Function

  Protected Shared Function CreateSelect(astrWhere As String(), aspParams As SqlParameter(), _
                                         astrSort As String(), _
                                         scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand

    ' A limit of -1 means no TOP clause.
    Return CreateSelect(astrWhere, aspParams, astrSort, -1, scConnection, stTransaction)
  End Function

  Protected Shared Function CreateSelect(astrWhere As String(), aspParams As SqlParameter(), _
                                         astrSort As String(), intLimit As Integer, _
                                         scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand

    Dim strSQL As String

    ' Any negative limit omits TOP. A limit of 0 gives TOP (0) and therefore no rows, and 5 gives
    ' SELECT TOP (5).
    If intLimit < 0 Then
      strSQL = "SELECT "
    Else
      strSQL = "SELECT TOP (" & intLimit & ") "
    End If

    'ActivityLogID, Timestamp, ActivityType, JSON
    strSQL &= "[ActivityLogID], [Timestamp], [ActivityType], [JSON]" & vbNewLine & _
              "FROM [ActivityLog]"

    If Not astrWhere Is Nothing AndAlso astrWhere.Length > 0 Then
      strSQL &= vbNewLine & "WHERE (" & String.Join(")" & vbNewLine & "AND (", astrWhere) & ")"
    End If

    ' Sort fragments are raw SQL joined with commas; for example, {"[Timestamp] DESC",
    ' "[ActivityLogID]"} becomes ORDER BY [Timestamp] DESC, [ActivityLogID].
    If Not astrSort Is Nothing AndAlso astrSort.Length > 0 Then
      strSQL &= vbNewLine & "ORDER BY " & String.Join(", ", astrSort)
    End If

    Dim scCommand As New SqlCommand(strSQL, scConnection, stTransaction)
    scCommand.CommandTimeout = DbPcsActivityLog.SQLTIMEOUT

    If Not aspParams Is Nothing AndAlso aspParams.Length > 0 Then
      scCommand.Parameters.AddRange(aspParams)
    End If

    Return scCommand
  End Function

  Protected Shared Function CreateInsert(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As SqlCommand
    ' OUTPUT INTO a table variable, followed by a SELECT from it, returns the new key as a one-row
    ' result that Save reads as column 0.
    Const SQL_INSERT As String = "DECLARE @Output TABLE([ActivityLogID] BIGINT);" & vbNewLine & _
                                 "INSERT INTO [ActivityLog] ([Timestamp], [ActivityType], [JSON])" & vbNewLine & _
                                 "OUTPUT INSERTED.[ActivityLogID] INTO @Output" & vbNewLine & _
                                 "VALUES (@Timestamp, @ActivityType, @JSON);" & vbNewLine & _
                                 "SELECT * FROM @Output"

    Dim scInsert As New SqlCommand(SQL_INSERT, scConnection, stTransaction)
    scInsert.CommandTimeout = DbPcsActivityLog.SQLTIMEOUT
    ' This Add order fixes the indexes that SetParamsInsert writes to.
    scInsert.Parameters.Add("@Timestamp", SqlDbType.DateTime)
    scInsert.Parameters.Add("@ActivityType", SqlDbType.NVarChar)
    scInsert.Parameters.Add("@JSON", SqlDbType.NVarChar)

    Return scInsert
  End Function

  Protected Shared Function CreateUpdate(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As SqlCommand
    ' Only the three value columns are set; the key in the WHERE clause is parameter 0 in
    ' SetParamsUpdate.
    Const SQL_UPDATE As String = "UPDATE [ActivityLog]" & vbNewLine & _
                                 "SET [Timestamp] = @Timestamp, [ActivityType] = @ActivityType, [JSON] = @JSON" & vbNewLine & _
                                 "WHERE ([ActivityLogID] = @ActivityLogID)"

    Dim scUpdate As New SqlCommand(SQL_UPDATE, scConnection, stTransaction)
    scUpdate.CommandTimeout = DbPcsActivityLog.SQLTIMEOUT
    scUpdate.Parameters.Add("@ActivityLogID", SqlDbType.BigInt)
    scUpdate.Parameters.Add("@Timestamp", SqlDbType.DateTime)
    scUpdate.Parameters.Add("@ActivityType", SqlDbType.NVarChar)
    scUpdate.Parameters.Add("@JSON", SqlDbType.NVarChar)

    Return scUpdate
  End Function

  Protected Shared Function CreateDelete(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As SqlCommand
    Const SQL_DELETE As String = "DELETE FROM [ActivityLog]" & vbNewLine & _
                                 "WHERE [ActivityLogID] = @ActivityLogID"

    Dim scDelete As New SqlCommand(SQL_DELETE, scConnection, stTransaction)
    scDelete.CommandTimeout = DbPcsActivityLog.SQLTIMEOUT
    scDelete.Parameters.Add("@ActivityLogID", SqlDbType.BigInt)

    Return scDelete
  End Function

  ''' <summary>
  ''' Matches source and target rows on ActivityLogID, and two NULLs also count as a match.
  ''' Never-saved records carry ID 0 from the field default, so they fall to WHEN NOT MATCHED BY
  ''' TARGET and are inserted unless a row with ID 0 exists.
  ''' </summary>
  Protected Shared Function CreateBulkMerge(ByVal blnInsert As Boolean, ByVal blnUpdate As Boolean, ByVal blnDelete As Boolean, astrPartitionFields As String(), scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
    Dim strSQL As String

    strSQL = "DECLARE @Output TABLE([ActivityLogID] BIGINT, [__Action__] NVARCHAR(10), [__RecordIndex__] BIGINT);" & vbNewLine & _
             "MERGE INTO [ActivityLog] AS d" & vbNewLine & _
             "USING [#Source] AS s" & vbNewLine & _
             "ON (((d.[ActivityLogID] IS NOT NULL AND s.[ActivityLogID] IS NOT NULL AND d.[ActivityLogID] = s.[ActivityLogID]) OR (d.[ActivityLogID] IS NULL AND s.[ActivityLogID] IS NULL)))" & vbNewLine

    ' Each partition field adds an equality to the ON clause; for example, {"ActivityType"}
    ' appends AND (d.[ActivityType] = s.[ActivityType]).
    If astrPartitionFields IsNot Nothing AndAlso astrPartitionFields.Length > 0 Then
      strSQL &= "AND (" & String.Join(") AND (", astrPartitionFields.Select(Function(strField) "d." & DbPcsActivityLog.EscapeSqlName(strField) & " = s." & DbPcsActivityLog.EscapeSqlName(strField)).ToArray) & ")" & vbNewLine
    End If

    If blnInsert Then
      strSQL = strSQL & _
               "WHEN NOT MATCHED BY TARGET" & vbNewLine & _
               "    THEN INSERT ([Timestamp], [ActivityType], [JSON])" & vbNewLine & _
               "    VALUES (s.[Timestamp], s.[ActivityType], s.[JSON])" & vbNewLine
    End If

    If blnDelete Then
      ' With partition fields, only target rows whose fields equal the @field parameters are
      ' deleted, for example d.[ActivityType] = @ActivityType. The command is returned without
      ' those parameters, so a caller passing partition fields adds one parameter per field.
      If astrPartitionFields IsNot Nothing AndAlso astrPartitionFields.Length > 0 Then
        strSQL = strSQL & _
                 "WHEN NOT MATCHED BY SOURCE AND (" & String.Join(") AND (", astrPartitionFields.Select(Function(strField) "d." & DbPcsActivityLog.EscapeSqlName(strField) & " = @" & strField).ToArray) & ")" & vbNewLine
      Else
        strSQL = strSQL & _
                 "WHEN NOT MATCHED BY SOURCE" & vbNewLine
      End If

      strSQL = strSQL & _
               "    THEN DELETE" & vbNewLine
    End If

    ' Matched rows are rewritten only when __MODIFIED__ is 1, meaning the record was dirty when
    ' uploaded.
    If blnUpdate Then
      strSQL = strSQL & _
               "WHEN MATCHED AND " & DbPcsActivityLog.EscapeSqlName(DbPcsActivityLog.BULK_MERGE_MODIFIED_FLAG_FIELD) & " = 1" & vbNewLine & _
               "    THEN UPDATE SET d.[Timestamp] = s.[Timestamp], d.[ActivityType] = s.[ActivityType], d.[JSON] = s.[JSON]" & vbNewLine
    End If

    ' INSERTED.[ActivityLogID] is NULL for deletes, and s.[__RecordIndex__] is NULL when no source
    ' row took part. ProcessMerge reads these output columns by position, in the order ID, action,
    ' index.
    strSQL = strSQL & _
             "OUTPUT INSERTED.[ActivityLogID], $action, s.[__RecordIndex__] INTO @Output;" & vbNewLine

    strSQL = strSQL & _
             "SELECT * FROM @Output"

    Dim scMerge As New SqlCommand(strSQL, scConnection, stTransaction)
    scMerge.CommandTimeout = DbPcsActivityLog.SQLTIMEOUT

    Return scMerge
  End Function

  Protected Shared Function CreateBulkDelete(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As SqlCommand
    ' Uses the same key match as the merge ON clause; ExecuteNonQuery on this command returns the
    ' number of deleted rows.
    Const SQL_DELETE As String = "DELETE d" & vbNewLine & _
                                 "FROM [ActivityLog] d" & vbNewLine & _
                                 "INNER JOIN [#Source] s ON (((d.[ActivityLogID] IS NOT NULL AND s.[ActivityLogID] IS NOT NULL AND d.[ActivityLogID] = s.[ActivityLogID]) OR (d.[ActivityLogID] IS NULL AND s.[ActivityLogID] IS NULL)))"

    Dim scMerge As New SqlCommand(SQL_DELETE, scConnection, stTransaction)
    scMerge.CommandTimeout = DbPcsActivityLog.SQLTIMEOUT

    Return scMerge
  End Function

  ''' <summary>
  ''' Doubling closing brackets keeps a name inside one bracketed identifier: a]b becomes [a]]b].
  ''' </summary>
  Protected Shared Function EscapeSqlName(strName As String) As String
    Return "[" & strName.Replace("]", "]]") & "]"
  End Function
#End Region
#End Region

#Region "Extended Methods"
  ''' <summary>
  ''' Builds a new record stamped with local time and a Newtonsoft-serialized payload, then inserts
  ''' it at once. The returned object carries the generated ID and is neither new nor dirty.
  ''' </summary>
  Public Shared Function AddLog(strActivityType As String, objJson As Object, scConnection As SqlClient.SqlConnection, Optional stTransaction As SqlClient.SqlTransaction = Nothing) As DbPcsActivityLog
    Dim oRecord As New DbPcsActivityLog
    oRecord.Timestamp = Date.Now
    oRecord.ActivityType = strActivityType
    oRecord.JSON = JsonConvert.SerializeObject(objJson)

    oRecord.Save(scConnection, stTransaction)
    Return oRecord
  End Function

  ''' <summary>
  ''' Same steps as AddLog, with the insert awaited through SaveAsync.
  ''' </summary>
  Public Shared Async Function AddLogAsync(strActivityType As String, objJson As Object, scConnection As SqlClient.SqlConnection, Optional stTransaction As SqlClient.SqlTransaction = Nothing) As Task(Of DbPcsActivityLog)
    Dim oRecord As New DbPcsActivityLog
    oRecord.Timestamp = Date.Now
    oRecord.ActivityType = strActivityType
    oRecord.JSON = JsonConvert.SerializeObject(objJson)

    Await oRecord.SaveAsync(scConnection, stTransaction)
    Return oRecord
  End Function
#End Region
End Class
