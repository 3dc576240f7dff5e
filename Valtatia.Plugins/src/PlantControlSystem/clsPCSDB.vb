' Runs SQL text against a connection the caller supplies. ReturnSQLDatabaseTableDataset_PCS fills
' a DataSet, and GetFieldFromTable_PCS builds a one-column SELECT and reads one value from that
' result. Each method wraps any failure in an ApplicationException prefixed with its own name, so
' an inner error reaching GetFieldFromTable_PCS callers carries both prefixes.
Imports System.Data.SqlClient

Namespace PlantControlSystem
    Public Class clsPCSDB

        Friend Shared Function ReturnSQLDatabaseTableDataset_PCS(ByVal sqlConn As SqlConnection, ByVal strSQL As String) As DataSet


            Try
                Using sqlCmd As SqlCommand = SqlCommandFactory.Create(strSQL, sqlConn, Nothing)
                    Dim sdaAdapter As SqlDataAdapter = New SqlDataAdapter(sqlCmd)
                    ' The result table is always named tTable, and SqlDataAdapter.Fill opens and
                    ' closes the connection itself when it is passed in closed.
                    ReturnSQLDatabaseTableDataset_PCS = New DataSet
                    sdaAdapter.Fill(ReturnSQLDatabaseTableDataset_PCS, "tTable")
                End Using

            Catch ex As Exception
                Throw New ApplicationException("clsPCSDB.ReturnSQLDatabaseTableDataset_PCS Error: " & ex.Message, ex)
            End Try

            Return ReturnSQLDatabaseTableDataset_PCS
        End Function

        Friend Shared Function GetFieldFromTable_PCS(ByVal sqlConn As SqlConnection, ByVal strFieldName As String, ByVal strTable As String, ByVal strCriteria As String) As Object

            Try
                ' The pieces are joined verbatim, e.g. fldCode, Product and fldID = 5 give SELECT
                ' fldCode FROM Product WHERE fldID = 5.
                Dim strSQL As String = "SELECT " & strFieldName & " FROM " & strTable & " WHERE " & strCriteria
                Dim dsDataSet As DataSet = ReturnSQLDatabaseTableDataset_PCS(sqlConn, strSQL)
                ' No rows gives Nothing, while a row whose first column is SQL NULL gives
                ' DBNull.Value.
                If dsDataSet.Tables(0).Rows.Count > 0 Then
                    Return dsDataSet.Tables(0).Rows(0)(0)
                Else
                    Return Nothing
                End If

            Catch ex As Exception
                Throw New ApplicationException("clsPCSDB.GetFieldFromTable_PCS Error: " & ex.Message, ex)
            End Try

        End Function

    End Class
End Namespace
