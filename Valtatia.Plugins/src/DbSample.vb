' Maps rows of the [Sample] table to objects that raise change notifications, and reads and writes
' them over a caller-supplied SqlConnection and optional SqlTransaction. A single record loads
' through a built SELECT and is stored through a parameterized INSERT, UPDATE or DELETE, with the
' m_blnIsNew and m_blnIsDirty flags choosing which statement runs. Lists take a bulk path: rows
' are copied with SqlBulkCopy into the session temp table #Source, a MERGE or joined DELETE
' applies them to [Sample], and a Finally block drops the temp table. Ordinals, the parameter
' setters, the DataTable schemas and the SQL texts all use the same column order from 0 to 5, so
' any column change must be made in all of them together.
Option Compare Text

#Region " Imports "

Imports System.ComponentModel
Imports System.Data.SqlClient

#End Region

''' <summary>
''' Instances made with New() count as new and are inserted on their first Save. Instances built
''' from a data reader start clean and are not written until a setter changes a data property.
''' </summary>
Public Class DbSample
  Implements INotifyPropertyChanged

#Region " Members "

  Private m_gSampleGuid As System.Guid
  Private m_strSampleCode As String
  Private m_dSampleDate As Date
  Private m_strSampleDescription As String
  Private m_gSampleStateID As System.Guid
  Private m_dSampleCreated As Date
  ''' <summary>
  ''' True only for objects built by the public constructor. Save or a bulk merge turns it off once
  ''' the write succeeds. While it is True, Delete does nothing because the row was never stored.
  ''' </summary>
  Private m_blnIsNew As Boolean
  ''' <summary>
  ''' Set by the five data property setters when a value actually changes, and cleared after a
  ''' successful save. Save and the list Save filter skip an existing record while this is False.
  ''' </summary>
  Private m_blnIsDirty As Boolean

#End Region

#Region " PropertyChanged "

  Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

#End Region

#Region " Properties "

  Public Property SampleGuid() As System.Guid
    Get
      Return m_gSampleGuid
    End Get
    Set(ByVal value As System.Guid)
      ' The value is compared before it is assigned, so assigning the same Guid raises no event.
      ' This setter leaves m_blnIsDirty alone, so changing only the key does not make Save issue
      ' an UPDATE.
      If Not Object.Equals(m_gSampleGuid, value) Then
        m_gSampleGuid = value
        RaisePropertyChanged("SampleGuid")
      End If
    End Set
  End Property

  Public Property SampleCode() As String
    Get
      Return m_strSampleCode
    End Get
    Set(ByVal value As String)
      ' Object.Equals compares the strings ordinally, so a change of case alone still marks the
      ' record dirty and raises the event.
      If Not Object.Equals(m_strSampleCode, value) Then
        m_strSampleCode = value
        m_blnIsDirty = True
        RaisePropertyChanged("SampleCode")
      End If
    End Set
  End Property

  Public Property SampleDate() As Date
    Get
      Return m_dSampleDate
    End Get
    Set(ByVal value As Date)
      ' Date values are boxed and compared with Object.Equals, so assigning the same date again
      ' neither dirties the record nor raises the event.
      If Not Object.Equals(m_dSampleDate, value) Then
        m_dSampleDate = value
        m_blnIsDirty = True
        RaisePropertyChanged("SampleDate")
      End If
    End Set
  End Property

  Public Property SampleDescription() As String
    Get
      Return m_strSampleDescription
    End Get
    Set(ByVal value As String)
      If Not Object.Equals(m_strSampleDescription, value) Then
        m_strSampleDescription = value
        m_blnIsDirty = True
        RaisePropertyChanged("SampleDescription")
      End If
    End Set
  End Property

  Public Property SampleStateID() As System.Guid
    Get
      Return m_gSampleStateID
    End Get
    Set(ByVal value As System.Guid)
      If Not Object.Equals(m_gSampleStateID, value) Then
        m_gSampleStateID = value
        m_blnIsDirty = True
        RaisePropertyChanged("SampleStateID")
      End If
    End Set
  End Property

  Public Property SampleCreated() As Date
    Get
      Return m_dSampleCreated
    End Get
    Set(ByVal value As Date)
      If Not Object.Equals(m_dSampleCreated, value) Then
        m_dSampleCreated = value
        m_blnIsDirty = True
        RaisePropertyChanged("SampleCreated")
      End If
    End Set
  End Property

#End Region

#Region " Constructor "

  ''' <summary>
  ''' A fresh Guid is generated here so the key exists before the first INSERT. The other fields
  ''' keep their type defaults until they are set.
  ''' </summary>
  Public Sub New()
    m_gSampleGuid = System.Guid.NewGuid()
    m_blnIsNew = True
  End Sub

  ''' <summary>
  ''' Reads each column by position through Ordinals, so the reader must come from a SELECT that
  ''' lists the columns in that order, as CreateSelect does. Both flags stay False, so the loaded
  ''' object is clean. Every column must hold a value, because DBNull does not convert to String,
  ''' Date or Guid.
  ''' </summary>
  Protected Sub New(ByVal drReader As SqlDataReader)
    m_gSampleGuid = drReader(Ordinals.SampleGuid)
    m_strSampleCode = drReader(Ordinals.SampleCode)
    m_dSampleDate = drReader(Ordinals.SampleDate)
    m_strSampleDescription = drReader(Ordinals.SampleDescription)
    m_gSampleStateID = drReader(Ordinals.SampleStateID)
    m_dSampleCreated = drReader(Ordinals.SampleCreated)
  End Sub

