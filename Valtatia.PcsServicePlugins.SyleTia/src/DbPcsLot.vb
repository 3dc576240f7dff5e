' Describes one lot record as a bindable object, alongside static metadata about the columns it
' maps to. EscapedSelectFields, FieldLengths and FieldPrecisions are parallel arrays in the same
' column order, so one index finds a column's bracketed name, its length limit and its precision.
' Each property setter compares the new value with its private backing field and returns early
' when they are equal. Otherwise it stores the value, sets the shared m_blnIsDirty flag (all shown
' setters except fldLotID do this) and then raises PropertyChanged with the property's own name.
Imports System
Imports System.CodeDom.Compiler
Imports System.Data.SqlClient
Imports System.ComponentModel

Partial Public Class DbPcsLot
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' A public shared constant, so callers can read it without an instance. Nothing shown here
    ''' uses it.
    ''' </summary>
    Public Const SQLTIMEOUT As Integer = 30000

#Region "Constants"
    ''' <summary>
    ''' A reserved field-name string, visible only to this class and classes derived from it. The
    ''' double underscores set it apart from every real column name listed in EscapedSelectFields.
    ''' </summary>
    Protected Const BULK_MERGE_MODIFIED_FLAG_FIELD As String = "__MODIFIED__"

    ''' <summary>
    ''' Column names wrapped in square brackets, so they can be dropped straight into SQL text.
    ''' Their position is the key into FieldLengths and FieldPrecisions. For example, index 4 is
    ''' "[fldPen]", FieldLengths(4) is 50, and FieldPrecisions(4) is Nothing. Inserting, removing or
    ''' reordering a name here shifts the meaning of every later index in the other two arrays, so
    ''' all three must change together.
    ''' </summary>
    Public Shared ReadOnly EscapedSelectFields As String() = New String() {
        "[fldLotID]",
        "[fldDate]",
        "[fldLotNumber]",
        "[fldDeliveryDate]",
        "[fldPen]",
        "[fldProducerID]",
        "[fldAgentID]",
        "[fldNLISMode]",
        "[fldSpecieCode]",
        "[fldGradeFedCode]",
        "[fldHeadCount]",
        "[fldHeadCondemned]",
        "[fldHeadDOA]",
        "[fldTailtag]",
        "[fldTrim]",
        "[fldNote]",
        "[fldDefaultPriceKG]",
        "[fldGSTExempt]",
        "[fldLevyPerHead]",
        "[fldWeighBillNo]",
        "[fldMSANo]",
        "[fldMSABreedPerc]",
        "[fldMSAHGPStatus]",
        "[fldMSARinseFlush]",
        "[fldMSAMilkFedVealer]",
        "[fldMSAHungMethod]",
        "[fldLotProcessed]",
        "[fldLevyPecentage]",
        "[fldMSRequired]",
        "[fldLevyPerKilo]",
        "[fldTest]",
        "[fldComment]",
         "[fldLevyPHD]",
        "[fldHideCompanyID]",
        "[fldMSASaleyard]",
        "[fldProcessorID]",
        "[fldPrivateKill]",
        "[fldFemalePricePenalty]",
        "[fldLotOrganicRegistrtionNo]",
        "[fldLotServiceKill]",
        "[fldLotOrderNo]",
         "[fldLotAdjustmentNote]",
         "[fldLotAdjustmentPrice]",
         "[fldLotAdjustmentGST]",
         "[fldPricingCode]",
         "[fldLotFileMSA]",
         "[fldLotFileNVD]",
         "[fldLotFileOrganic]",
         "[fldLotLevyBIO]",
         "[fldLotExport]",
         "[fldLotTimeOwned]",
         "[fldLotVendorBread]",
         "[fldLotBrand]",
         "[fldLotNLISUploaded]",
         "[fldMSAFeedType]",
         "[fldMSANoDaysOnFeed]",
         "[fldMSAVendorDecCount]",
         "[fldMSAVendorDecSerial]",
          "[fldMSANVDSNPrefix]",
          "[fldLotLineNo]",
          "[fldEnableHideCredit]",
          "[VendorID]",
          "[VendorPic]",
          "[VendorMSA]",
          "[VendorLPANo]",
          "[OwnerLPANo]",
          "[fldLotScheduleID]",
          "[LotImportedDate]",
           "[fldOperatorCode]",
          "[ServiceOrderID]",
          "[CarcaseOrderID]",
          "[ExternalID]"
    }

    ''' <summary>
    ''' Holds a length limit for each column in EscapedSelectFields order, with Nothing where no
    ''' length applies. Each non-Nothing entry repeats a FieldLength_ constant below; for example,
    ''' entry 25 (fldMSAHungMethod) is 2 and so is FieldLength_fldMSAHungMethod. The trailing
    ''' comments only label the slots, so a wrong comment does not change which column an entry
    ''' belongs to.
    ''' </summary>
    Public Shared ReadOnly FieldLengths As Integer?() = {
        Nothing, ' fldLotID
        Nothing, ' fldDate
        Nothing, ' fldLotNumber
        Nothing, ' fldDeliveryDate
        50, ' fldPen
        Nothing, ' fldProducerID
        Nothing, ' fldAgentID
        Nothing, ' fldNLISMode
        Nothing, ' fldSpecieCode
        20, ' fldGradeFedCode
        Nothing, ' fldHeadCount
        Nothing, ' fldHeadCondemned
        Nothing, ' fldHeadDOA
        10, ' fldTailtag
        Nothing, ' fldTrim
        60, ' fldNote
        Nothing, ' fldDefaultPriceKG
        Nothing, ' fldGSTExempt
        Nothing, ' fldLevyPerHead
        Nothing, ' fldWeighBillNo
        10, ' fldMSANo
        Nothing, ' fldMSABreedPerc
        Nothing, ' fldMSAHGPStatus
        Nothing, ' fldMSARinseFlush
        Nothing, ' fldMSAMilkFedVealer
        2, ' fldMSAHungMethod
        Nothing, ' fldLotProcessed
        Nothing, ' fldLevyPecentage
        Nothing, ' fldMSRequired
        Nothing, ' fldLevyPerKilo
        20, ' fldTest
        30, ' fldComment
        Nothing, ' fldLevyPHD
        Nothing, ' fldHideCompanyID
        Nothing, ' fldMSASaleyard
        Nothing, ' fldProcessorID
        Nothing, ' fldPrivateKill
        Nothing, ' fldFemalePricePenalty
        20, ' fldLotOrganicRegistrtionNo
        Nothing, ' fldLotServiceKill
        20, ' fldLotOrderNo
        50, ' fldLotAdjustmentNote
        Nothing, ' fldLotAdjustmentPrice
        Nothing, ' fldLotAdjustmentGST
        5, ' fldPricingCode
        250, ' fldLotFileMSA
        250, ' fldLotFileNVD
        250, ' fldLotFileOrganic
        Nothing, ' fldLotLevyBIO
        Nothing, ' fldLotExport
        1, ' fldLotTimeOwned
        Nothing, ' fldLotVendorBread
        20, ' fldLotBrand
        Nothing, ' fldLotNLISUploaded
        20, ' fldMSAFeedType
        Nothing, ' fldMSANoDaysOnFeed
        Nothing, ' fldMSAVendorDecCount
        Nothing, ' fldMSAVendorDecSerial
        20, ' fldMSANVDSNPrefix
        Nothing, ' fldLotLineNo
        Nothing, ' fldEnableHideCredit
        Nothing, ' VendorID
        50, ' VendorPic
        50, ' VendorMSA
        50, ' VendorLPANo
        50, ' OwnerLPANo
        Nothing, ' fldLotScheduleID
        Nothing, ' LotImportedDate
        Nothing, ' fldOperatorCode
        Nothing, ' ServiceOrderID
        Nothing, ' CarcaseOrderID
        50 ' ExternalID
    }

    ''' <summary>
    ''' Holds a precision slot for each column in the same order as EscapedSelectFields. Every entry
    ''' shown is Nothing, so any lookup here currently yields no precision for any column.
    ''' </summary>
    Public Shared ReadOnly FieldPrecisions As Integer?() = {
        Nothing, ' fldLotID
        Nothing, ' fldDate
        Nothing, ' fldLotNumber
        Nothing, ' fldDeliveryDate
        Nothing, ' fldPen
        Nothing, ' fldProducerID
        Nothing, ' fldAgentID
        Nothing, ' fldNLISMode
        Nothing, ' fldSpecieCode
        Nothing, ' fldGradeFedCode
        Nothing, ' fldHeadCount
        Nothing, ' fldHeadCondemned
        Nothing, ' fldHeadDOA
        Nothing, ' fldTailtag
        Nothing, ' fldTrim
        Nothing, ' fldNote
        Nothing, ' fldDefaultPriceKG
        Nothing, ' fldGSTExempt
        Nothing, ' fldLevyPerHead
        Nothing, ' fldWeighBillNo
        Nothing, ' fldMSANo
        Nothing, ' fldMSABreedPerc
        Nothing, ' fldMSAHGPStatus
        Nothing, ' fldMSARinseFlush
        Nothing, ' fldMSAMilkFedVealer
        Nothing, ' fldMSAHungMethod
        Nothing, ' fldLotProcessed
        Nothing, ' fldLevyPecentage
        Nothing, ' fldMSRequired
        Nothing, ' fldLevyPerKilo
        Nothing, ' fldTest
        Nothing, ' fldComment
        Nothing, ' fldLevyPHD
        Nothing, ' fldHideCompanyID
        Nothing, ' fldMSASaleyard
        Nothing, ' fldProcessorID
        Nothing, ' fldPrivateKill
        Nothing, ' fldFemalePricePenalty
        Nothing, ' fldLotOrganicRegistrtionNo
        Nothing, ' fldLotServiceKill
        Nothing, ' fldLotOrderNo
        Nothing, ' fldLotAdjustmentNote
        Nothing, ' fldLotAdjustmentPrice
        Nothing, ' fldLotAdjustmentGST
        Nothing, ' fldPricingCode
        Nothing, ' fldLotFileMSA
        Nothing, ' fldLotFileNVD
        Nothing, ' fldLotFileOrganic
        Nothing, ' fldLotLevyBIO
        Nothing, ' fldLotExport
        Nothing, ' fldLotTimeOwned
        Nothing, ' fldLotVendorBread
        Nothing, ' fldLotBrand
        Nothing, ' fldLotNLISUploaded
        Nothing, ' fldMSAFeedType
        Nothing, ' fldMSANoDaysOnFeed
        Nothing, ' fldMSAVendorDecCount
        Nothing, ' fldMSAVendorDecSerial
        Nothing, ' fldMSANVDSNPrefix
        Nothing, ' fldLotLineNo
        Nothing, ' fldEnableHideCredit
        Nothing, ' VendorID
        Nothing, ' VendorPic
        Nothing, ' VendorMSA
        Nothing, ' VendorLPANo
        Nothing, ' OwnerLPANo
        Nothing, ' fldLotScheduleID
        Nothing, ' LotImportedDate
        Nothing, ' fldOperatorCode
        Nothing, ' ServiceOrderID
         Nothing, ' CarcaseOrderID
         Nothing ' ExternalID
    }
    ''' <summary>
    ''' Named copies of the non-Nothing entries in FieldLengths, so callers can avoid positional
    ''' lookups. They are separate values, not read from the array, so a length changed in one place
    ''' must also be changed in the other.
    ''' </summary>
    Public Shared ReadOnly FieldLength_fldPen As Integer = 50
    Public Shared ReadOnly FieldLength_fldGradeFedCode As Integer = 20
    Public Shared ReadOnly FieldLength_fldTailtag As Integer = 10
    Public Shared ReadOnly FieldLength_fldNote As Integer = 60
    Public Shared ReadOnly FieldLength_fldMSANo As Integer = 10
    Public Shared ReadOnly FieldLength_fldMSAHungMethod As Integer = 2
    Public Shared ReadOnly FieldLength_fldTest As Integer = 20
    Public Shared ReadOnly FieldLength_fldComment As Integer = 30
    Public Shared ReadOnly FieldLength_fldLotOrganicRegistrtionNo As Integer = 20
    Public Shared ReadOnly FieldLength_fldLotOrderNo As Integer = 20
    Public Shared ReadOnly FieldLength_fldLotAdjustmentNote As Integer = 50
    Public Shared ReadOnly FieldLength_fldPricingCode As Integer = 5
    Public Shared ReadOnly FieldLength_fldLotFileMSA As Integer = 250
    Public Shared ReadOnly FieldLength_fldLotFileNVD As Integer = 250
    Public Shared ReadOnly FieldLength_fldLotFileOrganic As Integer = 250
    Public Shared ReadOnly FieldLength_fldLotTimeOwned As Integer = 1
    Public Shared ReadOnly FieldLength_fldLotBrand As Integer = 20
    Public Shared ReadOnly FieldLength_fldMSAFeedType As Integer = 20
    Public Shared ReadOnly FieldLength_fldMSANVDSNPrefix As Integer = 20
    Public Shared ReadOnly FieldLength_VendorPic As Integer = 50
    Public Shared ReadOnly FieldLength_VendorMSA As Integer = 50
    Public Shared ReadOnly FieldLength_VendorLPANo As Integer = 50
    Public Shared ReadOnly FieldLength_OwnerLPANo As Integer = 50
    Public Shared ReadOnly FieldLength_ExternalID As Integer = 50

#End Region 'Constants

#Region "Fields"
    '''<summary>
    ''' This class implements the INotifyPropertyChanged interface; can be bound to Xaml controls
    ''' </summary>
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Backing fields, one per column. A nullable type (Long?, Date?, Boolean? and so on) allows
    ''' Nothing, while a plain value type such as m_lngfldLotID, m_dfldDate or m_intfldHeadCount
    ''' always holds a value, even if it is only the type's default.
    ''' </summary>
    Private m_lngfldLotID As Long
    Private m_dfldDate As Date
    Private m_intfldLotNumber As Integer
    Private m_dfldDeliveryDate As Date?
    Private m_strfldPen As String
    Private m_lngfldProducerID As Long?
    Private m_lngfldAgentID As Long?
    Private m_blnfldNLISMode As Boolean
    Private m_shtfldSpecieCode As Short
    Private m_strfldGradeFedCode As String
    Private m_intfldHeadCount As Integer
    Private m_intfldHeadCondemned As Integer?
    Private m_intfldHeadDOA As Integer?
    Private m_strfldTailtag As String
    Private m_shtfldTrim As Short
    Private m_strfldNote As String
    Private m_decfldDefaultPriceKG As Decimal
    Private m_blnfldGSTExempt As Boolean?
    Private m_decfldLevyPerHead As Decimal?
    Private m_intfldWeighBillNo As Integer?
    Private m_strfldMSANo As String
    Private m_shtfldMSABreedPerc As Short?
    Private m_blnfldMSAHGPStatus As Boolean?
    Private m_blnfldMSARinseFlush As Boolean?
    Private m_blnfldMSAMilkFedVealer As Boolean?
    Private m_strfldMSAHungMethod As String
    Private m_blnfldLotProcessed As Boolean
    Private m_decfldLevyPecentage As Decimal?
    Private m_blnfldMSRequired As Boolean?
    Private m_decfldLevyPerKilo As Decimal?
    Private m_strfldTest As String
    Private m_strfldComment As String
    Private m_decfldLevyPHD As Decimal?
    Private m_lngfldHideCompanyID As Long?
    Private m_blnfldMSASaleyard As Boolean?
    Private m_lngfldProcessorID As Long?
    Private m_blnfldPrivateKill As Boolean?
    Private m_decfldFemalePricePenalty As Decimal?
    Private m_strfldLotOrganicRegistrtionNo As String
    Private m_blnfldLotServiceKill As Boolean?
    Private m_strfldLotOrderNo As String
    Private m_strfldLotAdjustmentNote As String
    Private m_decfldLotAdjustmentPrice As Decimal?
    Private m_blnfldLotAdjustmentGST As Boolean?
    Private m_strfldPricingCode As String
    Private m_strfldLotFileMSA As String
    Private m_strfldLotFileNVD As String
    Private m_strfldLotFileOrganic As String
    Private m_decfldLotLevyBIO As Decimal?
    Private m_blnfldLotExport As Boolean?
    Private m_strfldLotTimeOwned As String
    Private m_blnfldLotVendorBread As Boolean?
    Private m_strfldLotBrand As String
    Private m_blnfldLotNLISUploaded As Boolean?
    Private m_strfldMSAFeedType As String
    Private m_intfldMSANoDaysOnFeed As Integer?
    Private m_intfldMSAVendorDecCount As Integer?
    Private m_lngfldMSAVendorDecSerial As Long?
    Private m_strfldMSANVDSNPrefix As String
    Private m_intfldLotLineNo As Integer?
    Private m_blnfldEnableHideCredit As Boolean?
    Private m_intVendorID As Integer?
    Private m_strVendorPic As String
    Private m_strVendorMSA As String
    Private m_strVendorLPANo As String
    Private m_strOwnerLPANo As String
    Private m_lngfldLotScheduleID As Long?
    Private m_dLotImportedDate As Date?
    Private m_intfldOperatorCode As Integer?
    Private m_lngServiceOrderID As Long?
    Private m_lngCarcaseOrderID As Long?
    Private m_strExternalID As String
    ''' <summary>
    ''' Shared dirty flag. Setters set it to True whenever an assigned value differs from the stored
    ''' one. Nothing in the shown code resets it to False.
    ''' </summary>
    Private m_blnIsDirty As Boolean

#End Region 'Fields

#Region "Properties"
    ''' <summary>
    ''' Unlike the other setters shown, this one raises PropertyChanged but leaves m_blnIsDirty
    ''' untouched. Assigning only a new fldLotID therefore does not mark the record as changed.
    ''' </summary>
    Public Property fldLotID() As Long
        Get
            Return m_lngfldLotID
        End Get

        Set(ByVal value As Long)
            ' Both values are boxed and compared with Object.Equals, so an unchanged assignment
            ' does nothing: no field write, no event. For example, setting 7 when 7 is already
            ' stored skips the whole block.
            If Not Object.Equals(DirectCast(m_lngfldLotID, Object), DirectCast(value, Object)) Then
                m_lngfldLotID = value
                ' The field is written before the event is raised, so a handler that reads
                ' fldLotID sees the new value.
                RaisePropertyChanged("fldLotID")
            End If
        End Set
    End Property


    ''' <summary>
    ''' Date is a non-nullable value type, so this property cannot hold Nothing. Assigning Nothing
    ''' in Visual Basic stores Date's default value instead.
    ''' </summary>
    Public Property fldDate() As Date
        Get
            Return m_dfldDate
        End Get

        Set(ByVal value As Date)
            ' The boxed Date values are compared with Object.Equals, which compares the underlying
            ' values, so the same date and time in a new instance counts as unchanged.
            If Not Object.Equals(DirectCast(m_dfldDate, Object), DirectCast(value, Object)) Then
                m_dfldDate = value
                ' The dirty flag is set before the notification, so any handler checking it during
                ' PropertyChanged already sees True.
                m_blnIsDirty = True
                RaisePropertyChanged("fldDate")
            End If
        End Set
    End Property


    Public Property fldLotNumber() As Integer
        Get
            Return m_intfldLotNumber
        End Get

        Set(ByVal value As Integer)
            If Not Object.Equals(DirectCast(m_intfldLotNumber, Object), DirectCast(value, Object)) Then
                m_intfldLotNumber = value
                m_blnIsDirty = True
                RaisePropertyChanged("fldLotNumber")
            End If
        End Set
    End Property


    ''' <summary>
    ''' The same compare, store, flag and notify pattern, applied to a nullable date.
    ''' </summary>
    Public Property fldDeliveryDate() As Date?
        Get
            Return m_dfldDeliveryDate
        End Get

        Set(ByVal value As Date?)
            ' Boxing a Date? with no value yields Nothing, and Object.Equals(Nothing, Nothing) is
            ' True. Setting Nothing over Nothing is therefore a no-op, while changing between
            ' Nothing and a date counts as a change.
            If Not Object.Equals(DirectCast(m_dfldDeliveryDate, Object), DirectCast(value, Object)) Then
                m_dfldDeliveryDate = value
                m_blnIsDirty = True
                RaisePropertyChanged("fldDeliveryDate")
            End If
        End Set
    End Property


    ''' <summary>
    ''' The value is stored as given. The setter does not check it against FieldLength_fldPen (50),
    ''' so any length limit has to be applied elsewhere.
    ''' </summary>
    Public Property fldPen() As String
        Get
            Return m_strfldPen
        End Get

        Set(ByVal value As String)
            ' Strings are compared by content here, so assigning an equal string in a new instance
            ' raises nothing. Nothing and "" are not equal under Object.Equals, so switching
            ' between them marks the record dirty.
            If Not Object.Equals(DirectCast(m_strfldPen, Object), DirectCast(value, Object)) Then
                m_strfldPen = value
                m_blnIsDirty = True
                RaisePropertyChanged("fldPen")
            End If
        End Set
    End Property


    ''' <summary>
    ''' A nullable key: Nothing is kept as a distinct state, separate from any numeric value,
    ''' including 0.
    ''' </summary>
    Public Property fldProducerID() As Long?
        Get
            Return m_lngfldProducerID
        End Get

        Set(ByVal value As Long?)
            If Not Object.Equals(DirectCast(m_lngfldProducerID, Object), DirectCast(value, Object)) Then
                m_lngfldProducerID = value
                m_blnIsDirty = True
                RaisePropertyChanged("fldProducerID")
            End If
        End Set
    End Property


    ''' <summary>
    ''' The same nullable comparison as fldProducerID: Nothing to Nothing is ignored, and Nothing to
    ''' 0 or 0 to Nothing counts as a change.
    ''' </summary>
    Public Property fldAgentID() As Long?
        Get
            Return m_lngfldAgentID
        End Get

        Set(ByVal value As Long?)
            If Not Object.Equals(DirectCast(m_lngfldAgentID, Object), DirectCast(value, Object)) Then
                m_lngfldAgentID = value
                m_blnIsDirty = True
                RaisePropertyChanged("fldAgentID")
            End If
        End Set
    End Property


    ''' <summary>
    ''' Non-nullable Boolean, so the only possible transitions are True to False and False to True,
    ''' and each one dirties the record.
    ''' </summary>
    Public Property fldNLISMode() As Boolean
        Get
            Return m_blnfldNLISMode
        End Get

        Set(ByVal value As Boolean)
            If Not Object.Equals(DirectCast(m_blnfldNLISMode, Object), DirectCast(value, Object)) Then
                m_blnfldNLISMode = value
                m_blnIsDirty = True
                RaisePropertyChanged("fldNLISMode")
            End If
        End Set
    End Property


    ''' <summary>
    ''' Short value. Re-assigning the same number is ignored by the equality check below.
    ''' </summary>
    Public Property fldSpecieCode() As Short
        Get
            Return m_shtfldSpecieCode
        End Get

        Set(ByVal value As Short)
            If Not Object.Equals(DirectCast(m_shtfldSpecieCode, Object), DirectCast(value, Object)) Then
                m_shtfldSpecieCode = value
                m_blnIsDirty = True
                RaisePropertyChanged("fldSpecieCode")
            End If
        End Set
    End Property


    ''' <summary>
    ''' The string is stored unchanged. FieldLength_fldGradeFedCode (20) is not applied in this
    ''' setter.
    ''' </summary>
    Public Property fldGradeFedCode() As String
        Get
            Return m_strfldGradeFedCode
        End Get

        Set(ByVal value As String)
            ' The event name passed below must match the property name exactly. Bindings that
            ' listen for PropertyChanged match on this string, so a mismatch would leave them
            ' showing stale values.
            If Not Object.Equals(DirectCast(m_strfldGradeFedCode, Object), DirectCast(value, Object)) Then
                m_strfldGradeFedCode = value
                m_blnIsDirty = True
                RaisePropertyChanged("fldGradeFedCode")
            End If
        End Set
    End Property

#End Region 'Properties

End Class
