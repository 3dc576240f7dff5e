' Provides async loading, saving and deleting of DbPcsKill records over a caller-supplied
' SqlConnection and an optional transaction. Single-record methods build a command with
' CreateSelect, CreateInsert, CreateUpdate or CreateDelete. They fill its parameters with the
' matching SetParams method, then execute it. The flags m_blnIsNew and m_blnIsDirty decide whether
' a save inserts, updates or does nothing. The list overloads turn the records into arrays and
' hand them to BulkMergeAsync or BulkDeleteAsync.
Imports System.Data.SqlClient

Partial Public Class DbPcsKill
    Implements System.ComponentModel.INotifyPropertyChanged

#Region "Load Functions"

#Region "Load Single By Primary Key(s)"

    ''' <summary>
    ''' Filters on the key fldKillNumber, sent as a BigInt parameter, and passes Nothing as
    ''' CreateSelect's third argument. The result comes from LoadFromCommandAsync, and the command
    ''' is disposed only after that await completes.
    ''' </summary>
    Public Shared Async Function LoadByIDAsync(ByVal lngfldKillNumber As Long, ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Task(Of DbPcsKill)
        Using cmdToExecute As SqlCommand = CreateSelect( _
            New String() {"[fldKillNumber] = @fldKillNumber"}, _
            New SqlParameter() _
            { _
                 CreateParam("@fldKillNumber", SqlDbType.BigInt, lngfldKillNumber) _
            }, _
            Nothing, _
            scConnection, _
            stTransaction _
        )
            Return Await LoadFromCommandAsync(cmdToExecute)
        End Using
    End Function

#End Region 'Load Single By Primary Key(s)

#End Region 'Load Functions

#Region "Save to Database"

#Region "From Object"

    Public Async Function SaveAsync(ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Task
        If m_blnIsNew Then
            Using cmdInsert As SqlCommand = CreateInsert(scConnection, stTransaction)
                SetParamsInsert(cmdInsert)
                ' The insert is run as a reader so that the first column of its first row can
                ' become fldKillNumber. If no row comes back, the key keeps its prior value.
                Using rd As SqlDataReader = Await cmdInsert.ExecuteReaderAsync()
                    Try
                        If Await rd.ReadAsync() Then
                            fldKillNumber = CLng(rd(0))
                        End If
                    Finally
                        rd.Close()
                    End Try
                End Using
                ' Clearing both flags makes a repeated SaveAsync issue no command, and lets
                ' DeleteAsync act on this record.
                m_blnIsNew = False : m_blnIsDirty = False
            End Using
        ElseIf m_blnIsDirty Then
            ' Only an existing, changed record is updated; a record that is neither new nor dirty
            ' sends nothing.
            Using cmdUpdate As SqlCommand = CreateUpdate(scConnection, stTransaction)
                SetParamsUpdate(cmdUpdate)
                Await cmdUpdate.ExecuteNonQueryAsync()
                m_blnIsNew = False : m_blnIsDirty = False
            End Using
        End If
    End Function

#Region "Delete Functions"

#Region "Single By Primary Key(s)"

    Public Async Function DeleteAsync(ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Task
        ' A record that was never inserted has no row, so nothing is sent for it. The flags are
        ' not changed by a delete.
        If Not m_blnIsNew Then
            Using cmdDelete As SqlCommand = CreateDelete(scConnection, stTransaction)
                SetParamsDelete(cmdDelete)
                Await cmdDelete.ExecuteNonQueryAsync()
            End Using
        End If
    End Function

#End Region 'Single By Primary Key(s)

#End Region 'Delete Functions

#Region "Bulk Functions"

#Region "Bulk Merge"

    Public Shared Async Function SaveAsync(ByVal lstRecords As List(Of DbPcsKill), ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Task(Of Changes)
        Dim lnkRecords As New LinkedList(Of DbPcsKill)
        For Each rec As DbPcsKill In lstRecords
            ' Only new or dirty records are passed on, so unchanged ones add no work to the merge.
            If rec.m_blnIsNew OrElse rec.m_blnIsDirty Then
                lnkRecords.AddLast(rec)
            End If
        Next
        Return Await BulkMergeAsync(lnkRecords.ToArray(), True, True, _
            False, scConnection, stTransaction)
    End Function

    Public Shared Async Function SyncAsync(ByVal lstRecords As List(Of DbPcsKill), ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Task(Of Changes)
        ' Unlike the filtered save, every record is sent, and the fourth argument is True.
        Return Await BulkMergeAsync(lstRecords.ToArray(), True, True, _
            True, scConnection, stTransaction)
    End Function

#End Region 'Bulk Merge

#Region "Bulk Delete"

    Public Shared Async Function DeleteAsync(ByVal lstRecords As List(Of DbPcsKill), _
     ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Task(Of Integer)
        ' Returns the count that BulkDeleteAsync produces.
        Return Await BulkDeleteAsync(lstRecords.ToArray(), scConnection, stTransaction)
    End Function

#End Region 'Bulk Delete

#End Region 'Bulk Functions

#End Region 'From Object

#End Region 'Save to Database

End Class
