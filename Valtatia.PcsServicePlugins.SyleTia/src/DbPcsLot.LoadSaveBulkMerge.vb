' Saves DbPcsLot records to SQL Server one at a time or in bulk. A single-record Save chooses an
' insert or an update from the record's new and dirty flags, and a single Delete skips records
' that were never saved. The bulk paths create a #Source temp table and fill it with SqlBulkCopy
' from a DataTable whose rows come from SetRowMerge or SetRowDelete. They then run a merge or
' delete command against that table. For merges, ProcessMerge reads the rows the command returns,
' assigns generated IDs back to records by array index, and counts each action; the temp table is
' dropped afterwards unless a failure happened inside a caller's transaction.
Imports System.Data.SqlClient

Partial Public Class DbPcsLot
	Implements System.ComponentModel.INotifyPropertyChanged

#Region "Bulk Operation Support Methods"

	''' <summary>
	''' Fills a bulk-merge row by column position, so the order of these assignments must match the
	''' column order of the table the row came from. Fields held as Nothing are written as
	''' DBNull.Value so SqlBulkCopy sends SQL NULL; fields without the If test are written as they
	''' stand.
	''' </summary>
	Protected Sub SetRowMerge(ByVal drRow As DataRow)
		drRow(0) = m_lngfldLotID
		drRow(1) = m_dfldDate
		drRow(2) = m_intfldLotNumber
		drRow(3) = If(m_dfldDeliveryDate IsNot Nothing, CType(m_dfldDeliveryDate, Date), DBNull.Value)
		drRow(4) = m_strfldPen
		drRow(5) = If(m_lngfldProducerID IsNot Nothing, CType(m_lngfldProducerID, Long), DBNull.Value)
		drRow(6) = If(m_lngfldAgentID IsNot Nothing, CType(m_lngfldAgentID, Long), DBNull.Value)
		drRow(7) = m_blnfldNLISMode
		drRow(8) = m_shtfldSpecieCode
		drRow(9) = m_strfldGradeFedCode
		drRow(10) = m_intfldHeadCount
		drRow(11) = If(m_intfldHeadCondemned IsNot Nothing, CType(m_intfldHeadCondemned, Integer), DBNull.Value)
		drRow(12) = If(m_intfldHeadDOA IsNot Nothing, CType(m_intfldHeadDOA, Integer), DBNull.Value)
		drRow(13) = m_strfldTailtag
		drRow(14) = m_shtfldTrim
		drRow(15) = m_strfldNote
		drRow(16) = m_decfldDefaultPriceKG
		drRow(17) = If(m_blnfldGSTExempt IsNot Nothing, CType(m_blnfldGSTExempt, Boolean), DBNull.Value)
		drRow(18) = If(m_decfldLevyPerHead IsNot Nothing, CType(m_decfldLevyPerHead, Decimal), DBNull.Value)
		drRow(19) = If(m_intfldWeighBillNo IsNot Nothing, CType(m_intfldWeighBillNo, Integer), DBNull.Value)
		drRow(20) = m_strfldMSANo
		drRow(21) = If(m_shtfldMSABreedPerc IsNot Nothing, CType(m_shtfldMSABreedPerc, Int16), DBNull.Value)
		drRow(22) = If(m_blnfldMSAHGPStatus IsNot Nothing, CType(m_blnfldMSAHGPStatus, Boolean), DBNull.Value)
		drRow(23) = If(m_blnfldMSARinseFlush IsNot Nothing, CType(m_blnfldMSARinseFlush, Boolean), DBNull.Value)
		drRow(24) = If(m_blnfldMSAMilkFedVealer IsNot Nothing, CType(m_blnfldMSAMilkFedVealer, Boolean), DBNull.Value)
		drRow(25) = If(m_strfldMSAHungMethod IsNot Nothing, CType(m_strfldMSAHungMethod, String), DBNull.Value)
		drRow(26) = m_blnfldLotProcessed
		drRow(27) = If(m_decfldLevyPecentage IsNot Nothing, CType(m_decfldLevyPecentage, Decimal), DBNull.Value)
		drRow(28) = If(m_blnfldMSRequired IsNot Nothing, CType(m_blnfldMSRequired, Boolean), DBNull.Value)
		drRow(29) = If(m_decfldLevyPerKilo IsNot Nothing, CType(m_decfldLevyPerKilo, Decimal), DBNull.Value)
		drRow(30) = If(m_strfldTest IsNot Nothing, CType(m_strfldTest, String), DBNull.Value)
		drRow(31) = If(m_strfldComment IsNot Nothing, CType(m_strfldComment, String), DBNull.Value)
		drRow(32) = If(m_decfldLevyPHD IsNot Nothing, CType(m_decfldLevyPHD, Decimal), DBNull.Value)
		drRow(33) = If(m_lngfldHideCompanyID IsNot Nothing, CType(m_lngfldHideCompanyID, Long), DBNull.Value)
		drRow(34) = If(m_blnfldMSASaleyard IsNot Nothing, CType(m_blnfldMSASaleyard, Boolean), DBNull.Value)
		drRow(35) = If(m_lngfldProcessorID IsNot Nothing, CType(m_lngfldProcessorID, Long), DBNull.Value)
		drRow(36) = If(m_blnfldPrivateKill IsNot Nothing, CType(m_blnfldPrivateKill, Boolean), DBNull.Value)
		drRow(37) = If(m_decfldFemalePricePenalty IsNot Nothing, CType(m_decfldFemalePricePenalty, Decimal), DBNull.Value)
		drRow(38) = If(m_strfldLotOrganicRegistrtionNo IsNot Nothing, CType(m_strfldLotOrganicRegistrtionNo, String), DBNull.Value)
		drRow(39) = If(m_blnfldLotServiceKill IsNot Nothing, CType(m_blnfldLotServiceKill, Boolean), DBNull.Value)
		drRow(40) = If(m_strfldLotOrderNo IsNot Nothing, CType(m_strfldLotOrderNo, String), DBNull.Value)
		drRow(41) = If(m_strfldLotAdjustmentNote IsNot Nothing, CType(m_strfldLotAdjustmentNote, String), DBNull.Value)
		drRow(42) = If(m_decfldLotAdjustmentPrice IsNot Nothing, CType(m_decfldLotAdjustmentPrice, Decimal), DBNull.Value)
		drRow(43) = If(m_blnfldLotAdjustmentGST IsNot Nothing, CType(m_blnfldLotAdjustmentGST, Boolean), DBNull.Value)
		drRow(44) = If(m_strfldPricingCode IsNot Nothing, CType(m_strfldPricingCode, String), DBNull.Value)
		drRow(45) = If(m_strfldLotFileMSA IsNot Nothing, CType(m_strfldLotFileMSA, String), DBNull.Value)
		drRow(46) = If(m_strfldLotFileNVD IsNot Nothing, CType(m_strfldLotFileNVD, String), DBNull.Value)
		drRow(47) = If(m_strfldLotFileOrganic IsNot Nothing, CType(m_strfldLotFileOrganic, String), DBNull.Value)
		drRow(48) = If(m_decfldLotLevyBIO IsNot Nothing, CType(m_decfldLotLevyBIO, Decimal), DBNull.Value)
		drRow(49) = If(m_blnfldLotExport IsNot Nothing, CType(m_blnfldLotExport, Boolean), DBNull.Value)
		drRow(50) = If(m_strfldLotTimeOwned IsNot Nothing, CType(m_strfldLotTimeOwned, String), DBNull.Value)
		drRow(51) = If(m_blnfldLotVendorBread IsNot Nothing, CType(m_blnfldLotVendorBread, Boolean), DBNull.Value)
		drRow(52) = If(m_strfldLotBrand IsNot Nothing, CType(m_strfldLotBrand, String), DBNull.Value)
		drRow(53) = If(m_blnfldLotNLISUploaded IsNot Nothing, CType(m_blnfldLotNLISUploaded, Boolean), DBNull.Value)
		drRow(54) = If(m_strfldMSAFeedType IsNot Nothing, CType(m_strfldMSAFeedType, String), DBNull.Value)
		drRow(55) = If(m_intfldMSANoDaysOnFeed IsNot Nothing, CType(m_intfldMSANoDaysOnFeed, Integer), DBNull.Value)
		drRow(56) = If(m_intfldMSAVendorDecCount IsNot Nothing, CType(m_intfldMSAVendorDecCount, Integer), DBNull.Value)
		drRow(57) = If(m_lngfldMSAVendorDecSerial IsNot Nothing, CType(m_lngfldMSAVendorDecSerial, Long), DBNull.Value)
		drRow(58) = If(m_strfldMSANVDSNPrefix IsNot Nothing, CType(m_strfldMSANVDSNPrefix, String), DBNull.Value)
		drRow(59) = If(m_intfldLotLineNo IsNot Nothing, CType(m_intfldLotLineNo, Integer), DBNull.Value)
		drRow(60) = If(m_blnfldEnableHideCredit IsNot Nothing, CType(m_blnfldEnableHideCredit, Boolean), DBNull.Value)
		drRow(61) = If(m_intVendorID IsNot Nothing, CType(m_intVendorID, Integer), DBNull.Value)
		drRow(62) = If(m_strVendorPic IsNot Nothing, CType(m_strVendorPic, String), DBNull.Value)
		drRow(63) = If(m_strVendorMSA IsNot Nothing, CType(m_strVendorMSA, String), DBNull.Value)
		drRow(64) = If(m_strVendorLPANo IsNot Nothing, CType(m_strVendorLPANo, String), DBNull.Value)
		drRow(65) = If(m_strOwnerLPANo IsNot Nothing, CType(m_strOwnerLPANo, String), DBNull.Value)
		drRow(66) = If(m_lngfldLotScheduleID IsNot Nothing, CType(m_lngfldLotScheduleID, Long), DBNull.Value)
		drRow(67) = If(m_dLotImportedDate IsNot Nothing, CType(m_dLotImportedDate, Date), DBNull.Value)
		drRow(68) = If(m_intfldOperatorCode IsNot Nothing, CType(m_intfldOperatorCode, Integer), DBNull.Value)
		drRow(69) = If(m_lngServiceOrderID IsNot Nothing, CType(m_lngServiceOrderID, Long), DBNull.Value)
		drRow(70) = If(m_lngCarcaseOrderID IsNot Nothing, CType(m_lngCarcaseOrderID, Long), DBNull.Value)
		drRow(71) = If(m_strExternalID IsNot Nothing, CType(m_strExternalID, String), DBNull.Value)
		' The record's dirty flag travels to the server as the last column of the merge row.
		drRow(72) = m_blnIsDirty
	End Sub

	''' <summary>
	''' A bulk delete needs only the key, so this row has just the fldLotID column at position 0.
	''' </summary>
	Protected Sub SetRowDelete(ByVal drRow As DataRow)
		drRow(0) = m_lngfldLotID
	End Sub

#End Region

#Region "Static Methods"

	''' <summary>
	''' Passing Nothing for both filter arguments builds an unfiltered count, so the result is the
	''' total number of rows read back by LoadFromScalar.
	''' </summary>
	Public Shared Function GetCount(ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Integer
		Using cmdSelect As SqlCommand = CreateCount(Nothing, Nothing, scConnection, stTransaction)
			Return LoadFromScalar(cmdSelect)
		End Using
	End Function

	''' <summary>
	''' No conditions, parameters or third argument are given, so every row is loaded into the
	''' returned list.
	''' </summary>
	Public Shared Function LoadAll(ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As List(Of DbPcsLot)
		Using cmdSelect As SqlCommand = CreateSelect(Nothing, Nothing, Nothing, scConnection, stTransaction)
			Return LoadFromCommandList(cmdSelect)
		End Using
	End Function

	''' <summary>
	''' The key is sent as a BigInt parameter rather than inlined into the SQL text, and
	''' LoadFromCommand turns the matching row into a single record.
	''' </summary>
	Public Shared Function LoadByID(ByVal lngfldLotID As Long, ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As DbPcsLot
		Using cmdSelect As SqlCommand = CreateSelect(
				{"[fldLotID] = @fldLotID"},
				{CreateParam("@fldLotID", Data.SqlDbType.BigInt, lngfldLotID)},
				Nothing, scConnection, stTransaction)
			Return LoadFromCommand(cmdSelect)
		End Using
	End Function

#End Region

#Region "Save/Delete"

	''' <summary>
	''' New records are inserted and dirty ones updated; a record that is neither new nor dirty
	''' makes no database call at all.
	''' </summary>
	Public Sub Save(ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing)
		If m_blnIsNew Then
			Using cmdInsert As SqlCommand = CreateInsert(scConnection, stTransaction)
				SetParamsInsert(cmdInsert)

				Using drData As SqlDataReader = cmdInsert.ExecuteReader()
					Try
						If drData.Read() Then
							' The insert is expected to return the new key in the first column of
							' its first row; if no row comes back, fldLotID keeps whatever value
							' it had.
							fldLotID = drData(0)
						End If
					Finally
						drData.Close()
					End Try
				End Using

				' The flags are cleared only after the reader completes, so an exception from
				' ExecuteReader leaves the record marked new and a later Save tries the insert
				' again.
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

	Public Sub Delete(ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing)
		' A record never saved has no row to remove, so no command is sent; the record's flags are
		' not changed here.
		If m_blnIsNew Then Return

		Using cmdDelete As SqlCommand = CreateDelete(scConnection, stTransaction)
			SetParamsDelete(cmdDelete)

			cmdDelete.ExecuteNonQuery()
		End Using
	End Sub

	''' <summary>
	''' Only new or dirty records are sent, and the merge runs with insert and update enabled but
	''' delete disabled. An empty input still goes through BulkMerge with zero rows.
	''' </summary>
	Public Shared Function Save(ByVal lstRecords As List(Of DbPcsLot), ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Changes
		Dim lstChanged As New LinkedList(Of DbPcsLot)
		For Each oRecord As DbPcsLot In lstRecords
			If oRecord.m_blnIsNew OrElse oRecord.m_blnIsDirty Then
				lstChanged.AddLast(oRecord)
			End If
		Next

		' The array order matters, because the merge result reports each record by its index in
		' this array.
		Return BulkMerge(lstChanged.ToArray(), True, True, False, scConnection, stTransaction)
	End Function

	''' <summary>
	''' Unlike Save, every record is sent, including unchanged ones, and the delete flag is set as
	''' well.
	''' </summary>
	Public Shared Function Sync(ByVal lstRecords As List(Of DbPcsLot), ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Changes
		Return BulkMerge(lstRecords.ToArray(), True, True, True, scConnection, stTransaction)
	End Function

	''' <summary>
	''' Every record in the list is sent, new or not, and the result is the row count from the
	''' delete command.
	''' </summary>
	Public Shared Function Delete(ByVal lstRecords As List(Of DbPcsLot), ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Integer
		Return BulkDelete(lstRecords.ToArray(), scConnection, stTransaction)
	End Function

#Region "Bulk Operation Support Methods"

	''' <summary>
	''' The temp table is created before the Try, so a failure there propagates at once with no drop
	''' attempted. Later exceptions are held in exError so the Finally block can decide whether to
	''' drop the table, and they are rethrown after it runs.
	''' </summary>
	Protected Shared Function BulkMerge(ByVal atRecords() As DbPcsLot, ByVal blnInsert As Boolean, ByVal blnUpdate As Boolean, ByVal blnDelete As Boolean, ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As Changes
		Dim ocChanges As Changes
		Dim exError As Exception = Nothing
		CreateMergeSourceTempTable(scConnection, stTransaction)
		Try
			UploadMergeRecordsToTemp(atRecords, scConnection, stTransaction)

			Dim cmdMerge As SqlCommand

			cmdMerge = CreateBulkMerge(blnInsert, blnUpdate, blnDelete, Nothing,
										scConnection, stTransaction)
			Using cmdMerge
				ocChanges = ProcessMerge(atRecords, cmdMerge, scConnection, stTransaction)
			End Using
		Catch exCatch As Exception
			exError = exCatch
		Finally
			' Success drops the table, and failure with no transaction drops it. Failure inside a
			' caller's transaction leaves #Source in place and skips the drop call.
			If (exError Is Nothing) OrElse (stTransaction Is Nothing) Then
				DropSourceTempTable(scConnection, stTransaction)
			End If
		End Try
		If exError IsNot Nothing Then Throw exError

		' Reached only on success, and it marks every record sent as saved, including unchanged
		' records passed in by Sync.
		For Each oRecord As DbPcsLot In atRecords
			oRecord.m_blnIsNew = False
			oRecord.m_blnIsDirty = False
		Next

		Return ocChanges
	End Function

	''' <summary>
	''' Follows the same create, upload, run and drop sequence as BulkMerge, but the rows hold only
	''' keys and the command's affected-row count is returned.
	''' </summary>
	Protected Shared Function BulkDelete(ByVal atRecords() As DbPcsLot, ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As Integer
		Dim exError As Exception = Nothing
		CreateDeleteSourceTempTable(scConnection, stTransaction)
		Try
			Using tblSource As DataTable = CreateBulkDeleteTable()
				For Each oRecord As DbPcsLot In atRecords
					Dim drRow As DataRow = tblSource.NewRow()
					oRecord.SetRowDelete(drRow)
					tblSource.Rows.Add(drRow)
				Next

				' Passing stTransaction makes the bulk copy run inside the caller's transaction
				' when there is one. Columns are mapped by name, so the DataTable column names
				' must match the #Source columns.
				Using bcSource As SqlBulkCopy = New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)
					bcSource.DestinationTableName = "#Source"
					For Each dcColumn As DataColumn In tblSource.Columns
						bcSource.ColumnMappings.Add(New SqlBulkCopyColumnMapping(dcColumn.ColumnName, dcColumn.ColumnName))
					Next
					bcSource.WriteToServer(tblSource)
				End Using
			End Using

			Using cmdDelete As SqlCommand = CreateBulkDelete(scConnection, stTransaction)
				' Returning from inside the Try still runs the Finally block, so the temp table is
				' dropped before the count reaches the caller.
				Return cmdDelete.ExecuteNonQuery()
			End Using
		Catch exCatch As Exception
			exError = exCatch
		Finally
			If (exError Is Nothing) OrElse (stTransaction Is Nothing) Then
				DropSourceTempTable(scConnection, stTransaction)
			End If
		End Try
		If exError IsNot Nothing Then Throw exError
	End Function

	''' <summary>
	''' Each row the merge returns holds the key in column 0, the action name in column 1 and, in
	''' column 2, the record's index in atRecords or NULL. For example, a row (57, "INSERT", 3) sets
	''' atRecords(3).fldLotID to 57 and adds one to the inserted count.
	''' </summary>
	Protected Shared Function ProcessMerge(ByVal atRecords() As DbPcsLot, ByVal scMerge As SqlCommand, ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As Changes
		Dim intInserted As Integer
		Dim intUpdated As Integer
		Dim intDeleted As Integer
		Using drMerge As SqlDataReader = scMerge.ExecuteReader()
			Try
				While drMerge.Read()
					If Not drMerge.IsDBNull(2) Then
						atRecords(CType(drMerge(2), Integer)).fldLotID = drMerge(0)
					End If
					' The action is lowercased before matching, so case does not matter; any value
					' other than insert, update or delete is read but not counted.
					Select Case CType(drMerge(1), String).ToLower()
						Case "insert" : intInserted += 1
						Case "update" : intUpdated += 1
						Case "delete" : intDeleted += 1
					End Select
				End While
			Finally
				drMerge.Close()
			End Try
		End Using

		Return New Changes(intInserted, intUpdated, intDeleted)
	End Function

	''' <summary>
	''' Rows are added in array order, which keeps each row aligned with the record index that
	''' ProcessMerge later uses to hand generated keys back.
	''' </summary>
	Protected Shared Sub UploadMergeRecordsToTemp(ByVal atRecords() As DbPcsLot, ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction)
		Using tblSource As DataTable = CreateBulkMergeTable()
			For Each oRecord As DbPcsLot In atRecords
				Dim drRow As DataRow = tblSource.NewRow()
				oRecord.SetRowMerge(drRow)
				tblSource.Rows.Add(drRow)
			Next

			Using bcSource As SqlBulkCopy = New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)
				bcSource.DestinationTableName = "#Source"
				For Each dcColumn As DataColumn In tblSource.Columns
					bcSource.ColumnMappings.Add(New SqlBulkCopyColumnMapping(dcColumn.ColumnName, dcColumn.ColumnName))
				Next
				bcSource.WriteToServer(tblSource)
			End Using
		End Using
	End Sub

#End Region

#End Region

End Class
