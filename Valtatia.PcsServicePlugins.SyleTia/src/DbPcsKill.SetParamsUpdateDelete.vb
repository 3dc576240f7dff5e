' Copies a kill record's in-memory field values into the parameters of a prepared SQL command, one
' method for updating and one for deleting. Each value is placed by position, not by name. The
' command's parameter list must therefore already exist, in the same order the methods use, before
' either method is called. SetParamsUpdate writes all 61 slots, indexes 0 through 60.
' SetParamsDelete writes only slot 0, which both methods fill with the kill number.
Imports Newtonsoft.Json
Imports PlantControlSystem.Service.DataContracts.Api
Imports System.ComponentModel

Partial Public Class DbPcsKill
    Implements INotifyPropertyChanged


    ''' <summary>
    ''' Fills every update parameter from the matching backing field, starting with the kill number.
    ''' Indexes are fixed, so adding, removing or reordering a column in the update statement means
    ''' changing these indexes in step. Otherwise values silently land in the wrong columns. If the
    ''' collection holds fewer than 61 parameters, the first missing index throws before the command
    ''' ever runs.
    ''' </summary>
    Protected Sub SetParamsUpdate(ByVal scCommand As SqlClient.SqlCommand)

        ' The kill number, kill date, weight, fat score, operator code, grade code and both bruise
        ' values are written exactly as they are held. None of them goes through the
        ' Nothing-to-DBNull step used for the other fields.
        scCommand.Parameters(0).Value = m_lngfldKillNumber
        ' An empty optional field must go to the database as DBNull.Value, because ADO.NET does
        ' not send a parameter Value of Nothing as SQL NULL. The DirectCast to Object gives both
        ' branches of If a common type, so the expression compiles and yields an Object.
        scCommand.Parameters(1).Value = If(m_strfldKillNLISNo Is Nothing, DBNull.Value, DirectCast(m_strfldKillNLISNo, Object))
        scCommand.Parameters(2).Value = m_dfldKillDate
        scCommand.Parameters(3).Value = m_decfldKillWeight
        scCommand.Parameters(4).Value = m_shtfldKillFatScore
        scCommand.Parameters(5).Value = m_shtfldOperatorCode
        ' Nullable fields follow the same pattern. When a value is present, casting the nullable
        ' to Object boxes the underlying value rather than the nullable wrapper, so the provider
        ' sees a plain Boolean, Short, Integer or Decimal.
        scCommand.Parameters(6).Value = If(m_blnfldKillNLISExported Is Nothing, DBNull.Value, DirectCast(m_blnfldKillNLISExported, Object))
        scCommand.Parameters(7).Value = If(m_strfldRFID Is Nothing, DBNull.Value, DirectCast(m_strfldRFID, Object))
        scCommand.Parameters(8).Value = m_strfldGradeCode
        scCommand.Parameters(9).Value = m_strfldBruiseRight
        scCommand.Parameters(10).Value = m_strfldBruiseLeft
        ' Worked case: if m_intfldBodyNo holds 42, parameter 11 receives a boxed 42. If it holds
        ' Nothing, parameter 11 receives DBNull.Value and the column is written as NULL.
        scCommand.Parameters(11).Value = If(m_intfldBodyNo Is Nothing, DBNull.Value, DirectCast(m_intfldBodyNo, Object))
        scCommand.Parameters(12).Value = If(m_shtfldMSAOSS Is Nothing, DBNull.Value, DirectCast(m_shtfldMSAOSS, Object))
        scCommand.Parameters(13).Value = If(m_blnfldMSAFatDist Is Nothing, DBNull.Value, DirectCast(m_blnfldMSAFatDist, Object))
        scCommand.Parameters(14).Value = If(m_shtfldMSAHumpHeight Is Nothing, DBNull.Value, DirectCast(m_shtfldMSAHumpHeight, Object))
        scCommand.Parameters(15).Value = If(m_strfldMSADNABarcode Is Nothing, DBNull.Value, DirectCast(m_strfldMSADNABarcode, Object))
        scCommand.Parameters(16).Value = If(m_strfldMSAMeatColour Is Nothing, DBNull.Value, DirectCast(m_strfldMSAMeatColour, Object))
        scCommand.Parameters(17).Value = If(m_decfldMSAPHU Is Nothing, DBNull.Value, DirectCast(m_decfldMSAPHU, Object))
        scCommand.Parameters(18).Value = If(m_decfldMSAAUSMB Is Nothing, DBNull.Value, DirectCast(m_decfldMSAAUSMB, Object))
        scCommand.Parameters(19).Value = If(m_intfldMSAMB Is Nothing, DBNull.Value, DirectCast(m_intfldMSAMB, Object))
        scCommand.Parameters(20).Value = If(m_intfldKillTrim Is Nothing, DBNull.Value, DirectCast(m_intfldKillTrim, Object))
        scCommand.Parameters(21).Value = If(m_intfldKillDentition Is Nothing, DBNull.Value, DirectCast(m_intfldKillDentition, Object))
        scCommand.Parameters(22).Value = If(m_strfldKillNote Is Nothing, DBNull.Value, DirectCast(m_strfldKillNote, Object))
        scCommand.Parameters(23).Value = If(m_decfldPriceAdjust Is Nothing, DBNull.Value, DirectCast(m_decfldPriceAdjust, Object))
        scCommand.Parameters(24).Value = If(m_strfldMuscleScore Is Nothing, DBNull.Value, DirectCast(m_strfldMuscleScore, Object))
        ' The lot ID sits at slot 25, midway through the list. The slot order follows no grouping
        ' by meaning, so each index must be checked against the command's own parameter order, not
        ' inferred from its neighbours.
        scCommand.Parameters(25).Value = If(m_lngfldLotID Is Nothing, DBNull.Value, DirectCast(m_lngfldLotID, Object))
        scCommand.Parameters(26).Value = If(m_decfldKillRightSideWeight Is Nothing, DBNull.Value, DirectCast(m_decfldKillRightSideWeight, Object))
        scCommand.Parameters(27).Value = If(m_decfldKillLeftSideWeight Is Nothing, DBNull.Value, DirectCast(m_decfldKillLeftSideWeight, Object))
        scCommand.Parameters(28).Value = If(m_strfldMSABoningGroup Is Nothing, DBNull.Value, DirectCast(m_strfldMSABoningGroup, Object))
        scCommand.Parameters(29).Value = If(m_strfldEarTag Is Nothing, DBNull.Value, DirectCast(m_strfldEarTag, Object))
        scCommand.Parameters(30).Value = If(m_strfldKillNLISUploadNo Is Nothing, DBNull.Value, DirectCast(m_strfldKillNLISUploadNo, Object))
        scCommand.Parameters(31).Value = If(m_strfldKillLeftCondemedReason Is Nothing, DBNull.Value, DirectCast(m_strfldKillLeftCondemedReason, Object))
        scCommand.Parameters(32).Value = If(m_strfldKillLeftCondemed Is Nothing, DBNull.Value, DirectCast(m_strfldKillLeftCondemed, Object))
        scCommand.Parameters(33).Value = If(m_strfldKillRightCondemedReason Is Nothing, DBNull.Value, DirectCast(m_strfldKillRightCondemedReason, Object))
        scCommand.Parameters(34).Value = If(m_strfldKillRightCondemed Is Nothing, DBNull.Value, DirectCast(m_strfldKillRightCondemed, Object))
        scCommand.Parameters(35).Value = If(m_strfldKillTailtag Is Nothing, DBNull.Value, DirectCast(m_strfldKillTailtag, Object))
        scCommand.Parameters(36).Value = If(m_decfldKillTareWeight Is Nothing, DBNull.Value, DirectCast(m_decfldKillTareWeight, Object))
        ' The data-modified flag is written like any other nullable column. Its value is whatever
        ' the object currently holds, and it is not set or cleared by this method.
        scCommand.Parameters(37).Value = If(m_blnfldKillDataModified Is Nothing, DBNull.Value, DirectCast(m_blnfldKillDataModified, Object))
        scCommand.Parameters(38).Value = If(m_shtfldMSAGradeCode Is Nothing, DBNull.Value, DirectCast(m_shtfldMSAGradeCode, Object))
        scCommand.Parameters(39).Value = If(m_shtfldMSARib Is Nothing, DBNull.Value, DirectCast(m_shtfldMSARib, Object))
        scCommand.Parameters(40).Value = If(m_shtfldMSARibFat Is Nothing, DBNull.Value, DirectCast(m_shtfldMSARibFat, Object))
        scCommand.Parameters(41).Value = If(m_shtfldMSAEMA Is Nothing, DBNull.Value, DirectCast(m_shtfldMSAEMA, Object))
        scCommand.Parameters(42).Value = If(m_shtfldMSAFatColour Is Nothing, DBNull.Value, DirectCast(m_shtfldMSAFatColour, Object))
        scCommand.Parameters(43).Value = If(m_decfldMSALoinTemp Is Nothing, DBNull.Value, DirectCast(m_decfldMSALoinTemp, Object))
        ' The RFID right and left fields at slots 56 and 57 use a different prefix from the fields
        ' around them. They are still mapped with the same Nothing-to-DBNull rule.
        scCommand.Parameters(44).Value = If(m_strfldMSAGrader Is Nothing, DBNull.Value, DirectCast(m_strfldMSAGrader, Object))
        scCommand.Parameters(45).Value = If(m_strfldKillSex Is Nothing, DBNull.Value, DirectCast(m_strfldKillSex, Object))
        scCommand.Parameters(46).Value = If(m_intfldMSAChainNo Is Nothing, DBNull.Value, DirectCast(m_intfldMSAChainNo, Object))
        scCommand.Parameters(47).Value = If(m_intfldMSAHidePullerDamage Is Nothing, DBNull.Value, DirectCast(m_intfldMSAHidePullerDamage, Object))
        scCommand.Parameters(48).Value = If(m_intfldMSAFailMisc Is Nothing, DBNull.Value, DirectCast(m_intfldMSAFailMisc, Object))
        scCommand.Parameters(49).Value = If(m_strfldMSAButtShape Is Nothing, DBNull.Value, DirectCast(m_strfldMSAButtShape, Object))
        scCommand.Parameters(50).Value = If(m_intfldMSAWeightClass Is Nothing, DBNull.Value, DirectCast(m_intfldMSAWeightClass, Object))
        scCommand.Parameters(51).Value = If(m_intfldMSAIndex Is Nothing, DBNull.Value, DirectCast(m_intfldMSAIndex, Object))
        scCommand.Parameters(52).Value = If(m_strfldMSAFatClass Is Nothing, DBNull.Value, DirectCast(m_strfldMSAFatClass, Object))
        scCommand.Parameters(53).Value = If(m_strfldKillDamageNote Is Nothing, DBNull.Value, DirectCast(m_strfldKillDamageNote, Object))
        scCommand.Parameters(54).Value = If(m_lngfldKillDestinationID Is Nothing, DBNull.Value, DirectCast(m_lngfldKillDestinationID, Object))
        scCommand.Parameters(55).Value = If(m_decfldKillLiveWgt Is Nothing, DBNull.Value, DirectCast(m_decfldKillLiveWgt, Object))
        scCommand.Parameters(56).Value = If(m_strKillRFIDRight Is Nothing, DBNull.Value, DirectCast(m_strKillRFIDRight, Object))
        scCommand.Parameters(57).Value = If(m_strKillRFIDLeft Is Nothing, DBNull.Value, DirectCast(m_strKillRFIDLeft, Object))
        scCommand.Parameters(58).Value = If(m_blnfldKillStampHalal Is Nothing, DBNull.Value, DirectCast(m_blnfldKillStampHalal, Object))
        scCommand.Parameters(59).Value = If(m_blnfldKillStampAA Is Nothing, DBNull.Value, DirectCast(m_blnfldKillStampAA, Object))
        ' Slot 60, the group code, is the last one written. An update command with more than 61
        ' parameters would leave the extra ones holding whatever they held before.
        scCommand.Parameters(60).Value = If(m_strfldKillGroupCode Is Nothing, DBNull.Value, DirectCast(m_strfldKillGroupCode, Object))
    End Sub

    ''' <summary>
    ''' Prepares a delete command by setting only its first parameter. Any other parameters on the
    ''' command are left untouched.
    ''' </summary>
    Protected Sub SetParamsDelete(ByVal scCommand As SqlClient.SqlCommand)

        ' The kill number occupies slot 0 here just as in SetParamsUpdate. The delete command must
        ' therefore expect it first, and it is passed as it stands, without any DBNull mapping.
        scCommand.Parameters(0).Value = m_lngfldKillNumber
    End Sub

End Class
