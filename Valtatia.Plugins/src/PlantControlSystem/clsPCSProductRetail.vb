' Reads one company's retail level from ProductRetail through an open connection supplied by the
' caller.
Imports System.Data.SqlClient

Namespace PlantControlSystem

    Public Class clsPCSProductRetail

        Friend Shared Function GetCompanyLevel(ByVal sqlConn As SqlConnection, ByVal lngCompanyID As Long) As Integer

            GetCompanyLevel = 0
            Dim cmd As SqlCommand = SqlCommandFactory.Create("SELECT fldProductRetailLevel FROM ProductRetail WHERE (fldProductRetailCompanyID  = @fldProductRetailCompanyID )", sqlConn, Nothing)

            cmd.Parameters.AddWithValue("@fldProductRetailCompanyID ", lngCompanyID)

            Using dr As SqlDataReader = cmd.ExecuteReader
                While dr.Read
                    ' Each row overwrites the result, so the last match wins, and a company with
                    ' no row gets 0.
                    GetCompanyLevel = dr.Item(0)
                End While
                dr.Close()
            End Using

        End Function

    End Class
End Namespace
