' Persists DbPcsProductAdditional records to the [ProductAdditional] table over a caller-supplied
' SqlConnection and optional SqlTransaction, either one row at a time or in bulk. Single-record
' Save and Delete use the m_blnIsNew and m_blnIsDirty flags to choose an INSERT, UPDATE or DELETE,
' then run a parameterised command built by the Create* helpers. The bulk paths follow a fixed
' order on one connection: create a session temp table [#Source], fill it with SqlBulkCopy from a
' DataTable whose columns mirror it, run one set-based command against it, then drop it. Reads go
' through CreateSelect or CreateCount, and each row becomes a record through the constructor that
' takes a SqlDataReader.
Imports System.ComponentModel
Imports Valtatia.Data

Partial Public Class DbPcsProductAdditional
  Implements INotifyPropertyChanged

#Region " Static Methods "
  ''' <summary>
  ''' Counts every row in [ProductAdditional]. Passing Nothing for both the where clauses and the
  ''' parameters yields an unfiltered SELECT COUNT(*), whose single scalar converts directly to
  ''' Integer.
  ''' </summary>
  Public Shared Function GetCount(
      ByVal scConnection As SqlClient.SqlConnection,
      Optional ByVal stTransaction As SqlClient.SqlTransaction = Nothing
    ) As Integer

    Using scCommand As SqlClient.SqlCommand = CreateCount(Nothing, Nothing, scConnection, stTransaction)
      Return CType(LoadFromScalar(scCommand), Integer)
    End Using

  End Function
  ''' <summary>
  ''' Loads every row with no filter and no ordering, so the list follows whatever order the server
  ''' returns. An empty table gives an empty list, not Nothing.
  ''' </summary>
  Public Shared Function LoadAll(
      ByVal scConnection As SqlClient.SqlConnection,
      Optional ByVal stTransaction As SqlClient.SqlTransaction = Nothing
    ) As List(Of DbPcsProductAdditional)

    Using scCommand As SqlClient.SqlCommand = CreateSelect( _
      Nothing, Nothing, Nothing, scConnection, stTransaction)
      Return LoadFromCommandList(scCommand)
    End Using

  End Function
  ''' <summary>
  ''' Looks up one record by its key through a parameterised filter and returns Nothing when no row
  ''' matches.
  ''' </summary>
  Public Shared Function LoadByID(
      ByVal gProductAdditionalID As Guid,
      ByVal scConnection As SqlClient.SqlConnection,
      Optional ByVal stTransaction As SqlClient.SqlTransaction = Nothing
    ) As DbPcsProductAdditional

    Using scCommand As SqlClient.SqlCommand = CreateSelect( _
      New String() {"[ProductAdditionalID] = @ProductAdditionalID"}, _
      New SqlClient.SqlParameter() { _
      CreateParam("@ProductAdditionalID", SqlDbType.UniqueIdentifier, gProductAdditionalID)}, _
      Nothing, scConnection, stTransaction)
      Return LoadFromCommand(scCommand)
    End Using

  End Function
#End Region

#Region " Care of DbPersistent- properly save "
  ''' <summary>
  ''' Writes this record with a single statement chosen by its flags. A new record is inserted, an
  ''' existing dirty record is updated, and a clean existing record causes no database call at all.
  ''' </summary>
  Public Sub Save(
      ByVal scConnection As SqlClient.SqlConnection,
      Optional ByVal stTransaction As SqlClient.SqlTransaction = Nothing
    )

    If m_blnIsNew Then 'SaveInsert
      Using scCommand As SqlClient.SqlCommand = CreateInsert(scConnection, stTransaction)
        SetParamsInsert(scCommand)
        scCommand.ExecuteNonQuery()
        ' The flags are cleared only after ExecuteNonQuery returns. If the insert throws, the
        ' record stays new, and a later Save retries the insert rather than switching to an
        ' update.
        m_blnIsNew = False
        m_blnIsDirty = False
      End Using
    ElseIf m_blnIsDirty Then 'SaveUpdate
      Using scCommand As SqlClient.SqlCommand = CreateUpdate(scConnection, stTransaction)
        SetParamsUpdate(scCommand)
        ' The affected-row count is ignored, so an update whose key matches no row still clears
        ' the flags below.
        scCommand.ExecuteNonQuery()
        m_blnIsNew = False
        m_blnIsDirty = False
      End Using
    End If

  End Sub
  ''' <summary>
  ''' Removes this record's row by its key. A record still flagged new was never inserted, so
  ''' nothing is sent for it. Neither flag is changed afterwards.
  ''' </summary>
  Public Sub Delete(
      ByVal scConnection As SqlClient.SqlConnection,
      Optional ByVal stTransaction As SqlClient.SqlTransaction = Nothing
    )

    If Not m_blnIsNew Then
      Using scCommand As SqlClient.SqlCommand = CreateDelete(scConnection, stTransaction)
        SetParamsDelete(scCommand)
        scCommand.ExecuteNonQuery()
      End Using
    End If

  End Sub
#End Region

#Region " BulkMerge "
  ''' <summary>
  ''' Bulk-saves only the records flagged new or dirty. It passes False for delete, so rows in the
  ''' table that are absent from the list are left alone. An empty or all-clean list still makes the
  ''' full temp-table round trip with zero rows.
  ''' </summary>
  Public Shared Function Save(
      ByVal lstRecords As List(Of DbPcsProductAdditional),
      ByVal scConnection As SqlClient.SqlConnection,
      Optional ByVal stTransaction As SqlClient.SqlTransaction = Nothing
    ) As Changes

    ' A LinkedList collects the matching records in input order, and ToArray keeps that order for
    ' the upload.
    Dim llstValidRecords As New LinkedList(Of DbPcsProductAdditional)
    For Each dbrRecord As DbPcsProductAdditional In lstRecords
      If dbrRecord.m_blnIsNew OrElse dbrRecord.m_blnIsDirty Then
        llstValidRecords.AddLast(dbrRecord)
      End If
    Next dbrRecord

    Return BulkMerge(llstValidRecords.ToArray(), True, True, False, scConnection, stTransaction)

  End Function
  ''' <summary>
  ''' Unlike the shared Save, this sends every record regardless of its flags and passes True for
  ''' insert, update and delete. Afterwards every record in the list is marked clean.
  ''' </summary>
  Public Shared Function Sync(
      ByVal lstRecords As List(Of DbPcsProductAdditional),
      ByVal scConnection As SqlClient.SqlConnection,
      Optional ByVal stTransaction As SqlClient.SqlTransaction = Nothing
    ) As Changes

    Return BulkMerge(lstRecords.ToArray(), True, True, True, scConnection, stTransaction)

  End Function
  ''' <summary>
  ''' Deletes the rows whose IDs appear in the list with one set-based command. It returns the
  ''' server's affected-row count, which is lower than the list length when some IDs are not in the
  ''' table. Unlike the instance Delete, records flagged new are not filtered out.
  ''' </summary>
  Public Shared Function Delete(
      ByVal lstRecords As List(Of DbPcsProductAdditional),
      ByVal scConnection As SqlClient.SqlConnection,
      Optional ByVal stTransaction As SqlClient.SqlTransaction = Nothing
    ) As Integer

    Return BulkDelete(lstRecords.ToArray(), scConnection, stTransaction)

  End Function

  ''' <summary>
  ''' Shared driver for Save and Sync: it creates [#Source], uploads the records, runs the merge
  ''' command and tallies its result rows into a Changes. The temp table is created before the Try,
  ''' so a failure at that step leaves nothing to drop.
  ''' </summary>
  Protected Shared Function BulkMerge(
      ByVal atRecords() As DbPcsProductAdditional,
      ByVal blnInsert As Boolean,
      ByVal blnUpdate As Boolean,
      ByVal blnDelete As Boolean,
      ByVal scConnection As SqlClient.SqlConnection,
      ByVal stTransaction As SqlClient.SqlTransaction
    ) As Changes

    Dim objException As Exception = Nothing
    Dim tmcMergeSummary As Changes

    Call CreateMergeSourceTempTable(scConnection, stTransaction)
    Try
      Call UploadMergeRecordsToTemp(atRecords, scConnection, stTransaction)
      Using scMerge As SqlClient.SqlCommand = _
        CreateBulkMerge(blnInsert, blnUpdate, blnDelete, Nothing, scConnection, stTransaction)
        tmcMergeSummary = ProcessMerge(atRecords, scMerge, scConnection, stTransaction)
      End Using
    Catch ex As Exception
      ' The exception is held rather than rethrown at once, so the Finally block can decide about
      ' the drop first.
      objException = ex
    Finally
      ' After a failure inside a caller's transaction, the drop is skipped, so no further command
      ' runs on that transaction and the original exception is the one that surfaces. The caller
      ' must then roll back before another bulk call on this connection. The rollback also undoes
      ' the CREATE TABLE; without it, the next CREATE TABLE [#Source] fails because the name is
      ' taken.
      If objException Is Nothing OrElse stTransaction Is Nothing Then
        Call DropSourceTempTable(scConnection, stTransaction)
      End If
    End Try
    If objException IsNot Nothing Then Throw objException

    ' This point is reached only when every step succeeded. A failed merge therefore leaves each
    ' record's flags as they were, and the same list can be resubmitted.
    For Each dbrRecord As DbPcsProductAdditional In atRecords
      dbrRecord.m_blnIsNew = False
      dbrRecord.m_blnIsDirty = False
    Next dbrRecord

    Return tmcMergeSummary

  End Function

  ''' <summary>
  ''' Mirrors BulkMerge for deletion. A one-column [#Source] of IDs is created and filled by
  ''' SqlBulkCopy, the command from CreateBulkDelete runs against it, and the same drop rule applies
  ''' after a failure.
  ''' </summary>
  Protected Shared Function BulkDelete(
      ByVal atRecords() As DbPcsProductAdditional,
      ByVal scConnection As SqlClient.SqlConnection,
      ByVal stTransaction As SqlClient.SqlTransaction
    ) As Integer

    Dim objException As Exception = Nothing
    Dim tblDeleted As DataTable
    Dim drwNewRow As DataRow
    Dim intDeletedCount As Integer

    Call CreateDeleteSourceTempTable(scConnection, stTransaction)
    Try
      tblDeleted = CreateBulkDeleteTable()
      ' The inner Try disposes the DataTable as soon as the upload ends, successful or not, before
      ' the delete command runs.
      Try
        For Each dbrRecord As DbPcsProductAdditional In atRecords
          drwNewRow = tblDeleted.NewRow()
          ' SetRowDelete fills the row from this record; the table holds only the
          ' ProductAdditionalID column.
          dbrRecord.SetRowDelete(drwNewRow)
          tblDeleted.Rows.Add(drwNewRow)
        Next dbrRecord
        Using sbcCopy As New SqlClient.SqlBulkCopy(scConnection, SqlClient.SqlBulkCopyOptions.Default, stTransaction)
          sbcCopy.DestinationTableName = "#Source"
          ' Each column is mapped by name rather than by ordinal. A DataTable column whose name
          ' has no match in [#Source] makes WriteToServer fail.
          For Each dccColumn As DataColumn In tblDeleted.Columns
            sbcCopy.ColumnMappings.Add(New SqlClient.SqlBulkCopyColumnMapping( _
              dccColumn.ColumnName, dccColumn.ColumnName))
          Next dccColumn
          sbcCopy.WriteToServer(tblDeleted)
        End Using
      Finally
        If tblDeleted IsNot Nothing Then tblDeleted.Dispose()
      End Try

      Using scDelete As SqlClient.SqlCommand = _
        CreateBulkDelete(scConnection, stTransaction)
        ' ExecuteNonQuery returns the number of rows affected, which becomes the method's result.
        ' It is 0 when the list was empty.
        intDeletedCount = scDelete.ExecuteNonQuery()
      End Using
    Catch ex As Exception
      objException = ex
    Finally
      If objException Is Nothing OrElse stTransaction Is Nothing Then
        Call DropSourceTempTable(scConnection, stTransaction)
      End If
    End Try
    If objException IsNot Nothing Then Throw objException

    Return intDeletedCount

  End Function
  ''' <summary>
  ''' Tallies the merge outcome by reading every result row and matching its first column, ignoring
  ''' case, against insert, update and delete. For example, rows INSERT, UPDATE, UPDATE give
  ''' Changes(1, 2, 0). Any other text in that column is skipped without error.
  ''' </summary>
  Protected Shared Function ProcessMerge(
      ByVal atRecords() As DbPcsProductAdditional,
      ByVal scMerge As SqlClient.SqlCommand,
      ByVal scConnection As SqlClient.SqlConnection,
      ByVal stTransaction As SqlClient.SqlTransaction
    ) As Changes

    Dim intInserts As Integer
    Dim intUpdates As Integer
    Dim intDeletes As Integer
    Using dtrMerge As SqlClient.SqlDataReader = scMerge.ExecuteReader()
      Try
        Do While dtrMerge.Read()
          Select Case CType(dtrMerge(0), String).ToLower()
            Case "insert"
              intInserts += 1 : Continue Do
            Case "update"
              intUpdates += 1 : Continue Do
            Case "delete"
              intDeletes += 1 : Continue Do
          End Select
        Loop
      Finally
        ' The reader has to be closed before BulkMerge sends the drop command on the same
        ' connection; this Close and the end of the Using both close it.
        dtrMerge.Close()
      End Try
    End Using

    Return New Changes(intInserts, intUpdates, intDeletes)

  End Function

  ''' <summary>
  ''' Copies each record into one row of the merge DataTable, then uploads the whole set into
  ''' [#Source] with a single WriteToServer call, keeping the array's order.
  ''' </summary>
  Protected Shared Sub UploadMergeRecordsToTemp(
      ByVal atRecords() As DbPcsProductAdditional,
      ByVal scConnection As SqlClient.SqlConnection,
      ByVal stTransaction As SqlClient.SqlTransaction
    )

    Dim tblMerge As DataTable
    Dim drwNewRow As DataRow

    tblMerge = CreateBulkMergeTable()
    Try
      ' copy the records
      For Each dbrRecord As DbPcsProductAdditional In atRecords
        drwNewRow = tblMerge.NewRow()
        dbrRecord.SetRowMerge(drwNewRow)
        tblMerge.Rows.Add(drwNewRow)
      Next dbrRecord

      ' upload the records
      Using sbcCopy As New SqlClient.SqlBulkCopy(scConnection, SqlClient.SqlBulkCopyOptions.Default, stTransaction)
        sbcCopy.DestinationTableName = "#Source"
        ' Name mapping matters here because [#Source] has an extra __RecordIndex__ column that the
        ' DataTable lacks. The DataTable has 35 columns, so by ordinal its last column (index 34,
        ' the modified flag) would land on __RecordIndex__ (also index 34) instead of __MODIFIED__
        ' (index 35).
        For Each dccColumn As DataColumn In tblMerge.Columns
          sbcCopy.ColumnMappings.Add(New SqlClient.SqlBulkCopyColumnMapping( _
            dccColumn.ColumnName, dccColumn.ColumnName))
        Next dccColumn
        sbcCopy.WriteToServer(tblMerge)
      End Using
    Finally
      ' Disposed in Finally so the DataTable is released even when filling or uploading throws.
      If tblMerge IsNot Nothing Then tblMerge.Dispose()
    End Try

  End Sub

  ''' <summary>
  ''' Creates the session-scoped staging table for merges. Its 34 data columns mirror, by name and
  ''' order, those of CreateBulkMergeTable and the SELECT, INSERT and UPDATE lists, so adding a
  ''' field means changing all of them together. Text is held as NVARCHAR(MAX) and decimals as
  ''' DECIMAL(29,9).
  ''' </summary>
  Protected Shared Sub CreateMergeSourceTempTable(
      ByVal scConnection As SqlClient.SqlConnection,
      ByVal stTransaction As SqlClient.SqlTransaction
    )

    Dim strSQL As String

    ' setup and create the source table
    strSQL = "CREATE TABLE [#Source] ("
    strSQL &= "[ProductAdditionalID] UNIQUEIDENTIFIER, "
    strSQL &= "[ProductLogDateTime] DATETIME, "
    strSQL &= "[ProductCode] NVARCHAR(MAX), "
    strSQL &= "[FreightCost] DECIMAL(29,9), "
    strSQL &= "[ProductCoOLPercentage] INT, "
    strSQL &= "[ProductCoOLDescription] NVARCHAR(MAX), "
    strSQL &= "[ProductCoOLLogo] BIT, "
    strSQL &= "[ProductAdditionalLabelName1] NVARCHAR(MAX), "
    strSQL &= "[ProductAdditionalLabelName2] NVARCHAR(MAX), "
    strSQL &= "[ProductCreated] DATETIME, "
    strSQL &= "[VehicleID] DECIMAL(29,9), "
    strSQL &= "[ProductWastePercentage] DECIMAL(29,9), "
    strSQL &= "[ProductPurchaseWB] BIT, "
    strSQL &= "[ProductEnableSelection] BIT, "
    strSQL &= "[ProductOrderType] NVARCHAR(MAX), "
    strSQL &= "[ProductTraceble] BIT, "
    strSQL &= "[ProductPurchaseGLCode] NVARCHAR(MAX), "
    strSQL &= "[ProductPackagingPod] BIT, "
    strSQL &= "[ProductPackagingTray] BIT, "
    strSQL &= "[ProductPackagingFilm] BIT, "
    strSQL &= "[ProductBinNo] NVARCHAR(MAX), "
    strSQL &= "[ProductCostPrice] DECIMAL(29,9), "
    strSQL &= "[ProductPOZeroValue] BIT, "
    strSQL &= "[ProductDefaultLocationID] BIGINT, "
    strSQL &= "[ProductOnCost] DECIMAL(29,9), "
    strSQL &= "[ProductPackPerBag] DECIMAL(29,9), "
    strSQL &= "[ProductAtriaSync] BIT, "
    strSQL &= "[ProductPrintLabel] BIT, "
    strSQL &= "[ProductBagSize] NVARCHAR(MAX), "
    strSQL &= "[ProductAveWeight] DECIMAL(29,9), "
    strSQL &= "[ProductOrganic] BIT, "
    strSQL &= "[ProductPriority] INT, "
    strSQL &= "[ProductStarRating] DECIMAL(29,9), "
    strSQL &= "[ProductIsContainer] BIT, "
    ' The upload never supplies this column, so the server numbers rows 0, 1, 2 and so on as they
    ' arrive.
    strSQL &= "[__RecordIndex__] BIGINT IDENTITY(0, 1), "
    ' NOT NULL means every uploaded row must carry a flag value; a null in that DataTable column
    ' makes the upload fail.
    strSQL &= "[__MODIFIED__] BIT NOT NULL)"
    Using scCreateTemp As New SqlClient.SqlCommand( _
      strSQL, scConnection, stTransaction)
      scCreateTemp.CommandTimeout = SQLTIMEOUT
      scCreateTemp.ExecuteNonQuery()
    End Using

  End Sub
  ''' <summary>
  ''' Creates the key-only staging table used by BulkDelete. It shares the [#Source] name with the
  ''' merge table, so only one bulk operation can be in progress on a connection at a time.
  ''' </summary>
  Protected Shared Sub CreateDeleteSourceTempTable(
      ByVal scConnection As SqlClient.SqlConnection,
      ByVal stTransaction As SqlClient.SqlTransaction
    )

    Dim strSQL As String

    ' setup and create the source table
    strSQL = "CREATE TABLE [#Source] ("
    strSQL &= "[ProductAdditionalID] UNIQUEIDENTIFIER)"
    Using scCreateTemp As New SqlClient.SqlCommand( _
      strSQL, scConnection, stTransaction)
      scCreateTemp.CommandTimeout = SQLTIMEOUT
      scCreateTemp.ExecuteNonQuery()
    End Using

  End Sub
  ''' <summary>
  ''' Drops whichever [#Source] variant was created; both bulk paths call it.
  ''' </summary>
  Protected Shared Sub DropSourceTempTable(
      ByVal scConnection As SqlClient.SqlConnection,
      ByVal stTransaction As SqlClient.SqlTransaction
    )

    Dim strSQL As String

    strSQL = "DROP TABLE [#Source]"
    Using scDropTemp As New SqlClient.SqlCommand( _
      strSQL, scConnection, stTransaction)
      scDropTemp.CommandTimeout = SQLTIMEOUT
      scDropTemp.ExecuteNonQuery()
    End Using

  End Sub

  ''' <summary>
  ''' Builds the in-memory shape that UploadMergeRecordsToTemp fills: one column per data column of
  ''' [#Source], with the same names and matching CLR types, plus the modified flag and no
  ''' record-index column. Types must stay compatible with the temp table; VehicleID, for instance,
  ''' is Decimal here and DECIMAL(29,9) there.
  ''' </summary>
  Protected Shared Function CreateBulkMergeTable() As DataTable

    Dim tblMerge As DataTable

    tblMerge = New DataTable("ProductAdditional")
    tblMerge.Columns.Add("ProductAdditionalID", GetType(Guid))
    tblMerge.Columns.Add("ProductLogDateTime", GetType(DateTime))
    tblMerge.Columns.Add("ProductCode", GetType(String))
    tblMerge.Columns.Add("FreightCost", GetType(Decimal))
    tblMerge.Columns.Add("ProductCoOLPercentage", GetType(Integer))
    tblMerge.Columns.Add("ProductCoOLDescription", GetType(String))
    tblMerge.Columns.Add("ProductCoOLLogo", GetType(Boolean))
    tblMerge.Columns.Add("ProductAdditionalLabelName1", GetType(String))
    tblMerge.Columns.Add("ProductAdditionalLabelName2", GetType(String))
    tblMerge.Columns.Add("ProductCreated", GetType(DateTime))
    tblMerge.Columns.Add("VehicleID", GetType(Decimal))
    tblMerge.Columns.Add("ProductWastePercentage", GetType(Decimal))
    tblMerge.Columns.Add("ProductPurchaseWB", GetType(Boolean))
    tblMerge.Columns.Add("ProductEnableSelection", GetType(Boolean))
    tblMerge.Columns.Add("ProductOrderType", GetType(String))
    tblMerge.Columns.Add("ProductTraceble", GetType(Boolean))
    tblMerge.Columns.Add("ProductPurchaseGLCode", GetType(String))
    tblMerge.Columns.Add("ProductPackagingPod", GetType(Boolean))
    tblMerge.Columns.Add("ProductPackagingTray", GetType(Boolean))
    tblMerge.Columns.Add("ProductPackagingFilm", GetType(Boolean))
    tblMerge.Columns.Add("ProductBinNo", GetType(String))
    tblMerge.Columns.Add("ProductCostPrice", GetType(Decimal))
    tblMerge.Columns.Add("ProductPOZeroValue", GetType(Boolean))
    tblMerge.Columns.Add("ProductDefaultLocationID", GetType(Long))
    tblMerge.Columns.Add("ProductOnCost", GetType(Decimal))
    tblMerge.Columns.Add("ProductPackPerBag", GetType(Decimal))
    tblMerge.Columns.Add("ProductAtriaSync", GetType(Boolean))
    tblMerge.Columns.Add("ProductPrintLabel", GetType(Boolean))
    tblMerge.Columns.Add("ProductBagSize", GetType(String))
    tblMerge.Columns.Add("ProductAveWeight", GetType(Decimal))
    tblMerge.Columns.Add("ProductOrganic", GetType(Boolean))
    tblMerge.Columns.Add("ProductPriority", GetType(Integer))
    tblMerge.Columns.Add("ProductStarRating", GetType(Decimal))
    tblMerge.Columns.Add("ProductIsContainer", GetType(Boolean))
    ' This column is mapped by name like the others, so the name in BULK_MERGE_MODIFIED_FLAG_FIELD
    ' must exist in [#Source] for the upload to succeed.
    tblMerge.Columns.Add(BULK_MERGE_MODIFIED_FLAG_FIELD, GetType(Boolean))
    Return tblMerge

  End Function
  ''' <summary>
  ''' Key-only shape for BulkDelete, matching the single column of the delete version of [#Source].
  ''' </summary>
  Protected Shared Function CreateBulkDeleteTable() As DataTable

    Dim tblDelete As DataTable

    tblDelete = New DataTable("ProductAdditional")
    tblDelete.Columns.Add("ProductAdditionalID", GetType(Guid))
    Return tblDelete

  End Function
#End Region

#Region " Data Access "

  ''' <summary>
  ''' Returns the first column of the first row, as ExecuteScalar does. For SELECT COUNT(*), exactly
  ''' one row always comes back.
  ''' </summary>
  Protected Shared Function LoadFromScalar(ByVal scCommand As SqlClient.SqlCommand) As Object

    Return scCommand.ExecuteScalar()

  End Function
  ''' <summary>
  ''' Builds at most one record. Only the first row is read, any further rows are ignored, and an
  ''' empty result gives Nothing.
  ''' </summary>
  Protected Shared Function LoadFromCommand(
      ByVal scCommand As SqlClient.SqlCommand
    ) As DbPcsProductAdditional

    Dim dbrReturn As DbPcsProductAdditional = Nothing
    Using dtrReader As SqlClient.SqlDataReader = scCommand.ExecuteReader()
      Try
        If dtrReader.Read() Then
          dbrReturn = New DbPcsProductAdditional(dtrReader)
        End If
      Finally
        dtrReader.Close()
      End Try
    End Using

    Return dbrReturn

  End Function
  ''' <summary>
  ''' Builds one record per row, in reader order. The command still belongs to the caller, which
  ''' disposes it through its Using block.
  ''' </summary>
  Protected Shared Function LoadFromCommandList(
      ByVal scCommand As SqlClient.SqlCommand
    ) As List(Of DbPcsProductAdditional)

    Dim lstLoadedItems As New List(Of DbPcsProductAdditional)
    Using dtrReader As SqlClient.SqlDataReader = scCommand.ExecuteReader()
      Try
        Do While dtrReader.Read()
          lstLoadedItems.Add(New DbPcsProductAdditional(dtrReader))
        Loop
      Finally
        dtrReader.Close()
      End Try
    End Using

    Return lstLoadedItems

  End Function
  ''' <summary>
  ''' Builds a typed parameter that already carries its value. Single-byte text types are switched
  ''' to their Unicode forms, so strings bind as Unicode: VarChar becomes NVarChar, and a type such
  ''' as UniqueIdentifier passes through unchanged.
  ''' </summary>
  Protected Shared Function CreateParam(
      ByVal strName As String,
      ByVal sdtType As SqlDbType,
      ByVal objValue As Object
    ) As SqlClient.SqlParameter

    ' translate text based param types into the correct nchar types
    Select Case sdtType
      Case SqlDbType.Char
        sdtType = SqlDbType.NChar
      Case SqlDbType.VarChar
        sdtType = SqlDbType.NVarChar
      Case SqlDbType.Text
        sdtType = SqlDbType.NText
    End Select

    Return New SqlClient.SqlParameter(strName, sdtType) With {.Value = objValue}

  End Function

  ''' <summary>
  ''' Builds a COUNT(*) over the table with optional filter clauses; the caller owns and must
  ''' dispose the returned command.
  ''' </summary>
  Protected Shared Function CreateCount(
      ByVal astrWhere() As String,
      ByVal aspParams() As SqlClient.SqlParameter,
      ByVal scConnection As SqlClient.SqlConnection,
      ByVal stTransaction As SqlClient.SqlTransaction
    ) As SqlClient.SqlCommand

    Dim scCommand As SqlClient.SqlCommand
    Dim strSQL As String

    strSQL = "SELECT COUNT(*)" & vbNewLine
    strSQL &= "FROM [ProductAdditional]"
    ' Each clause is wrapped in parentheses and joined with AND, so {A = 1, B = 2 OR C = 3}
    ' becomes WHERE (A = 1) AND (B = 2 OR C = 3), and an OR cannot bind across clauses. Clauses
    ' are inserted as raw SQL text, so values belong in aspParams.
    If astrWhere IsNot Nothing AndAlso astrWhere.Length > 0 Then _
      strSQL &= vbNewLine & "WHERE (" & String.Join(")" & vbNewLine & "AND (", astrWhere) & ")"
    scCommand = New SqlClient.SqlCommand(strSQL, scConnection, stTransaction)
    scCommand.CommandTimeout = SQLTIMEOUT
    If aspParams IsNot Nothing AndAlso aspParams.Length > 0 Then _
      scCommand.Parameters.AddRange(aspParams)
    Return scCommand

  End Function
  Protected Shared Function CreateSelect(
      ByVal astrWhere() As String,
      ByVal aspParams() As SqlClient.SqlParameter,
      ByVal astrSort() As String,
      ByVal scConnection As SqlClient.SqlConnection,
      ByVal stTransaction As SqlClient.SqlTransaction
    ) As SqlClient.SqlCommand

    ' Passing -1 selects the form without a row limit.
    Return CreateSelect(astrWhere, aspParams, astrSort, -1, scConnection, stTransaction)

  End Function
  Protected Shared Function CreateSelect(
      ByVal astrWhere() As String,
      ByVal aspParams() As SqlClient.SqlParameter,
      ByVal astrSort() As String,
      ByVal intLimit As Integer,
      ByVal scConnection As SqlClient.SqlConnection,
      ByVal stTransaction As SqlClient.SqlTransaction
    ) As SqlClient.SqlCommand

    Dim scCommand As SqlClient.SqlCommand
    Dim strSQL As String

    ' A negative limit omits TOP entirely. A limit of 0 yields TOP (0) and an empty result, and 10
    ' yields SELECT TOP (10) followed by the column list.
    If intLimit < 0 Then
      strSQL = "SELECT "
    Else
      strSQL = "SELECT TOP (" & intLimit & ") "
    End If
    strSQL &= "[ProductAdditionalID], [ProductLogDateTime], [ProductCode], [FreightCost], [ProductCoOLPercentage], [ProductCoOLDescription], [ProductCoOLLogo], [ProductAdditionalLabelName1], [ProductAdditionalLabelName2], [ProductCreated], [VehicleID], [ProductWastePercentage], [ProductPurchaseWB], [ProductEnableSelection], [ProductOrderType], [ProductTraceble], [ProductPurchaseGLCode], [ProductPackagingPod], [ProductPackagingTray], [ProductPackagingFilm], [ProductBinNo], [ProductCostPrice], [ProductPOZeroValue], [ProductDefaultLocationID], [ProductOnCost], [ProductPackPerBag], [ProductAtriaSync], [ProductPrintLabel], [ProductBagSize], [ProductAveWeight], [ProductOrganic], [ProductPriority], [ProductStarRating], [ProductIsContainer]" & vbNewLine
    strSQL &= "FROM [ProductAdditional]"
    If astrWhere IsNot Nothing AndAlso astrWhere.Length > 0 Then _
      strSQL &= vbNewLine & "WHERE (" & String.Join(")" & vbNewLine & "AND (", astrWhere) & ")"
    ' Sort terms are joined with commas in the given order, for example [ProductCode],
    ' [ProductCreated] DESC. Without them, row order is not defined, and TOP then returns
    ' whichever rows the server picks.
    If astrSort IsNot Nothing AndAlso astrSort.Length > 0 Then _
      strSQL &= vbNewLine & "ORDER BY " & String.Join(", ", astrSort)
    scCommand = New SqlClient.SqlCommand(strSQL, scConnection, stTransaction)
    scCommand.CommandTimeout = SQLTIMEOUT
    If aspParams IsNot Nothing AndAlso aspParams.Length > 0 Then _
      scCommand.Parameters.AddRange(aspParams)
    Return scCommand

  End Function

  ''' <summary>
  ''' Builds an INSERT covering every column, the key included, and declares the 34 typed parameters
  ''' without values; SetParamsInsert fills them before execution. Each parameter name must match
  ''' its entry in the VALUES list exactly.
  ''' </summary>
  Protected Shared Function CreateInsert(
      ByVal scConnection As SqlClient.SqlConnection,
      ByVal stTransaction As SqlClient.SqlTransaction
    ) As SqlClient.SqlCommand

    Dim strSQL As String
    Dim scCommand As SqlClient.SqlCommand

    strSQL = "INSERT INTO [ProductAdditional] ([ProductAdditionalID], [ProductLogDateTime], [ProductCode], [FreightCost], [ProductCoOLPercentage], [ProductCoOLDescription], [ProductCoOLLogo], [ProductAdditionalLabelName1], [ProductAdditionalLabelName2], [ProductCreated], [VehicleID], [ProductWastePercentage], [ProductPurchaseWB], [ProductEnableSelection], [ProductOrderType], [ProductTraceble], [ProductPurchaseGLCode], [ProductPackagingPod], [ProductPackagingTray], [ProductPackagingFilm], [ProductBinNo], [ProductCostPrice], [ProductPOZeroValue], [ProductDefaultLocationID], [ProductOnCost], [ProductPackPerBag], [ProductAtriaSync], [ProductPrintLabel], [ProductBagSize], [ProductAveWeight], [ProductOrganic], [ProductPriority], [ProductStarRating], [ProductIsContainer])" & vbNewLine
    strSQL &= "VALUES (@ProductAdditionalID, @ProductLogDateTime, @ProductCode, @FreightCost, @ProductCoOLPercentage, @ProductCoOLDescription, @ProductCoOLLogo, @ProductAdditionalLabelName1, @ProductAdditionalLabelName2, @ProductCreated, @VehicleID, @ProductWastePercentage, @ProductPurchaseWB, @ProductEnableSelection, @ProductOrderType, @ProductTraceble, @ProductPurchaseGLCode, @ProductPackagingPod, @ProductPackagingTray, @ProductPackagingFilm, @ProductBinNo, @ProductCostPrice, @ProductPOZeroValue, @ProductDefaultLocationID, @ProductOnCost, @ProductPackPerBag, @ProductAtriaSync, @ProductPrintLabel, @ProductBagSize, @ProductAveWeight, @ProductOrganic, @ProductPriority, @ProductStarRating, @ProductIsContainer)"
    scCommand = New SqlClient.SqlCommand(strSQL, scConnection, stTransaction)
    scCommand.CommandTimeout = SQLTIMEOUT
    With scCommand.Parameters
      .Add("@ProductAdditionalID", SqlDbType.UniqueIdentifier)
      .Add("@ProductLogDateTime", SqlDbType.DateTime)
      .Add("@ProductCode", SqlDbType.NVarChar)
      .Add("@FreightCost", SqlDbType.Decimal)
      .Add("@ProductCoOLPercentage", SqlDbType.Int)
      .Add("@ProductCoOLDescription", SqlDbType.NVarChar)
      .Add("@ProductCoOLLogo", SqlDbType.Bit)
      .Add("@ProductAdditionalLabelName1", SqlDbType.NVarChar)
      .Add("@ProductAdditionalLabelName2", SqlDbType.NVarChar)
      .Add("@ProductCreated", SqlDbType.DateTime)
      .Add("@VehicleID", SqlDbType.Decimal)
      .Add("@ProductWastePercentage", SqlDbType.Decimal)
      .Add("@ProductPurchaseWB", SqlDbType.Bit)
      .Add("@ProductEnableSelection", SqlDbType.Bit)
      .Add("@ProductOrderType", SqlDbType.NVarChar)
      .Add("@ProductTraceble", SqlDbType.Bit)
      .Add("@ProductPurchaseGLCode", SqlDbType.NVarChar)
      .Add("@ProductPackagingPod", SqlDbType.Bit)
      .Add("@ProductPackagingTray", SqlDbType.Bit)
      .Add("@ProductPackagingFilm", SqlDbType.Bit)
      .Add("@ProductBinNo", SqlDbType.NVarChar)
      .Add("@ProductCostPrice", SqlDbType.Decimal)
      .Add("@ProductPOZeroValue", SqlDbType.Bit)
      .Add("@ProductDefaultLocationID", SqlDbType.BigInt)
      .Add("@ProductOnCost", SqlDbType.Decimal)
      .Add("@ProductPackPerBag", SqlDbType.Decimal)
      .Add("@ProductAtriaSync", SqlDbType.Bit)
      .Add("@ProductPrintLabel", SqlDbType.Bit)
      .Add("@ProductBagSize", SqlDbType.NVarChar)
      .Add("@ProductAveWeight", SqlDbType.Decimal)
      .Add("@ProductOrganic", SqlDbType.Bit)
      .Add("@ProductPriority", SqlDbType.Int)
      .Add("@ProductStarRating", SqlDbType.Decimal)
      .Add("@ProductIsContainer", SqlDbType.Bit)
    End With
    Return scCommand

  End Function
  Protected Shared Function CreateUpdate(
      ByVal scConnection As SqlClient.SqlConnection,
      ByVal stTransaction As SqlClient.SqlTransaction
    ) As SqlClient.SqlCommand

    Dim strSQL As String
    Dim scCommand As SqlClient.SqlCommand

    strSQL = "UPDATE [ProductAdditional]" & vbNewLine
    strSQL &= "SET [ProductLogDateTime] = @ProductLogDateTime, [ProductCode] = @ProductCode, [FreightCost] = @FreightCost, [ProductCoOLPercentage] = @ProductCoOLPercentage, [ProductCoOLDescription] = @ProductCoOLDescription, [ProductCoOLLogo] = @ProductCoOLLogo, [ProductAdditionalLabelName1] = @ProductAdditionalLabelName1, [ProductAdditionalLabelName2] = @ProductAdditionalLabelName2, [ProductCreated] = @ProductCreated, [VehicleID] = @VehicleID, [ProductWastePercentage] = @ProductWastePercentage, [ProductPurchaseWB] = @ProductPurchaseWB, [ProductEnableSelection] = @ProductEnableSelection, [ProductOrderType] = @ProductOrderType, [ProductTraceble] = @ProductTraceble, [ProductPurchaseGLCode] = @ProductPurchaseGLCode, [ProductPackagingPod] = @ProductPackagingPod, [ProductPackagingTray] = @ProductPackagingTray, [ProductPackagingFilm] = @ProductPackagingFilm, [ProductBinNo] = @ProductBinNo, [ProductCostPrice] = @ProductCostPrice, [ProductPOZeroValue] = @ProductPOZeroValue, [ProductDefaultLocationID] = @ProductDefaultLocationID, [ProductOnCost] = @ProductOnCost, [ProductPackPerBag] = @ProductPackPerBag, [ProductAtriaSync] = @ProductAtriaSync, [ProductPrintLabel] = @ProductPrintLabel, [ProductBagSize] = @ProductBagSize, [ProductAveWeight] = @ProductAveWeight, [ProductOrganic] = @ProductOrganic, [ProductPriority] = @ProductPriority, [ProductStarRating] = @ProductStarRating, [ProductIsContainer] = @ProductIsContainer" & vbNewLine
    strSQL &= "WHERE ([ProductAdditionalID] = @ProductAdditionalID)"
    scCommand = New SqlClient.SqlCommand(strSQL, scConnection, stTransaction)
    scCommand.CommandTimeout = SQLTIMEOUT
    With scCommand.Parameters
      .Add("@ProductAdditionalID", SqlDbType.UniqueIdentifier)
      .Add("@ProductLogDateTime", SqlDbType.DateTime)
      .Add("@ProductCode", SqlDbType.NVarChar)
      .Add("@FreightCost", SqlDbType.Decimal)
      .Add("@ProductCoOLPercentage", SqlDbType.Int)
      .Add("@ProductCoOLDescription", SqlDbType.NVarChar)
      .Add("@ProductCoOLLogo", SqlDbType.Bit)
      .Add("@ProductAdditionalLabelName1", SqlDbType.NVarChar)
      .Add("@ProductAdditionalLabelName2", SqlDbType.NVarChar)
      .Add("@ProductCreated", SqlDbType.DateTime)
      .Add("@VehicleID", SqlDbType.Decimal)
      .Add("@ProductWastePercentage", SqlDbType.Decimal)
      .Add("@ProductPurchaseWB", SqlDbType.Bit)
      .Add("@ProductEnableSelection", SqlDbType.Bit)
      .Add("@ProductOrderType", SqlDbType.NVarChar)
      .Add("@ProductTraceble", SqlDbType.Bit)
      .Add("@ProductPurchaseGLCode", SqlDbType.NVarChar)
      .Add("@ProductPackagingPod", SqlDbType.Bit)
      .Add("@ProductPackagingTray", SqlDbType.Bit)
      .Add("@ProductPackagingFilm", SqlDbType.Bit)
      .Add("@ProductBinNo", SqlDbType.NVarChar)
      .Add("@ProductCostPrice", SqlDbType.Decimal)
      .Add("@ProductPOZeroValue", SqlDbType.Bit)
      .Add("@ProductDefaultLocationID", SqlDbType.BigInt)
      .Add("@ProductOnCost", SqlDbType.Decimal)
      .Add("@ProductPackPerBag", SqlDbType.Decimal)
      .Add("@ProductAtriaSync", SqlDbType.Bit)
      .Add("@ProductPrintLabel", SqlDbType.Bit)
      .Add("@ProductBagSize", SqlDbType.NVarChar)
      .Add("@ProductAveWeight", SqlDbType.Decimal)
      .Add("@ProductOrganic", SqlDbType.Bit)
      .Add("@ProductPriority", SqlDbType.Int)
      .Add("@ProductStarRating", SqlDbType.Decimal)
      .Add("@ProductIsContainer", SqlDbType.Bit)
    End With
    Return scCommand

  End Function
  ''' <summary>
  ''' Builds a DELETE by key only; SetParamsDelete fills its single parameter before execution.
  ''' </summary>
  Protected Shared Function CreateDelete(
      ByVal scConnection As SqlClient.SqlConnection,
      ByVal stTransaction As SqlClient.SqlTransaction
    ) As SqlClient.SqlCommand

    Dim strSQL As String
    Dim scCommand As SqlClient.SqlCommand

    strSQL = "DELETE FROM [ProductAdditional]" & vbNewLine
    strSQL &= "WHERE [ProductAdditionalID] = @ProductAdditionalID"
    scCommand = New SqlClient.SqlCommand(strSQL, scConnection, stTransaction)
    scCommand.CommandTimeout = SQLTIMEOUT
    With scCommand.Parameters
      .Add("@ProductAdditionalID", SqlDbType.UniqueIdentifier)
    End With
    Return scCommand

  End Function
#End Region

End Class
