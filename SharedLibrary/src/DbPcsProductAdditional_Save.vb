Imports System.Data.SqlClient
Imports System.Threading.Tasks

Partial Public Class DbPcsProductAdditional

    ''' <summary>
    ''' Delete this record
    ''' </summary>
    ''' <param name="scConnection"></param>
    ''' <param name="stTransaction"></param>
    Public Async Function DeleteAsync(scConnection As SqlClient.SqlConnection, Optional stTransaction As SqlClient.SqlTransaction = Nothing) As Task
        ' A new record has no table row yet, so no command is sent.
        If m_blnIsNew Then Exit Function
        '
        Using cmdDb As SqlClient.SqlCommand = CreateDelete(scConnection, stTransaction)
            ' The delete parameters come from this record's current values.
            SetParamsDelete(cmdDb)
            '
            Await cmdDb.ExecuteNonQueryAsync()
        End Using
    End Function

    ''' <summary>
    ''' Bulk insert/update given records
    ''' </summary>
    ''' <param name="lstRecords">List of records</param>
    ''' <param name="scConnection">Opened connection to use</param>
    ''' <param name="stTransaction">Transaction to use (if any)</param>
    ''' <returns>Changes</returns>
    Public Shared Async Function SaveAsync(
        lstRecords As List(Of DbPcsProductAdditional),
        scConnection As SqlClient.SqlConnection,
        Optional stTransaction As SqlClient.SqlTransaction = Nothing) As Task(Of Changes)

        Dim lstRecordsChange As New LinkedList(Of DbPcsProductAdditional)
        For Each oRecord In lstRecords
            ' Only new or changed records are sent. An empty result still creates #Source and runs
            ' the merge, which then has no rows to apply.
            If oRecord.m_blnIsNew OrElse oRecord.m_blnIsDirty Then
                lstRecordsChange.AddLast(oRecord)
            End If
        Next

        ' Inserts and updates only. Table rows not in the set are kept.
        Return Await DbPcsProductAdditional.BulkMergeAsync(lstRecordsChange.ToArray, True, True, False, scConnection, stTransaction)
    End Function

    ''' <summary>
    ''' Bulk synchronize given records
    ''' </summary>
    ''' <param name="lstRecords">List of records</param>
    ''' <param name="scConnection">Opened connection to use</param>
    ''' <param name="stTransaction">Transaction to use (if any)</param>
    ''' <returns>Changes</returns>
    ''' <remarks>[lstRecords] will leave this function with updated [Identity] values</remarks>
    Public Shared Async Function SyncAsync(
        lstRecords As List(Of DbPcsProductAdditional),
        scConnection As SqlClient.SqlConnection,
        Optional stTransaction As SqlClient.SqlTransaction = Nothing) As Task(Of Changes)

        ' Delete is on, so matching table rows that are not in the given set are removed. Every
        ' record is sent, dirty or not.
        Return Await DbPcsProductAdditional.BulkMergeAsync(lstRecords.ToArray, True, True, True, scConnection, stTransaction)
    End Function

    ''' <summary>
    ''' Bulk delete given records
    ''' </summary>
    ''' <param name="lstRecords">List of records</param>
    ''' <param name="scConnection">Opened connection to use</param>
    ''' <param name="stTransaction">Transaction to use (if any)</param>
    ''' <returns>Number of deleted rows</returns>
    ''' <remarks>Does NOT validate [SourceToken]</remarks>
    Public Shared Async Function DeleteAsync(
        lstRecords As List(Of DbPcsProductAdditional),
        scConnection As SqlClient.SqlConnection,
        Optional stTransaction As SqlClient.SqlTransaction = Nothing) As Task(Of Integer)

        ' Every record passed in is uploaded, whatever its new or dirty state.
        Return Await DbPcsProductAdditional.BulkDeleteAsync(lstRecords.ToArray, scConnection, stTransaction)
    End Function

    ''' <summary>
    ''' Bulk-merge given records into database table
    ''' </summary>
    ''' <param name="atRecords">Array of records</param>
    ''' <param name="blnInsert">Whether to insert new records</param>
    ''' <param name="blnUpdate">Whether to update existing records</param>
    ''' <param name="blnDelete">Whether to delete other matching records not found in the [atRecords] set</param>
    ''' <param name="scConnection">Opened connection to use</param>
    ''' <param name="stTransaction">Transaction to use (if any)</param>
    ''' <returns>Changes</returns>
    ''' <remarks>Could change [m_blnIsNew] and [m_blnIsDirty] on completed records</remarks>
    Protected Shared Async Function BulkMergeAsync(
        atRecords() As DbPcsProductAdditional,
        blnInsert As Boolean,
        blnUpdate As Boolean,
        blnDelete As Boolean,
        scConnection As SqlClient.SqlConnection,
        stTransaction As SqlClient.SqlTransaction) As Task(Of Changes)

        Dim exError As Exception = Nothing
        Dim chReturn As Changes
        '
        ' Create the #Source temp table for merge
        Await CreateMergeSourceTempTableAsync(scConnection, stTransaction)
        Try
            ' Upload records into #Source temp. table
            Await UploadMergeRecordsToTempAsync(atRecords, scConnection, stTransaction)
            '
            ' Perform merge from #Source temp table into the destination table
            Using cmdDb As SqlClient.SqlCommand = CreateBulkMerge(blnInsert, blnUpdate, blnDelete, Nothing, scConnection, stTransaction)
                ' chReturn is set only here and is returned only when no error was caught.
                chReturn = Await ProcessMergeAsync(atRecords, cmdDb, scConnection, stTransaction)
            End Using
            '
        Catch ex As Exception
            ' The error is held instead of thrown so cleanup can run first. Inside a transaction,
            ' a failed run does not drop #Source, so the table stays on this connection.
            exError = ex
        Finally
            ' Cleanup
            If exError Is Nothing OrElse stTransaction Is Nothing Then Call DropSourceTempTable(scConnection, stTransaction)
        End Try
        '
        ' Raise any exception
        If exError IsNot Nothing Then
            Throw exError
        Else
            ' Flags are cleared only after the whole merge succeeds, and for every record passed
            ' in. In a sync, that includes records that were neither new nor dirty.
            For Each oRecord In atRecords
                ' Update tracking information
                oRecord.m_blnIsNew = False
                oRecord.m_blnIsDirty = False
            Next
            '
            Return chReturn
        End If
    End Function

    ''' <summary>
    ''' Perform bulk delete operation given list of records
    ''' </summary>
    ''' <param name="atRecords">Records to process</param>
    ''' <param name="scConnection">Opened connection to use</param>
    ''' <param name="stTransaction">Transaction to use (if any)</param>
    ''' <returns>Number of records deleted</returns>
    Protected Shared Async Function BulkDeleteAsync(
        atRecords() As DbPcsProductAdditional,
        scConnection As SqlClient.SqlConnection,
        stTransaction As SqlClient.SqlTransaction) As Task(Of Integer)

        Dim exError As Exception = Nothing
        Dim intDeleted As Integer
        '
        ' Create the #Source temp table for delete
        Await CreateDeleteSourceTempTableAsync(scConnection, stTransaction)
        Try
            Using dtSource As DataTable = CreateBulkDeleteTable()
                ' Initialize records
                For Each oRecord In atRecords
                    ' Each record adds exactly one row to the upload, so duplicate records give
                    ' duplicate #Source rows.
                    Dim drSource As DataRow = dtSource.NewRow
                    oRecord.SetRowDelete(drSource)
                    dtSource.Rows.Add(drSource)
                Next
                '
                ' Upload to server
                Using bcCopy As New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)
                    ' #Source is a session temp table, so the bulk copy must use the same
                    ' connection that created it.
                    bcCopy.DestinationTableName = "#Source"
                    For Each oColumn As DataColumn In dtSource.Columns
                        ' Columns are mapped by name, so the DataTable's column order does not
                        ' have to match the #Source column order.
                        bcCopy.ColumnMappings.Add(New SqlBulkCopyColumnMapping(oColumn.ColumnName, oColumn.ColumnName))
                    Next
                    Await bcCopy.WriteToServerAsync(dtSource)
                End Using
            End Using
            '
            Using cmdDb As SqlClient.SqlCommand = CreateBulkDelete(scConnection, stTransaction)
                ' The count is the rows affected by the delete command, not the number of records
                ' passed in.
                intDeleted = Await cmdDb.ExecuteNonQueryAsync
            End Using
            '
        Catch ex As Exception
            exError = ex
        Finally
            ' Cleanup
            If exError Is Nothing OrElse stTransaction Is Nothing Then Call DropSourceTempTable(scConnection, stTransaction)
        End Try
        '
        ' Raise any exception
        If exError IsNot Nothing Then
            Throw exError
        Else
            Return intDeleted
        End If
    End Function

End Class
