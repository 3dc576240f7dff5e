' Copies one kill record's private fields into the parameters of an insert command that the caller
' has already built. SetParamsInsert writes by position only, so the parameter at each index must
' match the field written to it. Most fields go through the binary If operator, so an unset value
' is stored as a database null. The caller runs the command after this method returns.
Option Strict Off

Imports System.Data.SqlClient
Imports System.ComponentModel

Partial Public Class DbPcsKill
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Expects scCommand to hold at least 60 parameters, already added in this exact order. A
    ''' command with fewer parameters throws on the first index that is missing. A command with a
    ''' different order puts values into the wrong columns without any error.
    ''' </summary>
    Protected Sub SetParamsInsert(ByVal scCommand As SqlCommand)
        ' If(x, DBNull.Value) returns x when it has a value and DBNull.Value when it is Nothing.
        ' For example, an NLIS number of Nothing is sent as a database null, and a set string is
        ' sent as it is.
        scCommand.Parameters.Item(0).Value = If(m_strfldKillNLISNo, DBNull.Value)
        ' The date, weight, fat score and operator code are assigned directly, with no DBNull
        ' swap. Whatever these fields hold is passed as it is.
        scCommand.Parameters.Item(1).Value = m_dfldKillDate
        scCommand.Parameters.Item(2).Value = m_decfldKillWeight
        scCommand.Parameters.Item(3).Value = m_shtfldKillFatScore
        scCommand.Parameters.Item(4).Value = m_shtfldOperatorCode
        ' A flag of Nothing becomes DBNull, while a flag holding False still sends False. This
        ' keeps "unknown" apart from "not exported".
        scCommand.Parameters.Item(5).Value = If(m_blnfldKillNLISExported, DBNull.Value)
        scCommand.Parameters.Item(6).Value = If(m_strfldRFID, DBNull.Value)
        scCommand.Parameters.Item(7).Value = m_strfldGradeCode
        ' Grade code and both bruise fields also skip the DBNull swap, so a Nothing string is
        ' handed to the parameter unchanged.
        scCommand.Parameters.Item(8).Value = m_strfldBruiseRight
        scCommand.Parameters.Item(9).Value = m_strfldBruiseLeft
        ' A body number of Nothing is sent as a database null, and a value such as 42 is sent as
        ' 42.
        scCommand.Parameters.Item(10).Value = If(m_intfldBodyNo, DBNull.Value)
        scCommand.Parameters.Item(11).Value = If(m_shtfldMSAOSS, DBNull.Value)
        scCommand.Parameters.Item(12).Value = If(m_blnfldMSAFatDist, DBNull.Value)
        scCommand.Parameters.Item(13).Value = If(m_shtfldMSAHumpHeight, DBNull.Value)
        scCommand.Parameters.Item(14).Value = If(m_strfldMSADNABarcode, DBNull.Value)
        scCommand.Parameters.Item(15).Value = If(m_strfldMSAMeatColour, DBNull.Value)
        scCommand.Parameters.Item(16).Value = If(m_decfldMSAPHU, DBNull.Value)
        scCommand.Parameters.Item(17).Value = If(m_decfldMSAAUSMB, DBNull.Value)
        scCommand.Parameters.Item(18).Value = If(m_intfldMSAMB, DBNull.Value)
        scCommand.Parameters.Item(19).Value = If(m_intfldKillTrim, DBNull.Value)
        scCommand.Parameters.Item(20).Value = If(m_intfldKillDentition, DBNull.Value)
        scCommand.Parameters.Item(21).Value = If(m_strfldKillNote, DBNull.Value)
        scCommand.Parameters.Item(22).Value = If(m_decfldPriceAdjust, DBNull.Value)
        scCommand.Parameters.Item(23).Value = If(m_strfldMuscleScore, DBNull.Value)
        scCommand.Parameters.Item(24).Value = If(m_lngfldLotID, DBNull.Value)
        ' The right and left side weights are each mapped separately, so one side can be null
        ' while the other has a value.
        scCommand.Parameters.Item(25).Value = If(m_decfldKillRightSideWeight, DBNull.Value)
        scCommand.Parameters.Item(26).Value = If(m_decfldKillLeftSideWeight, DBNull.Value)
        scCommand.Parameters.Item(27).Value = If(m_strfldMSABoningGroup, DBNull.Value)
        scCommand.Parameters.Item(28).Value = If(m_strfldEarTag, DBNull.Value)
        scCommand.Parameters.Item(29).Value = If(m_strfldKillNLISUploadNo, DBNull.Value)
        scCommand.Parameters.Item(30).Value = If(m_strfldKillLeftCondemedReason, DBNull.Value)
        scCommand.Parameters.Item(31).Value = If(m_strfldKillLeftCondemed, DBNull.Value)
        scCommand.Parameters.Item(32).Value = If(m_strfldKillRightCondemedReason, DBNull.Value)
        scCommand.Parameters.Item(33).Value = If(m_strfldKillRightCondemed, DBNull.Value)
        scCommand.Parameters.Item(34).Value = If(m_strfldKillTailtag, DBNull.Value)
        scCommand.Parameters.Item(35).Value = If(m_decfldKillTareWeight, DBNull.Value)
        scCommand.Parameters.Item(36).Value = If(m_blnfldKillDataModified, DBNull.Value)
        scCommand.Parameters.Item(37).Value = If(m_shtfldMSAGradeCode, DBNull.Value)
        scCommand.Parameters.Item(38).Value = If(m_shtfldMSARib, DBNull.Value)
        scCommand.Parameters.Item(39).Value = If(m_shtfldMSARibFat, DBNull.Value)
        scCommand.Parameters.Item(40).Value = If(m_shtfldMSAEMA, DBNull.Value)
        scCommand.Parameters.Item(41).Value = If(m_shtfldMSAFatColour, DBNull.Value)
        scCommand.Parameters.Item(42).Value = If(m_decfldMSALoinTemp, DBNull.Value)
        scCommand.Parameters.Item(43).Value = If(m_strfldMSAGrader, DBNull.Value)
        ' The right and left RFID values go to indexes 55 and 56 in that order, and swapping them
        ' would swap the stored sides.
        scCommand.Parameters.Item(44).Value = If(m_strfldKillSex, DBNull.Value)
        scCommand.Parameters.Item(45).Value = If(m_intfldMSAChainNo, DBNull.Value)
        scCommand.Parameters.Item(46).Value = If(m_intfldMSAHidePullerDamage, DBNull.Value)
        scCommand.Parameters.Item(47).Value = If(m_intfldMSAFailMisc, DBNull.Value)
        scCommand.Parameters.Item(48).Value = If(m_strfldMSAButtShape, DBNull.Value)
        scCommand.Parameters.Item(49).Value = If(m_intfldMSAWeightClass, DBNull.Value)
        scCommand.Parameters.Item(50).Value = If(m_intfldMSAIndex, DBNull.Value)
        scCommand.Parameters.Item(51).Value = If(m_strfldMSAFatClass, DBNull.Value)
        scCommand.Parameters.Item(52).Value = If(m_strfldKillDamageNote, DBNull.Value)
        scCommand.Parameters.Item(53).Value = If(m_lngfldKillDestinationID, DBNull.Value)
        scCommand.Parameters.Item(54).Value = If(m_decfldKillLiveWgt, DBNull.Value)
        scCommand.Parameters.Item(55).Value = If(m_strKillRFIDRight, DBNull.Value)
        scCommand.Parameters.Item(56).Value = If(m_strKillRFIDLeft, DBNull.Value)
        scCommand.Parameters.Item(57).Value = If(m_blnfldKillStampHalal, DBNull.Value)
        scCommand.Parameters.Item(58).Value = If(m_blnfldKillStampAA, DBNull.Value)
        ' Index 59 is the last parameter written. Any parameters beyond it keep whatever values
        ' they already had.
        scCommand.Parameters.Item(59).Value = If(m_strfldKillGroupCode, DBNull.Value)
    End Sub

End Class
