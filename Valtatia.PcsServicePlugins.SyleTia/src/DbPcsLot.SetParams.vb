' Copies the lot's private field values into the positional parameters of prepared SQL commands
' for updating, inserting and deleting a lot row. SetParamsUpdate alone fixes the column order:
' position 0 is the lot ID and positions 1 to 71 hold the other fields. SetParamsInsert reuses
' that order by filling a scratch command one slot larger than the insert command, then shifting
' every value down one place so the ID is dropped. SetParamsDelete needs only the ID. Optional
' fields are sent as DBNull when they hold nothing, because ADO.NET treats a Nothing parameter
' value as a missing parameter rather than SQL NULL.
Imports System.ComponentModel

Partial Public Class DbPcsLot
    Implements INotifyPropertyChanged

    'Biosecurity levy

    'Export

    Protected Sub SetParamsUpdate(ByVal scCommand As SqlClient.SqlCommand)

        ' Parameters are matched by index, never by name, so the caller's command must declare at
        ' least 72 parameters in exactly this order, or the indexer throws. Positions 0 to 2, 4, 7
        ' to 10 and 13 to 16 get their field as it stands, with no DBNull substitution.
        scCommand.Parameters(0).Value = m_lngfldLotID
        scCommand.Parameters(1).Value = m_dfldDate
        scCommand.Parameters(2).Value = m_intfldLotNumber
        ' For a nullable field with no value, IsNot Nothing is False and DBNull.Value is written.
        ' For example, a lot with no delivery date stores SQL NULL, while a set date is passed as
        ' the boxed date. Every later If line follows this same rule.
        scCommand.Parameters(3).Value = If(m_dfldDeliveryDate IsNot Nothing, m_dfldDeliveryDate, DBNull.Value)
        scCommand.Parameters(4).Value = m_strfldPen
        scCommand.Parameters(5).Value = If(m_lngfldProducerID IsNot Nothing, m_lngfldProducerID, DBNull.Value)
        scCommand.Parameters(6).Value = If(m_lngfldAgentID IsNot Nothing, m_lngfldAgentID, DBNull.Value)
        scCommand.Parameters(7).Value = m_blnfldNLISMode
        scCommand.Parameters(8).Value = m_shtfldSpecieCode
        scCommand.Parameters(9).Value = m_strfldGradeFedCode
        scCommand.Parameters(10).Value = m_intfldHeadCount
        scCommand.Parameters(11).Value = If(m_intfldHeadCondemned IsNot Nothing, m_intfldHeadCondemned, DBNull.Value)
        scCommand.Parameters(12).Value = If(m_intfldHeadDOA IsNot Nothing, m_intfldHeadDOA, DBNull.Value)
        scCommand.Parameters(13).Value = m_strfldTailtag
        scCommand.Parameters(14).Value = m_shtfldTrim
        scCommand.Parameters(15).Value = m_strfldNote

        ' Position 16 receives the default price per kilo unconditionally, unlike the optional
        ' levy, GST and weigh bill fields that follow it.
        scCommand.Parameters(16).Value = m_decfldDefaultPriceKG
        scCommand.Parameters(17).Value = If(m_blnfldGSTExempt IsNot Nothing, m_blnfldGSTExempt, DBNull.Value)
        scCommand.Parameters(18).Value = If(m_decfldLevyPerHead IsNot Nothing, m_decfldLevyPerHead, DBNull.Value)
        scCommand.Parameters(19).Value = If(m_intfldWeighBillNo IsNot Nothing, m_intfldWeighBillNo, DBNull.Value)

        scCommand.Parameters(20).Value = m_strfldMSANo
        scCommand.Parameters(21).Value = If(m_shtfldMSABreedPerc IsNot Nothing, m_shtfldMSABreedPerc, DBNull.Value)
        scCommand.Parameters(22).Value = If(m_blnfldMSAHGPStatus IsNot Nothing, m_blnfldMSAHGPStatus, DBNull.Value)
        scCommand.Parameters(23).Value = If(m_blnfldMSARinseFlush IsNot Nothing, m_blnfldMSARinseFlush, DBNull.Value)
        scCommand.Parameters(24).Value = If(m_blnfldMSAMilkFedVealer IsNot Nothing, m_blnfldMSAMilkFedVealer, DBNull.Value)
        scCommand.Parameters(25).Value = If(m_strfldMSAHungMethod IsNot Nothing, m_strfldMSAHungMethod, DBNull.Value)

        scCommand.Parameters(26).Value = m_blnfldLotProcessed
        scCommand.Parameters(27).Value = If(m_decfldLevyPecentage IsNot Nothing, m_decfldLevyPecentage, DBNull.Value)
        scCommand.Parameters(28).Value = If(m_blnfldMSRequired IsNot Nothing, m_blnfldMSRequired, DBNull.Value)
        scCommand.Parameters(29).Value = If(m_decfldLevyPerKilo IsNot Nothing, m_decfldLevyPerKilo, DBNull.Value)
        scCommand.Parameters(30).Value = If(m_strfldTest IsNot Nothing, m_strfldTest, DBNull.Value)
        scCommand.Parameters(31).Value = If(m_strfldComment IsNot Nothing, m_strfldComment, DBNull.Value)
        scCommand.Parameters(32).Value = If(m_decfldLevyPHD IsNot Nothing, m_decfldLevyPHD, DBNull.Value)

        scCommand.Parameters(33).Value = If(m_lngfldHideCompanyID IsNot Nothing, m_lngfldHideCompanyID, DBNull.Value)
        scCommand.Parameters(34).Value = If(m_blnfldMSASaleyard IsNot Nothing, m_blnfldMSASaleyard, DBNull.Value)
        scCommand.Parameters(35).Value = If(m_lngfldProcessorID IsNot Nothing, m_lngfldProcessorID, DBNull.Value)
        scCommand.Parameters(36).Value = If(m_blnfldPrivateKill IsNot Nothing, m_blnfldPrivateKill, DBNull.Value)
        scCommand.Parameters(37).Value = If(m_decfldFemalePricePenalty IsNot Nothing, m_decfldFemalePricePenalty, DBNull.Value)
        scCommand.Parameters(38).Value = If(m_strfldLotOrganicRegistrtionNo IsNot Nothing, m_strfldLotOrganicRegistrtionNo, DBNull.Value)

        scCommand.Parameters(39).Value = If(m_blnfldLotServiceKill IsNot Nothing, m_blnfldLotServiceKill, DBNull.Value)
        scCommand.Parameters(40).Value = If(m_strfldLotOrderNo IsNot Nothing, m_strfldLotOrderNo, DBNull.Value)

        scCommand.Parameters(41).Value = If(m_strfldLotAdjustmentNote IsNot Nothing, m_strfldLotAdjustmentNote, DBNull.Value)
        ' The vendor and owner fields at positions 61 to 65 and the order and external IDs further
        ' down come after the lot fields, so new columns belong at the end, where
        ' SetParamsInsert's shift still lines up.
        scCommand.Parameters(42).Value = If(m_decfldLotAdjustmentPrice IsNot Nothing, m_decfldLotAdjustmentPrice, DBNull.Value)
        scCommand.Parameters(43).Value = If(m_blnfldLotAdjustmentGST IsNot Nothing, m_blnfldLotAdjustmentGST, DBNull.Value)

        scCommand.Parameters(44).Value = If(m_strfldPricingCode IsNot Nothing, m_strfldPricingCode, DBNull.Value)

        scCommand.Parameters(45).Value = If(m_strfldLotFileMSA IsNot Nothing, m_strfldLotFileMSA, DBNull.Value)
        scCommand.Parameters(46).Value = If(m_strfldLotFileNVD IsNot Nothing, m_strfldLotFileNVD, DBNull.Value)
        scCommand.Parameters(47).Value = If(m_strfldLotFileOrganic IsNot Nothing, m_strfldLotFileOrganic, DBNull.Value)

        scCommand.Parameters(48).Value = If(m_decfldLotLevyBIO IsNot Nothing, m_decfldLotLevyBIO, DBNull.Value)

        scCommand.Parameters(49).Value = If(m_blnfldLotExport IsNot Nothing, m_blnfldLotExport, DBNull.Value)
        scCommand.Parameters(50).Value = If(m_strfldLotTimeOwned IsNot Nothing, m_strfldLotTimeOwned, DBNull.Value)
        scCommand.Parameters(51).Value = If(m_blnfldLotVendorBread IsNot Nothing, m_blnfldLotVendorBread, DBNull.Value)
        scCommand.Parameters(52).Value = If(m_strfldLotBrand IsNot Nothing, m_strfldLotBrand, DBNull.Value)
        scCommand.Parameters(53).Value = If(m_blnfldLotNLISUploaded IsNot Nothing, m_blnfldLotNLISUploaded, DBNull.Value)

        scCommand.Parameters(54).Value = If(m_strfldMSAFeedType IsNot Nothing, m_strfldMSAFeedType, DBNull.Value)

        scCommand.Parameters(55).Value = If(m_intfldMSANoDaysOnFeed IsNot Nothing, m_intfldMSANoDaysOnFeed, DBNull.Value)
        scCommand.Parameters(56).Value = If(m_intfldMSAVendorDecCount IsNot Nothing, m_intfldMSAVendorDecCount, DBNull.Value)
        scCommand.Parameters(57).Value = If(m_lngfldMSAVendorDecSerial IsNot Nothing, m_lngfldMSAVendorDecSerial, DBNull.Value)
        scCommand.Parameters(58).Value = If(m_strfldMSANVDSNPrefix IsNot Nothing, m_strfldMSANVDSNPrefix, DBNull.Value)

        scCommand.Parameters(59).Value = If(m_intfldLotLineNo IsNot Nothing, m_intfldLotLineNo, DBNull.Value)

        scCommand.Parameters(60).Value = If(m_blnfldEnableHideCredit IsNot Nothing, m_blnfldEnableHideCredit, DBNull.Value)

        scCommand.Parameters(61).Value = If(m_intVendorID IsNot Nothing, m_intVendorID, DBNull.Value)
        scCommand.Parameters(62).Value = If(m_strVendorPic IsNot Nothing, m_strVendorPic, DBNull.Value)
        scCommand.Parameters(63).Value = If(m_strVendorMSA IsNot Nothing, m_strVendorMSA, DBNull.Value)
        scCommand.Parameters(64).Value = If(m_strVendorLPANo IsNot Nothing, m_strVendorLPANo, DBNull.Value)
        scCommand.Parameters(65).Value = If(m_strOwnerLPANo IsNot Nothing, m_strOwnerLPANo, DBNull.Value)
        scCommand.Parameters(66).Value = If(m_lngfldLotScheduleID IsNot Nothing, m_lngfldLotScheduleID, DBNull.Value)
        scCommand.Parameters(67).Value = If(m_dLotImportedDate IsNot Nothing, m_dLotImportedDate, DBNull.Value)
        scCommand.Parameters(68).Value = If(m_intfldOperatorCode IsNot Nothing, m_intfldOperatorCode, DBNull.Value)

        scCommand.Parameters(69).Value = If(m_lngServiceOrderID IsNot Nothing, m_lngServiceOrderID, DBNull.Value)
        scCommand.Parameters(70).Value = If(m_lngCarcaseOrderID IsNot Nothing, m_lngCarcaseOrderID, DBNull.Value)
        scCommand.Parameters(71).Value = If(m_strExternalID IsNot Nothing, m_strExternalID, DBNull.Value)


    End Sub

    ''' <summary>
    ''' Fills an insert command's parameters: the fields of SetParamsUpdate in its order, without the lot ID.
    ''' </summary>
    Protected Sub SetParamsInsert(ByVal scCommand As SqlClient.SqlCommand)
        ' This scratch command is never executed. It exists only so SetParamsUpdate can write its
        ' values somewhere the insert command can copy them from.
        Dim scUpdate As New SqlClient.SqlCommand
        ' Looping 0 To Count inclusive creates Count + 1 parameters: one extra slot to take the
        ' lot ID. An insert command with 71 parameters gives a scratch command of 72 (@p0 to
        ' @p71), exactly what SetParamsUpdate fills. With fewer than 71, SetParamsUpdate would
        ' index past the end and throw.
        For n As Integer = 0 To scCommand.Parameters.Count
            ' The names only make each scratch parameter distinct, because the values are read
            ' back by position.
            scUpdate.Parameters.Add(New SqlClient.SqlParameter With {.ParameterName = "@p" & n})
        Next
        SetParamsUpdate(scUpdate)
        For n As Integer = 0 To scCommand.Parameters.Count - 1
            ' Reading from n + 1 skips scratch slot 0, the lot ID. Insert parameter 0 receives the
            ' date, parameter 1 the lot number, and so on, up to parameter 70, which receives the
            ' external ID.
            scCommand.Parameters(n).Value = scUpdate.Parameters(n + 1).Value
        Next
    End Sub

    ''' <summary>
    ''' The delete command identifies the row only by the lot ID at position 0, the same value that
    ''' opens the update parameter list.
    ''' </summary>
    Protected Sub SetParamsDelete(ByVal scCommand As SqlClient.SqlCommand)

        scCommand.Parameters(0).Value = m_lngfldLotID

    End Sub
End Class
