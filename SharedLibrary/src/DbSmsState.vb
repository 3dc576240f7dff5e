Imports System.Data.SqlClient

''' <summary>
''' One row of the SMS [State] table.
''' </summary>
Public Class DbSmsState
    Inherits DbRecordBase

    Public Property StateID As Integer
    Public Property StateName As String

    Public Shared Function LoadByStateNameAsync(strStateName As String, scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of DbSmsState)
        Return LoadOneAsync(Of DbSmsState)("SELECT * FROM [State] WHERE [StateName] = @Name", scConnection, stTransaction, CreateParam("@Name", strStateName))
    End Function

    Public Shared Function LoadAllAsync(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of List(Of DbSmsState))
        Return LoadListAsync(Of DbSmsState)("SELECT * FROM [State]", scConnection, stTransaction)
    End Function

End Class
