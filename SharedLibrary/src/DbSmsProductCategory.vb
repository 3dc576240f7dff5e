Imports System.Data.SqlClient

''' <summary>
''' One row of the SMS [ProductCategory] table.
''' </summary>
Public Class DbSmsProductCategory
    Inherits DbRecordBase

    Public Property ProductCategoryID As Guid
    Public Property ProductCategoryDescription As String

    Public Shared Function LoadAllAsync(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of List(Of DbSmsProductCategory))
        Return LoadListAsync(Of DbSmsProductCategory)("SELECT * FROM [ProductCategory]", scConnection, stTransaction)
    End Function

End Class
