Imports System.Data.SqlClient

''' <summary>
''' One row of the SMS [Employee] table.
''' </summary>
Public Class DbSmsEmployee
    Inherits DbRecordBase

    Public Property EmployeeID As Integer
    Public Property EmployeeCode As Integer
    Public Property EmployeeName As String

    Public Shared Function LoadByCodeAsync(intEmployeeCode As Integer, scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of DbSmsEmployee)
        Return LoadOneAsync(Of DbSmsEmployee)("SELECT * FROM [Employee] WHERE [EmployeeCode] = @Code", scConnection, stTransaction, CreateParam("@Code", intEmployeeCode))
    End Function

End Class
