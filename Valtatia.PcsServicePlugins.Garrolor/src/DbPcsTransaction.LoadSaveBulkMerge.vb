' Moves transaction records between objects and the [Transaction] table, one at a time or in bulk.
' Single-record Save and Delete run commands built elsewhere in the class and clear the new and
' dirty flags themselves. Bulk work creates a #Source temp table on the connection, fills it from
' a DataTable with SqlBulkCopy, runs one merge or delete command against it, and always drops it
' again. The merge returns one row per affected record, and the record index on that row is used
' to write database IDs back into the right objects. The static loaders build SELECT or COUNT text
' from optional WHERE and ORDER BY fragments and read the results into new instances.
Imports System.ComponentModel
Imports System.Data.SqlClient

Partial Public Class DbPcsTransaction
	Implements INotifyPropertyChanged

	''' <summary>
	''' Fills a row from CreateBulkMergeTable by column position, so item N here must be column N
	''' there: inserting or reordering a column in one place without the other puts values under the
	''' wrong names. Items 0 to 12 are copied as they are. From item 13 on, each field that holds
	''' Nothing is written as DBNull.Value, so the temp table gets SQL NULL instead of a failed
	''' conversion.
	''' </summary>
	Protected Sub SetRowMerge(drRow As DataRow)
        drRow.Item(0) = m_lngfldTransactionID
        drRow.Item(1) = m_strfldProductCode
        drRow.Item(2) = m_strfldGradeCode
        drRow.Item(3) = m_blnfldTransactionFresh
        drRow.Item(4) = m_strfldPackageCode
        drRow.Item(5) = m_dfldTransactionDateTime
        drRow.Item(6) = m_intfldTransactionExpiryOffset
        drRow.Item(7) = m_dfldTransactionExpiryDate
        drRow.Item(8) = If(m_intfldTransactionPieces IsNot Nothing, CObj(CInt(m_intfldTransactionPieces)), System.DBNull.Value)
        drRow.Item(9) = m_decfldTransactionNetWeight
        drRow.Item(10) = m_blnfldTransactionExport
        drRow.Item(11) = m_shtfldOperatorCode
        drRow.Item(12) = m_blnfldTransactionCarton
        drRow.Item(13) = If(m_lngfldProductEAN IsNot Nothing, CObj(CLng(m_lngfldProductEAN)), System.DBNull.Value)
        drRow.Item(14) = If(m_lngfldTransactionStateID IsNot Nothing, CObj(CLng(m_lngfldTransactionStateID)), System.DBNull.Value)
        drRow.Item(15) = If(m_blnfldTransactionSold IsNot Nothing, CObj(CBool(m_blnfldTransactionSold)), System.DBNull.Value)
        drRow.Item(16) = If(m_strfldTransactionPC IsNot Nothing, CObj(m_strfldTransactionPC), System.DBNull.Value)
        drRow.Item(17) = If(m_lngfldBatchID IsNot Nothing, CObj(CLng(m_lngfldBatchID)), System.DBNull.Value)
        drRow.Item(18) = If(m_blnfldTrasnactionMark IsNot Nothing, CObj(CBool(m_blnfldTrasnactionMark)), System.DBNull.Value)
        drRow.Item(19) = If(m_strfldTrasnactionNote IsNot Nothing, CObj(m_strfldTrasnactionNote), System.DBNull.Value)
        drRow.Item(20) = If(m_strfldTransactionSupplier IsNot Nothing, CObj(m_strfldTransactionSupplier), System.DBNull.Value)
        drRow.Item(21) = If(m_decfldTransactionTareWeight IsNot Nothing, CObj(CDec(m_decfldTransactionTareWeight)), System.DBNull.Value)
        drRow.Item(22) = If(m_strfldTransactionCustomer IsNot Nothing, CObj(m_strfldTransactionCustomer), System.DBNull.Value)
        drRow.Item(23) = If(m_decfldTransactionPrice IsNot Nothing, CObj(CDec(m_decfldTransactionPrice)), System.DBNull.Value)
        drRow.Item(24) = If(m_strfldExternalSerial IsNot Nothing, CObj(m_strfldExternalSerial), System.DBNull.Value)
        drRow.Item(25) = If(m_blnfldIsProcessed IsNot Nothing, CObj(CBool(m_blnfldIsProcessed)), System.DBNull.Value)
        drRow.Item(26) = If(m_decfldTransactionActualWeight IsNot Nothing, CObj(CDec(m_decfldTransactionActualWeight)), System.DBNull.Value)
        drRow.Item(27) = If(m_blnfldTransactionSubOp IsNot Nothing, CObj(CBool(m_blnfldTransactionSubOp)), System.DBNull.Value)
        drRow.Item(28) = If(m_strNonTraceableNote IsNot Nothing, CObj(m_strNonTraceableNote), System.DBNull.Value)
        drRow.Item(29) = If(m_decStockQty IsNot Nothing, CObj(CDec(m_decStockQty)), System.DBNull.Value)
        drRow.Item(30) = If(m_decStockConsumed IsNot Nothing, CObj(CDec(m_decStockConsumed)), System.DBNull.Value)
        drRow.Item(31) = If(m_intfldTransactionOrderID IsNot Nothing, CObj(CInt(m_intfldTransactionOrderID)), System.DBNull.Value)
        drRow.Item(32) = If(m_lngfldKillNumber IsNot Nothing, CObj(CLng(m_lngfldKillNumber)), System.DBNull.Value)
        drRow.Item(33) = If(m_decfldTemperature IsNot Nothing, CObj(CDec(m_decfldTemperature)), System.DBNull.Value)
	End Sub

	''' <summary>
	''' Only the key is needed, because the delete temp table and DataTable have the single
	''' fldTransactionID column.
	''' </summary>
	Protected Sub SetRowDelete(drRow As DataRow)
		drRow.Item(0) = m_lngfldTransactionID
	End Sub

#Region " Static Loader Functions "

	''' <summary>
	''' Counts every row in [Transaction], since no WHERE fragments or parameters are passed; the
	''' COUNT(*) scalar is cast to Integer.
	''' </summary>
	Public Shared Function GetCount(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Integer

		Using cmdCommand As SqlCommand = CreateCount(Nothing, Nothing, scConnection, stTransaction)

			Return CInt(LoadFromScalar(cmdCommand))

		End Using

	End Function

	''' <summary>
	''' Reads the whole table with no filter, sort or row limit; an empty table gives an empty list,
	''' not Nothing.
	''' </summary>
	Public Shared Function LoadAll(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As List(Of DbPcsTransaction)

		Using cmdCommand As SqlCommand = CreateSelect(Nothing, Nothing, Nothing, scConnection, stTransaction)

			Return LoadFromCommandList(cmdCommand)

		End Using

	End Function

	''' <summary>
	''' Returns the first row whose key matches, or Nothing when none does, because LoadFromCommand
	''' only reads past one row.
	''' </summary>
	Public Shared Function LoadByID( _
			lngfldTransactionID As Long, _
			scConnection As SqlConnection, _
			Optional stTransaction As SqlTransaction = Nothing _
			 ) As DbPcsTransaction

		' The ID goes in as a BigInt parameter, and the WHERE fragment refers to it by the same
		' name.
		Using cmdCommand As SqlCommand = CreateSelect( _
			New String() {"[fldTransactionID] = @fldTransactionID"}, _
			New SqlParameter() {CreateParam("@fldTransactionID", SqlDbType.BigInt, lngfldTransactionID)}, _
			Nothing, _
			scConnection, stTransaction)

			Return LoadFromCommand(cmdCommand)

		End Using

	End Function

#End Region

#Region " Save "

	''' <summary>
	''' A new record is inserted, a dirty record is updated, and a clean record that is not new
	''' sends nothing to the database.
	''' </summary>
	Public Sub Save(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing)

		If m_blnIsNew Then

			Using cmdInsert As SqlCommand = CreateInsert(scConnection, stTransaction)

				SetParamsInsert(cmdInsert)

				' The insert command is read as a scalar holding the new key, which is stored
				' through the property so the object matches its database row.
				fldTransactionID = CLng(cmdInsert.ExecuteScalar())

				' The flags are cleared only after the command succeeds; if it throws, the record
				' stays new and a later Save retries the insert.
				m_blnIsNew = False
				m_blnIsDirty = False

			End Using

		ElseIf m_blnIsDirty Then

			Using cmdUpdate As SqlCommand = CreateUpdate(scConnection, stTransaction)

				SetParamsUpdate(cmdUpdate)

				cmdUpdate.ExecuteNonQuery()

				m_blnIsNew = False
				m_blnIsDirty = False

			End Using

		End If

	End Sub

	''' <summary>
	''' A record that was never saved has no row to remove, so nothing runs. The flags are left
	''' unchanged after a delete.
	''' </summary>
	Public Sub Delete(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing)

		If Not m_blnIsNew Then

			Using cmdDelete As SqlCommand = CreateDelete(scConnection, stTransaction)

				SetParamsDelete(cmdDelete)

				cmdDelete.ExecuteNonQuery()

			End Using

		End If

	End Sub

#End Region

#Region " Static Save Functions "

	''' <summary>
	''' Only new or dirty records go to the merge, with insert and update enabled and delete
	''' disabled. The filtered array is what ProcessMerge indexes, so returned IDs land on the
	''' filtered records, not at positions in lstRecords.
	''' </summary>
	Public Shared Function Save(lstRecords As List(Of DbPcsTransaction), scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Changes

		Dim lstToUpdate As New LinkedList(Of DbPcsTransaction)

		For Each tblItem As DbPcsTransaction In lstRecords

			If tblItem.m_blnIsNew OrElse tblItem.m_blnIsDirty Then

				lstToUpdate.AddLast(tblItem)

			End If

		Next

		Return BulkMerge(lstToUpdate.ToArray(), True, True, False, scConnection, stTransaction)

	End Function

	''' <summary>
	''' Sends every record in the list, clean ones included, with all three merge actions enabled.
	''' What the delete flag removes is decided by the SQL that CreateBulkMerge builds.
	''' </summary>
	Public Shared Function Sync(lstRecords As List(Of DbPcsTransaction), scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Changes

		Return BulkMerge(lstRecords.ToArray(), True, True, True, scConnection, stTransaction)

	End Function

#End Region

#Region " Delete "

	''' <summary>
	''' Removes the listed rows by key in one statement and returns the count reported by
	''' ExecuteNonQuery.
	''' </summary>
	Public Shared Function Delete(lstRecords As List(Of DbPcsTransaction), scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Integer

		Return BulkDelete(lstRecords.ToArray(), scConnection, stTransaction)

	End Function

#End Region

#Region " Bulk Internals "

	''' <summary>
	''' Temp table, upload, merge, and the drop run in that order on one connection and transaction.
	''' The drop is in Finally, so a failed upload or merge never leaves #Source behind to block the
	''' next bulk call.
	''' </summary>
	Private Shared Function BulkMerge(atRecords() As DbPcsTransaction, blnInsert As Boolean, blnUpdate As Boolean, blnDelete As Boolean, scConnection As SqlConnection, stTransaction As SqlTransaction) As Changes

		' Created outside the Try: if creation fails there is no table to drop, and the Finally
		' would otherwise hide the first error behind a second one.
		CreateMergeSourceTempTable(scConnection, stTransaction)

		Dim chgResult As Changes

		Try

			UploadMergeRecordsToTemp(atRecords, scConnection, stTransaction)

			Using scMerge As SqlCommand = CreateBulkMerge(blnInsert, blnUpdate, blnDelete, Nothing, scConnection, stTransaction)

				chgResult = ProcessMerge(atRecords, scMerge, scConnection, stTransaction)

			End Using

		Finally

			DropSourceTempTable(scConnection, stTransaction)

		End Try

		' Reached only when the merge succeeded, so after an exception every record keeps its
		' flags and can be sent again.
		For Each tblChild As DbPcsTransaction In atRecords

			tblChild.m_blnIsNew = False
			tblChild.m_blnIsDirty = False

		Next

		Return chgResult

	End Function

	''' <summary>
	''' Same create, fill, run, drop pattern as BulkMerge, but the temp table holds only the keys to
	''' delete.
	''' </summary>
	Private Shared Function BulkDelete(atRecords() As DbPcsTransaction, scConnection As SqlConnection, stTransaction As SqlTransaction) As Integer

		CreateDeleteSourceTempTable(scConnection, stTransaction)

		Try

			Using tblToDelete As DataTable = CreateBulkDeleteTable()

				For Each tblItem As DbPcsTransaction In atRecords

					Dim drNewRow As DataRow = tblToDelete.NewRow()

					tblItem.SetRowDelete(drNewRow)

					tblToDelete.Rows.Add(drNewRow)

				Next

				Using scBulkCopy As New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)

					scBulkCopy.DestinationTableName = "#Source"

					' Columns are mapped by name, so the DataTable's column order does not have to
					' match the temp table.
					For Each dcColumn As DataColumn In tblToDelete.Columns

						scBulkCopy.ColumnMappings.Add(New SqlBulkCopyColumnMapping(dcColumn.ColumnName, dcColumn.ColumnName))

					Next

					scBulkCopy.WriteToServer(tblToDelete)

				End Using

			End Using

			Using scMerge As SqlCommand = CreateBulkDelete(scConnection, stTransaction)

				' The value is returned inside the Try, so the Finally still drops #Source before
				' the caller gets the count.
				Return scMerge.ExecuteNonQuery()

			End Using

		Finally

			DropSourceTempTable(scConnection, stTransaction)

		End Try

	End Function

	''' <summary>
	''' Each row the merge returns holds the row's key in column 0, the action text in column 1, and
	''' the source record index in column 2.
	''' </summary>
	Private Shared Function ProcessMerge(atRecords() As DbPcsTransaction, scMerge As SqlCommand, scConnection As SqlConnection, stTransaction As SqlTransaction) As Changes

		Using drReader = scMerge.ExecuteReader()

			Try

				Dim intInserted As Integer
				Dim intUpdated As Integer
				Dim intDeleted As Integer

				Do While drReader.Read()

					' A NULL index means the row has no matching source record, so there is no
					' object to update and it is only counted.
					If Not drReader.IsDBNull(2) Then

						' The index is the zero-based __RecordIndex__ identity, taken in upload
						' order. For example, the third record in atRecords has index 2 and
						' receives the key returned for it. Inserted records get their new
						' database IDs this way.
						atRecords(CInt(drReader(2))).fldTransactionID = CLng(drReader(0))

					End If

					' The action is compared in lower case, so "INSERT" and "insert" count the
					' same. Any other text is read but not counted.
					Select Case CStr(drReader(1)).ToLower()

						Case "insert" : intInserted += 1
						Case "update" : intUpdated += 1
						Case "delete" : intDeleted += 1

					End Select

				Loop

				Return New Changes(intInserted, intUpdated, intDeleted)

			Finally

				drReader.Close()

			End Try

		End Using

	End Function

	''' <summary>
	''' Rows are added in array order, and that order becomes the __RecordIndex__ values
	''' ProcessMerge uses to find records again.
	''' </summary>
	Private Shared Sub UploadMergeRecordsToTemp(atRecords() As DbPcsTransaction, scConnection As SqlConnection, stTransaction As SqlTransaction)

		Using tblToMerge As DataTable = CreateBulkMergeTable()

			For Each tblItem As DbPcsTransaction In atRecords

				Dim drNewRow As DataRow = tblToMerge.NewRow()
				tblItem.SetRowMerge(drNewRow)

				tblToMerge.Rows.Add(drNewRow)

			Next

			Using scBulkCopy As New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)

				scBulkCopy.DestinationTableName = "#Source"

				' Only the DataTable's columns are mapped, so __RecordIndex__ gets no value from
				' the client and the server fills it from its identity.
				For Each dcColumn As DataColumn In tblToMerge.Columns

					scBulkCopy.ColumnMappings.Add(New SqlBulkCopyColumnMapping(dcColumn.ColumnName, dcColumn.ColumnName))

				Next

				scBulkCopy.WriteToServer(tblToMerge)

			End Using

		End Using

	End Sub

	''' <summary>
	''' #Source is a local temp table, so it is seen only on this connection; the merge command must
	''' run on the same connection. Its column types follow CreateBulkMergeTable so bulk copy can
	''' convert each value. IDENTITY(0, 1) numbers rows from zero to match positions in the uploaded
	''' array.
	''' </summary>
	Protected Shared Sub CreateMergeSourceTempTable(scConnection As SqlConnection, stTransaction As SqlTransaction)

		Dim strCreateTemp As String = "CREATE TABLE [#Source] " & _
				"([fldTransactionID] BIGINT, " & _
				"[fldProductCode] VARCHAR(MAX), " & _
				"[fldGradeCode] VARCHAR(MAX), " & _
				"[fldTransactionFresh] BIT, " & _
				"[fldPackageCode] VARCHAR(MAX), " & _
				"[fldTransactionDateTime] DATETIME, " & _
				"[fldTransactionExpiryOffset] INT, " & _
				"[fldTransactionExpiryDate] DATETIME, " & _
				"[fldTransactionPieces] INT, " & _
				"[fldTransactionNetWeight] MONEY, " & _
				"[fldTransactionExport] BIT, " & _
				"[fldOperatorCode] SMALLINT, " & _
				"[fldTransactionCarton] BIT, " & _
				"[fldProductEAN] BIGINT, " & _
				"[fldTransactionStateID] BIGINT, " & _
				"[fldTransactionSold] BIT, " & _
				"[fldTransactionPC] VARCHAR(MAX), " & _
				"[fldBatchID] BIGINT, " & _
				"[fldTrasnactionMark] BIT, " & _
				"[fldTrasnactionNote] VARCHAR(MAX), " & _
				"[fldTransactionSupplier] VARCHAR(MAX), " & _
				"[fldTransactionTareWeight] MONEY, " & _
				"[fldTransactionCustomer] VARCHAR(MAX), " & _
				"[fldTransactionPrice] SMALLMONEY, " & _
				"[fldExternalSerial] NVARCHAR(MAX), " & _
				"[fldIsProcessed] BIT, " & _
				"[fldTransactionActualWeight] DECIMAL(29,9), " & _
				"[fldTransactionSubOp] BIT, " & _
				"[NonTraceableNote] VARCHAR(MAX), " & _
				"[StockQty] DECIMAL(29,9), " & _
				"[StockConsumed] DECIMAL(29,9), " & _
				"[fldTransactionOrderID] INT, " & _
				"[fldKillNumber] BIGINT, " & _
				"[fldTemperature] DECIMAL(29,9), " & _
				"[__RecordIndex__] BIGINT IDENTITY(0, 1))"

		Using scCommand As New SqlCommand(strCreateTemp, scConnection, stTransaction)

			scCommand.CommandTimeout = SQLTIMEOUT

			scCommand.ExecuteNonQuery()

		End Using

	End Sub

	''' <summary>
	''' Uses the same #Source name as the merge table, so only one bulk operation can hold it at a
	''' time on a connection; creating it while it already exists fails.
	''' </summary>
	Protected Shared Sub CreateDeleteSourceTempTable(scConnection As SqlConnection, stTransaction As SqlTransaction)

		Dim strCreateTemp As String = "CREATE TABLE [#Source] " & _
				"([fldTransactionID] BIGINT)"

		Using scCommand As New SqlCommand(strCreateTemp, scConnection, stTransaction)

			scCommand.CommandTimeout = SQLTIMEOUT

			scCommand.ExecuteNonQuery()

		End Using

	End Sub

	''' <summary>
	''' Called from Finally blocks, so it also runs after a failed upload or command.
	''' </summary>
	Protected Shared Sub DropSourceTempTable(scConnection As SqlConnection, stTransaction As SqlTransaction)

		Dim strDropTemp As String = "DROP TABLE [#Source]"

		Using scCommand As New SqlCommand(strDropTemp, scConnection, stTransaction)

			scCommand.CommandTimeout = SQLTIMEOUT

			scCommand.ExecuteNonQuery()

		End Using

	End Sub

	''' <summary>
	''' Column names must equal the #Source column names, because the bulk copy maps by name. Column
	''' order must match the item positions written in SetRowMerge.
	''' </summary>
	Private Shared Function CreateBulkMergeTable() As DataTable

		Dim dtbResult As New DataTable("Transaction")

		With dtbResult

			.Columns.Add("fldTransactionID", GetType(Long))
            .Columns.Add("fldProductCode", GetType(String))
            .Columns.Add("fldGradeCode", GetType(String))
            .Columns.Add("fldTransactionFresh", GetType(Boolean))
            .Columns.Add("fldPackageCode", GetType(String))
            .Columns.Add("fldTransactionDateTime", GetType(Date))
            .Columns.Add("fldTransactionExpiryOffset", GetType(Integer))
            .Columns.Add("fldTransactionExpiryDate", GetType(Date))
            .Columns.Add("fldTransactionPieces", GetType(Integer))
            .Columns.Add("fldTransactionNetWeight", GetType(Decimal))
            .Columns.Add("fldTransactionExport", GetType(Boolean))
            .Columns.Add("fldOperatorCode", GetType(Short))
            .Columns.Add("fldTransactionCarton", GetType(Boolean))
            .Columns.Add("fldProductEAN", GetType(Long))
            .Columns.Add("fldTransactionStateID", GetType(Long))
            .Columns.Add("fldTransactionSold", GetType(Boolean))
            .Columns.Add("fldTransactionPC", GetType(String))
            .Columns.Add("fldBatchID", GetType(Long))
            .Columns.Add("fldTrasnactionMark", GetType(Boolean))
            .Columns.Add("fldTrasnactionNote", GetType(String))
            .Columns.Add("fldTransactionSupplier", GetType(String))
            .Columns.Add("fldTransactionTareWeight", GetType(Decimal))
            .Columns.Add("fldTransactionCustomer", GetType(String))
            .Columns.Add("fldTransactionPrice", GetType(Decimal))
            .Columns.Add("fldExternalSerial", GetType(String))
            .Columns.Add("fldIsProcessed", GetType(Boolean))
            .Columns.Add("fldTransactionActualWeight", GetType(Decimal))
            .Columns.Add("fldTransactionSubOp", GetType(Boolean))
            .Columns.Add("NonTraceableNote", GetType(String))
            .Columns.Add("StockQty", GetType(Decimal))
            .Columns.Add("StockConsumed", GetType(Decimal))
            .Columns.Add("fldTransactionOrderID", GetType(Integer))
            .Columns.Add("fldKillNumber", GetType(Long))
            .Columns.Add("fldTemperature", GetType(Decimal))

		End With

		Return dtbResult

	End Function

	''' <summary>
	''' Holds just the key column, matching CreateDeleteSourceTempTable and SetRowDelete.
	''' </summary>
	Private Shared Function CreateBulkDeleteTable() As DataTable

		Dim dtbResult As New DataTable("Transaction")

		With dtbResult

			.Columns.Add("fldTransactionID", GetType(Long))

		End With

		Return dtbResult

	End Function

	Protected Shared Function LoadFromScalar(scCommand As SqlCommand) As Object

		Return scCommand.ExecuteScalar()

	End Function

	''' <summary>
	''' Builds an instance from the first row only; any further rows are ignored, and an empty
	''' result returns Nothing.
	''' </summary>
	Protected Shared Function LoadFromCommand(scCommand As SqlCommand) As DbPcsTransaction

		Dim tblResult As DbPcsTransaction = Nothing

		Using drData As SqlDataReader = scCommand.ExecuteReader()

			Try

				If drData.Read() Then

					tblResult = New DbPcsTransaction(drData)

				End If

			Finally

				drData.Close()

			End Try

		End Using

		Return tblResult

	End Function

	''' <summary>
	''' Builds one instance per row, in the order the reader returns them; no rows gives an empty
	''' list.
	''' </summary>
	Protected Shared Function LoadFromCommandList(scCommand As SqlCommand) As List(Of DbPcsTransaction)

		Dim lstResult = New List(Of DbPcsTransaction)

		Using drData As SqlDataReader = scCommand.ExecuteReader()

			Try

				Do While drData.Read()

					lstResult.Add(New DbPcsTransaction(drData))

				Loop

			Finally

				drData.Close()

			End Try

		End Using

		Return lstResult

	End Function

	''' <summary>
	''' The value is passed as given, so a caller who wants SQL NULL must pass DBNull.Value.
	''' </summary>
	Protected Shared Function CreateParam(strName As String, sdtType As SqlDbType, objValue As Object) As SqlParameter

		Return New SqlParameter(strName, sdtType) With {.Value = objValue}

	End Function

	''' <summary>
	''' Each WHERE fragment is wrapped in parentheses and joined with AND, so an OR inside one
	''' fragment cannot spread to the others. For example {"a = 1", "b = 2 OR c = 3"} gives WHERE (a
	''' = 1) AND (b = 2 OR c = 3). Fragments are inserted as SQL text; values belong in aspParams.
	''' </summary>
	Protected Shared Function CreateCount( _
				astrWhere As String(), _
				aspParams As SqlParameter(), _
				scConnection As SqlConnection, _
				stTransaction As SqlTransaction _
				 ) As SqlCommand

		Dim strSQL As String = "SELECT COUNT(*)" & vbCrLf & _
				"FROM [Transaction]"

		If astrWhere IsNot Nothing AndAlso astrWhere.Length > 0 Then

			strSQL &= vbCrLf & "WHERE (" & String.Join(")" & vbCrLf & "AND (", astrWhere) & ")"

		End If

		Dim scResult As New SqlCommand(strSQL, scConnection, stTransaction)
		scResult.CommandTimeout = SQLTIMEOUT

		If aspParams IsNot Nothing AndAlso aspParams.Length > 0 Then

			scResult.Parameters.AddRange(aspParams)

		End If

		Return scResult

	End Function

	''' <summary>
	''' Passes -1 as the limit, which the other overload reads as no TOP clause.
	''' </summary>
	Protected Shared Function CreateSelect( _
				astrWhere As String(), _
				aspParams As SqlParameter(), _
				astrSort As String(), _
				scConnection As SqlConnection, _
				stTransaction As SqlTransaction _
				 ) As SqlCommand

		Return CreateSelect(astrWhere, aspParams, astrSort, -1, scConnection, stTransaction)

	End Function

	''' <summary>
	''' A negative intLimit selects every matching row; zero or more adds TOP, so 5 gives SELECT TOP
	''' (5) and 0 returns no rows. WHERE fragments are combined the same way as in CreateCount.
	''' </summary>
	Protected Shared Function CreateSelect( _
				astrWhere As String(), _
				aspParams As SqlParameter(), _
				astrSort As String(), _
				intLimit As Integer, _
				scConnection As SqlConnection, _
				stTransaction As SqlTransaction _
				 ) As SqlCommand

		Dim strSQL As String
		If intLimit < 0 Then

			strSQL = "SELECT "

		Else

			strSQL = "SELECT TOP (" & intLimit & ") "

		End If

		strSQL &= "[fldTransactionID], " & _
				"[fldProductCode], " & _
				"[fldGradeCode], " & _
				"[fldTransactionFresh], " & _
				"[fldPackageCode], " & _
				"[fldTransactionDateTime], " & _
				"[fldTransactionExpiryOffset], " & _
				"[fldTransactionExpiryDate], " & _
				"[fldTransactionPieces], " & _
				"[fldTransactionNetWeight], " & _
				"[fldTransactionExport], " & _
				"[fldOperatorCode], " & _
				"[fldTransactionCarton], " & _
				"[fldProductEAN], " & _
				"[fldTransactionStateID], " & _
				"[fldTransactionSold], " & _
				"[fldTransactionPC], " & _
				"[fldBatchID], " & _
				"[fldTrasnactionMark], " & _
				"[fldTrasnactionNote], " & _
				"[fldTransactionSupplier], " & _
				"[fldTransactionTareWeight], " & _
				"[fldTransactionCustomer], " & _
				"[fldTransactionPrice], " & _
				"[fldExternalSerial], " & _
				"[fldIsProcessed], " & _
				"[fldTransactionActualWeight], " & _
				"[fldTransactionSubOp], " & _
				"[NonTraceableNote], " & _
				"[StockQty], " & _
				"[StockConsumed], " & _
				"[fldTransactionOrderID], " & _
				"[fldKillNumber], " & _
				"[fldTemperature]" & vbCrLf & _
				"FROM [Transaction]"

		If astrWhere IsNot Nothing AndAlso astrWhere.Length > 0 Then

			strSQL &= vbCrLf & "WHERE (" & String.Join(")" & vbCrLf & "AND (", astrWhere) & ")"

		End If

		' Sort fragments are joined with commas in the order given, so {"[fldBatchID]",
		' "[fldTransactionID] DESC"} sorts by batch first.
		If astrSort IsNot Nothing AndAlso astrSort.Length > 0 Then

			strSQL &= vbCrLf & "ORDER BY " & String.Join(", ", astrSort)

		End If

		Dim scResult As New SqlCommand(strSQL, scConnection, stTransaction)
		scResult.CommandTimeout = SQLTIMEOUT

		' Parameters are attached only when some are supplied. Each name used in a WHERE fragment
		' must be among them, or the command fails when it runs.
		If aspParams IsNot Nothing AndAlso aspParams.Length > 0 Then

			scResult.Parameters.AddRange(aspParams)

		End If

		Return scResult

	End Function

#End Region

End Class
