Imports System.Data.SqlClient

''' <summary>
''' One row of the SMS [ProductType] table.
''' </summary>
Public Class DbSmsProductType
    Inherits DbRecordBase

    Public Property ProductTypeID As Integer
    Public Property ProductTypeDescription As String

    Public Shared Function LoadAllAsync(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of List(Of DbSmsProductType))
        Return LoadListAsync(Of DbSmsProductType)("SELECT * FROM [ProductType]", scConnection, stTransaction)
    End Function

End Class
