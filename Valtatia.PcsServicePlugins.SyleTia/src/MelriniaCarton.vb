' Holds one carton record with product, timing, weight and order fields, which the shared
' Deserialize fills by passing the whole element to a generic model loader.
Imports System.Xml.Linq

Public Class MelriniaCarton

    Public Property TransactionType As String
    Public Property ProductCode As String
    Public Property TransactionDateAndTime As Date
    ''' <summary>
    ''' Scan, production and slaughter dates, run number and lean percentage are nullable and can be
    ''' Nothing, while transaction date, weights and pieces fall back to their type defaults.
    ''' </summary>
    Public Property ScannedDateAndTime As Date?
    Public Property CartonWeighStationName As String
    Public Property ProductionDate As Date?
    Public Property SlaughterDate As Date?
    Public Property NetWeight As Decimal
    Public Property GrossWeight As Decimal
    Public Property Pieces As Integer
    ''' <summary>
    ''' RunNumber is Integer? here but String in MelriniaIntoBoneCarcass, so values do not compare
    ''' directly.
    ''' </summary>
    Public Property RunNumber As Integer?
    Public Property Barcode As String
    Public Property SerialNumber As String
    Public Property ChemicalLeanPercentage As Decimal?
    Public Property SalesOrderNo As String
    Public Property HoldProduct As String
    Public Property EstablishmentNumber As String
    Public Property OrderNoProduced As String

    Public Shared Function Deserialize(ByVal xeSource As XElement) As MelriniaCarton
        Return ModelHandling.LoadModelGeneric(Of MelriniaCarton)(xeSource)
    End Function

End Class
