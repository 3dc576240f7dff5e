' Holds one row of product-additional data as an object whose changes can be tracked and bound to
' through INotifyPropertyChanged. Each public property wraps a private backing field. A setter
' compares the incoming value with the stored one, and only when they differ does it store the
' value, mark the object dirty and raise PropertyChanged with the property's name. The shared
' arrays describe the 34 columns in one fixed order: bracket-escaped names alongside per-column
' lengths and precisions, with named constants repeating the non-empty entries. The constructor
' gives each instance a fresh GUID key and flags it as new, leaving the dirty flag off.
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports Valtatia
Imports Valtatia.Data

Partial Public Class DbPcsProductAdditional
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Raised by the property setters through RaisePropertyChanged, carrying the property's name as
    ''' a literal string; renaming a property without updating that string leaves listeners watching
    ''' the old name.
    ''' </summary>
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Public Const SQLTIMEOUT As Integer = 30000
    ''' <summary>
    ''' Protected string constant that matches none of the names in EscapedSelectFields, so it
    ''' cannot collide with a column of this set.
    ''' </summary>
    Protected Const BULK_MERGE_MODIFIED_FLAG_FIELD As String = "__MODIFIED__"

    ''' <summary>
    ''' Column names in bracket-escaped T-SQL form, usable directly in SQL text even where a name
    ''' clashes with a keyword. Order is the contract: index i here lines up with index i in
    ''' FieldLengths and FieldPrecisions, all three holding 34 entries, so adding or removing a
    ''' column means editing all three arrays at the same position.
    ''' </summary>
    Public Shared ReadOnly EscapedSelectFields As String() =
    {
        "[ProductAdditionalID]",
        "[ProductLogDateTime]",
        "[ProductCode]",
        "[FreightCost]",
        "[ProductCoOLPercentage]",
        "[ProductCoOLDescription]",
        "[ProductCoOLLogo]",
        "[ProductAdditionalLabelName1]",
        "[ProductAdditionalLabelName2]",
        "[ProductCreated]",
        "[VehicleID]",
        "[ProductWastePercentage]",
        "[ProductPurchaseWB]",
        "[ProductEnableSelection]",
        "[ProductOrderType]",
        "[ProductTraceble]",
        "[ProductPurchaseGLCode]",
        "[ProductPackagingPod]",
        "[ProductPackagingTray]",
        "[ProductPackagingFilm]",
        "[ProductBinNo]",
        "[ProductCostPrice]",
        "[ProductPOZeroValue]",
        "[ProductDefaultLocationID]",
        "[ProductOnCost]",
        "[ProductPackPerBag]",
        "[ProductAtriaSync]",
        "[ProductPrintLabel]",
        "[ProductBagSize]",
        "[ProductAveWeight]",
        "[ProductOrganic]",
        "[ProductPriority]",
        "[ProductStarRating]",
        "[ProductIsContainer]"
        }

    ''' <summary>
    ''' Length per column, in the same order as EscapedSelectFields; Nothing marks a column with no
    ''' length recorded. Every String and Decimal? property has an entry and every other type (Guid,
    ''' Date?, Boolean?, Integer?, Long?) has Nothing. For example index 3 is [FreightCost] with 18,
    ''' and index 5 is [ProductCoOLDescription] with 500.
    ''' </summary>
    Public Shared ReadOnly FieldLengths As Integer?() =
    {
        Nothing,
        Nothing,
        50,
        18,
        Nothing,
        500,
        Nothing,
        50,
        50,
        Nothing,
        18,
        18,
        Nothing,
        Nothing,
        50,
        Nothing,
        50,
        Nothing,
        Nothing,
        Nothing,
        100,
        18,
        Nothing,
        Nothing,
        18,
        18,
        Nothing,
        Nothing,
        50,
        18,
        Nothing,
        Nothing,
        18,
        Nothing
    }

    ''' <summary>
    ''' Precision per column, again index-aligned with EscapedSelectFields; only the eight Decimal?
    ''' columns carry a value. Tracing index 3, [FreightCost] pairs length 18 with precision 4,
    ''' while index 10, [VehicleID], pairs length 18 with precision 0 even though its property is
    ''' also Decimal?.
    ''' </summary>
    Public Shared ReadOnly FieldPrecisions As Integer?() =
    {
        Nothing,
        Nothing,
        Nothing,
        4,
        Nothing,
        Nothing,
        Nothing,
        Nothing,
        Nothing,
        Nothing,
        0,
        4,
        Nothing,
        Nothing,
        Nothing,
        Nothing,
        Nothing,
        Nothing,
        Nothing,
        Nothing,
        Nothing,
        4,
        Nothing,
        Nothing,
        4,
        4,
        Nothing,
        Nothing,
        Nothing,
        4,
        Nothing,
        Nothing,
        4,
        Nothing
    }

''' <summary>
''' Named copies of the non-Nothing array entries, readable without knowing an index. Nothing in
''' this code ties them to the arrays, so a changed column size has to be edited in both places;
''' FieldLength_FreightCost, for instance, must stay equal to FieldLengths(3) and
''' FieldPrecision_FreightCost to FieldPrecisions(3).
''' </summary>
Public Shared ReadOnly FieldLength_ProductCode As Integer = 50
Public Shared ReadOnly FieldLength_FreightCost As Integer = 18
Public Shared ReadOnly FieldPrecision_FreightCost As Integer = 4
Public Shared ReadOnly FieldLength_ProductCoOLDescription As Integer = 500
Public Shared ReadOnly FieldLength_ProductAdditionalLabelName1 As Integer = 50
Public Shared ReadOnly FieldLength_ProductAdditionalLabelName2 As Integer = 50
Public Shared ReadOnly FieldLength_VehicleID As Integer = 18
Public Shared ReadOnly FieldPrecision_VehicleID As Integer = 0
Public Shared ReadOnly FieldLength_ProductWastePercentage As Integer = 18
Public Shared ReadOnly FieldPrecision_ProductWastePercentage As Integer = 4
Public Shared ReadOnly FieldLength_ProductOrderType As Integer = 50
Public Shared ReadOnly FieldLength_ProductPurchaseGLCode As Integer = 50
Public Shared ReadOnly FieldLength_ProductBinNo As Integer = 100
Public Shared ReadOnly FieldLength_ProductCostPrice As Integer = 18
Public Shared ReadOnly FieldPrecision_ProductCostPrice As Integer = 4
Public Shared ReadOnly FieldLength_ProductOnCost As Integer = 18
Public Shared ReadOnly FieldPrecision_ProductOnCost As Integer = 4
Public Shared ReadOnly FieldLength_ProductPackPerBag As Integer = 18
Public Shared ReadOnly FieldPrecision_ProductPackPerBag As Integer = 4
Public Shared ReadOnly FieldLength_ProductBagSize As Integer = 50
Public Shared ReadOnly FieldLength_ProductAveWeight As Integer = 18
Public Shared ReadOnly FieldPrecision_ProductAveWeight As Integer = 4
Public Shared ReadOnly FieldLength_ProductStarRating As Integer = 18
Public Shared ReadOnly FieldPrecision_ProductStarRating As Integer = 4

''' <summary>
''' Set True by the constructor; no property setter reads or changes it, so assigning values never
''' clears it.
''' </summary>
Private m_blnIsNew As Boolean
''' <summary>
''' Record key. Unlike every other property, its setter raises PropertyChanged without setting
''' m_blnIsDirty, so replacing only the key leaves the object reporting no change.
''' </summary>
Public Property ProductAdditionalID() As Guid
        Get
            Return m_gProductAdditionalID
        End Get
        Set
            ' Equals here is the shared Object.Equals, so two Nothing values count as equal and
            ' assigning the current value is a no-op: no event, no dirty flag. Every setter below
            ' uses the same test.
            If Equals(m_gProductAdditionalID, Value) = False Then
                m_gProductAdditionalID = Value
                RaisePropertyChanged("ProductAdditionalID")
            End If
        End Set
    End Property

    Public Property ProductLogDateTime() As Date?
        Get
            Return m_dProductLogDateTime
        End Get
        Set
            ' A nullable value that is Nothing boxes to a null reference, so Nothing compared with
            ' Nothing is equal, while Nothing compared with any date differs and is recorded as a
            ' change.
            If Equals(m_dProductLogDateTime, Value) = False Then
                m_dProductLogDateTime = Value
                m_blnIsDirty = True
                RaisePropertyChanged("ProductLogDateTime")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Set True by every setter except ProductAdditionalID, and only when the new value differs
    ''' from the stored one. Nothing here resets it to False, and the constructor leaves it at its
    ''' default of False.
    ''' </summary>
    Private m_blnIsDirty As Boolean

    ''' <summary>
    ''' The setter makes no check against FieldLength_ProductCode (50); a string of any length is
    ''' stored and reported as a change the same way.
    ''' </summary>
    Public Property ProductCode() As String
        Get
            Return m_strProductCode
        End Get
        Set
            ' String comparison through Object.Equals is ordinal and case-sensitive, so changing
            ' "abc" to "ABC" marks the object dirty, and Nothing and an empty string count as
            ' different values.
            If Equals(m_strProductCode, Value) = False Then
                m_strProductCode = Value
                m_blnIsDirty = True
                RaisePropertyChanged("ProductCode")
            End If
        End Set
    End Property

    Public Property FreightCost() As Decimal?
        Get
            Return m_decFreightCost
        End Get
        Set
            ' Decimal equality ignores scale, so replacing 1.5 with 1.50 is treated as no change:
            ' the stored value keeps its old scale and no event fires.
            If Equals(m_decFreightCost, Value) = False Then
                m_decFreightCost = Value
                m_blnIsDirty = True
                RaisePropertyChanged("FreightCost")
            End If
        End Set
    End Property

    Public Property ProductCoOLPercentage() As Integer?
        Get
            Return m_intProductCoOLPercentage
        End Get
        Set
            If Equals(m_intProductCoOLPercentage, Value) = False Then
                m_intProductCoOLPercentage = Value
                m_blnIsDirty = True
                RaisePropertyChanged("ProductCoOLPercentage")
            End If
        End Set
    End Property

    Public Property ProductCoOLDescription() As String
        Get
            Return m_strProductCoOLDescription
        End Get
        Set
            If Equals(m_strProductCoOLDescription, Value) = False Then
                m_strProductCoOLDescription = Value
                m_blnIsDirty = True
                RaisePropertyChanged("ProductCoOLDescription")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Boolean? has three states, True, False and Nothing; moving between Nothing and False fails
    ''' the Equals test and so counts as a change.
    ''' </summary>
    Public Property ProductCoOLLogo() As Boolean?
        Get
            Return m_blnProductCoOLLogo
        End Get
        Set
            If Equals(m_blnProductCoOLLogo, Value) = False Then
                m_blnProductCoOLLogo = Value
                m_blnIsDirty = True
                RaisePropertyChanged("ProductCoOLLogo")
            End If
        End Set
    End Property

    Public Property ProductAdditionalLabelName1() As String
        Get
            Return m_strProductAdditionalLabelName1
        End Get
        Set
            If Equals(m_strProductAdditionalLabelName1, Value) = False Then
                m_strProductAdditionalLabelName1 = Value
                m_blnIsDirty = True
                RaisePropertyChanged("ProductAdditionalLabelName1")
            End If
        End Set
    End Property

    Public Property ProductAdditionalLabelName2() As String
        Get
            Return m_strProductAdditionalLabelName2
        End Get
        Set
            If Equals(m_strProductAdditionalLabelName2, Value) = False Then
                m_strProductAdditionalLabelName2 = Value
                m_blnIsDirty = True
                RaisePropertyChanged("ProductAdditionalLabelName2")
            End If
        End Set
    End Property

    Public Property ProductCreated() As Date?
        Get
            Return m_dProductCreated
        End Get
        Set
            If Equals(m_dProductCreated, Value) = False Then
                m_dProductCreated = Value
                m_blnIsDirty = True
                RaisePropertyChanged("ProductCreated")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Held as Decimal? although its precision entry is 0; the setter itself stores fractional
    ''' values as given, without rounding.
    ''' </summary>
    Public Property VehicleID() As Decimal?
        Get
            Return m_decVehicleID
        End Get
        Set
            If Equals(m_decVehicleID, Value) = False Then
                m_decVehicleID = Value
                m_blnIsDirty = True
                RaisePropertyChanged("VehicleID")
            End If
        End Set
    End Property

    Public Property ProductWastePercentage() As Decimal?
        Get
            Return m_decProductWastePercentage
        End Get
        Set
            If Equals(m_decProductWastePercentage, Value) = False Then
                m_decProductWastePercentage = Value
                m_blnIsDirty = True
                RaisePropertyChanged("ProductWastePercentage")
            End If
        End Set
    End Property

    Public Property ProductPurchaseWB() As Boolean?
        Get
            Return m_blnProductPurchaseWB
        End Get
        Set
            If Equals(m_blnProductPurchaseWB, Value) = False Then
                m_blnProductPurchaseWB = Value
                m_blnIsDirty = True
                RaisePropertyChanged("ProductPurchaseWB")
            End If
        End Set
    End Property

    Public Property ProductEnableSelection() As Boolean?
        Get
            Return m_blnProductEnableSelection
        End Get
        Set
            If Equals(m_blnProductEnableSelection, Value) = False Then
                m_blnProductEnableSelection = Value
                m_blnIsDirty = True
                RaisePropertyChanged("ProductEnableSelection")
            End If
        End Set
    End Property

    Public Property ProductOrderType() As String
        Get
            Return m_strProductOrderType
        End Get
        Set
            If Equals(m_strProductOrderType, Value) = False Then
                m_strProductOrderType = Value
                m_blnIsDirty = True
                RaisePropertyChanged("ProductOrderType")
            End If
        End Set
    End Property

    Public Property ProductTraceble() As Boolean?
        Get
            Return m_blnProductTraceble
        End Get
        Set
            If Equals(m_blnProductTraceble, Value) = False Then
                m_blnProductTraceble = Value
                m_blnIsDirty = True
                RaisePropertyChanged("ProductTraceble")
            End If
        End Set
    End Property

    Public Property ProductPurchaseGLCode() As String
        Get
            Return m_strProductPurchaseGLCode
        End Get
        Set
            If Equals(m_strProductPurchaseGLCode, Value) = False Then
                m_strProductPurchaseGLCode = Value
                m_blnIsDirty = True
                RaisePropertyChanged("ProductPurchaseGLCode")
            End If
        End Set
    End Property

    Public Property ProductPackagingPod() As Boolean?
        Get
            Return m_blnProductPackagingPod
        End Get
        Set
            If Equals(m_blnProductPackagingPod, Value) = False Then
                m_blnProductPackagingPod = Value
                m_blnIsDirty = True
                RaisePropertyChanged("ProductPackagingPod")
            End If
        End Set
    End Property

    Public Property ProductPackagingTray() As Boolean?
        Get
            Return m_blnProductPackagingTray
        End Get
        Set
            If Equals(m_blnProductPackagingTray, Value) = False Then
                m_blnProductPackagingTray = Value
                m_blnIsDirty = True
                RaisePropertyChanged("ProductPackagingTray")
            End If
        End Set
    End Property

    Public Property ProductPackagingFilm() As Boolean?
        Get
            Return m_blnProductPackagingFilm
        End Get
        Set
            If Equals(m_blnProductPackagingFilm, Value) = False Then
                m_blnProductPackagingFilm = Value
                m_blnIsDirty = True
                RaisePropertyChanged("ProductPackagingFilm")
            End If
        End Set
    End Property

    Public Property ProductBinNo() As String
        Get
            Return m_strProductBinNo
        End Get
        Set
            If Equals(m_strProductBinNo, Value) = False Then
                m_strProductBinNo = Value
                m_blnIsDirty = True
                RaisePropertyChanged("ProductBinNo")
            End If
        End Set
    End Property

    Public Property ProductCostPrice() As Decimal?
        Get
            Return m_decProductCostPrice
        End Get
        Set
            If Equals(m_decProductCostPrice, Value) = False Then
                m_decProductCostPrice = Value
                m_blnIsDirty = True
                RaisePropertyChanged("ProductCostPrice")
            End If
        End Set
    End Property

    Public Property ProductPOZeroValue() As Boolean?
        Get
            Return m_blnProductPOZeroValue
        End Get
        Set
            If Equals(m_blnProductPOZeroValue, Value) = False Then
                m_blnProductPOZeroValue = Value
                m_blnIsDirty = True
                RaisePropertyChanged("ProductPOZeroValue")
            End If
        End Set
    End Property

    ''' <summary>
    ''' The only Long? property; like the Integer?, Date? and Boolean? ones, it has Nothing in both
    ''' the length and precision arrays.
    ''' </summary>
    Public Property ProductDefaultLocationID() As Long?
        Get
            Return m_lngProductDefaultLocationID
        End Get
        Set
            If Equals(m_lngProductDefaultLocationID, Value) = False Then
                m_lngProductDefaultLocationID = Value
                m_blnIsDirty = True
                RaisePropertyChanged("ProductDefaultLocationID")
            End If
        End Set
    End Property

    Public Property ProductOnCost() As Decimal?
        Get
            Return m_decProductOnCost
        End Get
        Set
            If Equals(m_decProductOnCost, Value) = False Then
                m_decProductOnCost = Value
                m_blnIsDirty = True
                RaisePropertyChanged("ProductOnCost")
            End If
        End Set
    End Property

    Public Property ProductPackPerBag() As Decimal?
        Get
            Return m_decProductPackPerBag
        End Get
        Set
            If Equals(m_decProductPackPerBag, Value) = False Then
                m_decProductPackPerBag = Value
                m_blnIsDirty = True
                RaisePropertyChanged("ProductPackPerBag")
            End If
        End Set
    End Property

    Public Property ProductAtriaSync() As Boolean?
        Get
            Return m_blnProductAtriaSync
        End Get
        Set
            If Equals(m_blnProductAtriaSync, Value) = False Then
                m_blnProductAtriaSync = Value
                m_blnIsDirty = True
                RaisePropertyChanged("ProductAtriaSync")
            End If
        End Set
    End Property

    Public Property ProductPrintLabel() As Boolean?
        Get
            Return m_blnProductPrintLabel
        End Get
        Set
            If Equals(m_blnProductPrintLabel, Value) = False Then
                m_blnProductPrintLabel = Value
                m_blnIsDirty = True
                RaisePropertyChanged("ProductPrintLabel")
            End If
        End Set
    End Property

    Public Property ProductBagSize() As String
        Get
            Return m_strProductBagSize
        End Get
        Set
            If Equals(m_strProductBagSize, Value) = False Then
                m_strProductBagSize = Value
                m_blnIsDirty = True
                RaisePropertyChanged("ProductBagSize")
            End If
        End Set
    End Property

    Public Property ProductAveWeight() As Decimal?
        Get
            Return m_decProductAveWeight
        End Get
        Set
            If Equals(m_decProductAveWeight, Value) = False Then
                m_decProductAveWeight = Value
                m_blnIsDirty = True
                RaisePropertyChanged("ProductAveWeight")
            End If
        End Set
    End Property

    Public Property ProductOrganic() As Boolean?
        Get
            Return m_blnProductOrganic
        End Get
        Set
            If Equals(m_blnProductOrganic, Value) = False Then
                m_blnProductOrganic = Value
                m_blnIsDirty = True
                RaisePropertyChanged("ProductOrganic")
            End If
        End Set
    End Property

    Public Property ProductPriority() As Integer?
        Get
            Return m_intProductPriority
        End Get
        Set
            If Equals(m_intProductPriority, Value) = False Then
                m_intProductPriority = Value
                m_blnIsDirty = True
                RaisePropertyChanged("ProductPriority")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Decimal? with length 18 and precision 4, both in the arrays at index 32 and in
    ''' FieldLength_ProductStarRating and FieldPrecision_ProductStarRating.
    ''' </summary>
    Public Property ProductStarRating() As Decimal?
        Get
            Return m_decProductStarRating
        End Get
        Set
            If Equals(m_decProductStarRating, Value) = False Then
                m_decProductStarRating = Value
                m_blnIsDirty = True
                RaisePropertyChanged("ProductStarRating")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Last column of EscapedSelectFields (index 33), so its length and precision are the final
    ''' Nothing entries of both arrays.
    ''' </summary>
    Public Property ProductIsContainer() As Boolean?
        Get
            Return m_blnProductIsContainer
        End Get
        Set
            If Equals(m_blnProductIsContainer, Value) = False Then
                m_blnProductIsContainer = Value
                m_blnIsDirty = True
                RaisePropertyChanged("ProductIsContainer")
            End If
        End Set
    End Property


    ''' <summary>
    ''' The backing fields are written directly rather than through the properties, so constructing
    ''' an instance raises no PropertyChanged and leaves m_blnIsDirty False.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        ' This is a new record.
        m_gProductAdditionalID = Guid.NewGuid
        ' Each call takes a different value from Guid.NewGuid, so two fresh instances never share
        ' a key; no property setter touches this flag afterwards.
        m_blnIsNew = True
    End Sub

End Class
