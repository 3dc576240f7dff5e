Imports System.Data.SqlClient

''' <summary>
''' One row of the SMS [Orders] table.
''' </summary>
Public Class DbSmsOrder
    Inherits DbRecordBase

    Public Property OrderID As Integer
    Public Property CompanyID As Integer?
    Public Property EmployeeID As Integer?
    Public Property SalesRepID As Integer?
    Public Property OrderNumber As String
    Public Property OrderNote As String
    Public Property OrderedDate As Date?
    Public Property OrderDespatchDate As Date?
    Public Property OrderDeliveryInstructions As String
    Public Property OrderSource As String
    Public Property OrderCreationSource As String
    Public Property OrderLocationID As Integer?
    Public Property OrderActive As Boolean
    Public Property OrderApproved As Boolean
    Public Property OrderIsPickup As Boolean
    Public Property ExternalOrderID As String
    Public Property OrderCheckoutDate As Date
    Public Property OrderUploaded As Boolean
    Public Property OrderAccountID As String
    Public Property OrderPurchaseOrderNo As String
    Public Property OrderIsSync As Boolean

    ''' <summary>
    ''' Checked-out orders of the given source that are not uploaded yet, from the given lower limits on
    ''' (a limit of Nothing is no limit), oldest first.
    ''' </summary>
    Public Shared Function LoadAllReadyToInvoiceAsync(strOrderSource As String, intMinOrderID As Integer?, dMinOrderedDate As Date?, dMinCheckoutDate As Date?, scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of List(Of DbSmsOrder))
        Dim lstParams As New List(Of SqlParameter) From {CreateParam("@Source", strOrderSource)}
        Dim strSql As String = "SELECT * FROM [Orders] WHERE [OrderSource] = @Source AND [OrderCheckoutDate] IS NOT NULL AND ([OrderUploaded] IS NULL OR [OrderUploaded] = 0)" &
            OptionalFilter("[OrderID] >= @MinOrderID", "@MinOrderID", intMinOrderID, lstParams) &
            OptionalFilter("[OrderedDate] >= @MinOrderedDate", "@MinOrderedDate", dMinOrderedDate, lstParams) &
            OptionalFilter("[OrderCheckoutDate] >= @MinCheckoutDate", "@MinCheckoutDate", dMinCheckoutDate, lstParams) & " ORDER BY [OrderID]"
        Return LoadListAsync(Of DbSmsOrder)(strSql, scConnection, stTransaction, lstParams.ToArray())
    End Function

    Public Function SaveAsync(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task
        Return SaveRecordAsync("Orders", "OrderID", True, scConnection, stTransaction)
    End Function

    Public Shared Function LoadByOrderCreatedSourceAsync(strOrderCreationSource As String, scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of List(Of DbSmsOrder))
        Return LoadListAsync(Of DbSmsOrder)("SELECT * FROM [Orders] WHERE [OrderCreationSource] = @Source", scConnection, stTransaction, CreateParam("@Source", strOrderCreationSource))
    End Function

    Public Shared Function LoadByExternalOrderIDAsync(strExternalOrderID As String, strOrderCreationSource As String, scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of DbSmsOrder)
        Return LoadOneAsync(Of DbSmsOrder)("SELECT * FROM [Orders] WHERE [ExternalOrderID] = @ExternalOrderID AND [OrderCreationSource] = @Source", scConnection, stTransaction, CreateParam("@ExternalOrderID", strExternalOrderID), CreateParam("@Source", strOrderCreationSource))
    End Function

    ''' <summary>The orders of the freight company with this description that are not synchronised yet.</summary>
    Public Shared Function LoadByFreightCompanyAsync(strFreightCompanyDescription As String, scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of List(Of DbSmsOrder))
        Return LoadListAsync(Of DbSmsOrder)("SELECT [Orders].* FROM [Orders] INNER JOIN [FreightCompany] ON [Orders].[FreightCompanyID] = [FreightCompany].[FreightCompanyID]" &
                                            " WHERE [FreightCompany].[FreightCompanyDescription] = @Description AND ([Orders].[OrderIsSync] IS NULL OR [Orders].[OrderIsSync] = 0)",
                                            scConnection, stTransaction, CreateParam("@Description", strFreightCompanyDescription))
    End Function

End Class
