' Builds the SqlCommand objects that write rows of the Lot table: a one-row update and delete
' keyed on fldLotID, and set-based merge and delete commands that read a temporary #Source table.
' Each factory ties its command to the caller's connection and transaction and applies SQLTIMEOUT.
' Filling parameter values, creating and loading #Source, executing, and disposing the command are
' all left to the caller. The bulk merge returns one row per affected Lot row holding the key, the
' MERGE action and the source row's __RecordIndex__, so results can be matched back to the input
' rows. Ordinals declares one public Integer per Lot column, with no values assigned here.
Imports System.Data.SqlClient
Imports System.ComponentModel

Partial Public Class DbPcsLot
    Implements INotifyPropertyChanged

#Region " Constants "
#End Region ' Constants

#Region " SqlCommand creation "
    Protected Shared Function CreateUpdate(scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
        ' The WHERE clause compares only the key, so the row is overwritten whatever its current
        ' values are. If no row has that key, the statement affects zero rows and raises no error.
        Const strStatement As String = "UPDATE [Lot]" & vbCrLf &
            "SET [fldDate] = @fldDate, [fldLotNumber] = @fldLotNumber, [fldDeliveryDate] = @fldDeliveryDate, [fldPen] = @fldPen, [fldProducerID] = @fldProducerID, [fldAgentID] = @fldAgentID, [fldNLISMode] = @fldNLISMode, [fldSpecieCode] = @fldSpecieCode, [fldGradeFedCode] = @fldGradeFedCode, [fldHeadCount] = @fldHeadCount, [fldHeadCondemned] = @fldHeadCondemned, [fldHeadDOA] = @fldHeadDOA, [fldTailtag] = @fldTailtag, [fldTrim] = @fldTrim, [fldNote] = @fldNote, [fldDefaultPriceKG] = @fldDefaultPriceKG, [fldGSTExempt] = @fldGSTExempt, [fldLevyPerHead] = @fldLevyPerHead, [fldWeighBillNo] = @fldWeighBillNo, [fldMSANo] = @fldMSANo, [fldMSABreedPerc] = @fldMSABreedPerc, [fldMSAHGPStatus] = @fldMSAHGPStatus, [fldMSARinseFlush] = @fldMSARinseFlush, [fldMSAMilkFedVealer] = @fldMSAMilkFedVealer, [fldMSAHungMethod] = @fldMSAHungMethod, [fldLotProcessed] = @fldLotProcessed, [fldLevyPecentage] = @fldLevyPecentage, [fldMSRequired] = @fldMSRequired, [fldLevyPerKilo] = @fldLevyPerKilo, [fldTest] = @fldTest, [fldComment] = @fldComment, [fldLevyPHD] = @fldLevyPHD, [fldHideCompanyID] = @fldHideCompanyID, [fldMSASaleyard] = @fldMSASaleyard, [fldProcessorID] = @fldProcessorID, [fldPrivateKill] = @fldPrivateKill, [fldFemalePricePenalty] = @fldFemalePricePenalty, [fldLotOrganicRegistrtionNo] = @fldLotOrganicRegistrtionNo, [fldLotServiceKill] = @fldLotServiceKill, [fldLotOrderNo] = @fldLotOrderNo, [fldLotAdjustmentNote] = @fldLotAdjustmentNote, [fldLotAdjustmentPrice] = @fldLotAdjustmentPrice, [fldLotAdjustmentGST] = @fldLotAdjustmentGST, [fldPricingCode] = @fldPricingCode, [fldLotFileMSA] = @fldLotFileMSA, [fldLotFileNVD] = @fldLotFileNVD, [fldLotFileOrganic] = @fldLotFileOrganic, [fldLotLevyBIO] = @fldLotLevyBIO, [fldLotExport] = @fldLotExport, [fldLotTimeOwned] = @fldLotTimeOwned, [fldLotVendorBread] = @fldLotVendorBread, [fldLotBrand] = @fldLotBrand, [fldLotNLISUploaded] = @fldLotNLISUploaded, [fldMSAFeedType] = @fldMSAFeedType, [fldMSANoDaysOnFeed] = @fldMSANoDaysOnFeed, [fldMSAVendorDecCount] = @fldMSAVendorDecCount, [fldMSAVendorDecSerial] = @fldMSAVendorDecSerial, [fldMSANVDSNPrefix] = @fldMSANVDSNPrefix, [fldLotLineNo] = @fldLotLineNo, [fldEnableHideCredit] = @fldEnableHideCredit, [VendorID] = @VendorID, [VendorPic] = @VendorPic, [VendorMSA] = @VendorMSA, [VendorLPANo] = @VendorLPANo, [OwnerLPANo] = @OwnerLPANo, [fldLotScheduleID] = @fldLotScheduleID, [LotImportedDate] = @LotImportedDate, [fldOperatorCode] = @fldOperatorCode, [ServiceOrderID] = @ServiceOrderID, [CarcaseOrderID] = @CarcaseOrderID, [ExternalID] = @ExternalID" & vbCrLf &
            "WHERE ([fldLotID] = @fldLotID)"

        ' When the connection has a pending local transaction, SqlClient requires the command to
        ' carry that transaction. Passing the caller's stTransaction keeps the statement inside
        ' it; Nothing is acceptable only when no transaction is open.
        Dim scCommand As New SqlCommand(strStatement, scConnection, stTransaction)
        ' CommandTimeout is in seconds and applies to each execution of this command.
        scCommand.CommandTimeout = SQLTIMEOUT
        ' Parameters are matched by name, not position, so their order need not follow the SET
        ' list. No sizes are given, so each NVarChar parameter's size is inferred from its value
        ' at execution.
        scCommand.Parameters.Add("@fldLotID", SqlDbType.BigInt)
        scCommand.Parameters.Add("@fldDate", SqlDbType.DateTime)
        scCommand.Parameters.Add("@fldLotNumber", SqlDbType.Int)
        scCommand.Parameters.Add("@fldDeliveryDate", SqlDbType.DateTime)
        scCommand.Parameters.Add("@fldPen", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@fldProducerID", SqlDbType.BigInt)
        scCommand.Parameters.Add("@fldAgentID", SqlDbType.BigInt)
        scCommand.Parameters.Add("@fldNLISMode", SqlDbType.Bit)
        scCommand.Parameters.Add("@fldSpecieCode", SqlDbType.SmallInt)
        scCommand.Parameters.Add("@fldGradeFedCode", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@fldHeadCount", SqlDbType.Int)
        scCommand.Parameters.Add("@fldHeadCondemned", SqlDbType.Int)
        scCommand.Parameters.Add("@fldHeadDOA", SqlDbType.Int)
        scCommand.Parameters.Add("@fldTailtag", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@fldTrim", SqlDbType.SmallInt)
        scCommand.Parameters.Add("@fldNote", SqlDbType.NVarChar)
        ' SmallMoney holds about ±214,748.3647 with four decimals. A larger value, for example
        ' 300000 per kilo, makes execution fail rather than being truncated.
        scCommand.Parameters.Add("@fldDefaultPriceKG", SqlDbType.SmallMoney)
        scCommand.Parameters.Add("@fldGSTExempt", SqlDbType.Bit)
        scCommand.Parameters.Add("@fldLevyPerHead", SqlDbType.SmallMoney)
        scCommand.Parameters.Add("@fldWeighBillNo", SqlDbType.Int)
        scCommand.Parameters.Add("@fldMSANo", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@fldMSABreedPerc", SqlDbType.SmallInt)
        scCommand.Parameters.Add("@fldMSAHGPStatus", SqlDbType.Bit)
        scCommand.Parameters.Add("@fldMSARinseFlush", SqlDbType.Bit)
        scCommand.Parameters.Add("@fldMSAMilkFedVealer", SqlDbType.Bit)
        scCommand.Parameters.Add("@fldMSAHungMethod", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@fldLotProcessed", SqlDbType.Bit)
        scCommand.Parameters.Add("@fldLevyPecentage", SqlDbType.SmallMoney)
        scCommand.Parameters.Add("@fldMSRequired", SqlDbType.Bit)
        scCommand.Parameters.Add("@fldLevyPerKilo", SqlDbType.SmallMoney)
        scCommand.Parameters.Add("@fldTest", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@fldComment", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@fldLevyPHD", SqlDbType.SmallMoney)
        scCommand.Parameters.Add("@fldHideCompanyID", SqlDbType.BigInt)
        scCommand.Parameters.Add("@fldMSASaleyard", SqlDbType.Bit)
        scCommand.Parameters.Add("@fldProcessorID", SqlDbType.BigInt)
        scCommand.Parameters.Add("@fldPrivateKill", SqlDbType.Bit)
        scCommand.Parameters.Add("@fldFemalePricePenalty", SqlDbType.SmallMoney)
        scCommand.Parameters.Add("@fldLotOrganicRegistrtionNo", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@fldLotServiceKill", SqlDbType.Bit)
        scCommand.Parameters.Add("@fldLotOrderNo", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@fldLotAdjustmentNote", SqlDbType.NVarChar)
        ' This is the only parameter typed Money rather than SmallMoney, so the adjustment price
        ' accepts values beyond the SmallMoney range.
        scCommand.Parameters.Add("@fldLotAdjustmentPrice", SqlDbType.Money)
        scCommand.Parameters.Add("@fldLotAdjustmentGST", SqlDbType.Bit)
        scCommand.Parameters.Add("@fldPricingCode", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@fldLotFileMSA", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@fldLotFileNVD", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@fldLotFileOrganic", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@fldLotLevyBIO", SqlDbType.SmallMoney)
        scCommand.Parameters.Add("@fldLotExport", SqlDbType.Bit)
        scCommand.Parameters.Add("@fldLotTimeOwned", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@fldLotVendorBread", SqlDbType.Bit)
        scCommand.Parameters.Add("@fldLotBrand", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@fldLotNLISUploaded", SqlDbType.Bit)
        scCommand.Parameters.Add("@fldMSAFeedType", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@fldMSANoDaysOnFeed", SqlDbType.Int)
        scCommand.Parameters.Add("@fldMSAVendorDecCount", SqlDbType.Int)
        scCommand.Parameters.Add("@fldMSAVendorDecSerial", SqlDbType.BigInt)
        scCommand.Parameters.Add("@fldMSANVDSNPrefix", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@fldLotLineNo", SqlDbType.Int)
        scCommand.Parameters.Add("@fldEnableHideCredit", SqlDbType.Bit)
        ' VendorID is Int, unlike the other ID parameters, which are BigInt. A value above
        ' 2,147,483,647 cannot be sent through it.
        scCommand.Parameters.Add("@VendorID", SqlDbType.Int)
        scCommand.Parameters.Add("@VendorPic", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@VendorMSA", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@VendorLPANo", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@OwnerLPANo", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@fldLotScheduleID", SqlDbType.BigInt)
        scCommand.Parameters.Add("@LotImportedDate", SqlDbType.DateTime)
        scCommand.Parameters.Add("@fldOperatorCode", SqlDbType.Int)
        scCommand.Parameters.Add("@ServiceOrderID", SqlDbType.BigInt)
        scCommand.Parameters.Add("@CarcaseOrderID", SqlDbType.BigInt)
        scCommand.Parameters.Add("@ExternalID", SqlDbType.NVarChar)

        Return scCommand
    End Function
    Protected Shared Function CreateDelete(scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
        Const strStatement As String = "DELETE FROM [Lot]" & vbCrLf &
            "WHERE [fldLotID] = @fldLotID"

        Dim scCommand As New SqlCommand(strStatement, scConnection, stTransaction)
        scCommand.CommandTimeout = SQLTIMEOUT
        scCommand.Parameters.Add("@fldLotID", SqlDbType.BigInt)

        Return scCommand
    End Function
    ''' <summary>
    ''' Returns a MERGE that brings Lot in line with #Source, which must already exist on the same
    ''' connection. #Source needs every Lot column plus __RecordIndex__, and also the modified-flag
    ''' column when blnUpdate is set. The three flags choose which WHEN clauses are emitted, so at
    ''' least one must be True, because MERGE needs at least one WHEN clause. For example,
    ''' blnInsert=True with the others False only inserts the new rows.
    ''' </summary>
    Protected Shared Function CreateBulkMerge(blnInsert As Boolean, blnUpdate As Boolean, blnDelete As Boolean, _
            ByVal astrPartitionFields As String(), _
            scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand

        ' Each MERGE result is collected in the @Output table variable so the final SELECT can
        ' return them as one result set. The ON test treats two NULL keys as equal, which a plain
        ' = would not. Source key 5 matches target row 5, while a NULL source key matches no row
        ' with a real key and so falls to NOT MATCHED BY TARGET.
        Dim strStatement As String = "DECLARE @Output TABLE([fldLotID] BIGINT, [__Action__] NVARCHAR(10), [__RecordIndex__] BIGINT);" & vbCrLf &
            "MERGE INTO [Lot] AS d" & vbCrLf &
            "USING [#Source] AS s" & vbCrLf &
            "ON (((d.[fldLotID] IS NOT NULL AND s.[fldLotID] IS NOT NULL AND d.[fldLotID] = s.[fldLotID]) OR (d.[fldLotID] IS NULL AND s.[fldLotID] IS NULL)))" & vbCrLf
        ' Partition fields add one equality test per name to the ON condition. For example,
        ' {"fldProducerID"} appends AND (d.[fldProducerID] = s.[fldProducerID]). Nothing or an
        ' empty array adds no condition.
        If astrPartitionFields IsNot Nothing AndAlso astrPartitionFields.Length > 0 Then
            strStatement += "AND (" & String.Join(") AND (", (From strField As String In astrPartitionFields Select "d." & EscapeSqlName(strField) & " = s." & EscapeSqlName(strField)).ToArray) & ")" & vbCrLf
        End If
        If blnInsert Then
            strStatement += "WHEN NOT MATCHED BY TARGET" & vbCrLf
            ' fldLotID is not in the insert list, so the table supplies the new key, and OUTPUT
            ' INSERTED.[fldLotID] reports it back to the caller.
            strStatement += "    THEN INSERT ([fldDate], [fldLotNumber], [fldDeliveryDate], [fldPen], [fldProducerID], [fldAgentID], [fldNLISMode], [fldSpecieCode], [fldGradeFedCode], [fldHeadCount], [fldHeadCondemned], [fldHeadDOA], [fldTailtag], [fldTrim], [fldNote], [fldDefaultPriceKG], [fldGSTExempt], [fldLevyPerHead], [fldWeighBillNo], [fldMSANo], [fldMSABreedPerc], [fldMSAHGPStatus], [fldMSARinseFlush], [fldMSAMilkFedVealer], [fldMSAHungMethod], [fldLotProcessed], [fldLevyPecentage], [fldMSRequired], [fldLevyPerKilo], [fldTest], [fldComment], [fldLevyPHD], [fldHideCompanyID], [fldMSASaleyard], [fldProcessorID], [fldPrivateKill], [fldFemalePricePenalty], [fldLotOrganicRegistrtionNo], [fldLotServiceKill], [fldLotOrderNo], [fldLotAdjustmentNote], [fldLotAdjustmentPrice], [fldLotAdjustmentGST], [fldPricingCode], [fldLotFileMSA], [fldLotFileNVD], [fldLotFileOrganic], [fldLotLevyBIO], [fldLotExport], [fldLotTimeOwned], [fldLotVendorBread], [fldLotBrand], [fldLotNLISUploaded], [fldMSAFeedType], [fldMSANoDaysOnFeed], [fldMSAVendorDecCount], [fldMSAVendorDecSerial], [fldMSANVDSNPrefix], [fldLotLineNo], [fldEnableHideCredit], [VendorID], [VendorPic], [VendorMSA], [VendorLPANo], [OwnerLPANo], [fldLotScheduleID], [LotImportedDate], [fldOperatorCode], [ServiceOrderID], [CarcaseOrderID], [ExternalID])" & vbCrLf
            strStatement += "    VALUES (s.[fldDate], s.[fldLotNumber], s.[fldDeliveryDate], s.[fldPen], s.[fldProducerID], s.[fldAgentID], s.[fldNLISMode], s.[fldSpecieCode], s.[fldGradeFedCode], s.[fldHeadCount], s.[fldHeadCondemned], s.[fldHeadDOA], s.[fldTailtag], s.[fldTrim], s.[fldNote], s.[fldDefaultPriceKG], s.[fldGSTExempt], s.[fldLevyPerHead], s.[fldWeighBillNo], s.[fldMSANo], s.[fldMSABreedPerc], s.[fldMSAHGPStatus], s.[fldMSARinseFlush], s.[fldMSAMilkFedVealer], s.[fldMSAHungMethod], s.[fldLotProcessed], s.[fldLevyPecentage], s.[fldMSRequired], s.[fldLevyPerKilo], s.[fldTest], s.[fldComment], s.[fldLevyPHD], s.[fldHideCompanyID], s.[fldMSASaleyard], s.[fldProcessorID], s.[fldPrivateKill], s.[fldFemalePricePenalty], s.[fldLotOrganicRegistrtionNo], s.[fldLotServiceKill], s.[fldLotOrderNo], s.[fldLotAdjustmentNote], s.[fldLotAdjustmentPrice], s.[fldLotAdjustmentGST], s.[fldPricingCode], s.[fldLotFileMSA], s.[fldLotFileNVD], s.[fldLotFileOrganic], s.[fldLotLevyBIO], s.[fldLotExport], s.[fldLotTimeOwned], s.[fldLotVendorBread], s.[fldLotBrand], s.[fldLotNLISUploaded], s.[fldMSAFeedType], s.[fldMSANoDaysOnFeed], s.[fldMSAVendorDecCount], s.[fldMSAVendorDecSerial], s.[fldMSANVDSNPrefix], s.[fldLotLineNo], s.[fldEnableHideCredit], s.[VendorID], s.[VendorPic], s.[VendorMSA], s.[VendorLPANo], s.[OwnerLPANo], s.[fldLotScheduleID], s.[LotImportedDate], s.[fldOperatorCode], s.[ServiceOrderID], s.[CarcaseOrderID], s.[ExternalID])" & vbCrLf
        End If
        If blnDelete Then
            ' Without partition fields, every Lot row absent from #Source is deleted, which means
            ' the whole table outside #Source. With partition fields, only target rows whose
            ' partition columns equal the matching parameters are deleted. For example,
            ' {"fldProducerID"} gives AND (d.[fldProducerID] = @fldProducerID). This method adds
            ' no such parameters, so the caller must add them.
            If astrPartitionFields IsNot Nothing AndAlso astrPartitionFields.Length > 0 Then
                ' Here the parameter names use the raw field name while the column side is
                ' escaped, so a field name must also be a valid parameter name.
                strStatement += "WHEN NOT MATCHED BY SOURCE AND (" & String.Join(") AND (", (From strField As String In astrPartitionFields Select "d." & EscapeSqlName(strField) & " = @" & strField).ToArray) & ")" & vbCrLf
            Else
                strStatement += "WHEN NOT MATCHED BY SOURCE" & vbCrLf
            End If
            strStatement += "    THEN DELETE" & vbCrLf
        End If
        If blnUpdate Then
            ' Only matched rows whose flag column equals 1 are updated, so unchanged rows in
            ' #Source are left alone. The flag name has no s. prefix, so it must resolve to a
            ' #Source column alone, or the statement is ambiguous.
            strStatement += "WHEN MATCHED AND " & EscapeSqlName(BULK_MERGE_MODIFIED_FLAG_FIELD) & " = 1" & vbCrLf
            strStatement += "    THEN UPDATE SET d.[fldDate] = s.[fldDate], d.[fldLotNumber] = s.[fldLotNumber], d.[fldDeliveryDate] = s.[fldDeliveryDate], d.[fldPen] = s.[fldPen], d.[fldProducerID] = s.[fldProducerID], d.[fldAgentID] = s.[fldAgentID], d.[fldNLISMode] = s.[fldNLISMode], d.[fldSpecieCode] = s.[fldSpecieCode], d.[fldGradeFedCode] = s.[fldGradeFedCode], d.[fldHeadCount] = s.[fldHeadCount], d.[fldHeadCondemned] = s.[fldHeadCondemned], d.[fldHeadDOA] = s.[fldHeadDOA], d.[fldTailtag] = s.[fldTailtag], d.[fldTrim] = s.[fldTrim], d.[fldNote] = s.[fldNote], d.[fldDefaultPriceKG] = s.[fldDefaultPriceKG], d.[fldGSTExempt] = s.[fldGSTExempt], d.[fldLevyPerHead] = s.[fldLevyPerHead], d.[fldWeighBillNo] = s.[fldWeighBillNo], d.[fldMSANo] = s.[fldMSANo], d.[fldMSABreedPerc] = s.[fldMSABreedPerc], d.[fldMSAHGPStatus] = s.[fldMSAHGPStatus], d.[fldMSARinseFlush] = s.[fldMSARinseFlush], d.[fldMSAMilkFedVealer] = s.[fldMSAMilkFedVealer], d.[fldMSAHungMethod] = s.[fldMSAHungMethod], d.[fldLotProcessed] = s.[fldLotProcessed], d.[fldLevyPecentage] = s.[fldLevyPecentage], d.[fldMSRequired] = s.[fldMSRequired], d.[fldLevyPerKilo] = s.[fldLevyPerKilo], d.[fldTest] = s.[fldTest], d.[fldComment] = s.[fldComment], d.[fldLevyPHD] = s.[fldLevyPHD], d.[fldHideCompanyID] = s.[fldHideCompanyID], d.[fldMSASaleyard] = s.[fldMSASaleyard], d.[fldProcessorID] = s.[fldProcessorID], d.[fldPrivateKill] = s.[fldPrivateKill], d.[fldFemalePricePenalty] = s.[fldFemalePricePenalty], d.[fldLotOrganicRegistrtionNo] = s.[fldLotOrganicRegistrtionNo], d.[fldLotServiceKill] = s.[fldLotServiceKill], d.[fldLotOrderNo] = s.[fldLotOrderNo], d.[fldLotAdjustmentNote] = s.[fldLotAdjustmentNote], d.[fldLotAdjustmentPrice] = s.[fldLotAdjustmentPrice], d.[fldLotAdjustmentGST] = s.[fldLotAdjustmentGST], d.[fldPricingCode] = s.[fldPricingCode], d.[fldLotFileMSA] = s.[fldLotFileMSA], d.[fldLotFileNVD] = s.[fldLotFileNVD], d.[fldLotFileOrganic] = s.[fldLotFileOrganic], d.[fldLotLevyBIO] = s.[fldLotLevyBIO], d.[fldLotExport] = s.[fldLotExport], d.[fldLotTimeOwned] = s.[fldLotTimeOwned], d.[fldLotVendorBread] = s.[fldLotVendorBread], d.[fldLotBrand] = s.[fldLotBrand], d.[fldLotNLISUploaded] = s.[fldLotNLISUploaded], d.[fldMSAFeedType] = s.[fldMSAFeedType], d.[fldMSANoDaysOnFeed] = s.[fldMSANoDaysOnFeed], d.[fldMSAVendorDecCount] = s.[fldMSAVendorDecCount], d.[fldMSAVendorDecSerial] = s.[fldMSAVendorDecSerial], d.[fldMSANVDSNPrefix] = s.[fldMSANVDSNPrefix], d.[fldLotLineNo] = s.[fldLotLineNo], d.[fldEnableHideCredit] = s.[fldEnableHideCredit], d.[VendorID] = s.[VendorID], d.[VendorPic] = s.[VendorPic], d.[VendorMSA] = s.[VendorMSA], d.[VendorLPANo] = s.[VendorLPANo], d.[OwnerLPANo] = s.[OwnerLPANo], d.[fldLotScheduleID] = s.[fldLotScheduleID], d.[LotImportedDate] = s.[LotImportedDate], d.[fldOperatorCode] = s.[fldOperatorCode], d.[ServiceOrderID] = s.[ServiceOrderID], d.[CarcaseOrderID] = s.[CarcaseOrderID], d.[ExternalID] = s.[ExternalID]" & vbCrLf
        End If
        ' $action yields INSERT, UPDATE or DELETE. For deleted rows INSERTED.[fldLotID] is NULL,
        ' and so is s.[__RecordIndex__], because no source row exists. The semicolon is required,
        ' since SQL Server demands that a MERGE statement be terminated.
        strStatement += "OUTPUT INSERTED.[fldLotID], $action, s.[__RecordIndex__] INTO @Output;" & vbCrLf
        ' This is the only result set, so the caller reads it with a data reader. Each row holds
        ' the key, the action name and the record index.
        strStatement += "SELECT * FROM @Output"

        ' The statement text is rebuilt on every call from the flags and the partition list, so
        ' commands built with different arguments are not interchangeable.
        Dim scCommand As New SqlCommand(strStatement, scConnection, stTransaction)
        scCommand.CommandTimeout = SQLTIMEOUT

        Return scCommand
    End Function
    ''' <summary>
    ''' Deletes every Lot row whose key matches a #Source row, using the same NULL-equal key test as
    ''' the merge. There is no OUTPUT, so the caller learns only the rows-affected count. A key
    ''' repeated in #Source still removes its Lot row only once.
    ''' </summary>
    Protected Shared Function CreateBulkDelete(scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
        Const strStatement As String = "DELETE d" & vbCrLf &
            "FROM [Lot] d" & vbCrLf &
            "INNER JOIN [#Source] s ON (((d.[fldLotID] IS NOT NULL AND s.[fldLotID] IS NOT NULL AND d.[fldLotID] = s.[fldLotID]) OR (d.[fldLotID] IS NULL AND s.[fldLotID] IS NULL)))"

        Dim scCommand As New SqlCommand(strStatement, scConnection, stTransaction)
        scCommand.CommandTimeout = SQLTIMEOUT

        Return scCommand
    End Function
#End Region ' SqlCommand creation

#Region " Helpers "
    ''' <summary>
    ''' Wraps a name in brackets and doubles each ']' so that the whole name stays one identifier.
    ''' For example, "a]b" becomes "[a]]b]". A Nothing name throws NullReferenceException at the
    ''' Replace call.
    ''' </summary>
    Protected Shared Function EscapeSqlName(ByVal strName As String) As String
        Return "[" & strName.Replace("]", "]]") & "]"
    End Function
#End Region ' Helpers

#Region " Ordinals "
    Partial Public NotInheritable Class Ordinals
        ''' <summary>
        ''' Holds one column position per Lot column, in the same order as the update parameters.
        ''' Each field is 0 until assigned, and 0 is also a valid position, so an unassigned field
        ''' silently refers to the first column.
        ''' </summary>
        Public FieldfldLotID As Integer
        Public FieldfldDate As Integer
        Public FieldfldLotNumber As Integer
        Public FieldfldDeliveryDate As Integer
        Public FieldfldPen As Integer
        Public FieldfldProducerID As Integer
        Public FieldfldAgentID As Integer
        Public FieldfldNLISMode As Integer
        Public FieldfldSpecieCode As Integer
        Public FieldfldGradeFedCode As Integer
        Public FieldfldHeadCount As Integer
        Public FieldfldHeadCondemned As Integer
        Public FieldfldHeadDOA As Integer
        Public FieldfldTailtag As Integer
        Public FieldfldTrim As Integer
        Public FieldfldNote As Integer
        Public FieldfldDefaultPriceKG As Integer
        Public FieldfldGSTExempt As Integer
        Public FieldfldLevyPerHead As Integer
        Public FieldfldWeighBillNo As Integer
        Public FieldfldMSANo As Integer
        Public FieldfldMSABreedPerc As Integer
        Public FieldfldMSAHGPStatus As Integer
        Public FieldfldMSARinseFlush As Integer
        Public FieldfldMSAMilkFedVealer As Integer
        Public FieldfldMSAHungMethod As Integer
        Public FieldfldLotProcessed As Integer
        Public FieldfldLevyPecentage As Integer
        Public FieldfldMSRequired As Integer
        Public FieldfldLevyPerKilo As Integer
        Public FieldfldTest As Integer
        Public FieldfldComment As Integer
        Public FieldfldLevyPHD As Integer
        Public FieldfldHideCompanyID As Integer
        Public FieldfldMSASaleyard As Integer
        Public FieldfldProcessorID As Integer
        Public FieldfldPrivateKill As Integer
        Public FieldfldFemalePricePenalty As Integer
        Public FieldfldLotOrganicRegistrtionNo As Integer
        Public FieldfldLotServiceKill As Integer
        Public FieldfldLotOrderNo As Integer
        Public FieldfldLotAdjustmentNote As Integer
        Public FieldfldLotAdjustmentPrice As Integer
        Public FieldfldLotAdjustmentGST As Integer
        Public FieldfldPricingCode As Integer
        Public FieldfldLotFileMSA As Integer
        Public FieldfldLotFileNVD As Integer
        Public FieldfldLotFileOrganic As Integer
        Public FieldfldLotLevyBIO As Integer
        Public FieldfldLotExport As Integer
        Public FieldfldLotTimeOwned As Integer
        Public FieldfldLotVendorBread As Integer
        Public FieldfldLotBrand As Integer
        Public FieldfldLotNLISUploaded As Integer
        Public FieldfldMSAFeedType As Integer
        Public FieldfldMSANoDaysOnFeed As Integer
        Public FieldfldMSAVendorDecCount As Integer
        Public FieldfldMSAVendorDecSerial As Integer
        Public FieldfldMSANVDSNPrefix As Integer
        Public FieldfldLotLineNo As Integer
        Public FieldfldEnableHideCredit As Integer
        Public FieldVendorID As Integer
        Public FieldVendorPic As Integer
        Public FieldVendorMSA As Integer
        Public FieldVendorLPANo As Integer
        Public FieldOwnerLPANo As Integer
        Public FieldfldLotScheduleID As Integer
        Public FieldLotImportedDate As Integer
        Public FieldfldOperatorCode As Integer
        Public FieldServiceOrderID As Integer
        Public FieldCarcaseOrderID As Integer
        Public FieldExternalID As Integer
    End Class
#End Region ' Ordinals

End Class
