' Reconciles each picked-up stock CSV against the plant database and writes the differences back
' inside one SQL transaction per file. RunTaskAsync reads the task parameters, opens one
' connection, loads TaskData and initialises a StockDiscrepancyProcessor. For each file,
' LoadStockReport feeds the processor and GetDiscrepancyResults splits the records. The loop then
' marks unmatched local transactions sold, creates transactions for unmatched file records through
' CreateTransactionAsync, and records counts through SaveDiscrepancyLogAsync. A dry run performs
' the same reads, skips the database writes, rolls the transaction back and leaves the files in
' place, while a file that throws is moved to the failed path and the loop continues.
Imports System.IO
Imports PlantControlSystem.Service.DataContracts

Partial Public Class MelriniaDailyRecImport

	''' <summary>
	''' m_plsLogger is set first so the later helpers in the class log through the same service;
	''' each logging call uses ?. so a provider that returns no logger does not stop the run.
	''' </summary>
	Public Async Function RunTaskAsync(dTriggerTimestamp As Date, dicParameters As Dictionary(Of String, String), pspServiceProvider As IPluginServiceProvider) As Task Implements IScheduledTask2.RunTaskAsync
		m_plsLogger = pspServiceProvider.GetService(Of IPluginLoggerService)
		Dim strPickUpPath As String = GetParamString(dicParameters, "PickUpPath")
		Dim strPickUpPattern As String = GetParamString(dicParameters, "PickUpPattern")
		Dim strCompletedPath As String = GetParamString(dicParameters, "CompletedPath")
		Dim strFailedPath As String = GetParamString(dicParameters, "FailedPath")
		' DryRun defaults to False when absent, so a missing parameter means live writes and file
		' moves.
		Dim blnDryRun As Boolean = GetParamBool(dicParameters, "DryRun", False)

		' PickUpPattern may hold several patterns split on the pipe, e.g. "*.csv|*.txt" gives two
		' patterns; with no matching files the method returns without opening a database
		' connection.
		Dim lstFiles() As String = GetFilesForPatterns(strPickUpPath, strPickUpPattern.Split("|"c))
		If lstFiles.Length > 0 Then
			Dim pldsDatabase As IPluginDatabaseService = pspServiceProvider.GetService(Of IPluginDatabaseService)
			Using scPcsConnection As New SqlClient.SqlConnection(pldsDatabase.PcsConnectionString)
				Await scPcsConnection.OpenAsync()
				' TaskData is loaded outside the per-file Try, so an unknown processor code makes
				' the whole run throw before any file is read or moved.
				Dim tdData As TaskData = Await TaskData.LoadAsync(dicParameters, scPcsConnection)

				Dim sdpProcessor As New StockDiscrepancyProcessor(Of ImportRecord) With {
						.ProcessorID = tdData.ProcessorID
					}
				' The processor is initialised once on the open connection and reused for every
				' file in the loop.
				Await sdpProcessor.InitializeAsync(scPcsConnection)
				'---------- MAIN WORK LOOP ----------
				For Each strSourceFullPath In lstFiles
					Dim strSourceFileName As String = Path.GetFileName(strSourceFullPath)
					m_plsLogger?.LogDebug($"Importing Melrinia-format daily rec CSV file ""{strSourceFileName}""")
					Try
						Dim rResult As StockDiscrepancyProcessor(Of ImportRecord).Result
						' The file is parsed before the transaction begins, so a CSV that fails to
						' load goes to the Catch with no transaction open.
						LoadStockReport(strSourceFullPath, sdpProcessor)
						' One transaction per file: if anything inside throws, the Using disposes
						' the uncommitted transaction, which rolls it back, so that file's
						' database changes are discarded together.
						Using stTransaction As SqlClient.SqlTransaction = scPcsConnection.BeginTransaction
							rResult = sdpProcessor.GetDiscrepancyResults()

							' Local transactions with no matching file record are flagged sold and
							' saved as one batch in the same transaction.
							If blnDryRun = False AndAlso rResult.MissingRemoteTransactions.Count > 0 Then
								For Each transRecord In rResult.MissingRemoteTransactions
									transRecord.fldTransactionSold = True
								Next
								Await DbPcsTransaction.SaveAsync(rResult.MissingRemoteTransactions, scPcsConnection, stTransaction)
							End If

							If rResult.MissingLocalRecords.Count > 0 Then
								For Each trRecord In rResult.MissingLocalRecords
									' Products are looked up by barcode alone; a barcode with no
									' product is logged and skipped while the rest of the file
									' still imports.
									Dim pProduct As DbPcsProduct = tdData.ProductLookups.FindProduct(Nothing, trRecord.Barcode, Nothing)
									If pProduct IsNot Nothing Then
										If blnDryRun = False Then
											' The record's production date becomes the transaction
											' timestamp, and the slaughter date is MoveDate
											' applied to it with a step of -1 and the Monday to
											' Friday flags; each created transaction holds one
											' piece.
											Await CreateTransactionAsync(trRecord.ProdDate, MoveDate(trRecord.ProdDate, -1, DayFlags.Monday Or DayFlags.Tuesday Or DayFlags.Wednesday Or DayFlags.Thursday Or DayFlags.Friday), 1, trRecord.NetWeight, trRecord.GrossWeight, trRecord.Barcode, pProduct, tdData, scPcsConnection, stTransaction)
										End If
									Else
										m_plsLogger?.LogWarning($"Tried to import barcode ""{trRecord.Barcode}"" but product was not found. This entry was ignored.")
									End If
								Next
							End If

							If blnDryRun = False Then
								Await SaveDiscrepancyLogAsync(strSourceFullPath, tdData, rResult, scPcsConnection, stTransaction)
							End If

							' In a dry run the writes above were skipped, so the rollback only
							' ends the open transaction, and the file stays in the pick-up path to
							' be read again on the next run.
							If blnDryRun Then
								stTransaction.Rollback()
							Else
								' The commit runs before the file is moved, so a failed commit
								' leaves the file in place for the failed path.
								stTransaction.Commit()
								MoveFileToComplete(strSourceFullPath, strCompletedPath)
							End If
						End Using

						' Success and the discrepancy summary are logged in dry runs too, after
						' the Using has ended the transaction.
						m_plsLogger?.LogInfo($"Successfully imported Melrinia daily rec data: ""{strSourceFileName}""")
						LogDiscrepancies(rResult)
					Catch ex As Exception
						If blnDryRun = False Then
							' The failed file is accompanied by the exception type, message and
							' stack trace; in a dry run it is left in place and only logged.
							MoveFileToFailed(strSourceFullPath, $"{ex.GetType().Name}: {ex.Message}{vbCrLf}{ex.StackTrace}", strFailedPath)
						End If
						m_plsLogger?.LogError("Failed to import Melrinia daily rec CSV file", ex)
					End Try
				Next
				scPcsConnection.Close()
			End Using
		End If
	End Function

	''' <summary>
	''' Writes one activity-log entry holding the file name, processor ID, the count of each result
	''' list and the discrepancy details; it shares the caller's transaction, so it is committed or
	''' rolled back with the file's other changes.
	''' </summary>
	Private Async Function SaveDiscrepancyLogAsync(strSourceFullPath As String, tdData As TaskData, rResult As StockDiscrepancyProcessor(Of ImportRecord).Result, scPcsConnection As SqlClient.SqlConnection, Optional stPcsTransaction As SqlClient.SqlTransaction = Nothing) As Task
		'this will be the same on each run if there are no changes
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

	''' <summary>
	''' Builds, saves and returns one carton transaction for a file record that had no local match,
	''' together with its additional-details row; every save runs on the caller's connection and
	''' transaction.
	''' </summary>
	Private Async Function CreateTransactionAsync(
		dTransactionDateAndTime As DateTime,
		dSlaughterDate As Date,
		intPieces As Integer,
		decNetWeight As Decimal,
		decGrossWeight As Decimal,
		strBarcode As String,
		pProduct As DbPcsProduct,
		tdData As TaskData,
		scPcsConnection As SqlClient.SqlConnection,
		stPcsTransaction As SqlClient.SqlTransaction
		) As Task(Of DbPcsTransaction)
		Dim transRecord As New DbPcsTransaction With {
			.fldProductCode = pProduct.fldProductCode,
			.fldGradeCode = tdData.GradeCode,
			.fldTransactionFresh = True,
			.fldPackageCode = "VAC",
			.fldTransactionDateTime = dTransactionDateAndTime,
			.fldTransactionExpiryOffset = 0,
			.fldTransactionPieces = intPieces,
			.fldTransactionNetWeight = decNetWeight,
			.fldTransactionExport = False,
			.fldOperatorCode = tdData.OperatorCode,
			.fldTransactionCarton = True,
			.fldProductEAN = pProduct.fldProductEANBarcode,
			.fldTransactionStateID = tdData.StateID,
			.fldTransactionSold = False,
			.fldTransactionPC = tdData.TransactionPC,
			.fldBatchID = 0,
			.fldTrasnactionMark = False,
			.fldTrasnactionNote = tdData.TransactionNote,
			.fldTransactionSupplier = tdData.TransactionSupplier
		}
		' Tare is the fixed parameter when enabled, otherwise gross minus net, e.g. gross 10.500
		' and net 10.200 give 0.300.
		transRecord.fldTransactionTareWeight = If(tdData.FixedTareWeightEnable, tdData.FixedTareWeight, decGrossWeight - decNetWeight)
		transRecord.fldTransactionCustomer = String.Empty
		transRecord.fldTransactionPrice = 0
		transRecord.fldExternalSerial = strBarcode
		transRecord.fldIsProcessed = False
		transRecord.fldTransactionActualWeight = decNetWeight
		transRecord.fldTransactionSubOp = False
		transRecord.NonTraceableNote = Nothing
		transRecord.StockQty = 0
		transRecord.StockConsumed = 0
		transRecord.fldTransactionOrderID = Nothing
		transRecord.fldKillNumber = Nothing
		transRecord.ProcessorID = tdData.ProcessorID

		' Parameters prefixed "T." are applied after the defaults above and before the best-before
		' lookup, so that lookup sees the product code, fresh flag and package code as they stand
		' after overrides.
		ModelHandling.ApplyOverrides("T.", transRecord, tdData.Params)

		Dim intBestBeforeOffset As Integer? = tdData.ProductLookups.GetBestBeforeOffset(transRecord.fldProductCode, transRecord.fldTransactionFresh, transRecord.fldPackageCode)
		' A product/package with no configured offset falls back to the DefaultBBO parameter,
		' which is 60 when not set.
		intBestBeforeOffset = If(intBestBeforeOffset, tdData.DefaultBestBeforeOffset)

		' Expiry is the transaction's calendar date plus the offset with the time dropped, e.g. a
		' 14:30 timestamp with offset 60 gives midnight 60 days later.
		transRecord.fldTransactionExpiryDate = transRecord.fldTransactionDateTime.Date.AddDays(intBestBeforeOffset.Value)

		' The transaction PC row is created when absent, named after its own ID and marked active,
		' before the transaction that refers to it is saved.
		If transRecord.fldTransactionPC IsNot Nothing Then
			Dim tpPC As DbPcsTransactionPC = Await DbPcsTransactionPC.LoadByIDAsync(transRecord.fldTransactionPC, scPcsConnection, stPcsTransaction)
			If tpPC Is Nothing Then
				tpPC = New DbPcsTransactionPC With {
					.fldTransactionPC = transRecord.fldTransactionPC,
					.fldTransactionPCName = transRecord.fldTransactionPC,
					.fldTransactionPCActive = True,
					.TransactionPCOrderPickingAdjustLevel = False
				}
				Await tpPC.SaveAsync(scPcsConnection, stPcsTransaction)
			End If
		End If

		Await transRecord.SaveAsync(scPcsConnection, stPcsTransaction)

		' fldTransactionID is read after SaveAsync, so the additional row takes the ID as it
		' stands once the transaction row is saved; its own overrides use the "TA." prefix.
		Dim taDetails As New DbPcsTransactionAdditional With {
			.fldTransactionID = transRecord.fldTransactionID,
			.CreatedDateTime = Date.Now,
			.TransactionKillDate = dSlaughterDate,
			.fldPalletLocationID = tdData.PalletLocationID
		}
		ModelHandling.ApplyOverrides("TA.", taDetails, tdData.Params)
		Await taDetails.SaveAsync(scPcsConnection, stPcsTransaction)

		Return transRecord
	End Function

End Class
