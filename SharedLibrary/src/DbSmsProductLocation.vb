Imports System.Data.SqlClient

''' <summary>
''' One row of the SMS [ProductLocation] table.
''' </summary>
Public Class DbSmsProductLocation
    Inherits DbRecordBase

    Public Property ProductLocationID As Integer
    Public Property ProductLocationDescription As String

    Public Shared Function LoadAllAsync(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of List(Of DbSmsProductLocation))
        Return LoadListAsync(Of DbSmsProductLocation)("SELECT * FROM [ProductLocation]", scConnection, stTransaction)
    End Function

End Class
