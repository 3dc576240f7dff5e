' Maps a suburb name to its SuburbID in the Suburb table, adding the row when it is missing. GetID
' matches names with LIKE and otherwise calls Insert, which stores name, postcode and state and
' then reads the new key back with @@Identity on the same connection.
Imports System.Data.SqlClient

Namespace SMSWinForm
Public Class clsSMSSuburb

    Friend Shared Function GetID(sqlConn As SqlConnection, strSuburbName As String) As Integer
        Dim intSuburbIDToReturn As Integer = -1

        ' Try to retrieve id
        Dim cmd As SqlCommand = SqlCommandFactory.Create("SELECT SuburbID FROM Suburb WHERE (SuburbName LIKE @SuburbName)", sqlConn, Nothing)
        cmd.Parameters.AddWithValue("@SuburbName", strSuburbName)
        Dim dr As SqlDataReader = cmd.ExecuteReader()
        Do While dr.Read()
            intSuburbIDToReturn = CType(dr(0), Integer)
        Loop
        dr.Close()

        ' If record doesn't exist, insert record and retrieve new id
        If intSuburbIDToReturn = -1 Then
            ' Rows created here get empty strings for postcode and state rather than NULL, because
            ' "" is not Nothing and so skips the DBNull branch in Insert.
            intSuburbIDToReturn = Insert(sqlConn, strSuburbName, "", "")
        End If

        Return intSuburbIDToReturn

    End Function

    Friend Shared Function Insert(scConnection As SqlConnection, strSuburbName As String, strSuburbPostcode As String, strSuburbState As String) As Integer
        Dim intSuburbID As Integer
        Try
            ' Insert record
            Using sqlCmd As SqlCommand = SqlCommandFactory.Create("INSERT INTO [Suburb] ([SuburbName], [SuburbPostcode], [SuburbState]) VALUES (@SuburbName, @SuburbPostcode, @SuburbState)", scConnection, Nothing)
                sqlCmd.Parameters.Add("@SuburbName", SqlDbType.NVarChar).Value = strSuburbName
                sqlCmd.Parameters.Add("@SuburbPostcode", SqlDbType.NVarChar).Value = strSuburbPostcode

                ' A state of Nothing is sent as DBNull.Value so the column stores NULL.
                If strSuburbState Is Nothing Then
                    sqlCmd.Parameters.Add("@SuburbState", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    sqlCmd.Parameters.Add("@SuburbState", SqlDbType.NVarChar).Value = strSuburbState
                End If

                sqlCmd.ExecuteNonQuery()
            End Using

            ' Get newly inserted record id
            Using sqlCmd As SqlCommand = SqlCommandFactory.Create("SELECT @@Identity", scConnection, Nothing)
                ' Read right after the insert on the same connection so @@Identity refers to this
                ' row; the numeric result is converted to Integer.
                intSuburbID = CType(sqlCmd.ExecuteScalar(), Integer)
            End Using
        Catch ex As Exception
            Throw New ApplicationException("clsSMSSuburb.Insert: Error inserting record to table ""Suburb"": " & ex.Message, ex)
        End Try

        Return intSuburbID

    End Function

End Class
End Namespace
