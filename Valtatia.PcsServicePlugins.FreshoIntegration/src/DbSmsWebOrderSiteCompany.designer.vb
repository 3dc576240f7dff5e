Imports System.ComponentModel
Imports System.Data.SqlClient

Public Class DbSmsWebOrderSiteCompany
	Implements INotifyPropertyChanged

	Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

	' Auto-generated constants
	Public Const SQLTIMEOUT As Integer = 30000
	Protected Const BULK_MERGE_MODIFIED_FLAG_FIELD As String = "__MODIFIED__"

	Public Shared ReadOnly EscapedSelectFields As String() = {"[WebOrderSiteCompanyID]", "[WebOrderSiteID]", "[CompanyID]"}
	Public Shared ReadOnly FieldLengths As Integer?() = {Nothing, Nothing, Nothing}
	Public Shared ReadOnly FieldPrecisions As Integer?() = {Nothing, Nothing, Nothing}

	' Auto-generated properties
	Public Property WebOrderSiteCompanyID() As System.Guid
		Get
			Return m_gWebOrderSiteCompanyID
		End Get
		Set(ByVal gValue As System.Guid)
			If Not Object.Equals(m_gWebOrderSiteCompanyID, gValue) Then
				m_gWebOrderSiteCompanyID = gValue
				RaisePropertyChanged("WebOrderSiteCompanyID")
			End If
		End Set
	End Property

	Public Property WebOrderSiteID() As System.Guid
		Get
			Return m_gWebOrderSiteID
		End Get
		Set(ByVal gValue As System.Guid)
			If Not Object.Equals(m_gWebOrderSiteID, gValue) Then
				m_gWebOrderSiteID = gValue
				m_blnIsDirty = True
				RaisePropertyChanged("WebOrderSiteID")
			End If
		End Set
	End Property

	Public Property CompanyID() As Integer
		Get
			Return m_intCompanyID
		End Get
		Set(ByVal dValue As Integer)
			If Not Object.Equals(m_intCompanyID, dValue) Then
				m_intCompanyID = dValue
				m_blnIsDirty = True
				RaisePropertyChanged("CompanyID")
			End If
		End Set
	End Property

	Private m_gWebOrderSiteCompanyID As System.Guid
	Private m_gWebOrderSiteID As System.Guid
	Private m_intCompanyID As Integer
	Private m_blnIsNew As Boolean
	Private m_blnIsDirty As Boolean

	' Auto-generated constructor
	Public Sub New()
		m_gWebOrderSiteCompanyID = Guid.NewGuid
		m_blnIsNew = True
	End Sub

	' Auto-generated constructor for internal use
	Protected Sub New(ByVal drReader As SqlDataReader)
		m_gWebOrderSiteCompanyID = CType(drReader(0), System.Guid)
		m_gWebOrderSiteID = CType(drReader(1), System.Guid)
		m_intCompanyID = CType(drReader(2), Integer)
	End Sub

	' Auto-generated method for loading the object
	Public Sub New(ByVal drReader As SqlDataReader, ByVal oOrdinals As Ordinals)
		If oOrdinals.FieldWebOrderSiteCompanyID > -1 Then
			m_gWebOrderSiteCompanyID = CType(drReader(oOrdinals.FieldWebOrderSiteCompanyID), System.Guid)
		End If
		If oOrdinals.FieldWebOrderSiteID > -1 Then
			m_gWebOrderSiteID = CType(drReader(oOrdinals.FieldWebOrderSiteID), System.Guid)
		End If
		If oOrdinals.FieldCompanyID > -1 Then
			m_intCompanyID = CType(drReader(oOrdinals.FieldCompanyID), Integer)
		End If
	End Sub

	Protected Sub RaisePropertyChanged(ByVal strPropertyName As String)
		RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(strPropertyName))
	End Sub

	Protected Sub SetParamsInsert(ByVal scCommand As SqlCommand)
		scCommand.Parameters(0).Value = m_gWebOrderSiteCompanyID
		scCommand.Parameters(1).Value = m_gWebOrderSiteID
		scCommand.Parameters(2).Value = m_intCompanyID
	End Sub

	Protected Sub SetParamsUpdate(ByVal scCommand As SqlCommand)
		scCommand.Parameters(0).Value = m_gWebOrderSiteCompanyID
		scCommand.Parameters(1).Value = m_gWebOrderSiteID
		scCommand.Parameters(2).Value = m_intCompanyID
	End Sub

	Protected Sub SetParamsDelete(ByVal scCommand As SqlCommand)
		scCommand.Parameters(0).Value = m_gWebOrderSiteCompanyID
	End Sub

	Protected Sub SetRowMerge(ByVal drRow As DataRow)
		drRow(0) = m_gWebOrderSiteCompanyID
		drRow(1) = m_gWebOrderSiteID
		drRow(2) = m_intCompanyID
		drRow(3) = m_blnIsDirty
	End Sub

	Protected Sub SetRowDelete(ByVal drRow As DataRow)
		drRow(0) = m_gWebOrderSiteCompanyID
	End Sub

	Public Shared Function GetCount(ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Integer
		Using scCommand = CreateCount(Nothing, Nothing, scConnection, stTransaction)
			Return CInt(LoadFromScalar(scCommand))
		End Using
	End Function

	Public Shared Function LoadAll(ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As List(Of DbSmsWebOrderSiteCompany)
		Using scCommand = CreateSelect(Nothing, Nothing, Nothing, scConnection, stTransaction)
			Return LoadFromCommandList(scCommand)
		End Using
	End Function

	Public Shared Function LoadByID(ByVal gWebOrderSiteCompanyID As System.Guid, ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As DbSmsWebOrderSiteCompany
		Using scCommand = CreateSelect(
			{"[WebOrderSiteCompanyID] = @WebOrderSiteCompanyID"},
			{CreateParam("@WebOrderSiteCompanyID", SqlDbType.UniqueIdentifier, gWebOrderSiteCompanyID)},
			Nothing, scConnection, stTransaction)

			Return LoadFromCommand(scCommand)
		End Using
	End Function

	Public Sub Save(ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing)
		If m_blnIsNew Then
			Using scCommand = CreateInsert(scConnection, stTransaction)
				SetParamsInsert(scCommand)
				scCommand.ExecuteNonQuery()
				m_blnIsNew = False
				m_blnIsDirty = False
			End Using
		Else
			If m_blnIsDirty Then
				Using scCommand = CreateUpdate(scConnection, stTransaction)
					SetParamsUpdate(scCommand)
					scCommand.ExecuteNonQuery()
					m_blnIsNew = False
					m_blnIsDirty = False
				End Using
			End If
		End If
	End Sub

	Public Sub Delete(ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing)
		If Not m_blnIsNew Then
			Using scCommand = CreateDelete(scConnection, stTransaction)
				SetParamsDelete(scCommand)
				scCommand.ExecuteNonQuery()
			End Using
		End If
	End Sub

	Public Shared Function Save(ByVal lstRecords As List(Of DbSmsWebOrderSiteCompany), ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Changes

		' Collect new 
		Dim lst As New LinkedList(Of DbSmsWebOrderSiteCompany)
		For Each scObject In lstRecords
			If scObject.m_blnIsNew OrElse scObject.m_blnIsDirty Then
				lst.AddLast(scObject)
			End If
		Next

		' Use Bulk Merge
		Return BulkMerge(lst.ToArray(), True, True, False, scConnection, stTransaction)
	End Function

	Public Shared Function Sync(ByVal lstRecords As List(Of DbSmsWebOrderSiteCompany), ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Changes

		' Use Bulk Merge
		Return BulkMerge(lstRecords.ToArray(), True, True, True, scConnection, stTransaction)
	End Function

	Public Shared Function Delete(ByVal lstRecords As List(Of DbSmsWebOrderSiteCompany), ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Integer

		' Use Bulk Delete
		Return BulkDelete(lstRecords.ToArray(), scConnection, stTransaction)
	End Function

	Protected Shared Function BulkMerge(ByVal atRecords As DbSmsWebOrderSiteCompany(), ByVal blnInsert As Boolean, ByVal blnUpdate As Boolean, ByVal blnDelete As Boolean, ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As Changes

		' Define
		Dim tChanges As Changes
		Dim oSaveException As Exception = Nothing

		' Create temp table
		CreateMergeSourceTempTable(scConnection, stTransaction)

		' Perform action
		Try

			' Create bulk object
			UploadMergeRecordsToTemp(atRecords, scConnection, stTransaction)

			' Create merge
			Using scMerge = CreateBulkMerge(blnInsert, blnUpdate, blnDelete, Nothing, scConnection, stTransaction)

				' Process merge
				tChanges = ProcessMerge(atRecords, scMerge, scConnection, stTransaction)
			End Using

		Catch oException As Exception

			' We had a SQL exception, make sure we drop temp table
			oSaveException = oException
		Finally

			' Only drop if not throwing exceptions
			If oSaveException Is Nothing OrElse stTransaction Is Nothing Then

				' Drop 
				DropSourceTempTable(scConnection, stTransaction)
			End If
		End Try

		' We had an exception?
		If oSaveException IsNot Nothing Then

			' Rethrow
			Throw oSaveException
		End If

		' Accept changes after save
		For Each obj In atRecords
			obj.m_blnIsNew = False
			obj.m_blnIsDirty = False
		Next

		' Return total Records affected
		Return tChanges
	End Function

	Protected Shared Function BulkDelete(ByVal atRecords As DbSmsWebOrderSiteCompany(), ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As Integer

		' Define
		Dim dtMerge As DataTable
		Dim drRow As DataRow
		Dim oException As Exception = Nothing
		Dim intCount As Integer

		' Create temp table
		CreateDeleteSourceTempTable(scConnection, stTransaction)

		' Perform action
		Try

			' Create bulk object
			dtMerge = CreateBulkDeleteTable()

			' Add records to bulk object
			Try

				' Loop through included rows to pass
				For Each scObject In atRecords

					' Create and set row
					drRow = dtMerge.NewRow
					scObject.SetRowDelete(drRow)
					dtMerge.Rows.Add(drRow)
				Next

				' Bulk copy records
				Using scBulk As New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)
					scBulk.DestinationTableName = "#Source"

					' Add columns
					For Each scColumn As DataColumn In dtMerge.Columns
						scBulk.ColumnMappings.Add(New SqlBulkCopyColumnMapping(scColumn.ColumnName, scColumn.ColumnName))
					Next

					' Upload the bulk data to temp table
					scBulk.WriteToServer(dtMerge)
				End Using

			Finally
				dtMerge.Dispose()
			End Try

			' Create delete
			Using scMerge = CreateBulkDelete(scConnection, stTransaction)

				' Execute
				intCount = scMerge.ExecuteNonQuery()
			End Using

		Catch oException2 As Exception

			' We had a SQL exception, make sure we drop temp table
			oException = oException2
		Finally

			' Only drop if not throwing exceptions 
			If oException Is Nothing OrElse stTransaction Is Nothing Then

				' Drop 
				DropSourceTempTable(scConnection, stTransaction)
			End If
		End Try

		' We had an exception?
		If oException IsNot Nothing Then

			' Rethrow
			Throw oException
		End If

		' Return count
		Return intCount
	End Function

	Protected Shared Function ProcessMerge(ByVal atRecords As DbSmsWebOrderSiteCompany(), ByVal scMerge As SqlCommand, ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As Changes

		' Define
		Dim intInserts As Integer
		Dim intUpdates As Integer
		Dim intDeletes As Integer

		' Process merge
		Using scMergeResults = scMerge.ExecuteReader()
			Try
				While scMergeResults.Read()

					' Get action
					Select Case Convert.ToString(scMergeResults(0)).ToLower()
						Case "insert" : intInserts += 1
						Case "update" : intUpdates += 1
						Case "delete" : intDeletes += 1
					End Select

				End While
			Finally
				scMergeResults.Close()
			End Try
		End Using

		Return New Changes(intInserts, intUpdates, intDeletes)
	End Function

	Protected Shared Sub UploadMergeRecordsToTemp(ByVal atRecords As DbSmsWebOrderSiteCompany(), ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction)

		' Create bulk object
		Using dtMerge = CreateBulkMergeTable()
			Dim drRow As DataRow

			' Add records to bulk object
			For Each scObject In atRecords

				' Create and set row
				drRow = dtMerge.NewRow
				scObject.SetRowMerge(drRow)
				dtMerge.Rows.Add(drRow)
			Next

			' Bulk copy records
			Using scBulk As New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)
				scBulk.DestinationTableName = "#Source"

				' Add columns
				For Each scColumn As DataColumn In dtMerge.Columns
					scBulk.ColumnMappings.Add(New SqlBulkCopyColumnMapping(scColumn.ColumnName, scColumn.ColumnName))
				Next

				' Upload the bulk data to temp table
				scBulk.WriteToServer(dtMerge)
			End Using
		End Using
	End Sub

	Protected Shared Sub CreateMergeSourceTempTable(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction)

		' SQL statement
		Dim strSQL As String = "CREATE TABLE [#Source] ([WebOrderSiteCompanyID] UNIQUEIDENTIFIER, [WebOrderSiteID] UNIQUEIDENTIFIER, [CompanyID] INT, [__RecordIndex__] BIGINT IDENTITY(0, 1), [__MODIFIED__] BIT NOT NULL)"

		' Create temp file
		Using scCommand As New SqlCommand(strSQL, scConnection, stTransaction)
			scCommand.CommandTimeout = SQLTIMEOUT

			' Execute
			scCommand.ExecuteNonQuery()
		End Using
	End Sub

	Protected Shared Sub CreateDeleteSourceTempTable(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction)

		' SQL statement
		Dim strSQL As String = "CREATE TABLE [#Source] ([WebOrderSiteCompanyID] UNIQUEIDENTIFIER)"

		' Create temp file
		Using scCommand As New SqlCommand(strSQL, scConnection, stTransaction)
			scCommand.CommandTimeout = SQLTIMEOUT

			' Execute
			scCommand.ExecuteNonQuery()
		End Using
	End Sub

	Protected Shared Sub DropSourceTempTable(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction)

		' SQL statement
		Dim strSQL As String = "DROP TABLE [#Source]"

		' Create temp file
		Using scCommand As New SqlCommand(strSQL, scConnection, stTransaction)
			scCommand.CommandTimeout = SQLTIMEOUT

			' Execute
			scCommand.ExecuteNonQuery()
		End Using
	End Sub

	Protected Shared Function CreateBulkMergeTable() As DataTable

		' Create table
		Dim dtMerge As New DataTable("WebOrderSiteCompanies")

		' Add columns
		With dtMerge.Columns
			.Add("WebOrderSiteCompanyID", GetType(System.Guid))
			.Add("WebOrderSiteID", GetType(System.Guid))
			.Add("CompanyID", GetType(Integer))
			.Add(BULK_MERGE_MODIFIED_FLAG_FIELD, GetType(Boolean))
		End With

		Return dtMerge
	End Function

	Protected Shared Function CreateBulkDeleteTable() As DataTable

		' Create table
		Dim dtMerge As New DataTable("WebOrderSiteCompanies")

		' Add columns
		With dtMerge.Columns
			.Add("WebOrderSiteCompanyID", GetType(System.Guid))
		End With

		Return dtMerge
	End Function

	Protected Shared Function LoadFromScalar(ByVal scCommand As SqlCommand) As Object

		' Execute
		Return scCommand.ExecuteScalar()
	End Function

	Protected Shared Function LoadFromCommand(ByVal scCommand As SqlCommand) As DbSmsWebOrderSiteCompany

		' Execute
		Using drData = scCommand.ExecuteReader
			Try

				' Load
				If drData.Read Then
					Return New DbSmsWebOrderSiteCompany(drData)
				End If
			Finally
				drData.Close()
			End Try
		End Using

		Return Nothing
	End Function

	Protected Shared Function LoadFromCommandList(ByVal scCommand As SqlCommand) As List(Of DbSmsWebOrderSiteCompany)

		' Define
		Dim lstRecords As New List(Of DbSmsWebOrderSiteCompany)

		' Execute
		Using drData = scCommand.ExecuteReader
			Try

				' Load
				While drData.Read
					lstRecords.Add(New DbSmsWebOrderSiteCompany(drData))
				End While
			Finally
				drData.Close()
			End Try
		End Using

		Return lstRecords
	End Function

	Protected Shared Function CreateParam(ByVal strName As String, ByVal sdtType As SqlDbType, ByVal objValue As Object) As SqlParameter

		' Convert non-unicode types
		Select Case sdtType

			Case SqlDbType.Char : sdtType = SqlDbType.NChar
			Case SqlDbType.VarChar : sdtType = SqlDbType.NVarChar
			Case SqlDbType.Text : sdtType = SqlDbType.NText
		End Select

		' Return new parameter
		Return New SqlParameter(strName, sdtType) With {.Value = objValue}
	End Function

	Protected Shared Function CreateCount(ByVal astrWhere As String(), ByVal aspParams As SqlParameter(), ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As SqlCommand

		' Define
		Dim strSQL As String
		Dim scCommand As SqlCommand

		' Create SQL
		strSQL = "SELECT COUNT(*)" & vbCrLf & _
		"FROM [WebOrderSiteCompanies]"

		' Add where
		If Not astrWhere Is Nothing AndAlso astrWhere.Length > 0 Then
			strSQL &= vbCrLf & "WHERE (" & String.Join(")" & vbCrLf & "AND (", astrWhere) & ")"
		End If

		' Create command
		scCommand = New SqlCommand(strSQL, scConnection, stTransaction) With {.CommandTimeout = SQLTIMEOUT}

		' Add parameters
		If Not aspParams Is Nothing AndAlso aspParams.Length > 0 Then
			scCommand.Parameters.AddRange(aspParams)
		End If

		' Return command
		Return scCommand
	End Function

	Protected Shared Function CreateSelect(ByVal astrWhere As String(), ByVal aspParams As SqlParameter(), ByVal astrSort As String(), ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As SqlCommand
		Return CreateSelect(astrWhere, aspParams, astrSort, -1, scConnection, stTransaction)
	End Function

	Protected Shared Function CreateSelect(ByVal astrWhere As String(), ByVal aspParams As SqlParameter(), ByVal astrSort As String(), ByVal intLimit As Integer, ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As SqlCommand

		' Define
		Dim strSQL As String
		Dim scCommand As SqlCommand

		' Create SQL
		If intLimit < 0 Then
			strSQL = "SELECT "
		Else
			strSQL = "SELECT TOP (" & intLimit & ") "
		End If
		strSQL &= "[WebOrderSiteCompanyID], [WebOrderSiteID], [CompanyID]" & vbCrLf & _
		"FROM [WebOrderSiteCompanies]"

		' Add where
		If Not astrWhere Is Nothing AndAlso astrWhere.Length > 0 Then
			strSQL &= vbCrLf & "WHERE (" & String.Join(")" & vbCrLf & "AND (", astrWhere) & ")"
		End If

		' Add sort
		If Not astrSort Is Nothing AndAlso astrSort.Length > 0 Then
			strSQL &= vbCrLf & "ORDER BY " & String.Join(", ", astrSort)
		End If

		' Create command
		scCommand = New SqlCommand(strSQL, scConnection, stTransaction) With {.CommandTimeout = SQLTIMEOUT}

		' Add parameters
		If Not aspParams Is Nothing AndAlso aspParams.Length > 0 Then
			scCommand.Parameters.AddRange(aspParams)
		End If

		' Return command
		Return scCommand
	End Function

	Protected Shared Function CreateInsert(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As SqlCommand

		' Create SQL
		Dim strSQL As String = "INSERT INTO [WebOrderSiteCompanies] ([WebOrderSiteCompanyID], [WebOrderSiteID], [CompanyID])" & vbCrLf & _
		"VALUES (@WebOrderSiteCompanyID, @WebOrderSiteID, @CompanyID)"

		' Create command
		Dim scCommand As New SqlCommand(strSQL, scConnection, stTransaction) With {.CommandTimeout = SQLTIMEOUT}

		' Add parameters
		scCommand.Parameters.Add("@WebOrderSiteCompanyID", SqlDbType.UniqueIdentifier)
		scCommand.Parameters.Add("@WebOrderSiteID", SqlDbType.UniqueIdentifier)
		scCommand.Parameters.Add("@CompanyID", SqlDbType.Int)

		' Return command
		Return scCommand
	End Function

	Protected Shared Function CreateUpdate(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As SqlCommand

		' Create SQL
		Dim strSQL As String = "UPDATE [WebOrderSiteCompanies]" & vbCrLf & _
		"SET [WebOrderSiteID] = @WebOrderSiteID, [CompanyID] = @CompanyID" & vbCrLf & _
		"WHERE ([WebOrderSiteCompanyID] = @WebOrderSiteCompanyID)"

		' Create command
		Dim scCommand As New SqlCommand(strSQL, scConnection, stTransaction) With {.CommandTimeout = SQLTIMEOUT}

		' Add parameters
		scCommand.Parameters.Add("@WebOrderSiteCompanyID", SqlDbType.UniqueIdentifier)
		scCommand.Parameters.Add("@WebOrderSiteID", SqlDbType.UniqueIdentifier)
		scCommand.Parameters.Add("@CompanyID", SqlDbType.Int)

		' Return command
		Return scCommand
	End Function

	Protected Shared Function CreateDelete(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As SqlCommand

		' Create SQL
		Dim strSQL As String = "DELETE FROM [WebOrderSiteCompanies]" & vbCrLf & _
		"WHERE [WebOrderSiteCompanyID] = @WebOrderSiteCompanyID"

		' Create command
		Dim scCommand As New SqlCommand(strSQL, scConnection, stTransaction) With {.CommandTimeout = SQLTIMEOUT}

		' Add parameters
		scCommand.Parameters.Add("@WebOrderSiteCompanyID", SqlDbType.UniqueIdentifier)

		' Return command
		Return scCommand
	End Function

	Protected Shared Function CreateBulkMerge(ByVal blnInsert As Boolean, ByVal blnUpdate As Boolean, ByVal blnDelete As Boolean, ByVal astrPartitionFields As String(), ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As SqlCommand

		' Define
		Dim strSQL As String
		Dim scCommand As SqlCommand

		' Create SQL
		strSQL = "DECLARE @Output TABLE([__Action__] NVARCHAR(10), [__RecordIndex__] BIGINT);" & vbCrLf & _
		"MERGE INTO [WebOrderSiteCompanies] AS d" & vbCrLf & _
		"USING [#Source] AS s" & vbCrLf & _
		"ON (((d.[WebOrderSiteCompanyID] IS NOT NULL AND s.[WebOrderSiteCompanyID] IS NOT NULL AND d.[WebOrderSiteCompanyID] = s.[WebOrderSiteCompanyID]) OR (d.[WebOrderSiteCompanyID] IS NULL AND s.[WebOrderSiteCompanyID] IS NULL)))" & vbCrLf

		' Partition by
		If Not astrPartitionFields Is Nothing AndAlso astrPartitionFields.Length > 0 Then
			strSQL &= "AND (" & String.Join(") AND (", astrPartitionFields.Select(Function(strField) "d." & EscapeSqlName(strField) & " = s." & EscapeSqlName(strField)).ToArray()) & ")" & vbCrLf
		End If

		' Insert
		If blnInsert Then
			strSQL &= "WHEN NOT MATCHED BY TARGET" & vbCrLf
			strSQL &= "    THEN INSERT ([WebOrderSiteCompanyID], [WebOrderSiteID], [CompanyID])" & vbCrLf
			strSQL &= "    VALUES (s.[WebOrderSiteCompanyID], s.[WebOrderSiteID], s.[CompanyID])" & vbCrLf
		End If

		' Delete
		If blnDelete Then

			' Partition by
			If Not astrPartitionFields Is Nothing AndAlso astrPartitionFields.Length > 0 Then
				strSQL &= "WHEN NOT MATCHED BY SOURCE AND (" & String.Join(") AND (", astrPartitionFields.Select(Function(strField) "d." & EscapeSqlName(strField) & " = @" & strField).ToArray()) & ")" & vbCrLf
			Else
				strSQL &= "WHEN NOT MATCHED BY SOURCE" & vbCrLf
			End If
			strSQL &= "    THEN DELETE" & vbCrLf
		End If

		' Update
		If blnUpdate Then
			strSQL &= "WHEN MATCHED AND " & EscapeSqlName(BULK_MERGE_MODIFIED_FLAG_FIELD) & " = 1" & vbCrLf
			strSQL &= "    THEN UPDATE SET d.[WebOrderSiteID] = s.[WebOrderSiteID], d.[CompanyID] = s.[CompanyID]" & vbCrLf
		End If

		' Finish sql
		strSQL &= "OUTPUT $action, s.[__RecordIndex__] INTO @Output;" & vbCrLf
		strSQL &= "SELECT * FROM @Output"

		' Create command
		scCommand = New SqlCommand(strSQL, scConnection, stTransaction) With {.CommandTimeout = SQLTIMEOUT}

		' Return command
		Return scCommand
	End Function

	Protected Shared Function CreateBulkDelete(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As SqlCommand

		' Create SQL
		Dim strSQL = "DELETE d" & vbCrLf & _
		"FROM [WebOrderSiteCompanies] d" & vbCrLf & _
		"INNER JOIN [#Source] s ON (((d.[WebOrderSiteCompanyID] IS NOT NULL AND s.[WebOrderSiteCompanyID] IS NOT NULL AND d.[WebOrderSiteCompanyID] = s.[WebOrderSiteCompanyID]) OR (d.[WebOrderSiteCompanyID] IS NULL AND s.[WebOrderSiteCompanyID] IS NULL)))"

		' Create command
		Dim scCommand As New SqlCommand(strSQL, scConnection, stTransaction) With {.CommandTimeout = SQLTIMEOUT}

		' Return command
		Return scCommand
	End Function

	Protected Shared Function EscapeSqlName(ByVal strName As String) As String

		Return "[" & strName.Replace("]", "]]") & "]"
	End Function

	Public Shared Function LoadByWebOrderSiteID(ByVal gWebOrderSiteID As System.Guid, ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As List(Of DbSmsWebOrderSiteCompany)
		Using scCommand = CreateSelect(
			{"[WebOrderSiteID] = @WebOrderSiteID"},
			{CreateParam("@WebOrderSiteID", SqlDbType.UniqueIdentifier, gWebOrderSiteID)},
			Nothing, scConnection, stTransaction)

			Return LoadFromCommandList(scCommand)
		End Using
	End Function

	Public NotInheritable Class Ordinals

		Public FieldWebOrderSiteCompanyID As Integer
		Public FieldWebOrderSiteID As Integer
		Public FieldCompanyID As Integer

		' Auto-generated constructor
		Public Sub New(ByVal drReader As SqlDataReader, Optional strFieldPrefix As String = Nothing)

			' Get column list
			Dim lstColumns As New List(Of String)
			For intOrdinal As Integer = 0 To drReader.FieldCount - 1
				lstColumns.Add(drReader.GetName(intOrdinal).ToLower())
			Next

			' Calculate ordinals
			FieldWebOrderSiteCompanyID = lstColumns.IndexOf((If(strFieldPrefix, String.Empty) & "webordersitecompanyid"))
			FieldWebOrderSiteID = lstColumns.IndexOf((If(strFieldPrefix, String.Empty) & "webordersiteid"))
			FieldCompanyID = lstColumns.IndexOf((If(strFieldPrefix, String.Empty) & "companyid"))
		End Sub
	End Class

	Public Structure Changes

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

	Public Shared Async Function GetCountAsync(ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Task(Of Integer)
		Using scCommand = CreateCount(Nothing, Nothing, scConnection, stTransaction)
			Return CInt(Await LoadFromScalarAsync(scCommand))
		End Using
	End Function

	Public Shared Async Function LoadAllAsync(ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Task(Of List(Of DbSmsWebOrderSiteCompany))
		Using scCommand = CreateSelect(Nothing, Nothing, Nothing, scConnection, stTransaction)
			Return Await LoadFromCommandListAsync(scCommand)
		End Using
	End Function

	Public Shared Async Function LoadByIDAsync(ByVal gWebOrderSiteCompanyID As System.Guid, ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Task(Of DbSmsWebOrderSiteCompany)
		Using scCommand = CreateSelect(
			{"[WebOrderSiteCompanyID] = @WebOrderSiteCompanyID"},
			{CreateParam("@WebOrderSiteCompanyID", SqlDbType.UniqueIdentifier, gWebOrderSiteCompanyID)},
			Nothing, scConnection, stTransaction)

			Return Await LoadFromCommandAsync(scCommand)
		End Using
	End Function

	Public Async Function SaveAsync(ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Task
		If m_blnIsNew Then
			Using scCommand = CreateInsert(scConnection, stTransaction)
				SetParamsInsert(scCommand)
				Await scCommand.ExecuteNonQueryAsync()
				m_blnIsNew = False
				m_blnIsDirty = False
			End Using
		Else
			If m_blnIsDirty Then
				Using scCommand = CreateUpdate(scConnection, stTransaction)
					SetParamsUpdate(scCommand)
					Await scCommand.ExecuteNonQueryAsync()
					m_blnIsNew = False
					m_blnIsDirty = False
				End Using
			End If
		End If
	End Function

	Public Async Function DeleteAsync(ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Task
		If Not m_blnIsNew Then
			Using scCommand = CreateDelete(scConnection, stTransaction)
				SetParamsDelete(scCommand)
				Await scCommand.ExecuteNonQueryAsync()
			End Using
		End If
	End Function

	Public Shared Async Function SaveAsync(ByVal lstRecords As List(Of DbSmsWebOrderSiteCompany), ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Task(Of Changes)

		' Collect new 
		Dim lst As New LinkedList(Of DbSmsWebOrderSiteCompany)
		For Each scObject In lstRecords
			If scObject.m_blnIsNew OrElse scObject.m_blnIsDirty Then
				lst.AddLast(scObject)
			End If
		Next

		' Use Bulk Merge
		Return Await BulkMergeAsync(lst.ToArray(), True, True, False, scConnection, stTransaction)
	End Function

	Public Shared Async Function SyncAsync(ByVal lstRecords As List(Of DbSmsWebOrderSiteCompany), ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Task(Of Changes)

		' Use Bulk Merge
		Return Await BulkMergeAsync(lstRecords.ToArray(), True, True, True, scConnection, stTransaction)
	End Function

	Public Shared Async Function DeleteAsync(ByVal lstRecords As List(Of DbSmsWebOrderSiteCompany), ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Task(Of Integer)

		' Use Bulk Delete
		Return Await BulkDeleteAsync(lstRecords.ToArray(), scConnection, stTransaction)
	End Function

	Protected Shared Async Function BulkMergeAsync(ByVal atRecords As DbSmsWebOrderSiteCompany(), ByVal blnInsert As Boolean, ByVal blnUpdate As Boolean, ByVal blnDelete As Boolean, ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As Task(Of Changes)

		' Define
		Dim tChanges As Changes
		Dim oSaveException As Exception = Nothing

		' Create temp table
		Await CreateMergeSourceTempTableAsync(scConnection, stTransaction)

		' Perform action
		Try

			' Create bulk object
			Await UploadMergeRecordsToTempAsync(atRecords, scConnection, stTransaction)

			' Create merge
			Using scMerge = CreateBulkMerge(blnInsert, blnUpdate, blnDelete, Nothing, scConnection, stTransaction)

				' Process merge
				tChanges = Await ProcessMergeAsync(atRecords, scMerge, scConnection, stTransaction)
			End Using

		Catch oException As Exception

			' We had a SQL exception, make sure we drop temp table
			oSaveException = oException
		Finally

			' Only drop if not throwing exceptions
			If oSaveException Is Nothing OrElse stTransaction Is Nothing Then

				' Drop 
				DropSourceTempTable(scConnection, stTransaction)
			End If
		End Try

		' We had an exception?
		If oSaveException IsNot Nothing Then

			' Rethrow
			Throw oSaveException
		End If

		' Accept changes after save
		For Each obj In atRecords
			obj.m_blnIsNew = False
			obj.m_blnIsDirty = False
		Next

		' Return total Records affected
		Return tChanges
	End Function

	Protected Shared Async Function BulkDeleteAsync(ByVal atRecords As DbSmsWebOrderSiteCompany(), ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As Task(Of Integer)

		' Define
		Dim dtMerge As DataTable
		Dim drRow As DataRow
		Dim oException As Exception = Nothing
		Dim intCount As Integer

		' Create temp table
		Await CreateDeleteSourceTempTableAsync(scConnection, stTransaction)

		' Perform action
		Try

			' Create bulk object
			dtMerge = CreateBulkDeleteTable()

			' Add records to bulk object
			Try

				' Loop through included rows to pass
				For Each scObject In atRecords

					' Create and set row
					drRow = dtMerge.NewRow
					scObject.SetRowDelete(drRow)
					dtMerge.Rows.Add(drRow)
				Next

				' Bulk copy records
				Using scBulk As New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)
					scBulk.DestinationTableName = "#Source"

					' Add columns
					For Each scColumn As DataColumn In dtMerge.Columns
						scBulk.ColumnMappings.Add(New SqlBulkCopyColumnMapping(scColumn.ColumnName, scColumn.ColumnName))
					Next

					' Upload the bulk data to temp table
					Await scBulk.WriteToServerAsync(dtMerge)
				End Using

			Finally
				dtMerge.Dispose()
			End Try

			' Create delete
			Using scMerge = CreateBulkDelete(scConnection, stTransaction)

				' Execute
				intCount = Await scMerge.ExecuteNonQueryAsync()
			End Using

		Catch oException2 As Exception

			' We had a SQL exception, make sure we drop temp table
			oException = oException2
		Finally

			' Only drop if not throwing exceptions 
			If oException Is Nothing OrElse stTransaction Is Nothing Then

				' Drop 
				DropSourceTempTable(scConnection, stTransaction)
			End If
		End Try

		' We had an exception?
		If oException IsNot Nothing Then

			' Rethrow
			Throw oException
		End If

		' Return count
		Return intCount
	End Function

	Protected Shared Async Function ProcessMergeAsync(ByVal atRecords As DbSmsWebOrderSiteCompany(), ByVal scMerge As SqlCommand, ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As Task(Of Changes)

		' Define
		Dim intInserts As Integer
		Dim intUpdates As Integer
		Dim intDeletes As Integer

		' Process merge
		Using scMergeResults = Await scMerge.ExecuteReaderAsync()
			Try
				While Await scMergeResults.ReadAsync()

					' Get action
					Select Case Convert.ToString(scMergeResults(0)).ToLower()
						Case "insert" : intInserts += 1
						Case "update" : intUpdates += 1
						Case "delete" : intDeletes += 1
					End Select

				End While
			Finally
				scMergeResults.Close()
			End Try
		End Using

		Return New Changes(intInserts, intUpdates, intDeletes)
	End Function

	Protected Shared Async Function UploadMergeRecordsToTempAsync(ByVal atRecords As DbSmsWebOrderSiteCompany(), ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As Task

		' Create bulk object
		Using dtMerge = CreateBulkMergeTable()
			Dim drRow As DataRow

			' Add records to bulk object
			For Each scObject In atRecords

				' Create and set row
				drRow = dtMerge.NewRow
				scObject.SetRowMerge(drRow)
				dtMerge.Rows.Add(drRow)
			Next

			' Bulk copy records
			Using scBulk As New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)
				scBulk.DestinationTableName = "#Source"

				' Add columns
				For Each scColumn As DataColumn In dtMerge.Columns
					scBulk.ColumnMappings.Add(New SqlBulkCopyColumnMapping(scColumn.ColumnName, scColumn.ColumnName))
				Next

				' Upload the bulk data to temp table
				Await scBulk.WriteToServerAsync(dtMerge)
			End Using
		End Using
	End Function

	Protected Shared Async Function CreateMergeSourceTempTableAsync(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As Task

		' SQL statement
		Dim strSQL As String = "CREATE TABLE [#Source] ([WebOrderSiteCompanyID] UNIQUEIDENTIFIER, [WebOrderSiteID] UNIQUEIDENTIFIER, [CompanyID] INT, [__RecordIndex__] BIGINT IDENTITY(0, 1), [__MODIFIED__] BIT NOT NULL)"

		' Create temp file
		Using scCommand As New SqlCommand(strSQL, scConnection, stTransaction)
			scCommand.CommandTimeout = SQLTIMEOUT

			' Execute
			Await scCommand.ExecuteNonQueryAsync()
		End Using
	End Function

	Protected Shared Async Function CreateDeleteSourceTempTableAsync(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As Task

		' SQL statement
		Dim strSQL As String = "CREATE TABLE [#Source] ([WebOrderSiteCompanyID] UNIQUEIDENTIFIER)"

		' Create temp file
		Using scCommand As New SqlCommand(strSQL, scConnection, stTransaction)
			scCommand.CommandTimeout = SQLTIMEOUT

			' Execute
			Await scCommand.ExecuteNonQueryAsync()
		End Using
	End Function

	Protected Shared Async Function DropSourceTempTableAsync(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As Task

		' SQL statement
		Dim strSQL As String = "DROP TABLE [#Source]"

		' Create temp file
		Using scCommand As New SqlCommand(strSQL, scConnection, stTransaction)
			scCommand.CommandTimeout = SQLTIMEOUT

			' Execute
			Await scCommand.ExecuteNonQueryAsync()
		End Using
	End Function

	Protected Shared Async Function LoadFromScalarAsync(ByVal scCommand As SqlCommand) As Task(Of Object)

		' Execute
		Return Await scCommand.ExecuteScalarAsync()
	End Function

	Protected Shared Async Function LoadFromCommandAsync(ByVal scCommand As SqlCommand) As Task(Of DbSmsWebOrderSiteCompany)

		' Execute
		Using drData = Await scCommand.ExecuteReaderAsync
			Try

				' Load
				If Await drData.ReadAsync Then
					Return New DbSmsWebOrderSiteCompany(drData)
				End If
			Finally
				drData.Close()
			End Try
		End Using

		Return Nothing
	End Function

	Protected Shared Async Function LoadFromCommandListAsync(ByVal scCommand As SqlCommand) As Task(Of List(Of DbSmsWebOrderSiteCompany))

		' Define
		Dim lstRecords As New List(Of DbSmsWebOrderSiteCompany)

		' Execute
		Using drData = Await scCommand.ExecuteReaderAsync
			Try

				' Load
				While Await drData.ReadAsync
					lstRecords.Add(New DbSmsWebOrderSiteCompany(drData))
				End While
			Finally
				drData.Close()
			End Try
		End Using

		Return lstRecords
	End Function

	Public Shared Async Function LoadByWebOrderSiteIDAsync(ByVal gWebOrderSiteID As System.Guid, ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Task(Of List(Of DbSmsWebOrderSiteCompany))
		Using scCommand = CreateSelect(
			{"[WebOrderSiteID] = @WebOrderSiteID"},
			{CreateParam("@WebOrderSiteID", SqlDbType.UniqueIdentifier, gWebOrderSiteID)},
			Nothing, scConnection, stTransaction)

			Return Await LoadFromCommandListAsync(scCommand)
		End Using
	End Function
End Class
