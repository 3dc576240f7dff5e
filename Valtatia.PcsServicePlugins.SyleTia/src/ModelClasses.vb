''' <summary>
''' WmpCarton is a flat record of one carton's identity, weights, dates, order, label and status
''' fields. WmpCarton.Deserialize hands its XML element to the shared ModelHandling.LoadModelGeneric
''' helper to fill an instance. MelriniaCartons and WmpCartons each wrap a list and build it by
''' passing every direct "Carton" child element to the matching carton type's Deserialize, in
''' document order.
''' </summary>
Public Class WmpCarton
    Public Property Plant As String
    Public Property UnitId As String
    Public Property ProductionDate As Date
    Public Property Number As Integer?
    Public Property ProductId As String
    Public Property ProcessTimestamp As Date?
    ''' <summary>
    ''' NetWeight and GrossWeight are non-nullable, so a carton whose weights are never assigned
    ''' reports 0 rather than Nothing, unlike the nullable ScaleWeight and actual-weight fields.
    ''' </summary>
    Public Property NetWeight As Decimal
    Public Property ScaleWeight As Decimal?
    Public Property GrossWeight As Decimal
    Public Property OrderNumber As String
    Public Property Pieces As Integer?
    Public Property BoxType As String
    Public Property AuxField As String
    Public Property Shift As Integer?
    Public Property CutSpec As String
    Public Property AGM As String
    Public Property Category As String
    Public Property Eligibility As String
    Public Property SlaughterPlant As String
    Public Property BatchNum As Integer?
    Public Property Location As String
    Public Property AIStamp1 As String
    Public Property AIStamp2 As String
    ''' <summary>
    ''' The brackets are required because Operator is a reserved word in Visual Basic.
    ''' </summary>
    Public Property [Operator] As String
    Public Property LabelUnit As String
    Public Property ContractNumber As String
    Public Property SlaughterDate As Date?
    Public Property MaxSlaughterDate As Date?
    Public Property FreezeDate As Date?
    Public Property ShippingDate As Date?
    ''' <summary>
    ''' Hold is a plain Boolean that defaults to False, whereas flags such as Halal and Validated
    ''' are nullable and can also be Nothing.
    ''' </summary>
    Public Property Hold As Boolean
    Public Property CustomerName As String
    Public Property Address As String
    Public Property Run As String
    Public Property OrderPrice As Decimal?
    Public Property OrderID As Integer?
    Public Property PackoffBarcode As String
    Public Property ChemicalLean As Decimal?
    Public Property OrderBatch As Integer?
    Public Property ActualNetWgt As Decimal?
    Public Property ActualGrossWgt As Decimal?
    Public Property Barcode As String
    Public Property ProcessingDate As Date?
    Public Property DeletedBy As String
    Public Property DeleteReason As String
    Public Property PalletId As String
    Public Property Halal As Boolean?
    Public Property SupplierBatchCode As String
    Public Property CarcassEquivalent As Decimal?
    Public Property CreationSource As String
    Public Property Packs As Integer?
    Public Property Time As Date?
    Public Property ChangedTimeStamp As Date?
    Public Property Barcode1 As String
    Public Property Barcode2 As String
    Public Property Barcode3 As String
    Public Property Barcode4 As String
    Public Property Barcode5 As String
    Public Property AIStamp3 As String
    Public Property AIStamp4 As String
    Public Property OldestProductDate As Date?
    Public Property Destination As String
    Public Property SecondaryCartonNumber As String
    Public Property OrderName As String
    Public Property HoldReason As String
    Public Property SecondLabelNotValidated As Boolean?
    Public Property InstanceId As Guid?
    Public Property UtcProcessTimestamp As Date?
    Public Property ManualTare As Decimal?
    Public Property ForeignObject As Boolean?
    Public Property Validated As Boolean?
    Public Property HasBeenResumed As Boolean?
    Public Property OldestTimestamp As Date?
    Public Property Hemoglobin As Decimal?
    Public Property Endotoxin As Decimal?
    Public Property Id As Guid?
    Public Property CustomId As String

    ''' <summary>
    ''' The type argument tells the generic loader which class to create and populate from xeSource.
    ''' </summary>
    Public Shared Function Deserialize(ByVal xeSource As XElement) As WmpCarton
        Return ModelHandling.LoadModelGeneric(Of WmpCarton)(xeSource)
    End Function


End Class

Public Class MelriniaCartons
    ''' <summary>
    ''' The list is created with the object, so Cartons is never Nothing even when no cartons were
    ''' read.
    ''' </summary>
    Private _Cartons As New List(Of MelriniaCarton)

    ''' <summary>
    ''' ReadOnly only stops the list from being replaced; callers receive this same instance and can
    ''' still add or remove cartons.
    ''' </summary>
    Public ReadOnly Property Cartons As List(Of MelriniaCarton)
        Get
            Return _Cartons
        End Get
    End Property

    ''' <summary>
    ''' Only direct children named exactly "Carton" with no XML namespace are read; deeper or
    ''' differently named elements are skipped, and a source without such children yields an empty
    ''' list.
    ''' </summary>
    Public Shared Function Deserialize(ByVal xeSource As XElement) As MelriniaCartons
        Dim sc As New MelriniaCartons
        For Each xeCarton As XElement In xeSource.Elements("Carton")
            sc.Cartons.Add(MelriniaCarton.Deserialize(xeCarton))
        Next
        Return sc
    End Function

End Class


Public Class WmpCartons
    Private _Cartons As New List(Of WmpCarton)

    Public ReadOnly Property Cartons As List(Of WmpCarton)
        Get
            Return _Cartons
        End Get
    End Property

    ''' <summary>
    ''' Works like MelriniaCartons.Deserialize, but each child element becomes a WmpCarton.
    ''' </summary>
    Public Shared Function Deserialize(ByVal xeSource As XElement) As WmpCartons
        Dim sc As New WmpCartons
        For Each xeCarton As XElement In xeSource.Elements("Carton")
            sc.Cartons.Add(WmpCarton.Deserialize(xeCarton))
        Next
        Return sc
    End Function

End Class
