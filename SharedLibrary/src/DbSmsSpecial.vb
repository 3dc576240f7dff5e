Imports System.Data.SqlClient

''' <summary>
''' One row of the SMS [Special] table.
''' </summary>
Public Class DbSmsSpecial
    Inherits DbRecordBase

    Public Property SpecialID As Integer
    Public Property SpecialDescription As String
    Public Property SpecialAllLevels As Boolean
    Public Property SpecialActive As Boolean
    Public Property SpecialStartDate As Date?
    Public Property SpecialEndDate As Date?

    ''' <summary>
    ''' Specials with the given active flag whose dates hold dDate (an open start or end date counts).
    ''' </summary>
    Public Shared Function LoadAllActiveByDateAsync(blnActive As Boolean, dDate As Date, scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of List(Of DbSmsSpecial))
        Return LoadListAsync(Of DbSmsSpecial)("SELECT * FROM [Special] WHERE [SpecialActive] = @Active AND ([SpecialStartDate] IS NULL OR [SpecialStartDate] <= @Date) AND ([SpecialEndDate] IS NULL OR [SpecialEndDate] >= @Date)",
                                    scConnection, stTransaction, CreateParam("@Active", blnActive), CreateParam("@Date", dDate))
    End Function

End Class
