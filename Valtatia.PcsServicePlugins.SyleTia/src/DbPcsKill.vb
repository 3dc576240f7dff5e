' Holds one kill record as a bindable entity: static tables describe its 61 database columns,
' private fields hold the row's values, and properties expose those values to callers and
' data-binding. The three static arrays are parallel, so index i in EscapedSelectFields,
' FieldLengths and FieldPrecisions describes the same column, and the private fields follow the
' same column order. Each setter compares the incoming value with the stored one through
' Object.Equals and acts only on a real change. On a change it stores the value, sets the dirty
' flag (every setter except fldKillNumber's) and calls RaisePropertyChanged with the property's
' name. Assigning an equal value therefore leaves both the flag and listeners untouched.
Imports System.Data.SqlClient

Partial Public Class DbPcsKill
    Implements System.ComponentModel.INotifyPropertyChanged

#Region " Declarations "

    ''' <summary>
    ''' The standard timeout in milliseconds.  30000=30seconds.
    ''' </summary>
    Public Const SQLTIMEOUT As Integer = 30000

    '# Only used for the SQLBulkMerge engine.
    '# Used to flag that a record was modified or inserted during a merge.  If this value is 0, the record was not modifed in any manner.
    Protected Const BULK_MERGE_MODIFIED_FLAG_FIELD As String = "__MODIFIED__"

#End Region

#Region " Entity Field Lists "

    ''' <summary>
    ''' This array is a static set of escaped Select fields which contains all of the fields.
    ''' </summary>
    Public Shared ReadOnly EscapedSelectFields As String() = { _
     "[fldKillNumber]" _
     , "[fldKillNLISNo]" _
     , "[fldKillDate]" _
     , "[fldKillWeight]" _
     , "[fldKillFatScore]" _
     , "[fldOperatorCode]" _
     , "[fldKillNLISExported]" _
     , "[fldRFID]" _
     , "[fldGradeCode]" _
     , "[fldBruiseRight]" _
     , "[fldBruiseLeft]" _
     , "[fldBodyNo]" _
     , "[fldMSAOSS]" _
     , "[fldMSAFatDist]" _
     , "[fldMSAHumpHeight]" _
     , "[fldMSADNABarcode]" _
     , "[fldMSAMeatColour]" _
     , "[fldMSAPHU]" _
     , "[fldMSAAUSMB]" _
     , "[fldMSAMB]" _
     , "[fldKillTrim]" _
     , "[fldKillDentition]" _
     , "[fldKillNote]" _
     , "[fldPriceAdjust]" _
     , "[fldMuscleScore]" _
     , "[fldLotID]" _
     , "[fldKillRightSideWeight]" _
     , "[fldKillLeftSideWeight]" _
     , "[fldMSABoningGroup]" _
     , "[fldEarTag]" _
     , "[fldKillNLISUploadNo]" _
     , "[fldKillLeftCondemedReason]" _
     , "[fldKillLeftCondemed]" _
     , "[fldKillRightCondemedReason]" _
     , "[fldKillRightCondemed]" _
     , "[fldKillTailtag]" _
     , "[fldKillTareWeight]" _
     , "[fldKillDataModified]" _
     , "[fldMSAGradeCode]" _
     , "[fldMSARib]" _
     , "[fldMSARibFat]" _
     , "[fldMSAEMA]" _
     , "[fldMSAFatColour]" _
     , "[fldMSALoinTemp]" _
     , "[fldMSAGrader]" _
     , "[fldKillSex]" _
     , "[fldMSAChainNo]" _
     , "[fldMSAHidePullerDamage]" _
     , "[fldMSAFailMisc]" _
     , "[fldMSAButtShape]" _
     , "[fldMSAWeightClass]" _
     , "[fldMSAIndex]" _
     , "[fldMSAFatClass]" _
     , "[fldKillDamageNote]" _
     , "[fldKillDestinationID]" _
     , "[fldKillLiveWgt]" _
     , "[KillRFIDRight]" _
     , "[KillRFIDLeft]" _
     , "[fldKillStampHalal]" _
     , "[fldKillStampAA]" _
     , "[fldKillGroupCode]" _
     }

    ''' <summary>
    ''' Maximum length per column, indexed in the same order as EscapedSelectFields. Every
    ''' String-typed column has a number here, and Nothing appears only on numeric, date and
    ''' Boolean-typed columns. For example, index 22 is "[fldKillNote]" and holds 500, matching
    ''' FieldLength_fldKillNote. Adding, removing or reordering a column needs the same change in
    ''' all three arrays; otherwise a lookup by index returns another column's length.
    ''' </summary>
    Public Shared ReadOnly FieldLengths As Integer?() = { _
        Nothing, 50, Nothing, Nothing, Nothing, Nothing, Nothing, 50, 20, 5, _
        5, Nothing, Nothing, Nothing, Nothing, 50, 5, Nothing, Nothing, Nothing, _
        Nothing, Nothing, 500, Nothing, 10, Nothing, Nothing, Nothing, 5, 10, _
        16, 20, 1, 20, 1, 10, Nothing, Nothing, Nothing, Nothing, _
        Nothing, Nothing, Nothing, Nothing, 10, 3, Nothing, Nothing, Nothing, 1, _
        Nothing, Nothing, 2, 100, Nothing, 18, 50, 50, Nothing, Nothing, _
        50 _
    }

    ''' <summary>
    ''' Numeric precision per column, in the same index order. Only index 55, "[fldKillLiveWgt]",
    ''' carries a value (4), which FieldPrecision_fldKillLiveWgt repeats. That column is also the
    ''' only non-string one with a FieldLengths entry (18), so the two arrays together describe it
    ''' as 18 and 4.
    ''' </summary>
    Public Shared ReadOnly FieldPrecisions As Integer?() = { _
        Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, _
        Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, _
        Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, _
        Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, _
        Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, _
        Nothing, Nothing, Nothing, Nothing, Nothing, 4, Nothing, Nothing, Nothing, Nothing, _
        Nothing _
    }

    ''' <summary>
    ''' These named values repeat entries of FieldLengths so a caller can use one width without an
    ''' index lookup. Nothing ties them to the array, so a width changed in one place must be
    ''' changed in the other by hand.
    ''' </summary>
    Public Shared ReadOnly FieldLength_fldKillNLISNo As Integer = 50
    Public Shared ReadOnly FieldLength_fldRFID As Integer = 50
    Public Shared ReadOnly FieldLength_fldGradeCode As Integer = 20
    Public Shared ReadOnly FieldLength_fldBruiseRight As Integer = 5
    Public Shared ReadOnly FieldLength_fldBruiseLeft As Integer = 5
    Public Shared ReadOnly FieldLength_fldMSADNABarcode As Integer = 50
    Public Shared ReadOnly FieldLength_fldMSAMeatColour As Integer = 5
    Public Shared ReadOnly FieldLength_fldKillNote As Integer = 500
    Public Shared ReadOnly FieldLength_fldMuscleScore As Integer = 10
    Public Shared ReadOnly FieldLength_fldMSABoningGroup As Integer = 5
    Public Shared ReadOnly FieldLength_fldEarTag As Integer = 10
    Public Shared ReadOnly FieldLength_fldKillNLISUploadNo As Integer = 16
    Public Shared ReadOnly FieldLength_fldKillLeftCondemedReason As Integer = 20
    ''' <summary>
    ''' fldKillLeftCondemed and fldKillRightCondemed are stored as String fields, not Boolean?, with
    ''' a recorded width of one character each.
    ''' </summary>
    Public Shared ReadOnly FieldLength_fldKillLeftCondemed As Integer = 1
    Public Shared ReadOnly FieldLength_fldKillRightCondemedReason As Integer = 20
    Public Shared ReadOnly FieldLength_fldKillRightCondemed As Integer = 1
    Public Shared ReadOnly FieldLength_fldKillTailtag As Integer = 10
    Public Shared ReadOnly FieldLength_fldMSAGrader As Integer = 10
    Public Shared ReadOnly FieldLength_fldKillSex As Integer = 3
    Public Shared ReadOnly FieldLength_fldMSAButtShape As Integer = 1
    Public Shared ReadOnly FieldLength_fldMSAFatClass As Integer = 2
    Public Shared ReadOnly FieldLength_fldKillDamageNote As Integer = 100
    Public Shared ReadOnly FieldLength_fldKillLiveWgt As Integer = 18
    ''' <summary>
    ''' Pairs with FieldLength_fldKillLiveWgt above; it is the only precision constant because it is
    ''' the only column with a precision in FieldPrecisions.
    ''' </summary>
    Public Shared ReadOnly FieldPrecision_fldKillLiveWgt As Integer = 4
    Public Shared ReadOnly FieldLength_KillRFIDRight As Integer = 50
    Public Shared ReadOnly FieldLength_KillRFIDLeft As Integer = 50
    Public Shared ReadOnly FieldLength_fldKillGroupCode As Integer = 50

