' Locates reader columns by name and provides async count, load, save and delete operations for
' DbPcsTransaction rows over a caller-supplied SqlConnection and optional SqlTransaction. The load
' and count methods build a command with CreateSelect or CreateCount and pass it to shared loader
' helpers. The instance SaveAsync chooses insert or update from the new and dirty flags and clears
' both flags once the command finishes. The list SaveAsync keeps only new or dirty records and
' sends them in one BulkMergeAsync call, which returns the counts as a Changes value.
Imports System.Data.SqlClient


Partial Public Class DbPcsTransaction
	Implements System.ComponentModel.INotifyPropertyChanged

	Partial Public NotInheritable Class Ordinals
		' Initialize the Ordinals class with the columns in the SqlDataReader
		Public Sub New(drReader As SqlDataReader, Optional strFieldPrefix As String = Nothing)
			' Reader names are lowercased so they match the lowercase keys below whatever their
			' case in the query. IndexOf gives -1 when a column is absent and the first position
			' when a name repeats.
			Dim lstFieldNames As New List(Of String)
			For i As Integer = 0 To drReader.FieldCount - 1
				lstFieldNames.Add(drReader.GetName(i).ToLower)
			Next
			' A Nothing prefix becomes an empty string, so each key is the bare name. With prefix
			' "t_" the lookup is for "t_fldtransactionid".
			FieldfldTransactionID = lstFieldNames.IndexOf(If(strFieldPrefix, String.Empty) & "fldtransactionid")
			FieldfldProductCode = lstFieldNames.IndexOf(If(strFieldPrefix, String.Empty) & "fldproductcode")
			FieldfldGradeCode = lstFieldNames.IndexOf(If(strFieldPrefix, String.Empty) & "fldgradecode")
			FieldfldTransactionFresh = lstFieldNames.IndexOf(If(strFieldPrefix, String.Empty) & "fldtransactionfresh")
			FieldfldPackageCode = lstFieldNames.IndexOf(If(strFieldPrefix, String.Empty) & "fldpackagecode")
			FieldfldTransactionDateTime = lstFieldNames.IndexOf(If(strFieldPrefix, String.Empty) & "fldtransactiondatetime")
			FieldfldTransactionExpiryOffset = lstFieldNames.IndexOf(If(strFieldPrefix, String.Empty) & "fldtransactionexpiryoffset")
			FieldfldTransactionExpiryDate = lstFieldNames.IndexOf(If(strFieldPrefix, String.Empty) & "fldtransactionexpirydate")
			FieldfldTransactionPieces = lstFieldNames.IndexOf(If(strFieldPrefix, String.Empty) & "fldtransactionpieces")
			FieldfldTransactionNetWeight = lstFieldNames.IndexOf(If(strFieldPrefix, String.Empty) & "fldtransactionnetweight")
			FieldfldTransactionExport = lstFieldNames.IndexOf(If(strFieldPrefix, String.Empty) & "fldtransactionexport")
			FieldfldOperatorCode = lstFieldNames.IndexOf(If(strFieldPrefix, String.Empty) & "fldoperatorcode")
			FieldfldTransactionCarton = lstFieldNames.IndexOf(If(strFieldPrefix, String.Empty) & "fldtransactioncarton")
			FieldfldProductEAN = lstFieldNames.IndexOf(If(strFieldPrefix, String.Empty) & "fldproductean")
			FieldfldTransactionStateID = lstFieldNames.IndexOf(If(strFieldPrefix, String.Empty) & "fldtransactionstateid")
			FieldfldTransactionSold = lstFieldNames.IndexOf(If(strFieldPrefix, String.Empty) & "fldtransactionsold")
			FieldfldTransactionPC = lstFieldNames.IndexOf(If(strFieldPrefix, String.Empty) & "fldtransactionpc")
			FieldfldBatchID = lstFieldNames.IndexOf(If(strFieldPrefix, String.Empty) & "fldbatchid")
			' This key and the next are matched exactly as spelled here, so a column needs this
			' spelling to be found.
			FieldfldTrasnactionMark = lstFieldNames.IndexOf(If(strFieldPrefix, String.Empty) & "fldtrasnactionmark")
			FieldfldTrasnactionNote = lstFieldNames.IndexOf(If(strFieldPrefix, String.Empty) & "fldtrasnactionnote")
			FieldfldTransactionSupplier = lstFieldNames.IndexOf(If(strFieldPrefix, String.Empty) & "fldtransactionsupplier")
			FieldfldTransactionTareWeight = lstFieldNames.IndexOf(If(strFieldPrefix, String.Empty) & "fldtransactiontareweight")
			FieldfldTransactionCustomer = lstFieldNames.IndexOf(If(strFieldPrefix, String.Empty) & "fldtransactioncustomer")
			FieldfldTransactionPrice = lstFieldNames.IndexOf(If(strFieldPrefix, String.Empty) & "fldtransactionprice")
			FieldfldExternalSerial = lstFieldNames.IndexOf(If(strFieldPrefix, String.Empty) & "fldexternalserial")
			FieldfldIsProcessed = lstFieldNames.IndexOf(If(strFieldPrefix, String.Empty) & "fldisprocessed")
			FieldfldTransactionActualWeight = lstFieldNames.IndexOf(If(strFieldPrefix, String.Empty) & "fldtransactionactualweight")
			FieldfldTransactionSubOp = lstFieldNames.IndexOf(If(strFieldPrefix, String.Empty) & "fldtransactionsubop")
			' These three keys lack the "fld" start but are still looked up with strFieldPrefix in
			' front.
			FieldNonTraceableNote = lstFieldNames.IndexOf(If(strFieldPrefix, String.Empty) & "nontraceablenote")
			FieldStockQty = lstFieldNames.IndexOf(If(strFieldPrefix, String.Empty) & "stockqty")
			FieldStockConsumed = lstFieldNames.IndexOf(If(strFieldPrefix, String.Empty) & "stockconsumed")
			FieldfldTransactionOrderID = lstFieldNames.IndexOf(If(strFieldPrefix, String.Empty) & "fldtransactionorderid")
			FieldfldKillNumber = lstFieldNames.IndexOf(If(strFieldPrefix, String.Empty) & "fldkillnumber")
			FieldfldTemperature = lstFieldNames.IndexOf(If(strFieldPrefix, String.Empty) & "fldtemperature")
		End Sub
	End Class
	''' <summary>
	''' Holds the row counts of a save. The constructor sets Total to the sum of the three parts, so
	''' New(2, 3, 1) gives Total 6.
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
	''' Passing Nothing for both filter arguments counts every row. The scalar is converted to
	''' Integer, and the Using block disposes the command after the await finishes.
	''' </summary>
	Public Shared Async Function GetCountAsync(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of Integer)
		Using cmdTemp = CreateCount(Nothing, Nothing, scConnection, stTransaction)
			Return CType(Await LoadFromScalarAsync(cmdTemp), Integer)
		End Using
	End Function
	''' <summary>
	''' With no filter, parameters or third argument, the select returns the whole table as a list.
	''' </summary>
	Public Shared Async Function LoadAllAsync(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of List(Of DbPcsTransaction))
		Using cmdTemp = CreateSelect(Nothing, Nothing, Nothing, scConnection, stTransaction)
			Return Await LoadFromCommandListAsync(cmdTemp)
		End Using
	End Function
	''' <summary>
	''' The ID is sent as a BigInt parameter, not spliced into the SQL text, and the single-record
	''' loader reads the result.
	''' </summary>
	Public Shared Async Function LoadByIDAsync(lngfldTransactionID As Long, scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of DbPcsTransaction)
		Using cmdTemp = CreateSelect({"[fldTransactionID] = @fldTransactionID"}, {CreateParam("@fldTransactionID", SqlDbType.BigInt, lngfldTransactionID)}, Nothing, scConnection, stTransaction)
			Return Await LoadFromCommandAsync(cmdTemp)
		End Using
	End Function
	''' <summary>
	''' The check order matters: a new record is always inserted, even if it is also dirty. A record
	''' that is neither new nor dirty sends no command.
	''' </summary>
	Public Async Function SaveAsync(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task
		If m_blnIsNew Then
			Using cmdTemp = CreateInsert(scConnection, stTransaction)
				SetParamsInsert(cmdTemp)
				' The insert's scalar result becomes the record's ID. The flags are cleared only
				' after the await returns, so a failed command leaves the record marked for
				' another save.
				fldTransactionID = CType(Await cmdTemp.ExecuteScalarAsync, Long)
				'Insert a new record
				m_blnIsNew = False
				m_blnIsDirty = False
			End Using
		ElseIf m_blnIsDirty Then
			' An existing record that has changed is written by update. Its ID is not reread.
			Using cmdTemp = CreateUpdate(scConnection, stTransaction)
				SetParamsUpdate(cmdTemp)
				Await cmdTemp.ExecuteNonQueryAsync
				m_blnIsNew = False
				m_blnIsDirty = False
			End Using
		End If
	End Function
	Public Async Function DeleteAsync(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task
		' A record that was never inserted has no row, so no delete is sent. The flags stay as
		' they are after a delete.
		If m_blnIsNew Then Exit Function
		Using cmdTemp = CreateDelete(scConnection, stTransaction)
			SetParamsDelete(cmdTemp)
			Await cmdTemp.ExecuteNonQueryAsync
		End Using
	End Function

	''' <summary>
	''' Clean records are filtered out first, so an empty or fully saved list sends an empty array
	''' to the merge.
	''' </summary>
	Public Shared Async Function SaveAsync(lstRecords As List(Of DbPcsTransaction), scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of Changes)
		Dim ldlInsert As New LinkedList(Of DbPcsTransaction)
		For Each obj In lstRecords
			If obj.m_blnIsNew OrElse obj.m_blnIsDirty Then
				ldlInsert.AddLast(obj)
			End If
		Next
		' The counts returned by the merge are passed straight back to the caller.
		Return Await BulkMergeAsync(ldlInsert.ToArray, True, True, False, scConnection, stTransaction)
	End Function
End Class
