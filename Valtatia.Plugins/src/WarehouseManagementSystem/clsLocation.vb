' Looks up the ID of a warehouse location from its aisle, row and shelf numbers within one
' warehouse. It runs the query through a command from SqlCommandFactory on the open connection the
' caller passes in.
Imports System.Data.SqlClient

Namespace WarehouseManagementSystem
Public Class clsLocation
    Friend Shared Function GetID(ByVal SqlConnection As SqlConnection, ByVal intAisle As Integer, ByVal intRow As Integer, ByVal intShelf As Integer, ByVal guidWarehouseID As Guid) As Guid
        Using CurrentDBSqlCommand As SqlCommand = SqlCommandFactory.Create("SELECT LocationID FROM Location WHERE (AisleNumber = @AisleNumber) And (RowNumber = @RowNumber) And (ShelfNumber = @ShelfNumber) And (WarehouseID = @WarehouseID)", SqlConnection, Nothing)
            'parameters
            With CurrentDBSqlCommand
                .Parameters.AddWithValue("@AisleNumber", intAisle)
                .Parameters.AddWithValue("@RowNumber", intRow)
                .Parameters.AddWithValue("@ShelfNumber", intShelf)
                .Parameters.AddWithValue("@WarehouseID", guidWarehouseID)
                Using CurrentDBSqlDataReader As SqlDataReader = CurrentDBSqlCommand.ExecuteReader
                    ' Every returned row is read, and each non-null LocationID overwrites the
                    ' previous one, so when several rows match the last one wins; with no rows or
                    ' only nulls the result stays the Guid type's default value.
                    While CurrentDBSqlDataReader.Read()
                        If CurrentDBSqlDataReader.Item(0) IsNot DBNull.Value Then
                            GetID = CType(CurrentDBSqlDataReader.Item(0), Guid)
                        End If
                    End While
                    CurrentDBSqlDataReader.Close()
                    Exit Function
                End Using
            End With
        End Using
    End Function
    
End Class
End Namespace
