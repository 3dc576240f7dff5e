Imports System.Data.SqlClient
Imports System.ComponentModel

Partial Public Class DbPcsProductAdditional
	Implements INotifyPropertyChanged

	''' <summary>
	''' Processes the merge asynchronously
	''' </summary>
	''' <param name="atRecords">
	''' Records to merge
	''' </param>
	''' <param name="scMerge">
	''' Command to use
	''' </param>
	''' <param name="scConnection">
	''' Connection to execute against (should match connection used on command)
	''' </param>
	''' <param name="stTransaction">
	''' Transaction to execute against (should match transaction command will be registered against).
	''' </param>
	''' <returns>
	''' Returns the changes to table
	''' </returns>
	Protected Shared Async Function ProcessMergeAsync(atRecords As DbPcsProductAdditional(), scMerge As SqlCommand, scConnection As SqlConnection, stTransaction As SqlTransaction) As Task(Of Changes)

		' Variables
		Dim s As String
		' Counts start at zero, so a merge that returns no rows gives Changes(0, 0, 0).
		Dim intInserts As Integer
		Dim intUpdates As Integer
		Dim intDeletes As Integer

		' Execute
		Using dr As SqlDataReader = Await scMerge.ExecuteReaderAsync()
			Try

				' Loop through all the return statements from the merge statement
				Do While Await dr.ReadAsync()
					' The first column of each merge output row holds the action name. It is
					' lower-cased so "INSERT" and "insert" count the same. Any other value is
					' ignored.
					s = CType(dr(0), String).ToLower
					Select Case s
						Case "insert"
							intInserts += 1
						Case "update"
							intUpdates += 1
						Case "delete"
							intDeletes += 1
					End Select
				Loop

			Finally
				' The reader must be closed before another command runs on this connection.
				dr.Close()
			End Try
		End Using

		' Create result
		Return New Changes(intInserts, intUpdates, intDeletes)

	End Function

	''' <summary>
	''' Uploads the supplied records to the temp datatable
	''' </summary>
	''' <param name="atRecords">The records to upload</param>
	''' <param name="scConnection">The connection to use to upload the records</param>
	''' <param name="stTransaction">The transaction to use to upload the records</param>
	Protected Shared Async Function UploadMergeRecordsToTempAsync(atRecords As DbPcsProductAdditional(), scConnection As SqlConnection, stTransaction As SqlTransaction) As Task

		' Variables
		Dim dr As DataRow

		' Build datatable
		Using dt As DataTable = CreateBulkMergeTable()
			' An empty record array still uploads, with no rows.
			For Each rcd As DbPcsProductAdditional In atRecords
				dr = dt.NewRow
				rcd.SetRowMerge(dr)
				dt.Rows.Add(dr)
			Next

			' Bulkupload to db
			Using bc As New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)
				' "#Source" is a local temp table and is visible only on the connection that
				' created it. The bulk copy must therefore use the same connection and transaction
				' as CreateMergeSourceTempTableAsync.
				bc.DestinationTableName = "#Source"
				For Each co As DataColumn In dt.Columns
					' Columns are mapped by name, so only the datatable's columns are copied.
					' Their names must match the temp table. Unmapped columns such as the identity
					' __RecordIndex__ are filled by the server, which numbers rows 0, 1, 2 in
					' upload order.
					bc.ColumnMappings.Add(New SqlBulkCopyColumnMapping(co.ColumnName, co.ColumnName))
				Next
				' SQLTIMEOUT does not apply here; the bulk copy keeps its own timeout.
				Await bc.WriteToServerAsync(dt)
			End Using
		End Using

	End Function

	''' <summary>
	''' Creates the temp source table to upload records to
	''' </summary>
	''' <param name="scConnection">
	''' The sqlConnection to use to upload the records
	''' </param>
	''' <param name="stTransaction">
	''' The transaction to use when uploading the records
	''' </param>
	Protected Shared Async Function CreateMergeSourceTempTableAsync(scConnection As SqlConnection, stTransaction As SqlTransaction) As Task

		' Variables
		Dim s As String

		' Build sql
		s = "CREATE TABLE [#Source] ([ProductAdditionalID] UNIQUEIDENTIFIER, [ProductLogDateTime] DATETIME, [ProductCode] NVARCHAR(MAX), [FreightCost] DECIMAL(29,9), [ProductCoOLPercentage] INT, [ProductCoOLDescription] NVARCHAR(MAX), [ProductCoOLLogo] BIT, [ProductAdditionalLabelName1] NVARCHAR(MAX), [ProductAdditionalLabelName2] NVARCHAR(MAX), [ProductCreated] DATETIME, [VehicleID] DECIMAL(29,9), [ProductWastePercentage] DECIMAL(29,9), [ProductPurchaseWB] BIT, [ProductEnableSelection] BIT, [ProductOrderType] NVARCHAR(MAX), [ProductTraceble] BIT, [ProductPurchaseGLCode] NVARCHAR(MAX), [ProductPackagingPod] BIT, [ProductPackagingTray] BIT, [ProductPackagingFilm] BIT, [ProductBinNo] NVARCHAR(MAX), [ProductCostPrice] DECIMAL(29,9), [ProductPOZeroValue] BIT, [ProductDefaultLocationID] BIGINT, [ProductOnCost] DECIMAL(29,9), [ProductPackPerBag] DECIMAL(29,9), [ProductAtriaSync] BIT, [ProductPrintLabel] BIT, [ProductBagSize] NVARCHAR(MAX), [ProductAveWeight] DECIMAL(29,9), [ProductOrganic] BIT, [ProductPriority] INT, [ProductStarRating] DECIMAL(29,9), [ProductIsContainer] BIT, [__RecordIndex__] BIGINT IDENTITY(0, 1), [__MODIFIED__] BIT NOT NULL)"

		' Execute
		Using cm As New SqlCommand(s, scConnection, stTransaction)
			cm.CommandTimeout = SQLTIMEOUT
			Await cm.ExecuteNonQueryAsync
		End Using

	End Function

	''' <summary>
	''' Creates the temp source table used to delete records
	''' </summary>
	''' <param name="scConnection">The sqlConnection to be used</param>
	''' <param name="stTransaction">The transaction to be used</param>
	Protected Shared Async Function CreateDeleteSourceTempTableAsync(scConnection As SqlConnection, stTransaction As SqlTransaction) As Task

		' Variables
		Dim s As String

		' Execute
		s = "CREATE TABLE [#Source] ([ProductAdditionalID] UNIQUEIDENTIFIER)"
		' This table shares the name "#Source" with the merge table, so only one of them can exist
		' on a connection at a time.
		Using cm As New SqlCommand(s, scConnection, stTransaction)
			cm.CommandTimeout = SQLTIMEOUT
			Await cm.ExecuteNonQueryAsync
		End Using

	End Function

	''' <summary>
	''' Drops the temp source table
	''' </summary>
	''' <param name="scConnection">The connection to the table</param>
	''' <param name="stTransaction">The transaction (if any) to use</param>
	Protected Shared Async Function DropSourceTempTableAsync(scConnection As SqlConnection, stTransaction As SqlTransaction) As Task

		' Variables
		Dim s As String

		' Build sql
		s = "DROP TABLE [#Source]"

		' Execute
		Using cm As New SqlCommand(s, scConnection, stTransaction)
			cm.CommandTimeout = SQLTIMEOUT
			Await cm.ExecuteNonQueryAsync
		End Using

	End Function

	''' <summary>
	''' Loads the object from a scalar value
	''' </summary>
	''' <param name="scCommand">Command to execute</param>
	''' <returns>The retrieved record</returns>
	Protected Shared Async Function LoadFromScalarAsync(scCommand As SqlCommand) As Task(Of Object)
		' The raw value is returned: Nothing when there are no rows, DBNull.Value when the first
		' column is null.
		Return Await scCommand.ExecuteScalarAsync
	End Function

	''' <summary>
	''' Loads the object from a command
	''' </summary>
	''' <param name="scCommand">Command to execute</param>
	''' <returns>The retrieved record</returns>
	Protected Shared Async Function LoadFromCommandAsync(scCommand As SqlCommand) As Task(Of DbPcsProductAdditional)

		' Variables
		Dim rcd As DbPcsProductAdditional

		' Execute
		rcd = Nothing
		Using dr As SqlDataReader = Await scCommand.ExecuteReaderAsync
			Try
				' Only the first row is read. The result stays Nothing when the command returns no
				' rows.
				If Await dr.ReadAsync Then
					rcd = New DbPcsProductAdditional(dr)
				End If
			Finally
				dr.Close()
			End Try
		End Using

		' Return
		Return rcd

	End Function

End Class
