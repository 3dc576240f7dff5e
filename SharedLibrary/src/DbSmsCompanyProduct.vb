Imports System.Data.SqlClient

''' <summary>
''' One row of the SMS [CompanyProduct] table.
''' </summary>
Public Class DbSmsCompanyProduct
    Inherits DbRecordBase

    Public Property CompanyProductID As Integer
    Public Property CompanyID As Integer
    Public Property ProductID As Integer
    Public Property CompanyProductActive As Boolean

    Public Shared Function LoadAllActiveAsync(blnActive As Boolean, scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of List(Of DbSmsCompanyProduct))
        Return LoadListAsync(Of DbSmsCompanyProduct)("SELECT * FROM [CompanyProduct] WHERE [CompanyProductActive] = @Active", scConnection, stTransaction, CreateParam("@Active", blnActive))
    End Function

End Class
