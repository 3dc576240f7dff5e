Imports System.Data.SqlClient

Namespace WarehouseManagementSystem
''' <summary>
''' Shared data-access routines for the OrderDetail table; each call runs one statement on the
''' connection the caller passes, so that connection must already be open.
''' </summary>
Public Class clsOrderDetail
    ''' <summary>
    ''' Looks up a line by its order key and line number. The last non-null match wins, and no match
    ''' leaves the default Guid value.
    ''' </summary>
    Friend Shared Function GetID(ByVal SqlConnection As SqlConnection, ByVal guidOrderID As Guid, ByVal intLineNumber As Integer) As Guid
        Using CurrentDBSqlCommand As SqlCommand = SqlCommandFactory.Create("SELECT OrderDetailID FROM OrderDetail WHERE (OrderID = @OrderID) And (OrderLineNumber = @OrderLineNumber)", SqlConnection, Nothing)
            'parameters
            With CurrentDBSqlCommand
                ' AddWithValue infers the SQL types from the .NET values, so the key is sent as
                ' uniqueidentifier and the line number as int, the same types Insert sets
                ' explicitly.
                .Parameters.AddWithValue("@OrderID", guidOrderID)
                .Parameters.AddWithValue("@OrderLineNumber", intLineNumber)
                Using CurrentDBSqlDataReader As SqlDataReader = CurrentDBSqlCommand.ExecuteReader
                    While CurrentDBSqlDataReader.Read()
                        If CurrentDBSqlDataReader.Item(0) IsNot DBNull.Value Then
                            GetID = CType(CurrentDBSqlDataReader.Item(0), Guid)
                        End If
                    End While
                    CurrentDBSqlDataReader.Close()
                    ' Exit Function returns whatever GetID last held, and leaving the Using blocks
                    ' still disposes the reader and the command.
                    Exit Function
                End Using
            End With
        End Using
    End Function
    ''' <summary>
    ''' Writes one row with all seven columns and returns the generated key; quantities and status
    ''' are stored as given, with no checks against each other or against the order.
    ''' </summary>
    Friend Shared Function Insert(ByVal scConnection As SqlConnection, ByVal guidOrderID As Guid, ByVal strProductCode As String, ByVal intOrderLineNumber As Integer, ByVal decOrderedQty As Decimal, ByVal decPickedQty As Decimal, ByVal guidStatusID As Guid) As Guid
        Try
            Dim sqlQuery As String = "INSERT INTO [OrderDetail] ([OrderDetailID], [OrderID], [ProductCode], [OrderLineNumber], [OrderedQty], [PickedQty], [StatusID]) VALUES (@OrderDetailID, @OrderID, @ProductCode, @OrderLineNumber, @OrderedQty, @PickedQty, @StatusID)"
            ' Made here so the new line's ID can be returned without reading the row back.
            Dim newOrderDetailID As Guid = Guid.NewGuid
            Using dbCommand As SqlCommand = SqlCommandFactory.Create(sqlQuery, scConnection, Nothing)
                dbCommand.Parameters.Add("@OrderDetailID", SqlDbType.UniqueIdentifier).Value = newOrderDetailID
                dbCommand.Parameters.Add("@OrderID", SqlDbType.UniqueIdentifier).Value = guidOrderID
                ' With no Size set, SqlClient sizes the NVarChar parameter from the length of the
                ' string it is given.
                dbCommand.Parameters.Add("@ProductCode", SqlDbType.NVarChar).Value = strProductCode
                dbCommand.Parameters.Add("@OrderLineNumber", SqlDbType.Int).Value = intOrderLineNumber
                dbCommand.Parameters.Add("@OrderedQty", SqlDbType.Decimal).Value = decOrderedQty
                dbCommand.Parameters.Add("@PickedQty", SqlDbType.Decimal).Value = decPickedQty
                dbCommand.Parameters.Add("@StatusID", SqlDbType.UniqueIdentifier).Value = guidStatusID
                dbCommand.ExecuteNonQuery()
            End Using
            Return newOrderDetailID
        Catch ex As Exception
            ' Any failure is rethrown as ApplicationException, with the original kept as
            ' InnerException.
            Throw New ApplicationException("clsDBOrderDetail.Insert: Error inserting record to table ""OrderDetail"": " & ex.Message, ex)
        End Try
    End Function
    Friend Shared Sub Update(ByVal scConnection As SqlConnection, ByVal guidOrderDetailID As Guid, ByVal ParamArray aspParams() As SqlParameter)
        Dim UpdateFields As New List(Of String)
        Try
            For Each currentParam As SqlParameter In aspParams
                ' A name without '@' would compare the column with itself and silently change
                ' nothing.
                If currentParam.ParameterName.StartsWith("@") = False Then Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & currentParam.ParameterName)
                ' TrimStart drops every leading '@' and the rest is bracketed as the column name,
                ' so a name that is not a real column only fails when the statement executes.
                UpdateFields.Add("[" & currentParam.ParameterName.TrimStart("@"c) & "] = " & currentParam.ParameterName)
            Next
            Dim Sql As String = "UPDATE [OrderDetail] SET " & String.Join(", ", UpdateFields.ToArray()) & " WHERE [OrderDetailID] = @OrderDetailID"
            Using DBCommand As SqlCommand = SqlCommandFactory.Create(Sql, scConnection, Nothing)
                ' The key is bound as its own parameter, so only the row with this OrderDetailID
                ' changes; a key with no matching row changes nothing and raises no error.
                DBCommand.Parameters.Add("@OrderDetailID", SqlDbType.UniqueIdentifier).Value = guidOrderDetailID
                ' These parameters must not already belong to another command's collection.
                DBCommand.Parameters.AddRange(aspParams)
                'execute query
                DBCommand.ExecuteNonQuery()
            End Using
        Catch ex As Exception
            Throw New ApplicationException("clsDBOrderDetail.Update: Error updating record in table ""OrderDetail"": " & ex.Message, ex)
        End Try
    End Sub

End Class
End Namespace
