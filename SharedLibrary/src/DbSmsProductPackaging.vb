Imports System.Data.SqlClient

''' <summary>
''' One row of the SMS [ProductPackaging] table.
''' </summary>
Public Class DbSmsProductPackaging
    Inherits DbRecordBase

    Public Property ProductPackagingID As Integer
    Public Property ProductPackagingDescription As String

    Public Shared Function LoadAllAsync(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of List(Of DbSmsProductPackaging))
        Return LoadListAsync(Of DbSmsProductPackaging)("SELECT * FROM [ProductPackaging]", scConnection, stTransaction)
    End Function

End Class
