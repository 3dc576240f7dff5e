' Saves DbPcsKill records to SQL Server in bulk by staging them in a "#Source" temp table and then
' running a merge or delete command against it. Each record becomes a DataTable row, and
' SqlBulkCopy writes those rows to the temp table. That table has to exist before the upload and
' is dropped in a Finally block. Merge output is read back row by row to copy kill numbers onto
' the records and to count each action in a Changes result.
Imports System.ComponentModel
Imports System.Data.SqlClient

Partial Public Class DbPcsKill
    Implements INotifyPropertyChanged

#Region " Bulk merge generated routines "
    ''' <summary>
    ''' Runs the steps in a fixed order: create the temp table, upload the records, build the merge
    ''' command, then read its output. Any exception is held until cleanup is done and then
    ''' rethrown.
    ''' </summary>
    Protected Shared Async Function BulkMergeAsync(ByVal atRecords() As DbPcsKill, _
                                                   ByVal blnInsert As Boolean, _
                                                   ByVal blnUpdate As Boolean, _
                                                   ByVal blnDelete As Boolean, _
                                                   ByVal scConnection As System.Data.SqlClient.SqlConnection, _
                                                   ByVal stTransaction As System.Data.SqlClient.SqlTransaction) As Task(Of Changes)
        Dim Ex As Exception = Nothing
        ' This call is outside the Try, so if creating the table fails, the error propagates at
        ' once and no drop is attempted.
        Await CreateMergeSourceTempTableAsync(scConnection, stTransaction)
        Dim mrr As Changes
        Try
            Await UploadMergeRecordsToTempAsync(atRecords, scConnection, stTransaction)

            Using scMerge As SqlCommand = CreateBulkMerge(blnInsert, blnUpdate, blnDelete, Nothing, scConnection, stTransaction)

                mrr = Await ProcessMergeAsync(atRecords, scMerge, scConnection, stTransaction)

            End Using
        Catch ex1 As Exception
            Ex = ex1
        Finally
            ' The temp table is dropped when the merge succeeds. On failure it is dropped only
            ' when no transaction is in use, so a failure inside a transaction skips the drop.
            If Ex Is Nothing OrElse stTransaction Is Nothing Then
                DropSourceTempTable(scConnection, stTransaction)
            End If
        End Try
        If Ex IsNot Nothing Then
            Throw Ex
        End If

        ' Flags are reset only after a successful merge. If the merge fails, every record keeps
        ' its earlier new and dirty state.
        For Each rec As DbPcsKill In atRecords
            rec.m_blnIsNew = False
            rec.m_blnIsDirty = False
        Next
        Return mrr
    End Function
#End Region

#Region " Bulk delete generated routines "
    ''' <summary>
    '''   Deletes a collection of DbPcsKill objects from the server using SqlBulkCopy.
    ''' </summary>
    ''' <param name="atRecords">The DbPcsKill[] to delete.</param>
    ''' <param name="scConnection">The connection to use to delete</param>
    ''' <param name="stTransaction">The Transaction to use, or Nothing</param>
    ''' <returns>The count of records deleted.</returns>
    Protected Shared Async Function BulkDeleteAsync(ByVal atRecords() As DbPcsKill, _
                                                    ByVal scConnection As System.Data.SqlClient.SqlConnection, _
                                                    ByVal stTransaction As System.Data.SqlClient.SqlTransaction) As Task(Of Integer)
        ' Uses the same capture, clean up and rethrow pattern as the merge, with a table built for
        ' deletes instead.
        Dim Ex As Exception = Nothing
        Await CreateDeleteSourceTempTableAsync(scConnection, stTransaction)
        Dim iDeleted As Integer
        Try
            Using dt As DataTable = CreateBulkDeleteTable()

                ' Each record fills one row through SetRowDelete, and rows are added in array
                ' order.
                For Each rec As DbPcsKill In atRecords
                    Dim row As DataRow = dt.NewRow
                    rec.SetRowDelete(row)
                    dt.Rows.Add(row)
                Next

                Using bulk As New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)
                    bulk.DestinationTableName = "#Source"

                    For Each col As DataColumn In dt.Columns
                        ' Columns are matched by name, not by position, so every DataTable column
                        ' name must also exist in the temp table.
                        bulk.ColumnMappings.Add(
                            New SqlBulkCopyColumnMapping(col.ColumnName, _
                                                         col.ColumnName _
                                                        )
                        )
                    Next

                    Await bulk.WriteToServerAsync(dt)
                End Using
            End Using
            Using scMerge As SqlCommand = CreateBulkDelete(scConnection, stTransaction)
                ' The result is the number of rows the delete command reports as affected.
                iDeleted = Await scMerge.ExecuteNonQueryAsync
            End Using
        Catch ex1 As Exception
            Ex = ex1
        Finally
            If Ex Is Nothing OrElse stTransaction Is Nothing Then
                DropSourceTempTable(scConnection, stTransaction)
            End If
        End Try
        If Ex IsNot Nothing Then
            Throw Ex
        End If

        Return iDeleted
    End Function
