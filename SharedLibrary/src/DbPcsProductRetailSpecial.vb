Imports System.Data.SqlClient

''' <summary>
''' One row of the PCS [ProductRetailSpecial] table.
''' </summary>
Public Class DbPcsProductRetailSpecial
    Inherits DbRecordBase

    Public Property fldProductRetailSpecialID As Integer
    Public Property fldProductCode As String
    Public Property fldProductRetailSpecialCompanyID As Long
    Public Property fldProductRetailSpecialPrice As Decimal
    Public Property fldProductRetailSpecialStartDate As Date?
    Public Property fldProductRetailSpecialEndDate As Date?

    ''' <summary>
    ''' Specials in force at dDate (an open start or end date counts as in force), for one product
    ''' and/or one company, or for all of them where the argument is Nothing.
    ''' </summary>
    Public Shared Function LoadAllRelevantAsync(strProductCode As String, lngCompanyID As Long?, dDate As Date, scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of List(Of DbPcsProductRetailSpecial))
        Dim lstParams As New List(Of SqlParameter) From {CreateParam("@Date", dDate)}
        Dim strSql As String = "SELECT * FROM [ProductRetailSpecial] WHERE ([fldProductRetailSpecialStartDate] IS NULL OR [fldProductRetailSpecialStartDate] <= @Date)" &
            " AND ([fldProductRetailSpecialEndDate] IS NULL OR [fldProductRetailSpecialEndDate] >= @Date)" &
            OptionalFilter("[fldProductCode] = @ProductCode", "@ProductCode", strProductCode, lstParams) &
            OptionalFilter("[fldProductRetailSpecialCompanyID] = @CompanyID", "@CompanyID", lngCompanyID, lstParams)
        Return LoadListAsync(Of DbPcsProductRetailSpecial)(strSql, scConnection, stTransaction, lstParams.ToArray())
    End Function

End Class
