Imports System.Data.SqlClient

' Purpose: This class contains only generic functions or functions that manage the SMS DB

Namespace SMSWinForm
Public Class clsSMSDB

    Friend Shared Function GetFieldFromTable(ByVal sqlConn As SqlConnection, ByVal strFieldName As String, ByVal strTable As String, ByVal strCriteria As String) As Object
        Dim objValue As Object = 0
        Try
            Using sqlCmd As SqlClient.SqlCommand = SqlCommandFactory.Create("SELECT " & strFieldName & " FROM " & strTable & " WHERE " & strCriteria, sqlConn, Nothing)
                Using sqlRead As SqlClient.SqlDataReader = sqlCmd.ExecuteReader
                    While (sqlRead.Read())
                        If sqlRead.Item(0) IsNot DBNull.Value Then
                            'Cannot use CInt as string may be passed
                            objValue = sqlRead.Item(0)
                        End If
                    End While
                    sqlRead.Close()
                End Using
            End Using
        Catch ex As Exception
            Throw
        End Try

        Return objValue
    End Function


End Class
End Namespace
