' Finds the active sales representative for a company. ExecuteScalar takes the EmployeeID from the
' first active lnkSaleRepCompany row, and any failure is logged and leaves the result at 0.
Imports System.Data.SqlClient

Namespace SMSWinForm
  Public Class clsSMSlnkSaleRepCompany

    Friend Shared Function GetSaleRepIDByCompany(ByVal sqlConn As SqlConnection, ByVal intCompanyID As Integer) As Integer
      Dim intID As Integer
      Try
        Using sqlCmd As SqlCommand = SqlCommandFactory.Create(
              "SELECT EmployeeID FROM lnkSaleRepCompany " &
              "WHERE (IsActive = 1) AND CompanyID=@CompanyID", sqlConn, Nothing)
          sqlCmd.Parameters.Add(New SqlParameter("@CompanyID", intCompanyID))
          intID = clsGeneralMethods.ParseInteger(sqlCmd.ExecuteScalar, -1)
        End Using
      Catch ex As Exception
        Logging.Log.LogError(ex.ToString)
      End Try
      Return intID
    End Function

  End Class
End Namespace
