' Maps rows of the PaymentTerms table on SQL Server to objects. Each instance holds one row's five
' columns and tracks whether it is new or has unsaved edits, and its setters raise
' PropertyChanged. Shared loaders build SQL text through CreateSelect or CreateCount and turn each
' reader row into an instance. Single-record Save runs an INSERT that returns the generated ID, or
' an UPDATE keyed by ID. List operations bulk-copy rows into the session temp table #Source and
' then run a MERGE or a join DELETE against it, so the table is created first and dropped last;
' each Async method repeats its synchronous twin step for step.
Imports System.ComponentModel
Imports System.Data.SqlClient

Public Class DbSmsPaymentTerms
	Implements INotifyPropertyChanged
	''' <summary>
	''' CommandTimeout counts seconds, so every command built here may run for up to 30000 seconds
	''' (about eight hours twenty minutes) before it times out.
	''' </summary>
	Public Const SQLTIMEOUT As Integer = 30000
	''' <summary>
	''' Names the flag column shared by #Source and the bulk DataTable. MERGE updates a matched row
	''' only when this column is 1, so unchanged records uploaded by Sync leave their rows
	''' untouched.
	''' </summary>
	Protected Const BULK_MERGE_MODIFIED_FLAG_FIELD As String = "__MODIFIED__"
	''' <summary>
	''' Bracketed column names in the same order CreateSelect lists them, which is also the ordinal
	''' order the protected reader constructor depends on.
	''' </summary>
	Public Shared ReadOnly EscapedSelectFields As String() = {"[PaymentTermID]", "[PaymentTermCode]", "[PaymentTermDescription]", "[PaymentTermCreditDays]", "[PaymentTermActive]"}
	''' <summary>
	''' Parallel to EscapedSelectFields. The two string columns carry their character limits, 50 and
	''' 250, and the integer and bit columns carry Nothing.
	''' </summary>
	Public Shared ReadOnly FieldLengths As Integer?() = {Nothing, 50, 250, Nothing, Nothing}
	Public Shared ReadOnly FieldPrecisions As Integer?() = {Nothing, Nothing, Nothing, Nothing, Nothing}
	Public Shared ReadOnly FieldLength_PaymentTermCode As Integer = 50
	Public Shared ReadOnly FieldLength_PaymentTermDescription As Integer = 250
	Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
	Private m_intPaymentTermID As Integer
	Private m_strPaymentTermCode As String
	Private m_strPaymentTermDescription As String
	Private m_intPaymentTermCreditDays As Integer?
	Private m_blnPaymentTermActive As Boolean?
	''' <summary>
	''' The ID setter raises PropertyChanged but leaves m_blnIsDirty alone, because the ID only
	''' selects the row: UPDATE never writes it. Save and ProcessMerge store server-generated IDs
	''' through this property, so listeners see them.
	''' </summary>
	Public Property PaymentTermID() As Integer
		Get
			Return m_intPaymentTermID
		End Get
		Set
			If Not Object.Equals(m_intPaymentTermID, Value) Then
				m_intPaymentTermID = Value
				RaisePropertyChanged("PaymentTermID")
			End If
		End Set
	End Property
	Public Property PaymentTermCode() As String
		Get
			Return m_strPaymentTermCode
		End Get
		Set
			' Object.Equals copes with Nothing on either side and compares strings by value.
			' Assigning the current value therefore neither marks the record dirty nor raises the
			' event.
			If Not Object.Equals(m_strPaymentTermCode, Value) Then
				m_strPaymentTermCode = Value
				m_blnIsDirty = True
				RaisePropertyChanged("PaymentTermCode")
			End If
		End Set
	End Property
	Public Property PaymentTermDescription() As String
		Get
			Return m_strPaymentTermDescription
		End Get
		Set
			If Not Object.Equals(m_strPaymentTermDescription, Value) Then
				m_strPaymentTermDescription = Value
				m_blnIsDirty = True
				RaisePropertyChanged("PaymentTermDescription")
			End If
		End Set
	End Property
	Public Property PaymentTermCreditDays() As Integer?
		Get
			Return m_intPaymentTermCreditDays
		End Get
		Set
			' Boxing an empty Integer? gives Nothing, so Nothing-to-Nothing counts as equal here,
			' while Nothing-to-0 counts as a change and marks the record dirty.
			If Not Object.Equals(m_intPaymentTermCreditDays, Value) Then
				m_intPaymentTermCreditDays = Value
				m_blnIsDirty = True
				RaisePropertyChanged("PaymentTermCreditDays")
			End If
		End Set
	End Property
	Public Property PaymentTermActive() As Boolean?
		Get
			Return m_blnPaymentTermActive
		End Get
		Set
			If Not Object.Equals(m_blnPaymentTermActive, Value) Then
				m_blnPaymentTermActive = Value
				m_blnIsDirty = True
				RaisePropertyChanged("PaymentTermActive")
			End If
		End Set
	End Property
	''' <summary>
	''' True only for instances made with the public parameterless constructor. Reader-built
	''' instances start False, so Save updates them instead of inserting.
	''' </summary>
	Private m_blnIsNew As Boolean
	''' <summary>
	''' Set by every data setter except the ID setter, and cleared after a successful save.
	''' SetRowMerge also copies it into the __MODIFIED__ column that gates MERGE updates.
	''' </summary>
	Private m_blnIsDirty As Boolean
	Public Sub New()
		m_blnIsNew = True
	End Sub
	''' <summary>
	''' Reads fixed ordinals 0 to 4, so it needs the column order that CreateSelect emits. The ID is
	''' read with no DBNull check, and IsNew and IsDirty stay False.
	''' </summary>
	Protected Sub New(drReader As SqlDataReader)
		m_intPaymentTermID = drReader(0)
		m_strPaymentTermCode = If(drReader.IsDBNull(1), Nothing, drReader(1))
		m_strPaymentTermDescription = If(drReader.IsDBNull(2), Nothing, drReader(2))
		' DirectCast(Nothing, Integer?) makes If(...) infer Integer? for both branches. With a
		' bare Nothing the result type would be Integer, and a NULL column would load as 0 instead
		' of Nothing.
		m_intPaymentTermCreditDays = If(drReader.IsDBNull(3), DirectCast(Nothing, Integer?), CInt(drReader(3)))
		m_blnPaymentTermActive = If(drReader.IsDBNull(4), DirectCast(Nothing, Boolean?), CBool(drReader(4)))
	End Sub
	''' <summary>
	''' Use this constructor for queries whose columns come in any order or under a prefix. A field
	''' whose ordinal is -1 is skipped and keeps its default, 0 or Nothing.
	''' </summary>
	Public Sub New(drReader As SqlDataReader, oOrdinals As Ordinals)
		If oOrdinals.FieldPaymentTermID > -1 Then m_intPaymentTermID = drReader(oOrdinals.FieldPaymentTermID)
		If oOrdinals.FieldPaymentTermCode > -1 Then m_strPaymentTermCode = If(drReader.IsDBNull(oOrdinals.FieldPaymentTermCode), Nothing, drReader(oOrdinals.FieldPaymentTermCode))
		If oOrdinals.FieldPaymentTermDescription > -1 Then m_strPaymentTermDescription = If(drReader.IsDBNull(oOrdinals.FieldPaymentTermDescription), Nothing, drReader(oOrdinals.FieldPaymentTermDescription))
		If oOrdinals.FieldPaymentTermCreditDays > -1 Then m_intPaymentTermCreditDays = If(drReader.IsDBNull(oOrdinals.FieldPaymentTermCreditDays), DirectCast(Nothing, Integer?), CInt(drReader(oOrdinals.FieldPaymentTermCreditDays)))
		If oOrdinals.FieldPaymentTermActive > -1 Then m_blnPaymentTermActive = If(drReader.IsDBNull(oOrdinals.FieldPaymentTermActive), DirectCast(Nothing, Boolean?), CBool(drReader(oOrdinals.FieldPaymentTermActive)))
	End Sub
	''' <summary>
	''' Resolves column positions once per reader, so building many rows from one result set repeats
	''' no name lookups.
	''' </summary>
	Public NotInheritable Class Ordinals
		Public FieldPaymentTermID As Integer
		Public FieldPaymentTermCode As Integer
		Public FieldPaymentTermDescription As Integer
		Public FieldPaymentTermCreditDays As Integer
		Public FieldPaymentTermActive As Integer
		''' <summary>
		''' Reader names are lowercased before the search but the prefix is not, so a prefix must be
		''' given in lowercase. For example, "pt_" finds a column named "PT_PaymentTermCode".
		''' IndexOf returns the first match, or -1 when the column is absent.
		''' </summary>
		Public Sub New(drReader As SqlDataReader, Optional strFieldPrefix As String = Nothing)
			Dim lstFields As [List](Of String) = New [List](Of String)()
			For intIndex As Integer = 0 To drReader.FieldCount - 1
				lstFields.Add(drReader.GetName(intIndex).ToLower())
			Next
			FieldPaymentTermID = lstFields.IndexOf((If(strFieldPrefix, String.Empty) & "paymenttermid"))
			FieldPaymentTermCode = lstFields.IndexOf((If(strFieldPrefix, String.Empty) & "paymenttermcode"))
			FieldPaymentTermDescription = lstFields.IndexOf((If(strFieldPrefix, String.Empty) & "paymenttermdescription"))
			FieldPaymentTermCreditDays = lstFields.IndexOf((If(strFieldPrefix, String.Empty) & "paymenttermcreditdays"))
			FieldPaymentTermActive = lstFields.IndexOf((If(strFieldPrefix, String.Empty) & "paymenttermactive"))
		End Sub
	End Class
	Protected Sub RaisePropertyChanged(strPropertyName As String)
		RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(strPropertyName))
	End Sub
	''' <summary>
	''' Parameter indexes 0 to 3 follow the order in which CreateInsert adds them. Any Nothing value
	''' is sent as DBNull, which stores SQL NULL.
	''' </summary>
	Protected Sub SetParamsInsert(scCommand As SqlCommand)
		scCommand.Parameters(0).Value = If(m_strPaymentTermCode, DirectCast(DBNull.Value, Object))
		scCommand.Parameters(1).Value = If(m_strPaymentTermDescription, DirectCast(DBNull.Value, Object))
		scCommand.Parameters(2).Value = If(m_intPaymentTermCreditDays, DirectCast(DBNull.Value, Object))
		scCommand.Parameters(3).Value = If(m_blnPaymentTermActive, DirectCast(DBNull.Value, Object))
	End Sub
	Protected Sub SetParamsUpdate(scCommand As SqlCommand)
		scCommand.Parameters(0).Value = m_intPaymentTermID
		scCommand.Parameters(1).Value = If(m_strPaymentTermCode, DirectCast(DBNull.Value, Object))
		scCommand.Parameters(2).Value = If(m_strPaymentTermDescription, DirectCast(DBNull.Value, Object))
		scCommand.Parameters(3).Value = If(m_intPaymentTermCreditDays, DirectCast(DBNull.Value, Object))
		scCommand.Parameters(4).Value = If(m_blnPaymentTermActive, DirectCast(DBNull.Value, Object))
	End Sub
	Protected Sub SetParamsDelete(scCommand As SqlCommand)
		scCommand.Parameters(0).Value = m_intPaymentTermID
	End Sub
	''' <summary>
	''' Cells 0 to 5 follow the column order of CreateBulkMergeTable. A record never saved carries
	''' ID 0 here, so MERGE inserts it as long as the table has no row with ID 0.
	''' </summary>
	Protected Sub SetRowMerge(drRow As DataRow)
		drRow(0) = m_intPaymentTermID
		drRow(1) = If(m_strPaymentTermCode, DirectCast(DBNull.Value, Object))
		drRow(2) = If(m_strPaymentTermDescription, DirectCast(DBNull.Value, Object))
		drRow(3) = If(m_intPaymentTermCreditDays, DirectCast(DBNull.Value, Object))
		drRow(4) = If(m_blnPaymentTermActive, DirectCast(DBNull.Value, Object))
		' The flag cell is always filled because #Source declares __MODIFIED__ NOT NULL, and a
		' null there would make the bulk copy fail.
		drRow(5) = m_blnIsDirty
	End Sub
	Protected Sub SetRowDelete(drRow As DataRow)
		drRow(0) = m_intPaymentTermID
	End Sub
	''' <summary>
	''' COUNT(*) comes back from the scalar as a boxed int and is converted to the Integer result.
	''' </summary>
	Public Shared Function GetCount(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Integer
		Using scCommand As SqlCommand = CreateCount(Nothing, Nothing, scConnection, stTransaction)
			Return LoadFromScalar(scCommand)
		End Using
	End Function
	''' <summary>
	''' No filter and no ORDER BY, so the list follows whatever order the server returns.
	''' </summary>
	Public Shared Function LoadAll(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As [List](Of DbSmsPaymentTerms)
		Using scCommand As SqlCommand = CreateSelect(Nothing, Nothing, Nothing, scConnection, stTransaction)
			Return LoadFromCommandList(scCommand)
		End Using
	End Function
	''' <summary>
	''' Returns Nothing when no row has this ID.
	''' </summary>
	Public Shared Function LoadByID(
	intPaymentTermID As Integer,
	scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As DbSmsPaymentTerms
		Using scCommand As SqlCommand = CreateSelect(New String() {"[PaymentTermID] = @PaymentTermID"}, New SqlParameter() {
		CreateParam("@PaymentTermID", SqlDbType.Int, intPaymentTermID)}, Nothing, scConnection, stTransaction)
			Return LoadFromCommand(scCommand)
		End Using
	End Function
	''' <summary>
	''' Inserts when new and updates when dirty; a record that is neither is not sent to the server.
	''' Flags are cleared only after the command finishes, so an exception leaves the record new or
	''' dirty and a retry sends it again.
	''' </summary>
	Public Sub Save(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing)
		If m_blnIsNew Then
			Using scCommand As SqlCommand = CreateInsert(scConnection, stTransaction)
				SetParamsInsert(scCommand)
				' ExecuteReader is needed rather than ExecuteNonQuery, because the insert batch
				' ends by selecting the generated ID from @Output.
				Using drReader As SqlDataReader = scCommand.ExecuteReader()
					Try
						If drReader.Read Then
							PaymentTermID = drReader(0)
						End If
					Finally
						drReader.Close()
					End Try
				End Using
				m_blnIsNew = False
				m_blnIsDirty = False
			End Using
		ElseIf m_blnIsDirty Then
			Using scCommand As SqlCommand = CreateUpdate(scConnection, stTransaction)
				SetParamsUpdate(scCommand)
				scCommand.ExecuteNonQuery()
				m_blnIsNew = False
				m_blnIsDirty = False
			End Using
		End If
	End Sub
	''' <summary>
	''' Skips records never saved, since they have no row to delete. The instance's flags are left
	''' as they were.
	''' </summary>
	Public Sub Delete(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing)
		If Not m_blnIsNew Then
			Using scCommand As SqlCommand = CreateDelete(scConnection, stTransaction)
				SetParamsDelete(scCommand)
				scCommand.ExecuteNonQuery()
			End Using
		End If
	End Sub
	''' <summary>
	''' Sends only new or dirty records, and runs MERGE with insert and update but no delete, so
	''' table rows missing from the list stay. An empty list still creates and drops #Source and
	''' returns all-zero Changes.
	''' </summary>
	Public Shared Function Save(lstRecords As [List](Of DbSmsPaymentTerms), scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Changes
		Dim lstChangedRecords As LinkedList(Of DbSmsPaymentTerms) = New LinkedList(Of DbSmsPaymentTerms)()
		For Each oRecord As DbSmsPaymentTerms In lstRecords
			If oRecord.m_blnIsNew OrElse oRecord.m_blnIsDirty Then
				lstChangedRecords.AddLast(oRecord)
			End If
		Next
		Return BulkMerge(lstChangedRecords.ToArray(), True, True, False, scConnection, stTransaction)
	End Function
	''' <summary>
	''' Uploads every record and enables NOT MATCHED BY SOURCE with no partition, so each table row
	''' whose ID is absent from the list is deleted. For example, with table IDs 1, 2 and 3 and a
	''' list holding ID 1 plus one new record, rows 2 and 3 are deleted, the new record is inserted,
	''' and row 1 is updated only if it is dirty. An empty list deletes every row.
	''' </summary>
	Public Shared Function Sync(lstRecords As [List](Of DbSmsPaymentTerms), scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Changes
		Return BulkMerge(lstRecords.ToArray(), True, True, True, scConnection, stTransaction)
	End Function
	''' <summary>
	''' Returns the number of rows the server deleted, which is lower than the list count when some
	''' IDs are not in the table. The records' flags are not changed.
	''' </summary>
	Public Shared Function Delete(lstRecords As [List](Of DbSmsPaymentTerms), scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Integer
		Return BulkDelete(lstRecords.ToArray(), scConnection, stTransaction)
	End Function
	''' <summary>
	''' Runs in a fixed order: create #Source, upload, merge, drop. Creation sits outside the Try,
	''' so if it fails there is nothing to drop. Errors are caught and rethrown after Finally. When
	''' an error happens inside a caller's transaction the drop is skipped, and #Source stays until
	''' that transaction is rolled back or the session ends.
	''' </summary>
	Protected Shared Function BulkMerge(atRecords As DbSmsPaymentTerms(), blnInsert As Boolean, blnUpdate As Boolean, blnDelete As Boolean, scConnection As SqlConnection, stTransaction As SqlTransaction) As Changes
		Dim oChanges As Changes
		Dim oError As Exception = Nothing
		CreateMergeSourceTempTable(scConnection, stTransaction)
		Try
			UploadMergeRecordsToTemp(atRecords, scConnection, stTransaction)
			Using scMerge As SqlCommand = CreateBulkMerge(blnInsert, blnUpdate, blnDelete, Nothing, scConnection, stTransaction)
				oChanges = ProcessMerge(atRecords, scMerge, scConnection, stTransaction)
			End Using
		Catch oException As Exception
			oError = oException
		Finally
			If oError Is Nothing OrElse stTransaction Is Nothing Then
				DropSourceTempTable(scConnection, stTransaction)
			End If
		End Try
		If oError IsNot Nothing Then Throw oError
		' Flags are reset only after the merge succeeds. Every uploaded record is reset, including
		' unchanged ones passed to Sync.
		For Each oRecord As DbSmsPaymentTerms In atRecords
			oRecord.m_blnIsNew = False
			oRecord.m_blnIsDirty = False
		Next
		Return oChanges
	End Function
	''' <summary>
	''' Follows BulkMerge's pattern with a one-column #Source and a join DELETE. A repeated ID in
	''' the list still deletes its row only once.
	''' </summary>
	Protected Shared Function BulkDelete(atRecords As DbSmsPaymentTerms(), scConnection As SqlConnection, stTransaction As SqlTransaction) As Integer
		Dim intRecordsAffected As Integer
		Dim oError As Exception = Nothing
		CreateDeleteSourceTempTable(scConnection, stTransaction)
		Try
			Using dtBulk As DataTable = CreateBulkDeleteTable()
				Dim drRow As DataRow
				For Each oRecord As DbSmsPaymentTerms In atRecords
					drRow = dtBulk.NewRow()
					oRecord.SetRowDelete(drRow)
					dtBulk.Rows.Add(drRow)
				Next
				' The bulk copy is enlisted in the same transaction as the commands around it.
				' Mapping columns by name makes only the names, not the positions, of the
				' DataTable and #Source columns matter.
				Using scBulkCopy As New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)
					scBulkCopy.DestinationTableName = "#Source"
					For Each oColumn As DataColumn In dtBulk.Columns
						scBulkCopy.ColumnMappings.Add(New SqlBulkCopyColumnMapping(oColumn.ColumnName, oColumn.ColumnName))
					Next
					scBulkCopy.WriteToServer(dtBulk)
				End Using
			End Using
			Using scDelete As SqlCommand = CreateBulkDelete(scConnection, stTransaction)
				intRecordsAffected = scDelete.ExecuteNonQuery()
			End Using
		Catch oException As Exception
			oError = oException
		Finally
			If oError Is Nothing OrElse stTransaction Is Nothing Then
				DropSourceTempTable(scConnection, stTransaction)
			End If
		End Try
		If oError IsNot Nothing Then Throw oError
		Return intRecordsAffected
	End Function
	Protected Shared Function ProcessMerge(atRecords As DbSmsPaymentTerms(), scMerge As SqlCommand, scConnection As SqlConnection, stTransaction As SqlTransaction) As Changes
		Dim intInserted As Integer
		Dim intUpdated As Integer
		Dim intDeleted As Integer
		Using drReader As SqlDataReader = scMerge.ExecuteReader()
			Try
				Do While drReader.Read()
					' A deleted row has no source row, so its record index is NULL and nothing is
					' written back, but it is still counted as a delete.
					If Not drReader.IsDBNull(2) Then
						atRecords(drReader(2)).PaymentTermID = drReader(0)
					End If
					' $action yields upper-case INSERT, UPDATE or DELETE. Lowercasing it lets the
					' plain lower-case cases match.
					Select Case CStr(drReader(1)).ToLower()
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
	''' Builds one DataTable row per record in array order. #Source's IDENTITY(0, 1) column is not
	''' mapped, so the server numbers the rows 0, 1, 2 and so on, and ProcessMerge uses those
	''' numbers as indexes into atRecords.
	''' </summary>
	Protected Shared Sub UploadMergeRecordsToTemp(atRecords As DbSmsPaymentTerms(), scConnection As SqlConnection, stTransaction As SqlTransaction)
		Using dtBulk As DataTable = CreateBulkMergeTable()
			Dim drRow As DataRow
			For Each oRecord As DbSmsPaymentTerms In atRecords
				drRow = dtBulk.NewRow()
				oRecord.SetRowMerge(drRow)
				dtBulk.Rows.Add(drRow)
			Next
			Using scBulkCopy As New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)
				scBulkCopy.DestinationTableName = "#Source"
				For Each oColumn As DataColumn In dtBulk.Columns
					scBulkCopy.ColumnMappings.Add(New SqlBulkCopyColumnMapping(oColumn.ColumnName, oColumn.ColumnName))
				Next
				scBulkCopy.WriteToServer(dtBulk)
			End Using
		End Using
	End Sub
	''' <summary>
	''' The string columns are NVARCHAR(MAX), so the upload cannot fail on length; the real table's
	''' 50 and 250 limits apply only when MERGE writes. The temp table is tied to this connection's
	''' session.
	''' </summary>
	Protected Shared Sub CreateMergeSourceTempTable(scConnection As SqlConnection, stTransaction As SqlTransaction)
		Const strSQL As String = "CREATE TABLE [#Source] ([PaymentTermID] INT, [PaymentTermCode] NVARCHAR(MAX), [PaymentTermDescription] NVARCHAR(MAX), [PaymentTermCreditDays] INT, [PaymentTermActive] BIT, [__RecordIndex__] BIGINT IDENTITY(0, 1), [__MODIFIED__] BIT NOT NULL)"
		Using scCreate As New SqlCommand(strSQL, scConnection, stTransaction)
			scCreate.CommandTimeout = SQLTIMEOUT
			scCreate.ExecuteNonQuery()
		End Using
	End Sub
	''' <summary>
	''' Holds only the IDs to delete, filled by BulkDelete and read by the join in CreateBulkDelete.
	''' </summary>
	Protected Shared Sub CreateDeleteSourceTempTable(scConnection As SqlConnection, stTransaction As SqlTransaction)
		Const strSQL As String = "CREATE TABLE [#Source] ([PaymentTermID] INT)"
		Using scCreate As New SqlCommand(strSQL, scConnection, stTransaction)
			scCreate.CommandTimeout = SQLTIMEOUT
			scCreate.ExecuteNonQuery()
		End Using
	End Sub
	''' <summary>
	''' Merge and delete both use the name #Source, so two bulk operations cannot overlap on one
	''' connection: the second CREATE TABLE would fail while the first table exists.
	''' </summary>
	Protected Shared Sub DropSourceTempTable(scConnection As SqlConnection, stTransaction As SqlTransaction)
		Const strSQL As String = "DROP TABLE [#Source]"
		Using scCreate As New SqlCommand(strSQL, scConnection, stTransaction)
			scCreate.CommandTimeout = SQLTIMEOUT
			scCreate.ExecuteNonQuery()
		End Using
	End Sub
	''' <summary>
	''' Column names must match #Source exactly, because the bulk copy maps columns by name. The
	''' DataTable's own name is not used by the copy.
	''' </summary>
	Protected Shared Function CreateBulkMergeTable() As DataTable
		Dim dtBulk As New DataTable("PaymentTerms")
		With dtBulk.Columns
			.Add("PaymentTermID", GetType(Integer))
			.Add("PaymentTermCode", GetType(String))
			.Add("PaymentTermDescription", GetType(String))
			.Add("PaymentTermCreditDays", GetType(Integer))
			.Add("PaymentTermActive", GetType(Boolean))
			.Add(BULK_MERGE_MODIFIED_FLAG_FIELD, GetType(Boolean))
		End With
		Return dtBulk
	End Function
	Protected Shared Function CreateBulkDeleteTable() As DataTable
		Dim dtBulk As New DataTable("PaymentTerms")
		With dtBulk.Columns
			.Add("PaymentTermID", GetType(Integer))
		End With
		Return dtBulk
	End Function
	Protected Shared Function LoadFromScalar(scCommand As SqlCommand) As Object
		Return scCommand.ExecuteScalar()
	End Function
	''' <summary>
	''' Reads only the first row, ignores any others, and returns Nothing when the result is empty.
	''' </summary>
	Protected Shared Function LoadFromCommand(scCommand As SqlCommand) As DbSmsPaymentTerms
		Dim oPaymentTerms As DbSmsPaymentTerms = Nothing
		Using drReader As SqlDataReader = scCommand.ExecuteReader()
			Try
				If drReader.Read() Then
					oPaymentTerms = New DbSmsPaymentTerms(drReader)
				End If
			Finally
				drReader.Close()
			End Try
		End Using
		Return oPaymentTerms
	End Function
	Protected Shared Function LoadFromCommandList(scCommand As SqlCommand) As [List](Of DbSmsPaymentTerms)
		Dim lstPaymentTerms As [List](Of DbSmsPaymentTerms) = New [List](Of DbSmsPaymentTerms)()
		Using drReader As SqlDataReader = scCommand.ExecuteReader()
			Try
				Do While drReader.Read()
					lstPaymentTerms.Add(New DbSmsPaymentTerms(drReader))
				Loop
			Finally
				drReader.Close()
			End Try
		End Using
		Return lstPaymentTerms
	End Function
	''' <summary>
	''' Turns the non-Unicode types Char, VarChar and Text into NChar, NVarChar and NText; for
	''' example, VarChar is sent as NVarChar. Every other type passes through unchanged.
	''' </summary>
	Protected Shared Function CreateParam(strName As String, sdtType As SqlDbType, objValue As Object) As SqlParameter
		Select Case sdtType
			Case SqlDbType.Char
				sdtType = SqlDbType.[NChar]
			Case SqlDbType.VarChar
				sdtType = SqlDbType.NVarChar
			Case SqlDbType.Text
				sdtType = SqlDbType.NText
		End Select
		Return New SqlParameter(strName, sdtType) With {.Value = objValue}
	End Function
	''' <summary>
	''' Each WHERE clause is wrapped in parentheses and joined with AND; for example, {"A = 1", "B =
	''' 2"} becomes WHERE (A = 1) AND (B = 2) over two lines. Clause text is pasted as given, so
	''' values travel in aspParams, as LoadByID does.
	''' </summary>
	Protected Shared Function CreateCount(astrWhere As String(), aspParams As SqlParameter(), scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
		Dim strSQL As String = "SELECT COUNT(*)" & vbCrLf & "FROM [PaymentTerms]"
		If astrWhere IsNot Nothing AndAlso astrWhere.Length > 0 Then
			strSQL &= vbCrLf & "WHERE (" & String.Join(")" & vbCrLf & "AND (", astrWhere) & ")"
		End If
		Dim scCommand As New SqlCommand(strSQL, scConnection, stTransaction) With {.CommandTimeout = SQLTIMEOUT}
		If aspParams IsNot Nothing AndAlso aspParams.Length > 0 Then
			scCommand.Parameters.AddRange(aspParams)
		End If
		Return scCommand
	End Function
	Protected Shared Function CreateSelect(astrWhere As String(), aspParams As SqlParameter(), astrSort As String(), scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
		' A limit of -1 tells the other overload to emit no TOP clause.
		Return CreateSelect(astrWhere, aspParams, astrSort, -1, scConnection, stTransaction)
	End Function
	''' <summary>
	''' Any non-negative limit adds TOP (n), so 0 returns no rows. The select list fixes the
	''' ordinals 0 to 4 that the reader constructor reads, and sort terms are joined with commas as
	''' given.
	''' </summary>
	Protected Shared Function CreateSelect(astrWhere As String(), aspParams As SqlParameter(), astrSort As String(), intLimit As Integer, scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
		Dim strSQL As String
		If intLimit < 0 Then
			strSQL = "SELECT "
		Else
			strSQL = "SELECT TOP (" & intLimit & ") "
		End If
		strSQL &= "[PaymentTermID], [PaymentTermCode], [PaymentTermDescription], [PaymentTermCreditDays], [PaymentTermActive]" & vbCrLf & "FROM [PaymentTerms]"
		If astrWhere IsNot Nothing AndAlso astrWhere.Length > 0 Then
			strSQL &= vbCrLf & "WHERE (" & String.Join(")" & vbCrLf & "AND (", astrWhere) & ")"
		End If
		If astrSort IsNot Nothing AndAlso astrSort.Length > 0 Then
			strSQL &= vbCrLf & "ORDER BY " & String.Join(", ", astrSort)
		End If
		Dim scCommand As New SqlCommand(strSQL, scConnection, stTransaction) With {.CommandTimeout = SQLTIMEOUT}
		If aspParams IsNot Nothing AndAlso aspParams.Length > 0 Then
			scCommand.Parameters.AddRange(aspParams)
		End If
		Return scCommand
	End Function
	Protected Shared Function CreateInsert(scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
		' The generated ID goes into the @Output table variable and is then selected, so Save
		' reads it as the batch's only result set. SQL Server accepts OUTPUT ... INTO even on a
		' table that has triggers.
		Dim strSQL As String = "DECLARE @Output TABLE([PaymentTermID] INT);" & vbCrLf & "INSERT INTO [PaymentTerms] ([PaymentTermCode], [PaymentTermDescription], [PaymentTermCreditDays], [PaymentTermActive])" & vbCrLf & "OUTPUT INSERTED.[PaymentTermID] INTO @Output" & vbCrLf & "VALUES (@PaymentTermCode, @PaymentTermDescription, @PaymentTermCreditDays, @PaymentTermActive);" & vbCrLf & "SELECT * FROM @Output"
		Dim scCommand As New SqlCommand(strSQL, scConnection, stTransaction) With {.CommandTimeout = SQLTIMEOUT}
		With scCommand.Parameters
			' The order of Add calls fixes the positional indexes that SetParamsInsert uses.
			' NVarChar with no size takes its size from each value.
			.Add("@PaymentTermCode", SqlDbType.NVarChar)
			.Add("@PaymentTermDescription", SqlDbType.NVarChar)
			.Add("@PaymentTermCreditDays", SqlDbType.Int)
			.Add("@PaymentTermActive", SqlDbType.Bit)
		End With
		Return scCommand
	End Function
	Protected Shared Function CreateUpdate(scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
		' Every data column is written on each save, whichever property changed.
		Dim strSQL As String = "UPDATE [PaymentTerms]" & vbCrLf & "SET [PaymentTermCode] = @PaymentTermCode, [PaymentTermDescription] = @PaymentTermDescription, [PaymentTermCreditDays] = @PaymentTermCreditDays, [PaymentTermActive] = @PaymentTermActive" & vbCrLf & "WHERE ([PaymentTermID] = @PaymentTermID)"
		Dim scCommand As New SqlCommand(strSQL, scConnection, stTransaction) With {.CommandTimeout = SQLTIMEOUT}
		With scCommand.Parameters
			.Add("@PaymentTermID", SqlDbType.Int)
			.Add("@PaymentTermCode", SqlDbType.NVarChar)
			.Add("@PaymentTermDescription", SqlDbType.NVarChar)
			.Add("@PaymentTermCreditDays", SqlDbType.Int)
			.Add("@PaymentTermActive", SqlDbType.Bit)
		End With
		Return scCommand
	End Function
	Protected Shared Function CreateDelete(scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
		Dim strSQL As String = "DELETE FROM [PaymentTerms]" & vbCrLf & "WHERE [PaymentTermID] = @PaymentTermID"
		Dim scCommand As New SqlCommand(strSQL, scConnection, stTransaction) With {.CommandTimeout = SQLTIMEOUT}
		With scCommand.Parameters
			.Add("@PaymentTermID", SqlDbType.Int)
		End With
		Return scCommand
	End Function
	''' <summary>
	''' Rows match when their IDs are equal or both NULL. Partition fields narrow the match and,
	''' with delete, limit deletions to rows whose columns equal @-parameters named after the
	''' fields. The command is returned with no parameters, so those have to be added before
	''' execution.
	''' </summary>
	Protected Shared Function CreateBulkMerge(blnInsert As Boolean, blnUpdate As Boolean, blnDelete As Boolean, astrPartitionFields As String(), scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
		Dim strSQL As String = "DECLARE @Output TABLE([PaymentTermID] INT, [__Action__] NVARCHAR(10), [__RecordIndex__] BIGINT);" & vbCrLf & "MERGE INTO [PaymentTerms] AS d" & vbCrLf & "USING [#Source] AS s" & vbCrLf & "ON (((d.[PaymentTermID] IS NOT NULL AND s.[PaymentTermID] IS NOT NULL AND d.[PaymentTermID] = s.[PaymentTermID]) OR (d.[PaymentTermID] IS NULL AND s.[PaymentTermID] IS NULL)))" & vbCrLf
		If astrPartitionFields IsNot Nothing AndAlso astrPartitionFields.Length > 0 Then
			strSQL &= "AND (" & String.Join(") AND (", astrPartitionFields.Select(Function(strField) "d." & EscapeSqlName(strField) & " = s." & EscapeSqlName(strField)).ToArray()) & ")" & vbCrLf
		End If
		If blnInsert Then
			strSQL &= "WHEN NOT MATCHED BY TARGET" & vbCrLf
			strSQL &= "    THEN INSERT ([PaymentTermCode], [PaymentTermDescription], [PaymentTermCreditDays], [PaymentTermActive])" & vbCrLf
			strSQL &= "    VALUES (s.[PaymentTermCode], s.[PaymentTermDescription], s.[PaymentTermCreditDays], s.[PaymentTermActive])" & vbCrLf
		End If
		If blnDelete Then
			If astrPartitionFields IsNot Nothing AndAlso astrPartitionFields.Length > 0 Then
				strSQL &= "WHEN NOT MATCHED BY SOURCE AND (" & String.Join(") AND (", astrPartitionFields.Select(Function(strField) "d." & EscapeSqlName(strField) & " = @" & strField).ToArray()) & ")" & vbCrLf
			Else
				strSQL &= "WHEN NOT MATCHED BY SOURCE" & vbCrLf
			End If
			strSQL &= "    THEN DELETE" & vbCrLf
		End If
		If blnUpdate Then
			' The flag name is unqualified and only #Source has that column, so it resolves to the
			' source row's flag.
			strSQL &= "WHEN MATCHED AND " & EscapeSqlName(BULK_MERGE_MODIFIED_FLAG_FIELD) & " = 1" & vbCrLf
			strSQL &= "    THEN UPDATE SET d.[PaymentTermCode] = s.[PaymentTermCode], d.[PaymentTermDescription] = s.[PaymentTermDescription], d.[PaymentTermCreditDays] = s.[PaymentTermCreditDays], d.[PaymentTermActive] = s.[PaymentTermActive]" & vbCrLf
		End If
		' For a DELETE, INSERTED.[PaymentTermID] and s.[__RecordIndex__] are both NULL, which is
		' why ProcessMerge checks the index for DBNull.
		strSQL &= "OUTPUT INSERTED.[PaymentTermID], $action, s.[__RecordIndex__] INTO @Output;" & vbCrLf
		strSQL &= "SELECT * FROM @Output"
		Return New SqlCommand(strSQL, scConnection, stTransaction) With {.CommandTimeout = SQLTIMEOUT}
	End Function
	Protected Shared Function CreateBulkDelete(scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
		' The join uses MERGE's ON condition, so only table rows whose IDs appear in #Source are
		' removed.
		Dim strSQL As String = "DELETE d" & vbCrLf & "FROM [PaymentTerms] d" & vbCrLf & "INNER JOIN [#Source] s ON (((d.[PaymentTermID] IS NOT NULL AND s.[PaymentTermID] IS NOT NULL AND d.[PaymentTermID] = s.[PaymentTermID]) OR (d.[PaymentTermID] IS NULL AND s.[PaymentTermID] IS NULL)))"
		Return New SqlCommand(strSQL, scConnection, stTransaction) With {.CommandTimeout = SQLTIMEOUT}
	End Function
	Protected Shared Function EscapeSqlName(strName As String) As String
		' Wraps a name in brackets and doubles every closing bracket; for example, "a]b" becomes
		' "[a]]b]".
		Return "[" & strName.Replace("]", "]]") & "]"
	End Function
	''' <summary>
	''' A row whose Active column is NULL matches neither True nor False, because comparing NULL
	''' with = is never true.
	''' </summary>
	Public Shared Function LoadAllActive(blnActive As Boolean, scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As [List](Of DbSmsPaymentTerms)
		Using scCommand As SqlCommand = CreateSelect(New String() {"[PaymentTermActive] = @PaymentTermActive"}, New SqlParameter() {
		CreateParam("@PaymentTermActive", SqlDbType.[Bit], blnActive)}, Nothing, scConnection, stTransaction)
			Return LoadFromCommandList(scCommand)
		End Using
	End Function
	''' <summary>
	''' Total is computed once in the constructor; for example, 2 inserted, 3 updated and 1 deleted
	''' give a Total of 6.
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
	''' <summary>
	''' ExecuteScalarAsync yields Object, so CInt converts the count to Integer explicitly.
	''' </summary>
	Public Shared Async Function GetCountAsync(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of Integer)
		Using scCommand As SqlCommand = CreateCount(Nothing, Nothing, scConnection, stTransaction)
			Return CInt(Await LoadFromScalarAsync(scCommand))
		End Using
	End Function
	Public Shared Async Function LoadAllAsync(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of [List](Of DbSmsPaymentTerms))
		Using scCommand As SqlCommand = CreateSelect(Nothing, Nothing, Nothing, scConnection, stTransaction)
			Return Await LoadFromCommandListAsync(scCommand)
		End Using
	End Function
	Public Shared Async Function LoadByIDAsync(
	intPaymentTermID As Integer,
	scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of DbSmsPaymentTerms)
		Using scCommand As SqlCommand = CreateSelect(New String() {"[PaymentTermID] = @PaymentTermID"}, New SqlParameter() {
		CreateParam("@PaymentTermID", SqlDbType.Int, intPaymentTermID)}, Nothing, scConnection, stTransaction)
			Return Await LoadFromCommandAsync(scCommand)
		End Using
	End Function
	''' <summary>
	''' Same insert-or-update rule as Save: flags are cleared only after the awaited command
	''' completes.
	''' </summary>
	Public Async Function SaveAsync(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task
		If m_blnIsNew Then
			Using scCommand As SqlCommand = CreateInsert(scConnection, stTransaction)
				SetParamsInsert(scCommand)
				Using drReader As SqlDataReader = Await scCommand.ExecuteReaderAsync()
					Try
						If Await drReader.ReadAsync() Then PaymentTermID = drReader(0)
					Finally
						drReader.Close()
					End Try
				End Using
				m_blnIsNew = False
				m_blnIsDirty = False
			End Using
		ElseIf m_blnIsDirty Then
			Using scCommand As SqlCommand = CreateUpdate(scConnection, stTransaction)
				SetParamsUpdate(scCommand)
				Await scCommand.ExecuteNonQueryAsync()
				m_blnIsNew = False
				m_blnIsDirty = False
			End Using
		End If
	End Function
	Public Async Function DeleteAsync(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task
		If Not m_blnIsNew Then
			Using scCommand As SqlCommand = CreateDelete(scConnection, stTransaction)
				SetParamsDelete(scCommand)
				Await scCommand.ExecuteNonQueryAsync()
			End Using
		End If
	End Function
	''' <summary>
	''' Same filtering as Save: only new or dirty records reach the merge, and table rows missing
	''' from the list are kept.
	''' </summary>
	Public Shared Async Function SaveAsync(lstRecords As [List](Of DbSmsPaymentTerms), scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of Changes)
		Dim lstChangedRecords As LinkedList(Of DbSmsPaymentTerms) = New LinkedList(Of DbSmsPaymentTerms)()
		For Each oRecord As DbSmsPaymentTerms In lstRecords
			If oRecord.m_blnIsNew OrElse oRecord.m_blnIsDirty Then
				lstChangedRecords.AddLast(oRecord)
			End If
		Next
		Return Await BulkMergeAsync(lstChangedRecords.ToArray(), True, True, False, scConnection, stTransaction)
	End Function
	''' <summary>
	''' Like Sync, this deletes every table row whose ID is not in the list, including every row
	''' when the list is empty.
	''' </summary>
	Public Shared Async Function SyncAsync(lstRecords As [List](Of DbSmsPaymentTerms), scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of Changes)
		Return Await BulkMergeAsync(lstRecords.ToArray(), True, True, True, scConnection, stTransaction)
	End Function
	Public Shared Async Function DeleteAsync(lstRecords As [List](Of DbSmsPaymentTerms), scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of Integer)
		Return Await BulkDeleteAsync(lstRecords.ToArray(), scConnection, stTransaction)
	End Function
	''' <summary>
	''' Same create, upload, merge and drop order as BulkMerge. The drop in Finally calls the
	''' synchronous DropSourceTempTable, because Visual Basic does not allow Await inside Finally.
	''' </summary>
	Protected Shared Async Function BulkMergeAsync(atRecords As DbSmsPaymentTerms(), blnInsert As Boolean, blnUpdate As Boolean, blnDelete As Boolean, scConnection As SqlConnection, stTransaction As SqlTransaction) As Task(Of Changes)
		Dim oChanges As Changes
		Dim oError As Exception = Nothing
		Await CreateMergeSourceTempTableAsync(scConnection, stTransaction)
		Try
			Await UploadMergeRecordsToTempAsync(atRecords, scConnection, stTransaction)
			Using scMerge As SqlCommand = CreateBulkMerge(blnInsert, blnUpdate, blnDelete, Nothing, scConnection, stTransaction)
				oChanges = Await ProcessMergeAsync(atRecords, scMerge, scConnection, stTransaction)
			End Using
		Catch oException As Exception
			oError = oException
		Finally
			If oError Is Nothing OrElse stTransaction Is Nothing Then
				DropSourceTempTable(scConnection, stTransaction)
			End If
		End Try
		If oError IsNot Nothing Then Throw oError
		For Each oRecord As DbSmsPaymentTerms In atRecords
			oRecord.m_blnIsNew = False
			oRecord.m_blnIsDirty = False
		Next
		Return oChanges
	End Function
	''' <summary>
	''' Mirrors BulkDelete: an error inside a caller's transaction leaves #Source in place, and the
	''' affected-row count is returned.
	''' </summary>
	Protected Shared Async Function BulkDeleteAsync(atRecords As DbSmsPaymentTerms(), scConnection As SqlConnection, stTransaction As SqlTransaction) As Task(Of Integer)
		Dim intRecordsAffected As Integer
		Dim oError As Exception = Nothing
		Await CreateDeleteSourceTempTableAsync(scConnection, stTransaction)
		Try
			Using dtBulk As DataTable = CreateBulkDeleteTable()
				Dim drRow As DataRow
				For Each oRecord As DbSmsPaymentTerms In atRecords
					drRow = dtBulk.NewRow()
					oRecord.SetRowDelete(drRow)
					dtBulk.Rows.Add(drRow)
				Next
				Using scBulkCopy As New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)
					scBulkCopy.DestinationTableName = "#Source"
					For Each oColumn As DataColumn In dtBulk.Columns
						scBulkCopy.ColumnMappings.Add(New SqlBulkCopyColumnMapping(oColumn.ColumnName, oColumn.ColumnName))
					Next
					Await scBulkCopy.WriteToServerAsync(dtBulk)
				End Using
			End Using
			Using scDelete As SqlCommand = CreateBulkDelete(scConnection, stTransaction)
				intRecordsAffected = Await scDelete.ExecuteNonQueryAsync()
			End Using
		Catch oException As Exception
			oError = oException
		Finally
			If oError Is Nothing OrElse stTransaction Is Nothing Then
				DropSourceTempTable(scConnection, stTransaction)
			End If
		End Try
		If oError IsNot Nothing Then Throw oError
		Return intRecordsAffected
	End Function
	''' <summary>
	''' Same output handling as ProcessMerge: IDs of inserted or updated rows are written back
	''' through the record index, and deleted rows are only counted.
	''' </summary>
	Protected Shared Async Function ProcessMergeAsync(atRecords As DbSmsPaymentTerms(), scMerge As SqlCommand, scConnection As SqlConnection, stTransaction As SqlTransaction) As Task(Of Changes)
		Dim intInserted As Integer
		Dim intUpdated As Integer
		Dim intDeleted As Integer
		Using drReader As SqlDataReader = Await scMerge.ExecuteReaderAsync()
			Try
				Do While Await drReader.ReadAsync()
					If Not drReader.IsDBNull(2) Then
						atRecords(drReader(2)).PaymentTermID = drReader(0)
					End If
					Select Case CStr(drReader(1)).ToLower()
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
	''' Like UploadMergeRecordsToTemp, rows are added in array order so the server-assigned record
	''' indexes line up with atRecords positions.
	''' </summary>
	Protected Shared Async Function UploadMergeRecordsToTempAsync(atRecords As DbSmsPaymentTerms(), scConnection As SqlConnection, stTransaction As SqlTransaction) As Task
		Using dtBulk As DataTable = CreateBulkMergeTable()
			Dim drRow As DataRow
			For Each oRecord As DbSmsPaymentTerms In atRecords
				drRow = dtBulk.NewRow()
				oRecord.SetRowMerge(drRow)
				dtBulk.Rows.Add(drRow)
			Next
			Using scBulkCopy As New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)
				scBulkCopy.DestinationTableName = "#Source"
				For Each oColumn As DataColumn In dtBulk.Columns
					scBulkCopy.ColumnMappings.Add(New SqlBulkCopyColumnMapping(oColumn.ColumnName, oColumn.ColumnName))
				Next
				Await scBulkCopy.WriteToServerAsync(dtBulk)
			End Using
		End Using
	End Function
	''' <summary>
	''' Same schema as CreateMergeSourceTempTable. The two definitions must stay identical for the
	''' shared upload and merge code to work.
	''' </summary>
	Protected Shared Async Function CreateMergeSourceTempTableAsync(scConnection As SqlConnection, stTransaction As SqlTransaction) As Task
		Const strSQL As String = "CREATE TABLE [#Source] ([PaymentTermID] INT, [PaymentTermCode] NVARCHAR(MAX), [PaymentTermDescription] NVARCHAR(MAX), [PaymentTermCreditDays] INT, [PaymentTermActive] BIT, [__RecordIndex__] BIGINT IDENTITY(0, 1), [__MODIFIED__] BIT NOT NULL)"
		Using scCreate As New SqlCommand(strSQL, scConnection, stTransaction)
			scCreate.CommandTimeout = SQLTIMEOUT
			Await scCreate.ExecuteNonQueryAsync()
		End Using
	End Function
	Protected Shared Async Function CreateDeleteSourceTempTableAsync(scConnection As SqlConnection, stTransaction As SqlTransaction) As Task
		Const strSQL As String = "CREATE TABLE [#Source] ([PaymentTermID] INT)"
		Using scCreate As New SqlCommand(strSQL, scConnection, stTransaction)
			scCreate.CommandTimeout = SQLTIMEOUT
			Await scCreate.ExecuteNonQueryAsync()
		End Using
	End Function
	''' <summary>
	''' Awaitable twin of DropSourceTempTable; the bulk Async methods drop the table synchronously
	''' because they do so inside Finally.
	''' </summary>
	Protected Shared Async Function DropSourceTempTableAsync(scConnection As SqlConnection, stTransaction As SqlTransaction) As Task
		Const strSQL As String = "DROP TABLE [#Source]"
		Using scCreate As New SqlCommand(strSQL, scConnection, stTransaction)
			scCreate.CommandTimeout = SQLTIMEOUT
			Await scCreate.ExecuteNonQueryAsync()
		End Using
	End Function
	Protected Shared Async Function LoadFromScalarAsync(scCommand As SqlCommand) As Task(Of Object)
		Return Await scCommand.ExecuteScalarAsync()
	End Function
	''' <summary>
	''' Like LoadFromCommand, this returns the first row only, or Nothing when the query yields no
	''' rows.
	''' </summary>
	Protected Shared Async Function LoadFromCommandAsync(scCommand As SqlCommand) As Task(Of DbSmsPaymentTerms)
		Dim oPaymentTerms As DbSmsPaymentTerms = Nothing
		Using drReader As SqlDataReader = Await scCommand.ExecuteReaderAsync()
			Try
				If Await drReader.ReadAsync() Then
					oPaymentTerms = New DbSmsPaymentTerms(drReader)
				End If
			Finally
				drReader.Close()
			End Try
		End Using
		Return oPaymentTerms
	End Function
	Protected Shared Async Function LoadFromCommandListAsync(scCommand As SqlCommand) As Task(Of [List](Of DbSmsPaymentTerms))
		Dim lstPaymentTerms As [List](Of DbSmsPaymentTerms) = New [List](Of DbSmsPaymentTerms)()
		Using drReader As SqlDataReader = Await scCommand.ExecuteReaderAsync()
			Try
				Do While Await drReader.ReadAsync()
					lstPaymentTerms.Add(New DbSmsPaymentTerms(drReader))
				Loop
			Finally
				drReader.Close()
			End Try
		End Using
		Return lstPaymentTerms
	End Function
	''' <summary>
	''' As with LoadAllActive, rows whose Active column is NULL are left out for either value of
	''' blnActive.
	''' </summary>
	Public Shared Async Function LoadAllActiveAsync(blnActive As Boolean, scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of [List](Of DbSmsPaymentTerms))
		Using scCommand As SqlCommand = CreateSelect(New String() {"[PaymentTermActive] = @PaymentTermActive"}, New SqlParameter() {
		CreateParam("@PaymentTermActive", SqlDbType.Bit, blnActive)}, Nothing, scConnection, stTransaction)
			Return Await LoadFromCommandListAsync(scCommand)
		End Using
	End Function
End Class
