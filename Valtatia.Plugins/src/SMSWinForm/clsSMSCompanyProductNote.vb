' Fetches the note text kept for one company and product pair in CompanyProductNote, and returns
' an empty string rather than raising an error when there is no note or the query fails.
Imports System.Data.SqlClient

Namespace SMSWinForm
    Public Class clsSMSCompanyProductNote

#Region "clsCompanyProduct Methods GetNoteByProductID "
        Friend Shared Function GetNoteByProductID(ByVal sqlConn As SqlConnection, ByVal lngCompanyID As Long, ByVal intProductID As String) As String
            Dim strNote As String = ""
            Try
                Using sqlCmd As SqlCommand = SqlCommandFactory.Create(
                        "SELECT Top 1 CompanyProductNote.Note FROM CompanyProductNote" &
                        "  WHERE (CompanyProductNote.CompanyID = @CompanyID) And (CompanyProductNote.ProductID = @ProductID)", sqlConn, Nothing)
                    With sqlCmd
                        .Parameters.AddWithValue("@CompanyID", lngCompanyID)
                        .Parameters.AddWithValue("@ProductID", intProductID)
                        ' ExecuteScalar gives Nothing when no row matches, and concatenating it
                        ' with an empty string turns that into an empty string; any exception goes
                        ' to the empty Catch, so strNote keeps its initial empty value.
                        strNote = sqlCmd.ExecuteScalar & ""
                    End With
                End Using
            Catch ex As Exception : End Try
            Return strNote
        End Function
#End Region

    End Class
End Namespace
