Imports System.Data.SqlClient

''' <summary>
''' One row of the SMS [OrderTemplateDetail] table.
''' </summary>
Public Class DbSmsOrderTemplateDetail
    Inherits DbRecordBase

    Public Property OrderTemplateDetailID As Integer
    Public Property OrderTemplateID As Integer
    Public Property ProductID As Integer
    Public Property OrderTemplateDetailPrice As Decimal?

    Public Shared Function LoadAllAsync(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of List(Of DbSmsOrderTemplateDetail))
        Return LoadListAsync(Of DbSmsOrderTemplateDetail)("SELECT * FROM [OrderTemplateDetail]", scConnection, stTransaction)
    End Function

End Class
