' Reads, tests and adds values in the CyhperType column of the Cypher table over a connection the
' caller supplies. GetDataSet and Insert wrap failures in an ApplicationException naming the
' method, while Check lets database errors through unchanged. Check and Insert execute their
' commands directly, so the connection must already be open for them. GetDataSet's adapter can
' also work with a closed connection.
Imports System.Data.SqlClient

Namespace PlantControlSystem
    ''' <summary>Data access layer for table "Cypher".</summary>
    Public Class clsSMSCypher

        Friend Shared Function GetDataSet(scConnection As SqlConnection) As DataSet

            Try
                ' Create Command and connect Adapter.

                Using sqlCmd As SqlCommand = SqlCommandFactory.Create("SELECT [CyhperType] FROM [Cypher]", scConnection, Nothing)
                    Using sdaAdapter As New SqlDataAdapter(sqlCmd)

                        ' Fill DataSet.

                        GetDataSet = New DataSet
                        sdaAdapter.Fill(GetDataSet, "Cypher")

                    End Using
                End Using
            Catch ex As Exception
                Throw New ApplicationException("clsSMSCypher.GetDataSet: Error retrieving data from table ""Cypher"": " & ex.Message, ex)
            End Try
        End Function

        Friend Shared Function Check(cnn As SqlConnection, strCyhperType As String) As Boolean

            Dim boolReturn As Boolean = False

            Dim sqlCmd As SqlCommand
            ' LIKE makes any % or _ in strCyhperType act as a wildcard, so Check reports whether
            ' any row matches the pattern, not only an exact value.
            sqlCmd = SqlCommandFactory.Create("SELECT CyhperType FROM Cypher WHERE (CyhperType LIKE @CyhperType)", cnn, Nothing)

            sqlCmd.Parameters.AddWithValue("@CyhperType", strCyhperType).Value = strCyhperType

            Dim DataReader As SqlDataReader
            DataReader = sqlCmd.ExecuteReader

            Try
                ' Any row at all sets the result to True, and the loop reads the reader to its end
                ' before it is closed.
                While DataReader.Read
                    boolReturn = True
                End While
            Finally
                DataReader.Close()
                sqlCmd.Dispose()
            End Try

            Return boolReturn
        End Function

        Friend Shared Sub Insert(scConnection As SqlConnection, strCyhperType As String)
            Try
                ' Create Command and connect Adapter.

                Using sqlCmd As SqlCommand = SqlCommandFactory.Create("INSERT INTO [Cypher] ([CyhperType]) VALUES (@CyhperType)", scConnection, Nothing)
                    ' The parameter is typed as NVarChar, so the value is stored as Unicode text.
                    sqlCmd.Parameters.Add("@CyhperType", SqlDbType.NVarChar).Value = strCyhperType
                    sqlCmd.ExecuteNonQuery()
                End Using
            Catch ex As Exception
                Throw New ApplicationException("clsSMSCypher.Insert: Error inserting record to table ""Cypher"": " & ex.Message, ex)
            End Try

        End Sub

    End Class


End Namespace