#End Region

#Region " Source table generated procedures "
    ''' <summary>
    ''' Reads the merge output, where column 0 is the kill number, column 1 is the action name and
    ''' column 2 is an index into atRecords. For example, the row (57, "INSERT", 3) sets
    ''' atRecords(3).fldKillNumber to 57 and adds one to the insert count.
    ''' </summary>
    Protected Shared Async Function ProcessMergeAsync(ByVal atRecords() As DbPcsKill, _
                                                      ByVal scMerge As SqlCommand, _
                                                      ByVal scConnection As SqlConnection, _
                                                      ByVal stTransaction As SqlTransaction) As Task(Of Changes)
        Dim iInsertCount As Integer
        Dim iUpdateCount As Integer
        Dim iDeleteCount As Integer

        Using rDataReader As SqlClient.SqlDataReader = Await scMerge.ExecuteReaderAsync()
            Try
                Do While Await rDataReader.ReadAsync()
                    ' Load the return values.

                    If Not rDataReader.IsDBNull(2) Then
                        atRecords(CInt(rDataReader(2))).fldKillNumber = CType(rDataReader(0), Long)
                    End If
                    ' The action is lowercased before the match, so "Update" and "UPDATE" count
                    ' the same. Any other value is ignored.
                    Select Case CType(rDataReader(1), String).ToLower()
                        Case "insert"
                            iInsertCount += 1
                        Case "update"
                            iUpdateCount += 1
                        Case "delete"
                            iDeleteCount += 1
                    End Select
                Loop
            Finally
                ' Close runs even when reading throws, before the Using block disposes the reader.
                rDataReader.Close()
            End Try
        End Using

        Return New Changes(iInsertCount, iUpdateCount, iDeleteCount)
    End Function

    ''' <summary>
    ''' Builds one merge row per record through SetRowMerge, in array order, and bulk-copies the
    ''' rows into the temp table that the caller has already created.
    ''' </summary>
    Protected Shared Async Function UploadMergeRecordsToTempAsync(ByVal atRecords() As DbPcsKill, _
                                                                  ByVal scConnection As SqlConnection, _
                                                                  ByVal stTransaction As SqlTransaction) As Task
        Using dt As DataTable = CreateBulkMergeTable()

            For Each rec As DbPcsKill In atRecords
                Dim row As DataRow = dt.NewRow
                rec.SetRowMerge(row)
                dt.Rows.Add(row)
            Next

            Using bulk As New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)
                bulk.DestinationTableName = "#Source"
                For Each col As DataColumn In dt.Columns
                    bulk.ColumnMappings.Add(
                        New SqlBulkCopyColumnMapping(col.ColumnName, _
                                                     col.ColumnName _
                                                    )
                    )
                Next
                ' The rows are sent inside stTransaction when one is given, so a rollback also
                ' removes the uploaded rows.
                Await bulk.WriteToServerAsync(dt)
            End Using
        End Using
    End Function
#End Region

End Class ' DbPcsKill
'================================================================= end of class 
