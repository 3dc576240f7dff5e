Imports System.Data.SqlClient
Imports Valtatia.Plugins.SMSWinForm

Namespace SMSWinForm
    Public Class clsSMSaStatements

        'select top 1
        Friend Shared Function GetRecords(ByVal sqlConn As SqlConnection, ByVal strCompanyCode As String) As DataSet

            Dim sqlDa As SqlDataAdapter
            Dim sqlDs As DataSet

            ' Picks the newest statement in the date window; LIKE lets % or _ in the company code
            ' act as wildcards.
            Using sqlComm As SqlCommand = SqlCommandFactory.Create("SELECT TOP (1) CurrentBal, Period1Bal, Period2Bal, Period3Bal, UnallocBal, OutstandingBal" & _
                                                " FROM aStatements" & _
                                                " WHERE (CompanyCode Like @CompanyCode)" & _
                                                " And (StatementDate BETWEEN CONVERT(DATETIME, @StatementDateFrom, 102) AND CONVERT(DATETIME, @StatementDateTo, 102))" & _
                                                   " ORDER BY StatementDate DESC", sqlConn, Nothing)


                sqlComm.Parameters.AddWithValue("@CompanyCode", strCompanyCode)
                ' The window runs from midnight five days back to the end of today, e.g. run on
                ' day 20 it spans day 15 00:00:00 to day 20 23:59:59.
                sqlComm.Parameters.AddWithValue("@StatementDateFrom", Format(Now.AddDays(-5), "yyyy-MM-dd") & " 00:00:00")
                sqlComm.Parameters.AddWithValue("@StatementDateTo", Format(Now, "yyyy-MM-dd") & " 23:59:59")

                sqlDa = New SqlDataAdapter(sqlComm)
                sqlDs = New DataSet
                ' Fill builds the table schema even with no rows, so the NewRow below has all six
                ' balance columns.
                sqlDa.Fill(sqlDs, "aStatements")
            End Using

            ' When nothing matches, a zero-balance row is added, so callers always get exactly one
            ' row.
            If sqlDs.Tables(0).Rows.Count = 0 Then
                Dim dsRow As DataRow

                dsRow = sqlDs.Tables(0).NewRow

                dsRow.Item("CurrentBal") = 0
                dsRow.Item("Period1Bal") = 0
                dsRow.Item("Period2Bal") = 0
                dsRow.Item("Period3Bal") = 0
                dsRow.Item("UnallocBal") = 0
                dsRow.Item("OutstandingBal") = 0

                sqlDs.Tables(0).Rows.Add(dsRow)

            End If

            Return sqlDs
        End Function

    End Class
End Namespace
