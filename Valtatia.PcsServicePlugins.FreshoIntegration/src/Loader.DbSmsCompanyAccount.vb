' Adds Task-based counterparts of the loaders, the single-object save and delete, and the bulk
' merge and delete, each following the same steps as its synchronous twin but awaiting the
' database calls. Two extra loaders fetch one account by name or by company ID, preferring active
' rows. The bulk methods reuse the shared SQL builders, DataTable factories and row setters, and
' the same #Source temporary table on the caller's open connection.
Imports System.Threading.Tasks
Imports System.Data.SqlClient

Partial Public Class DbSmsCompanyAccount

    ''' <summary>
    ''' Filters on the name through an NVarChar parameter; the CASE sort ranks Active = 1 first,
    ''' NULL second and 0 last, and only the first row is kept. With three rows flagged 0, NULL and
    ''' 1, the one flagged 1 is returned; rows of equal rank come back in no set order.
    ''' </summary>
    Public Shared Async Function LoadByCompanyAccountNameSortedAsync(ByVal strCompanyAccountName As String, ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Task(Of DbSmsCompanyAccount)
        Using scCommand As SqlCommand = CreateSelect(
            New String() { _
                "[CompanyAccountName] = @CompanyAccountName" _
            },
            New SqlParameter() {
                CreateParam("@CompanyAccountName", SqlDbType.NVarChar, strCompanyAccountName)
            },
            New String() {
                "CASE WHEN [CompanyAccountActive] = 1 THEN 1 WHEN [CompanyAccountActive] IS NULL THEN 2 WHEN [CompanyAccountActive] = 0 THEN 3 END ASC"
            },
            scConnection, stTransaction)
            Return Await LoadFromCommandAsync(scCommand)
        End Using
    End Function

    ''' <summary>
    ''' Same ranking as the name lookup, filtered by CompanyID; a company with no rows returns
    ''' Nothing.
    ''' </summary>
    Public Shared Async Function LoadByCompanyIDSortedAsync(ByVal intCompanyID As Integer, ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Task(Of DbSmsCompanyAccount)
        Using scCommand As SqlCommand = CreateSelect(
            New String() { _
                "[CompanyID] = @CompanyID" _
            },
            New SqlParameter() {
                CreateParam("@CompanyID", SqlDbType.Int, intCompanyID)
            },
            New String() {
                "CASE WHEN [CompanyAccountActive] = 1 THEN 1 WHEN [CompanyAccountActive] IS NULL THEN 2 WHEN [CompanyAccountActive] = 0 THEN 3 END ASC"
            },
            scConnection, stTransaction)
            Return Await LoadFromCommandAsync(scCommand)
        End Using
    End Function

    Public Shared Async Function GetCountAsync(ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Task(Of Integer)
        Using scCommand As SqlCommand = CreateCount(Nothing, Nothing, scConnection, stTransaction)
            ' The awaited scalar is an Object holding the int from COUNT(*), converted to Integer
            ' on return.
            Return Await LoadFromScalarAsync(scCommand)
        End Using
    End Function

    Public Shared Async Function LoadAllAsync(ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Task(Of List(Of DbSmsCompanyAccount))
        Using scCommand As SqlCommand = CreateSelect(Nothing, Nothing, Nothing, scConnection, stTransaction)
            ' Every row, unsorted; an empty table yields an empty list.
            Return Await LoadFromCommandListAsync(scCommand)
        End Using
    End Function

    Public Shared Async Function LoadByIDAsync(ByVal gCompanyAccountID As Guid, ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Task(Of DbSmsCompanyAccount)
        Using scCommand As SqlCommand = CreateSelect(
            New String() { _
                "[CompanyAccountID] = @CompanyAccountID" _
            },
            New SqlParameter() {
                CreateParam("@CompanyAccountID", SqlDbType.UniqueIdentifier, gCompanyAccountID)
            },
            Nothing,
            scConnection, stTransaction)
            Return Await LoadFromCommandAsync(scCommand)
        End Using
    End Function

    Public Async Function SaveAsync(ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Task
        ' Same decision as Save: insert when new, update when dirty, otherwise no call; flags are
        ' cleared only after the awaited command completes, so a failure leaves them as they were.
        If m_blnIsNew Then
            Using scCommand As SqlCommand = CreateInsert(scConnection, stTransaction)
                SetParamsInsert(scCommand)
                Await scCommand.ExecuteNonQueryAsync
                m_blnIsNew = False
                m_blnIsDirty = False
            End Using
        ElseIf m_blnIsDirty Then
            Using scCommand As SqlCommand = CreateUpdate(scConnection, stTransaction)
                SetParamsUpdate(scCommand)
                Await scCommand.ExecuteNonQueryAsync
                m_blnIsNew = False
                m_blnIsDirty = False
            End Using
        End If
    End Function

    Public Async Function DeleteAsync(ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Task
        ' Unsaved objects are skipped, and the flags are not changed after deleting.
        If m_blnIsNew Then
            ' Don't do anything
        Else
            Using scCommand As SqlCommand = CreateDelete(scConnection, stTransaction)
                SetParamsDelete(scCommand)
                Await scCommand.ExecuteNonQueryAsync
            End Using
        End If
    End Function

    Public Shared Async Function SaveAsync(ByVal lstRecords As List(Of DbSmsCompanyAccount), ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Task(Of Changes)
        Dim oNewOrModified As New LinkedList(Of DbSmsCompanyAccount)

        ' Only new or dirty records are forwarded, as in the synchronous Save.
        For Each oRecord In lstRecords
            If oRecord.m_blnIsNew OrElse oRecord.m_blnIsDirty Then
                oNewOrModified.AddLast(oRecord)
            End If
        Next

        Return Await BulkMergeAsync(oNewOrModified.ToArray, True, True, False, scConnection, stTransaction)
    End Function

    Public Shared Async Function SyncAsync(ByVal lstRecords As List(Of DbSmsCompanyAccount), ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Task(Of Changes)
        ' Delete is enabled, so rows absent from the list are removed and an empty list removes
        ' every CompanyAccount row.
        Return Await BulkMergeAsync(lstRecords.ToArray, True, True, True, scConnection, stTransaction)
    End Function

    Public Shared Async Function DeleteAsync(ByVal lstRecords As List(Of DbSmsCompanyAccount), ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Task(Of Integer)
        Return Await BulkDeleteAsync(lstRecords.ToArray, scConnection, stTransaction)
    End Function

    Protected Shared Async Function BulkMergeAsync(ByVal atRecords As DbSmsCompanyAccount(), ByVal blnInsert As Boolean, ByVal blnUpdate As Boolean, ByVal blnDelete As Boolean, ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As Task(Of Changes)
        Dim oChanges As Changes
        Dim oError As Exception = Nothing

        ' Created outside the Try, as in BulkMerge, so a creation failure skips the drop.
        Await CreateMergeSourceTempTableAsync(scConnection, stTransaction)

        Try
            Await UploadMergeRecordsToTempAsync(atRecords, scConnection, stTransaction)
            Using scMerge As SqlCommand = CreateBulkMerge(blnInsert, blnUpdate, blnDelete, Nothing, scConnection, stTransaction)
                oChanges = Await ProcessMergeAsync(atRecords, scMerge, scConnection, stTransaction)
            End Using
        Catch e As Exception
            oError = e
        Finally
            ' The drop uses the synchronous DropSourceTempTable because Visual Basic does not
            ' allow Await inside a Finally block; the drop rule is the same as in BulkMerge.
            If oError Is Nothing OrElse stTransaction Is Nothing Then DropSourceTempTable(scConnection, stTransaction)
        End Try

        If oError IsNot Nothing Then Throw oError

        ' Flags are cleared for every record sent, and only after the merge succeeded.
        For Each oRecord In atRecords
            oRecord.m_blnIsNew = False
            oRecord.m_blnIsDirty = False
        Next

        Return oChanges
    End Function

    Protected Shared Async Function BulkDeleteAsync(ByVal atRecords As DbSmsCompanyAccount(), ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As Task(Of Integer)
        Dim intDeletedRows As Integer
        Dim oError As Exception = Nothing

        ' Same steps as BulkDelete, with the creation, upload and delete awaited.
        Await CreateDeleteSourceTempTableAsync(scConnection, stTransaction)

        Try
            Using dt As DataTable = CreateBulkDeleteTable()
                Dim drRow As DataRow

                For Each oRecord In atRecords
                    drRow = dt.NewRow
                    oRecord.SetRowDelete(drRow)
                    dt.Rows.Add(drRow)
                Next

                Using bc As SqlBulkCopy = New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)
                    bc.DestinationTableName = "#Source"

                    For Each col As DataColumn In dt.Columns
                        bc.ColumnMappings.Add(New SqlBulkCopyColumnMapping(col.ColumnName, col.ColumnName))
                    Next

                    Await bc.WriteToServerAsync(dt)
                End Using
            End Using

            Using scDelete As SqlCommand = CreateBulkDelete(scConnection, stTransaction)
                ' The awaited count is the number of rows the join removed.
                intDeletedRows = Await scDelete.ExecuteNonQueryAsync
            End Using
        Catch e As Exception
            oError = e
        Finally
            If oError Is Nothing OrElse stTransaction Is Nothing Then DropSourceTempTable(scConnection, stTransaction)
        End Try

        If oError IsNot Nothing Then Throw oError

        Return intDeletedRows
    End Function

    Protected Shared Async Function ProcessMergeAsync(ByVal atRecords As DbSmsCompanyAccount(), ByVal scMerge As SqlCommand, ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As Task(Of Changes)
        Dim intInserted, intUpdated, intDeleted As Integer

        Using drMerge As SqlDataReader = Await scMerge.ExecuteReaderAsync
            Try
                ' Counts each @Output row by its $action text, compared in lower case.
                While Await drMerge.ReadAsync()
                    Select Case CType(drMerge(0), String).ToLower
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

    Protected Shared Async Function UploadMergeRecordsToTempAsync(ByVal atRecords As DbSmsCompanyAccount(), ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As Task
        Dim drRow As DataRow

        Using dt As DataTable = CreateBulkMergeTable()
            For Each oRecord In atRecords
                drRow = dt.NewRow
                oRecord.SetRowMerge(drRow)
                dt.Rows.Add(drRow)
            Next

            Using bc As SqlBulkCopy = New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)
                bc.DestinationTableName = "#Source"

                For Each col As DataColumn In dt.Columns
                    bc.ColumnMappings.Add(New SqlBulkCopyColumnMapping(col.ColumnName, col.ColumnName))
                Next

                ' The upload runs under the caller's transaction, so the MERGE that follows sees
                ' the rows.
                Await bc.WriteToServerAsync(dt)
            End Using
        End Using
    End Function

    Protected Shared Async Function CreateMergeSourceTempTableAsync(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As Task
        Dim strSQL As String

        strSQL =
            "CREATE TABLE [#Source] (" &
            "[CompanyAccountID] UNIQUEIDENTIFIER, " &
            "[CompanyAccountName] NVARCHAR(MAX), " &
            "[CompanyID] INT, " &
            "[CompanyAccountDate] DATETIME, " &
            "[CompanyAccountActive] BIT, " &
            "[CompanyAccountGLAccount] NVARCHAR(MAX), " &
            "[CompanyAccountGLAccountCost] NVARCHAR(MAX), " &
            "[__RecordIndex__] BIGINT IDENTITY(0, 1), " &
            "[" & BULK_MERGE_MODIFIED_FLAG_FIELD & "] BIT NOT NULL" &
            ")"

        Using scCommand As SqlCommand = New SqlCommand(strSQL, scConnection, stTransaction)
            scCommand.CommandTimeout = SQLTIMEOUT
            Await scCommand.ExecuteNonQueryAsync
        End Using
    End Function

    Protected Shared Async Function CreateDeleteSourceTempTableAsync(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As Task
        Dim strSQL As String

        strSQL =
            "CREATE TABLE [#Source] (" &
            "[CompanyAccountID] UNIQUEIDENTIFIER" &
            ")"

        Using scCommand As SqlCommand = New SqlCommand(strSQL, scConnection, stTransaction)
            scCommand.CommandTimeout = SQLTIMEOUT
            Await scCommand.ExecuteNonQueryAsync
        End Using
    End Function

    ''' <summary>
    ''' Awaited variant of DropSourceTempTable; the bulk methods here drop through the synchronous
    ''' version inside Finally.
    ''' </summary>
    Protected Shared Async Function DropSourceTempTableAsync(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As Task
        Dim strSQL As String

        strSQL = "DROP TABLE [#Source]"

        Using scCommand As SqlCommand = New SqlCommand(strSQL, scConnection, stTransaction)
            scCommand.CommandTimeout = SQLTIMEOUT
            Await scCommand.ExecuteNonQueryAsync
        End Using
    End Function

    Protected Shared Async Function LoadFromScalarAsync(ByVal scCommand As SqlCommand) As Task(Of Object)
        ' The awaited result is Nothing when the command yields no row.
        Return Await scCommand.ExecuteScalarAsync
    End Function

    Protected Shared Async Function LoadFromCommandAsync(ByVal scCommand As SqlCommand) As Task(Of DbSmsCompanyAccount)
        Using drReader As SqlDataReader = Await scCommand.ExecuteReaderAsync
            Try
                ' Only the first row becomes an object, read by column position, so the command
                ' must select the seven columns in CreateSelect's order; the sorted loaders rely
                ' on this to return the top-ranked row.
                If Await drReader.ReadAsync Then
                    ' Found a row - create a new object with this data
                    Return New DbSmsCompanyAccount(drReader)
                End If
            Finally
                drReader.Close()
            End Try
        End Using

        ' No matching record found, so return null
        Return Nothing
    End Function

    Protected Shared Async Function LoadFromCommandListAsync(ByVal scCommand As SqlCommand) As Task(Of List(Of DbSmsCompanyAccount))
        Dim lstResults As New List(Of DbSmsCompanyAccount)

        Using drReader As SqlDataReader = Await scCommand.ExecuteReaderAsync
            Try
                While Await drReader.ReadAsync
                    ' Read the next row - store the object in the list
                    lstResults.Add(New DbSmsCompanyAccount(drReader))
                End While
            Finally
                drReader.Close()
            End Try
        End Using

        ' The list starts empty and is returned even when no row matches.
        Return lstResults
    End Function

End Class