#End Region

#Region " Local Field Definitions "

    ''' <summary>
    ''' One backing field per column, in column order. The first five (kill number, date, weight,
    ''' fat score, operator code) are non-nullable, so a new instance starts with 0 or
    ''' Date.MinValue. The rest are Nullable or String and start as Nothing.
    ''' </summary>
    Private m_lngfldKillNumber As Long
    Private m_strfldKillNLISNo As String
    Private m_dfldKillDate As Date
    Private m_decfldKillWeight As Decimal
    Private m_shtfldKillFatScore As Int16
    Private m_shtfldOperatorCode As Int16
    Private m_blnfldKillNLISExported As Boolean? 'System.Nullable(Of Boolean)
    Private m_strfldRFID As String
    Private m_strfldGradeCode As String
    Private m_strfldBruiseRight As String
    Private m_strfldBruiseLeft As String
    Private m_intfldBodyNo As Integer?
    Private m_shtfldMSAOSS As Int16? 'System.Nullable(Of Int16)
    Private m_blnfldMSAFatDist As Boolean? 'System.Nullable(Of Boolean)
    Private m_shtfldMSAHumpHeight As Int16? 'System.Nullable(Of Int16)
    Private m_strfldMSADNABarcode As String
    Private m_strfldMSAMeatColour As String
    Private m_decfldMSAPHU As Decimal?
    Private m_decfldMSAAUSMB As Decimal?
    Private m_intfldMSAMB As Integer?
    Private m_intfldKillTrim As Integer?
    Private m_intfldKillDentition As Integer?
    Private m_strfldKillNote As String
    Private m_decfldPriceAdjust As Decimal?
    Private m_strfldMuscleScore As String
    Private m_lngfldLotID As Long?
    Private m_decfldKillRightSideWeight As Decimal?
    Private m_decfldKillLeftSideWeight As Decimal?
    Private m_strfldMSABoningGroup As String
    Private m_strfldEarTag As String
    Private m_strfldKillNLISUploadNo As String
    Private m_strfldKillLeftCondemedReason As String
    Private m_strfldKillLeftCondemed As String
    Private m_strfldKillRightCondemedReason As String
    Private m_strfldKillRightCondemed As String
    Private m_strfldKillTailtag As String
    Private m_decfldKillTareWeight As Decimal?
    Private m_blnfldKillDataModified As Boolean? 'System.Nullable(Of Boolean)
    Private m_shtfldMSAGradeCode As Int16? 'System.Nullable(Of Int16)
    Private m_shtfldMSARib As Int16? 'System.Nullable(Of Int16)
    Private m_shtfldMSARibFat As Int16? 'System.Nullable(Of Int16)
    Private m_shtfldMSAEMA As Int16? 'System.Nullable(Of Int16)
    Private m_shtfldMSAFatColour As Int16? 'System.Nullable(Of Int16)
    Private m_decfldMSALoinTemp As Decimal?
    Private m_strfldMSAGrader As String
    Private m_strfldKillSex As String
    Private m_intfldMSAChainNo As Integer?
    Private m_intfldMSAHidePullerDamage As Integer?
    Private m_intfldMSAFailMisc As Integer?
    Private m_strfldMSAButtShape As String
    Private m_intfldMSAWeightClass As Integer?
    Private m_intfldMSAIndex As Integer?
    Private m_strfldMSAFatClass As String
    Private m_strfldKillDamageNote As String
    Private m_lngfldKillDestinationID As Long?
    Private m_decfldKillLiveWgt As Decimal?
    Private m_strKillRFIDRight As String
    Private m_strKillRFIDLeft As String
    Private m_blnfldKillStampHalal As Boolean? 'System.Nullable(Of Boolean)
    Private m_blnfldKillStampAA As Boolean? 'System.Nullable(Of Boolean)
    Private m_strfldKillGroupCode As String

    Private m_blnIsNew As Boolean
    ''' <summary>
    ''' Set to True by every setter except fldKillNumber's, and only when the value actually
    ''' changes. No setter clears it.
    ''' </summary>
    Private m_blnIsDirty As Boolean

#End Region

#Region " Properties "

    ''' <summary>
    ''' Each setter raises this through RaisePropertyChanged, passing the property name as a string
    ''' literal. If a property is renamed, that literal must be renamed too, or bound listeners will
    ''' watch a name that no longer fires.
    ''' </summary>
    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Unlike every other setter, this one raises PropertyChanged without setting m_blnIsDirty.
    ''' Assigning only a new kill number therefore leaves the record's dirty state as it was.
    ''' </summary>
    Public Property fldKillNumber() As Long
        Get
            Return m_lngfldKillNumber
        End Get
        Set(ByVal value As Long)
            ' Object.Equals boxes both Long values and compares them by value. Assigning the
            ' number already held causes no event.
            If Not Object.Equals(m_lngfldKillNumber, value) Then
                m_lngfldKillNumber = value
                RaisePropertyChanged("fldKillNumber")
            End If
        End Set
    End Property

    Public Property fldKillNLISNo() As String
        Get
            Return m_strfldKillNLISNo
        End Get
        Set(ByVal value As String)
            ' String comparison here is exact and case-sensitive, and Nothing differs from an
            ' empty string. Going from Nothing to "" therefore marks the record dirty and raises
            ' the event. No length check is made, so a value longer than FieldLength_fldKillNLISNo
            ' (50) is stored as given.
            If Not Object.Equals(m_strfldKillNLISNo, value) Then
                m_strfldKillNLISNo = value
                m_blnIsDirty = True
                RaisePropertyChanged("fldKillNLISNo")
            End If
        End Set
    End Property

    Public Property fldKillDate() As Date
        Get
            Return m_dfldKillDate
        End Get
        Set(ByVal value As Date)
            ' DateTime equality compares ticks and ignores Kind. Assigning the same instant with a
            ' different Kind counts as no change, so the stored value keeps its original Kind.
            If Not Object.Equals(m_dfldKillDate, value) Then
                m_dfldKillDate = value
                m_blnIsDirty = True
                RaisePropertyChanged("fldKillDate")
            End If
        End Set
    End Property

    Public Property fldKillWeight() As Decimal
        Get
            Return m_decfldKillWeight
        End Get
        Set(ByVal value As Decimal)
            ' Decimal equality is numeric, so 12.5D and 12.50D compare equal. Assigning 12.50 over
            ' 12.5 raises nothing, and the stored value keeps the scale of 12.5.
            If Not Object.Equals(m_decfldKillWeight, value) Then
                m_decfldKillWeight = value
                m_blnIsDirty = True
                RaisePropertyChanged("fldKillWeight")
            End If
        End Set
    End Property

    Public Property fldKillFatScore() As Short
        Get
            Return m_shtfldKillFatScore
        End Get
        Set(ByVal value As Short)
            ' Short and Int16 are the same type, so this property matches its Int16 backing field
            ' exactly.
            If Not Object.Equals(m_shtfldKillFatScore, value) Then
                m_shtfldKillFatScore = value
                m_blnIsDirty = True
                RaisePropertyChanged("fldKillFatScore")
            End If
        End Set
    End Property

    Public Property fldOperatorCode() As Short
        Get
            Return m_shtfldOperatorCode
        End Get
        Set(ByVal value As Short)
            If Not Object.Equals(m_shtfldOperatorCode, value) Then
                m_shtfldOperatorCode = value
                m_blnIsDirty = True
                RaisePropertyChanged("fldOperatorCode")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Three states are kept: Nothing, True and False. Nothing to False counts as a change. Nothing
    ''' to Nothing boxes both sides to null, which Object.Equals treats as equal, so nothing is
    ''' raised.
    ''' </summary>
    Public Property fldKillNLISExported() As Boolean?
        Get
            Return m_blnfldKillNLISExported
        End Get
        Set(ByVal value As Boolean?)
            If Not Object.Equals(m_blnfldKillNLISExported, value) Then
                m_blnfldKillNLISExported = value
                m_blnIsDirty = True
                RaisePropertyChanged("fldKillNLISExported")
            End If
        End Set
    End Property

    Public Property fldRFID() As String
        Get
            Return m_strfldRFID
        End Get
        Set(ByVal value As String)
            If Not Object.Equals(m_strfldRFID, value) Then
                m_strfldRFID = value
                m_blnIsDirty = True
                RaisePropertyChanged("fldRFID")
            End If
        End Set
    End Property

    Public Property fldGradeCode() As String
        Get
            Return m_strfldGradeCode
        End Get
        Set(ByVal value As String)
            If Not Object.Equals(m_strfldGradeCode, value) Then
                m_strfldGradeCode = value
                m_blnIsDirty = True
                RaisePropertyChanged("fldGradeCode")
            End If
        End Set
    End Property

    Public Property fldBruiseRight() As String
        Get
            Return m_strfldBruiseRight
        End Get
        Set(ByVal value As String)
            If Not Object.Equals(m_strfldBruiseRight, value) Then
                m_strfldBruiseRight = value
                m_blnIsDirty = True
                RaisePropertyChanged("fldBruiseRight")
            End If
        End Set
    End Property

    Public Property fldBruiseLeft() As String
        Get
            Return m_strfldBruiseLeft
        End Get
        Set(ByVal value As String)
            If Not Object.Equals(m_strfldBruiseLeft, value) Then
                m_strfldBruiseLeft = value
                m_blnIsDirty = True
                RaisePropertyChanged("fldBruiseLeft")
            End If
        End Set
    End Property

    Public Property fldBodyNo() As Integer?
        Get
            Return m_intfldBodyNo
        End Get
        Set(ByVal value As Integer?)
            ' A nullable Integer boxes to null when empty, so clearing 0 to Nothing, or filling
            ' Nothing with 0, is a change and marks the record dirty.
            If Not Object.Equals(m_intfldBodyNo, value) Then
                m_intfldBodyNo = value
                m_blnIsDirty = True
                RaisePropertyChanged("fldBodyNo")
            End If
        End Set
    End Property

    Public Property fldMSAOSS() As Short?
        Get
            Return m_shtfldMSAOSS
        End Get
        Set(ByVal value As Short?)
            If Not Object.Equals(m_shtfldMSAOSS, value) Then
                m_shtfldMSAOSS = value
                m_blnIsDirty = True
                RaisePropertyChanged("fldMSAOSS")
            End If
        End Set
    End Property

    Public Property fldMSAFatDist() As Boolean?
        Get
            Return m_blnfldMSAFatDist
        End Get
        Set(ByVal value As Boolean?)
            If Not Object.Equals(m_blnfldMSAFatDist, value) Then
                m_blnfldMSAFatDist = value
                m_blnIsDirty = True
                RaisePropertyChanged("fldMSAFatDist")
            End If
        End Set
    End Property

    Public Property fldMSAHumpHeight() As Short?
        Get
            Return m_shtfldMSAHumpHeight
        End Get
        Set(ByVal value As Short?)
            If Not Object.Equals(m_shtfldMSAHumpHeight, value) Then
                m_shtfldMSAHumpHeight = value
                m_blnIsDirty = True
                RaisePropertyChanged("fldMSAHumpHeight")
            End If
        End Set
    End Property

    Public Property fldMSADNABarcode() As String
        Get
            Return m_strfldMSADNABarcode
        End Get
        Set(ByVal value As String)
            If Not Object.Equals(m_strfldMSADNABarcode, value) Then
                m_strfldMSADNABarcode = value
                m_blnIsDirty = True
                RaisePropertyChanged("fldMSADNABarcode")
            End If
        End Set
    End Property

    Public Property fldMSAMeatColour() As String
        Get
            Return m_strfldMSAMeatColour
        End Get
        Set(ByVal value As String)
            If Not Object.Equals(m_strfldMSAMeatColour, value) Then
                m_strfldMSAMeatColour = value
                m_blnIsDirty = True
                RaisePropertyChanged("fldMSAMeatColour")
            End If
        End Set
    End Property

    Public Property fldMSAPHU() As Decimal?
        Get
            Return m_decfldMSAPHU
        End Get
        Set(ByVal value As Decimal?)
            ' When both sides hold values, the numeric Decimal comparison applies here too. A
            ' value differing only in trailing zeros is ignored.
            If Not Object.Equals(m_decfldMSAPHU, value) Then
                m_decfldMSAPHU = value
                m_blnIsDirty = True
                RaisePropertyChanged("fldMSAPHU")
            End If
        End Set
    End Property

    Public Property fldMSAAUSMB() As Decimal?
        Get
            Return m_decfldMSAAUSMB
        End Get
        Set(ByVal value As Decimal?)
            If Not Object.Equals(m_decfldMSAAUSMB, value) Then
                m_decfldMSAAUSMB = value
                m_blnIsDirty = True
                RaisePropertyChanged("fldMSAAUSMB")
            End If
        End Set
    End Property

    Public Property fldMSAMB() As Integer?
        Get
            Return m_intfldMSAMB
        End Get
        Set(ByVal value As Integer?)
            If Not Object.Equals(m_intfldMSAMB, value) Then
                m_intfldMSAMB = value
                m_blnIsDirty = True
                RaisePropertyChanged("fldMSAMB")
            End If
        End Set
    End Property

    Public Property fldKillTrim() As Integer?
        Get
            Return m_intfldKillTrim
        End Get
        Set(ByVal value As Integer?)
            ' Each property follows the same shape: compare, store, set m_blnIsDirty, raise with
            ' the exact property name. A new column added here needs that pattern plus matching
            ' entries in EscapedSelectFields, FieldLengths and FieldPrecisions at the same index.
            If Not Object.Equals(m_intfldKillTrim, value) Then
                m_intfldKillTrim = value
                m_blnIsDirty = True
                RaisePropertyChanged("fldKillTrim")
            End If
        End Set
    End Property

#End Region

End Class
