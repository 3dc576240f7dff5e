' Holds a read-only record of a company, product, unit of measure and last date; each value is set
' once in the constructor and cannot change afterwards.
Imports PlantControlSystem.Service.DataContracts

Public Class RecentProduct

    Public ReadOnly Property CompanyID As Integer
    Public ReadOnly Property ProductID As Integer
    Public ReadOnly Property UnitOfMeasure As String
    Public ReadOnly Property LastDate() As Date

    Public Sub New(intCompanyID As Integer, intProductID As Integer, strUnitOfMeasure As String, dLastDate As Date)
        _CompanyID = intCompanyID
        _ProductID = intProductID
        _UnitOfMeasure = strUnitOfMeasure
        _LastDate = dLastDate
    End Sub

End Class
