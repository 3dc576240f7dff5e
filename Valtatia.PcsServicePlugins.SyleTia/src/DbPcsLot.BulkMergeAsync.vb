Imports PlantControlSystem.Service.DataContracts
Imports System.ComponentModel
Imports Newtonsoft.Json

Partial Public Class DbPcsLot : Implements INotifyPropertyChanged

#Region " Table: PcsLot "

#Region " Methods "

    ''' <summary>
    ''' Save asynchronously the records in the list
    ''' Note: Ordinals must be fixed for high performance
    ''' </summary>
    ''' <param name="lstRecords">The list of records.</param>
    ''' <param name="scConnection">The connection.</param>
    ''' <param name="stTransaction">The optional transaction object.</param>
    Public Shared Async Function SaveAsync(
                     ByVal lstRecords As List(Of DbPcsLot),
      ByVal scConnection As SqlClient.SqlConnection,
    Optional ByVal stTransaction As SqlClient.SqlTransaction = Nothing) _
                        As Task(Of DbPcsLot.Changes)

        ' Check the lists
        If (lstRecords Is Nothing OrElse lstRecords.Count = 0) Then Return Nothing

        ' Only new or dirty records are merged. If none are, the merge still runs with an
        ' empty array.
        Dim lnkChanged As New LinkedList(Of DbPcsLot)

        For Each dbJob In lstRecords
            If dbJob.m_blnIsNew OrElse dbJob.m_blnIsDirty Then
                lnkChanged.AddLast(dbJob)
            End If
        Next

        ' Insert and update only. Table rows missing from the list are kept, unlike in
        ' SyncAsync.
        Return Await BulkMergeAsync(lnkChanged.ToArray(), True, True, False, scConnection, stTransaction)

    End Function
    ''' <summary>
    ''' Note: mode strict, deletes modified values on target table. Records must be entirely filled
    ''' </summary>
    ''' <param name="lstRecords">The list of records.</param>
    ''' <param name="scConnection">The connection.</param>
    ''' <param name="stTransaction">The optional transaction object.</param>
    ''' <returns>The changes applied to the table.</returns>
    Public Shared Async Function SyncAsync(
                     ByVal lstRecords As List(Of DbPcsLot),
      ByVal scConnection As SqlClient.SqlConnection,
    Optional ByVal stTransaction As SqlClient.SqlTransaction = Nothing) _
                        As Task(Of DbPcsLot.Changes)

        ' Delete mode removes target rows absent from the list. A Nothing list throws on
        ' ToArray, since there is no check like in SaveAsync.
        Return Await BulkMergeAsync(lstRecords.ToArray, True, True, True, scConnection, stTransaction)

    End Function
    Public Shared Async Function DeleteAsync(
                     ByVal lstRecords As List(Of DbPcsLot),
      ByVal scConnection As SqlClient.SqlConnection,
    Optional ByVal stTransaction As SqlClient.SqlTransaction = Nothing) _
                        As Task(Of Integer)

        Return Await BulkDeleteAsync(lstRecords.ToArray, scConnection, stTransaction)

    End Function
    Protected Shared Async Function BulkMergeAsync(
                        ByVal atRecords() As DbPcsLot,
                        ByVal blnInsert As Boolean,
                        ByVal blnUpdate As Boolean,
                        ByVal blnDelete As Boolean,
                        ByVal scConnection As SqlClient.SqlConnection,
                        ByVal stTransaction As SqlClient.SqlTransaction) _
                    As Task(Of DbPcsLot.Changes)

        Dim objException As Exception = Nothing
        Dim recChanges As DbPcsLot.Changes

        ' Create source temporary table
        Await CreateMergeSourceTempTableAsync(scConnection, stTransaction)

        ' The temporary table is created outside the Try block, so if creating it fails, no
        ' drop is attempted.
        Try

            ' Upload the records
            Await UploadMergeRecordsToTempAsync(atRecords, scConnection, stTransaction)


            ' Prepare bulk command
            Using cmdMerge = CreateBulkMerge(blnInsert, blnUpdate, blnDelete, Nothing, scConnection, stTransaction)

                ' Process merge
                recChanges = Await ProcessMergeAsync(atRecords, cmdMerge, scConnection, stTransaction)

            End Using

        Catch ex As Exception
            ' The error is held rather than rethrown here so the Finally block can decide
            ' whether to drop the temporary table first. It is rethrown after the Try block,
            ' and the record flags are then left untouched.
            objException = ex
        Finally
            ' Drop the temporary table unless an error occurs within a transaction
            If (objException Is Nothing OrElse stTransaction Is Nothing) Then DropSourceTempTable(scConnection, stTransaction)

        End Try

        ' Check if there's an exception
        If (objException IsNot Nothing) Then Throw objException

        ' Sets the unmodified flags of changed records
        For Each dbRecord In atRecords
            ' Flags are cleared only after the merge succeeded. After a failure the records
            ' stay new or dirty, so a later SaveAsync sends them again.
            dbRecord.m_blnIsNew = False
            dbRecord.m_blnIsDirty = False
        Next

        Return recChanges

    End Function

    ''' <summary>
    ''' Stages the records in the temporary table, then deletes the matching rows in one
    ''' statement.
    ''' </summary>
    Protected Shared Async Function BulkDeleteAsync(
                        ByVal atRecords() As DbPcsLot,
                        ByVal scConnection As SqlClient.SqlConnection,
                        ByVal stTransaction As SqlClient.SqlTransaction) _
                    As Task(Of Integer)

        Dim objException As Exception = Nothing
        Dim intRows As Integer

        ' Create the delete temporary table
        Await CreateDeleteSourceTempTableAsync(scConnection, stTransaction)

        Try

            Using dtSource = CreateBulkDeleteTable()

                Dim drwNew As DataRow

                ' Load the records
                For Each dbRow In atRecords

                    drwNew = dtSource.NewRow()

                    dbRow.SetRowDelete(drwNew)

                    dtSource.Rows.Add(drwNew)

                Next

                ' The same transaction is passed so the upload joins the caller's transaction.
                Using sbcSync As New SqlClient.SqlBulkCopy(scConnection, SqlClient.SqlBulkCopyOptions.Default, stTransaction)

                    ' "#Source" is a session temporary table, so the bulk copy must use the
                    ' same connection that created it.
                    sbcSync.DestinationTableName = "#Source"

                    ' Create the column mappings
                    For Each column As DataColumn In dtSource.Columns
                        ' Columns are mapped by name, so the DataTable column order need not
                        ' match the temporary table.
                        sbcSync.ColumnMappings.Add(New SqlClient.SqlBulkCopyColumnMapping(column.ColumnName, column.ColumnName))
                    Next

                    Await sbcSync.WriteToServerAsync(dtSource)

                End Using
            End Using

            Using cmdMerge = CreateBulkDelete(scConnection, stTransaction)

                ' The count of rows affected by the delete statement is returned to the
                ' caller.
                intRows = Await cmdMerge.ExecuteNonQueryAsync()

            End Using

        Catch ex As Exception
            objException = ex
        Finally
            ' Drop the temporary table unless an error occurs within a transaction
            If (objException Is Nothing OrElse stTransaction Is Nothing) Then DropSourceTempTable(scConnection, stTransaction)

        End Try

        ' Check if there's an exception
        If (objException IsNot Nothing) Then Throw objException

        Return intRows

    End Function

#End Region

#End Region

End Class
