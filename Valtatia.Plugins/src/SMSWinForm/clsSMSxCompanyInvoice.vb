' Returns the CompanyInvoiceName stored in xCompanyInvoice for a company ID, using an open
' connection supplied by the caller.
Imports System.Data.SqlClient
Namespace SMSWinForm
Public Class clsSMSxCompanyInvoice
    Friend Shared Function GetValue(ByVal cnn As SqlConnection, ByVal intCompanyID As Integer) As String
        Dim strRet As String = ""
        Using cmd As SqlCommand = SqlCommandFactory.Create("SELECT CompanyInvoiceName FROM xCompanyInvoice WHERE (CompanyID = @CompanyID)", cnn, Nothing)
            cmd.Parameters.AddWithValue("@CompanyID", intCompanyID)
            Using reader As SqlClient.SqlDataReader = cmd.ExecuteReader()
                Do While reader.Read()
                    ' When several rows share the CompanyID, the last one read wins. With no row,
                    ' strRet keeps its initial value.
                    strRet = CType(reader.Item(0), String)
                Loop
                reader.Close()
            End Using
        End Using
        Return strRet
    End Function
End Class
End Namespace
