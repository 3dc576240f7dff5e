' Stand-in for Valtatia.SMSOrders.SMSImport (maker's library, not available): writes an SMS order and its
' items into the SMS database's [Orders], [OrdersDetails] and [OrdersDelivery] tables and returns the new order ID.
Imports System.Data.SqlClient
Imports Valtatia.SMSOrders.Data

Public Class SMSImport

    Private Shared Function Param(strName As String, objValue As Object) As SqlParameter
        Return New SqlParameter(strName, If(objValue, DBNull.Value))
    End Function

    ''' <summary>
    ''' Inserts the order and its items in the given SMS transaction. An item without a ProductID is
    ''' matched to the SMS product by its ProductCode (PLU); an item whose product is not found stops the import.
    ''' </summary>
    Public Shared Function Import(scSmsConnection As SqlConnection, stSmsTransaction As SqlTransaction, scPcsConnection As SqlConnection, stPcsTransaction As SqlTransaction, soOrder As SMSOrder, Optional blnCheckActive As Boolean = False) As Integer
        Using scOrder As New SqlCommand("INSERT INTO [Orders] ([CompanyID], [EmployeeID], [SalesRepID], [OrderNo], [OrderNote], [OrderedDate], [OrderCheckoutDate], [OrderInstructions], [OrderSource], [OrderCreatedSource], [OrdersLocationID], [OrderInactive], [OrderPickup], [ExternalOrderID]) " &
                                        "VALUES (@CompanyID, @EmployeeID, @SalesRepID, @OrderNumber, @OrderNote, @OrderedDate, @OrderDespatchDate, @OrderDeliveryInstructions, @OrderSource, @OrderCreationSource, @OrderLocationID, @OrderInactive, @OrderIsPickup, @ExternalOrderID); SELECT CAST(SCOPE_IDENTITY() AS int)", scSmsConnection, stSmsTransaction)
            scOrder.Parameters.AddRange({Param("@CompanyID", soOrder.CustomerID), Param("@EmployeeID", soOrder.EmployeeID), Param("@SalesRepID", soOrder.SalesRepID),
                Param("@OrderNumber", soOrder.OrderNumber), Param("@OrderNote", soOrder.OrderNote), Param("@OrderedDate", soOrder.OrderDate), Param("@OrderDespatchDate", soOrder.DespatchDate),
                Param("@OrderDeliveryInstructions", soOrder.DeliveryInstructions), Param("@OrderSource", soOrder.OrderSource), Param("@OrderCreationSource", soOrder.OrderCreationSource),
                Param("@OrderLocationID", soOrder.OrderLocationID), Param("@OrderInactive", Not soOrder.Active), Param("@OrderIsPickup", soOrder.IsPickup), Param("@ExternalOrderID", soOrder.ExternalOrderID)})
            soOrder.OrderID = CInt(scOrder.ExecuteScalar())
        End Using

        For Each soiItem In soOrder.OrderItems
            Dim intProductID As Integer = soiItem.ProductID
            Dim decPrice As Decimal = soiItem.PriceExTax
            If intProductID = 0 OrElse blnCheckActive OrElse Not soOrder.UseSpecifiedPrice Then
                Using scProduct As New SqlCommand("SELECT [ProductID], [ProductInactive], [ProductPrice] FROM [Product] WHERE " & If(intProductID = 0, "[ProductPLUCode] = @PLU", "[ProductID] = @ID"), scSmsConnection, stSmsTransaction)
                    scProduct.Parameters.AddRange({Param("@PLU", soiItem.ProductCode), Param("@ID", intProductID)})
                    Using drProduct = scProduct.ExecuteReader()
                        If Not drProduct.Read() Then Throw New ApplicationException($"SMS product ""{soiItem.ProductCode}"" was not found.")
                        intProductID = drProduct.GetInt32(0)
                        If blnCheckActive AndAlso Not drProduct.IsDBNull(1) AndAlso drProduct.GetBoolean(1) Then Throw New ApplicationException($"SMS product ""{soiItem.ProductCode}"" is inactive.")
                        If Not soOrder.UseSpecifiedPrice Then decPrice = If(drProduct.IsDBNull(2), 0D, drProduct.GetDecimal(2))
                    End Using
                End Using
            End If
            If soiItem.AccuracyDigits > 0 Then decPrice = Math.Round(decPrice, soiItem.AccuracyDigits)
            Using scItem As New SqlCommand("INSERT INTO [OrdersDetails] ([OrderID], [ProductID], [OrderItemType], [OrderItemQuantity], [OrderItemWeight], [ItemUnitPrice], [OrdersDetailProductTax], [OrdersDetailCartonCount], [OrderItemNote], [OrdersDetailMetaData]) " &
                                           "VALUES (@OrderID, @ProductID, @ItemType, @Quantity, @Weight, @UnitPrice, @Tax, @CartonCount, @Note, @MetaData)", scSmsConnection, stSmsTransaction)
                scItem.Parameters.AddRange({Param("@OrderID", soOrder.OrderID), Param("@ProductID", intProductID), Param("@ItemType", soiItem.ItemType), Param("@Quantity", soiItem.Qty),
                    Param("@Weight", If(soiItem.HasBeenPicked, soiItem.PickedWeight, CType(Nothing, Decimal?))), Param("@UnitPrice", decPrice), Param("@Tax", soiItem.Taxable),
                    Param("@CartonCount", If(soiItem.HasBeenPicked, soiItem.PickedCount, CType(Nothing, Integer?))), Param("@Note", soiItem.ItemNotes), Param("@MetaData", soiItem.MetaData?.ToString(SaveOptions.DisableFormatting))})
                scItem.ExecuteNonQuery()
            End Using
        Next

        Dim sodDelivery As SMSOrderDelivery = soOrder.DeliveryDetails
        If sodDelivery IsNot Nothing Then
            Using scDelivery As New SqlCommand("INSERT INTO [OrdersDelivery] ([OrderDeliveryID], [OrderID], [OnlineOrderID], [OrderDeliveryEmail], [OrderDeliveryCompanyName], [OrderDeliveryFirstName], [OrderDeliveryLastName], [OrderDeliveryAddress1], [OrderDeliveryAddress2], [OrderDeliveryCity], [OrderDeliveryState], [OrderDeliveryCountry], [OrderDeliveryPostcode], [OrderDeliveryPhone], [OrderDeliveryAllowMarketing], [OrderDeliveryCompleted], [OrderDeliveryPaid], [OrderDeliveryPaymentReference], [OrderDeliveryPaymentAmount], [OrderDeliveryExternalIdentifier]) " &
                                               "VALUES (@OrderDeliveryID, @OrderID, @OnlineOrderID, @Email, @CompanyName, @FirstName, @LastName, @Address1, @Address2, @City, @State, @Country, @Postcode, @Phone, @AllowMarketing, @Completed, @Paid, @PaymentReference, @PaymentAmount, @ExternalIdentifier)", scSmsConnection, stSmsTransaction)
                scDelivery.Parameters.AddRange({Param("@OrderDeliveryID", Guid.NewGuid()), Param("@OrderID", soOrder.OrderID), Param("@OnlineOrderID", sodDelivery.OnlineOrderID), Param("@Email", sodDelivery.Email), Param("@CompanyName", sodDelivery.CompanyName),
                    Param("@FirstName", sodDelivery.FirstName), Param("@LastName", sodDelivery.LastName), Param("@Address1", sodDelivery.Address1), Param("@Address2", sodDelivery.Address2), Param("@City", sodDelivery.City),
                    Param("@State", sodDelivery.State), Param("@Country", sodDelivery.Country), Param("@Postcode", sodDelivery.Postcode), Param("@Phone", sodDelivery.Phone), Param("@AllowMarketing", sodDelivery.AllowMarketing), Param("@Completed", sodDelivery.Completed),
                    Param("@Paid", sodDelivery.Paid), Param("@PaymentReference", sodDelivery.PaymentReference), Param("@PaymentAmount", sodDelivery.PaymentAmount), Param("@ExternalIdentifier", sodDelivery.ExternalIdentifier)})
                scDelivery.ExecuteNonQuery()
            End Using
        End If

        Return soOrder.OrderID.Value
    End Function

    ''' <summary>Import, refusing an order with an inactive SMS product.</summary>
    Public Shared Function ImportAsync(scSmsConnection As SqlConnection, stSmsTransaction As SqlTransaction, scPcsConnection As SqlConnection, stPcsTransaction As SqlTransaction, soOrder As SMSOrder) As Task(Of Integer)
        Return Task.Run(Function() Import(scSmsConnection, stSmsTransaction, scPcsConnection, stPcsTransaction, soOrder, True))
    End Function

    ''' <summary>Import, letting inactive SMS products through.</summary>
    Public Shared Function ImportIgnoreInactiveAsync(scSmsConnection As SqlConnection, stSmsTransaction As SqlTransaction, scPcsConnection As SqlConnection, stPcsTransaction As SqlTransaction, soOrder As SMSOrder) As Task(Of Integer)
        Return Task.Run(Function() Import(scSmsConnection, stSmsTransaction, scPcsConnection, stPcsTransaction, soOrder, False))
    End Function

End Class
