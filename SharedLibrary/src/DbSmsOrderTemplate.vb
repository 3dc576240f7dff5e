Imports System.Data.SqlClient

''' <summary>
''' One row of the SMS [OrderTemplate] table.
''' </summary>
Public Class DbSmsOrderTemplate
    Inherits DbRecordBase

    Public Property OrderTemplateID As Integer
    Public Property CompanyID As Integer?
    Public Property OrderTemplateName As String
    Public Property OrderTemplateActive As Boolean

    Public Shared Function LoadAllActiveAsync(blnActive As Boolean, scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of List(Of DbSmsOrderTemplate))
        Return LoadListAsync(Of DbSmsOrderTemplate)("SELECT * FROM [OrderTemplate] WHERE [OrderTemplateActive] = @Active", scConnection, stTransaction, CreateParam("@Active", blnActive))
    End Function

End Class
