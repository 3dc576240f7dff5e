Imports System.Data.SqlClient

''' <summary>
''' One row of the SMS [Country] table.
''' </summary>
Public Class DbSmsCountry
    Inherits DbRecordBase

    Public Property CountryID As Integer
    Public Property CountryName As String

    Public Shared Function LoadByNameAsync(strCountryName As String, scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of DbSmsCountry)
        Return LoadOneAsync(Of DbSmsCountry)("SELECT * FROM [Country] WHERE [CountryName] = @Name", scConnection, stTransaction, CreateParam("@Name", strCountryName))
    End Function

End Class
