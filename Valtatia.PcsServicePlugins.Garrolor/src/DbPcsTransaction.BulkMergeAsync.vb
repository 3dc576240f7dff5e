' Syncs and deletes lists of DbPcsTransaction records against SQL Server by staging them in a
' #Source temp table. SyncAsync and DeleteAsync turn the list into an array and pass it to private
' bulk routines. These create the temp table, fill it with SqlBulkCopy from a DataTable built by
' each record's row setter, run a merge or delete command, and drop the table in a Finally block.
' The merge path reads back output rows to count each action and to copy generated IDs onto
' records by array index. One connection and optional transaction are passed through every step.
Imports System.ComponentModel
Imports System.Data.SqlClient

Partial Public Class DbPcsTransaction
    Implements INotifyPropertyChanged

    Public Shared Async Function SyncAsync(lstRecords As List(Of DbPcsTransaction), scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of Changes)

        ' All three action flags are True, so the merge built by CreateBulkMerge may insert,
        ' update and delete.
        Return Await BulkMergeAsync(
            lstRecords.ToArray(),
            True, True, True,
            scConnection,
            stTransaction)
    End Function
    Public Shared Async Function DeleteAsync(lstRecords As List(Of DbPcsTransaction), scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of Integer)

        Return Await BulkDeleteAsync(
            lstRecords.ToArray(),
            scConnection,
            stTransaction)
    End Function

    Private Shared Async Function BulkMergeAsync(atRecords As DbPcsTransaction(), blnInsert As Boolean, blnUpdate As Boolean, blnDelete As Boolean, scConnection As SqlConnection, stTransaction As SqlTransaction) As Task(Of Changes)

        Dim cg As Changes

        ' The table is created before Try, so a failed creation does not lead to dropping a table
        ' that was never made.
        Await CreateMergeSourceTempTableAsync(scConnection, stTransaction)
        Try

            Await UploadMergeRecordsToTempAsync(atRecords, scConnection, stTransaction)
            Using scMerge = CreateBulkMerge(blnInsert, blnUpdate, blnDelete, Nothing, scConnection, stTransaction)

                cg = Await ProcessMergeAsync(atRecords, scMerge, scConnection, stTransaction)
            End Using
        Finally
            DropSourceTempTable(scConnection, stTransaction)
        End Try

        ' The new and dirty flags are cleared only after the merge completes; if any step throws,
        ' the records keep their previous state.
        For Each datRecord In atRecords
            datRecord.m_blnIsNew = False
            datRecord.m_blnIsDirty = False
        Next

        Return cg
    End Function
    Private Shared Async Function BulkDeleteAsync(atRecords As DbPcsTransaction(), scConnection As SqlConnection, stTransaction As SqlTransaction) As Task(Of Integer)

        Dim datRow As DataRow
        Dim intRows As Integer

        Await CreateDeleteSourceTempTableAsync(scConnection, stTransaction)
        Try
            ' The source rows are built in memory first and then sent in one bulk copy rather than
            ' one insert per record.
            Using tbSource = CreateBulkDeleteTable()

                ' Generate source rows
                For Each datRecord In atRecords
                    datRow = tbSource.NewRow()

                    datRecord.SetRowDelete(datRow)

                    tbSource.Rows.Add(datRow)
                Next

                Using bc = New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)
                    ' A #-prefixed temp table is visible only to the session that created it, so
                    ' the bulk copy must use the same connection and transaction.
                    bc.DestinationTableName = "#Source"

                    ' Initialize colum mappings
                    For Each datColumn As DataColumn In tbSource.Columns
                        ' Columns are mapped by name, so the DataTable's column order need not
                        ' match the temp table's order.
                        bc.ColumnMappings.Add(New SqlBulkCopyColumnMapping(datColumn.ColumnName, datColumn.ColumnName))
                    Next

                    ' Upload source rows
                    bc.WriteToServer(tbSource)
                End Using
            End Using

            ' The result is the affected-row count reported by ExecuteNonQuery.
            Using scDelete = CreateBulkDelete(scConnection, stTransaction)

                ' Delete rows
                intRows = Await scDelete.ExecuteNonQueryAsync()
            End Using
        Finally
            DropSourceTempTable(scConnection, stTransaction)
        End Try

        Return intRows
    End Function
    Private Shared Async Function ProcessMergeAsync(atRecords As DbPcsTransaction(), scMerge As SqlCommand, scConnection As SqlConnection, stTransaction As SqlTransaction) As Task(Of Changes)
        Dim intInserts = 0, intUpdates = 0, intDeletes = 0

        Using srReader = Await scMerge.ExecuteReaderAsync()
            Try
                Dim strOperation As String

                While (Await srReader.ReadAsync())
                    ' Column 2 holds the record's index in atRecords. When it is NULL, no source
                    ' record is tied to the row, so no ID is written back. For example, an output
                    ' row (42, "INSERT", 3) sets atRecords(3).fldTransactionID to 42 and counts
                    ' one insert.
                    If Not srReader.IsDBNull(2) Then

                        atRecords(CInt(srReader(2))).fldTransactionID = CLng(srReader(0))
                    End If

                    ' The action text is lowercased so its case does not matter, and values other
                    ' than the three listed are ignored.
                    strOperation = CStr(srReader(1)).ToLower()

                    Select Case strOperation
                        Case "insert"
                            intInserts += 1
                        Case "update"
                            intUpdates += 1
                        Case "delete"
                            intDeletes += 1
                    End Select
                End While
            Finally
                srReader.Close()
            End Try
        End Using

        Return New Changes(intInserts, intUpdates, intDeletes)
    End Function
    Private Shared Async Function UploadMergeRecordsToTempAsync(atRecords As DbPcsTransaction(), scConnection As SqlConnection, stTransaction As SqlTransaction) As Task
        Dim datRow As DataRow
        Using tbSource = CreateBulkMergeTable()

            ' Generate source rows
            For Each datRecord In atRecords
                datRow = tbSource.NewRow()

                datRecord.SetRowMerge(datRow)

                tbSource.Rows.Add(datRow)
            Next

            Using bc = New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)
                bc.DestinationTableName = "#Source"

                ' Initialize colum mappings
                For Each datColumn As DataColumn In tbSource.Columns
                    bc.ColumnMappings.Add(New SqlBulkCopyColumnMapping(datColumn.ColumnName, datColumn.ColumnName))
                Next

                ' Upload source rows
                Await bc.WriteToServerAsync(tbSource)
            End Using
        End Using
    End Function
End Class
