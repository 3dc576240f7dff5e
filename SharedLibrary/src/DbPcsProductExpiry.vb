Imports System.Data.SqlClient

''' <summary>
''' One row of the PCS [ProductExpiry] table: a product's best-before offset by fresh flag and package.
''' </summary>
Public Class DbPcsProductExpiry
    Inherits DbRecordBase

    Public Property fldProductCode As String
    Public Property fldProductFresh As Boolean
    Public Property fldPackageCode As String
    Public Property fldProductBestBeforeOffset As Integer?

    Public Shared Function LoadAllAsync(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of List(Of DbPcsProductExpiry))
        Return LoadListAsync(Of DbPcsProductExpiry)("SELECT * FROM [ProductExpiry]", scConnection, stTransaction)
    End Function

    ''' <summary>Inserts each new expiry row; rows already there are left as they are.</summary>
    Public Shared Async Function SaveAsync(lstExpiries As List(Of DbPcsProductExpiry), scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task
        For Each peExpiry In lstExpiries.Where(Function(x) x.IsNew)
            Await peExpiry.SaveRecordAsync("ProductExpiry", "fldProductCode", False, scConnection, stTransaction)
        Next
    End Function

End Class
