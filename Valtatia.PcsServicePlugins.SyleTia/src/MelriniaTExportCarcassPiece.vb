' Holds one carcass piece record as a set of properties and builds an instance from an XML element
' through a shared generic loader.
Imports System.Xml.Linq
Public Class MelriniaTExportCarcassPiece
    Public Property Bruising As Integer
    ''' <summary>
    ''' Nullable values like this one can be Nothing when unset, whereas Bruising, Condemned and
    ''' DateTime default to zero, False and the minimum date.
    ''' </summary>
    Public Property ColdWeight As Decimal?
    Public Property Condemned As Boolean
    Public Property DateTime As Date
    Public Property Destination As String
    Public Property FatScore As Integer?
    Public Property HotWeight As Decimal?
    Public Property ItemNum As String
    Public Property Processed As Integer?
    Public Property Barcode_TCS46 As String
    Public Property Side As String
    Public Property BoningDate As Date?
    Public Property BoningTime As TimeSpan?
    Public Property BoningLot As String
    Public Property BoningGroup As Integer?
    Public Property BoningRun As String
    Public Property PostTrimWeight As Decimal?
    Public Property PartCond As Integer?
    Public Property PartCondDesc As String
    Public Property RFIDPlant As String

    ''' <summary>
    ''' Passes this type and the element to the shared loader and returns its result unchanged.
    ''' </summary>
    Public Shared Function Deserialize(xeSource As XElement) As MelriniaTExportCarcassPiece
        Return ModelHandling.LoadModelGeneric(Of MelriniaTExportCarcassPiece)(xeSource)
    End Function
End Class
