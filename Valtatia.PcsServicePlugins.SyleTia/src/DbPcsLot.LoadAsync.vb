' Loads DbPcsLot records from SQL Server asynchronously. Two protected helpers run a prepared
' command and build one instance per result row through the constructor that takes a reader. The
' public loaders build the command and pass it to those helpers. LoadByProducerExternalIDsAsync
' bulk-copies external IDs into a session temp table, joins it against Lot for one producer, then
' drops the table. Every command uses the caller's connection and optional transaction.
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports Newtonsoft.Json

Partial Public Class DbPcsLot
    Implements INotifyPropertyChanged

    Protected Shared Async Function LoadFromCommandAsync(scCommand As SqlCommand) As Task(Of DbPcsLot)
        Dim dbLot As DbPcsLot = Nothing

        Using drReader As SqlDataReader = Await scCommand.ExecuteReaderAsync
            ' Only the first row is read and any later rows are ignored; with no rows the result
            ' stays Nothing.
            If Await drReader.ReadAsync Then
                dbLot = New DbPcsLot(drReader)
            End If

            drReader.Close()
        End Using

        Return dbLot
    End Function

    Protected Shared Async Function LoadFromCommandListAsync(scCommand As SqlCommand) As Task(Of List(Of DbPcsLot))
        Dim lstObjects As New List(Of DbPcsLot)

        Using drReader As SqlDataReader = Await scCommand.ExecuteReaderAsync
            ' An empty result gives an empty list, not Nothing.
            While Await drReader.ReadAsync
                lstObjects.Add(New DbPcsLot(drReader))
            End While

            drReader.Close()
        End Using

        Return lstObjects
    End Function

    Public Shared Async Function LoadByFieldsAsync(lstWhere As List(Of String), lstParams As List(Of SqlParameter), scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of DbPcsLot)
        Dim inst As DbPcsLot

        ' The where clauses and parameters are passed to CreateSelect as arrays, with Nothing for
        ' its third argument.
        Using scCommand As SqlCommand = CreateSelect(lstWhere.ToArray, lstParams.ToArray, Nothing, scConnection, stTransaction)
            inst = Await LoadFromCommandAsync(scCommand)
        End Using

        Return inst
    End Function

    Public Shared Async Function LoadByProducerExternalIDsAsync(intProducerID As Integer, lstExternalIDs As List(Of String), scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of List(Of DbPcsLot))
        'create temp table
        Dim strSQL As String = "CREATE TABLE [#Source] ([ExternalID] VARCHAR(20))"

        ' The create runs before the Try, so if it fails the Finally drop is skipped. #Source
        ' lives only in this connection's session, so the bulk copy and select must share this
        ' connection.
        Using scCommand As New SqlCommand(strSQL, scConnection, stTransaction)
            scCommand.CommandTimeout = SQLTIMEOUT

            scCommand.ExecuteNonQuery()
        End Using

        Try
            'load data to temp table
            Using dtSource As New DataTable
                ' A null external ID cannot be stored in this non-null column.
                dtSource.Columns.Add("ExternalID", GetType(String)).AllowDBNull = False

                For Each strExternalID As String In lstExternalIDs
                    Dim drRow As DataRow = dtSource.NewRow

                    drRow(0) = strExternalID

                    dtSource.Rows.Add(drRow)
                Next

                ' The same transaction is passed so the bulk copy joins any transaction already
                ' open on the connection.
                Using sbcSource As New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)
                    sbcSource.DestinationTableName = "#Source"

                    For Each dcColumn As DataColumn In dtSource.Columns
                        sbcSource.ColumnMappings.Add(New SqlBulkCopyColumnMapping(dcColumn.ColumnName, dcColumn.ColumnName))
                    Next

                    sbcSource.WriteToServer(dtSource)
                End Using
            End Using

            'get data from system table joined with temp table
            strSQL = $"SELECT l.{String.Join(", l.", EscapedSelectFields)}
FROM [Lot] l
INNER JOIN #Source s ON l.[ExternalID] = s.[ExternalID]
WHERE l.[fldProducerID] = @ProducerID"

            ' A duplicated ID in the list yields that lot twice, once per matching #Source row.
            Using scCommand As New SqlCommand(strSQL, scConnection, stTransaction)
                scCommand.Parameters.Add("@ProducerID", SqlDbType.Int).Value = intProducerID

                Return Await LoadFromCommandListAsync(scCommand)
            End Using
        Finally
            'drop temp table
            strSQL = "DROP TABLE [#Source]"

            ' Dropping here lets a later call on the same connection create #Source again without
            ' a name clash.
            Using scCommand As New SqlCommand(strSQL, scConnection, stTransaction)
                scCommand.CommandTimeout = SQLTIMEOUT

                scCommand.ExecuteNonQuery()
            End Using
        End Try
    End Function

End Class
