' Maps one kill record row to an object whose editable fields are exposed as change-notifying
' properties, and builds instances either empty for a new record or from a data reader row. Each
' setter compares the incoming value with its backing field. Only on a real change does it store
' the value, set the shared dirty flag and raise a change notification carrying the property's
' name. The reader constructor fills backing fields directly by column ordinal 0 to 60, so a
' loaded object starts neither dirty nor new and raises no notifications. The query feeding that
' reader must return its columns in exactly that order.
Imports System.Data.SqlClient

Partial Public Class DbPcsKill
	Implements ComponentModel.INotifyPropertyChanged

#Region "   Public properties used as object interface to relate to database structure"

	''' <summary>
	''' Every property below follows the same pattern: the getter returns the backing field
	''' unchanged, and the setter writes it only when the value differs. Writing an equal value
	''' leaves the dirty flag and listeners untouched, so repeated assignment from a bound control
	''' does not mark the record as changed.
	''' </summary>
	Public Property fldKillDentition As Integer?
		Get
			Return Me.m_intfldKillDentition
		End Get
		Set
			' Object.Equals compares the boxed nullable values. Nothing against Nothing counts as
			' equal and skips the update, while 5 against Nothing or Nothing against 5 counts as a
			' change.
			If Not Object.Equals(Me.m_intfldKillDentition, Value) Then
				Me.m_intfldKillDentition = Value
				' The dirty flag is only ever set here, never cleared. Changing a value from 3 to
				' 4 and back to 3 leaves the record dirty and raises two notifications, even
				' though the final value matches the loaded one.
				Me.m_blnIsDirty = True
				' The notification carries the property name as a literal string. It must match
				' the property name exactly for bound listeners to refresh, so renaming the
				' property means editing this string as well.
				Me.RaisePropertyChanged("fldKillDentition")
			End If
		End Set
	End Property

	Public Property fldKillNote As String
		Get
			Return Me.m_strfldKillNote
		End Get
		Set
			' For strings the comparison is ordinal and case-sensitive, so changing "abc" to "ABC"
			' counts as a change. Nothing and an empty string are also treated as different
			' values.
			If Not Object.Equals(Me.m_strfldKillNote, Value) Then
				Me.m_strfldKillNote = Value
				Me.m_blnIsDirty = True
				Me.RaisePropertyChanged("fldKillNote")
			End If
		End Set
	End Property

	Public Property fldPriceAdjust As Decimal?
		Get
			Return Me.m_decfldPriceAdjust
		End Get
		Set
			' Decimal equality compares numeric value and ignores scale, so setting 1.00 over a
			' stored 1.0 is not a change and does not mark the record dirty.
			If Not Object.Equals(Me.m_decfldPriceAdjust, Value) Then
				Me.m_decfldPriceAdjust = Value
				Me.m_blnIsDirty = True
				Me.RaisePropertyChanged("fldPriceAdjust")
			End If
		End Set
	End Property

	Public Property fldMuscleScore As String
		Get
			Return Me.m_strfldMuscleScore
		End Get
		Set
			If Not Object.Equals(Me.m_strfldMuscleScore, Value) Then
				Me.m_strfldMuscleScore = Value
				Me.m_blnIsDirty = True
				Me.RaisePropertyChanged("fldMuscleScore")
			End If
		End Set
	End Property

	''' <summary>
	''' A Long? compared with a Long? holding the same number is equal. Assigning 42 over a stored
	''' 42 therefore leaves the record clean.
	''' </summary>
	Public Property fldLotID As Long?
		Get
			Return Me.m_lngfldLotID
		End Get
		Set
			If Not Object.Equals(Me.m_lngfldLotID, Value) Then
				Me.m_lngfldLotID = Value
				Me.m_blnIsDirty = True
				Me.RaisePropertyChanged("fldLotID")
			End If
		End Set
	End Property

	Public Property fldKillRightSideWeight As Decimal?
		Get
			Return Me.m_decfldKillRightSideWeight
		End Get
		Set
			If Not Object.Equals(Me.m_decfldKillRightSideWeight, Value) Then
				Me.m_decfldKillRightSideWeight = Value
				Me.m_blnIsDirty = True
				Me.RaisePropertyChanged("fldKillRightSideWeight")
			End If
		End Set
	End Property

	Public Property fldKillLeftSideWeight As Decimal?
		Get
			Return Me.m_decfldKillLeftSideWeight
		End Get
		Set
			If Not Object.Equals(Me.m_decfldKillLeftSideWeight, Value) Then
				Me.m_decfldKillLeftSideWeight = Value
				Me.m_blnIsDirty = True
				Me.RaisePropertyChanged("fldKillLeftSideWeight")
			End If
		End Set
	End Property

	Public Property fldMSABoningGroup As String
		Get
			Return Me.m_strfldMSABoningGroup
		End Get
		Set
			If Not Object.Equals(Me.m_strfldMSABoningGroup, Value) Then
				Me.m_strfldMSABoningGroup = Value
				Me.m_blnIsDirty = True
				Me.RaisePropertyChanged("fldMSABoningGroup")
			End If
		End Set
	End Property

	Public Property fldEarTag As String
		Get
			Return Me.m_strfldEarTag
		End Get
		Set
			If Not Object.Equals(Me.m_strfldEarTag, Value) Then
				Me.m_strfldEarTag = Value
				Me.m_blnIsDirty = True
				Me.RaisePropertyChanged("fldEarTag")
			End If
		End Set
	End Property

	Public Property fldKillNLISUploadNo As String
		Get
			Return Me.m_strfldKillNLISUploadNo
		End Get
		Set
			If Not Object.Equals(Me.m_strfldKillNLISUploadNo, Value) Then
				Me.m_strfldKillNLISUploadNo = Value
				Me.m_blnIsDirty = True
				Me.RaisePropertyChanged("fldKillNLISUploadNo")
			End If
		End Set
	End Property

	''' <summary>
	''' The left and right condemned-reason and condemned pairs are independent string properties.
	''' Setting one side does not touch the other side or either reason field.
	''' </summary>
	Public Property fldKillLeftCondemedReason As String
		Get
			Return Me.m_strfldKillLeftCondemedReason
		End Get
		Set
			If Not Object.Equals(Me.m_strfldKillLeftCondemedReason, Value) Then
				Me.m_strfldKillLeftCondemedReason = Value
				Me.m_blnIsDirty = True
				Me.RaisePropertyChanged("fldKillLeftCondemedReason")
			End If
		End Set
	End Property

	Public Property fldKillLeftCondemed As String
		Get
			Return Me.m_strfldKillLeftCondemed
		End Get
		Set
			If Not Object.Equals(Me.m_strfldKillLeftCondemed, Value) Then
				Me.m_strfldKillLeftCondemed = Value
				Me.m_blnIsDirty = True
				Me.RaisePropertyChanged("fldKillLeftCondemed")
			End If
		End Set
	End Property

	Public Property fldKillRightCondemedReason As String
		Get
			Return Me.m_strfldKillRightCondemedReason
		End Get
		Set
			If Not Object.Equals(Me.m_strfldKillRightCondemedReason, Value) Then
				Me.m_strfldKillRightCondemedReason = Value
				Me.m_blnIsDirty = True
				Me.RaisePropertyChanged("fldKillRightCondemedReason")
			End If
		End Set
	End Property

	Public Property fldKillRightCondemed As String
		Get
			Return Me.m_strfldKillRightCondemed
		End Get
		Set
			If Not Object.Equals(Me.m_strfldKillRightCondemed, Value) Then
				Me.m_strfldKillRightCondemed = Value
				Me.m_blnIsDirty = True
				Me.RaisePropertyChanged("fldKillRightCondemed")
			End If
		End Set
	End Property

	Public Property fldKillTailtag As String
		Get
			Return Me.m_strfldKillTailtag
		End Get
		Set
			If Not Object.Equals(Me.m_strfldKillTailtag, Value) Then
				Me.m_strfldKillTailtag = Value
				Me.m_blnIsDirty = True
				Me.RaisePropertyChanged("fldKillTailtag")
			End If
		End Set
	End Property

	''' <summary>
	''' Tare weight is stored as entered. Nothing here relates it to the side weights or to live
	''' weight, so any derived totals must be computed by callers.
	''' </summary>
	Public Property fldKillTareWeight As Decimal?
		Get
			Return Me.m_decfldKillTareWeight
		End Get
		Set
			If Not Object.Equals(Me.m_decfldKillTareWeight, Value) Then
				Me.m_decfldKillTareWeight = Value
				Me.m_blnIsDirty = True
				Me.RaisePropertyChanged("fldKillTareWeight")
			End If
		End Set
	End Property

	''' <summary>
	''' A Boolean? holds three states. Nothing and False are different values, so setting False over
	''' a Nothing loaded from the database marks the record dirty and raises the notification.
	''' </summary>
	Public Property fldKillDataModified As Boolean?
		Get
			Return Me.m_blnfldKillDataModified
		End Get
		Set
			' This property is an ordinary field like the others. Assigning it raises its own
			' notification and sets the dirty flag, but the dirty flag never sets it in return.
			If Not Object.Equals(Me.m_blnfldKillDataModified, Value) Then
				Me.m_blnfldKillDataModified = Value
				Me.m_blnIsDirty = True
				Me.RaisePropertyChanged("fldKillDataModified")
			End If
		End Set
	End Property

	''' <summary>
	''' The Short? MSA fields accept any Short value or Nothing. No range check is made here, so
	''' out-of-range grading values pass straight through to the backing field.
	''' </summary>
	Public Property fldMSAGradeCode As Short?
		Get
			Return Me.m_shtfldMSAGradeCode
		End Get
		Set
			If Not Object.Equals(Me.m_shtfldMSAGradeCode, Value) Then
				Me.m_shtfldMSAGradeCode = Value
				Me.m_blnIsDirty = True
				Me.RaisePropertyChanged("fldMSAGradeCode")
			End If
		End Set
	End Property

	Public Property fldMSARib As Short?
		Get
			Return Me.m_shtfldMSARib
		End Get
		Set
			If Not Object.Equals(Me.m_shtfldMSARib, Value) Then
				Me.m_shtfldMSARib = Value
				Me.m_blnIsDirty = True
				Me.RaisePropertyChanged("fldMSARib")
			End If
		End Set
	End Property

	Public Property fldMSARibFat As Short?
		Get
			Return Me.m_shtfldMSARibFat
		End Get
		Set
			If Not Object.Equals(Me.m_shtfldMSARibFat, Value) Then
				Me.m_shtfldMSARibFat = Value
				Me.m_blnIsDirty = True
				Me.RaisePropertyChanged("fldMSARibFat")
			End If
		End Set
	End Property

	Public Property fldMSAEMA As Short?
		Get
			Return Me.m_shtfldMSAEMA
		End Get
		Set
			If Not Object.Equals(Me.m_shtfldMSAEMA, Value) Then
				Me.m_shtfldMSAEMA = Value
				Me.m_blnIsDirty = True
				Me.RaisePropertyChanged("fldMSAEMA")
			End If
		End Set
	End Property

	Public Property fldMSAFatColour As Short?
		Get
			Return Me.m_shtfldMSAFatColour
		End Get
		Set
			If Not Object.Equals(Me.m_shtfldMSAFatColour, Value) Then
				Me.m_shtfldMSAFatColour = Value
				Me.m_blnIsDirty = True
				Me.RaisePropertyChanged("fldMSAFatColour")
			End If
		End Set
	End Property

	''' <summary>
	''' Loin temperature is a Decimal?, so the scale rule above applies: 4.5 and 4.50 compare equal.
	''' </summary>
	Public Property fldMSALoinTemp As Decimal?
		Get
			Return Me.m_decfldMSALoinTemp
		End Get
		Set
			If Not Object.Equals(Me.m_decfldMSALoinTemp, Value) Then
				Me.m_decfldMSALoinTemp = Value
				Me.m_blnIsDirty = True
				Me.RaisePropertyChanged("fldMSALoinTemp")
			End If
		End Set
	End Property

	Public Property fldMSAGrader As String
		Get
			Return Me.m_strfldMSAGrader
		End Get
		Set
			If Not Object.Equals(Me.m_strfldMSAGrader, Value) Then
				Me.m_strfldMSAGrader = Value
				Me.m_blnIsDirty = True
				Me.RaisePropertyChanged("fldMSAGrader")
			End If
		End Set
	End Property

	Public Property fldKillSex As String
		Get
			Return Me.m_strfldKillSex
		End Get
		Set
			If Not Object.Equals(Me.m_strfldKillSex, Value) Then
				Me.m_strfldKillSex = Value
				Me.m_blnIsDirty = True
				Me.RaisePropertyChanged("fldKillSex")
			End If
		End Set
	End Property

	Public Property fldMSAChainNo As Integer?
		Get
			Return Me.m_intfldMSAChainNo
		End Get
		Set
			If Not Object.Equals(Me.m_intfldMSAChainNo, Value) Then
				Me.m_intfldMSAChainNo = Value
				Me.m_blnIsDirty = True
				Me.RaisePropertyChanged("fldMSAChainNo")
			End If
		End Set
	End Property

	Public Property fldMSAHidePullerDamage As Integer?
		Get
			Return Me.m_intfldMSAHidePullerDamage
		End Get
		Set
			If Not Object.Equals(Me.m_intfldMSAHidePullerDamage, Value) Then
				Me.m_intfldMSAHidePullerDamage = Value
				Me.m_blnIsDirty = True
				Me.RaisePropertyChanged("fldMSAHidePullerDamage")
			End If
		End Set
	End Property

	Public Property fldMSAFailMisc As Integer?
		Get
			Return Me.m_intfldMSAFailMisc
		End Get
		Set
			If Not Object.Equals(Me.m_intfldMSAFailMisc, Value) Then
				Me.m_intfldMSAFailMisc = Value
				Me.m_blnIsDirty = True
				Me.RaisePropertyChanged("fldMSAFailMisc")
			End If
		End Set
	End Property

	Public Property fldMSAButtShape As String
		Get
			Return Me.m_strfldMSAButtShape
		End Get
		Set
			If Not Object.Equals(Me.m_strfldMSAButtShape, Value) Then
				Me.m_strfldMSAButtShape = Value
				Me.m_blnIsDirty = True
				Me.RaisePropertyChanged("fldMSAButtShape")
			End If
		End Set
	End Property

	Public Property fldMSAWeightClass As Integer?
		Get
			Return Me.m_intfldMSAWeightClass
		End Get
		Set
			If Not Object.Equals(Me.m_intfldMSAWeightClass, Value) Then
				Me.m_intfldMSAWeightClass = Value
				Me.m_blnIsDirty = True
				Me.RaisePropertyChanged("fldMSAWeightClass")
			End If
		End Set
	End Property

	Public Property fldMSAIndex As Integer?
		Get
			Return Me.m_intfldMSAIndex
		End Get
		Set
			If Not Object.Equals(Me.m_intfldMSAIndex, Value) Then
				Me.m_intfldMSAIndex = Value
				Me.m_blnIsDirty = True
				Me.RaisePropertyChanged("fldMSAIndex")
			End If
		End Set
	End Property

	Public Property fldMSAFatClass As String
		Get
			Return Me.m_strfldMSAFatClass
		End Get
		Set
			If Not Object.Equals(Me.m_strfldMSAFatClass, Value) Then
				Me.m_strfldMSAFatClass = Value
				Me.m_blnIsDirty = True
				Me.RaisePropertyChanged("fldMSAFatClass")
			End If
		End Set
	End Property

	Public Property fldKillDamageNote As String
		Get
			Return Me.m_strfldKillDamageNote
		End Get
		Set
			If Not Object.Equals(Me.m_strfldKillDamageNote, Value) Then
				Me.m_strfldKillDamageNote = Value
				Me.m_blnIsDirty = True
				Me.RaisePropertyChanged("fldKillDamageNote")
			End If
		End Set
	End Property

	Public Property fldKillDestinationID As Long?
		Get
			Return Me.m_lngfldKillDestinationID
		End Get
		Set
			If Not Object.Equals(Me.m_lngfldKillDestinationID, Value) Then
				Me.m_lngfldKillDestinationID = Value
				Me.m_blnIsDirty = True
				Me.RaisePropertyChanged("fldKillDestinationID")
			End If
		End Set
	End Property

	Public Property fldKillLiveWgt As Decimal?
		Get
			Return Me.m_decfldKillLiveWgt
		End Get
		Set
			If Not Object.Equals(Me.m_decfldKillLiveWgt, Value) Then
				Me.m_decfldKillLiveWgt = Value
				Me.m_blnIsDirty = True
				Me.RaisePropertyChanged("fldKillLiveWgt")
			End If
		End Set
	End Property

	''' <summary>
	''' This property and the next lack the fld prefix used elsewhere, and the notification name
	''' follows the property as written. Listeners must subscribe to "KillRFIDRight" and
	''' "KillRFIDLeft".
	''' </summary>
	Public Property KillRFIDRight As String
		Get
			Return Me.m_strKillRFIDRight
		End Get
		Set
			If Not Object.Equals(Me.m_strKillRFIDRight, Value) Then
				Me.m_strKillRFIDRight = Value
				Me.m_blnIsDirty = True
				Me.RaisePropertyChanged("KillRFIDRight")
			End If
		End Set
	End Property

	Public Property KillRFIDLeft As String
		Get
			Return Me.m_strKillRFIDLeft
		End Get
		Set
			If Not Object.Equals(Me.m_strKillRFIDLeft, Value) Then
				Me.m_strKillRFIDLeft = Value
				Me.m_blnIsDirty = True
				Me.RaisePropertyChanged("KillRFIDLeft")
			End If
		End Set
	End Property

	Public Property fldKillStampHalal As Boolean?
		Get
			Return Me.m_blnfldKillStampHalal
		End Get
		Set
			If Not Object.Equals(Me.m_blnfldKillStampHalal, Value) Then
				Me.m_blnfldKillStampHalal = Value
				Me.m_blnIsDirty = True
				Me.RaisePropertyChanged("fldKillStampHalal")
			End If
		End Set
	End Property

	Public Property fldKillStampAA As Boolean?
		Get
			Return Me.m_blnfldKillStampAA
		End Get
		Set
			If Not Object.Equals(Me.m_blnfldKillStampAA, Value) Then
				Me.m_blnfldKillStampAA = Value
				Me.m_blnIsDirty = True
				Me.RaisePropertyChanged("fldKillStampAA")
			End If
		End Set
	End Property

	''' <summary>
	''' Group code is the last property and maps to the last reader column, ordinal 60.
	''' </summary>
	Public Property fldKillGroupCode As String
		Get
			Return Me.m_strfldKillGroupCode
		End Get
		Set
			If Not Object.Equals(Me.m_strfldKillGroupCode, Value) Then
				Me.m_strfldKillGroupCode = Value
				Me.m_blnIsDirty = True
				Me.RaisePropertyChanged("fldKillGroupCode")
			End If
		End Set
	End Property

#End Region

#Region "   Constructor for new record and constructor/destructor for loading data during construction"

	''' <summary>
	''' A new record starts with every backing field at its default, so nullable fields and strings
	''' are Nothing. It is flagged new but not dirty; the dirty flag becomes True only after a
	''' setter receives a differing value.
	''' </summary>
	Public Sub New()
		Me.m_blnIsNew = True
	End Sub

	''' <summary>
	''' The reader must already be positioned on a row, meaning Read returned True, before this
	''' runs; otherwise accessing Item throws. Fields are assigned directly rather than through the
	''' properties, so loading raises no notifications and leaves both the new and dirty flags
	''' False.
	''' </summary>
	Protected Sub New(drReader As SqlDataReader)
		' Ordinals 0, 2, 3, 4, 5, 8, 9 and 10 are converted without an IsDBNull check. A NULL in
		' any of those columns makes the conversion throw InvalidCastException, so the query must
		' return non-null values there.
		Me.m_lngfldKillNumber = CLng(drReader.Item(0))
		' If returns Object here, either Nothing or the column value, and CStr passes Nothing
		' through unchanged. A NULL column therefore becomes a Nothing string rather than an empty
		' string.
		Me.m_strfldKillNLISNo = CStr(If(drReader.IsDBNull(1), Nothing, drReader.Item(1)))
		Me.m_dfldKillDate = CDate(drReader.Item(2))
		Me.m_decfldKillWeight = CDec(drReader.Item(3))
		Me.m_shtfldKillFatScore = CShort(drReader.Item(4))
		Me.m_shtfldOperatorCode = CShort(drReader.Item(5))
		' The explicit cast to Boolean? is required. Without it, If would infer Boolean from the
		' CBool branch and turn Nothing into False, losing the distinction between a NULL column
		' and a stored false.
		Me.m_blnfldKillNLISExported = If(drReader.IsDBNull(6), CType(Nothing, Boolean?), CBool(drReader.Item(6)))
		Me.m_strfldRFID = CStr(If(drReader.IsDBNull(7), Nothing, drReader.Item(7)))
		Me.m_strfldGradeCode = CStr(drReader.Item(8))
		Me.m_strfldBruiseRight = CStr(drReader.Item(9))
		Me.m_strfldBruiseLeft = CStr(drReader.Item(10))
		' The same typed-Nothing cast keeps a NULL body number as Nothing instead of collapsing it
		' to 0.
		Me.m_intfldBodyNo = If(drReader.IsDBNull(11), CType(Nothing, Integer?), CInt(drReader.Item(11)))
		Me.m_shtfldMSAOSS = If(drReader.IsDBNull(12), CType(Nothing, Short?), CShort(drReader.Item(12)))
		Me.m_blnfldMSAFatDist = If(drReader.IsDBNull(13), CType(Nothing, Boolean?), CBool(drReader.Item(13)))
		Me.m_shtfldMSAHumpHeight = If(drReader.IsDBNull(14), CType(Nothing, Short?), CShort(drReader.Item(14)))
		Me.m_strfldMSADNABarcode = CStr(If(drReader.IsDBNull(15), Nothing, drReader.Item(15)))
		Me.m_strfldMSAMeatColour = CStr(If(drReader.IsDBNull(16), Nothing, drReader.Item(16)))
		Me.m_decfldMSAPHU = If(drReader.IsDBNull(17), CType(Nothing, Decimal?), CDec(drReader.Item(17)))
		Me.m_decfldMSAAUSMB = If(drReader.IsDBNull(18), CType(Nothing, Decimal?), CDec(drReader.Item(18)))
		Me.m_intfldMSAMB = If(drReader.IsDBNull(19), CType(Nothing, Integer?), CInt(drReader.Item(19)))
		Me.m_intfldKillTrim = If(drReader.IsDBNull(20), CType(Nothing, Integer?), CInt(drReader.Item(20)))
		' From ordinal 21 to 60 the columns follow the same order as the properties declared
		' above. Column 21 feeds fldKillDentition, column 22 feeds fldKillNote, and so on, so
		' inserting a column means shifting every later ordinal in both the query and these lines.
		Me.m_intfldKillDentition = If(drReader.IsDBNull(21), CType(Nothing, Integer?), CInt(drReader.Item(21)))
		Me.m_strfldKillNote = CStr(If(drReader.IsDBNull(22), Nothing, drReader.Item(22)))
		Me.m_decfldPriceAdjust = If(drReader.IsDBNull(23), CType(Nothing, Decimal?), CDec(drReader.Item(23)))
		Me.m_strfldMuscleScore = CStr(If(drReader.IsDBNull(24), Nothing, drReader.Item(24)))
		Me.m_lngfldLotID = If(drReader.IsDBNull(25), CType(Nothing, Long?), CLng(drReader.Item(25)))
		Me.m_decfldKillRightSideWeight = If(drReader.IsDBNull(26), CType(Nothing, Decimal?), CDec(drReader.Item(26)))
		Me.m_decfldKillLeftSideWeight = If(drReader.IsDBNull(27), CType(Nothing, Decimal?), CDec(drReader.Item(27)))
		Me.m_strfldMSABoningGroup = CStr(If(drReader.IsDBNull(28), Nothing, drReader.Item(28)))
		Me.m_strfldEarTag = CStr(If(drReader.IsDBNull(29), Nothing, drReader.Item(29)))
		Me.m_strfldKillNLISUploadNo = CStr(If(drReader.IsDBNull(30), Nothing, drReader.Item(30)))
		Me.m_strfldKillLeftCondemedReason = CStr(If(drReader.IsDBNull(31), Nothing, drReader.Item(31)))
		Me.m_strfldKillLeftCondemed = CStr(If(drReader.IsDBNull(32), Nothing, drReader.Item(32)))
		Me.m_strfldKillRightCondemedReason = CStr(If(drReader.IsDBNull(33), Nothing, drReader.Item(33)))
		Me.m_strfldKillRightCondemed = CStr(If(drReader.IsDBNull(34), Nothing, drReader.Item(34)))
		Me.m_strfldKillTailtag = CStr(If(drReader.IsDBNull(35), Nothing, drReader.Item(35)))
		Me.m_decfldKillTareWeight = If(drReader.IsDBNull(36), CType(Nothing, Decimal?), CDec(drReader.Item(36)))
		' A stored data-modified value of true is loaded as-is and does not set the dirty flag, so
		' a freshly loaded record reports clean regardless of this column.
		Me.m_blnfldKillDataModified = If(drReader.IsDBNull(37), CType(Nothing, Boolean?), CBool(drReader.Item(37)))
		Me.m_shtfldMSAGradeCode = If(drReader.IsDBNull(38), CType(Nothing, Short?), CShort(drReader.Item(38)))
		Me.m_shtfldMSARib = If(drReader.IsDBNull(39), CType(Nothing, Short?), CShort(drReader.Item(39)))
		Me.m_shtfldMSARibFat = If(drReader.IsDBNull(40), CType(Nothing, Short?), CShort(drReader.Item(40)))
		Me.m_shtfldMSAEMA = If(drReader.IsDBNull(41), CType(Nothing, Short?), CShort(drReader.Item(41)))
		Me.m_shtfldMSAFatColour = If(drReader.IsDBNull(42), CType(Nothing, Short?), CShort(drReader.Item(42)))
		Me.m_decfldMSALoinTemp = If(drReader.IsDBNull(43), CType(Nothing, Decimal?), CDec(drReader.Item(43)))
		Me.m_strfldMSAGrader = CStr(If(drReader.IsDBNull(44), Nothing, drReader.Item(44)))
		Me.m_strfldKillSex = CStr(If(drReader.IsDBNull(45), Nothing, drReader.Item(45)))
		Me.m_intfldMSAChainNo = If(drReader.IsDBNull(46), CType(Nothing, Integer?), CInt(drReader.Item(46)))
		Me.m_intfldMSAHidePullerDamage = If(drReader.IsDBNull(47), CType(Nothing, Integer?), CInt(drReader.Item(47)))
		Me.m_intfldMSAFailMisc = If(drReader.IsDBNull(48), CType(Nothing, Integer?), CInt(drReader.Item(48)))
		Me.m_strfldMSAButtShape = CStr(If(drReader.IsDBNull(49), Nothing, drReader.Item(49)))
		Me.m_intfldMSAWeightClass = If(drReader.IsDBNull(50), CType(Nothing, Integer?), CInt(drReader.Item(50)))
		Me.m_intfldMSAIndex = If(drReader.IsDBNull(51), CType(Nothing, Integer?), CInt(drReader.Item(51)))
		Me.m_strfldMSAFatClass = CStr(If(drReader.IsDBNull(52), Nothing, drReader.Item(52)))
		Me.m_strfldKillDamageNote = CStr(If(drReader.IsDBNull(53), Nothing, drReader.Item(53)))
		' The destination ID uses a typed Nothing cast to Long?, so a NULL column stays Nothing
		' rather than becoming 0.
		Me.m_lngfldKillDestinationID = If(drReader.IsDBNull(54), CType(Nothing, Long?), CLng(drReader.Item(54)))
		Me.m_decfldKillLiveWgt = If(drReader.IsDBNull(55), CType(Nothing, Decimal?), CDec(drReader.Item(55)))
		Me.m_strKillRFIDRight = CStr(If(drReader.IsDBNull(56), Nothing, drReader.Item(56)))
		Me.m_strKillRFIDLeft = CStr(If(drReader.IsDBNull(57), Nothing, drReader.Item(57)))
		Me.m_blnfldKillStampHalal = If(drReader.IsDBNull(58), CType(Nothing, Boolean?), CBool(drReader.Item(58)))
		Me.m_blnfldKillStampAA = If(drReader.IsDBNull(59), CType(Nothing, Boolean?), CBool(drReader.Item(59)))
		' Ordinal 60 is the highest read, so the reader must supply at least 61 columns. A shorter
		' result set makes this access throw IndexOutOfRangeException.
		Me.m_strfldKillGroupCode = CStr(If(drReader.IsDBNull(60), Nothing, drReader.Item(60)))
	End Sub

#End Region

End Class
