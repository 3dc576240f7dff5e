' Holds one lot's column values as change-tracked properties that raise PropertyChanged. Every
' setter follows the same path. It compares the incoming value with its backing field using
' Object.Equals. Only when the two differ does it store the value, set the dirty flag and raise
' PropertyChanged with the property's name. Getters return the backing field directly, with no
' conversion or defaulting. No setter reads or changes the new flag, so newness and dirtiness are
' tracked separately, and a new lot also becomes dirty once any property receives a different
' value.
Imports System.ComponentModel
Partial Public Class DbPcsLot
    Implements INotifyPropertyChanged

#Region "Private Members"


	''' <summary>
	''' The new flag starts True for a new lot; a lot read from the database starts False.
	''' </summary>
	Dim m_blnIsNew As Boolean = True

#End Region

#Region "Properties."


    ''' <summary>
    ''' This is a non-nullable Integer, so a new lot starts at 0 and the count can never be empty.
    ''' Assigning Nothing from VB code stores 0, and that counts as a change only if the count is
    ''' not already 0.
    ''' </summary>
    Public Property fldHeadCount() As Integer
		Get
			' The stored field is returned as it is. Neither accessor validates, so a negative
			' count is accepted and returned unchanged.
			Return m_intfldHeadCount
		End Get
		Set(value As Integer)
			' Object.Equals boxes both sides and compares them by value. Assigning the current
			' value again, for example 10 when the count is already 10, exits here without marking
			' the lot dirty or notifying listeners. This keeps data-binding round trips from
			' flagging lots that have not changed.
			If Object.Equals(m_intfldHeadCount, value)=False Then
                ' The field is written before the dirty flag and the event, so any PropertyChanged
                ' handler that reads fldHeadCount already sees the new value.
                m_intfldHeadCount = value
                ' No setter clears the dirty flag. Changing 10 to 12 and back to 10 raises two
                ' events and leaves the lot dirty, even though it matches its starting value
                ' again.
                m_blnIsDirty = True
                ' The name is a string literal and must match the property name exactly. If the
                ' property is renamed and this string is not, listeners that filter on the name
                ' keep receiving the old one.
                RaisePropertyChanged("fldHeadCount")
            End If
		End Set
	End Property


	''' <summary>
	''' This is nullable, so Nothing is a separate state from 0. An empty Nullable boxes to a null
	''' reference, so Nothing to 0 compares False and is recorded, while Nothing to Nothing compares
	''' True and is ignored.
	''' </summary>
	Public Property fldHeadCondemned() As Nullable(Of Integer)
		Get
			Return m_intfldHeadCondemned
		End Get
		Set(value As Nullable(Of Integer))
			If Object.Equals(m_intfldHeadCondemned, value)=False Then
                m_intfldHeadCondemned = value
                m_blnIsDirty = True
                RaisePropertyChanged("fldHeadCondemned")
            End If
		End Set
	End Property


	''' <summary>
	''' The setter does not read fldHeadCount or fldHeadCondemned, so the three head values are
	''' stored independently and may be assigned in any order.
	''' </summary>
	Public Property fldHeadDOA() As Nullable(Of Integer)
		Get
			Return m_intfldHeadDOA
		End Get
		Set(value As Nullable(Of Integer))
			If Object.Equals(m_intfldHeadDOA, value)=False Then
                m_intfldHeadDOA = value
                m_blnIsDirty = True
                RaisePropertyChanged("fldHeadDOA")
            End If
		End Set
	End Property


	''' <summary>
	''' String comparison through Object.Equals is ordinal and case-sensitive. "AB12" replaced by
	''' "ab12" counts as a change, and so does Nothing replaced by an empty string. No trimming is
	''' applied.
	''' </summary>
	Public Property fldTailtag() As String
		Get
			Return m_strfldTailtag
		End Get
		Set(value As String)
			If Object.Equals(m_strfldTailtag, value)=False Then
                m_strfldTailtag = value
                m_blnIsDirty = True
                RaisePropertyChanged("fldTailtag")
            End If
		End Set
	End Property


	''' <summary>
	''' The Short value is boxed and compared with the boxed field. Both have the same type here, so
	''' only a different numeric value counts as a change.
	''' </summary>
	Public Property fldTrim() As Short
		Get
			Return m_shtfldTrim
		End Get
		Set(value As Short)
			If Object.Equals(m_shtfldTrim, value)=False Then
                m_shtfldTrim = value
                m_blnIsDirty = True
                RaisePropertyChanged("fldTrim")
            End If
		End Set
	End Property


	''' <summary>
	''' The string is stored as given. No length or content check is applied before it is stored.
	''' </summary>
	Public Property fldNote() As String
		Get
			Return m_strfldNote
		End Get
		Set(value As String)
			If Object.Equals(m_strfldNote, value)=False Then
                m_strfldNote = value
                m_blnIsDirty = True
                RaisePropertyChanged("fldNote")
            End If
		End Set
	End Property


	''' <summary>
	''' Decimal equality ignores scale. With 12.5 stored, assigning 12.50 compares equal, so the
	''' field keeps 12.5 and no event fires. Formatted output therefore shows the scale of the last
	''' value that actually differed. A new lot starts at 0.
	''' </summary>
	Public Property fldDefaultPriceKG() As Decimal
		Get
			Return m_decfldDefaultPriceKG
		End Get
		Set(value As Decimal)
			If Object.Equals(m_decfldDefaultPriceKG, value)=False Then
                m_decfldDefaultPriceKG = value
                m_blnIsDirty = True
                RaisePropertyChanged("fldDefaultPriceKG")
            End If
		End Set
	End Property


	''' <summary>
	''' Nullable(Of Boolean) has three states: Nothing, True and False. Every move between two of
	''' them, including True to Nothing, is recorded as a change. Reassigning the same state is not.
	''' </summary>
	Public Property fldGSTExempt() As Nullable(Of Boolean)
		Get
			Return m_blnfldGSTExempt
		End Get
		Set(value As Nullable(Of Boolean))
			If Object.Equals(m_blnfldGSTExempt, value)=False Then
                m_blnfldGSTExempt = value
                m_blnIsDirty = True
                RaisePropertyChanged("fldGSTExempt")
            End If
		End Set
	End Property


	''' <summary>
	''' Both earlier rules apply at once. Nothing versus 0 is a change, while 2.0 versus 2.00 is
	''' not, because a non-empty Nullable boxes as its plain Decimal.
	''' </summary>
	Public Property fldLevyPerHead() As Nullable(Of Decimal)
		Get
			Return m_decfldLevyPerHead
		End Get
		Set(value As Nullable(Of Decimal))
			If Object.Equals(m_decfldLevyPerHead, value)=False Then
                m_decfldLevyPerHead = value
                m_blnIsDirty = True
                RaisePropertyChanged("fldLevyPerHead")
            End If
		End Set
	End Property


	''' <summary>
	''' Nothing and 0 stay distinct, so callers should test HasValue rather than compare with 0 to
	''' learn whether a number is present.
	''' </summary>
	Public Property fldWeighBillNo() As Nullable(Of Integer)
		Get
			Return m_intfldWeighBillNo
		End Get
		Set(value As Nullable(Of Integer))
			If Object.Equals(m_intfldWeighBillNo, value)=False Then
                m_intfldWeighBillNo = value
                m_blnIsDirty = True
                RaisePropertyChanged("fldWeighBillNo")
            End If
		End Set
	End Property


	''' <summary>
	''' Trailing spaces count, so "123 " replacing "123" marks the lot dirty.
	''' </summary>
	Public Property fldMSANo() As String
		Get
			Return m_strfldMSANo
		End Get
		Set(value As String)
			If Object.Equals(m_strfldMSANo, value)=False Then
                m_strfldMSANo = value
                m_blnIsDirty = True
                RaisePropertyChanged("fldMSANo")
            End If
		End Set
	End Property


	''' <summary>
	''' A caller converting a larger Integer, such as 40000, gets an OverflowException from that
	''' conversion under VB's default overflow checking, before this setter runs.
	''' </summary>
	Public Property fldMSABreedPerc() As Nullable(Of Short)
		Get
			Return m_shtfldMSABreedPerc
		End Get
		Set(value As Nullable(Of Short))
			If Object.Equals(m_shtfldMSABreedPerc, value)=False Then
                m_shtfldMSABreedPerc = value
                m_blnIsDirty = True
                RaisePropertyChanged("fldMSABreedPerc")
            End If
		End Set
	End Property


	''' <summary>
	''' Reading .Value while this is Nothing throws InvalidOperationException. Readers should use
	''' HasValue or GetValueOrDefault, which yields False for Nothing.
	''' </summary>
	Public Property fldMSAHGPStatus() As Nullable(Of Boolean)
		Get
			Return m_blnfldMSAHGPStatus
		End Get
		Set(value As Nullable(Of Boolean))
			If Object.Equals(m_blnfldMSAHGPStatus, value)=False Then
                m_blnfldMSAHGPStatus = value
                m_blnIsDirty = True
                RaisePropertyChanged("fldMSAHGPStatus")
            End If
		End Set
	End Property


	''' <summary>
	''' This follows the same three-state nullable Boolean rule as fldGSTExempt.
	''' </summary>
	Public Property fldMSARinseFlush() As Nullable(Of Boolean)
		Get
			Return m_blnfldMSARinseFlush
		End Get
		Set(value As Nullable(Of Boolean))
			If Object.Equals(m_blnfldMSARinseFlush, value)=False Then
                m_blnfldMSARinseFlush = value
                m_blnIsDirty = True
                RaisePropertyChanged("fldMSARinseFlush")
            End If
		End Set
	End Property


	Public Property fldMSAMilkFedVealer() As Nullable(Of Boolean)
		Get
			Return m_blnfldMSAMilkFedVealer
		End Get
		Set(value As Nullable(Of Boolean))
			If Object.Equals(m_blnfldMSAMilkFedVealer, value)=False Then
                m_blnfldMSAMilkFedVealer = value
                m_blnIsDirty = True
                RaisePropertyChanged("fldMSAMilkFedVealer")
            End If
		End Set
	End Property


	''' <summary>
	''' The comparison is case-sensitive, so a change in letter case alone is recorded as an edit.
	''' </summary>
	Public Property fldMSAHungMethod() As String
		Get
			Return m_strfldMSAHungMethod
		End Get
		Set(value As String)
			If Object.Equals(m_strfldMSAHungMethod, value)=False Then
                m_strfldMSAHungMethod = value
                m_blnIsDirty = True
                RaisePropertyChanged("fldMSAHungMethod")
            End If
		End Set
	End Property


	''' <summary>
	''' This is a non-nullable Boolean, so a new lot starts False and cannot hold an unknown state,
	''' unlike the nullable flags around it.
	''' </summary>
	Public Property fldLotProcessed() As Boolean
		Get
			Return m_blnfldLotProcessed
		End Get
		Set(value As Boolean)
			If Object.Equals(m_blnfldLotProcessed, value)=False Then
                m_blnfldLotProcessed = value
                m_blnIsDirty = True
                RaisePropertyChanged("fldLotProcessed")
            End If
		End Set
	End Property


	''' <summary>
	''' The value is stored exactly as given, with no scaling or bounds. 10 and 0.10 are kept as
	''' different values, and both are accepted.
	''' </summary>
	Public Property fldLevyPecentage() As Nullable(Of Decimal)
		Get
			Return m_decfldLevyPecentage
		End Get
		Set(value As Nullable(Of Decimal))
			If Object.Equals(m_decfldLevyPecentage, value)=False Then
                m_decfldLevyPecentage = value
                m_blnIsDirty = True
                RaisePropertyChanged("fldLevyPecentage")
            End If
		End Set
	End Property


	Public Property fldMSRequired() As Nullable(Of Boolean)
		Get
			Return m_blnfldMSRequired
		End Get
		Set(value As Nullable(Of Boolean))
			If Object.Equals(m_blnfldMSRequired, value)=False Then
                m_blnfldMSRequired = value
                m_blnIsDirty = True
                RaisePropertyChanged("fldMSRequired")
            End If
		End Set
	End Property


	''' <summary>
	''' This is separate from fldLevyPerHead and fldLevyPecentage, and setting one never
	''' recalculates or clears the others.
	''' </summary>
	Public Property fldLevyPerKilo() As Nullable(Of Decimal)
		Get
			Return m_decfldLevyPerKilo
		End Get
		Set(value As Nullable(Of Decimal))
			If Object.Equals(m_decfldLevyPerKilo, value)=False Then
                m_decfldLevyPerKilo = value
                m_blnIsDirty = True
                RaisePropertyChanged("fldLevyPerKilo")
            End If
		End Set
	End Property


	Public Property fldTest() As String
		Get
			Return m_strfldTest
		End Get
		Set(value As String)
			If Object.Equals(m_strfldTest, value)=False Then
                m_strfldTest = value
                m_blnIsDirty = True
                RaisePropertyChanged("fldTest")
            End If
		End Set
	End Property


	''' <summary>
	''' This is independent of fldNote. Each string has its own field and event, so editing one
	''' never marks the other changed.
	''' </summary>
	Public Property fldComment() As String
		Get
			Return m_strfldComment
		End Get
		Set(value As String)
			If Object.Equals(m_strfldComment, value)=False Then
                m_strfldComment = value
                m_blnIsDirty = True
                RaisePropertyChanged("fldComment")
            End If
		End Set
	End Property


	Public Property fldLevyPHD() As Nullable(Of Decimal)
		Get
			Return m_decfldLevyPHD
		End Get
		Set(value As Nullable(Of Decimal))
			If Object.Equals(m_decfldLevyPHD, value)=False Then
                m_decfldLevyPHD = value
                m_blnIsDirty = True
                RaisePropertyChanged("fldLevyPHD")
            End If
		End Set
	End Property


	''' <summary>
	''' Nothing and 0 are distinct stored values for this Long. Assigning 0 does not make it
	''' Nothing.
	''' </summary>
	Public Property fldHideCompanyID() As Nullable(Of Long)
		Get
			Return m_lngfldHideCompanyID
		End Get
		Set(value As Nullable(Of Long))
			If Object.Equals(m_lngfldHideCompanyID, value)=False Then
                m_lngfldHideCompanyID = value
                m_blnIsDirty = True
                RaisePropertyChanged("fldHideCompanyID")
            End If
		End Set
	End Property


	Public Property fldMSASaleyard() As Nullable(Of Boolean)
		Get
			Return m_blnfldMSASaleyard
		End Get
		Set(value As Nullable(Of Boolean))
			If Object.Equals(m_blnfldMSASaleyard, value)=False Then
                m_blnfldMSASaleyard = value
                m_blnIsDirty = True
                RaisePropertyChanged("fldMSASaleyard")
            End If
		End Set
	End Property


	''' <summary>
	''' This follows the same Nullable(Of Long) rule, so clearing it requires assigning Nothing
	''' rather than 0.
	''' </summary>
	Public Property fldProcessorID() As Nullable(Of Long)
		Get
			Return m_lngfldProcessorID
		End Get
		Set(value As Nullable(Of Long))
			If Object.Equals(m_lngfldProcessorID, value)=False Then
                m_lngfldProcessorID = value
                m_blnIsDirty = True
                RaisePropertyChanged("fldProcessorID")
            End If
		End Set
	End Property


	Public Property fldPrivateKill() As Nullable(Of Boolean)
		Get
			Return m_blnfldPrivateKill
		End Get
		Set(value As Nullable(Of Boolean))
			If Object.Equals(m_blnfldPrivateKill, value)=False Then
                m_blnfldPrivateKill = value
                m_blnIsDirty = True
                RaisePropertyChanged("fldPrivateKill")
            End If
		End Set
	End Property


	''' <summary>
	''' Negative and positive amounts are both accepted, since the setter applies no sign check.
	''' </summary>
	Public Property fldFemalePricePenalty() As Nullable(Of Decimal)
		Get
			Return m_decfldFemalePricePenalty
		End Get
		Set(value As Nullable(Of Decimal))
			If Object.Equals(m_decfldFemalePricePenalty, value)=False Then
                m_decfldFemalePricePenalty = value
                m_blnIsDirty = True
                RaisePropertyChanged("fldFemalePricePenalty")
            End If
		End Set
	End Property


	''' <summary>
	''' The string is stored unchanged. An empty string and Nothing are different values here.
	''' </summary>
	Public Property fldLotOrganicRegistrtionNo() As String
		Get
			Return m_strfldLotOrganicRegistrtionNo
		End Get
		Set(value As String)
			If Object.Equals(m_strfldLotOrganicRegistrtionNo, value)=False Then
                m_strfldLotOrganicRegistrtionNo = value
                m_blnIsDirty = True
                RaisePropertyChanged("fldLotOrganicRegistrtionNo")
            End If
		End Set
	End Property


	Public Property fldLotServiceKill() As Nullable(Of Boolean)
		Get
			Return m_blnfldLotServiceKill
		End Get
		Set(value As Nullable(Of Boolean))
			If Object.Equals(m_blnfldLotServiceKill, value)=False Then
                m_blnfldLotServiceKill = value
                m_blnIsDirty = True
                RaisePropertyChanged("fldLotServiceKill")
            End If
		End Set
	End Property


	Public Property fldLotOrderNo() As String
		Get
			Return m_strfldLotOrderNo
		End Get
		Set(value As String)
			If Object.Equals(m_strfldLotOrderNo, value)=False Then
                m_strfldLotOrderNo = value
                m_blnIsDirty = True
                RaisePropertyChanged("fldLotOrderNo")
            End If
		End Set
	End Property


	''' <summary>
	''' Each adjustment value is set independently. Setting the note does not touch
	''' fldLotAdjustmentPrice or fldLotAdjustmentGST, so changing all three raises three separate
	''' notifications.
	''' </summary>
	Public Property fldLotAdjustmentNote() As String
		Get
			Return m_strfldLotAdjustmentNote
		End Get
		Set(value As String)
			If Object.Equals(m_strfldLotAdjustmentNote, value)=False Then
                m_strfldLotAdjustmentNote = value
                m_blnIsDirty = True
                RaisePropertyChanged("fldLotAdjustmentNote")
            End If
		End Set
	End Property


	''' <summary>
	''' The same scale rule as fldDefaultPriceKG applies: 5.00 over 5 is not a change, but Nothing
	''' over 0 is.
	''' </summary>
	Public Property fldLotAdjustmentPrice() As Nullable(Of Decimal)
		Get
			Return m_decfldLotAdjustmentPrice
		End Get
		Set(value As Nullable(Of Decimal))
			If Object.Equals(m_decfldLotAdjustmentPrice, value)=False Then
                m_decfldLotAdjustmentPrice = value
                m_blnIsDirty = True
                RaisePropertyChanged("fldLotAdjustmentPrice")
            End If
		End Set
	End Property


	Public Property fldLotAdjustmentGST() As Nullable(Of Boolean)
		Get
			Return m_blnfldLotAdjustmentGST
		End Get
		Set(value As Nullable(Of Boolean))
			If Object.Equals(m_blnfldLotAdjustmentGST, value)=False Then
                m_blnfldLotAdjustmentGST = value
                m_blnIsDirty = True
                RaisePropertyChanged("fldLotAdjustmentGST")
            End If
		End Set
	End Property


	Public Property fldPricingCode() As String
		Get
			Return m_strfldPricingCode
		End Get
		Set(value As String)
			If Object.Equals(m_strfldPricingCode, value)=False Then
                m_strfldPricingCode = value
                m_blnIsDirty = True
                RaisePropertyChanged("fldPricingCode")
            End If
		End Set
	End Property


	''' <summary>
	''' The string is kept verbatim. Because the comparison is case-sensitive, "A.pdf" replacing
	''' "a.pdf" is recorded as a change.
	''' </summary>
	Public Property fldLotFileMSA() As String
		Get
			Return m_strfldLotFileMSA
		End Get
		Set(value As String)
			If Object.Equals(m_strfldLotFileMSA, value)=False Then
                m_strfldLotFileMSA = value
                m_blnIsDirty = True
                RaisePropertyChanged("fldLotFileMSA")
            End If
		End Set
	End Property


	Public Property fldLotFileNVD() As String
		Get
			Return m_strfldLotFileNVD
		End Get
		Set(value As String)
			If Object.Equals(m_strfldLotFileNVD, value)=False Then
                m_strfldLotFileNVD = value
                m_blnIsDirty = True
                RaisePropertyChanged("fldLotFileNVD")
            End If
		End Set
	End Property


	Public Property fldLotFileOrganic() As String
		Get
			Return m_strfldLotFileOrganic
		End Get
		Set(value As String)
			If Object.Equals(m_strfldLotFileOrganic, value)=False Then
                m_strfldLotFileOrganic = value
                m_blnIsDirty = True
                RaisePropertyChanged("fldLotFileOrganic")
            End If
		End Set
	End Property


	''' <summary>
	''' This follows the nullable Decimal rules of fldLevyPerHead and is not derived from any other
	''' levy field.
	''' </summary>
	Public Property fldLotLevyBIO() As Nullable(Of Decimal)
		Get
			Return m_decfldLotLevyBIO
		End Get
		Set(value As Nullable(Of Decimal))
			If Object.Equals(m_decfldLotLevyBIO, value)=False Then
                m_decfldLotLevyBIO = value
                m_blnIsDirty = True
                RaisePropertyChanged("fldLotLevyBIO")
            End If
		End Set
	End Property


	Public Property fldLotExport() As Nullable(Of Boolean)
		Get
			Return m_blnfldLotExport
		End Get
		Set(value As Nullable(Of Boolean))
			If Object.Equals(m_blnfldLotExport, value)=False Then
                m_blnfldLotExport = value
                m_blnIsDirty = True
                RaisePropertyChanged("fldLotExport")
            End If
		End Set
	End Property


	''' <summary>
	''' This is held as text rather than a number, so values compare as strings, and "12" and "012"
	''' count as different.
	''' </summary>
	Public Property fldLotTimeOwned() As String
		Get
			Return m_strfldLotTimeOwned
		End Get
		Set(value As String)
			If Object.Equals(m_strfldLotTimeOwned, value)=False Then
                m_strfldLotTimeOwned = value
                m_blnIsDirty = True
                RaisePropertyChanged("fldLotTimeOwned")
            End If
		End Set
	End Property


	''' <summary>
	''' This is a three-state nullable Boolean. Assigning False over Nothing marks the lot dirty
	''' even though False is the default a reader might assume.
	''' </summary>
	Public Property fldLotVendorBread() As Nullable(Of Boolean)
		Get
			Return m_blnfldLotVendorBread
		End Get
		Set(value As Nullable(Of Boolean))
			If Object.Equals(m_blnfldLotVendorBread, value)=False Then
                m_blnfldLotVendorBread = value
                m_blnIsDirty = True
                RaisePropertyChanged("fldLotVendorBread")
            End If
		End Set
	End Property


	Public Property fldLotBrand() As String
		Get
			Return m_strfldLotBrand
		End Get
		Set(value As String)
			If Object.Equals(m_strfldLotBrand, value)=False Then
                m_strfldLotBrand = value
                m_blnIsDirty = True
                RaisePropertyChanged("fldLotBrand")
            End If
		End Set
	End Property


	''' <summary>
	''' The setter only records the value. Setting it True does nothing beyond storing the value,
	''' marking the lot dirty and raising the event.
	''' </summary>
	Public Property fldLotNLISUploaded() As Nullable(Of Boolean)
		Get
			Return m_blnfldLotNLISUploaded
		End Get
		Set(value As Nullable(Of Boolean))
			If Object.Equals(m_blnfldLotNLISUploaded, value)=False Then
                m_blnfldLotNLISUploaded = value
                m_blnIsDirty = True
                RaisePropertyChanged("fldLotNLISUploaded")
            End If
		End Set
	End Property


	Public Property fldMSAFeedType() As String
		Get
			Return m_strfldMSAFeedType
		End Get
		Set(value As String)
			If Object.Equals(m_strfldMSAFeedType, value)=False Then
                m_strfldMSAFeedType = value
                m_blnIsDirty = True
                RaisePropertyChanged("fldMSAFeedType")
            End If
		End Set
	End Property


	''' <summary>
	''' Nothing is kept distinct from 0, so a count of zero can be told apart from a count that is
	''' absent.
	''' </summary>
	Public Property fldMSANoDaysOnFeed() As Nullable(Of Integer)
		Get
			Return m_intfldMSANoDaysOnFeed
		End Get
		Set(value As Nullable(Of Integer))
			If Object.Equals(m_intfldMSANoDaysOnFeed, value)=False Then
                m_intfldMSANoDaysOnFeed = value
                m_blnIsDirty = True
                RaisePropertyChanged("fldMSANoDaysOnFeed")
            End If
		End Set
	End Property


	Public Property fldMSAVendorDecCount() As Nullable(Of Integer)
		Get
			Return m_intfldMSAVendorDecCount
		End Get
		Set(value As Nullable(Of Integer))
			If Object.Equals(m_intfldMSAVendorDecCount, value)=False Then
                m_intfldMSAVendorDecCount = value
                m_blnIsDirty = True
                RaisePropertyChanged("fldMSAVendorDecCount")
            End If
		End Set
	End Property


	''' <summary>
	''' This uses Long rather than Integer, so serials above 2147483647 fit without overflow.
	''' </summary>
	Public Property fldMSAVendorDecSerial() As Nullable(Of Long)
		Get
			Return m_lngfldMSAVendorDecSerial
		End Get
		Set(value As Nullable(Of Long))
			If Object.Equals(m_lngfldMSAVendorDecSerial, value)=False Then
                m_lngfldMSAVendorDecSerial = value
                m_blnIsDirty = True
                RaisePropertyChanged("fldMSAVendorDecSerial")
            End If
		End Set
	End Property


	''' <summary>
	''' The prefix is compared and stored case-sensitively, with no padding or trimming.
	''' </summary>
	Public Property fldMSANVDSNPrefix() As String
		Get
			Return m_strfldMSANVDSNPrefix
		End Get
		Set(value As String)
			If Object.Equals(m_strfldMSANVDSNPrefix, value)=False Then
                m_strfldMSANVDSNPrefix = value
                m_blnIsDirty = True
                RaisePropertyChanged("fldMSANVDSNPrefix")
            End If
		End Set
	End Property


	''' <summary>
	''' No uniqueness check is made across lots, and two lots can hold the same line number.
	''' </summary>
	Public Property fldLotLineNo() As Nullable(Of Integer)
		Get
			Return m_intfldLotLineNo
		End Get
		Set(value As Nullable(Of Integer))
			If Object.Equals(m_intfldLotLineNo, value)=False Then
                m_intfldLotLineNo = value
                m_blnIsDirty = True
                RaisePropertyChanged("fldLotLineNo")
            End If
		End Set
	End Property


	Public Property fldEnableHideCredit() As Nullable(Of Boolean)
		Get
			Return m_blnfldEnableHideCredit
		End Get
		Set(value As Nullable(Of Boolean))
			If Object.Equals(m_blnfldEnableHideCredit, value)=False Then
                m_blnfldEnableHideCredit = value
                m_blnIsDirty = True
                RaisePropertyChanged("fldEnableHideCredit")
            End If
		End Set
	End Property


	''' <summary>
	''' VendorID is an Integer while most other identifiers here are Long. A Long above 2147483647
	''' cannot be converted into it without overflow.
	''' </summary>
	Public Property VendorID() As Nullable(Of Integer)
		Get
			Return m_intVendorID
		End Get
		Set(value As Nullable(Of Integer))
			If Object.Equals(m_intVendorID, value)=False Then
                m_intVendorID = value
                m_blnIsDirty = True
                RaisePropertyChanged("VendorID")
            End If
		End Set
	End Property


	''' <summary>
	''' The vendor strings are independent fields. Setting VendorID does not fill or clear
	''' VendorPic, VendorMSA or VendorLPANo.
	''' </summary>
	Public Property VendorPic() As String
		Get
			Return m_strVendorPic
		End Get
		Set(value As String)
			If Object.Equals(m_strVendorPic, value)=False Then
                m_strVendorPic = value
                m_blnIsDirty = True
                RaisePropertyChanged("VendorPic")
            End If
		End Set
	End Property


	Public Property VendorMSA() As String
		Get
			Return m_strVendorMSA
		End Get
		Set(value As String)
			If Object.Equals(m_strVendorMSA, value)=False Then
                m_strVendorMSA = value
                m_blnIsDirty = True
                RaisePropertyChanged("VendorMSA")
            End If
		End Set
	End Property


	Public Property VendorLPANo() As String
		Get
			Return m_strVendorLPANo
		End Get
		Set(value As String)
			If Object.Equals(m_strVendorLPANo, value)=False Then
                m_strVendorLPANo = value
                m_blnIsDirty = True
                RaisePropertyChanged("VendorLPANo")
            End If
		End Set
	End Property


	''' <summary>
	''' This is separate from VendorLPANo, and the two may hold different strings.
	''' </summary>
	Public Property OwnerLPANo() As String
		Get
			Return m_strOwnerLPANo
		End Get
		Set(value As String)
			If Object.Equals(m_strOwnerLPANo, value)=False Then
                m_strOwnerLPANo = value
                m_blnIsDirty = True
                RaisePropertyChanged("OwnerLPANo")
            End If
		End Set
	End Property


	''' <summary>
	''' This follows the Nullable(Of Long) rule, where 0 and Nothing are different stored values.
	''' </summary>
	Public Property fldLotScheduleID() As Nullable(Of Long)
		Get
			Return m_lngfldLotScheduleID
		End Get
		Set(value As Nullable(Of Long))
			If Object.Equals(m_lngfldLotScheduleID, value)=False Then
                m_lngfldLotScheduleID = value
                m_blnIsDirty = True
                RaisePropertyChanged("fldLotScheduleID")
            End If
		End Set
	End Property


	''' <summary>
	''' DateTime equality compares ticks only and ignores Kind. A value with the same ticks but a
	''' different Kind is treated as unchanged, and the old Kind is kept. A difference of one tick
	''' counts as a change.
	''' </summary>
	Public Property LotImportedDate() As Nullable(Of DateTime)
		Get
			Return m_dLotImportedDate
		End Get
		Set(value As Nullable(Of DateTime))
			If Object.Equals(m_dLotImportedDate, value)=False Then
                m_dLotImportedDate = value
                m_blnIsDirty = True
                RaisePropertyChanged("LotImportedDate")
            End If
		End Set
	End Property


	''' <summary>
	''' An operator code of 0 is stored as a real value, distinct from Nothing.
	''' </summary>
	Public Property fldOperatorCode() As Nullable(Of Integer)
		Get
			Return m_intfldOperatorCode
		End Get
		Set(value As Nullable(Of Integer))
			If Object.Equals(m_intfldOperatorCode, value)=False Then
                m_intfldOperatorCode = value
                m_blnIsDirty = True
                RaisePropertyChanged("fldOperatorCode")
            End If
		End Set
	End Property


	''' <summary>
	''' ServiceOrderID and CarcaseOrderID are separate fields. Setting one never clears the other,
	''' so both can hold values at once.
	''' </summary>
	Public Property ServiceOrderID() As Nullable(Of Long)
		Get
			Return m_lngServiceOrderID
		End Get
		Set(value As Nullable(Of Long))
			If Object.Equals(m_lngServiceOrderID, value)=False Then
                m_lngServiceOrderID = value
                m_blnIsDirty = True
                RaisePropertyChanged("ServiceOrderID")
            End If
		End Set
	End Property


	Public Property CarcaseOrderID() As Nullable(Of Long)
		Get
			Return m_lngCarcaseOrderID
		End Get
		Set(value As Nullable(Of Long))
			If Object.Equals(m_lngCarcaseOrderID, value)=False Then
                m_lngCarcaseOrderID = value
                m_blnIsDirty = True
                RaisePropertyChanged("CarcaseOrderID")
            End If
		End Set
	End Property


	''' <summary>
	''' This follows the same string rules as the other text properties: the comparison is ordinal,
	''' Nothing differs from an empty string, and a real change sets the dirty flag and raises the
	''' event.
	''' </summary>
	Public Property ExternalID() As String
		Get
			Return m_strExternalID
		End Get
		Set(value As String)
			If Object.Equals(m_strExternalID, value)=False Then
                m_strExternalID = value
                m_blnIsDirty = True
                RaisePropertyChanged("ExternalID")
            End If
		End Set
	End Property

#End Region
End Class
