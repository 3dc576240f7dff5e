' Reconciles stock in the PCS database against daily stock reports read from Excel files in a
' pick-up folder. RunTaskAsync opens one connection, resolves the processor ID through TaskData,
' and sets up a single StockDiscrepancyProcessor that is shared by every file. For each file,
' LoadStockReport feeds the sheet rows in as remote stock, and the discrepancy results are then
' computed inside a transaction. Unsold local transactions with no remote match are marked sold,
' an activity-log entry is written, and the transaction is committed before the file is moved. A
' dry run rolls back instead, and no file is moved.
Imports System.Data.SqlClient
Imports System.IO
Imports PlantControlSystem.Service.DataContracts

<ScheduledTask2("Import WMP EDI XLSX Daily Rec", "Imports stocktake data from WMP-formatted Excel files.", True)>
<ScheduledTask2Param("Task Parameters", "PickUpPath", GetType(String), True, "The path to look in for XML files to import.")>
<ScheduledTask2Param("Task Parameters", "PickUpPattern", GetType(String), True, "The file pattern to select files for import (E.g. ""*.xlsx""). Specify multiple patterns by separating with a pipe character (""|"").")>
<ScheduledTask2Param("Task Parameters", "CompletedPath", GetType(String), True, "The path to move files to that have imported successfully.")>
<ScheduledTask2Param("Task Parameters", "FailedPath", GetType(String), True, "The path to move files to that failed to import. Error will be saved in a .txt file next to the moved .xml file.")>
<ScheduledTask2Param("Task Parameters", "DryRun", GetType(Boolean), False, "When True, the process will run but no changes will be saved and no files will be moved. Defaults to False.")>
<ScheduledTask2Param("Import Parameters", "ProcessorCode", GetType(String), True, "The processor code to look up for setting the transaction ProcessorID value.")>
Public Class WmpDailyRecImport
	Implements IScheduledTask2

	''' <summary>
	''' Assigned at the start of RunTaskAsync. Every call uses ?. so logging is skipped if the
	''' provider returns Nothing.
	''' </summary>
	Private m_plsLogger As IPluginLoggerService

	''' <summary>
	''' Writes one indented line for each non-empty discrepancy list in the result, or a single line
	''' saying there are none.
	''' </summary>
	Private Sub LogDiscrepancies(rResult As StockDiscrepancyProcessor(Of ImportRecord).Result)
		Const LOG_INDENT = "    "
		Dim lstMessages As New List(Of String)
		If rResult.MissingRemoteTransactions.Count > 0 Then
			lstMessages.Add("" & rResult.MissingRemoteTransactions.Count & " records unsold in local, but not found in remote (sold state mismatch, fixed, local records marked sold)")
		End If
		If rResult.MissingLocalRecords.Count > 0 Then
			lstMessages.Add("" & rResult.MissingLocalRecords.Count & " records in remote, but not found in local (sold state mismatch, not fixed)")
		End If
		If rResult.WeightErrorRecords.Count > 0 Then
			lstMessages.Add("" & rResult.WeightErrorRecords.Count & " records unsold in local, found in remote, but with differing weights (weight mismatch, not fixed)")
		End If
		If rResult.SoldErrorRecords.Count > 0 Then
			lstMessages.Add("" & rResult.SoldErrorRecords.Count & " records unsold in local, but not found in remote (sold state mismatch, not fixed)")
		End If
		' The four checks above are the only sources of messages, so an empty list means all four
		' counts are zero.
		If lstMessages.Count > 0 Then
			m_plsLogger?.LogInfo("Discrepancies:")
			For Each strMessage In lstMessages
				m_plsLogger?.LogInfo("" & LOG_INDENT & strMessage)
			Next
		Else
			m_plsLogger?.LogInfo("No discrepancies found!")
		End If
	End Sub

	''' <summary>
	''' One row of the Excel sheet. It is also passed to the processor as the payload for its
	''' barcode.
	''' </summary>
	Private Class ImportRecord
		Public Property Barcode As String
		<Xml.Serialization.XmlElement("Inventory Item Weight")>
		Public Property NetWeight As Decimal
	End Class

	Private Sub LoadStockReport(strSourceFullPath As String, sdpProcessor As StockDiscrepancyProcessor(Of ImportRecord))
		' The second argument is passed as 0. What it selects is decided by modExcel.
		Dim lstExcelRecs As List(Of ImportRecord) = modExcel.LoadDataModelFromExcel(Of ImportRecord)(strSourceFullPath, 0)
		For Each xrRecord As ImportRecord In lstExcelRecs
			' Rows with a null or empty barcode are skipped, which leaves them out of the
			' comparison entirely.
			If Not String.IsNullOrEmpty(xrRecord.Barcode) Then
				' Weights are rounded to three decimals before comparison. Math.Round defaults to
				' banker's rounding, so 12.34567 becomes 12.346 and 1.2345 becomes 1.234.
				sdpProcessor.AddRemoteStock(xrRecord.Barcode, Math.Round(xrRecord.NetWeight, 3), xrRecord)
			End If
		Next
	End Sub

	''' <summary>
	''' Holds the task parameters together with the resolved processor ID. It can only be built
	''' through LoadAsync, so a TaskData always has a processor that was found.
	''' </summary>
	Private Class TaskData
		Public ReadOnly Property Params As Dictionary(Of String, String)
		Public ReadOnly Property ProcessorID As Long
		Private Sub New(dicParameters As Dictionary(Of String, String), lngProcessorID As Long)
			Params = dicParameters
			ProcessorID = lngProcessorID
		End Sub
		Public Shared Async Function LoadAsync(dicParameters As Dictionary(Of String, String), scPcsConnection As SqlConnection, _
			Optional stPcsTransaction As SqlTransaction = Nothing _
		) As Task(Of TaskData)

			Dim strProcessorCode As String = GetParamString(dicParameters, "ProcessorCode")
			' If LoadByCodeAsync returns Nothing, the ?. operator gives a Nullable with no value,
			' and the next line throws.
			Dim lngProcessorID As Long? = (Await DbPcsProcessor.LoadByCodeAsync(strProcessorCode, scPcsConnection, stPcsTransaction))?.fldProcessorID
			If Not lngProcessorID.HasValue Then Throw New ApplicationException("Processor code """ & strProcessorCode & """ was not found in the PCS database (from task parameters)")
			Return New TaskData(dicParameters, lngProcessorID.Value)
		End Function
	End Class

	Public Async Function RunTaskAsync(dTriggerTimestamp As Date, dicParameters As Dictionary(Of String, String), pspServiceProvider As IPluginServiceProvider) As Task Implements IScheduledTask2.RunTaskAsync
		m_plsLogger = pspServiceProvider.GetService(Of IPluginLoggerService)()
		Dim strPickUpPath As String = GetParamString(dicParameters, "PickUpPath")
		Dim strPickUpPattern As String = GetParamString(dicParameters, "PickUpPattern")
		Dim strCompletedPath As String = GetParamString(dicParameters, "CompletedPath")
		Dim strFailedPath As String = GetParamString(dicParameters, "FailedPath")
		Dim blnDryRun As Boolean = GetParamBool(dicParameters, "DryRun", False)

		' The pattern is split on "|", so "*.xlsx|*.xls" is searched as two patterns in the
		' pick-up folder.
		Dim lstImportFiles As String() = GetFilesForPatterns(strPickUpPath, strPickUpPattern.Split("|"c))
		' When no files match, no database connection is opened at all.
		If lstImportFiles.Length > 0 Then
			Dim strPcsConnection As String = pspServiceProvider.GetService(Of IPluginDatabaseService)().PcsConnectionString
			Using cnPcs As New SqlConnection(strPcsConnection)
				Await cnPcs.OpenAsync()
				' This runs outside the per-file Try, so an unknown processor code ends the whole
				' run and leaves every file where it is.
				Dim tdTaskData As TaskData = Await TaskData.LoadAsync(dicParameters, cnPcs)
				' The processor is created and initialised once, then reused for every file in the
				' loop below.
				Dim sdpProcessor As New StockDiscrepancyProcessor(Of ImportRecord) With {.ProcessorID = tdTaskData.ProcessorID}
				Await sdpProcessor.InitializeAsync(cnPcs)
				For Each strSourceFullPath As String In lstImportFiles
					Dim strSourceFileName As String = Path.GetFileName(strSourceFullPath)
					m_plsLogger?.LogDebug("Importing WMP-format daily rec Excel file """ & strSourceFileName & """")
					Try
						LoadStockReport(strSourceFullPath, sdpProcessor)
						Dim srStockDiscrepancies As StockDiscrepancyProcessor(Of ImportRecord).Result
						Using stPcs As SqlTransaction = cnPcs.BeginTransaction
							' Results are taken after this file's rows have been added to the
							' processor.
							srStockDiscrepancies = sdpProcessor.GetDiscrepancyResults()
							'Update missing sold=false records to sold=true
							If Not blnDryRun AndAlso srStockDiscrepancies.MissingRemoteTransactions.Count > 0 Then
								For Each tnMissing In srStockDiscrepancies.MissingRemoteTransactions
									tnMissing.fldTransactionSold = True
								Next
								Await DbPcsTransaction.SaveAsync(srStockDiscrepancies.MissingRemoteTransactions, cnPcs, stPcs)
							End If

							' The activity-log entry is written in the same transaction as the
							' sold updates, so the two are committed or rolled back together.
							If Not blnDryRun Then Await SaveDiscrepancyLogAsync(strSourceFullPath, tdTaskData, srStockDiscrepancies, cnPcs, stPcs)
							If blnDryRun Then
								' In a dry run, the sold flags may still have been changed in
								' memory, but nothing is saved and the file stays in the pick-up
								' folder.
								stPcs.Rollback()
							Else
								' The commit runs before the file is moved, so a failed commit
								' leaves the file in place for the failed path.
								stPcs.Commit()
								MoveFileToComplete(strSourceFullPath, strCompletedPath)
							End If
						End Using
						m_plsLogger?.LogInfo("Successfully imported WMP daily rec data: """ & strSourceFileName & """")
						' Discrepancies are logged only after the transaction block finishes
						' without an exception.
						LogDiscrepancies(srStockDiscrepancies)
					Catch x As Exception
						' The saved error text is the exception type name, then the message and
						' the stack trace. In a dry run, failed files are not moved.
						If Not blnDryRun Then MoveFileToFailed(strSourceFullPath, x.GetType.Name & ": " & x.Message & vbCrLf & x.StackTrace, strFailedPath)
						m_plsLogger?.LogError("Failed to import WMP daily rec data", x)
					End Try
				Next
				cnPcs.Close()
			End Using
		End If
	End Function

	''' <summary>
	''' Records one "StockImportDiscrepancy" activity entry with the counts for a single file.
	''' NumMatched comes from the in-stock records, and the full discrepancy list is included as
	''' well.
	''' </summary>
	Private Async Function SaveDiscrepancyLogAsync(strSourceFullPath As String, tdData As TaskData, rResult As StockDiscrepancyProcessor(Of ImportRecord).Result, _
		scPcsConnection As SqlConnection, Optional stPcsTransaction As SqlTransaction = Nothing _
	) As Task
		Dim strSourceFileName As String = Path.GetFileName(strSourceFullPath)
		Await DbPcsActivityLog.AddLogAsync("StockImportDiscrepancy", New With {
			.FileName = Path.GetFileName(strSourceFullPath),
			.ProcessorID = tdData.ProcessorID,
			.NumMatched = rResult.InStockRecords.Count,
			.NumMissingRemote = rResult.MissingRemoteTransactions.Count,
			.NumMissingLocal = rResult.MissingLocalRecords.Count,
			.NumWeightError = rResult.WeightErrorRecords.Count,
			.Discrepancies = rResult.Discrepancies
		}, scPcsConnection, stPcsTransaction)
	End Function

End Class
