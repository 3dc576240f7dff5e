Imports System.Data.SqlClient

''' <summary>
''' One row of the SMS [ProductArea] table.
''' </summary>
Public Class DbSmsProductArea
    Inherits DbRecordBase

    Public Property ProductAreaID As Integer
    Public Property ProductAreaDescription As String

    Public Shared Function LoadAllAsync(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of List(Of DbSmsProductArea))
        Return LoadListAsync(Of DbSmsProductArea)("SELECT * FROM [ProductArea]", scConnection, stTransaction)
    End Function

End Class
