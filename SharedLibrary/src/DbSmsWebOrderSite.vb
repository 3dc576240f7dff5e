Imports System.Data.SqlClient

''' <summary>
''' One row of the SMS [WebOrderSites] table.
''' </summary>
Public Class DbSmsWebOrderSite
    Inherits DbRecordBase

    Public Property WebOrderSiteID As Guid
    Public Property WebOrderSiteName As String
    Public Property WebOrderSiteType As String

    Public Shared Function LoadByNameTypeAsync(strName As String, strType As String, scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of DbSmsWebOrderSite)
        Return LoadOneAsync(Of DbSmsWebOrderSite)("SELECT * FROM [WebOrderSites] WHERE [WebOrderSiteName] = @Name AND [WebOrderSiteType] = @Type", scConnection, stTransaction, CreateParam("@Name", strName), CreateParam("@Type", strType))
    End Function

End Class
