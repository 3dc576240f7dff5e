Imports System.Data.SqlClient

''' <summary>
''' One row of the SMS [SpecialCompany] table.
''' </summary>
Public Class DbSmsSpecialCompany
    Inherits DbRecordBase

    Public Property SpecialCompanyID As Integer
    Public Property SpecialID As Integer
    Public Property CompanyID As Integer

    Public Shared Function LoadAllAsync(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of List(Of DbSmsSpecialCompany))
        Return LoadListAsync(Of DbSmsSpecialCompany)("SELECT * FROM [SpecialCompany]", scConnection, stTransaction)
    End Function

End Class
