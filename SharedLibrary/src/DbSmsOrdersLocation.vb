Imports System.Data.SqlClient

''' <summary>
''' One row of the SMS [OrdersLocation] table.
''' </summary>
Public Class DbSmsOrdersLocation
    Inherits DbRecordBase

    Public Property OrdersLocationID As Integer
    Public Property OrdersLocationDescription As String
    Public Property OrdersLocationActive As Boolean

    Public Shared Function LoadAllActiveAsync(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of List(Of DbSmsOrdersLocation))
        Return LoadListAsync(Of DbSmsOrdersLocation)("SELECT * FROM [OrdersLocation] WHERE [OrdersLocationActive] = 1", scConnection, stTransaction)
    End Function

    Public Shared Function LoadByDescriptionActiveAsync(strDescription As String, scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of DbSmsOrdersLocation)
        Return LoadOneAsync(Of DbSmsOrdersLocation)("SELECT * FROM [OrdersLocation] WHERE [OrdersLocationDescription] = @Description AND [OrdersLocationActive] = 1", scConnection, stTransaction, CreateParam("@Description", strDescription))
    End Function

End Class
