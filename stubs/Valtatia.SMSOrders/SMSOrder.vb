' Stand-in for Valtatia.SMSOrders.Data.SMSOrder (maker's library, not available): an SMS order with its items and delivery details.
Namespace Data
    Public Class SMSOrder
        Public Property OrderID As Integer?
        Public Property OrderNumber As String
        Public Property OrderDate As Date
        Public Property DespatchDate As Date
        Public Property DeliveryInstructions As String
        Public Property OrderSource As String
        Public Property OrderCreationSource As String
        Public Property DeliveryDetails As SMSOrderDelivery
        Public Property OrderItems As New List(Of SMSOrderItem)
        Public Property CustomerID As Integer
        Public Property EmployeeID As Integer
        Public Property SalesRepID As Integer
        Public Property OrderNote As String
        Public Property OrderLocationID As Integer?
        Public Property Active As Boolean = True
        Public Property IsPickup As Boolean
        Public Property ExternalOrderID As String
        ''' <summary>When False, each item takes its SMS product's price instead of its PriceExTax.</summary>
        Public Property UseSpecifiedPrice As Boolean = True
    End Class
End Namespace
