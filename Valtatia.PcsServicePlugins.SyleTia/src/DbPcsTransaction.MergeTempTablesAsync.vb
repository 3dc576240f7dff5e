Imports System.Data.SqlClient
Imports Valtatia.Core
Imports Infragistics.Documents.Excel
Imports System.Collections.Generic.Utilities
Imports System.Data.SqlTypes
Imports Newtonsoft.Json.Linq
Imports Valtatia.PcsServicePlugins.SyleTia.PcsServiceInterface

Partial Public Class DbPcsTransaction
#Region " Bulk Modify "
#Region " Merge "

#Region "Async"
    ''' <summary> Reads the results of the merge command and updates the merged records. </summary>
    ''' <param name="atRecords"> Array of the DbPcsTransaction records that were merged into the TransactionTable. </param>
    ''' <param name="scMerge"> Merge command. </param>
    ''' <param name="scConnection"> Sql Connection. </param>
    ''' <param name="stTransaction"> Sql Transaction. </param>
    ''' <returns> The number of inserted, updated and deleted records. </returns>
    Protected Shared Async Function ProcessMergeAsync(ByVal atRecords() As DbPcsTransaction, ByVal scMerge As SqlCommand, ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As Task(Of Changes)
        Dim intInserted As Integer
        Dim intUpdated As Integer
        Dim intDeleted As Integer

        Using drReaded As SqlDataReader = Await scMerge.ExecuteReaderAsync

            Try
                While Await drReaded.ReadAsync
                    ' Column 3 is a zero-based position in atRecords, taken from the IDENTITY(0,
                    ' 1) __RecordIndex__ column, so it matches only if #Source was empty and rows
                    ' were uploaded in array order. A null index means the row has nothing to
                    ' write back, but its action is still counted.
                    If Not drReaded.IsDBNull(3) Then
                        Dim rwUpdated As DbPcsTransaction = atRecords(CInt(drReaded.Item(3)))
                        ' Column 0 holds the new ID and column 1 the row version bytes, both
                        ' written back onto the matching input record.
                        rwUpdated.fldTransactionID = CLng(drReaded.Item(0))
                        rwUpdated.TransactionRowVersion = GetRowVersion(DirectCast(drReaded.Item(1), Byte()))
                    End If

                    ' The action text is compared in lower case, and any other value is ignored.
                    ' For example, two "INSERT" rows and one "UPDATE" row give Changes(2, 1, 0).
                    Select Case CStr(drReaded.Item(2)).ToLower
                        Case "insert"
                            intInserted += 1
                        Case "update"
                            intUpdated += 1
                        Case "delete"
                            intDeleted += 1
                    End Select
                End While

            Finally
                drReaded.Close()
            End Try

        End Using

        Return New Changes(intInserted, intUpdated, intDeleted)
    End Function

    ''' <summary> Uploads the record in the temporary database. </summary>
    ''' <param name="atRecords"> Array of DbPcsTransaction. </param>
    ''' <param name="scConnection"> SqlConnection. </param>
    ''' <param name="stTransaction"> SqlTransaction. </param>
    ''' <remarks> </remarks>
    Protected Overloads Shared Async Function UploadMergeRecordsToTempAsync(ByVal atRecords() As DbPcsTransaction, ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As Task

        Using dtSource As DataTable = CreateBulkMergeTable()

            For Each rwCurrent As DbPcsTransaction In atRecords
                Dim dr As DataRow = dtSource.NewRow
                rwCurrent.SetRowMerge(dr)
                dtSource.Rows.Add(dr)
            Next

            Using bcCopy As New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)
                ' #Source is a local temp table, visible only on this connection, so the copy must
                ' use the same connection and transaction that created it.
                bcCopy.DestinationTableName = "#Source"
                For Each dcColumn As DataColumn In dtSource.Columns
                    ' Columns are mapped by name, so DataTable column order does not matter.
                    ' Unmapped __RecordIndex__ is filled by the server, because the Default
                    ' options do not keep identity values.
                    bcCopy.ColumnMappings.Add(New SqlBulkCopyColumnMapping(dcColumn.ColumnName, dcColumn.ColumnName))
                Next
                Await bcCopy.WriteToServerAsync(dtSource)
            End Using

        End Using

    End Function

    ''' <summary> Creates the merge source temp table async. </summary>
    ''' <param name="scConnection"> SqlConnection. </param>
    ''' <param name="stTransaction"> SqlTransaction. </param>
    ''' <remarks> </remarks>
    Protected Overloads Shared Async Function CreateMergeSourceTempTableAsync(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As Task

        ' __RecordIndex__ numbers uploaded rows 0, 1, 2 in upload order, which ProcessMergeAsync
        ' relies on. __MODIFIED__ is NOT NULL, so every uploaded row must supply it or the bulk
        ' copy fails.
        Using scCreate As New SqlCommand("CREATE TABLE [#Source] ([fldTransactionID] BIGINT, [fldProductCode] VARCHAR(MAX), [fldGradeCode] VARCHAR(MAX), [fldTransactionFresh] BIT, [fldPackageCode] VARCHAR(MAX), [fldTransactionDateTime] DATETIME, [fldTransactionExpiryOffset] INT, [fldTransactionExpiryDate] DATETIME, [fldTransactionPieces] INT, [fldTransactionNetWeight] MONEY, [fldTransactionExport] BIT, [fldOperatorCode] SMALLINT, [fldTransactionCarton] BIT, [fldProductEAN] BIGINT, [fldTransactionStateID] BIGINT, [fldTransactionSold] BIT, [fldTransactionPC] VARCHAR(MAX), [fldBatchID] BIGINT, [fldTrasnactionMark] BIT, [fldTrasnactionNote] VARCHAR(MAX), [fldTransactionSupplier] VARCHAR(MAX), [fldTransactionTareWeight] MONEY, [fldTransactionCustomer] VARCHAR(MAX), [fldTransactionPrice] SMALLMONEY, [fldExternalSerial] NVARCHAR(MAX), [fldIsProcessed] BIT, [fldTransactionActualWeight] DECIMAL(29,9), [fldTransactionSubOp] BIT, [NonTraceableNote] VARCHAR(MAX), [StockQty] DECIMAL(29,9), [StockConsumed] DECIMAL(29,9), [fldTransactionOrderID] INT, [fldKillNumber] BIGINT, [fldTemperature] DECIMAL(29,9), [ProcessorID] BIGINT, [ExternalBatchId] NVARCHAR(MAX), [fldTransactionAllocatedNote] VARCHAR(MAX), [fldTransactionAllocated] BIT, [__RecordIndex__] BIGINT IDENTITY(0, 1), [__MODIFIED__] BIT NOT NULL)", scConnection, stTransaction)
            scCreate.CommandTimeout = SQLTIMEOUT
            Await scCreate.ExecuteNonQueryAsync
        End Using

    End Function

#End Region

#End Region

#Region " Delete "

#Region "Async"

    ''' <summary> Async Overloaded function for BulkDelete Operation on array of DbPcsTransaction. </summary>
    ''' <param name="atRecords"> Array of DbPcsTransaction records that need to be deleted. </param>
    ''' <param name="scConnection"> SqlConnection. </param>
    ''' <param name="stTransaction"> SqlTransaction. </param>
    ''' <returns></returns>
    Protected Overloads Shared Async Function BulkDeleteAsync(ByVal atRecords() As DbPcsTransaction, ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As Task(Of Integer)
        Dim intAffected As Integer = 0
        ' This runs outside the Try, so if creating the table fails, no drop is attempted on a
        ' table that may not exist.
        Await CreateDeleteSourceTempTableAsync(scConnection, stTransaction)

        Dim ex As Exception = Nothing
        Try
            'Upload transactions records
            Using dtSource As DataTable = CreateBulkDeleteTable()

                For Each rwCurrent As DbPcsTransaction In atRecords
                    Dim dr As DataRow = dtSource.NewRow
                    rwCurrent.SetRowDelete(dr)
                    dtSource.Rows.Add(dr)
                Next

                Using bcCopy As New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)
                    bcCopy.DestinationTableName = "#Source"
                    For Each dcColumn As DataColumn In dtSource.Columns
                        bcCopy.ColumnMappings.Add(New SqlBulkCopyColumnMapping(dcColumn.ColumnName, dcColumn.ColumnName))
                    Next
                    Await bcCopy.WriteToServerAsync(dtSource)
                End Using

            End Using

            'Delete Transaction
            Using scBulkDelete As SqlCommand = CreateBulkDelete(scConnection, stTransaction)
                intAffected = Await scBulkDelete.ExecuteNonQueryAsync

            End Using
        Catch tEx As Exception
            ex = tEx
        Finally
            ' The temp table is dropped after success, or when there is no transaction. On failure
            ' inside a transaction the drop is skipped, leaving the table to the caller's
            ' transaction, and the original exception is rethrown below.
            If ex Is Nothing OrElse stTransaction Is Nothing Then DropSourceTempTable(scConnection, stTransaction)
        End Try

        If ex IsNot Nothing Then Throw ex

        Return intAffected
    End Function

    ''' <summary> Async Overloaded function for creating the source temp table. </summary>
    ''' <param name="scConnection"> SqlConnection. </param>
    ''' <param name="stTransaction"> SqlTransaction. </param>
    ''' <remarks>  </remarks>
    Protected Overloads Shared Async Function CreateDeleteSourceTempTableAsync(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As Task

        ' Deletion matches on fldTransactionID alone, so this table holds only that column.
        Using scCreate As New SqlCommand("CREATE TABLE [#Source] ([fldTransactionID] BIGINT)", scConnection, stTransaction)
            scCreate.CommandTimeout = SQLTIMEOUT
            Await scCreate.ExecuteNonQueryAsync
        End Using

    End Function

#End Region

#End Region

#End Region

End Class
