' Defines the XmlSerializer shape of an into-bone export: a "rootnode" document whose repeated
' Carcass children each map to a flat record of process, barcode and scan fields.
Imports System.Xml.Serialization

<XmlRoot("rootnode")>
Public Class MelriniaIntoBone
    Private _Carcasses As New List(Of MelriniaIntoBoneCarcass)

    ''' <summary>
    ''' With XmlElement on a list, each item appears as a sibling Carcass element with no wrapper;
    ''' the getter-only list is filled in place, so it is never Nothing.
    ''' </summary>
    <XmlElement("Carcass")>
    Public ReadOnly Property Carcasses As List(Of MelriniaIntoBoneCarcass)
        Get
            Return _Carcasses
        End Get
    End Property
End Class

''' <summary>
''' This root name applies only when a carcass is serialized on its own; inside MelriniaIntoBone the
''' element name comes from the Carcasses property.
''' </summary>
<XmlRoot("Carcass")>
Public Class MelriniaIntoBoneCarcass
    Public Property ProcessDate As Date
    Public Property ProcessTime As Date
    Public Property ConsecutiveNumber As Long
    Public Property Weight As Decimal
    Public Property ScaleWeight As Decimal
    Public Property CutSpec As String
    ''' <summary>
    ''' The element is the camel-case "productId", unlike the other fields, which use their property
    ''' names unchanged.
    ''' </summary>
    <XmlElement("productId")>
    Public Property ProductID As String
    Public Property BatchNumber As String
    Public Property Room As String
    Public Property Line As String
    Public Property Shift As String
    Public Property ECert As String
    Public Property ECertPlant As String
    Public Property CarcassState As String
    Public Property Client As String
    Public Property CarcassCount As Integer
    Public Property BarcodePlant As String
    Public Property BarcodeDate As Date
    Public Property BarcodeNumber As String
    Public Property BarcodeUnit As String
    Public Property BarcodeSideNum As Integer
    Public Property BarcodeWeight As Decimal
    Public Property BarcodeText As String
    Public Property ScanDate As Date
    Public Property RunNumber As String

End Class
