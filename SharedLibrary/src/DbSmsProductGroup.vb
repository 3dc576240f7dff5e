Imports System.Data.SqlClient

''' <summary>
''' One row of the SMS [ProductGroup] table.
''' </summary>
Public Class DbSmsProductGroup
    Inherits DbRecordBase

    Public Property ProductGroupID As Integer
    Public Property ProductGroupDescription As String

    Public Shared Function LoadAllAsync(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of List(Of DbSmsProductGroup))
        Return LoadListAsync(Of DbSmsProductGroup)("SELECT * FROM [ProductGroup]", scConnection, stTransaction)
    End Function

End Class
