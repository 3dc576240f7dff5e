Imports System.Data.SqlClient

''' <summary>
''' One row of the PCS [PalletLocation] table.
''' </summary>
Public Class DbPcsPalletLocation
    Inherits DbRecordBase

    Public Property fldPalletLocationID As Long
    Public Property fldPalletLocationDescription As String
    Public Property fldPalletLocationActive As Boolean

    Public Shared Function LoadByDescriptionActiveAsync(strDescription As String, scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of DbPcsPalletLocation)
        Return LoadOneAsync(Of DbPcsPalletLocation)("SELECT * FROM [PalletLocation] WHERE [fldPalletLocationDescription] = @Description AND [fldPalletLocationActive] = 1", scConnection, stTransaction, CreateParam("@Description", strDescription))
    End Function

End Class
