' Reads, creates and changes rows of the Order table through commands made by SqlCommandFactory on
' a connection the caller already holds open. GetID maps a textual order number to the row's Guid
' key. Insert creates a row under a newly generated Guid and returns that Guid. Update rewrites
' chosen columns of the row with a given Guid. Insert and Update rethrow any failure as an
' ApplicationException that keeps the original error as its inner exception, while errors in GetID
' pass through unwrapped.
Imports System.Data.SqlClient

Namespace WarehouseManagementSystem
Public Class clsOrder
    Friend Shared Function GetID(ByVal SqlConnection As SqlConnection, ByVal strOrderNumer As String) As Guid
        Using CurrentDBSqlCommand As SqlCommand = SqlCommandFactory.Create("SELECT OrderGuid FROM [Order] WHERE (OrderID = @OrderID)", SqlConnection, Nothing)
            CurrentDBSqlCommand.Parameters.AddWithValue("@OrderID", strOrderNumer)
            Using CurrentDBSqlDataReader As SqlDataReader = CurrentDBSqlCommand.ExecuteReader()
                ' As in the location lookup, the last non-null OrderGuid among matching rows is
                ' returned, and the Guid default when none match.
                While CurrentDBSqlDataReader.Read()
                    If CurrentDBSqlDataReader.Item(0) IsNot DBNull.Value Then
                        GetID = CType(CurrentDBSqlDataReader.Item(0), Guid)
                    End If
                End While
                CurrentDBSqlDataReader.Close()
                Exit Function
            End Using
        End Using
    End Function
    Friend Shared Function Insert(ByVal scConnection As SqlConnection, ByVal strOrderID As String, ByVal guidCustomerID As Guid, ByVal dtOrderDate As DateTime, ByVal dtOrderDeliveryDate As Nullable(Of DateTime), ByVal dtOrderActualDeliveryDate As Nullable(Of DateTime), ByVal decOrderedQty As Decimal, ByVal decDispatchedQty As Decimal, ByVal decDispatchedWeight As Decimal, ByVal guidStatusID As Guid) As Guid
        Try
            Dim sqlQuery As String = "INSERT INTO [Order] ([OrderGuid], [OrderID], [CustomerID], [OrderDate], [OrderDeliveryDate], [OrderActualDeliveryDate], [OrderedQty], [DispatchedQty], [DispatchedWeight], [StatusID]) VALUES (@OrderGuid, @OrderID, @CustomerID, @OrderDate, @OrderDeliveryDate, @OrderActualDeliveryDate, @OrderedQty, @DispatchedQty, @DispatchedWeight, @StatusID)"
            ' The key is generated here rather than by the database, so it can be returned without
            ' reading the new row back after the insert.
            Dim newOrderGuid As Guid = Guid.NewGuid()
            Using dbCommand As SqlCommand = SqlCommandFactory.Create(sqlQuery, scConnection, Nothing)
                dbCommand.Parameters.Add("@OrderGuid", SqlDbType.UniqueIdentifier).Value = newOrderGuid
                dbCommand.Parameters.Add("@OrderID", SqlDbType.NVarChar).Value = strOrderID
                dbCommand.Parameters.Add("@CustomerID", SqlDbType.UniqueIdentifier).Value = guidCustomerID
                dbCommand.Parameters.Add("@OrderDate", SqlDbType.DateTime).Value = dtOrderDate
                ' A Nullable without a value is sent as DBNull so the column is stored as SQL
                ' NULL; otherwise the date itself is bound.
                If dtOrderDeliveryDate.HasValue = False Then
                    dbCommand.Parameters.Add("@OrderDeliveryDate", SqlDbType.DateTime).Value = DBNull.Value
                Else
                    dbCommand.Parameters.Add("@OrderDeliveryDate", SqlDbType.DateTime).Value = dtOrderDeliveryDate
                End If
                If dtOrderActualDeliveryDate.HasValue = False Then
                    dbCommand.Parameters.Add("@OrderActualDeliveryDate", SqlDbType.DateTime).Value = DBNull.Value
                Else
                    dbCommand.Parameters.Add("@OrderActualDeliveryDate", SqlDbType.DateTime).Value = dtOrderActualDeliveryDate
                End If
                dbCommand.Parameters.Add("@OrderedQty", SqlDbType.Decimal).Value = decOrderedQty
                dbCommand.Parameters.Add("@DispatchedQty", SqlDbType.Decimal).Value = decDispatchedQty
                dbCommand.Parameters.Add("@DispatchedWeight", SqlDbType.Decimal).Value = decDispatchedWeight
                dbCommand.Parameters.Add("@StatusID", SqlDbType.UniqueIdentifier).Value = guidStatusID
                dbCommand.ExecuteNonQuery()
            End Using
            Return newOrderGuid
        Catch ex1 As Exception
            Throw New ApplicationException("clsDBOrder.Insert: Error inserting record to table ""Order"": " & ex1.Message, ex1)
        End Try
    End Function
    Friend Shared Sub Update(ByVal scConnection As SqlConnection, ByVal guidOrderGuid As Guid, ByVal ParamArray aspParams() As SqlParameter)
        Dim UpdateFields As New List(Of String)
        Try
            For Each currentParam As SqlParameter In aspParams
                ' Each parameter name doubles as a column name, so it must carry the '@' prefix; a
                ' name without it throws, and the catch below rewraps that error as well.
                If currentParam.ParameterName.StartsWith("@") = False Then Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & currentParam.ParameterName)
                ' TrimStart drops the leading '@' to get the column name, so for example
                ' "@StatusID" becomes "[StatusID] = @StatusID".
                UpdateFields.Add("[" & currentParam.ParameterName.TrimStart("@"c) & "] = " & currentParam.ParameterName)
            Next
            ' With @StatusID and @DispatchedQty passed, this yields "UPDATE [Order] SET [StatusID]
            ' = @StatusID, [DispatchedQty] = @DispatchedQty WHERE [OrderGuid] = @OrderGuid".
            Dim Sql As String = "UPDATE [Order] SET " & String.Join(", ", UpdateFields.ToArray()) & " WHERE [OrderGuid] = @OrderGuid"
            Using DBCommand As SqlCommand = SqlCommandFactory.Create(Sql, scConnection, Nothing)
                DBCommand.Parameters.Add("@OrderGuid", SqlDbType.UniqueIdentifier).Value = guidOrderGuid
                ' The caller's parameter objects are added as they are, so their values and types
                ' bind to the names used in the SET clause.
                DBCommand.Parameters.AddRange(aspParams)
                'execute query
                DBCommand.ExecuteNonQuery()
            End Using
        Catch ex As Exception
            Throw New ApplicationException("clsPCSOrder.Update: Error updating record in table ""Order"": " & ex.Message, ex)
        End Try
    End Sub
End Class
End Namespace
