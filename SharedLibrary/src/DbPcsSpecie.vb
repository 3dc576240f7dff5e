Imports System.Data.SqlClient

''' <summary>
''' One row of the PCS [Specie] table.
''' </summary>
Public Class DbPcsSpecie
    Inherits DbRecordBase

    Public Property fldSpecieCode As Short
    Public Property fldSpecieDescription As String

    Public Shared Function LoadAllAsync(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of List(Of DbPcsSpecie))
        Return LoadListAsync(Of DbPcsSpecie)("SELECT * FROM [Specie]", scConnection, stTransaction)
    End Function

End Class
