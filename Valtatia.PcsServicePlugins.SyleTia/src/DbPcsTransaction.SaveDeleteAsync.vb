' Persists DbPcsTransaction records to SQL Server in two ways: one at a time, through insert,
' update or delete commands chosen by the record's new and dirty flags, or in bulk, through a
' temporary merge-source table. The single-record paths read the generated key and row version
' back from the command's first result row. The bulk paths create the temp table, upload the
' records, run one merge command, drop the table and then clear every record's flags. Every method
' takes an optional transaction and passes it to each command it creates.
Imports PlantControlSystem.Service.DataContracts
Imports Valtatia.TeltaBexLib
Imports Valtatia.EmailTemplate
Imports Infragistics.Documents.Excel
Imports System.Data.SqlClient


Partial Public Class DbPcsTransaction
    Implements System.ComponentModel.INotifyPropertyChanged


    Public Async Function SaveAsync(scConnection As SqlClient.SqlConnection, Optional stTransaction As SqlClient.SqlTransaction = Nothing) As Task
        ' A new record always takes the insert path, even if it is also dirty; a record that is
        ' neither new nor dirty is not written at all.
        If Me.m_blnIsNew Then
            Using cmdInsert = CreateInsert(scConnection, stTransaction)
                SetParamsInsert(cmdInsert)
                Using rdr = Await cmdInsert.ExecuteReaderAsync
                    Try
                        If Await rdr.ReadAsync Then
                            ' Column 0 of the insert's first row is the generated ID and column 1
                            ' is the row version; if no row comes back, both keep their old values
                            ' but the flags below are still cleared.
                            Me.fldTransactionID = rdr(0)
                            Me.TransactionRowVersion = GetRowVersion(rdr(1))
                        End If
                    Finally
                        rdr.Close()
                    End Try
                End Using
                Me.m_blnIsNew = False
                Me.m_blnIsDirty = False
            End Using
        ElseIf Me.m_blnIsDirty Then
            Using cmdUpdate = CreateUpdate(scConnection, stTransaction)
                SetParamsUpdate(cmdUpdate)
                Using rdr = Await cmdUpdate.ExecuteReaderAsync
                    Try
                        If Await rdr.ReadAsync Then
                            ' The update returns only the new row version, in column 0.
                            Me.TransactionRowVersion = GetRowVersion(rdr(0))
                        End If
                    Finally
                        rdr.Close()
                    End Try
                End Using
                Me.m_blnIsNew = False
                Me.m_blnIsDirty = False
            End Using
        End If
    End Function


    Public Async Function DeleteAsync(scConnection As SqlClient.SqlConnection, Optional stTransaction As SqlClient.SqlTransaction = Nothing) As Task
        ' A record that was never saved has no database row, so no command is sent.
        If Not Me.m_blnIsNew Then
            Using cmdDelete = CreateDelete(scConnection, stTransaction)
                SetParamsDelete(cmdDelete)
                Await cmdDelete.ExecuteNonQueryAsync()
            End Using
        End If
    End Function


    Public Shared Async Function SaveAsync(lstRecords As List(Of DbPcsTransaction), scConnection As SqlClient.SqlConnection, Optional stTransaction As SqlClient.SqlTransaction = Nothing) As Task(Of Changes)
        Dim llstChangeRecords As New LinkedList(Of DbPcsTransaction)
        For Each rcd In lstRecords
            ' Only new or dirty records are sent, and the merge runs with insert and update
            ' enabled and delete disabled.
            If rcd.m_blnIsNew OrElse rcd.m_blnIsDirty Then
                llstChangeRecords.AddLast(rcd)
            End If
        Next
        Return Await BulkMergeAsync(llstChangeRecords.ToArray, True, True, False, scConnection, stTransaction)
    End Function


    Public Shared Async Function SyncAsync(lstRecords As List(Of DbPcsTransaction), scConnection As SqlClient.SqlConnection, Optional stTransaction As SqlClient.SqlTransaction = Nothing) As Task(Of Changes)
        ' Sync sends every record, unfiltered, and enables delete as well as insert and update.
        Return Await BulkMergeAsync(lstRecords.ToArray, True, True, True, scConnection, stTransaction)
    End Function


    Public Shared Async Function DeleteAsync(lstRecords As List(Of DbPcsTransaction), scConnection As SqlClient.SqlConnection, Optional stTransaction As SqlClient.SqlTransaction = Nothing) As Task(Of Integer)
        Return Await BulkDeleteAsync(lstRecords.ToArray, scConnection, stTransaction)
    End Function


    Protected Shared Async Function BulkMergeAsync(atRecords As DbPcsTransaction(), blnInsert As Boolean, blnUpdate As Boolean, blnDelete As Boolean, scConnection As SqlClient.SqlConnection, stTransaction As SqlClient.SqlTransaction) As Task(Of Changes)
        Dim excpError As Exception = Nothing
        Dim chgChanges As Changes
        Await CreateMergeSourceTempTableAsync(scConnection, stTransaction)
        Try
            Await UploadMergeRecordsToTempAsync(atRecords, scConnection, stTransaction)
            Using cmdMerge = CreateBulkMerge(blnInsert, blnUpdate, blnDelete, Nothing, scConnection, stTransaction)
                chgChanges = Await ProcessMergeAsync(atRecords, cmdMerge, scConnection, stTransaction)
            End Using
        Catch exError As Exception
            excpError = exError
        Finally
            ' The temp table is dropped on success, or after a failure when no transaction was
            ' given; after a failure inside a transaction it is left in place.
            If excpError Is Nothing OrElse stTransaction Is Nothing Then
                DropSourceTempTable(scConnection, stTransaction)
            End If
        End Try
        If excpError IsNot Nothing Then
            Throw excpError
        End If
        ' Flags are cleared only after a successful merge, so the records in a failed batch stay
        ' marked as new or dirty.
        For Each rcd In atRecords
            rcd.m_blnIsNew = False
            rcd.m_blnIsDirty = False
        Next
        Return chgChanges
    End Function


End Class
