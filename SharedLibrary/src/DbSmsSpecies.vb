Imports System.Data.SqlClient

''' <summary>
''' One row of the SMS [Species] table.
''' </summary>
Public Class DbSmsSpecies
    Inherits DbRecordBase

    Public Property SpecieCode As Short
    Public Property SpecieDescription As String

    Public Shared Function LoadAllAsync(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of List(Of DbSmsSpecies))
        Return LoadListAsync(Of DbSmsSpecies)("SELECT * FROM [Species]", scConnection, stTransaction)
    End Function

End Class
