' Runs a SQL command asynchronously and builds one DbPcsProductAdditional per returned row,
' keeping the rows in reader order in a list.
Imports Valtatia.Data
Imports System.Data.SqlClient
Imports System.Xml.Serialization
Imports System.ComponentModel

Partial Public Class DbPcsProductAdditional
    Implements INotifyPropertyChanged


#Region "async LoadFromCommandList"
    ''' <summary>
    ''' The caller supplies the command and must have its connection open, since ExecuteReaderAsync
    ''' needs an open connection.
    ''' </summary>
    Protected Shared Async Function LoadFromCommandListAsync(ByVal scCommand As System.Data.SqlClient.SqlCommand) As Task(Of System.Collections.Generic.List(Of DbPcsProductAdditional))
        Dim itemList = New System.Collections.Generic.List(Of DbPcsProductAdditional)
        Using drReader = Await scCommand.ExecuteReaderAsync
            Try
                While Await drReader.ReadAsync
                    ' The reader-based constructor reads the current row; if no rows come back,
                    ' the list is returned empty, not Nothing.
                    itemList.Add(New DbPcsProductAdditional(drReader))
                End While
            Finally
                drReader.Close()
            End Try
        End Using

        Return itemList
    End Function
#End Region

End Class
