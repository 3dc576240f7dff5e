' Maps a state name to its StateID in the State table, creating the row the first time a name is
' seen. GetID queries with LIKE and, when nothing matches, calls Insert, which adds the name and
' reads the new key back with @@Identity. A caller therefore gets an ID or an exception, not -1.
Imports System.Data.SqlClient

Namespace SMSWinForm
Public Class clsSMSState
    Friend Shared Function GetID(cnn As SqlConnection, strStateName As String) As Integer

        Dim intStateIDToReturn As Integer = -1

        ' Try to retrieve id
        Dim cmd As SqlCommand = SqlCommandFactory.Create("SELECT StateID FROM State WHERE (StateName LIKE @StateName)", cnn, Nothing)
        cmd.Parameters.AddWithValue("@StateName", strStateName)
        Dim dr As SqlDataReader = cmd.ExecuteReader()
        Do While dr.Read()
            intStateIDToReturn = CType(dr(0), Integer)
        Loop
        dr.Close()

        ' If record doesn't exist, insert record and retrieve new id
        If intStateIDToReturn = -1 Then
            ' Any insert failure reaches the caller as the ApplicationException thrown by Insert.
            intStateIDToReturn = Insert(cnn, strStateName)
        End If

        Return intStateIDToReturn

    End Function

    Friend Shared Function Insert(scConnection As SqlConnection, strStateName As String) As Integer
        Dim intStateID As Integer

        ' Insert record
        Try
            Using sqlCmd As SqlCommand = SqlCommandFactory.Create("INSERT INTO [State] ([StateName]) VALUES (@StateName)", scConnection, Nothing)
                sqlCmd.Parameters.Add("@StateName", SqlDbType.NVarChar).Value = strStateName
                sqlCmd.ExecuteNonQuery()
            End Using

            ' Get newly inserted record id
            Using sqlCmd As SqlCommand = SqlCommandFactory.Create("SELECT @@Identity", scConnection, Nothing)
                intStateID = CType(sqlCmd.ExecuteScalar(), Integer)
            End Using
        Catch ex As Exception
            Throw New ApplicationException("clsSMSState.Insert: Error inserting record to table ""State"": " & ex.Message, ex)
        End Try

        Return intStateID
    End Function

End Class
End Namespace
