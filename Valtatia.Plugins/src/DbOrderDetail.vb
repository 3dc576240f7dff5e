' Maps rows of the OrderDetail table to change-tracking objects and writes them back, either one
' record at a time or in bulk. Single loads build a SELECT through CreateSelect and fill each
' object through the reader constructor. Save and Delete choose INSERT, UPDATE or DELETE from the
' m_blnIsNew and m_blnIsDirty flags, which the property setters and the persistence methods share.
' Bulk save, sync and delete follow one fixed order: create a #Source temp table on the
' connection, bulk-copy the records into it, run one set-based MERGE or DELETE against
' OrderDetail, then drop #Source in a Finally block. Column positions 0 to 7 are repeated in
' Ordinals, the parameter lists, the DataRow fillers and the SQL text, so they must change
' together, and each synchronous operation has an Async twin with the same steps.
Option Compare Text

Imports System.ComponentModel
Imports System.Data.SqlClient
Imports System.Text

Public Class DbOrderDetail
  Implements INotifyPropertyChanged

#Region " Database fields "
  ''' <summary>
  ''' Raised only through RaisePropertyChanged, and only by a setter whose new value differs from
  ''' the stored one.
  ''' </summary>
  Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

  ''' <summary>
  ''' Primary key of the row. The public constructor gives it a fresh Guid, and the reader
  ''' constructor takes it from column 0. It is also the only value that SetParamsDelete and
  ''' SetRowDelete send.
  ''' </summary>
  Dim m_gOrderDetailID As Guid
  Dim m_gOrderID As Guid
  Dim m_strProductCode As String
  Dim m_intOrderLineNumber As Integer
  Dim m_decOrderedQty As Decimal
  Dim m_decPickedQty As Decimal
  Dim m_gStatusID As Guid
  ''' <summary>
  ''' Nullable grade. Nothing stands for a database NULL in every direction: the reader constructor,
  ''' the parameter setters and SetRowMerge.
  ''' </summary>
  Dim m_decOrderDetailGrade As Decimal?
#End Region

#Region " Run-time data "
  ''' <summary>
  ''' True from the public constructor until an insert or bulk merge succeeds. Records built from a
  ''' reader start as False. It makes Save insert rather than update, and it makes Delete do
  ''' nothing.
  ''' </summary>
  Private m_blnIsNew As Boolean
  ''' <summary>
  ''' Set by every setter except OrderDetailID's when the value changes, and cleared after a
  ''' successful save or merge. The bulk Save uses it together with m_blnIsNew to choose which
  ''' records to upload.
  ''' </summary>
  Private m_blnIsDirty As Boolean
#End Region

#Region " Properties "
  Public Property OrderDetailID() As Guid
    Get
      Return m_gOrderDetailID
    End Get

    Set (ByVal value As Guid)
      ' Object.Equals boxes both Guids and compares them by value, so assigning the current key
      ' again raises no event. This setter raises PropertyChanged but leaves m_blnIsDirty
      ' unchanged.
      If Not Object.Equals(m_gOrderDetailID, value) Then
          m_gOrderDetailID = value
          RaisePropertyChanged("OrderDetailID")
      End If
    End Set
  End Property

  Public Property OrderID() As Guid
    Get
      Return m_gOrderID
    End Get

    Set (ByVal value As Guid)
      If Not Object.Equals(m_gOrderID, value) Then
          m_gOrderID = value
          m_blnIsDirty = True
          RaisePropertyChanged("OrderID")
      End If
    End Set
  End Property

  Public Property ProductCode() As String
    Get
      Return m_strProductCode
    End Get

    Set (ByVal value As String)
      ' Object.Equals here uses String.Equals, which is ordinal and case-sensitive whatever Option
      ' Compare Text says. So changing "abc" to "ABC" counts as a change, and so does changing
      ' Nothing to "".
      If Not Object.Equals(m_strProductCode, value) Then
          m_strProductCode = value
          m_blnIsDirty = True
          RaisePropertyChanged("ProductCode")
      End If
    End Set
  End Property

  Public Property OrderLineNumber() As Integer
    Get
      Return m_intOrderLineNumber
    End Get

    Set (ByVal value As Integer)
      ' Comparing boxed Integers by value means setting 3 over 3 neither dirties the record nor
      ' raises the event.
      If Not Object.Equals(m_intOrderLineNumber, value) Then
          m_intOrderLineNumber = value
          m_blnIsDirty = True
          RaisePropertyChanged("OrderLineNumber")
      End If
    End Set
  End Property

  Public Property OrderedQty() As Decimal
    Get
      Return m_decOrderedQty
    End Get

    Set (ByVal value As Decimal)
      ' Decimal equality ignores scale, so replacing 5.0 with 5.00 is not a change and the record
      ' stays clean.
      If Not Object.Equals(m_decOrderedQty, value) Then
          m_decOrderedQty = value
          m_blnIsDirty = True
          RaisePropertyChanged("OrderedQty")
      End If
    End Set
  End Property

  Public Property PickedQty() As Decimal
    Get
      Return m_decPickedQty
    End Get

    Set (ByVal value As Decimal)
      ' Uses the same value comparison as OrderedQty. Only a numerically different quantity marks
      ' the record dirty.
      If Not Object.Equals(m_decPickedQty, value) Then
          m_decPickedQty = value
          m_blnIsDirty = True
          RaisePropertyChanged("PickedQty")
      End If
    End Set
  End Property

  Public Property StatusID() As Guid
    Get
      Return m_gStatusID
    End Get

    Set (ByVal value As Guid)
      If Not Object.Equals(m_gStatusID, value) Then
          m_gStatusID = value
          m_blnIsDirty = True
          RaisePropertyChanged("StatusID")
      End If
    End Set
  End Property

  Public Property OrderDetailGrade() As Decimal?
    Get
      Return m_decOrderDetailGrade
    End Get

    Set (ByVal value As Decimal?)
      ' A Decimal? with no value boxes to Nothing, so Nothing against Nothing is equal. Nothing
      ' against 0 differs and marks the record dirty.
      If Not Object.Equals(m_decOrderDetailGrade, value) Then
          m_decOrderDetailGrade = value
          m_blnIsDirty = True
          RaisePropertyChanged("OrderDetailGrade")
      End If
    End Set
  End Property
#End Region

  ''' <summary>
  ''' Starts a record that has never been stored: it gets a new key and m_blnIsNew is True. The
  ''' other fields keep their defaults, so ProductCode is Nothing, the numbers are 0 and the Guids
  ''' are Guid.Empty.
  ''' </summary>
  Sub New()
    m_gOrderDetailID = Guid.NewGuid
    m_blnIsNew = True
  End Sub

  ''' <summary>
  ''' Reads one row in the column order defined by Ordinals, which is the order CreateSelect writes.
  ''' Only the grade is checked for DBNull, so the other columns are expected to hold values. Both
  ''' flags stay False, so a loaded record is neither new nor dirty.
  ''' </summary>
  Protected Sub New(ByVal drReader As SqlDataReader)
    m_gOrderDetailID = drReader.Item(Ordinals.OrderDetailID)
    m_gOrderID = drReader.Item(Ordinals.OrderID)
    m_strProductCode = drReader.Item(Ordinals.ProductCode)
    m_intOrderLineNumber = drReader.Item(Ordinals.OrderLineNumber)
    m_decOrderedQty = drReader.Item(Ordinals.OrderedQty)
    m_decPickedQty = drReader.Item(Ordinals.PickedQty)
    m_gStatusID = drReader.Item(Ordinals.StatusID)
    ' New Decimal? is a nullable with no value. That keeps a NULL grade distinct from a grade of
    ' 0.
    m_decOrderDetailGrade = If(drReader.IsDBNull(Ordinals.OrderDetailGrade), New Decimal?, CDec(drReader.Item(Ordinals.OrderDetailGrade)))
  End Sub

  Protected Sub RaisePropertyChanged(ByVal strPropertyName As String)
    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(strPropertyName))
  End Sub


#Region " Data Access "

  Protected Sub SetParamsInsert(ByVal scCommand As SqlCommand)
    scCommand.Parameters(0).Value = m_gOrderDetailID
    scCommand.Parameters(1).Value = m_gOrderID
    scCommand.Parameters(2).Value = m_strProductCode
    scCommand.Parameters(3).Value = m_intOrderLineNumber
    scCommand.Parameters(4).Value = m_decOrderedQty
    scCommand.Parameters(5).Value = m_decPickedQty
    scCommand.Parameters(6).Value = m_gStatusID
    ' Both branches widen to Object. A missing grade is sent as DBNull.Value so that the column is
    ' written as NULL.
    scCommand.Parameters(7).Value = If(m_decOrderDetailGrade Is Nothing, DBNull.Value, m_decOrderDetailGrade.GetValueOrDefault)
  End Sub

  Protected Sub SetParamsUpdate(ByVal scCommand As SqlCommand)
    scCommand.Parameters(0).Value = m_gOrderDetailID
    scCommand.Parameters(1).Value = m_gOrderID
    scCommand.Parameters(2).Value = m_strProductCode
    scCommand.Parameters(3).Value = m_intOrderLineNumber
    scCommand.Parameters(4).Value = m_decOrderedQty
    scCommand.Parameters(5).Value = m_decPickedQty
    scCommand.Parameters(6).Value = m_gStatusID
    scCommand.Parameters(7).Value = If(m_decOrderDetailGrade Is Nothing, DBNull.Value, m_decOrderDetailGrade.GetValueOrDefault)
  End Sub

  Protected Sub SetParamsDelete(ByVal scCommand As SqlCommand)
    scCommand.Parameters(0).Value = m_gOrderDetailID
  End Sub

  ''' <summary>
  ''' Writes into a row from CreateBulkMergeTable. Index i here is column i of that table, and
  ''' SqlBulkCopy then maps the columns by name onto #Source.
  ''' </summary>
  Protected Sub SetRowMerge(ByVal drRow As DataRow)
    drRow(0) = m_gOrderDetailID
    drRow(1) = m_gOrderID
    drRow(2) = m_strProductCode
    drRow(3) = m_intOrderLineNumber
    drRow(4) = m_decOrderedQty
    drRow(5) = m_decPickedQty
    drRow(6) = m_gStatusID
    ' A missing grade becomes DBNull.Value. The DataTable column allows nulls by default, so the
    ' row is accepted and reaches #Source as NULL.
    drRow(7) = If(m_decOrderDetailGrade Is Nothing, DBNull.Value, m_decOrderDetailGrade.GetValueOrDefault)
  End Sub

  Protected Sub SetRowDelete(ByVal drRow As DataRow)
    drRow(0) = m_gOrderDetailID
  End Sub

  ''' <summary>
  ''' Runs an unfiltered, unsorted SELECT, so rows come back in whatever order the server returns
  ''' them. The Using disposes the command after the reader has been drained.
  ''' </summary>
  Public Shared Function LoadAll(ByVal scConnection As SqlConnection _
                                 , Optional ByVal stTransaction As SqlTransaction = Nothing _
                                 ) As List(Of DbOrderDetail)
    Using scCommand As SqlCommand = CreateSelect(Nothing, Nothing, Nothing, scConnection, stTransaction)
      Return LoadFromCommandList(scCommand)
    End Using
  End Function

  ''' <summary>
  ''' Filters on the key with a typed parameter. It returns Nothing when no row matches, and
  ''' LoadFromCommand reads only the first row.
  ''' </summary>
  Public Shared Function LoadByID(ByVal gOrderDetailID As Guid _
                                  , ByVal scConnection As SqlConnection _
                                  , Optional ByVal stTransaction As SqlTransaction = Nothing _
                                  ) As DbOrderDetail
    Using scCommand As SqlCommand = CreateSelect(
                             New String() {"[OrderDetailID] = @OrderDetailID"} _
                             , New SqlParameter() {
                               CreateParam("@OrderDetailID", SqlDbType.UniqueIdentifier, gOrderDetailID)
                             } _
                             , Nothing _
                             , scConnection _
                             , stTransaction
                             )
      Return LoadFromCommand(scCommand)
    End Using
  End Function

  ''' <summary>
  ''' Inserts a new record, updates a dirty one and does nothing for a clean one. The flags are
  ''' cleared only after ExecuteNonQuery returns, so if the command throws they stay set and a
  ''' second call tries the same statement again. The rows-affected count of the UPDATE is not
  ''' checked.
  ''' </summary>
  Public Sub Save(ByVal scConnection As SqlConnection _
                  , Optional ByVal stTransaction As SqlTransaction = Nothing _
                  )
    If m_blnIsNew Then
      Using scCommand As SqlCommand = CreateInsert(scConnection, stTransaction)
        SetParamsInsert(scCommand)
        scCommand.ExecuteNonQuery
        m_blnIsNew = False
        m_blnIsDirty = False
      End Using
    ElseIf m_blnIsDirty Then
      Using scCommand As SqlCommand = CreateUpdate(scConnection, stTransaction)
        SetParamsUpdate(scCommand)
        scCommand.ExecuteNonQuery
        m_blnIsNew = False
        m_blnIsDirty = False
      End Using
    End If
  End Sub

  ''' <summary>
  ''' Runs the DELETE only for records that came from the database or were saved before. Neither
  ''' flag changes afterwards.
  ''' </summary>
  Public Sub Delete(ByVal scConnection As SqlConnection _
                  , Optional ByVal stTransaction As SqlTransaction = Nothing _
                  )
    If Not m_blnIsNew Then
      Using scCommand As SqlCommand = CreateDelete(scConnection, stTransaction)
        SetParamsDelete(scCommand)
        scCommand.ExecuteNonQuery
      End Using
    End If
  End Sub


  ''' <summary>
  ''' Sends only new or dirty records through a merge that may insert or update but never delete.
  ''' Example: 5 records, 2 new and 1 dirty, upload 3 rows and give Inserted 2. The dirty one counts
  ''' as Updated only if one of its columns really differs from the stored row. An empty list still
  ''' creates and drops #Source and returns all zeros.
  ''' </summary>
  Public Shared Function Save(ByVal lstRecords As List(Of DbOrderDetail) _
                              , ByVal scConnection As SqlConnection _
                              , Optional ByVal stTransaction As SqlTransaction = Nothing _
                              ) As Changes
    Dim lstChangedRecords As New LinkedList(Of DbOrderDetail)
    For Each dbRecord As DbOrderDetail In lstRecords
      If dbRecord.m_blnIsNew OrElse dbRecord.m_blnIsDirty Then
        lstChangedRecords.AddLast(dbRecord)
      End If
    Next
    Return BulkMerge( _
      lstChangedRecords.ToArray _
      , True _
      , True _
      , False _
      , scConnection _
      , stTransaction _
      )
  End Function

  ''' <summary>
  ''' Uploads every record whatever its flags, and deletes each OrderDetail row whose key is not in
  ''' the list, because no partition fields restrict the delete. Example: the table holds keys A, B
  ''' and C and the list holds A and D. The result is an insert of D, an update of A if it changed,
  ''' and deletes of B and C. An empty list deletes every row.
  ''' </summary>
  Public Shared Function Sync(ByVal lstRecords As List(Of DbOrderDetail) _
                              , ByVal scConnection As SqlConnection _
                              , Optional ByVal stTransaction As SqlTransaction = Nothing _
                              ) As Changes
    Return BulkMerge( _
      lstRecords.ToArray _
      , True _
      , True _
      , True _
      , scConnection _
      , stTransaction _
      )
  End Function

  ''' <summary>
  ''' Returns how many table rows the join-based DELETE removed. Keys with no matching row add
  ''' nothing to the count, and the record flags are not touched.
  ''' </summary>
  Public Shared Function Delete(ByVal lstRecords As List(Of DbOrderDetail) _
                                , ByVal scConnection As SqlConnection _
                                , Optional ByVal stTransaction As SqlTransaction = Nothing _
                                ) As Integer
    Return BulkDelete( _
      lstRecords.ToArray _
      , scConnection _
      , stTransaction _
      )
  End Function

  ''' <summary>
  ''' Runs the shared bulk pipeline. #Source is created before the Try, so a failed CREATE skips the
  ''' DROP. If the upload or the merge throws, the Finally still drops the table and the flag-reset
  ''' loop never runs, which leaves the records marked as pending.
  ''' </summary>
  Private Shared Function BulkMerge(ByVal atRecords As DbOrderDetail() _
                                    , ByVal blnInsert As Boolean _
                                    , ByVal blnUpdate As Boolean _
                                    , ByVal blnDelete As Boolean _
                                    , ByVal scConnection As SqlConnection _
                                    , ByVal stTransaction As SqlTransaction _
                                    ) As Changes
    Dim mergeResult As Changes
    CreateMergeSourceTempTable( _
                        scConnection _
                        , stTransaction _
                        )
    Try
      UploadMergeRecordsToTemp( _
                        atRecords _
                        , scConnection _
                        , stTransaction _
                        )
      ' Passing Nothing for the partition fields makes the MERGE match on OrderDetailID alone, and
      ' it makes the delete clause apply to the whole table.
      Using scMerge As SqlCommand = CreateBulkMerge(blnInsert, blnUpdate, blnDelete, Nothing, scConnection, stTransaction)
        mergeResult = ProcessMerge(atRecords, scMerge, scConnection, stTransaction)
      End Using
    Finally
      ' #Source lives on the connection's session. Dropping it here is needed because the next
      ' bulk call on the same connection runs CREATE TABLE [#Source] again, which fails if the
      ' table still exists.
      DropSourceTempTable(scConnection, stTransaction)
    End Try
    ' This clears every passed record, including the unchanged ones uploaded by Sync. It happens
    ' only after the merge has completed without an exception.
    For Each dbRecord As DbOrderDetail In atRecords
      dbRecord.m_blnIsNew = False
      dbRecord.m_blnIsDirty = False
    Next
    Return mergeResult
  End Function

  ''' <summary>
  ''' Runs the bulk delete pipeline: a key-only #Source, a bulk copy of the keys, one joined DELETE,
  ''' then the drop in Finally.
  ''' </summary>
  Private Shared Function BulkDelete(ByVal atRecords As DbOrderDetail() _
                                     , ByVal scConnection As SqlConnection _
                                     , ByVal stTransaction As SqlTransaction _
                                     ) As Integer
    Dim drRow As DataRow
    Dim intDeleted As Integer

    CreateDeleteSourceTempTable(scConnection, stTransaction)
    Try
      Using atSource As DataTable = CreateBulkDeleteTable()
        For Each dbRecord As DbOrderDetail In atRecords
          drRow = atSource.NewRow()
          dbRecord.SetRowDelete(drRow)
          atSource.Rows.Add(drRow)
        Next
        ' Passing the caller's transaction keeps the bulk-copied rows in the same transaction as
        ' the temp table and the later DELETE.
        Using scBulkCopy As New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)
          scBulkCopy.DestinationTableName = "#Source"
          For Each dcColumn As DataColumn In atSource.Columns
            ' Columns are mapped by name, so the DataTable column names must match the #Source
            ' column names exactly.
            scBulkCopy.ColumnMappings.Add(New SqlBulkCopyColumnMapping(dcColumn.ColumnName, dcColumn.ColumnName))
          Next
          scBulkCopy.WriteToServer(atSource)
        End Using
      End Using
      Using scDelete As SqlCommand = CreateBulkDelete( _
                                            scConnection _
                                            , stTransaction _
                                            )
        ' ExecuteNonQuery returns the number of OrderDetail rows deleted by the join. That number
        ' is the function's result.
        intDeleted = scDelete.ExecuteNonQuery
      End Using
    Finally
      DropSourceTempTable(scConnection, stTransaction)
    End Try
    Return intDeleted
  End Function

  Private Shared Function ProcessMerge(ByVal atRecords As DbOrderDetail() _
                                       , ByVal scMerge As SqlCommand _
                                       , ByVal scConnection As SqlConnection _
                                       , ByVal stTransaction As SqlTransaction _
                                       ) _
                                       As Changes
    Dim intInserted As Integer
    Dim intUpdated As Integer
    Dim intDeleted As Integer
    Using drMerge As SqlDataReader = scMerge.ExecuteReader
      Try
        While drMerge.Read
          ' Column 0 is [__Action__], filled from $action, which SQL Server reports as INSERT,
          ' UPDATE or DELETE. ToLower and Option Compare Text both make the match
          ' case-insensitive.
          Select Case CStr(drMerge.Item(0)).ToLower
            Case "insert"
              intInserted+=1
            Case "update"
              intUpdated+=1
            Case "delete"
              intDeleted+=1
          End Select
        End While
      Finally
        drMerge.Close
      End Try
    End Using
    Return New Changes(intInserted, intUpdated, intDeleted)
  End Function

  ''' <summary>
  ''' Builds an in-memory table with one row per record, in array order, and bulk-copies it into
  ''' #Source. [__RecordIndex__] has no mapping, so the IDENTITY(0, 1) column fills it on the
  ''' server.
  ''' </summary>
  Private Shared Sub UploadMergeRecordsToTemp(ByVal atRecords As DbOrderDetail() _
                                              , ByVal scConnection As SqlConnection _
                                              , ByVal stTransaction As SqlTransaction _
                                              )
    Dim drRow As DataRow
    ' The DataTable is disposed after the copy. Only the rows on the server remain.
    Using atSource As DataTable = CreateBulkMergeTable()
      For Each dbRecord As DbOrderDetail In atRecords
        drRow = atSource.NewRow()
        dbRecord.SetRowMerge(drRow)
        atSource.Rows.Add(drRow)
      Next
      Using scBulkCopy As New SqlBulkCopy( _
                              scConnection _
                              , SqlBulkCopyOptions.Default _
                              , stTransaction _
                              )
        scBulkCopy.DestinationTableName = "#Source"
        For Each dcColumn As DataColumn In atSource.Columns
          scBulkCopy.ColumnMappings.Add(New SqlBulkCopyColumnMapping(dcColumn.ColumnName, dcColumn.ColumnName))
        Next
        scBulkCopy.WriteToServer(atSource)
      End Using
    End Using
  End Sub

  ''' <summary>
  ''' Creates the session-scoped staging table for the merge. The column types mirror the parameter
  ''' types used for single-record writes. [__RecordIndex__] numbers the staged rows from 0, and the
  ''' MERGE's OUTPUT clause reports that number.
  ''' </summary>
  Protected Shared Sub CreateMergeSourceTempTable(ByVal scConnection As SqlConnection _
                                                  , ByVal stTransaction As SqlTransaction _
                                                  )
    Dim strQuery As String = _
      "CREATE TABLE [#Source] (" & _
      "[OrderDetailID] UNIQUEIDENTIFIER, " & _
      "[OrderID] UNIQUEIDENTIFIER, " & _
      "[ProductCode] NVARCHAR(MAX), " & _
      "[OrderLineNumber] INT, " & _
      "[OrderedQty] DECIMAL(29,9), " & _
      "[PickedQty] DECIMAL(29,9), " & _
      "[StatusID] UNIQUEIDENTIFIER, " & _
      "[OrderDetailGrade] DECIMAL(29,9), " & _
      "[__RecordIndex__] BIGINT IDENTITY(0, 1)" & _
      ")"
    Using scCommand As SqlCommand = SqlCommandFactory.Create(strQuery, scConnection, stTransaction)
      scCommand.ExecuteNonQuery
    End Using
  End Sub

  ''' <summary>
  ''' The staging table for bulk deletes needs only the key, because CreateBulkDelete joins on
  ''' OrderDetailID alone.
  ''' </summary>
  Protected Shared Sub CreateDeleteSourceTempTable(ByVal scConnection As SqlConnection _
                                                   , ByVal stTransaction As SqlTransaction _
                                                   )
    Dim strQuery As String = _
      "CREATE TABLE [#Source] (" & _
      "[OrderDetailID] UNIQUEIDENTIFIER" & _
      ")"
    Using scCommand As SqlCommand = SqlCommandFactory.Create(strQuery, scConnection, stTransaction)
      scCommand.ExecuteNonQuery
    End Using
  End Sub

  ''' <summary>
  ''' Both bulk pipelines call this from their Finally blocks. It assumes a matching CREATE has
  ''' already succeeded on this connection.
  ''' </summary>
  Protected Shared Sub DropSourceTempTable(ByVal scConnection As SqlConnection _
                                           , ByVal stTransaction As SqlTransaction _
                                           )
    Dim strQuery As String = "DROP TABLE [#Source]"
    Using scCommand As SqlCommand = SqlCommandFactory.Create(strQuery, scConnection, stTransaction)
      scCommand.ExecuteNonQuery
    End Using
  End Sub

  ''' <summary>
  ''' Builds the client-side shape of the merge rows. The order of these columns is what the indexes
  ''' in SetRowMerge refer to, and their names are what the bulk-copy mappings use.
  ''' </summary>
  Private Shared Function CreateBulkMergeTable() As DataTable
    Dim dtDataTable As New DataTable("OrderDetail")
    With dtDataTable.Columns
      .Add("OrderDetailID", GetType(Guid))
      .Add("OrderID", GetType(Guid))
      .Add("ProductCode", GetType(String))
      .Add("OrderLineNumber", GetType(Integer))
      .Add("OrderedQty", GetType(Decimal))
      .Add("PickedQty", GetType(Decimal))
      .Add("StatusID", GetType(Guid))
      .Add("OrderDetailGrade", GetType(Decimal))
    End With
    Return dtDataTable
  End Function

  ''' <summary>
  ''' This table has just the key column, to match CreateDeleteSourceTempTable and SetRowDelete.
  ''' </summary>
  Private Shared Function CreateBulkDeleteTable() As DataTable
    Dim dtDataTable As New DataTable("OrderDetail")
    With dtDataTable.Columns
      .Add("OrderDetailID", GetType(Guid))
    End With
    Return dtDataTable
  End Function

  ''' <summary>
  ''' Reads at most one row. It returns Nothing when the command yields no rows and ignores any rows
  ''' after the first.
  ''' </summary>
  Protected Shared Function LoadFromCommand(ByVal scCommand As SqlCommand) As DbOrderDetail
    Dim dbRecord As DbOrderDetail = Nothing
    Using drReader As SqlDataReader = scCommand.ExecuteReader
      Try
        If drReader.Read Then
          dbRecord = New DbOrderDetail(drReader)
        End If
      Finally
        ' The reader is closed explicitly before the Using disposes it, so the connection is free
        ' for the caller's next command.
        drReader.Close
      End Try
    End Using

    Return dbRecord
  End Function

  ''' <summary>
  ''' Builds one object per row in reader order. It returns an empty list, never Nothing, when no
  ''' rows come back.
  ''' </summary>
  Protected Shared Function LoadFromCommandList(ByVal scCommand As SqlCommand) As List(Of DbOrderDetail)
    Dim lstResults As New List(Of DbOrderDetail)
    Using drReader As SqlDataReader = scCommand.ExecuteReader
      Try
        While drReader.Read
          lstResults.Add(New DbOrderDetail(drReader))
        End While
      Finally
        drReader.Close
      End Try
    End Using
    Return lstResults
  End Function

  ''' <summary>
  ''' Creates a typed parameter with its value already set. LoadByID and LoadByIDAsync use it for
  ''' the key filter.
  ''' </summary>
  Protected Shared Function CreateParam(ByVal strName As String _
                                        , ByVal sdtType As SqlDbType _
                                        , ByVal objValue As Object _
                                        ) As SqlParameter
    Return New SqlParameter(strName, sdtType) With {.Value = objValue}
  End Function


  ''' <summary>
  ''' Composes a SELECT over the eight columns in Ordinals order. Each WHERE fragment is wrapped in
  ''' parentheses and joined with AND. For example {"A = 1", "B = 2"} becomes WHERE (A = 1) AND (B =
  ''' 2), and the sort fragments are joined with commas. The fragments are inserted verbatim, so
  ''' values belong in aspParams. The caller owns the returned command and disposes it.
  ''' </summary>
  Protected Shared Function CreateSelect(ByVal astrWhere As String() _
                                         , ByVal aspParams As SqlParameter() _
                                         , ByVal astrSort As String() _
                                         , ByVal scConnection As SqlConnection _
                                         , ByVal stTransaction As SqlTransaction _
                                         ) As SqlCommand
    Dim strQuery As New StringBuilder
    strQuery.Append("SELECT [OrderDetailID], [OrderID], [ProductCode], [OrderLineNumber], [OrderedQty], [PickedQty], [StatusID], [OrderDetailGrade]")
    strQuery.Append(vbCrLf & "FROM [OrderDetail]")

    ' Nothing and an empty array both mean no WHERE clause at all.
    If astrWhere IsNot Nothing AndAlso astrWhere.Length > 0 Then
      strQuery.Append(vbCrLf & "WHERE (" & String.Join(")" & vbCrLf & "AND (", astrWhere) & ")")
    End If

    If astrSort IsNot Nothing AndAlso astrSort.Length > 0 Then
      strQuery.Append(vbCrLf & "ORDER BY " & String.Join(", ", astrSort))
    End If

    ' Parameters are attached only after the command exists. Their names must match the
    ' placeholders in the WHERE fragments.
    Dim scCommand As SqlCommand = SqlCommandFactory.Create(strQuery.ToString, scConnection, stTransaction)
    If aspParams IsNot Nothing AndAlso aspParams.Length > 0 Then
      scCommand.Parameters.AddRange(aspParams)
    End If

    Return scCommand
  End Function

  ''' <summary>
  ''' Declares the eight parameters without values. SetParamsInsert later fills them by index, so
  ''' this Add order is part of the contract.
  ''' </summary>
  Private Shared Function CreateInsert(ByVal scConnection As SqlConnection,
                                       ByVal stTransaction As SqlTransaction
                                      ) As SqlCommand
    Dim scCommand As SqlCommand = _
    SqlCommandFactory.Create("INSERT INTO [OrderDetail] ([OrderDetailID], [OrderID], [ProductCode], [OrderLineNumber], [OrderedQty], [PickedQty], [StatusID], [OrderDetailGrade])" & vbCrLf & _
         "VALUES (@OrderDetailID, @OrderID, @ProductCode, @OrderLineNumber, @OrderedQty, @PickedQty, @StatusID, @OrderDetailGrade)", scConnection, stTransaction)
    With scCommand.Parameters
    .Add("@OrderDetailID", SqlDbType.UniqueIdentifier)
    .Add("@OrderID", SqlDbType.UniqueIdentifier)
    .Add("@ProductCode", SqlDbType.NVarChar)
    .Add("@OrderLineNumber", SqlDbType.Int)
    .Add("@OrderedQty", SqlDbType.Decimal)
    .Add("@PickedQty", SqlDbType.Decimal)
    .Add("@StatusID", SqlDbType.UniqueIdentifier)
    .Add("@OrderDetailGrade", SqlDbType.Decimal)
    End With
    Return scCommand
  End Function

  ''' <summary>
  ''' Same parameter order as CreateInsert. The key goes only into the WHERE clause, so the key
  ''' itself is never changed by this UPDATE.
  ''' </summary>
  Private Shared Function CreateUpdate(ByVal scConnection As SqlConnection,
                                       ByVal stTransaction As SqlTransaction
                                      ) As SqlCommand
    Dim scCommand As SqlCommand = _
    SqlCommandFactory.Create("UPDATE [OrderDetail]" & vbCrLf & _
         "SET [OrderID] = @OrderID, [ProductCode] = @ProductCode, [OrderLineNumber] = @OrderLineNumber, [OrderedQty] = @OrderedQty, [PickedQty] = @PickedQty, [StatusID] = @StatusID, [OrderDetailGrade] = @OrderDetailGrade" & vbCrLf & _
         "WHERE [OrderDetailID] = @OrderDetailID", scConnection, stTransaction)
    With scCommand.Parameters
    .Add("@OrderDetailID", SqlDbType.UniqueIdentifier)
    .Add("@OrderID", SqlDbType.UniqueIdentifier)
    .Add("@ProductCode", SqlDbType.NVarChar)
    .Add("@OrderLineNumber", SqlDbType.Int)
    .Add("@OrderedQty", SqlDbType.Decimal)
    .Add("@PickedQty", SqlDbType.Decimal)
    .Add("@StatusID", SqlDbType.UniqueIdentifier)
    .Add("@OrderDetailGrade", SqlDbType.Decimal)
    End With
    Return scCommand
  End Function

  ''' <summary>
  ''' Has a single key parameter, which SetParamsDelete fills at index 0.
  ''' </summary>
  Private Shared Function CreateDelete(ByVal scConnection As SqlConnection,
                                       ByVal stTransaction As SqlTransaction
                                      ) As SqlCommand
    Dim scCommand As SqlCommand = _
    SqlCommandFactory.Create("DELETE FROM [OrderDetail]" & vbCrLf & _
         "WHERE [OrderDetailID] = @OrderDetailID", scConnection, stTransaction)
    With scCommand.Parameters
    .Add("@OrderDetailID", SqlDbType.UniqueIdentifier)
    End With
    Return scCommand
  End Function

  ''' <summary>
  ''' Builds one batch: a table variable, a MERGE from #Source into OrderDetail whose OUTPUT goes
  ''' into that variable, and a SELECT of the variable for ProcessMerge to read. Each flag adds or
  ''' leaves out one WHEN clause, so passing False for all three leaves a MERGE that matches rows
  ''' but takes no action.
  ''' </summary>
  Private Shared Function CreateBulkMerge(ByVal blnInsert As Boolean _
                                          , ByVal blnUpdate As Boolean _
                                          , ByVal blnDelete As Boolean _
                                          , ByVal astrPartitionFields As String() _
                                          , ByVal scConnection As SqlConnection _
                                          , ByVal stTransaction As SqlTransaction _
                                          ) As SqlCommand
    Dim strQuery As New StringBuilder

    strQuery.Append("DECLARE @Output TABLE(")
    strQuery.Append("[__Action__] NVARCHAR(10), ")
    strQuery.Append("[__RecordIndex__] BIGINT")
    strQuery.Append(");" & vbCrLf)
    strQuery.Append("MERGE INTO [OrderDetail] AS d" & vbCrLf & _
        "USING [#Source] AS s" & vbCrLf & _
        "ON (d.[OrderDetailID] = s.[OrderDetailID])" & vbCrLf)

    ' Each partition field adds an equality to the ON condition. For example {"OrderID"} appends
    ' AND (d.[OrderID] = s.[OrderID]). The field names are placed inside brackets as they are
    ' given.
    If Not astrPartitionFields Is Nothing AndAlso _
      astrPartitionFields.Length > 0 Then
      strQuery.Append("AND (")
      strQuery.Append(String.Join(") AND (", _
          (From strField As String In astrPartitionFields Select "d.[" & strField & "] = s.[" & strField & "]").ToArray _
          ))
      strQuery.Append(")" & vbCrLf)
    End If

    ' Source rows whose key is missing from the table are inserted with all eight columns.
    If blnInsert Then
      strQuery.Append("WHEN NOT MATCHED BY TARGET" & vbCrLf)
      strQuery.Append("    THEN INSERT ([OrderDetailID], [OrderID], [ProductCode], [OrderLineNumber], [OrderedQty], [PickedQty], [StatusID], [OrderDetailGrade])" & vbCrLf)
      strQuery.Append("    VALUES (s.[OrderDetailID], s.[OrderID], s.[ProductCode], s.[OrderLineNumber], s.[OrderedQty], s.[PickedQty], s.[StatusID], s.[OrderDetailGrade])" & vbCrLf)
    End If

    ' Target rows with no source match are deleted. With partition fields the delete is limited by
    ' d.[field] = @field, which expects parameters of those names on the command. Without them,
    ' any table row not in #Source is removed.
    If blnDelete Then
      If astrPartitionFields IsNot Nothing AndAlso _
        astrPartitionFields.Length > 0 Then
        strQuery.Append("WHEN NOT MATCHED BY SOURCE AND (")
        strQuery.Append(String.Join(") AND (", _
            (From strField As String In astrPartitionFields Select "d.[" & strField & "] = @" & strField).ToArray _
            ))
        strQuery.Append(")" & vbCrLf)
      Else
        strQuery.Append("WHEN NOT MATCHED BY SOURCE" & vbCrLf)
      End If
      strQuery.Append("    THEN DELETE" & vbCrLf)
    End If

    If blnUpdate Then
      ' The update fires only when at least one column differs, using a NULL-safe test: two values
      ' count as equal when both are non-null and equal, or both are null. For example, a stored
      ' NULL grade against a staged 2.5 matches neither case, so the row is updated. ProductCode
      ' is compared under DATABASE_DEFAULT so that the temp table's collation and the target
      ' column's collation do not conflict.
      strQuery.Append("WHEN MATCHED AND ((NOT ((d.[OrderID] IS NOT NULL AND s.[OrderID] IS NOT NULL AND d.[OrderID] = s.[OrderID]) OR (d.[OrderID] IS NULL AND s.[OrderID] IS NULL))) OR (NOT ((d.[ProductCode] IS NOT NULL AND s.[ProductCode] IS NOT NULL AND d.[ProductCode] COLLATE DATABASE_DEFAULT = s.[ProductCode] COLLATE DATABASE_DEFAULT) OR (d.[ProductCode] IS NULL AND s.[ProductCode] IS NULL))) OR (NOT ((d.[OrderLineNumber] IS NOT NULL AND s.[OrderLineNumber] IS NOT NULL AND d.[OrderLineNumber] = s.[OrderLineNumber]) OR (d.[OrderLineNumber] IS NULL AND s.[OrderLineNumber] IS NULL))) OR (NOT ((d.[OrderedQty] IS NOT NULL AND s.[OrderedQty] IS NOT NULL AND d.[OrderedQty] = s.[OrderedQty]) OR (d.[OrderedQty] IS NULL AND s.[OrderedQty] IS NULL))) OR (NOT ((d.[PickedQty] IS NOT NULL AND s.[PickedQty] IS NOT NULL AND d.[PickedQty] = s.[PickedQty]) OR (d.[PickedQty] IS NULL AND s.[PickedQty] IS NULL))) OR (NOT ((d.[StatusID] IS NOT NULL AND s.[StatusID] IS NOT NULL AND d.[StatusID] = s.[StatusID]) OR (d.[StatusID] IS NULL AND s.[StatusID] IS NULL))) OR (NOT ((d.[OrderDetailGrade] IS NOT NULL AND s.[OrderDetailGrade] IS NOT NULL AND d.[OrderDetailGrade] = s.[OrderDetailGrade]) OR (d.[OrderDetailGrade] IS NULL AND s.[OrderDetailGrade] IS NULL))))" & vbCrLf)
      strQuery.Append("    THEN UPDATE SET d.[OrderID] = s.[OrderID], d.[ProductCode] = s.[ProductCode], d.[OrderLineNumber] = s.[OrderLineNumber], d.[OrderedQty] = s.[OrderedQty], d.[PickedQty] = s.[PickedQty], d.[StatusID] = s.[StatusID], d.[OrderDetailGrade] = s.[OrderDetailGrade]" & vbCrLf)
    End If

    ' Each affected row outputs its action and the staged row index. Deleted rows have no source
    ' row, so their index is NULL. Only the action column is counted afterwards.
    strQuery.Append("OUTPUT $action, s.[__RecordIndex__] INTO @Output;" & vbCrLf)
    strQuery.Append("SELECT * FROM @Output")

    Return SqlCommandFactory.Create(strQuery.ToString, scConnection, stTransaction)
  End Function

  ''' <summary>
  ''' Deletes the table rows whose key appears in #Source. Keys with no match are simply not
  ''' counted.
  ''' </summary>
  Private Shared Function CreateBulkDelete(ByVal scConnection As SqlConnection _
                                           , ByVal stTransaction As SqlTransaction _
                                           ) As SqlCommand
    Return SqlCommandFactory.Create(
      "DELETE d" & vbCrLf & _
      "FROM [OrderDetail] d" & vbCrLf & _
      "INNER JOIN [#Source] s ON d.[OrderDetailID] = s.[OrderDetailID]" _
      , scConnection _
      , stTransaction _
      )
  End Function

  ''' <summary>
  ''' Column positions in the SELECT list built by CreateSelect, used by the reader constructor. The
  ''' private constructor stops instances from being created.
  ''' </summary>
  Protected NotInheritable Class Ordinals
    Public Const OrderDetailID As Integer = 0
    Public Const OrderID As Integer = 1
    Public Const ProductCode As Integer = 2
    Public Const OrderLineNumber As Integer = 3
    Public Const OrderedQty As Integer = 4
    Public Const PickedQty As Integer = 5
    Public Const StatusID As Integer = 6
    Public Const OrderDetailGrade As Integer = 7
    Private Sub New()
    End Sub
  End Class
#End Region

#Region " Changes "
  ''' <summary> 
  ''' Provides information about changes made to the underlying database in a call to the Save method.
  ''' </summary>
  Public Structure Changes
    ''' <summary>
    ''' Computed once in the constructor as the sum of the three counts. The fields are public, so
    ''' changing one of them later does not update Total, and a default Changes is all zeros.
    ''' </summary>
    Public Total As Integer
    Public Inserted As Integer
    Public Updated As Integer
    Public Deleted As Integer
    Public Sub New(ByVal intInserted As Integer, ByVal intUpdated As Integer, ByVal intDeleted As Integer)
      Total = intInserted + intUpdated + intDeleted
      Inserted = intInserted
      Updated = intUpdated
      Deleted = intDeleted
    End Sub
  End Structure
#End Region

#Region " Public Shared methods "

  ''' <summary> 
  ''' Retrieves all the [DbOrderDetail]s from the database.
  ''' </summary>
  ''' <param name="scConnection">
  ''' The [SqlConnection] to be used to load the object.
  ''' </param>
  ''' <param name="stTransaction">
  ''' Optionally, the [SqlTransaction] within the context of which to load the object.
  ''' </param>
  ''' <returns> 
  ''' A list containing all [DbOrderDetail]s.
  ''' </returns>
  Public Shared Async Function LoadAllAsync(ByVal scConnection As SqlConnection _
                                            , Optional ByVal stTransaction As SqlTransaction = Nothing
                                            ) As Task(Of List(Of DbOrderDetail))
    ' Same query as LoadAll, but the reader runs asynchronously. The command stays alive until the
    ' awaited load has finished.
    Using scCommand As SqlCommand = DbOrderDetail.CreateSelect(Nothing, Nothing, Nothing, scConnection, stTransaction)
      Return Await LoadFromCommandListAsync(scCommand)
    End Using
  End Function

  ''' <summary> 
  ''' Loads the [DbOrderDetail] with the given ID from the database.
  ''' </summary>
  ''' <param name="gOrderDetailID">
  ''' The ID of the [DbOrderDetail] to be loaded.
  ''' </param>
  ''' <param name="scConnection">
  ''' The [SqlConnection] to be used to load the object.
  ''' </param>
  ''' <param name="stTransaction">
  ''' Optionally, the [SqlTransaction] within the context of which to load the object.
  ''' </param>
  ''' <returns> 
  ''' The [DbOrderDetail] with the given ID if it was found, otherwise nothing.
  ''' </returns>
  Public Shared Async Function LoadByIDAsync(ByVal gOrderDetailID As Guid _
                                             , ByVal scConnection As SqlConnection _
                                             , Optional ByVal stTransaction As SqlTransaction = Nothing
                                             ) As Task(Of DbOrderDetail)
    ' The array literals are inferred as String() and SqlParameter(), which gives the same key
    ' filter as LoadByID.
    Using scCommand As SqlCommand = CreateSelect(
                           {"[OrderDetailID] = @OrderDetailID"} _
                           , {
                             CreateParam("@OrderDetailID", SqlDbType.UniqueIdentifier, gOrderDetailID)
                           } _
                           , Nothing _
                           , scConnection _
                           , stTransaction
                           )
      Return Await LoadFromCommandAsync(scCommand)
    End Using
  End Function

  ''' <summary> 
  ''' Saves the given [DbOrderDetail] into the database.
  ''' </summary>
  ''' <remarks> 
  ''' This method inserts the object into the database if it was added,
  ''' or updates the corresponding existing row if it was loaded from the database and subsequently modified.
  ''' </remarks>
  ''' <param name="scConnection">
  ''' The [SqlConnection] to be used to save the object.
  ''' </param>
  ''' <param name="stTransaction">
  ''' Optionally, the [SqlTransaction] within the context of which to save the object.
  ''' </param>
  Public Async Function SaveAsync(ByVal scConnection As SqlConnection _
                                  , Optional ByVal stTransaction As SqlTransaction = Nothing _
                                  ) As Task
    ' Uses the same flag logic as Save. The flags are cleared only once the awaited command has
    ' completed without an exception.
    If m_blnIsNew Then
      Using scCommand As SqlCommand = CreateInsert(scConnection, stTransaction)
        SetParamsInsert(scCommand)
        Await scCommand.ExecuteNonQueryAsync
        m_blnIsNew = False
        m_blnIsDirty = False
      End Using
    ElseIf m_blnIsDirty Then
      Using scCommand As SqlCommand = CreateUpdate(scConnection, stTransaction)
        SetParamsUpdate(scCommand)
        Await scCommand.ExecuteNonQueryAsync
        m_blnIsNew = False
        m_blnIsDirty = False
      End Using
    End If
  End Function

  ''' <summary> 
  ''' Deletes the given [DbOrderDetail] from the database.
  ''' </summary>
  ''' <param name="scConnection">
  ''' The [SqlConnection] to be used to delete the object.
  ''' </param>
  ''' <param name="stTransaction">
  ''' Optionally, the [SqlTransaction] within the context of which to delete the object.
  ''' </param>
  Public Async Function DeleteAsync(ByVal scConnection As SqlConnection _
                                    , Optional ByVal stTransaction As SqlTransaction = Nothing _
                                    ) As Task
    ' The DELETE is skipped for new records, and the flags are left unchanged, as in Delete.
    If Not m_blnIsNew Then
      Using scCommand As SqlCommand = CreateDelete(scConnection, stTransaction)
        SetParamsDelete(scCommand)
        Await scCommand.ExecuteNonQueryAsync
      End Using
    End If
  End Function

  ''' <summary> 
  ''' Saves the given [DbOrderDetail]s into the database.
  ''' </summary>
  ''' <remarks> 
  ''' This method inserts each objects into the database if it was added,
  ''' or updates the corresponding existing row if it was loaded from the database and subsequently modified.
  ''' This method should be used when a large number of records need to be saved at once,
  ''' its performance is significantly better than calling the non-static Save method for each individual object
  ''' </remarks>
  ''' <param name="lstRecords">
  ''' The list of records to insert or update.
  ''' </param>
  ''' <param name="scConnection">
  ''' The [SqlConnection] to be used to save the objects.
  ''' </param>
  ''' <param name="stTransaction">
  ''' Optionally, the [SqlTransaction] within the context of which to save the objects.
  ''' </param>
  ''' <returns> 
  ''' An object of type Changes, indicating the number of rows that were affected.
  ''' </returns>
  Public Shared Async Function SaveAsync(ByVal lstRecords As List(Of DbOrderDetail) _
                                     , ByVal scConnection As SqlConnection _
                                     , Optional ByVal stTransaction As SqlTransaction = Nothing _
                                     ) As Task(Of Changes)
    ' Filters to new or dirty records in the same way as the synchronous bulk Save, before handing
    ' them to the async merge.
    Dim lstChangedRecords As New LinkedList(Of DbOrderDetail)
    For Each dbRecord As DbOrderDetail In lstRecords
      If dbRecord.m_blnIsNew OrElse dbRecord.m_blnIsDirty Then
        lstChangedRecords.AddLast(dbRecord)
      End If
    Next
    Return Await BulkMergeAsync(
      lstChangedRecords.ToArray _
      , True _
      , True _
      , False _
      , scConnection _
      , stTransaction _
      )
  End Function

  ''' <summary> 
  ''' Saves the given [DbOrderDetail]s into the database and deletes any other records.
  ''' </summary>
  ''' <remarks> 
  ''' This method inserts each objects into the database if it was added,
  ''' updates the corresponding existing row if it was loaded from the database and subsequently modified,
  ''' or deletes it if it is not present in the list.
  ''' </remarks>
  ''' <param name="lstRecords">
  ''' The list of records to insert, update, or delete.
  ''' </param>
  ''' <param name="scConnection">
  ''' The [SqlConnection] to be used to save the objects.
  ''' </param>
  ''' <param name="stTransaction">
  ''' Optionally, the [SqlTransaction] within the context of which to save the objects.
  ''' </param>
  ''' <returns> 
  ''' An object of type Changes, indicating the number of rows that were affected.
  ''' </returns>
  Public Shared Async Function SyncAsync(ByVal lstRecords As List(Of DbOrderDetail) _
                                     , ByVal scConnection As SqlConnection _
                                     , Optional ByVal stTransaction As SqlTransaction = Nothing _
                                     ) As Task(Of Changes)
    ' Uploads every record and enables the delete branch, so any table row whose key is absent
    ' from the list is removed.
    Return Await BulkMergeAsync(
      lstRecords.ToArray _
      , True _
      , True _
      , True _
      , scConnection _
      , stTransaction _
      )
  End Function

  ''' <summary> 
  ''' Deletes the given [DbOrderDetail]s from the database.
  ''' </summary>
  ''' <remarks> 
  ''' This method should be used when a large number of objects needs to be deleted at once,
  ''' its performance is significantly better than calling the non-static Delete method for each individual record
  ''' </remarks>
  ''' <param name="lstRecords">
  ''' The list of records to delete.
  ''' </param>
  ''' <param name="scConnection">
  ''' The [SqlConnection] to be used to delete the objects.
  ''' </param>
  ''' <param name="stTransaction">
  ''' Optionally, the [SqlTransaction] within the context of which to delete the objects.
  ''' </param>
  ''' <returns> 
  ''' The number of rows affected.
  ''' </returns>
  Public Shared Async Function DeleteAsync(ByVal lstRecords As List(Of DbOrderDetail) _
                                     , ByVal scConnection As SqlConnection _
                                     , Optional ByVal stTransaction As SqlTransaction = Nothing _
                                     ) As Task(Of Integer)
    ' Forwards to BulkDeleteAsync and returns the number of rows the joined DELETE removed.
    Return Await BulkDeleteAsync(
      lstRecords.ToArray _
      , scConnection _
      , stTransaction _
      )
  End Function

#End Region
#Region " Private Shared methods "

  ''' <summary>
  ''' Runs the same steps as BulkMerge. Creating the temp table and running the merge are awaited.
  ''' The upload and the drop run synchronously on the calling thread.
  ''' </summary>
  Private Shared Async Function BulkMergeAsync(ByVal atRecords As DbOrderDetail() _
                                         , ByVal blnInsert As Boolean _
                                         , ByVal blnUpdate As Boolean _
                                         , ByVal blnDelete As Boolean _
                                         , ByVal scConnection As SqlConnection _
                                         , ByVal stTransaction As SqlTransaction _
                                         ) As Task(Of Changes)
    Dim mergeResult As Changes
    Await CreateMergeSourceTempTableAsync(
                      scConnection _
                      , stTransaction _
                      )
    Try
      ' Uses the synchronous uploader. Its WriteToServer call blocks until every row has reached
      ' #Source.
      UploadMergeRecordsToTemp(
                      atRecords _
                      , scConnection _
                      , stTransaction _
                      )
      Using scMerge As SqlCommand = CreateBulkMerge(blnInsert, blnUpdate, blnDelete, Nothing, scConnection, stTransaction)
        mergeResult = Await ProcessMergeAsync(atRecords, scMerge, scConnection, stTransaction)
      End Using
    Finally
      ' The synchronous drop runs in Finally, so #Source is removed even when the upload or the
      ' merge throws.
      DropSourceTempTable(scConnection, stTransaction)
    End Try
    For Each dbRecord As DbOrderDetail In atRecords
      dbRecord.m_blnIsNew = False
      dbRecord.m_blnIsDirty = False
    Next
    Return mergeResult
  End Function

  ''' <summary>
  ''' Follows the same steps as BulkDelete. The table creation and the DELETE are awaited, while the
  ''' bulk copy and the drop block.
  ''' </summary>
  Private Shared Async Function BulkDeleteAsync(ByVal atRecords As DbOrderDetail() _
                                          , ByVal scConnection As SqlConnection _
                                          , ByVal stTransaction As SqlTransaction _
                                          ) As Task(Of Integer)
    Dim drRow As DataRow
    Dim intDeleted As Integer
    Await CreateDeleteSourceTempTableAsync(scConnection, stTransaction)
    Try
      Using atSource As DataTable = CreateBulkDeleteTable()
        For Each dbRecord As DbOrderDetail In atRecords
          drRow = atSource.NewRow()
          dbRecord.SetRowDelete(drRow)
          atSource.Rows.Add(drRow)
        Next
        Using scBulkCopy As New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)
          scBulkCopy.DestinationTableName = "#Source"
          For Each dcColumn As DataColumn In atSource.Columns
            scBulkCopy.ColumnMappings.Add(New SqlBulkCopyColumnMapping(dcColumn.ColumnName, dcColumn.ColumnName))
          Next
          scBulkCopy.WriteToServer(atSource)
        End Using
      End Using
      Using scDelete As SqlCommand = CreateBulkDelete(
                                            scConnection _
                                            , stTransaction _
                                            )
        intDeleted = Await scDelete.ExecuteNonQueryAsync
      End Using
    Finally
      DropSourceTempTable(scConnection, stTransaction)
    End Try
    Return intDeleted
  End Function

  Private Shared Async Function ProcessMergeAsync(ByVal atRecords As DbOrderDetail() _
                                            , ByVal scMerge As SqlCommand _
                                            , ByVal scConnection As SqlConnection _
                                            , ByVal stTransaction As SqlTransaction _
                                            ) _
                                            As Task(Of Changes)
    Dim intInserted As Integer
    Dim intUpdated As Integer
    Dim intDeleted As Integer
    ' Reads the @Output rows asynchronously and counts them by action in the same way as
    ' ProcessMerge.
    Using drMerge As SqlDataReader = Await scMerge.ExecuteReaderAsync
      Try
        While Await drMerge.ReadAsync
          Select Case CStr(drMerge.Item(0)).ToLower
            Case "insert"
              intInserted+=1
            Case "update"
              intUpdated+=1
            Case "delete"
              intDeleted+=1
          End Select
        End While
      Finally
        drMerge.Close
      End Try
    End Using
    Return New Changes(intInserted, intUpdated, intDeleted)
  End Function

  ''' <summary>
  ''' Sends the same CREATE statement as CreateMergeSourceTempTable, so the #Source layout matches
  ''' CreateBulkMergeTable for the name-based bulk copy.
  ''' </summary>
  Protected Shared Async Function CreateMergeSourceTempTableAsync(ByVal scConnection As SqlConnection _
                                                            , ByVal stTransaction As SqlTransaction _
                                                            ) As Task
    Dim strQuery As String = _
      "CREATE TABLE [#Source] (" & _
      "[OrderDetailID] UNIQUEIDENTIFIER, " & _
      "[OrderID] UNIQUEIDENTIFIER, " & _
      "[ProductCode] NVARCHAR(MAX), " & _
      "[OrderLineNumber] INT, " & _
      "[OrderedQty] DECIMAL(29,9), " & _
      "[PickedQty] DECIMAL(29,9), " & _
      "[StatusID] UNIQUEIDENTIFIER, " & _
      "[OrderDetailGrade] DECIMAL(29,9), " & _
      "[__RecordIndex__] BIGINT IDENTITY(0, 1)" & _
      ")"
    Using scCommand As SqlCommand = SqlCommandFactory.Create(strQuery, scConnection, stTransaction)
      Await scCommand.ExecuteNonQueryAsync
    End Using
  End Function

  ''' <summary>
  ''' Key-only staging table, identical to the one CreateDeleteSourceTempTable builds.
  ''' </summary>
  Protected Shared Async Function CreateDeleteSourceTempTableAsync(ByVal scConnection As SqlConnection _
                                                       , ByVal stTransaction As SqlTransaction _
                                                       ) As Task
    Dim strQuery As String = _
      "CREATE TABLE [#Source] (" & _
      "[OrderDetailID] UNIQUEIDENTIFIER" & _
      ")"
    Using scCommand As SqlCommand = SqlCommandFactory.Create(strQuery, scConnection, stTransaction)
      Await scCommand.ExecuteNonQueryAsync
    End Using
  End Function

  ''' <summary>
  ''' Sends the same DROP statement as DropSourceTempTable, but awaited.
  ''' </summary>
  Protected Shared Async Function DropSourceTempTableAsync(ByVal scConnection As SqlConnection _
                                               , ByVal stTransaction As SqlTransaction _
                                               ) As Task
    Dim strQuery As String = "DROP TABLE [#Source]"
    Using scCommand As SqlCommand = SqlCommandFactory.Create(strQuery, scConnection, stTransaction)
      Await scCommand.ExecuteNonQueryAsync
    End Using
  End Function

