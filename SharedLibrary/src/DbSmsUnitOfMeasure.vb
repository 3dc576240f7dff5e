Imports System.Data.SqlClient

''' <summary>
''' One row of the SMS [UnitOfMeasure] table.
''' </summary>
Public Class DbSmsUnitOfMeasure
    Inherits DbRecordBase

    Public Property UnitOfMeasureID As Integer
    Public Property UnitOfMeasureCode As String
    Public Property UnitOfMeasureDescription As String
    Public Property UnitOfMeasureWeightBased As Boolean
    Public Property UnitOfMeasureActive As Boolean

    Public Shared Function LoadAllActiveAsync(blnActive As Boolean, scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of List(Of DbSmsUnitOfMeasure))
        Return LoadListAsync(Of DbSmsUnitOfMeasure)("SELECT * FROM [UnitOfMeasure] WHERE [UnitOfMeasureActive] = @Active", scConnection, stTransaction, CreateParam("@Active", blnActive))
    End Function

End Class
