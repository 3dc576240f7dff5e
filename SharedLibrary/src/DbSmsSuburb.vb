Imports System.Data.SqlClient

''' <summary>
''' One row of the SMS [Suburb] table.
''' </summary>
Public Class DbSmsSuburb
    Inherits DbRecordBase

    Public Property SuburbID As Integer
    Public Property SuburbName As String
    Public Property SuburbPostcode As String

    Public Shared Function LoadBySuburbPostcodeAsync(strSuburbName As String, strSuburbPostcode As String, scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of DbSmsSuburb)
        Return LoadOneAsync(Of DbSmsSuburb)("SELECT * FROM [Suburb] WHERE [SuburbName] = @Name AND [SuburbPostcode] = @Postcode", scConnection, stTransaction, CreateParam("@Name", strSuburbName), CreateParam("@Postcode", strSuburbPostcode))
    End Function

    Public Shared Function LoadAllAsync(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of List(Of DbSmsSuburb))
        Return LoadListAsync(Of DbSmsSuburb)("SELECT * FROM [Suburb]", scConnection, stTransaction)
    End Function

End Class
