' Turns sale and carcass XML into object models. MelriniaSale.Deserialize reads a sale's header
' fields and passes each populated pallet element to MelriniaSalePallet.Deserialize, which
' collects carton serials in document order. MelriniaTExportCarcass.Deserialize lets
' ModelHandling.LoadModelGeneric fill the carcass fields, then appends one piece for each nested
' piece element. MelriniaCrossOperator only carries attributes for XmlSerializer and has no
' parsing code of its own.
Imports System.Xml.Serialization
Imports Valtatia.Barcoding
Imports Valtatia.SMSOrders
Imports Newtonsoft.Json

Public Class MelriniaSale

    Public Property SalesOrder As String
    Public Property ContractNo As String
    Public Property Seal As String
    Public Property Container As String
    Public Property PortMark As String
    Public Property TransferLocation As String

    ''' <summary>
    ''' The list is created once and exposed read-only, so callers can add or remove pallets but
    ''' cannot replace the collection; Deserialize fills it through Pallets.
    ''' </summary>
    Private ReadOnly _Pallets As New List(Of MelriniaSalePallet)
    Public ReadOnly Property Pallets As List(Of MelriniaSalePallet)
        Get
            Return _Pallets
        End Get
    End Property

    Public Shared Function Deserialize(xeSource As XElement) As MelriniaSale
        Dim retval As New MelriniaSale

        ' Only direct children are examined, matched on their lower-cased local name, so
        ' "SalesOrder" and "SALESORDER" both set SalesOrder and any namespace is ignored. Unknown
        ' elements are skipped, and a repeated scalar element overwrites the earlier value.
        For Each xeNext In xeSource.Elements
            Select Case xeNext.Name.LocalName.ToLower
                Case "salesorder"
                    retval.SalesOrder = xeNext.Value
                Case "contractno"
                    retval.ContractNo = xeNext.Value
                Case "seal"
                    retval.Seal = xeNext.Value
                Case "container"
                    retval.Container = xeNext.Value
                Case "portmark"
                    retval.PortMark = xeNext.Value
                Case "transferlocation"
                    retval.TransferLocation = xeNext.Value
                ' Names below carton are matched exactly and case-sensitively, so it expects a
                ' "List" child holding "Pallet" elements. A pallet with no child elements, such as
                ' an empty <Pallet/>, is skipped, and each carton element found appends its
                ' pallets, so two carton elements give one combined list.
                Case "carton"
                    For Each xeCheck In xeNext.Element("List").Elements("Pallet")
                        If xeCheck.HasElements Then retval.Pallets.Add(MelriniaSalePallet.Deserialize(xeCheck))
                    Next
            End Select
        Next

        Return retval
    End Function
End Class

Public Class MelriniaSalePallet

    Public Property PalletNumber As String

    Private ReadOnly _CartonSerials As New List(Of String)
    Public ReadOnly Property CartonSerials As List(Of String)
        Get
            Return _CartonSerials
        End Get
    End Property

    Public Shared Function Deserialize(xePallet As XElement) As MelriniaSalePallet
        Dim retval As New MelriniaSalePallet

        ' Expects a PalletNumber child, and Value returns all of that element's text content.
        retval.PalletNumber = xePallet.Element("PalletNumber").Value

        ' Every child of Cartons is taken as a serial whatever its element name, keeping document
        ' order and keeping duplicates.
        For Each xeNext In xePallet.Element("Cartons").Elements
            retval.CartonSerials.Add(xeNext.Value)
        Next

        Return retval
    End Function
End Class

''' <summary>
''' With these attributes, XmlSerializer reads and writes this type under a root element named
''' Carton, and by default each public property maps to a child element of the same name.
''' </summary>
<Serializable>
<XmlRoot("Carton")>
Public Class MelriniaCrossOperator

    Public Property CustomerProductID As Integer
    Public Property ProductID As Integer

    Public Property ProductDescription As String

    Public Property ProductionDate As DateTime
    Public Property KillDate As DateTime

    Public Property LabelWeight As Decimal


    Public Property Barcode As String
End Class

''' <summary>
''' The root element is named TExportCarcass, without the Melrinia prefix.
''' </summary>
<Serializable>
<XmlRoot("TExportCarcass")>
Public Class MelriniaTExportCarcass
    Public Property BodyNum As Integer

    Public Property BodyWeight As Decimal
    Public Property LiveWeight As Decimal?
    Public Property Brand As String
    Public Property Breed As String
    Public Property CarcassTrim As Decimal?
    Public Property Category As String
    Public Property Client As String
    Public Property Dentition As Integer
    Public Property MarblingScore As Integer?

    Public Property FatDepth As Integer


    Public Property RibFat As Integer?
    Public Property MeatColour As String
    Public Property pHlevel As Decimal?
    Public Property EMA As Integer?
    Public Property BIPercantage As Integer?
    Public Property FatColour As Integer
    Public Property Tester As String
    Public Property CarcaseType As String
    Public Property HGP As String
    Public Property MSAProducerID As String
    Public Property DNA As String
    Public Property FatOperator As String
    Public Property Ossification As Integer?
    Public Property USMarbling As Decimal?
    Public Property LoinTemperature As Decimal?
    Public Property Hump As Integer?
    Public Property HangType As String
    Public Property EUStatus As String
    Public Property MSAGrader As String
    Public Property GradeTime As Date?

    Public Property LotReference As String

    Public Property Mob As String

    Public Property Muscle As String
    Public Property NLISProcessDate As Date?
    Public Property NLISRFID As String

    Public Property NLISTag As String

    Public Property NLISProTime As String
    Public Property NLISProResult As String
    Public Property AssessmentDate As Date?
    Public Property AssessmentTime As TimeSpan?
    Public Property NVD As String

    Public Property [Operator] As String
    Public Property ProcessingDate As Date

    Public Property ProcessingNum As Integer?


    Public Property SerialNum As String
    Public Property Sex As String
    Public Property Shift As Integer?
    Public Property Species As String
    Public Property Tag2 As String
    Public Property TagOrTattoo As String
    Public Property UnitID As Integer?

    Public Property Plant As String
    ''' <summary>
    ''' Like Pallets, this list is fixed for the object's lifetime, and Deserialize fills it after
    ''' the scalar fields are loaded.
    ''' </summary>
    Private ReadOnly _Pieces As New List(Of MelriniaTExportCarcassPiece)
    Public ReadOnly Property Pieces As List(Of MelriniaTExportCarcassPiece)
        Get
            Return _Pieces
        End Get
    End Property

    Public Shared Function Deserialize(xeSource As XElement) As MelriniaTExportCarcass
        ' LoadModelGeneric supplies the other properties first. Pieces are then read from the
        ' lower-case "pieces" child, and each TExportCarcassPiece element under it is passed to
        ' MelriniaTExportCarcassPiece.Deserialize in document order.
        Dim retval = ModelHandling.LoadModelGeneric(Of MelriniaTExportCarcass)(xeSource)

        For Each xePiece In xeSource.Element("pieces").Elements("TExportCarcassPiece")
            retval.Pieces.Add(MelriniaTExportCarcassPiece.Deserialize(xePiece))
        Next

        Return retval
    End Function

End Class
