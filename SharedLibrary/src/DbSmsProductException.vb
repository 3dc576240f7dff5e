Imports System.Data.SqlClient

''' <summary>
''' One row of the SMS [ProductException] table.
''' </summary>
Public Class DbSmsProductException
    Inherits DbRecordBase

    Public Property ProductExceptionID As Integer
    Public Property ProductID As Integer
    Public Property CompanyID As Integer
    Public Property ProductExceptionPrice As Decimal
    Public Property ProductExceptionStartDate As Date?
    Public Property ProductExceptionEndDate As Date?

    ''' <summary>
    ''' Price exceptions in force at dDate (an open start or end date counts as in force), for one
    ''' product and/or one company, or for all of them where the argument is Nothing.
    ''' </summary>
    Public Shared Function LoadAllRelevantAsync(intProductID As Integer?, intCompanyID As Integer?, dDate As Date, scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of List(Of DbSmsProductException))
        Dim lstParams As New List(Of SqlParameter) From {CreateParam("@Date", dDate)}
        Dim strSql As String = "SELECT * FROM [ProductException] WHERE ([ProductExceptionStartDate] IS NULL OR [ProductExceptionStartDate] <= @Date)" &
            " AND ([ProductExceptionEndDate] IS NULL OR [ProductExceptionEndDate] >= @Date)" &
            OptionalFilter("[ProductID] = @ProductID", "@ProductID", intProductID, lstParams) &
            OptionalFilter("[CompanyID] = @CompanyID", "@CompanyID", intCompanyID, lstParams)
        Return LoadListAsync(Of DbSmsProductException)(strSql, scConnection, stTransaction, lstParams.ToArray())
    End Function

End Class
