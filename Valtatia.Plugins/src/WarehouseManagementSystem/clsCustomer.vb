' Looks up a customer's Guid by exact name on a connection the caller has opened, and leaves that
' connection open. If no row matches or CustomerID is NULL, the Guid default value is returned. If
' several customers share the name, the last row read wins.
Imports System.Data.SqlClient

Namespace WarehouseManagementSystem
Public Class clsCustomer

    Friend Shared Function GetID(ByVal SqlConnection As SqlConnection, ByVal strCompanyName As String) As Guid
        Dim CustomerID As Guid

        Using SqlCommand As SqlCommand = SqlCommandFactory.Create("SELECT CustomerID FROM Customer WHERE (CustomerName = @CustomerName)", SqlConnection)
            SqlCommand.Parameters.AddWithValue("@CustomerName", strCompanyName)
            Using SqlDataReader As SqlDataReader = SqlCommand.ExecuteReader()
                While SqlDataReader.Read()
                    If SqlDataReader(0) IsNot DBNull.Value Then
                        CustomerID = CType(SqlDataReader(0), Guid)
                    End If
                End While
                SqlDataReader.Close()
            End Using
        End Using
        Return CustomerID
    End Function

End Class
End Namespace
