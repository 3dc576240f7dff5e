' Reads and renames product types in the ProductType table over a connection that the caller
' supplies. GetDataSet loads every id and name into a DataSet table named "ProductType". Update
' changes the name of one row, chosen by its id. Both methods wrap any failure in an
' ApplicationException that carries the original as its inner exception.
Imports System.Data.SqlClient
Namespace PlantControlSystem
Public Class clsSMSProductType
    Friend Shared Function GetDataSet(ByVal scConnection As SqlConnection) As DataSet
        Try
            Dim strSQL As String
            Dim ds As DataSet

            strSQL = "SELECT [ProductTypeID], [ProductType] " & _
            "FROM [ProductType]"
            Using scCommand As New SqlCommand(strSQL, scConnection)
                Using sdaAdapter As New SqlDataAdapter(scCommand)
                    ds = New DataSet
                    sdaAdapter.Fill(ds, "ProductType")
                End Using
            End Using
            Return ds
        Catch err As Exception
            Throw New ApplicationException( _
                "clsSMSProductType.GetDataSet: Error retrieving data from table " & _
                """ProductType"": " & err.Message, err)
        End Try
    End Function

    ''' <summary>
    ''' Sets the name of the row whose ProductTypeID matches. An id with no row updates nothing and
    ''' raises no error. ExecuteNonQuery needs the connection to be open already.
    ''' </summary>
    Friend Shared Sub Update(ByVal scConnection As SqlClient.SqlConnection, ByVal intProductTypeID As Integer, ByVal strProductType As String)
        Try
            Dim strSQL As String
            strSQL = "UPDATE [ProductType] " & _
            "SET [ProductType] = @ProductType " & _
            "WHERE [ProductTypeID] = @ProductTypeID"
            Using scCommand As New SqlCommand(strSQL, scConnection)
                'primary key fields
                scCommand.Parameters.Add("@ProductTypeID", SqlDbType.Int).Value = intProductTypeID

                scCommand.Parameters.Add("@ProductType", SqlDbType.VarChar).Value = strProductType
                scCommand.ExecuteNonQuery()
            End Using
        Catch err As Exception
            Throw New ApplicationException( _
                "clsSMSProductType.Update: Error updating record in table " & _
                """ProductType"": " & err.Message, err)
        End Try
    End Sub

End Class
End Namespace
