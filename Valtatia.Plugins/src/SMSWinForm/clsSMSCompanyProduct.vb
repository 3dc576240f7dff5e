' Reads the products a company must stock. Both GetRequireProducts overloads run the same join of
' CompanyProduct to Product. They keep only rows for the given CompanyID whose active and required
' flags are both true, ordered by PLU code, and return them in a DataTable named CompanyProduct.
' The overloads differ only in whether the command carries a transaction, so a caller with a
' transaction open on the connection must use the second one.
Imports System.Data.SqlClient

Namespace SMSWinForm
    Public Class clsSMSCompanyProduct


#Region " clsCompanyProduct Methods GetRequireProducts "
        ''' <summary>
        ''' The command gets no transaction, so use this overload only when the connection has none
        ''' pending; SqlCommand refuses to run on a connection with a pending local transaction
        ''' unless it is given that transaction.
        ''' </summary>
        Friend Shared Function GetRequireProducts(ByVal sqlConn As SqlConnection, ByVal lngCompanyID As Long) As DataTable
            Dim dt As New DataTable("CompanyProduct")
            Using sqlCmd As SqlCommand = SqlCommandFactory.Create(
                                            "SELECT CompanyProduct.ProductID, Product.ProductPLUCode, Product.ProductEANBarcode, Product.ProductTypeOrder, Product.ProductWeightBased, Product.ProductPrice" &
                                            "  FROM CompanyProduct" &
                                            "  INNER JOIN Product ON CompanyProduct.ProductID = Product.ProductID" &
                                            "  WHERE (CompanyProduct.CompanyID = @CompanyID) And (CompanyProduct.CompanyProductActive = @CompanyProductActive) And (CompanyProduct.CompanyProductRequired = @CompanyProductRequired)" &
                                            "  ORDER BY Product.ProductPLUCode", sqlConn, Nothing)
                With sqlCmd
                    .Parameters.AddWithValue("@CompanyID", lngCompanyID)
                    .Parameters.AddWithValue("@CompanyProductActive", True)
                    .Parameters.AddWithValue("@CompanyProductRequired", True)
                End With
                Dim da As New SqlDataAdapter(sqlCmd)
                ' Fill opens the connection if it is closed and closes it again afterwards; a
                ' company with no matching rows gives an empty table that still has the selected
                ' columns.
                da.Fill(dt)
            End Using
            Return dt
        End Function

        ''' <summary>
        ''' Same query and parameters as the overload above, but with stTransaction attached, so it
        ''' can run while the caller's transaction is pending and sees rows that transaction has
        ''' written.
        ''' </summary>
        Friend Shared Function GetRequireProducts(ByVal sqlConn As SqlConnection, ByVal stTransaction As System.Data.SqlClient.SqlTransaction, ByVal lngCompanyID As Long) As DataTable
            Dim dt As New DataTable("CompanyProduct")
            Using sqlCmd As SqlCommand = SqlCommandFactory.Create(
                                            "SELECT CompanyProduct.ProductID, Product.ProductPLUCode, Product.ProductEANBarcode, Product.ProductTypeOrder, Product.ProductWeightBased, Product.ProductPrice" &
                                            "  FROM CompanyProduct" &
                                            "  INNER JOIN Product ON CompanyProduct.ProductID = Product.ProductID" &
                                            "  WHERE (CompanyProduct.CompanyID = @CompanyID) And (CompanyProduct.CompanyProductActive = @CompanyProductActive) And (CompanyProduct.CompanyProductRequired = @CompanyProductRequired)" &
                                            "  ORDER BY Product.ProductPLUCode", sqlConn, stTransaction)
                With sqlCmd
                    .Parameters.AddWithValue("@CompanyID", lngCompanyID)
                    .Parameters.AddWithValue("@CompanyProductActive", True)
                    .Parameters.AddWithValue("@CompanyProductRequired", True)
                End With
                Dim da As New SqlDataAdapter(sqlCmd)
                da.Fill(dt)
            End Using
            Return dt
        End Function

#End Region
    End Class
End Namespace
