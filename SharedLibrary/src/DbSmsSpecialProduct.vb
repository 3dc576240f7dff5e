Imports System.Data.SqlClient

''' <summary>
''' One row of the SMS [SpecialProduct] table.
''' </summary>
Public Class DbSmsSpecialProduct
    Inherits DbRecordBase

    Public Property SpecialProductID As Integer
    Public Property SpecialID As Integer
    Public Property ProductID As Integer
    Public Property SpecialPrice As Decimal

    Public Shared Function LoadAllAsync(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of List(Of DbSmsSpecialProduct))
        Return LoadListAsync(Of DbSmsSpecialProduct)("SELECT * FROM [SpecialProduct]", scConnection, stTransaction)
    End Function

End Class
