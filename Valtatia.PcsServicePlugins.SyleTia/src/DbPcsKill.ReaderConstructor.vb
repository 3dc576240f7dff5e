' Builds a DbPcsKill from the current row of a SqlDataReader and provides the helper that raises
' PropertyChanged for the class's INotifyPropertyChanged contract. The constructor takes a
' DbPcsKill.Ordinals object holding one column position per field. It copies each column whose
' position is present straight into its backing field, so a result set that selects only some
' columns still yields an object, with the missing fields left at their defaults. The caller must
' have moved the reader onto a row, by a successful Read, before constructing, and the ordinals
' must describe that same reader's columns.
Imports System.Data.SqlClient
Imports System.ComponentModel

Partial Public Class DbPcsKill
    Implements INotifyPropertyChanged

#Region "Copy Constructor"

    ''' <summary>
    ''' Each block repeats one shape: a negative ordinal means the column is absent, so the field
    ''' keeps its type default (Nothing for strings and nullables, zero or False otherwise). Fields
    ''' are assigned directly and RaisePropertyChanged is not called, so building an object sends no
    ''' change notifications. Three conversion styles appear below: plain conversions for columns
    ''' expected to be non-null, a Nothing-or-value pattern for strings, and a typed-null pattern
    ''' for nullable value types.
    ''' </summary>
    Public Sub New(ByVal drReader As SqlDataReader, ByVal oOrdinals As DbPcsKill.Ordinals)

        ' No DBNull check here, so this column must hold a value. CLng(DBNull.Value) throws
        ' InvalidCastException and would abort the whole construction. An int or bigint value such
        ' as 1042 becomes 1042L.
        If (oOrdinals.FieldfldKillNumber > -1) Then
            m_lngfldKillNumber = CLng(drReader(oOrdinals.FieldfldKillNumber))
        End If
        If (oOrdinals.FieldfldKillNLISNo > -1) Then
            ' Nullable string pattern: If picks Nothing for SQL NULL, and CStr(Nothing) stays
            ' Nothing. A NULL column therefore leaves the field Nothing rather than an empty
            ' string, and callers must be ready for that.
            m_strfldKillNLISNo = CStr(If(drReader.IsDBNull(oOrdinals.FieldfldKillNLISNo), Nothing, drReader(oOrdinals.FieldfldKillNLISNo)))
        End If

        If (oOrdinals.FieldfldKillDate > -1) Then
            ' The kill date is read without a null check, so a NULL here throws
            ' InvalidCastException from CDate rather than yielding a default date.
            m_dfldKillDate = CDate(drReader(oOrdinals.FieldfldKillDate))
        End If

        If (oOrdinals.FieldfldKillWeight > -1) Then
            ' CDec widens whatever numeric type the column holds to Decimal. A NULL would throw,
            ' as with the fields above.
            m_decfldKillWeight = CDec(drReader(oOrdinals.FieldfldKillWeight))
        End If


        ' CShort must fit the value into -32768..32767. A larger stored number throws
        ' OverflowException, and a NULL throws InvalidCastException.
        If (oOrdinals.FieldfldKillFatScore > -1) Then
            m_shtfldKillFatScore = CShort(drReader(oOrdinals.FieldfldKillFatScore))
        End If

        ' Same non-null Short conversion as the fat score, with the same range limit.
        If (oOrdinals.FieldfldOperatorCode > -1) Then
            m_shtfldOperatorCode = CShort(drReader(oOrdinals.FieldfldOperatorCode))
        End If

        If (oOrdinals.FieldfldKillNLISExported > -1) Then
            ' Typed-null pattern: a bare Nothing in the false branch would convert to False, so a
            ' SQL NULL would read as "not exported". New Nullable(Of Boolean) keeps the If result
            ' typed as Boolean?, so NULL stays HasValue = False.
            m_blnfldKillNLISExported = If(Not drReader.IsDBNull(oOrdinals.FieldfldKillNLISExported), CBool(drReader(oOrdinals.FieldfldKillNLISExported)), New System.Nullable(Of Boolean))
        End If

        If (oOrdinals.FieldfldRFID > -1) Then
            m_strfldRFID = CStr(If(drReader.IsDBNull(oOrdinals.FieldfldRFID), Nothing, drReader(oOrdinals.FieldfldRFID)))
        End If

        If (oOrdinals.FieldfldGradeCode > -1) Then
            ' Unlike the Nothing-or-value string fields, grade code uses CStr directly. The column
            ' must be non-null, because CStr(DBNull.Value) throws InvalidCastException.
            m_strfldGradeCode = CStr(drReader(oOrdinals.FieldfldGradeCode))
        End If


        If (oOrdinals.FieldfldBruiseRight > -1) Then
            ' Right bruise follows the same direct CStr rule as the grade code, so NULL is not
            ' accepted.
            m_strfldBruiseRight = CStr(drReader(oOrdinals.FieldfldBruiseRight))
        End If

        If (oOrdinals.FieldfldBruiseLeft > -1) Then
            ' Left bruise also uses direct CStr, so this column must be non-null too.
            m_strfldBruiseLeft = CStr(drReader(oOrdinals.FieldfldBruiseLeft))
        End If


        If (oOrdinals.FieldfldBodyNo > -1) Then
            ' Typed-null pattern for Integer?: NULL gives a body number with no value, while 0
            ' stays a real 0, so the two remain distinguishable.
            m_intfldBodyNo = If(Not drReader.IsDBNull(oOrdinals.FieldfldBodyNo), CInt(drReader(oOrdinals.FieldfldBodyNo)), New System.Nullable(Of Integer))
        End If

        If (oOrdinals.FieldfldMSAOSS > -1) Then
            ' Short? read: a present value must still fit the Short range, or CShort throws
            ' OverflowException.
            m_shtfldMSAOSS = If(Not drReader.IsDBNull(oOrdinals.FieldfldMSAOSS), CShort(drReader(oOrdinals.FieldfldMSAOSS)), New System.Nullable(Of Short))
        End If

        If (oOrdinals.FieldfldMSAFatDist > -1) Then
            m_blnfldMSAFatDist = If(Not drReader.IsDBNull(oOrdinals.FieldfldMSAFatDist), CBool(drReader(oOrdinals.FieldfldMSAFatDist)), New System.Nullable(Of Boolean))
        End If

        If (oOrdinals.FieldfldMSAHumpHeight > -1) Then
            m_shtfldMSAHumpHeight = If(Not drReader.IsDBNull(oOrdinals.FieldfldMSAHumpHeight), CShort(drReader(oOrdinals.FieldfldMSAHumpHeight)), New System.Nullable(Of Short))
        End If

        If (oOrdinals.FieldfldMSADNABarcode > -1) Then
            m_strfldMSADNABarcode = CStr(If(drReader.IsDBNull(oOrdinals.FieldfldMSADNABarcode), Nothing, drReader(oOrdinals.FieldfldMSADNABarcode)))
        End If

        If (oOrdinals.FieldfldMSAMeatColour > -1) Then
            m_strfldMSAMeatColour = CStr(If(drReader.IsDBNull(oOrdinals.FieldfldMSAMeatColour), Nothing, drReader(oOrdinals.FieldfldMSAMeatColour)))
        End If

        If (oOrdinals.FieldfldMSAPHU > -1) Then
            ' Decimal? read: NULL gives no value instead of 0D. CDec keeps the stored precision,
            ' so 5.62 stays 5.62.
            m_decfldMSAPHU = If(Not drReader.IsDBNull(oOrdinals.FieldfldMSAPHU), CDec(drReader(oOrdinals.FieldfldMSAPHU)), New System.Nullable(Of Decimal))
        End If

        If (oOrdinals.FieldfldMSAAUSMB > -1) Then
            m_decfldMSAAUSMB = If(Not drReader.IsDBNull(oOrdinals.FieldfldMSAAUSMB), CDec(drReader(oOrdinals.FieldfldMSAAUSMB)), New System.Nullable(Of Decimal))
        End If

        If (oOrdinals.FieldfldMSAMB > -1) Then
            ' Integer? read: CInt rounds a fractional source value to the nearest even integer,
            ' but an int column passes through unchanged.
            m_intfldMSAMB = If(Not drReader.IsDBNull(oOrdinals.FieldfldMSAMB), CInt(drReader(oOrdinals.FieldfldMSAMB)), New System.Nullable(Of Integer))
        End If

        If (oOrdinals.FieldfldKillTrim > -1) Then
            m_intfldKillTrim = If(Not drReader.IsDBNull(oOrdinals.FieldfldKillTrim), CInt(drReader(oOrdinals.FieldfldKillTrim)), New System.Nullable(Of Integer))
        End If

        If (oOrdinals.FieldfldKillDentition > -1) Then
            m_intfldKillDentition = If(Not drReader.IsDBNull(oOrdinals.FieldfldKillDentition), CInt(drReader(oOrdinals.FieldfldKillDentition)), New System.Nullable(Of Integer))
        End If

        If (oOrdinals.FieldfldKillNote > -1) Then
            ' Free-text note: NULL becomes Nothing, while an empty string in the database stays an
            ' empty string.
            m_strfldKillNote = CStr(If(drReader.IsDBNull(oOrdinals.FieldfldKillNote), Nothing, drReader(oOrdinals.FieldfldKillNote)))
        End If

        If (oOrdinals.FieldfldPriceAdjust > -1) Then
            m_decfldPriceAdjust = If(Not drReader.IsDBNull(oOrdinals.FieldfldPriceAdjust), CDec(drReader(oOrdinals.FieldfldPriceAdjust)), New System.Nullable(Of Decimal))
        End If

        If (oOrdinals.FieldfldMuscleScore > -1) Then
            m_strfldMuscleScore = CStr(If(drReader.IsDBNull(oOrdinals.FieldfldMuscleScore), Nothing, drReader(oOrdinals.FieldfldMuscleScore)))
        End If

        If (oOrdinals.FieldfldLotID > -1) Then
            ' Long? for the lot link: NULL means no lot, which stays distinct from a lot ID of 0.
            m_lngfldLotID = If(Not drReader.IsDBNull(oOrdinals.FieldfldLotID), CLng(drReader(oOrdinals.FieldfldLotID)), New System.Nullable(Of Long))
        End If

        If (oOrdinals.FieldfldKillRightSideWeight > -1) Then
            ' Right and left side weights are read independently as Decimal?. Either can be NULL
            ' while the other has a value, and no total is derived here.
            m_decfldKillRightSideWeight = If(Not drReader.IsDBNull(oOrdinals.FieldfldKillRightSideWeight), CDec(drReader(oOrdinals.FieldfldKillRightSideWeight)), New System.Nullable(Of Decimal))
        End If

        If (oOrdinals.FieldfldKillLeftSideWeight > -1) Then
            m_decfldKillLeftSideWeight = If(Not drReader.IsDBNull(oOrdinals.FieldfldKillLeftSideWeight), CDec(drReader(oOrdinals.FieldfldKillLeftSideWeight)), New System.Nullable(Of Decimal))
        End If

        If (oOrdinals.FieldfldMSABoningGroup > -1) Then
            m_strfldMSABoningGroup = CStr(If(drReader.IsDBNull(oOrdinals.FieldfldMSABoningGroup), Nothing, drReader(oOrdinals.FieldfldMSABoningGroup)))
        End If

        If (oOrdinals.FieldfldEarTag > -1) Then
            m_strfldEarTag = CStr(If(drReader.IsDBNull(oOrdinals.FieldfldEarTag), Nothing, drReader(oOrdinals.FieldfldEarTag)))
        End If

        If (oOrdinals.FieldfldKillNLISUploadNo > -1) Then
            m_strfldKillNLISUploadNo = CStr(If(drReader.IsDBNull(oOrdinals.FieldfldKillNLISUploadNo), Nothing, drReader(oOrdinals.FieldfldKillNLISUploadNo)))
        End If

        If (oOrdinals.FieldfldKillLeftCondemedReason > -1) Then
            ' The four condemned columns use the Nothing-or-value string pattern, so each side can
            ' carry a reason, a flag or neither, independently of the others.
            m_strfldKillLeftCondemedReason = CStr(If(drReader.IsDBNull(oOrdinals.FieldfldKillLeftCondemedReason), Nothing, drReader(oOrdinals.FieldfldKillLeftCondemedReason)))
        End If

        If (oOrdinals.FieldfldKillLeftCondemed > -1) Then
            m_strfldKillLeftCondemed = CStr(If(drReader.IsDBNull(oOrdinals.FieldfldKillLeftCondemed), Nothing, drReader(oOrdinals.FieldfldKillLeftCondemed)))
        End If

        If (oOrdinals.FieldfldKillRightCondemedReason > -1) Then
            m_strfldKillRightCondemedReason = CStr(If(drReader.IsDBNull(oOrdinals.FieldfldKillRightCondemedReason), Nothing, drReader(oOrdinals.FieldfldKillRightCondemedReason)))
        End If

        If (oOrdinals.FieldfldKillRightCondemed > -1) Then
            m_strfldKillRightCondemed = CStr(If(drReader.IsDBNull(oOrdinals.FieldfldKillRightCondemed), Nothing, drReader(oOrdinals.FieldfldKillRightCondemed)))
        End If

        If (oOrdinals.FieldfldKillTailtag > -1) Then
            m_strfldKillTailtag = CStr(If(drReader.IsDBNull(oOrdinals.FieldfldKillTailtag), Nothing, drReader(oOrdinals.FieldfldKillTailtag)))
        End If

        If (oOrdinals.FieldfldKillTareWeight > -1) Then
            ' Tare weight is a Decimal? like the side weights. It is stored as read, and nothing
            ' is subtracted from any weight here.
            m_decfldKillTareWeight = If(Not drReader.IsDBNull(oOrdinals.FieldfldKillTareWeight), CDec(drReader(oOrdinals.FieldfldKillTareWeight)), New System.Nullable(Of Decimal))
        End If

        If (oOrdinals.FieldfldKillDataModified > -1) Then
            ' Nullable flag using the typed-null pattern, so NULL is kept apart from False.
            m_blnfldKillDataModified = If(Not drReader.IsDBNull(oOrdinals.FieldfldKillDataModified), CBool(drReader(oOrdinals.FieldfldKillDataModified)), New System.Nullable(Of Boolean))
        End If

        If (oOrdinals.FieldfldMSAGradeCode > -1) Then
            ' The MSA Short? fields from here down each need a present value within -32768..32767,
            ' or CShort throws.
            m_shtfldMSAGradeCode = If(Not drReader.IsDBNull(oOrdinals.FieldfldMSAGradeCode), CShort(drReader(oOrdinals.FieldfldMSAGradeCode)), New System.Nullable(Of Short))
        End If

        If (oOrdinals.FieldfldMSARib > -1) Then
            m_shtfldMSARib = If(Not drReader.IsDBNull(oOrdinals.FieldfldMSARib), CShort(drReader(oOrdinals.FieldfldMSARib)), New System.Nullable(Of Short))
        End If

        If (oOrdinals.FieldfldMSARibFat > -1) Then
            m_shtfldMSARibFat = If(Not drReader.IsDBNull(oOrdinals.FieldfldMSARibFat), CShort(drReader(oOrdinals.FieldfldMSARibFat)), New System.Nullable(Of Short))
        End If

        If (oOrdinals.FieldfldMSAEMA > -1) Then
            m_shtfldMSAEMA = If(Not drReader.IsDBNull(oOrdinals.FieldfldMSAEMA), CShort(drReader(oOrdinals.FieldfldMSAEMA)), New System.Nullable(Of Short))
        End If

        If (oOrdinals.FieldfldMSAFatColour > -1) Then
            m_shtfldMSAFatColour = If(Not drReader.IsDBNull(oOrdinals.FieldfldMSAFatColour), CShort(drReader(oOrdinals.FieldfldMSAFatColour)), New System.Nullable(Of Short))
        End If

        If (oOrdinals.FieldfldMSALoinTemp > -1) Then
            m_decfldMSALoinTemp = If(Not drReader.IsDBNull(oOrdinals.FieldfldMSALoinTemp), CDec(drReader(oOrdinals.FieldfldMSALoinTemp)), New System.Nullable(Of Decimal))
        End If

        If (oOrdinals.FieldfldMSAGrader > -1) Then
            m_strfldMSAGrader = CStr(If(drReader.IsDBNull(oOrdinals.FieldfldMSAGrader), Nothing, drReader(oOrdinals.FieldfldMSAGrader)))
        End If

        If (oOrdinals.FieldfldKillSex > -1) Then
            m_strfldKillSex = CStr(If(drReader.IsDBNull(oOrdinals.FieldfldKillSex), Nothing, drReader(oOrdinals.FieldfldKillSex)))
        End If

        If (oOrdinals.FieldfldMSAChainNo > -1) Then
            ' Integer? read: a NULL chain number keeps no value rather than 0.
            m_intfldMSAChainNo = If(Not drReader.IsDBNull(oOrdinals.FieldfldMSAChainNo), CInt(drReader(oOrdinals.FieldfldMSAChainNo)), New System.Nullable(Of Integer))
        End If

        If (oOrdinals.FieldfldMSAHidePullerDamage > -1) Then
            m_intfldMSAHidePullerDamage = If(Not drReader.IsDBNull(oOrdinals.FieldfldMSAHidePullerDamage), CInt(drReader(oOrdinals.FieldfldMSAHidePullerDamage)), New System.Nullable(Of Integer))
        End If

        If (oOrdinals.FieldfldMSAFailMisc > -1) Then
            m_intfldMSAFailMisc = If(Not drReader.IsDBNull(oOrdinals.FieldfldMSAFailMisc), CInt(drReader(oOrdinals.FieldfldMSAFailMisc)), New System.Nullable(Of Integer))
        End If

        If (oOrdinals.FieldfldMSAButtShape > -1) Then
            m_strfldMSAButtShape = CStr(If(drReader.IsDBNull(oOrdinals.FieldfldMSAButtShape), Nothing, drReader(oOrdinals.FieldfldMSAButtShape)))
        End If

        If (oOrdinals.FieldfldMSAWeightClass > -1) Then
            m_intfldMSAWeightClass = If(Not drReader.IsDBNull(oOrdinals.FieldfldMSAWeightClass), CInt(drReader(oOrdinals.FieldfldMSAWeightClass)), New System.Nullable(Of Integer))
        End If

        If (oOrdinals.FieldfldMSAIndex > -1) Then
            m_intfldMSAIndex = If(Not drReader.IsDBNull(oOrdinals.FieldfldMSAIndex), CInt(drReader(oOrdinals.FieldfldMSAIndex)), New System.Nullable(Of Integer))
        End If

        If (oOrdinals.FieldfldMSAFatClass > -1) Then
            m_strfldMSAFatClass = CStr(If(drReader.IsDBNull(oOrdinals.FieldfldMSAFatClass), Nothing, drReader(oOrdinals.FieldfldMSAFatClass)))
        End If

        If (oOrdinals.FieldfldKillDamageNote > -1) Then
            m_strfldKillDamageNote = CStr(If(drReader.IsDBNull(oOrdinals.FieldfldKillDamageNote), Nothing, drReader(oOrdinals.FieldfldKillDamageNote)))
        End If

        If (oOrdinals.FieldfldKillDestinationID > -1) Then
            ' Long? read: NULL leaves the destination unset, distinct from an ID of 0.
            m_lngfldKillDestinationID = If(Not drReader.IsDBNull(oOrdinals.FieldfldKillDestinationID), CLng(drReader(oOrdinals.FieldfldKillDestinationID)), New System.Nullable(Of Long))
        End If

        If (oOrdinals.FieldfldKillLiveWgt > -1) Then
            m_decfldKillLiveWgt = If(Not drReader.IsDBNull(oOrdinals.FieldfldKillLiveWgt), CDec(drReader(oOrdinals.FieldfldKillLiveWgt)), New System.Nullable(Of Decimal))
        End If

        ' These two ordinal and field names lack the fld prefix, but each is read with the same
        ' Nothing-or-value string pattern.
        If (oOrdinals.FieldKillRFIDRight > -1) Then
            m_strKillRFIDRight = CStr(If(drReader.IsDBNull(oOrdinals.FieldKillRFIDRight), Nothing, drReader(oOrdinals.FieldKillRFIDRight)))
        End If
        If (oOrdinals.FieldKillRFIDLeft > -1) Then
            m_strKillRFIDLeft = CStr(If(drReader.IsDBNull(oOrdinals.FieldKillRFIDLeft), Nothing, drReader(oOrdinals.FieldKillRFIDLeft)))
        End If

        If (oOrdinals.FieldfldKillStampHalal > -1) Then
            ' Stamp flags use the typed-null Boolean? pattern, so an unknown stamp is not reported
            ' as False.
            m_blnfldKillStampHalal = If(Not drReader.IsDBNull(oOrdinals.FieldfldKillStampHalal), CBool(drReader(oOrdinals.FieldfldKillStampHalal)), New System.Nullable(Of Boolean))
        End If

        If (oOrdinals.FieldfldKillStampAA > -1) Then
            m_blnfldKillStampAA = If(Not drReader.IsDBNull(oOrdinals.FieldfldKillStampAA), CBool(drReader(oOrdinals.FieldfldKillStampAA)), New System.Nullable(Of Boolean))
        End If

        If (oOrdinals.FieldfldKillGroupCode > -1) Then
            ' Last column copied. A new column needs an ordinal on DbPcsKill.Ordinals and a block
            ' here, or it is never read from the reader.
            m_strfldKillGroupCode = CStr(If(drReader.IsDBNull(oOrdinals.FieldfldKillGroupCode), Nothing, drReader(oOrdinals.FieldfldKillGroupCode)))
        End If
    End Sub

#End Region



#Region "Raise Property Changed Event"
    ''' <summary>
    ''' Members of this class and derived classes call this to raise PropertyChanged with Me as
    ''' sender and the given name. Bindings match the name against property names, so it must equal
    ''' the property's exact name. RaiseEvent does nothing when no handler is attached.
    ''' </summary>
    Protected Sub RaisePropertyChanged(ByVal strPropertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(strPropertyName))
    End Sub

#End Region

End Class
