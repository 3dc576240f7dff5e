Imports System.Data.SqlClient
Imports System.ComponentModel


Partial Public Class DbPcsLot
Implements INotifyPropertyChanged

#Region "Members and Properties"

#End Region

#Region "Helper functions"

    ''' <summary>
    ''' Creates the staging table that bulk-merged lot rows are copied into. The command is bound to
    ''' both the connection and the transaction, so the table is created inside the caller's
    ''' transaction. If the connection already has an open local transaction, ADO.NET refuses to run
    ''' a command whose Transaction is left unset.
    ''' </summary>
    Protected Shared Sub CreateMergeSourceTempTable(scConnection As SqlConnection, stTransaction As SqlTransaction)
        ' #Source is a local temp table, so only this connection's session can see it. Its name is
        ' shared with the delete source table, so only one of the two can exist at a time, and
        ' DropSourceTempTable must run before the other is created. The column names and types
        ' mirror CreateBulkMergeTable. [__RecordIndex__] is filled by the server, numbering rows
        ' 0, 1, 2 in the order they arrive, and has no DataTable column.
        Dim strSQL As String = "CREATE TABLE [#Source] ([fldLotID] BIGINT, [fldDate] DATETIME, [fldLotNumber] INT, [fldDeliveryDate] DATETIME, [fldPen] VARCHAR(MAX), [fldProducerID] BIGINT, [fldAgentID] BIGINT, [fldNLISMode] BIT, [fldSpecieCode] SMALLINT, [fldGradeFedCode] VARCHAR(MAX), [fldHeadCount] INT, [fldHeadCondemned] INT, [fldHeadDOA] INT, [fldTailtag] VARCHAR(MAX), [fldTrim] SMALLINT, [fldNote] VARCHAR(MAX), [fldDefaultPriceKG] SMALLMONEY, [fldGSTExempt] BIT, [fldLevyPerHead] SMALLMONEY, [fldWeighBillNo] INT, [fldMSANo] VARCHAR(MAX), [fldMSABreedPerc] SMALLINT, [fldMSAHGPStatus] BIT, [fldMSARinseFlush] BIT, [fldMSAMilkFedVealer] BIT, [fldMSAHungMethod] VARCHAR(MAX), [fldLotProcessed] BIT, [fldLevyPecentage] SMALLMONEY, [fldMSRequired] BIT, [fldLevyPerKilo] SMALLMONEY, [fldTest] VARCHAR(MAX), [fldComment] VARCHAR(MAX), [fldLevyPHD] SMALLMONEY, [fldHideCompanyID] BIGINT, [fldMSASaleyard] BIT, [fldProcessorID] BIGINT, [fldPrivateKill] BIT, [fldFemalePricePenalty] SMALLMONEY, [fldLotOrganicRegistrtionNo] VARCHAR(MAX), [fldLotServiceKill] BIT, [fldLotOrderNo] VARCHAR(MAX), [fldLotAdjustmentNote] VARCHAR(MAX), [fldLotAdjustmentPrice] MONEY, [fldLotAdjustmentGST] BIT, [fldPricingCode] VARCHAR(MAX), [fldLotFileMSA] VARCHAR(MAX), [fldLotFileNVD] VARCHAR(MAX), [fldLotFileOrganic] VARCHAR(MAX), [fldLotLevyBIO] SMALLMONEY, [fldLotExport] BIT, [fldLotTimeOwned] VARCHAR(MAX), [fldLotVendorBread] BIT, [fldLotBrand] VARCHAR(MAX), [fldLotNLISUploaded] BIT, [fldMSAFeedType] VARCHAR(MAX), [fldMSANoDaysOnFeed] INT, [fldMSAVendorDecCount] INT, [fldMSAVendorDecSerial] BIGINT, [fldMSANVDSNPrefix] VARCHAR(MAX), [fldLotLineNo] INT, [fldEnableHideCredit] BIT, [VendorID] INT, [VendorPic] NVARCHAR(MAX), [VendorMSA] NVARCHAR(MAX), [VendorLPANo] NVARCHAR(MAX), [OwnerLPANo] NVARCHAR(MAX), [fldLotScheduleID] BIGINT, [LotImportedDate] DATETIME, [fldOperatorCode] INT, [ServiceOrderID] BIGINT, [CarcaseOrderID] BIGINT, [ExternalID] VARCHAR(MAX), [__RecordIndex__] BIGINT IDENTITY(0, 1), [__MODIFIED__] BIT NOT NULL)"

        ' Using disposes the command as soon as the statement has run. ExecuteNonQuery's row count
        ' is ignored because CREATE TABLE returns no rows worth checking.
        Using scCommand As New SqlCommand(strSQL, scConnection, stTransaction)
            ' CommandTimeout is measured in seconds. The same SQLTIMEOUT value is applied to every
            ' command built in this file.
            scCommand.CommandTimeout = SQLTIMEOUT
            scCommand.ExecuteNonQuery()
        End Using

    End Sub

    ''' <summary>
    ''' Creates the one-column staging table for bulk deletes. It is meant to be filled from a
    ''' DataTable built by CreateBulkDeleteTable, whose single column has the same name and a
    ''' matching Long type.
    ''' </summary>
    Protected Shared Sub CreateDeleteSourceTempTable(scConnection As SqlConnection, stTransaction As SqlTransaction)

        ' This uses the same #Source name as the merge table, so creating it while the merge table
        ' still exists on this session fails.
        Dim strSQL As String = "CREATE TABLE [#Source] ([fldLotID] BIGINT)"

        Using scCommand As New SqlCommand(strSQL, scConnection, stTransaction)
            scCommand.CommandTimeout = SQLTIMEOUT
            scCommand.ExecuteNonQuery()
        End Using

    End Sub

    ''' <summary>
    ''' Frees the #Source name, whichever of the two staging tables currently holds it. Without this
    ''' call, the table stays on the session until the session ends.
    ''' </summary>
    Protected Shared Sub DropSourceTempTable(scConnection As SqlConnection, stTransaction As SqlTransaction)

        ' This fails if #Source was never created on this session or was already dropped.
        Dim strSQL As String = "DROP TABLE [#Source]"

        ' Like the create commands, this runs inside the caller's transaction.
        Using scCommand As New SqlCommand(strSQL, scConnection, stTransaction)
            scCommand.CommandTimeout = SQLTIMEOUT
            scCommand.ExecuteNonQuery()
        End Using

    End Sub

    ''' <summary>
    ''' The column names follow #Source in CreateMergeSourceTempTable, without [__RecordIndex__],
    ''' and they must be changed together. Decimal columns that land in SMALLMONEY must fit between
    ''' -214,748.3648 and 214,748.3647, or the server rejects them.
    ''' </summary>
    Protected Shared Function CreateBulkMergeTable() As DataTable

        ' Returns an empty table with its schema only. The caller adds the rows and must set the
        ' modified flag on each one.
        Dim dtLot As New DataTable("Lot")

        ' The columns follow the order of #Source, apart from [__RecordIndex__]. A new lot column
        ' should be added at the same position here, in the temp table, in CreateSelect and, when
        ' it is inserted, in CreateInsert.
        With dtLot.Columns
            ' fldLotID is carried here for merging, but CreateInsert leaves it out and reads it
            ' back, because the server generates it on insert.
            .Add("fldLotID", GetType(Long))
            ' Date is the Visual Basic keyword for System.DateTime, so this column has exactly the
            ' same type as fldDeliveryDate below.
            .Add("fldDate", GetType(Date))
            .Add("fldLotNumber", GetType(Integer))
            .Add("fldDeliveryDate", GetType(DateTime))
            .Add("fldPen", GetType(String))
            .Add("fldProducerID", GetType(Long))
            .Add("fldAgentID", GetType(Long))
            .Add("fldNLISMode", GetType(Boolean))
            .Add("fldSpecieCode", GetType(Short))
            .Add("fldGradeFedCode", GetType(String))
            .Add("fldHeadCount", GetType(Integer))
            .Add("fldHeadCondemned", GetType(Integer))
            .Add("fldHeadDOA", GetType(Integer))
            .Add("fldTailtag", GetType(String))
            .Add("fldTrim", GetType(Short))
            .Add("fldNote", GetType(String))
            .Add("fldDefaultPriceKG", GetType(Decimal))
            .Add("fldGSTExempt", GetType(Boolean))
            .Add("fldLevyPerHead", GetType(Decimal))
            .Add("fldWeighBillNo", GetType(Integer))
            .Add("fldMSANo", GetType(String))
            .Add("fldMSABreedPerc", GetType(Short))
            .Add("fldMSAHGPStatus", GetType(Boolean))
            .Add("fldMSARinseFlush", GetType(Boolean))
            .Add("fldMSAMilkFedVealer", GetType(Boolean))
            .Add("fldMSAHungMethod", GetType(String))
            .Add("fldLotProcessed", GetType(Boolean))
            .Add("fldLevyPecentage", GetType(Decimal))
            .Add("fldMSRequired", GetType(Boolean))
            .Add("fldLevyPerKilo", GetType(Decimal))
            .Add("fldTest", GetType(String))
            .Add("fldComment", GetType(String))
            .Add("fldLevyPHD", GetType(Decimal))
            .Add("fldHideCompanyID", GetType(Long))
            .Add("fldMSASaleyard", GetType(Boolean))
            .Add("fldProcessorID", GetType(Long))
            .Add("fldPrivateKill", GetType(Boolean))
            .Add("fldFemalePricePenalty", GetType(Decimal))
            .Add("fldLotOrganicRegistrtionNo", GetType(String))
            .Add("fldLotServiceKill", GetType(Boolean))
            .Add("fldLotOrderNo", GetType(String))
            .Add("fldLotAdjustmentNote", GetType(String))
            ' This Decimal lands in a MONEY column, not SMALLMONEY, so it is not held to the
            ' narrower range given in the summary.
            .Add("fldLotAdjustmentPrice", GetType(Decimal))
            .Add("fldLotAdjustmentGST", GetType(Boolean))
            .Add("fldPricingCode", GetType(String))
            .Add("fldLotFileMSA", GetType(String))
            .Add("fldLotFileNVD", GetType(String))
            .Add("fldLotFileOrganic", GetType(String))
            .Add("fldLotLevyBIO", GetType(Decimal))
            .Add("fldLotExport", GetType(Boolean))
            .Add("fldLotTimeOwned", GetType(String))
            .Add("fldLotVendorBread", GetType(Boolean))
            .Add("fldLotBrand", GetType(String))
            .Add("fldLotNLISUploaded", GetType(Boolean))
            .Add("fldMSAFeedType", GetType(String))
            .Add("fldMSANoDaysOnFeed", GetType(Integer))
            .Add("fldMSAVendorDecCount", GetType(Integer))
            .Add("fldMSAVendorDecSerial", GetType(Long))
            .Add("fldMSANVDSNPrefix", GetType(String))
            .Add("fldLotLineNo", GetType(Integer))
            .Add("fldEnableHideCredit", GetType(Boolean))
            ' From here on, the column names drop the fld prefix, as they do in #Source and in the
            ' Lot queries.
            .Add("VendorID", GetType(Integer))
            ' The fld text columns are VARCHAR(MAX) in #Source, but the Vendor and Owner text
            ' columns here are NVARCHAR(MAX).
            .Add("VendorPic", GetType(String))
            .Add("VendorMSA", GetType(String))
            .Add("VendorLPANo", GetType(String))
            .Add("OwnerLPANo", GetType(String))
            .Add("fldLotScheduleID", GetType(Long))
            .Add("LotImportedDate", GetType(DateTime))
            .Add("fldOperatorCode", GetType(Integer))
            .Add("ServiceOrderID", GetType(Long))
            .Add("CarcaseOrderID", GetType(Long))
            .Add("ExternalID", GetType(String))
            ' Every row needs this set, because the matching temp-table column is NOT NULL.
            .Add(BULK_MERGE_MODIFIED_FLAG_FIELD, GetType(Boolean))
        End With

        ' The table is returned with no rows. Filling it and sending it to #Source is left to the
        ' caller.
        Return dtLot

    End Function


    ''' <summary>
    ''' This holds only lot IDs, matching the single column of the delete source table.
    ''' </summary>
    Protected Shared Function CreateBulkDeleteTable() As DataTable

        ' Uses the same table name as the merge table. Only the column set differs between the
        ' two.
        Dim dtLot As New DataTable("Lot")

        ' Must stay the same name and type as the only column that CreateDeleteSourceTempTable
        ' creates.
        dtLot.Columns.Add("fldLotID", GetType(Long))

        Return dtLot

    End Function


    ''' <summary>
    ''' This returns the first column of the first row, Nothing when there are no rows, and
    ''' DBNull.Value when that cell is NULL. For a CreateInsert command, that value is the new
    ''' fldLotID.
    ''' </summary>
    Protected Shared Function LoadFromScalar(scCommand As SqlCommand) As Object

        ' The value comes back as Object. For the count command it is an Integer, because COUNT(*)
        ' returns INT. For the insert command it is a Long, because @Output holds a BIGINT.
        Return scCommand.ExecuteScalar

    End Function

    ''' <summary>
    ''' This returns Nothing when the query yields no rows. Rows after the first are never read.
    ''' </summary>
    Protected Shared Function LoadFromCommand(scCommand As SqlCommand) As DbPcsLot

        ' Stays Nothing unless Read finds a row. That is how callers can tell "not found" apart
        ' from a loaded lot.
        Dim dbcLot As DbPcsLot = Nothing

        ' Uses the default reader behaviour, so the connection stays open for the caller's next
        ' command once the reader is closed.
        Using srReader As SqlDataReader = scCommand.ExecuteReader

            Try

                ' Read runs only once, so a query that matches several rows still yields just the
                ' first, in whatever order the query sets.
                If srReader.Read Then
                    ' The reader is passed while it is positioned on the current row. The
                    ' constructor must take its values before the reader moves on or closes.
                    dbcLot = New DbPcsLot(srReader)
                End If

            Finally
                ' Closing the reader in Finally, even when the constructor throws, frees the
                ' connection. A SqlConnection without MARS allows only one open reader at a time.
                srReader.Close()
            End Try

        End Using

        Return dbcLot

    End Function

    ''' <summary>
    ''' This returns an empty list, never Nothing, when no rows match.
    ''' </summary>
    Protected Shared Function LoadFromCommandList(scCommand As SqlCommand) As List(Of DbPcsLot)

        ' The list is created before the query runs, so a query with no rows returns it empty.
        Dim lstDbcLots As New List(Of DbPcsLot)

        Using srReader As SqlDataReader = scCommand.ExecuteReader

            Try

                ' Rows are added in the order the reader returns them. That order is only fixed
                ' when the command was built with sort strings.
                While srReader.Read
                    lstDbcLots.Add(New DbPcsLot(srReader))
                End While

            Finally
                ' Close runs even if a row fails to load. Rows added before the failure are lost,
                ' because the exception skips the Return.
                srReader.Close()
            End Try

        End Using

        Return lstDbcLots

    End Function


    ''' <summary>
    ''' Setting the type explicitly stops ADO.NET from inferring it from the value. A Value of
    ''' Nothing sends no parameter at all and the command fails, so pass DBNull.Value to send SQL
    ''' NULL.
    ''' </summary>
    Protected Shared Function CreateParam(strName As String, sdtType As SqlDbType, objValue As Object) As SqlParameter
        Return New SqlParameter(strName, sdtType) With {.Value = objValue}
    End Function

    ''' <summary>
    ''' Builds an unexecuted COUNT command on the caller's connection and transaction. The caller
    ''' runs it, for example through LoadFromScalar, and must dispose it.
    ''' </summary>
    Protected Shared Function CreateCount(astrWhere() As String, aspParams() As SqlParameter, scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand

        ' COUNT(*) counts every matching row, NULLs included, and returns INT. A count above
        ' Integer.MaxValue makes the server raise an overflow error.
        Dim strSQL As String = "SELECT COUNT(*)" & vbNewLine & _
                               "FROM [Lot]"

        ' Each where string is raw SQL wrapped in its own parentheses, so an OR inside one clause
        ' cannot leak into the others. For example, {"[fldHeadCount] > @n", "[fldTest] = @a OR
        ' [fldTest] = @b"} becomes WHERE ([fldHeadCount] > @n), then a new line, then AND
        ' ([fldTest] = @a OR [fldTest] = @b). A Nothing or empty array leaves out WHERE, so every
        ' Lot row is counted.
        If astrWhere IsNot Nothing AndAlso astrWhere.Length > 0 Then
            strSQL &= vbNewLine & _
                      "WHERE (" & String.Join(")" & vbNewLine & _
                                              "AND (", astrWhere) & ")"
        End If

        ' The command is handed back undisposed. The caller owns it and must dispose it after
        ' running it.
        Dim scCommand As New SqlCommand(strSQL, scConnection, stTransaction)

        scCommand.CommandTimeout = SQLTIMEOUT

        If aspParams IsNot Nothing AndAlso aspParams.Length > 0 Then
            ' An SqlParameter can belong to only one command's collection. Passing the same
            ' parameter objects to a second command throws.
            scCommand.Parameters.AddRange(aspParams)
        End If

        Return scCommand

    End Function

    ''' <summary>
    ''' Passes the same connection, transaction, filters and parameters through to the full
    ''' overload.
    ''' </summary>
    Protected Shared Function CreateSelect(astrWhere() As String, aspParams() As SqlParameter, astrSort() As String, scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
        ' A limit of -1 means no TOP clause, so every matching row is returned.
        Return CreateSelect(astrWhere, aspParams, astrSort, -1, scConnection, stTransaction)
    End Function

    ''' <summary>
    ''' Builds an unexecuted SELECT over Lot. It is meant to be run through LoadFromCommand or
    ''' LoadFromCommandList.
    ''' </summary>
    Protected Shared Function CreateSelect(astrWhere() As String, aspParams() As SqlParameter, astrSort() As String, intLimit As Integer, scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand

        Dim strSQL As String

        ' Any negative limit leaves out TOP. A limit of 0 gives TOP (0), which returns no rows.
        If intLimit < 0 Then
            strSQL = "SELECT "
        Else
            ' intLimit is an Integer, so concatenating it can only add digits. For example, 25
            ' gives SELECT TOP (25) followed by the column list.
            strSQL = "SELECT TOP (" & intLimit & ") "
        End If

        ' The column list matches the lot columns of CreateBulkMergeTable in the same order,
        ' without the modified flag. Whatever this query returns is what the reader-based
        ' constructor receives.
        strSQL &= "[fldLotID], [fldDate], [fldLotNumber], [fldDeliveryDate], [fldPen], [fldProducerID], [fldAgentID], [fldNLISMode], [fldSpecieCode], [fldGradeFedCode], [fldHeadCount], [fldHeadCondemned], [fldHeadDOA], [fldTailtag], [fldTrim], [fldNote], [fldDefaultPriceKG], [fldGSTExempt], [fldLevyPerHead], [fldWeighBillNo], [fldMSANo], [fldMSABreedPerc], [fldMSAHGPStatus], [fldMSARinseFlush], [fldMSAMilkFedVealer], [fldMSAHungMethod], [fldLotProcessed], [fldLevyPecentage], [fldMSRequired], [fldLevyPerKilo], [fldTest], [fldComment], [fldLevyPHD], [fldHideCompanyID], [fldMSASaleyard], [fldProcessorID], [fldPrivateKill], [fldFemalePricePenalty], [fldLotOrganicRegistrtionNo], [fldLotServiceKill], [fldLotOrderNo], [fldLotAdjustmentNote], [fldLotAdjustmentPrice], [fldLotAdjustmentGST], [fldPricingCode], [fldLotFileMSA], [fldLotFileNVD], [fldLotFileOrganic], [fldLotLevyBIO], [fldLotExport], [fldLotTimeOwned], [fldLotVendorBread], [fldLotBrand], [fldLotNLISUploaded], [fldMSAFeedType], [fldMSANoDaysOnFeed], [fldMSAVendorDecCount], [fldMSAVendorDecSerial], [fldMSANVDSNPrefix], [fldLotLineNo], [fldEnableHideCredit], [VendorID], [VendorPic], [VendorMSA], [VendorLPANo], [OwnerLPANo], [fldLotScheduleID], [LotImportedDate], [fldOperatorCode], [ServiceOrderID], [CarcaseOrderID], [ExternalID]" & vbNewLine & _
                    "FROM [Lot]"

        ' Builds WHERE the same way as CreateCount, so the same filter array gives the same rows
        ' to both commands.
        If astrWhere IsNot Nothing AndAlso astrWhere.Length > 0 Then
            strSQL &= vbNewLine & _
                      "WHERE (" & String.Join(")" & vbNewLine & _
                                              "AND (", astrWhere) & ")"
        End If

        ' Sort strings are raw SQL joined with commas. For example, {"[fldDate] DESC",
        ' "[fldLotNumber]"} becomes ORDER BY [fldDate] DESC, [fldLotNumber].
        If astrSort IsNot Nothing AndAlso astrSort.Length > 0 Then
            strSQL &= vbNewLine & _
                      "ORDER BY " & String.Join(", ", astrSort)
        End If

        ' As with CreateCount, the caller owns this command and must dispose it.
        Dim scCommand As New SqlCommand(strSQL, scConnection, stTransaction)

        scCommand.CommandTimeout = SQLTIMEOUT

        ' Parameter names used inside the where strings must match the names of these parameters,
        ' or the server reports an undeclared variable.
        If aspParams IsNot Nothing AndAlso aspParams.Length > 0 Then
            scCommand.Parameters.AddRange(aspParams)
        End If

        Return scCommand

    End Function

    ''' <summary>
    ''' Builds a reusable insert command for one Lot row that returns the generated fldLotID as its
    ''' only result.
    ''' </summary>
    Protected Shared Function CreateInsert(scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand

        ' The batch inserts through OUTPUT INTO a table variable and then selects from it. On a
        ' table with enabled triggers, SQL Server rejects a plain OUTPUT clause with no INTO, but
        ' it accepts this form. Since one row is inserted per run, @Output holds one value, and
        ' ExecuteScalar reads it from the final SELECT.
        Dim strSQL As String = "DECLARE @Output TABLE([fldLotID] BIGINT);" & vbNewLine & _
                               "INSERT INTO [Lot] ([fldDate], [fldLotNumber], [fldDeliveryDate], [fldPen], [fldProducerID], [fldAgentID], [fldNLISMode], [fldSpecieCode], [fldGradeFedCode], [fldHeadCount], [fldHeadCondemned], [fldHeadDOA], [fldTailtag], [fldTrim], [fldNote], [fldDefaultPriceKG], [fldGSTExempt], [fldLevyPerHead], [fldWeighBillNo], [fldMSANo], [fldMSABreedPerc], [fldMSAHGPStatus], [fldMSARinseFlush], [fldMSAMilkFedVealer], [fldMSAHungMethod], [fldLotProcessed], [fldLevyPecentage], [fldMSRequired], [fldLevyPerKilo], [fldTest], [fldComment], [fldLevyPHD], [fldHideCompanyID], [fldMSASaleyard], [fldProcessorID], [fldPrivateKill], [fldFemalePricePenalty], [fldLotOrganicRegistrtionNo], [fldLotServiceKill], [fldLotOrderNo], [fldLotAdjustmentNote], [fldLotAdjustmentPrice], [fldLotAdjustmentGST], [fldPricingCode], [fldLotFileMSA], [fldLotFileNVD], [fldLotFileOrganic], [fldLotLevyBIO], [fldLotExport], [fldLotTimeOwned], [fldLotVendorBread], [fldLotBrand], [fldLotNLISUploaded], [fldMSAFeedType], [fldMSANoDaysOnFeed], [fldMSAVendorDecCount], [fldMSAVendorDecSerial], [fldMSANVDSNPrefix], [fldLotLineNo], [fldEnableHideCredit], [VendorID], [VendorPic], [VendorMSA], [VendorLPANo], [OwnerLPANo], [fldLotScheduleID], [LotImportedDate], [fldOperatorCode], [ServiceOrderID], [CarcaseOrderID], [ExternalID])" & vbNewLine & _
                               "OUTPUT INSERTED.[fldLotID] INTO @Output" & vbNewLine & _
                               "VALUES (@fldDate, @fldLotNumber, @fldDeliveryDate, @fldPen, @fldProducerID, @fldAgentID, @fldNLISMode, @fldSpecieCode, @fldGradeFedCode, @fldHeadCount, @fldHeadCondemned, @fldHeadDOA, @fldTailtag, @fldTrim, @fldNote, @fldDefaultPriceKG, @fldGSTExempt, @fldLevyPerHead, @fldWeighBillNo, @fldMSANo, @fldMSABreedPerc, @fldMSAHGPStatus, @fldMSARinseFlush, @fldMSAMilkFedVealer, @fldMSAHungMethod, @fldLotProcessed, @fldLevyPecentage, @fldMSRequired, @fldLevyPerKilo, @fldTest, @fldComment, @fldLevyPHD, @fldHideCompanyID, @fldMSASaleyard, @fldProcessorID, @fldPrivateKill, @fldFemalePricePenalty, @fldLotOrganicRegistrtionNo, @fldLotServiceKill, @fldLotOrderNo, @fldLotAdjustmentNote, @fldLotAdjustmentPrice, @fldLotAdjustmentGST, @fldPricingCode, @fldLotFileMSA, @fldLotFileNVD, @fldLotFileOrganic, @fldLotLevyBIO, @fldLotExport, @fldLotTimeOwned, @fldLotVendorBread, @fldLotBrand, @fldLotNLISUploaded, @fldMSAFeedType, @fldMSANoDaysOnFeed, @fldMSAVendorDecCount, @fldMSAVendorDecSerial, @fldMSANVDSNPrefix, @fldLotLineNo, @fldEnableHideCredit, @VendorID, @VendorPic, @VendorMSA, @VendorLPANo, @OwnerLPANo, @fldLotScheduleID, @LotImportedDate, @fldOperatorCode, @ServiceOrderID, @CarcaseOrderID, @ExternalID);" & vbNewLine & _
                               "SELECT * FROM @Output"

        ' Parameters stay on the command between runs, so the same command can insert several lots
        ' by resetting each Value and executing again.
        Dim scCommand As New SqlCommand(strSQL, scConnection, stTransaction)

        scCommand.CommandTimeout = SQLTIMEOUT

        ' Parameters are created without values, so the caller must set every Value before
        ' executing. Any left as Nothing makes the command fail. The NVarChar parameters have no
        ' size, so it is taken from each value when the command runs.
        With scCommand.Parameters
            ' .NET's DateTime.MinValue is below the lower bound of SQL DATETIME, so an unset Date
            ' is rejected. Send DBNull.Value for a missing date instead.
            .Add("@fldDate", SqlDbType.DateTime)
            .Add("@fldLotNumber", SqlDbType.Int)
            .Add("@fldDeliveryDate", SqlDbType.DateTime)
            .Add("@fldPen", SqlDbType.NVarChar)
            .Add("@fldProducerID", SqlDbType.BigInt)
            .Add("@fldAgentID", SqlDbType.BigInt)
            ' Bit parameters take Boolean values: True is sent as 1 and False as 0.
            .Add("@fldNLISMode", SqlDbType.Bit)
            .Add("@fldSpecieCode", SqlDbType.SmallInt)
            .Add("@fldGradeFedCode", SqlDbType.NVarChar)
            .Add("@fldHeadCount", SqlDbType.Int)
            .Add("@fldHeadCondemned", SqlDbType.Int)
            .Add("@fldHeadDOA", SqlDbType.Int)
            .Add("@fldTailtag", SqlDbType.NVarChar)
            .Add("@fldTrim", SqlDbType.SmallInt)
            .Add("@fldNote", SqlDbType.NVarChar)
            ' SmallMoney parameters are held to the same range given for the merge table's
            ' SMALLMONEY columns. A larger Decimal fails when the command runs.
            .Add("@fldDefaultPriceKG", SqlDbType.SmallMoney)
            .Add("@fldGSTExempt", SqlDbType.Bit)
            .Add("@fldLevyPerHead", SqlDbType.SmallMoney)
            .Add("@fldWeighBillNo", SqlDbType.Int)
            .Add("@fldMSANo", SqlDbType.NVarChar)
            .Add("@fldMSABreedPerc", SqlDbType.SmallInt)
            .Add("@fldMSAHGPStatus", SqlDbType.Bit)
            .Add("@fldMSARinseFlush", SqlDbType.Bit)
            .Add("@fldMSAMilkFedVealer", SqlDbType.Bit)
            .Add("@fldMSAHungMethod", SqlDbType.NVarChar)
            .Add("@fldLotProcessed", SqlDbType.Bit)
            .Add("@fldLevyPecentage", SqlDbType.SmallMoney)
            .Add("@fldMSRequired", SqlDbType.Bit)
            .Add("@fldLevyPerKilo", SqlDbType.SmallMoney)
            .Add("@fldTest", SqlDbType.NVarChar)
            .Add("@fldComment", SqlDbType.NVarChar)
            .Add("@fldLevyPHD", SqlDbType.SmallMoney)
            .Add("@fldHideCompanyID", SqlDbType.BigInt)
            .Add("@fldMSASaleyard", SqlDbType.Bit)
            .Add("@fldProcessorID", SqlDbType.BigInt)
            .Add("@fldPrivateKill", SqlDbType.Bit)
            .Add("@fldFemalePricePenalty", SqlDbType.SmallMoney)
            .Add("@fldLotOrganicRegistrtionNo", SqlDbType.NVarChar)
            .Add("@fldLotServiceKill", SqlDbType.Bit)
            .Add("@fldLotOrderNo", SqlDbType.NVarChar)
            .Add("@fldLotAdjustmentNote", SqlDbType.NVarChar)
            ' This column uses Money, not SmallMoney like the other amounts, matching MONEY in the
            ' merge temp table.
            .Add("@fldLotAdjustmentPrice", SqlDbType.Money)
            .Add("@fldLotAdjustmentGST", SqlDbType.Bit)
            .Add("@fldPricingCode", SqlDbType.NVarChar)
            .Add("@fldLotFileMSA", SqlDbType.NVarChar)
            .Add("@fldLotFileNVD", SqlDbType.NVarChar)
            .Add("@fldLotFileOrganic", SqlDbType.NVarChar)
            .Add("@fldLotLevyBIO", SqlDbType.SmallMoney)
            .Add("@fldLotExport", SqlDbType.Bit)
            .Add("@fldLotTimeOwned", SqlDbType.NVarChar)
            .Add("@fldLotVendorBread", SqlDbType.Bit)
            .Add("@fldLotBrand", SqlDbType.NVarChar)
            .Add("@fldLotNLISUploaded", SqlDbType.Bit)
            .Add("@fldMSAFeedType", SqlDbType.NVarChar)
            .Add("@fldMSANoDaysOnFeed", SqlDbType.Int)
            .Add("@fldMSAVendorDecCount", SqlDbType.Int)
            .Add("@fldMSAVendorDecSerial", SqlDbType.BigInt)
            .Add("@fldMSANVDSNPrefix", SqlDbType.NVarChar)
            .Add("@fldLotLineNo", SqlDbType.Int)
            .Add("@fldEnableHideCredit", SqlDbType.Bit)
            .Add("@VendorID", SqlDbType.Int)
            .Add("@VendorPic", SqlDbType.NVarChar)
            .Add("@VendorMSA", SqlDbType.NVarChar)
            .Add("@VendorLPANo", SqlDbType.NVarChar)
            .Add("@OwnerLPANo", SqlDbType.NVarChar)
            .Add("@fldLotScheduleID", SqlDbType.BigInt)
            .Add("@LotImportedDate", SqlDbType.DateTime)
            .Add("@fldOperatorCode", SqlDbType.Int)
            .Add("@ServiceOrderID", SqlDbType.BigInt)
            .Add("@CarcaseOrderID", SqlDbType.BigInt)
            .Add("@ExternalID", SqlDbType.NVarChar)
        End With

        ' The command is returned unexecuted, with all parameter Values still empty. The caller
        ' fills them, executes the command, for example through LoadFromScalar, and then disposes
        ' it.
        Return scCommand

    End Function

#End Region

End Class
