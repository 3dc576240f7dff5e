Imports System.Data.SqlClient

''' <summary>
''' One row of the PCS [ProductAdditional] table: the details a product has beside its [Product] row.
''' </summary>
Public Class DbPcsProductAdditional
    Inherits DbRecordBase

    Public Property ProductAdditionalID As Guid = Guid.NewGuid()
    Public Property ProductCode As String
    Public Property ProductLogDateTime As Date?
    Public Property ProductCreated As Date?

    Public Shared Function LoadAllAsync(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of List(Of DbPcsProductAdditional))
        Return LoadListAsync(Of DbPcsProductAdditional)("SELECT * FROM [ProductAdditional]", scConnection, stTransaction)
    End Function

    Public Shared Async Function SaveAsync(lstRecords As List(Of DbPcsProductAdditional), scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task
        For Each paRecord In lstRecords
            Await paRecord.SaveRecordAsync("ProductAdditional", "ProductAdditionalID", False, scConnection, stTransaction)
        Next
    End Function

End Class
