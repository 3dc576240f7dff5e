Imports System.Data.SqlClient

''' <summary>
''' One row of the SMS [OrdersDetails] table.
''' </summary>
Public Class DbSmsOrderDetail
    Inherits DbRecordBase

    Public Property OrderDetailsID As Integer
    Public Property OrderID As Integer
    Public Property ProductID As Integer
    Public Property OrdersDetailItemType As String
    Public Property OrderItemQuantity As Decimal?
    Public Property OrderItemWeightBased As Boolean
    Public Property OrderItemWeight As Decimal?
    Public Property ItemUnitPrice As Decimal
    Public Property OrderItemCost As Decimal?
    Public Property OrdersDetailProductTax As Boolean?
    Public Property OrdersDetailCartonCount As Integer?
    Public Property OrdersDetailNote As String
    Public Property OrdersDetailMetaData As String

    Public Shared Function LoadByOrderIDAsync(intOrderID As Integer, scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of List(Of DbSmsOrderDetail))
        Return LoadListAsync(Of DbSmsOrderDetail)("SELECT * FROM [OrdersDetails] WHERE [OrderID] = @OrderID ORDER BY [OrderDetailsID]", scConnection, stTransaction, CreateParam("@OrderID", intOrderID))
    End Function

    Public Function SaveAsync(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task
        Return SaveRecordAsync("OrdersDetails", "OrderDetailsID", True, scConnection, stTransaction)
    End Function

End Class
