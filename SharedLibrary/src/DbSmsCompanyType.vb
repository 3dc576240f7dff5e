Imports System.Data.SqlClient

''' <summary>
''' One row of the SMS [CompanyType] table.
''' </summary>
Public Class DbSmsCompanyType
    Inherits DbRecordBase

    Public Property CompanyTypeID As Integer
    Public Property CompanyTypeDesc As String

    Public Shared Function LoadByCompanyTypeDescAsync(strCompanyTypeDesc As String, scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of DbSmsCompanyType)
        Return LoadOneAsync(Of DbSmsCompanyType)("SELECT * FROM [CompanyType] WHERE [CompanyTypeDesc] = @Desc", scConnection, stTransaction, CreateParam("@Desc", strCompanyTypeDesc))
    End Function

End Class
