' The helper turns a warehouse name into its WarehouseID on a connection the caller has opened,
' using the same read pattern as the status lookup.
Imports System.Data.SqlClient

Namespace WarehouseManagementSystem
Public Class clsWarehouse

    ''' <summary>
    ''' It returns Guid.Empty when no row matches or every match is null. With duplicate names, the
    ''' last row read wins. Database errors pass to the caller.
    ''' </summary>
    Friend Shared Function GetID(SqlConnection As SqlConnection, strWarehouse As String) As Guid
        Dim guidWarehouseID As Guid

        Using cmd As SqlClient.SqlCommand = SqlCommandFactory.Create("SELECT WarehouseID FROM Warehouse WHERE (WarehouseName = @WarehouseName)", SqlConnection, Nothing)
            cmd.Parameters.AddWithValue("@WarehouseName", strWarehouse)

            Using dataReader As SqlDataReader = cmd.ExecuteReader()
                While dataReader.Read
                    If dataReader.Item(0) IsNot System.DBNull.Value Then
                        guidWarehouseID = dataReader.Item(0)
                    End If
                End While

                dataReader.Close()
            End Using
        End Using

        Return guidWarehouseID
    End Function
End Class
End Namespace
