' Async helpers for loading DbPcsTransaction rows and for managing a session-scoped #Source temp
' table. Both create methods make a table named #Source on the caller's connection and
' transaction: one wide, with the transaction columns, and one holding only transaction IDs. Only
' one can exist at a time, so DropSourceTempTableAsync must run before the other is created on the
' same session. The loaders run a prepared command and build each object from the reader's current
' row.
Imports System
Imports System.Collections.Generic
Imports System.Data
Imports System.Data.SqlClient
Imports System.Threading.Tasks

Partial Public Class DbPcsTransaction
		Implements System.ComponentModel.INotifyPropertyChanged

		Protected Shared Async Function CreateMergeSourceTempTableAsync(ByVal scConnection As SqlClient.SqlConnection, ByVal stTransaction As SqlClient.SqlTransaction) As Task
				' The trailing __RecordIndex__ identity numbers rows in insert order from 0, so
				' the first inserted row gets 0 and the third gets 2.
				Using scCommand As New SqlClient.SqlCommand("CREATE TABLE [#Source] ([fldTransactionID] BIGINT, [fldProductCode] VARCHAR(MAX), [fldGradeCode] VARCHAR(MAX), [fldTransactionFresh] BIT, [fldPackageCode] VARCHAR(MAX), [fldTransactionDateTime] DATETIME, [fldTransactionExpiryOffset] INT, [fldTransactionExpiryDate] DATETIME, [fldTransactionPieces] INT, [fldTransactionNetWeight] MONEY, [fldTransactionExport] BIT, [fldOperatorCode] SMALLINT, [fldTransactionCarton] BIT, [fldProductEAN] BIGINT, [fldTransactionStateID] BIGINT, [fldTransactionSold] BIT, [fldTransactionPC] VARCHAR(MAX), [fldBatchID] BIGINT, [fldTrasnactionMark] BIT, [fldTrasnactionNote] VARCHAR(MAX), [fldTransactionSupplier] VARCHAR(MAX), [fldTransactionTareWeight] MONEY, [fldTransactionCustomer] VARCHAR(MAX), [fldTransactionPrice] SMALLMONEY, [fldExternalSerial] NVARCHAR(MAX), [fldIsProcessed] BIT, [fldTransactionActualWeight] DECIMAL(29,9), [fldTransactionSubOp] BIT, [NonTraceableNote] VARCHAR(MAX), [StockQty] DECIMAL(29,9), [StockConsumed] DECIMAL(29,9), [fldTransactionOrderID] INT, [fldKillNumber] BIGINT, [fldTemperature] DECIMAL(29,9), [__RecordIndex__] BIGINT IDENTITY(0, 1))", scConnection, stTransaction)
						scCommand.CommandTimeout = SQLTIMEOUT
						Await scCommand.ExecuteNonQueryAsync()
				End Using
		End Function

		Protected Shared Async Function CreateDeleteSourceTempTableAsync(ByVal scConnection As SqlClient.SqlConnection, ByVal stTransaction As SqlClient.SqlTransaction) As Task
				' Uses the same #Source name as the wide table, so creating it while that one
				' still exists on this session fails.
				Using scCommand As New SqlClient.SqlCommand("CREATE TABLE [#Source] ([fldTransactionID] BIGINT)", scConnection, stTransaction)
						scCommand.CommandTimeout = SQLTIMEOUT
						Await scCommand.ExecuteNonQueryAsync()
				End Using
		End Function

		Protected Shared Async Function DropSourceTempTableAsync(ByVal scConnection As SqlClient.SqlConnection, ByVal stTransaction As SqlClient.SqlTransaction) As Task
				' Must run on the same connection that created #Source, because a # table exists
				' only in the session that created it.
				Using scCommand As New SqlClient.SqlCommand("DROP TABLE [#Source]", scConnection, stTransaction)
						scCommand.CommandTimeout = SQLTIMEOUT
						Await scCommand.ExecuteNonQueryAsync()
				End Using
		End Function

		Protected Shared Async Function LoadFromScalarAsync(ByVal scCommand As SqlClient.SqlCommand) As Task(Of Object)
				' Yields the first column of the first row, or Nothing when the command returns no
				' rows.
				Return Await scCommand.ExecuteScalarAsync
		End Function

		Protected Shared Async Function LoadFromCommandAsync(ByVal scCommand As SqlClient.SqlCommand) As Task(Of DbPcsTransaction)
				Dim poReturn As DbPcsTransaction

				poReturn = Nothing
				Using srReader As SqlClient.SqlDataReader = Await scCommand.ExecuteReaderAsync
						Try
								' Only the first row is read, and any further rows are ignored. No
								' rows leaves the result as Nothing.
								If (Await srReader.ReadAsync) Then poReturn = New DbPcsTransaction(srReader)
						Finally
								srReader.Close()
						End Try
				End Using

				Return poReturn
		End Function

		Protected Shared Async Function LoadFromCommandListAsync(ByVal scCommand As SqlClient.SqlCommand) As Task(Of Generic.List(Of DbPcsTransaction))
				Dim ioReturn As Generic.List(Of DbPcsTransaction)

				ioReturn = New Generic.List(Of DbPcsTransaction)
				Using srReader As SqlClient.SqlDataReader = Await scCommand.ExecuteReaderAsync
						Try
								' Each row is read into a new object at the reader's current
								' position. An empty result gives an empty list, never Nothing.
								While (Await srReader.ReadAsync())
										ioReturn.Add(New DbPcsTransaction(srReader))
								End While
						Finally
								srReader.Close()
						End Try
				End Using

				Return ioReturn
		End Function

		Public Shared Async Function LoadByOrderIDAsync(ByVal intOrderID As Integer, ByVal scConnection As SqlClient.SqlConnection, Optional ByVal stTransaction As SqlClient.SqlTransaction = Nothing) As Task(Of Generic.List(Of DbPcsTransaction))

				' The order ID is passed as a typed Int parameter rather than being joined into
				' the filter text.
				Using scCommand As SqlClient.SqlCommand = CreateSelect({"[fldTransactionOrderID] = @OrderID"}, {CreateParam("@OrderID", SqlDbType.Int, intOrderID)}, Nothing, scConnection, stTransaction)
						' The command is disposed only after the awaited load finishes, because
						' the Return sits inside the Using block.
						Return Await LoadFromCommandListAsync(scCommand)
				End Using
		End Function

End Class