#End Region
#Region " Protected Shared methods "

  ''' <summary> 
  ''' Creates an instance of [DbOrderDetail] and populates it using the given [SqlCommand].
  ''' </summary>
  ''' <param name="scCommand">
  ''' The [SqlCommand] to use.
  ''' </param>
  ''' <returns> 
  ''' A new instance of [DbOrderDetail], or [Nothing] if no OrderDetail was found.
  ''' </returns>
  Protected Shared Async Function LoadFromCommandAsync(ByVal scCommand As SqlCommand) As Task(Of DbOrderDetail)
    ' Stays Nothing unless the reader yields a row. Only the first row is turned into an object.
    Dim dbRecord As DbOrderDetail = Nothing
    Using drReader As SqlDataReader = Await scCommand.ExecuteReaderAsync
      Try
        If Await drReader.ReadAsync Then
          dbRecord = New DbOrderDetail(drReader)
        End If
      Finally
        drReader.Close()
      End Try
    End Using
    Return dbRecord
  End Function

  ''' <summary>
  ''' Collects one object per row as the rows arrive. When nothing matches, it returns an empty
  ''' list.
  ''' </summary>
  Protected Shared Async Function LoadFromCommandListAsync(ByVal scCommand As SqlCommand) As Task(Of List(Of DbOrderDetail))
    Dim lstResults As New List(Of DbOrderDetail)
    Using drReader As SqlDataReader = Await scCommand.ExecuteReaderAsync
      Try
        While Await drReader.ReadAsync
          lstResults.Add(New DbOrderDetail(drReader))
        End While
      Finally
        drReader.Close()
      End Try
    End Using
    Return lstResults
  End Function

#End Region

End Class
