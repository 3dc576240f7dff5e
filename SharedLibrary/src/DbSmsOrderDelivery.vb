Imports System.Data.SqlClient

''' <summary>
''' One row of the SMS [OrdersDelivery] table.
''' </summary>
Public Class DbSmsOrderDelivery
    Inherits DbRecordBase

    Public Property OrderDeliveryID As Guid
    Public Property OrderID As Integer
    Public Property OrderDeliveryOnlineOrderID As String
    Public Property OrderDeliveryEmail As String
    Public Property OrderDeliveryCompanyName As String
    Public Property OrderDeliveryFirstName As String
    Public Property OrderDeliveryLastName As String
    Public Property OrderDeliveryAddress1 As String
    Public Property OrderDeliveryAddress2 As String
    Public Property OrderDeliveryCity As String
    Public Property OrderDeliveryState As String
    Public Property OrderDeliveryPostcode As String
    Public Property OrderDeliveryPhone As String
    Public Property OrderDeliveryAllowMarketing As Boolean
    Public Property OrderDeliveryCompleted As Boolean
    Public Property OrderDeliveryPaid As Boolean
    Public Property OrderDeliveryPaymentReference As String
    Public Property OrderDeliveryPaymentAmount As Decimal?
    Public Property OrderDeliveryExternalIdentifier As String

    Public Const FieldLength_OrderDeliveryEmail As Integer = 100

    Public Shared Function LoadByOrderIDAsync(intOrderID As Integer, scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of DbSmsOrderDelivery)
        Return LoadOneAsync(Of DbSmsOrderDelivery)("SELECT * FROM [OrdersDelivery] WHERE [OrderID] = @OrderID", scConnection, stTransaction, CreateParam("@OrderID", intOrderID))
    End Function

    Public Function SaveAsync(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task
        Return SaveRecordAsync("OrdersDelivery", "OrderDeliveryID", False, scConnection, stTransaction)
    End Function

End Class
