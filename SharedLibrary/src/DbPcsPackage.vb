Imports System.Data.SqlClient

''' <summary>
''' One row of the PCS [Package] table.
''' </summary>
Public Class DbPcsPackage
    Inherits DbRecordBase

    Public Property fldPackageCode As String
    Public Property fldPackageDescription As String

    Public Shared Function LoadAllAsync(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of List(Of DbPcsPackage))
        Return LoadListAsync(Of DbPcsPackage)("SELECT * FROM [Package]", scConnection, stTransaction)
    End Function

End Class
