Imports System.Data.SqlClient

''' <summary>
''' One row of the PCS [ProductBarcode] table: an additional barcode of a product.
''' </summary>
Public Class DbPcsProductBarcode
    Inherits DbRecordBase

    Public Property fldProductCode As String
    Public Property fldProductAltBarcodes As Long

    Public Shared Function LoadAllAsync(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of List(Of DbPcsProductBarcode))
        Return LoadListAsync(Of DbPcsProductBarcode)("SELECT * FROM [ProductBarcode]", scConnection, stTransaction)
    End Function

End Class