#End Region

#Region " Raise PropertyChanged "

  ''' <summary>
  ''' Protected so derived classes can announce their own properties. The name passed must match the
  ''' property name for bound views to pick up the change.
  ''' </summary>
  Protected Sub RaisePropertyChanged(ByVal strPropertyName As String)
    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(strPropertyName))
  End Sub

#End Region

#Region " Set Params "

  Protected Sub SetParamsInsert(ByVal scCommand As SqlCommand)
    scCommand.Parameters(0).Value = m_gSampleGuid
    scCommand.Parameters(1).Value = m_strSampleCode
    scCommand.Parameters(2).Value = m_dSampleDate
    scCommand.Parameters(3).Value = m_strSampleDescription
    scCommand.Parameters(4).Value = m_gSampleStateID
    scCommand.Parameters(5).Value = m_dSampleCreated
  End Sub

  Protected Sub SetParamsUpdate(ByVal scCommand As SqlCommand)
    scCommand.Parameters(0).Value = m_gSampleGuid
    scCommand.Parameters(1).Value = m_strSampleCode
    scCommand.Parameters(2).Value = m_dSampleDate
    scCommand.Parameters(3).Value = m_strSampleDescription
    scCommand.Parameters(4).Value = m_gSampleStateID
    scCommand.Parameters(5).Value = m_dSampleCreated
  End Sub

  ''' <summary>
  ''' Index 0 is the only parameter CreateDelete adds.
  ''' </summary>
  Protected Sub SetParamsDelete(ByVal scCommand As SqlCommand)
    scCommand.Parameters(0).Value = m_gSampleGuid
  End Sub

#End Region

#Region " Set Row "

  ''' <summary>
  ''' Writes the six fields into a row built by CreateBulkMergeTable, whose columns are in the same
  ''' order. The row then goes to #Source, where the bulk copy maps columns by name.
  ''' </summary>
  Protected Sub SetRowMerge(ByVal drRow As DataRow)
    drRow(0) = m_gSampleGuid
    drRow(1) = m_strSampleCode
    drRow(2) = m_dSampleDate
    drRow(3) = m_strSampleDescription
    drRow(4) = m_gSampleStateID
    drRow(5) = m_dSampleCreated
  End Sub

  Protected Sub SetRowDelete(ByVal drRow As DataRow)
    drRow(0) = m_gSampleGuid
  End Sub

#End Region

#Region " Load All "

  ''' <summary>
  ''' Passing Nothing for the where, parameter and sort arrays yields a plain SELECT of every row
  ''' with no ORDER BY, so the list comes back in whatever order the server produces. Using disposes
  ''' the command after the reader has been fully read.
  ''' </summary>
  Public Shared Function LoadAll(ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As List(Of DbSample)
    Using scCommand As SqlCommand = CreateSelect(Nothing, Nothing, Nothing, scConnection, stTransaction)
      Return LoadFromCommandList(scCommand)
    End Using
  End Function

  Public Shared Async Function LoadAllAsync(ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Task(Of List(Of DbSample))
    Using scCommand As SqlCommand = CreateSelect(Nothing, Nothing, Nothing, scConnection, stTransaction)
      Return Await LoadFromCommandListAsync(scCommand)
    End Using
  End Function

#End Region

#Region " Load By ID "

  ''' <summary>
  ''' The Guid is sent as a UniqueIdentifier parameter rather than in the SQL text. The result is
  ''' Nothing when no row matches; otherwise only the first row is used.
  ''' </summary>
  Public Shared Function LoadByID(ByVal gSampleGuid As System.Guid, ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As DbSample
    Using scCommand As SqlCommand = CreateSelect({"[SampleGuid] = @SampleGuid"}, {CreateParam("@SampleGuid", SqlDbType.UniqueIdentifier, gSampleGuid)}, Nothing, scConnection, stTransaction)
      Return LoadFromCommand(scCommand)
    End Using
  End Function

  Public Shared Async Function LoadByIDAsync(ByVal gSampleGuid As System.Guid, ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Task(Of DbSample)
    Using scCommand As SqlCommand = CreateSelect({"[SampleGuid] = @SampleGuid"}, {CreateParam("@SampleGuid", SqlDbType.UniqueIdentifier, gSampleGuid)}, Nothing, scConnection, stTransaction)
      Return Await LoadFromCommandAsync(scCommand)
    End Using
  End Function

#End Region

#Region " Save "

  ''' <summary>
  ''' Chooses the statement from the flags: a new record is inserted, an existing dirty record is
  ''' updated, and an existing clean record causes no database call. For example, a new record saves
  ''' with INSERT, a later SampleCode change saves with UPDATE, and a third Save with no edits does
  ''' nothing. The flags are cleared only after ExecuteNonQuery returns, so if it throws the record
  ''' keeps its state and the same Save can be retried.
  ''' </summary>
  Public Sub Save(ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing)
    If m_blnIsNew Then
      Using scCommand As SqlCommand = CreateInsert(scConnection, stTransaction)
        SetParamsInsert(scCommand)
        scCommand.ExecuteNonQuery()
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
  ''' Makes the same decisions as Save, and clears the flags only after the awaited command
  ''' completes.
  ''' </summary>
  Public Async Function SaveAsync(ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Task
    If m_blnIsNew Then
      Using scCommand As SqlCommand = CreateInsert(scConnection, stTransaction)
        SetParamsInsert(scCommand)
        Await scCommand.ExecuteNonQueryAsync()
        m_blnIsNew = False
        m_blnIsDirty = False
      End Using
    Else
      If m_blnIsDirty Then
        Using scCommand As SqlCommand = CreateUpdate(scConnection, stTransaction)
          SetParamsUpdate(scCommand)
          Await scCommand.ExecuteNonQueryAsync()
          m_blnIsNew = False
          m_blnIsDirty = False
        End Using
      End If
    End If
  End Function

#End Region

#Region " Delete "

  ''' <summary>
  ''' A record still flagged new has no row to remove, so nothing is sent. Neither flag is changed
  ''' here.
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
      Using scCommand As SqlCommand = CreateDelete(scConnection, stTransaction)
        SetParamsDelete(scCommand)
        Await scCommand.ExecuteNonQueryAsync()
      End Using
    End If
  End Function

#End Region

#Region " Save List "

  ''' <summary>
  ''' Only new or dirty records go to the merge, which runs with insert and update on and delete
  ''' off, so rows of [Sample] missing from the list are left alone. The returned Changes counts
  ''' only the rows the MERGE touched; a dirty record whose values equal the stored row produces no
  ''' UPDATE and is not counted.
  ''' </summary>
  Public Shared Function Save(ByVal lstRecords As List(Of DbSample), ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Changes
    'Filter list to
    Dim drtChanged As New LinkedList(Of DbSample)
    For Each mRecord As DbSample In lstRecords
      If mRecord.m_blnIsNew OrElse mRecord.m_blnIsDirty Then
        drtChanged.AddLast(mRecord)
      End If
    Next

    Return BulkMerge(drtChanged.ToArray(), True, True, False, scConnection, stTransaction)
  End Function

  ''' <summary>
  ''' Applies the same new-or-dirty filter and merge settings as Save, awaited.
  ''' </summary>
  Public Shared Async Function SaveAsync(ByVal lstRecords As List(Of DbSample), ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Task(Of Changes)
    'Filter list to
    Dim drtChanged As New LinkedList(Of DbSample)
    For Each mRecord As DbSample In lstRecords
      If mRecord.m_blnIsNew OrElse mRecord.m_blnIsDirty Then
        drtChanged.AddLast(mRecord)
      End If
    Next

    Return Await BulkMergeAsync(drtChanged.ToArray(), True, True, False, scConnection, stTransaction)
  End Function

#End Region

#Region " Sync List "

  ''' <summary>
  ''' Sends every record, changed or not, with delete on and no partition fields, so the table is
  ''' made to match the list and rows whose SampleGuid is not in the list are deleted. An empty list
  ''' therefore deletes every row of [Sample]. Every record passed in ends with both flags cleared.
  ''' </summary>
  Public Shared Function Sync(ByVal lstRecords As List(Of DbSample), ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Changes
    Return BulkMerge(lstRecords.ToArray(), True, True, True, scConnection, stTransaction)
  End Function

  Public Shared Async Function SyncAsync(ByVal lstRecords As List(Of DbSample), ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Task(Of Changes)
    Return Await BulkMergeAsync(lstRecords.ToArray(), True, True, True, scConnection, stTransaction)
  End Function

#End Region

#Region " Delete List "

  ''' <summary>
  ''' Deletes by key in one statement and returns the number of rows removed. Records that were
  ''' never stored match nothing, so the count can be lower than the list length.
  ''' </summary>
  Public Shared Function Delete(ByVal lstRecords As List(Of DbSample), ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Integer
    Return BulkDelete(lstRecords.ToArray(), scConnection, stTransaction)
  End Function

  Public Shared Async Function DeleteAsync(ByVal lstRecords As List(Of DbSample), ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Task(Of Integer)
    Return Await BulkDeleteAsync(lstRecords.ToArray(), scConnection, stTransaction)
  End Function

#End Region

#Region " Bulk Merge "

  ''' <summary>
  ''' The temp table is created before the Try, so if creation fails there is nothing to drop. Once
  ''' the table exists, the Finally drops it even when the upload or the merge throws. The flags are
  ''' cleared only after every step has succeeded, because an exception skips the loop below.
  ''' </summary>
  Private Shared Function BulkMerge(ByVal atRecords() As DbSample, ByVal blnInsert As Boolean, ByVal blnUpdate As Boolean, ByVal blnDelete As Boolean, ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As Changes
    'Setup temp table for upload
    CreateMergeSourceTempTable(scConnection, stTransaction)

    Dim cChanges As Changes
    Try

      'Upload records to temp table
      UploadMergeRecordsToTemp(atRecords, scConnection, stTransaction)

      'Process Source
      Using scCommand As SqlCommand = CreateBulkMerge(blnInsert, blnUpdate, blnDelete, Nothing, scConnection, stTransaction)
        cChanges = ProcessMerge(atRecords, scCommand, scConnection, stTransaction)
      End Using

    Finally
      'Remove tempt table
      DropSourceTempTable(scConnection, stTransaction)
    End Try

    'Clear dirty flags
    For Each mRecord As DbSample In atRecords
      mRecord.m_blnIsNew = False
      mRecord.m_blnIsDirty = False
    Next

    Return cChanges
  End Function

  ''' <summary>
  ''' Follows the same sequence as BulkMerge. The create and the merge are awaited, while the upload
  ''' and the drop in Finally run synchronously.
  ''' </summary>
  Private Shared Async Function BulkMergeAsync(ByVal atRecords() As DbSample, ByVal blnInsert As Boolean, ByVal blnUpdate As Boolean, ByVal blnDelete As Boolean, ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As Task(Of Changes)
    'Setup temp table for upload
    Await CreateMergeSourceTempTableAsync(scConnection, stTransaction)

    Dim cChanges As Changes
    Try

      'Upload records to temp table
      UploadMergeRecordsToTemp(atRecords, scConnection, stTransaction)

      'Process Source
      Using scCommand As SqlCommand = CreateBulkMerge(blnInsert, blnUpdate, blnDelete, Nothing, scConnection, stTransaction)
        cChanges = Await ProcessMergeAsync(atRecords, scCommand, scConnection, stTransaction)
      End Using

    Finally
      'Remove tempt table
      DropSourceTempTable(scConnection, stTransaction)
    End Try

    'Clear dirty flags
    For Each mRecord As DbSample In atRecords
      mRecord.m_blnIsNew = False
      mRecord.m_blnIsDirty = False
    Next

    Return cChanges
  End Function

  ''' <summary>
  ''' Builds a one-column table of keys, bulk copies it to #Source, then removes the matching rows
  ''' with a joined DELETE. The Return inside the Try still runs the Finally, so the temp table is
  ''' dropped before the count reaches the caller.
  ''' </summary>
  Private Shared Function BulkDelete(ByVal atRecords() As DbSample, ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As Integer
    'Setup temp table for upload
    CreateDeleteSourceTempTable(scConnection, stTransaction)

    Try

      'Upload records to temp table
      Using dtSource As DataTable = CreateBulkDeleteTable()
        For Each mRecord As DbSample In atRecords
          Dim mRow = dtSource.NewRow
          mRecord.SetRowDelete(mRow)
          dtSource.Rows.Add(mRow)
        Next

        ' Columns are mapped by name, so the DataTable column names must equal the #Source column
        ' names exactly.
        Using bcCopy As SqlBulkCopy = New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)
          bcCopy.DestinationTableName = "#Source"
          For Each dcColumn As DataColumn In dtSource.Columns
            bcCopy.ColumnMappings.Add(New SqlBulkCopyColumnMapping(dcColumn.ColumnName, dcColumn.ColumnName))
          Next
          bcCopy.WriteToServer(dtSource)
        End Using
      End Using

      'Process Source
      Using scCommand As SqlCommand = CreateBulkDelete(scConnection, stTransaction)
        Return scCommand.ExecuteNonQuery()
      End Using

    Finally
      'Remove tempt table
      DropSourceTempTable(scConnection, stTransaction)
    End Try
  End Function

  ''' <summary>
  ''' Follows the same steps as BulkDelete, with the create and the delete awaited.
  ''' </summary>
  Private Shared Async Function BulkDeleteAsync(ByVal atRecords() As DbSample, ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As Task(Of Integer)
    'Setup temp table for upload
    Await CreateDeleteSourceTempTableAsync(scConnection, stTransaction)

    Try

      'Upload records to temp table
      Using dtSource As DataTable = CreateBulkDeleteTable()
        For Each mRecord As DbSample In atRecords
          Dim mRow = dtSource.NewRow
          mRecord.SetRowDelete(mRow)
          dtSource.Rows.Add(mRow)
        Next

        Using bcCopy As SqlBulkCopy = New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)
          bcCopy.DestinationTableName = "#Source"
          For Each dcColumn As DataColumn In dtSource.Columns
            bcCopy.ColumnMappings.Add(New SqlBulkCopyColumnMapping(dcColumn.ColumnName, dcColumn.ColumnName))
          Next
          bcCopy.WriteToServer(dtSource)
        End Using
      End Using

      'Process Source
      Using scCommand As SqlCommand = CreateBulkDelete(scConnection, stTransaction)
        Return Await scCommand.ExecuteNonQueryAsync()
      End Using

    Finally
      'Remove tempt table
      DropSourceTempTable(scConnection, stTransaction)
    End Try
  End Function

#End Region

#Region " Process Merge "

  Private Shared Function ProcessMerge(ByVal atRecords() As DbSample, ByVal scMerge As SqlCommand, ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As Changes
    Dim intInserted As Integer
    Dim intUpdated As Integer
    Dim intDeleted As Integer

    'Get changes
    Using dr As SqlDataReader = scMerge.ExecuteReader()
      Try
        While dr.Read
          ' MERGE $action values come back in upper case, and ToLower lets them match the
          ' lower-case labels. Any other text is ignored.
          Select Case CStr(dr(0)).ToLower
            Case "insert"
              intInserted += 1
            Case "update"
              intUpdated += 1
            Case "delete"
              intDeleted += 1
          End Select
        End While
      Finally
        dr.Close()
      End Try
    End Using

    Return New Changes(intInserted, intUpdated, intDeleted)
  End Function

  ''' <summary>
  ''' Tallies the output rows exactly as ProcessMerge does, reading them asynchronously.
  ''' </summary>
  Private Shared Async Function ProcessMergeAsync(ByVal atRecords() As DbSample, ByVal scMerge As SqlCommand, ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As Task(Of Changes)
    Dim intInserted As Integer
    Dim intUpdated As Integer
    Dim intDeleted As Integer

    'Get changes
    Using dr As SqlDataReader = Await scMerge.ExecuteReaderAsync()
      Try
        While Await dr.ReadAsync
          Select Case CStr(dr(0)).ToLower
            Case "insert"
              intInserted += 1
            Case "update"
              intUpdated += 1
            Case "delete"
              intDeleted += 1
          End Select
        End While
      Finally
        dr.Close()
      End Try
    End Using

    Return New Changes(intInserted, intUpdated, intDeleted)
  End Function

#End Region

#Region " Upload Records "

  ''' <summary>
  ''' The DataTable has six columns and #Source has seven. Because mappings are by name,
  ''' __RecordIndex__ is left out and filled by its IDENTITY(0, 1) counter, which numbers the rows
  ''' from 0 as they are inserted.
  ''' </summary>
  Private Shared Sub UploadMergeRecordsToTemp(ByVal atRecords() As DbSample, ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction)
    Using dtSource As DataTable = CreateBulkMergeTable()

      'Add records
      For Each mRecord As DbSample In atRecords
        Dim mRow = dtSource.NewRow
        mRecord.SetRowMerge(mRow)
        dtSource.Rows.Add(mRow)
      Next

      'Upload records
      Using bcCopy As SqlBulkCopy = New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)
        bcCopy.DestinationTableName = "#Source"
        For Each dcColumn As DataColumn In dtSource.Columns
          bcCopy.ColumnMappings.Add(New SqlBulkCopyColumnMapping(dcColumn.ColumnName, dcColumn.ColumnName))
        Next
        bcCopy.WriteToServer(dtSource)
      End Using
    End Using

  End Sub

#End Region

#Region " Temp Source Table "

  ''' <summary>
  ''' The # prefix makes #Source local to the session, so every later step must use the same
  ''' connection, and the same transaction when one is given. Creating it a second time on that
  ''' session before the drop fails because the name is already taken.
  ''' </summary>
  Protected Shared Sub CreateMergeSourceTempTable(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction)
    Const cstrSql As String = "CREATE TABLE [#Source] ([SampleGuid] UNIQUEIDENTIFIER, [SampleCode] VARCHAR(MAX), [SampleDate] DATETIME, [SampleDescription] NVARCHAR(MAX), [SampleStateID] UNIQUEIDENTIFIER, [SampleCreated] DATETIME, [__RecordIndex__] BIGINT IDENTITY(0, 1))"
    Using scCommand As SqlCommand = SqlCommandFactory.Create(cstrSql, scConnection, stTransaction)
      scCommand.ExecuteNonQuery()
    End Using
  End Sub

  ''' <summary>
  ''' Holds only the key column, which is all the joined DELETE needs.
  ''' </summary>
  Protected Shared Sub CreateDeleteSourceTempTable(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction)
    Const cstrSql As String = "CREATE TABLE [#Source] ([SampleGuid] UNIQUEIDENTIFIER)"
    Using scCommand As SqlCommand = SqlCommandFactory.Create(cstrSql, scConnection, stTransaction)
      scCommand.ExecuteNonQuery()
    End Using
  End Sub

  ''' <summary>
  ''' Dropping the table lets a later bulk call on the same open connection create #Source again.
  ''' </summary>
  Protected Shared Sub DropSourceTempTable(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction)
    Const cstrSql As String = "DROP TABLE [#Source]"
    Using scCommand As SqlCommand = SqlCommandFactory.Create(cstrSql, scConnection, stTransaction)
      scCommand.ExecuteNonQuery()
    End Using
  End Sub

  Protected Shared Async Function CreateMergeSourceTempTableAsync(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As Task
    Const cstrSql As String = "CREATE TABLE [#Source] ([SampleGuid] UNIQUEIDENTIFIER, [SampleCode] VARCHAR(MAX), [SampleDate] DATETIME, [SampleDescription] NVARCHAR(MAX), [SampleStateID] UNIQUEIDENTIFIER, [SampleCreated] DATETIME, [__RecordIndex__] BIGINT IDENTITY(0, 1))"
    Using scCommand As SqlCommand = SqlCommandFactory.Create(cstrSql, scConnection, stTransaction)
      Await scCommand.ExecuteNonQueryAsync()
    End Using
  End Function

  Protected Shared Async Function CreateDeleteSourceTempTableAsync(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As Task
    Const cstrSql As String = "CREATE TABLE [#Source] ([SampleGuid] UNIQUEIDENTIFIER)"
    Using scCommand As SqlCommand = SqlCommandFactory.Create(cstrSql, scConnection, stTransaction)
      Await scCommand.ExecuteNonQueryAsync()
    End Using
  End Function

  Protected Shared Async Function DropSourceTempTableAsync(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As Task
    Const cstrSql As String = "DROP TABLE [#Source]"
    Using scCommand As SqlCommand = SqlCommandFactory.Create(cstrSql, scConnection, stTransaction)
      Await scCommand.ExecuteNonQueryAsync()
    End Using
  End Function

#End Region

#Region " Source Tables "

  ''' <summary>
  ''' Column names and types must line up with the #Source definition for the name-based bulk copy.
  ''' The DataTable's own name is not used as a destination.
  ''' </summary>
  Private Shared Function CreateBulkMergeTable() As DataTable
    Dim dtTable As New DataTable("Sample")
    dtTable.Columns.Add("SampleGuid", GetType(System.Guid))
    dtTable.Columns.Add("SampleCode", GetType(String))
    dtTable.Columns.Add("SampleDate", GetType(Date))
    dtTable.Columns.Add("SampleDescription", GetType(String))
    dtTable.Columns.Add("SampleStateID", GetType(System.Guid))
    dtTable.Columns.Add("SampleCreated", GetType(Date))
    Return dtTable
  End Function

  Private Shared Function CreateBulkDeleteTable() As DataTable
    Dim dtTable As New DataTable("Sample")
    dtTable.Columns.Add("SampleGuid", GetType(System.Guid))
    Return dtTable
  End Function

#End Region

#Region " Load "

  ''' <summary>
  ''' Reads only the first row; any further rows are ignored, and the result is Nothing when there
  ''' are none.
  ''' </summary>
  Protected Shared Function LoadFromCommand(ByVal scCommand As SqlCommand) As DbSample
    Using dr As SqlDataReader = scCommand.ExecuteReader
      Try
        If dr.Read Then
          Return New DbSample(dr)
        Else
          Return Nothing
        End If
      Finally
        dr.Close()
      End Try
    End Using
  End Function

  ''' <summary>
  ''' Behaves like LoadFromCommand, keeping the result in a local so one Return follows the reader's
  ''' disposal.
  ''' </summary>
  Protected Shared Async Function LoadFromCommandAsync(ByVal scCommand As SqlCommand) As Task(Of DbSample)
    Dim dbRecord As DbSample = Nothing

    Using dr As SqlDataReader = Await scCommand.ExecuteReaderAsync
      Try
        If Await dr.ReadAsync() Then
          dbRecord = New DbSample(dr)
        End If
      Finally
        dr.Close()
      End Try
    End Using

    Return dbRecord
  End Function

  ''' <summary>
  ''' Every row becomes a record, and an empty result gives an empty list rather than Nothing.
  ''' </summary>
  Protected Shared Function LoadFromCommandList(ByVal scCommand As SqlCommand) As List(Of DbSample)
    Dim lstRecords As New List(Of DbSample)

    Using dr As SqlDataReader = scCommand.ExecuteReader
      Try
        While dr.Read
          lstRecords.Add(New DbSample(dr))
        End While
      Finally
        dr.Close()
      End Try
    End Using

    Return lstRecords
  End Function

  Protected Shared Async Function LoadFromCommandListAsync(ByVal scCommand As SqlCommand) As Task(Of List(Of DbSample))
    Dim lstRecords As New List(Of DbSample)

    Using dr As SqlDataReader = Await scCommand.ExecuteReaderAsync
      Try
        While Await dr.ReadAsync()
          lstRecords.Add(New DbSample(dr))
        End While
      Finally
        dr.Close()
      End Try
    End Using

    Return lstRecords
  End Function

#End Region

#Region " Create Param "

  ''' <summary>
  ''' Sets the value at construction so the parameter can go straight into the array passed to
  ''' CreateSelect.
  ''' </summary>
  Protected Shared Function CreateParam(ByVal strName As String, ByVal sdtType As SqlDbType, ByVal objValue As Object) As SqlParameter
    Return New SqlParameter(strName, sdtType) With {.Value = objValue}
  End Function

#End Region

#Region " Create Select "

  ''' <summary>
  ''' Each where clause is wrapped in parentheses and joined with AND on new lines, so {"A = 1", "B
  ''' = 2"} becomes WHERE (A = 1) AND (B = 2). Sort terms are joined with commas. The strings are
  ''' inserted into the SQL text as they are, so values belong in aspParams with only their
  ''' placeholders in astrWhere, as LoadByID does.
  ''' </summary>
  Protected Shared Function CreateSelect(ByVal astrWhere() As String, ByVal aspParams() As SqlParameter, ByVal astrSort() As String, ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As SqlCommand
    'Begin SQL statement
    Dim strSql As String = "SELECT [SampleGuid], [SampleCode], [SampleDate], [SampleDescription], [SampleStateID], [SampleCreated]" & _
    vbCrLf & "FROM [Sample]"

    'Add where
    If astrWhere IsNot Nothing AndAlso astrWhere.Length > 0 Then
      strSql += vbCrLf & "WHERE (" & String.Join(")" & vbCrLf & "AND (", astrWhere) & ")"
    End If

    'Add sort
    If astrSort IsNot Nothing AndAlso astrSort.Length > 0 Then
      strSql += vbCrLf & "ORDER BY " & String.Join(", ", astrSort)
    End If

    'Create command
    Dim scCommand As SqlCommand = SqlCommandFactory.Create(strSql, scConnection, stTransaction)

    'Add params
    If aspParams IsNot Nothing AndAlso aspParams.Length > 0 Then
      ' A SqlParameter can belong to only one parameter collection at a time, so the parameters in
      ' the array must not already be attached to another command.
      scCommand.Parameters.AddRange(aspParams)
    End If

    'Return command
    Return scCommand
  End Function

#End Region

#Region " Create Insert/Update/Delete "

  ''' <summary>
  ''' Parameters are added in column order, giving the indices 0 to 5 that SetParamsInsert fills.
  ''' </summary>
  Private Shared Function CreateInsert(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As SqlCommand
    Dim scCommand As SqlCommand = SqlCommandFactory.Create("INSERT INTO [Sample] ([SampleGuid], [SampleCode], [SampleDate], [SampleDescription], [SampleStateID], [SampleCreated])" & vbCrLf & _
    "VALUES (@SampleGuid, @SampleCode, @SampleDate, @SampleDescription, @SampleStateID, @SampleCreated)", scConnection, stTransaction)
    scCommand.Parameters.Add("@SampleGuid", SqlDbType.UniqueIdentifier)
    scCommand.Parameters.Add("@SampleCode", SqlDbType.NVarChar)
    scCommand.Parameters.Add("@SampleDate", SqlDbType.DateTime)
    scCommand.Parameters.Add("@SampleDescription", SqlDbType.NVarChar)
    scCommand.Parameters.Add("@SampleStateID", SqlDbType.UniqueIdentifier)
    scCommand.Parameters.Add("@SampleCreated", SqlDbType.DateTime)
    Return scCommand
  End Function

  Private Shared Function CreateUpdate(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As SqlCommand
    Dim scCommand As SqlCommand = SqlCommandFactory.Create("UPDATE [Sample]" & vbCrLf & _
    "SET [SampleCode] = @SampleCode, [SampleDate] = @SampleDate, [SampleDescription] = @SampleDescription, [SampleStateID] = @SampleStateID, [SampleCreated] = @SampleCreated" & vbCrLf & _
    "WHERE [SampleGuid] = @SampleGuid", scConnection, stTransaction)
    scCommand.Parameters.Add("@SampleGuid", SqlDbType.UniqueIdentifier)
    scCommand.Parameters.Add("@SampleCode", SqlDbType.NVarChar)
    scCommand.Parameters.Add("@SampleDate", SqlDbType.DateTime)
    scCommand.Parameters.Add("@SampleDescription", SqlDbType.NVarChar)
    scCommand.Parameters.Add("@SampleStateID", SqlDbType.UniqueIdentifier)
    scCommand.Parameters.Add("@SampleCreated", SqlDbType.DateTime)
    Return scCommand
  End Function

  Private Shared Function CreateDelete(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As SqlCommand
    Dim scCommand As SqlCommand = SqlCommandFactory.Create("DELETE FROM [Sample]" & vbCrLf & _
    "WHERE [SampleGuid] = @SampleGuid", scConnection, stTransaction)
    scCommand.Parameters.Add("@SampleGuid", SqlDbType.UniqueIdentifier)
    Return scCommand
  End Function

#End Region

#Region " Create Bulk Merge "

  ''' <summary>
  ''' Builds one batch: it declares a table variable, merges #Source into [Sample] on SampleGuid
  ''' with the clauses the flags select, captures each action into the table variable, then selects
  ''' it for ProcessMerge to read. With all three flags on, source rows without a target are
  ''' inserted, target rows without a source row are deleted, and matched rows are updated only when
  ''' a column differs.
  ''' </summary>
  Private Shared Function CreateBulkMerge(ByVal blnInsert As Boolean, ByVal blnUpdate As Boolean, ByVal blnDelete As Boolean, ByVal astrPartitionFields() As String, ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As SqlCommand
    'Begin Sql
    'Declare a variable to hold the output of the merge
    'Start merge
    Dim strSql As String = "DECLARE @Output TABLE([__Action__] NVARCHAR(10), [__RecordIndex__] BIGINT);" & vbCrLf & _
    "MERGE INTO [Sample] AS d" & vbCrLf & _
    "USING [#Source] AS s" & vbCrLf & _
    "ON (d.[SampleGuid] = s.[SampleGuid])" & vbCrLf

    'Add where for partitioning
    'When set the "NOT MATCHED BY SOURCE" clause will only delete records in the matching partitions.
    If astrPartitionFields IsNot Nothing AndAlso astrPartitionFields.Length > 0 Then
      ' Each partition field adds an equality between target and source; for example,
      ' {"SampleStateID"} appends AND (d.[SampleStateID] = s.[SampleStateID]).
      strSql += "AND (" & String.Join(") AND (", (From strField As String In astrPartitionFields Select "d." & "[" & strField & "] = s.[" & strField & "]").ToArray) & ")" & vbCrLf
    End If

    'Add Insert
    If blnInsert Then
      strSql += "WHEN NOT MATCHED BY TARGET" & vbCrLf
      strSql += "    THEN INSERT ([SampleGuid], [SampleCode], [SampleDate], [SampleDescription], [SampleStateID], [SampleCreated])" & vbCrLf
      strSql += "    VALUES (s.[SampleGuid], s.[SampleCode], s.[SampleDate], s.[SampleDescription], s.[SampleStateID], s.[SampleCreated])" & vbCrLf
    End If

    'Add Delete
    If blnDelete Then
      'Add where for partitioning
      'When set the "NOT MATCHED BY SOURCE" clause will only delete records in the matching partitions.
      If astrPartitionFields IsNot Nothing AndAlso astrPartitionFields.Length > 0 Then
        ' This form compares target columns with @-named parameters, one per partition field, and
        ' those parameters must be on the command before it runs; this method adds none.
        strSql += "WHEN NOT MATCHED BY SOURCE AND (" & String.Join(") AND (", (From strField As String In astrPartitionFields Select "d." & "[" & strField & "] = @" & strField).ToArray) & ")" & vbCrLf
      Else
        strSql += "WHEN NOT MATCHED BY SOURCE" & vbCrLf
      End If
      strSql += "    THEN DELETE" & vbCrLf
    End If

    If blnUpdate Then
      'Add Update
      strSql += "WHEN MATCHED AND ((NOT ((d.[SampleCode] IS NOT NULL AND s.[SampleCode] IS NOT NULL AND d.[SampleCode] COLLATE DATABASE_DEFAULT = s.[SampleCode] COLLATE DATABASE_DEFAULT) OR (d.[SampleCode] IS NULL AND s.[SampleCode] IS NULL))) OR (NOT ((d.[SampleDate] IS NOT NULL AND s.[SampleDate] IS NOT NULL AND d.[SampleDate] = s.[SampleDate]) OR (d.[SampleDate] IS NULL AND s.[SampleDate] IS NULL))) OR (NOT ((d.[SampleDescription] IS NOT NULL AND s.[SampleDescription] IS NOT NULL AND d.[SampleDescription] COLLATE DATABASE_DEFAULT = s.[SampleDescription] COLLATE DATABASE_DEFAULT) OR (d.[SampleDescription] IS NULL AND s.[SampleDescription] IS NULL))) OR (NOT ((d.[SampleStateID] IS NOT NULL AND s.[SampleStateID] IS NOT NULL AND d.[SampleStateID] = s.[SampleStateID]) OR (d.[SampleStateID] IS NULL AND s.[SampleStateID] IS NULL))) OR (NOT ((d.[SampleCreated] IS NOT NULL AND s.[SampleCreated] IS NOT NULL AND d.[SampleCreated] = s.[SampleCreated]) OR (d.[SampleCreated] IS NULL AND s.[SampleCreated] IS NULL))))" & vbCrLf
      strSql += "    THEN UPDATE SET d.[SampleCode] = s.[SampleCode], d.[SampleDate] = s.[SampleDate], d.[SampleDescription] = s.[SampleDescription], d.[SampleStateID] = s.[SampleStateID], d.[SampleCreated] = s.[SampleCreated]" & vbCrLf
    End If

    'End merge
    strSql += "OUTPUT $action, s.[__RecordIndex__] INTO @Output;" & vbCrLf

    'Return all data from the temp table
    strSql += "SELECT * FROM @Output"

    'Create command
    Return SqlCommandFactory.Create(strSql, scConnection, stTransaction)
  End Function

#End Region


#Region " Create Bulk Delete "

  ''' <summary>
  ''' Deletes every [Sample] row whose key appears in #Source. A key listed twice still removes its
  ''' row only once, and ExecuteNonQuery reports the number of rows removed.
  ''' </summary>
  Private Shared Function CreateBulkDelete(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As SqlCommand
    Const cstrSql As String = "DELETE d" & vbCrLf & _
    "FROM [Sample] d" & vbCrLf & _
    "INNER JOIN [#Source] s ON d.[SampleGuid] = s.[SampleGuid]"

    'Create command
    Return SqlCommandFactory.Create(cstrSql, scConnection, stTransaction)
  End Function

#End Region

#Region " Ordinals "

  ''' <summary>
  ''' Holds the column positions in the SELECT built by CreateSelect, which the reader constructor
  ''' uses. The private constructor prevents instances.
  ''' </summary>
  Protected NotInheritable Class Ordinals
    Public Const SampleGuid As Integer = 0
    Public Const SampleCode As Integer = 1
    Public Const SampleDate As Integer = 2
    Public Const SampleDescription As Integer = 3
    Public Const SampleStateID As Integer = 4
    Public Const SampleCreated As Integer = 5

    Private Sub New()
    End Sub
  End Class

#End Region

#Region " Changes "

  ''' <summary>
  ''' Total is computed once in the constructor, so assigning Inserted, Updated or Deleted
  ''' afterwards leaves it unchanged. A default Changes has all four fields at zero.
  ''' </summary>
  Public Structure Changes
    Public Total As Integer
    Public Inserted As Integer
    Public Updated As Integer
    Public Deleted As Integer

    Public Sub New(ByVal intInserted As Integer, ByVal intUpdated As Integer, ByVal intDeleted As Integer)
      Total = intInserted + intUpdated + intDeleted
      Me.Inserted = intInserted
      Me.Updated = intUpdated
      Me.Deleted = intDeleted
    End Sub
  End Structure

#End Region

End Class
