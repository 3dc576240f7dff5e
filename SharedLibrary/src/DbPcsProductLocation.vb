Imports System.Data.SqlClient

''' <summary>
''' One row of the PCS [ProductLocation] table.
''' </summary>
Public Class DbPcsProductLocation
    Inherits DbRecordBase

    Public Property fldProductLocationID As Long
    Public Property fldProductLocationDescription As String

    Public Shared Function LoadAllAsync(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of List(Of DbPcsProductLocation))
        Return LoadListAsync(Of DbPcsProductLocation)("SELECT * FROM [ProductLocation]", scConnection, stTransaction)
    End Function

End Class
