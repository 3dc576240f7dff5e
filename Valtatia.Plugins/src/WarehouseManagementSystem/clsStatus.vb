' Shared helpers for the Status table look up a status ID by its description, load the whole table
' into a DataSet, and insert a new status with an ID made on the client. Each one builds its
' command through SqlCommandFactory.Create on a connection the caller has already opened.
' GetDataSet and Insert wrap any failure in an ApplicationException, while GetID lets exceptions
' pass through unchanged.
Imports System.Data.SqlClient

Namespace WarehouseManagementSystem
Public Class clsStatus

    ''' <summary>
    ''' Every matching row is read and the last non-null StatusID is kept. With no match, the
    ''' default Guid.Empty is returned. If descriptions repeat, the row that wins depends on read
    ''' order, because the query has no ORDER BY.
    ''' </summary>
    Friend Shared Function GetID(SqlConnection As SqlClient.SqlConnection, strDescription As String) As Guid
        Dim guidStatusID As Guid

        Using cmd As SqlClient.SqlCommand = SqlCommandFactory.Create("SELECT StatusID FROM Status WHERE (StatusDescription = @StatusDescription)", SqlConnection, Nothing)
            cmd.Parameters.AddWithValue("@StatusDescription", strDescription)

            Using dataReader As SqlDataReader = cmd.ExecuteReader()

                While dataReader.Read
                    If dataReader.Item(0) IsNot System.DBNull.Value Then
                        guidStatusID = dataReader.Item(0)
                    End If
                End While

                dataReader.Close()
            End Using
        End Using

        Return guidStatusID
    End Function

    Friend Shared Function GetDataSet(scConnection As SqlConnection) As DataSet
        Try
            Using cmd As SqlCommand = SqlCommandFactory.Create("SELECT [StatusID], [StatusDescription] FROM [Status]", scConnection, Nothing)
                Using adp As New SqlDataAdapter(cmd)
                    ' The function name serves as the return variable. It holds one DataSet with a
                    ' single table named "Status".
                    GetDataSet = New DataSet
                    adp.Fill(GetDataSet, "Status")
                End Using
            End Using
        Catch ex As Exception
            ' The original error is kept as the inner exception, and its message is added after
            ' the method prefix.
            Throw New ApplicationException("clsDBStatus.GetDataSet: Error retrieving data from table ""Status"": " & ex.Message, ex)
        End Try
    End Function

    Friend Shared Function Insert(scConnection As SqlConnection, strStatusDescription As String) As Guid
        Try
            Dim SQLStatement As String = "INSERT INTO [Status] ([StatusID], [StatusDescription]) VALUES (@StatusID, @StatusDescription)"
            ' The ID is created here so the caller gets the new key without reading it back.
            ' Nothing stops a second row with the same description, and that would make GetID's
            ' choice depend on row order.
            Dim guidStatusID As Guid = Guid.NewGuid

            Using cmd As SqlCommand = SqlCommandFactory.Create(SQLStatement, scConnection, Nothing)
                cmd.Parameters.Add("@StatusID", SqlDbType.UniqueIdentifier).Value = guidStatusID
                cmd.Parameters.Add("@StatusDescription", SqlDbType.NVarChar).Value = strStatusDescription
                cmd.ExecuteNonQuery()
            End Using

            Return guidStatusID
        Catch ex As Exception
            Throw New ApplicationException("clsDBStatus.Insert: Error inserting record to table ""Status"": " & ex.Message, ex)
        End Try
    End Function

End Class
End Namespace
