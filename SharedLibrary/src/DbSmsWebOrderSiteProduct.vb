Imports System.Data.SqlClient

''' <summary>
''' One row of the SMS [WebOrderSiteProducts] table.
''' </summary>
Public Class DbSmsWebOrderSiteProduct
    Inherits DbRecordBase

    Public Property WebOrderSiteProductID As Guid
    Public Property WebOrderSiteID As Guid
    Public Property ProductID As Integer

    Public Shared Function LoadByWebOrderSiteIDAsync(gWebOrderSiteID As Guid, scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of List(Of DbSmsWebOrderSiteProduct))
        Return LoadListAsync(Of DbSmsWebOrderSiteProduct)("SELECT * FROM [WebOrderSiteProducts] WHERE [WebOrderSiteID] = @SiteID", scConnection, stTransaction, CreateParam("@SiteID", gWebOrderSiteID))
    End Function

End Class
