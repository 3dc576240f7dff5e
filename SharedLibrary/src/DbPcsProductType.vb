Imports System.Data.SqlClient

''' <summary>
''' One row of the PCS [ProductType] table.
''' </summary>
Public Class DbPcsProductType
    Inherits DbRecordBase

    Public Property fldProductTypeID As Integer
    Public Property fldProductTypeDescription As String

    Public Shared Function LoadAllAsync(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of List(Of DbPcsProductType))
        Return LoadListAsync(Of DbPcsProductType)("SELECT * FROM [ProductType]", scConnection, stTransaction)
    End Function

End Class
