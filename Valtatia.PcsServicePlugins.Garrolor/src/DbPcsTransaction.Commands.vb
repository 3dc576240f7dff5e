' Builds the SqlCommand objects that read and write the [Transaction] table, each bound to the
' caller's SqlConnection and SqlTransaction and given the shared SQLTIMEOUT. The single-record
' builders declare typed parameters but set no values, so the caller must assign every parameter
' before executing; the insert returns the new fldTransactionID as a one-row result. The recordset
' builders add no parameters of their own. Instead they read from a temporary table [#Source] that
' must already exist on the same connection, with the table's column names, plus __RecordIndex__
' for the merge. Ordinals holds one column position per table column.
Imports System.Data.SqlClient

Partial Class DbPcsTransaction
    Implements ComponentModel.INotifyPropertyChanged

#Region "SQL command text for individual record"

    ' SQL command text to insert record into [Transaction] table
    Private Shared Function CreateInsert(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As SqlCommand
        ' The server generates fldTransactionID, so it is absent from the column list. OUTPUT
        ' captures the generated value into the @Output table variable, and the final SELECT
        ' returns it as one row with one column. Sending OUTPUT through a table variable keeps the
        ' statement valid even if [Transaction] has enabled triggers, which reject a bare OUTPUT
        ' clause. The column list, the VALUES list and the parameters below must name the same 33
        ' columns; a parameter named in the text but not added fails at execution.
        Dim scCommand As New SqlCommand("DECLARE @Output TABLE([fldTransactionID] BIGINT);
INSERT INTO [Transaction] ([fldProductCode], [fldGradeCode], [fldTransactionFresh], [fldPackageCode], [fldTransactionDateTime], [fldTransactionExpiryOffset], [fldTransactionExpiryDate], [fldTransactionPieces], [fldTransactionNetWeight], [fldTransactionExport], [fldOperatorCode], [fldTransactionCarton], [fldProductEAN], [fldTransactionStateID], [fldTransactionSold], [fldTransactionPC], [fldBatchID], [fldTrasnactionMark], [fldTrasnactionNote], [fldTransactionSupplier], [fldTransactionTareWeight], [fldTransactionCustomer], [fldTransactionPrice], [fldExternalSerial], [fldIsProcessed], [fldTransactionActualWeight], [fldTransactionSubOp], [NonTraceableNote], [StockQty], [StockConsumed], [fldTransactionOrderID], [fldKillNumber], [fldTemperature])
OUTPUT INSERTED.[fldTransactionID] INTO @Output
VALUES (@fldProductCode, @fldGradeCode, @fldTransactionFresh, @fldPackageCode, @fldTransactionDateTime, @fldTransactionExpiryOffset, @fldTransactionExpiryDate, @fldTransactionPieces, @fldTransactionNetWeight, @fldTransactionExport, @fldOperatorCode, @fldTransactionCarton, @fldProductEAN, @fldTransactionStateID, @fldTransactionSold, @fldTransactionPC, @fldBatchID, @fldTrasnactionMark, @fldTrasnactionNote, @fldTransactionSupplier, @fldTransactionTareWeight, @fldTransactionCustomer, @fldTransactionPrice, @fldExternalSerial, @fldIsProcessed, @fldTransactionActualWeight, @fldTransactionSubOp, @NonTraceableNote, @StockQty, @StockConsumed, @fldTransactionOrderID, @fldKillNumber, @fldTemperature);
SELECT * FROM @Output", scConnection, stTransaction)
        ' Every command built in this file gets this same timeout, so single-row and set-based
        ' statements are limited alike.
        scCommand.CommandTimeout = SQLTIMEOUT

        ' Add table parameters
        scCommand.Parameters.Add("@fldProductCode", SqlDbType.NVarChar)
        ' Parameters are added without a Value, so each starts as Nothing. The caller must set
        ' every one, using DBNull.Value for SQL NULL, because a parameter left at Nothing is not
        ' sent and the statement fails. NVarChar parameters have no declared size, so the size
        ' follows each value's length.
        scCommand.Parameters.Add("@fldGradeCode", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@fldTransactionFresh", SqlDbType.Bit)
        scCommand.Parameters.Add("@fldPackageCode", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@fldTransactionDateTime", SqlDbType.DateTime)
        scCommand.Parameters.Add("@fldTransactionExpiryOffset", SqlDbType.Int)
        scCommand.Parameters.Add("@fldTransactionExpiryDate", SqlDbType.DateTime)
        scCommand.Parameters.Add("@fldTransactionPieces", SqlDbType.Int)
        ' Net and tare weights travel as Money, which keeps four decimal places, while actual
        ' weight, stock and temperature use Decimal.
        scCommand.Parameters.Add("@fldTransactionNetWeight", SqlDbType.Money)
        scCommand.Parameters.Add("@fldTransactionExport", SqlDbType.Bit)
        scCommand.Parameters.Add("@fldOperatorCode", SqlDbType.SmallInt)
        scCommand.Parameters.Add("@fldTransactionCarton", SqlDbType.Bit)
        scCommand.Parameters.Add("@fldProductEAN", SqlDbType.BigInt)
        scCommand.Parameters.Add("@fldTransactionStateID", SqlDbType.BigInt)
        scCommand.Parameters.Add("@fldTransactionSold", SqlDbType.Bit)
        scCommand.Parameters.Add("@fldTransactionPC", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@fldBatchID", SqlDbType.BigInt)
        scCommand.Parameters.Add("@fldTrasnactionMark", SqlDbType.Bit)
        scCommand.Parameters.Add("@fldTrasnactionNote", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@fldTransactionSupplier", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@fldTransactionTareWeight", SqlDbType.Money)
        scCommand.Parameters.Add("@fldTransactionCustomer", SqlDbType.NVarChar)
        ' SmallMoney only accepts values from -214,748.3648 to 214,748.3647, so a price outside
        ' that range fails when the command runs.
        scCommand.Parameters.Add("@fldTransactionPrice", SqlDbType.SmallMoney)
        scCommand.Parameters.Add("@fldExternalSerial", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@fldIsProcessed", SqlDbType.Bit)
        ' Decimal parameters declare no precision or scale, so these come from each value
        ' assigned.
        scCommand.Parameters.Add("@fldTransactionActualWeight", SqlDbType.Decimal)
        scCommand.Parameters.Add("@fldTransactionSubOp", SqlDbType.Bit)
        scCommand.Parameters.Add("@NonTraceableNote", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@StockQty", SqlDbType.Decimal)
        scCommand.Parameters.Add("@StockConsumed", SqlDbType.Decimal)
        scCommand.Parameters.Add("@fldTransactionOrderID", SqlDbType.Int)
        scCommand.Parameters.Add("@fldKillNumber", SqlDbType.BigInt)
        scCommand.Parameters.Add("@fldTemperature", SqlDbType.Decimal)

        ' The command is returned unexecuted, and the caller executes it and disposes of it. It
        ' can be reused for many rows by resetting the parameter values before each execution.
        Return scCommand
    End Function


    ' SQL command text to update record into [Transaction] table
    Private Shared Function CreateUpdate(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As SqlCommand
        ' Overwrites all 33 data columns of the row or rows whose fldTransactionID equals
        ' @fldTransactionID, without checking for differences, and returns no rows. When no row
        ' has that ID nothing changes, and ExecuteNonQuery reports 0.
        Dim scCommand As New SqlCommand("UPDATE [Transaction]
SET [fldProductCode] = @fldProductCode, [fldGradeCode] = @fldGradeCode, [fldTransactionFresh] = @fldTransactionFresh, [fldPackageCode] = @fldPackageCode, [fldTransactionDateTime] = @fldTransactionDateTime, [fldTransactionExpiryOffset] = @fldTransactionExpiryOffset, [fldTransactionExpiryDate] = @fldTransactionExpiryDate, [fldTransactionPieces] = @fldTransactionPieces, [fldTransactionNetWeight] = @fldTransactionNetWeight, [fldTransactionExport] = @fldTransactionExport, [fldOperatorCode] = @fldOperatorCode, [fldTransactionCarton] = @fldTransactionCarton, [fldProductEAN] = @fldProductEAN, [fldTransactionStateID] = @fldTransactionStateID, [fldTransactionSold] = @fldTransactionSold, [fldTransactionPC] = @fldTransactionPC, [fldBatchID] = @fldBatchID, [fldTrasnactionMark] = @fldTrasnactionMark, [fldTrasnactionNote] = @fldTrasnactionNote, [fldTransactionSupplier] = @fldTransactionSupplier, [fldTransactionTareWeight] = @fldTransactionTareWeight, [fldTransactionCustomer] = @fldTransactionCustomer, [fldTransactionPrice] = @fldTransactionPrice, [fldExternalSerial] = @fldExternalSerial, [fldIsProcessed] = @fldIsProcessed, [fldTransactionActualWeight] = @fldTransactionActualWeight, [fldTransactionSubOp] = @fldTransactionSubOp, [NonTraceableNote] = @NonTraceableNote, [StockQty] = @StockQty, [StockConsumed] = @StockConsumed, [fldTransactionOrderID] = @fldTransactionOrderID, [fldKillNumber] = @fldKillNumber, [fldTemperature] = @fldTemperature
WHERE ([fldTransactionID] = @fldTransactionID)", scConnection, stTransaction)
        scCommand.CommandTimeout = SQLTIMEOUT

        ' Add table parameters
        scCommand.Parameters.Add("@fldTransactionID", SqlDbType.BigInt)
        scCommand.Parameters.Add("@fldProductCode", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@fldGradeCode", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@fldTransactionFresh", SqlDbType.Bit)
        scCommand.Parameters.Add("@fldPackageCode", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@fldTransactionDateTime", SqlDbType.DateTime)
        scCommand.Parameters.Add("@fldTransactionExpiryOffset", SqlDbType.Int)
        scCommand.Parameters.Add("@fldTransactionExpiryDate", SqlDbType.DateTime)
        scCommand.Parameters.Add("@fldTransactionPieces", SqlDbType.Int)
        scCommand.Parameters.Add("@fldTransactionNetWeight", SqlDbType.Money)
        scCommand.Parameters.Add("@fldTransactionExport", SqlDbType.Bit)
        scCommand.Parameters.Add("@fldOperatorCode", SqlDbType.SmallInt)
        scCommand.Parameters.Add("@fldTransactionCarton", SqlDbType.Bit)
        scCommand.Parameters.Add("@fldProductEAN", SqlDbType.BigInt)
        scCommand.Parameters.Add("@fldTransactionStateID", SqlDbType.BigInt)
        scCommand.Parameters.Add("@fldTransactionSold", SqlDbType.Bit)
        scCommand.Parameters.Add("@fldTransactionPC", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@fldBatchID", SqlDbType.BigInt)
        scCommand.Parameters.Add("@fldTrasnactionMark", SqlDbType.Bit)
        scCommand.Parameters.Add("@fldTrasnactionNote", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@fldTransactionSupplier", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@fldTransactionTareWeight", SqlDbType.Money)
        scCommand.Parameters.Add("@fldTransactionCustomer", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@fldTransactionPrice", SqlDbType.SmallMoney)
        scCommand.Parameters.Add("@fldExternalSerial", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@fldIsProcessed", SqlDbType.Bit)
        scCommand.Parameters.Add("@fldTransactionActualWeight", SqlDbType.Decimal)
        scCommand.Parameters.Add("@fldTransactionSubOp", SqlDbType.Bit)
        scCommand.Parameters.Add("@NonTraceableNote", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@StockQty", SqlDbType.Decimal)
        scCommand.Parameters.Add("@StockConsumed", SqlDbType.Decimal)
        scCommand.Parameters.Add("@fldTransactionOrderID", SqlDbType.Int)
        scCommand.Parameters.Add("@fldKillNumber", SqlDbType.BigInt)
        scCommand.Parameters.Add("@fldTemperature", SqlDbType.Decimal)

        Return scCommand
    End Function


    ' SQL command text to delete record from [Transaction] table
    Private Shared Function CreateDelete(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As SqlCommand
        ' Removes the row or rows keyed by @fldTransactionID. ExecuteNonQuery reports how many
        ' were removed, which is 0 when the ID is absent.
        Dim scCommand As New SqlCommand("DELETE FROM [Transaction]
WHERE [fldTransactionID] = @fldTransactionID", scConnection, stTransaction)
        scCommand.CommandTimeout = SQLTIMEOUT

        ' Add table parameters
        scCommand.Parameters.Add(New SqlParameter("@fldTransactionID", SqlDbType.BigInt))

        Return scCommand
    End Function

#End Region

#Region "SQL command text for recordset"
    ' SQL command text to merge recordset into [Transaction] table
    Private Shared Function CreateBulkMerge(ByVal blnInsert As Boolean, ByVal blnUpdate As Boolean, ByVal blnDelete As Boolean, ByVal astrPartitionFields As String(), ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As SqlCommand
        ' Synchronises [Transaction] with the rows staged in [#Source], which must hold
        ' fldTransactionID, every data column and __RecordIndex__. The ON clause is a NULL-safe
        ' key match: rows match when both IDs are equal and non-NULL, or when both are NULL. A
        ' source row with a NULL ID therefore matches only a target row whose ID is also NULL;
        ' otherwise it counts as NOT MATCHED BY TARGET. @Output collects one row per action taken.
        Dim strSQL As String = "DECLARE @Output TABLE([fldTransactionID] BIGINT, [__Action__] NVARCHAR(10), [__RecordIndex__] BIGINT);
MERGE INTO [Transaction] AS d
USING [#Source] AS s
ON (((d.[fldTransactionID] IS NOT NULL AND s.[fldTransactionID] IS NOT NULL AND d.[fldTransactionID] = s.[fldTransactionID]) OR (d.[fldTransactionID] IS NULL AND s.[fldTransactionID] IS NULL)))
"
        ' Partition fields narrow the match to target rows that share those column values with the
        ' source row. For example {"fldBatchID", "fldOperatorCode"} appends AND (d.[fldBatchID] =
        ' s.[fldBatchID]) AND (d.[fldOperatorCode] = s.[fldOperatorCode]) after the key test.
        ' These comparisons use plain =, so a NULL in a partition column never matches, and that
        ' source row is treated as unmatched.
        If (Not astrPartitionFields Is Nothing AndAlso astrPartitionFields.Length > 0) Then
            strSQL += "AND (" + String.Join(") AND (", astrPartitionFields.Select(Function(strField) "d." + EscapeSqlName(strField) + " = s." + EscapeSqlName(strField)).ToArray()) + ")" + vbCrLf
        End If

        ' Inserts every unmatched source row. fldTransactionID is left to the server, so the new
        ' ID reaches the caller only through the OUTPUT clause.
        If (blnInsert) Then
            strSQL += "WHEN NOT MATCHED BY TARGET" + vbCrLf
            ' The INSERT column list and the VALUES list on the next line are paired by position,
            ' so both must keep the same 33 columns in the same order.
            strSQL += "    THEN INSERT ([fldProductCode], [fldGradeCode], [fldTransactionFresh], [fldPackageCode], [fldTransactionDateTime], [fldTransactionExpiryOffset], [fldTransactionExpiryDate], [fldTransactionPieces], [fldTransactionNetWeight], [fldTransactionExport], [fldOperatorCode], [fldTransactionCarton], [fldProductEAN], [fldTransactionStateID], [fldTransactionSold], [fldTransactionPC], [fldBatchID], [fldTrasnactionMark], [fldTrasnactionNote], [fldTransactionSupplier], [fldTransactionTareWeight], [fldTransactionCustomer], [fldTransactionPrice], [fldExternalSerial], [fldIsProcessed], [fldTransactionActualWeight], [fldTransactionSubOp], [NonTraceableNote], [StockQty], [StockConsumed], [fldTransactionOrderID], [fldKillNumber], [fldTemperature])" + vbCrLf
            strSQL += "    VALUES (s.[fldProductCode], s.[fldGradeCode], s.[fldTransactionFresh], s.[fldPackageCode], s.[fldTransactionDateTime], s.[fldTransactionExpiryOffset], s.[fldTransactionExpiryDate], s.[fldTransactionPieces], s.[fldTransactionNetWeight], s.[fldTransactionExport], s.[fldOperatorCode], s.[fldTransactionCarton], s.[fldProductEAN], s.[fldTransactionStateID], s.[fldTransactionSold], s.[fldTransactionPC], s.[fldBatchID], s.[fldTrasnactionMark], s.[fldTrasnactionNote], s.[fldTransactionSupplier], s.[fldTransactionTareWeight], s.[fldTransactionCustomer], s.[fldTransactionPrice], s.[fldExternalSerial], s.[fldIsProcessed], s.[fldTransactionActualWeight], s.[fldTransactionSubOp], s.[NonTraceableNote], s.[StockQty], s.[StockConsumed], s.[fldTransactionOrderID], s.[fldKillNumber], s.[fldTemperature])" + vbCrLf
        End If

        ' At least one of blnInsert, blnDelete and blnUpdate must be True, because SQL Server
        ' rejects a MERGE with no WHEN clause. This branch deletes target rows that no source row
        ' matched.
        If (blnDelete) Then
            If (Not astrPartitionFields Is Nothing AndAlso astrPartitionFields.Length > 0) Then
                ' With partition fields, deletion is limited to target rows whose partition
                ' columns equal parameters named @ plus the raw field name, for example
                ' @fldBatchID. This builder adds no parameters, so the caller must add one per
                ' partition field before executing. The name after @ is not escaped, so each field
                ' must also be a valid parameter name. Target rows outside the partition are left
                ' alone.
                strSQL += "WHEN NOT MATCHED BY SOURCE AND (" + String.Join(") AND (", astrPartitionFields.Select(Function(strField) "d." + EscapeSqlName(strField) + " = @" + strField).ToArray()) + ")" + vbCrLf
            Else
                ' Without partition fields, every target row absent from [#Source] is deleted, so
                ' a [#Source] holding only part of the table removes all the rest of it.
                strSQL += "WHEN NOT MATCHED BY SOURCE" + vbCrLf
            End If
            strSQL += "    THEN DELETE" + vbCrLf
        End If

        ' The WHEN MATCHED condition lets a row update only when at least one data column differs,
        ' each compared NULL-safely. Equal non-NULL values or two NULLs count as unchanged, and
        ' NULL against a value counts as a change. Matched rows with no difference are not updated
        ' and add no row to @Output.
        If (blnUpdate) Then
            ' Text columns are compared under COLLATE DATABASE_DEFAULT, so [#Source], which lives
            ' in tempdb and may have another collation, compares without a collation conflict.
            ' Whether a change in letter case alone counts as a difference therefore depends on
            ' the database's default collation.
            strSQL += "WHEN MATCHED AND ((NOT ((d.[fldProductCode] IS NOT NULL AND s.[fldProductCode] IS NOT NULL AND d.[fldProductCode] COLLATE DATABASE_DEFAULT = s.[fldProductCode] COLLATE DATABASE_DEFAULT) OR (d.[fldProductCode] IS NULL AND s.[fldProductCode] IS NULL))) OR (NOT ((d.[fldGradeCode] IS NOT NULL AND s.[fldGradeCode] IS NOT NULL AND d.[fldGradeCode] COLLATE DATABASE_DEFAULT = s.[fldGradeCode] COLLATE DATABASE_DEFAULT) OR (d.[fldGradeCode] IS NULL AND s.[fldGradeCode] IS NULL))) OR (NOT ((d.[fldTransactionFresh] IS NOT NULL AND s.[fldTransactionFresh] IS NOT NULL AND d.[fldTransactionFresh] = s.[fldTransactionFresh]) OR (d.[fldTransactionFresh] IS NULL AND s.[fldTransactionFresh] IS NULL))) OR (NOT ((d.[fldPackageCode] IS NOT NULL AND s.[fldPackageCode] IS NOT NULL AND d.[fldPackageCode] COLLATE DATABASE_DEFAULT = s.[fldPackageCode] COLLATE DATABASE_DEFAULT) OR (d.[fldPackageCode] IS NULL AND s.[fldPackageCode] IS NULL))) OR (NOT ((d.[fldTransactionDateTime] IS NOT NULL AND s.[fldTransactionDateTime] IS NOT NULL AND d.[fldTransactionDateTime] = s.[fldTransactionDateTime]) OR (d.[fldTransactionDateTime] IS NULL AND s.[fldTransactionDateTime] IS NULL))) OR (NOT ((d.[fldTransactionExpiryOffset] IS NOT NULL AND s.[fldTransactionExpiryOffset] IS NOT NULL AND d.[fldTransactionExpiryOffset] = s.[fldTransactionExpiryOffset]) OR (d.[fldTransactionExpiryOffset] IS NULL AND s.[fldTransactionExpiryOffset] IS NULL))) OR (NOT ((d.[fldTransactionExpiryDate] IS NOT NULL AND s.[fldTransactionExpiryDate] IS NOT NULL AND d.[fldTransactionExpiryDate] = s.[fldTransactionExpiryDate]) OR (d.[fldTransactionExpiryDate] IS NULL AND s.[fldTransactionExpiryDate] IS NULL))) OR (NOT ((d.[fldTransactionPieces] IS NOT NULL AND s.[fldTransactionPieces] IS NOT NULL AND d.[fldTransactionPieces] = s.[fldTransactionPieces]) OR (d.[fldTransactionPieces] IS NULL AND s.[fldTransactionPieces] IS NULL))) OR (NOT ((d.[fldTransactionNetWeight] IS NOT NULL AND s.[fldTransactionNetWeight] IS NOT NULL AND d.[fldTransactionNetWeight] = s.[fldTransactionNetWeight]) OR (d.[fldTransactionNetWeight] IS NULL AND s.[fldTransactionNetWeight] IS NULL))) OR (NOT ((d.[fldTransactionExport] IS NOT NULL AND s.[fldTransactionExport] IS NOT NULL AND d.[fldTransactionExport] = s.[fldTransactionExport]) OR (d.[fldTransactionExport] IS NULL AND s.[fldTransactionExport] IS NULL))) OR (NOT ((d.[fldOperatorCode] IS NOT NULL AND s.[fldOperatorCode] IS NOT NULL AND d.[fldOperatorCode] = s.[fldOperatorCode]) OR (d.[fldOperatorCode] IS NULL AND s.[fldOperatorCode] IS NULL))) OR (NOT ((d.[fldTransactionCarton] IS NOT NULL AND s.[fldTransactionCarton] IS NOT NULL AND d.[fldTransactionCarton] = s.[fldTransactionCarton]) OR (d.[fldTransactionCarton] IS NULL AND s.[fldTransactionCarton] IS NULL))) OR (NOT ((d.[fldProductEAN] IS NOT NULL AND s.[fldProductEAN] IS NOT NULL AND d.[fldProductEAN] = s.[fldProductEAN]) OR (d.[fldProductEAN] IS NULL AND s.[fldProductEAN] IS NULL))) OR (NOT ((d.[fldTransactionStateID] IS NOT NULL AND s.[fldTransactionStateID] IS NOT NULL AND d.[fldTransactionStateID] = s.[fldTransactionStateID]) OR (d.[fldTransactionStateID] IS NULL AND s.[fldTransactionStateID] IS NULL))) OR (NOT ((d.[fldTransactionSold] IS NOT NULL AND s.[fldTransactionSold] IS NOT NULL AND d.[fldTransactionSold] = s.[fldTransactionSold]) OR (d.[fldTransactionSold] IS NULL AND s.[fldTransactionSold] IS NULL))) OR (NOT ((d.[fldTransactionPC] IS NOT NULL AND s.[fldTransactionPC] IS NOT NULL AND d.[fldTransactionPC] COLLATE DATABASE_DEFAULT = s.[fldTransactionPC] COLLATE DATABASE_DEFAULT) OR (d.[fldTransactionPC] IS NULL AND s.[fldTransactionPC] IS NULL))) OR (NOT ((d.[fldBatchID] IS NOT NULL AND s.[fldBatchID] IS NOT NULL AND d.[fldBatchID] = s.[fldBatchID]) OR (d.[fldBatchID] IS NULL AND s.[fldBatchID] IS NULL))) OR (NOT ((d.[fldTrasnactionMark] IS NOT NULL AND s.[fldTrasnactionMark] IS NOT NULL AND d.[fldTrasnactionMark] = s.[fldTrasnactionMark]) OR (d.[fldTrasnactionMark] IS NULL AND s.[fldTrasnactionMark] IS NULL))) OR (NOT ((d.[fldTrasnactionNote] IS NOT NULL AND s.[fldTrasnactionNote] IS NOT NULL AND d.[fldTrasnactionNote] COLLATE DATABASE_DEFAULT = s.[fldTrasnactionNote] COLLATE DATABASE_DEFAULT) OR (d.[fldTrasnactionNote] IS NULL AND s.[fldTrasnactionNote] IS NULL))) OR (NOT ((d.[fldTransactionSupplier] IS NOT NULL AND s.[fldTransactionSupplier] IS NOT NULL AND d.[fldTransactionSupplier] COLLATE DATABASE_DEFAULT = s.[fldTransactionSupplier] COLLATE DATABASE_DEFAULT) OR (d.[fldTransactionSupplier] IS NULL AND s.[fldTransactionSupplier] IS NULL))) OR (NOT ((d.[fldTransactionTareWeight] IS NOT NULL AND s.[fldTransactionTareWeight] IS NOT NULL AND d.[fldTransactionTareWeight] = s.[fldTransactionTareWeight]) OR (d.[fldTransactionTareWeight] IS NULL AND s.[fldTransactionTareWeight] IS NULL))) OR (NOT ((d.[fldTransactionCustomer] IS NOT NULL AND s.[fldTransactionCustomer] IS NOT NULL AND d.[fldTransactionCustomer] COLLATE DATABASE_DEFAULT = s.[fldTransactionCustomer] COLLATE DATABASE_DEFAULT) OR (d.[fldTransactionCustomer] IS NULL AND s.[fldTransactionCustomer] IS NULL))) OR (NOT ((d.[fldTransactionPrice] IS NOT NULL AND s.[fldTransactionPrice] IS NOT NULL AND d.[fldTransactionPrice] = s.[fldTransactionPrice]) OR (d.[fldTransactionPrice] IS NULL AND s.[fldTransactionPrice] IS NULL))) OR (NOT ((d.[fldExternalSerial] IS NOT NULL AND s.[fldExternalSerial] IS NOT NULL AND d.[fldExternalSerial] COLLATE DATABASE_DEFAULT = s.[fldExternalSerial] COLLATE DATABASE_DEFAULT) OR (d.[fldExternalSerial] IS NULL AND s.[fldExternalSerial] IS NULL))) OR (NOT ((d.[fldIsProcessed] IS NOT NULL AND s.[fldIsProcessed] IS NOT NULL AND d.[fldIsProcessed] = s.[fldIsProcessed]) OR (d.[fldIsProcessed] IS NULL AND s.[fldIsProcessed] IS NULL))) OR (NOT ((d.[fldTransactionActualWeight] IS NOT NULL AND s.[fldTransactionActualWeight] IS NOT NULL AND d.[fldTransactionActualWeight] = s.[fldTransactionActualWeight]) OR (d.[fldTransactionActualWeight] IS NULL AND s.[fldTransactionActualWeight] IS NULL))) OR (NOT ((d.[fldTransactionSubOp] IS NOT NULL AND s.[fldTransactionSubOp] IS NOT NULL AND d.[fldTransactionSubOp] = s.[fldTransactionSubOp]) OR (d.[fldTransactionSubOp] IS NULL AND s.[fldTransactionSubOp] IS NULL))) OR (NOT ((d.[NonTraceableNote] IS NOT NULL AND s.[NonTraceableNote] IS NOT NULL AND d.[NonTraceableNote] COLLATE DATABASE_DEFAULT = s.[NonTraceableNote] COLLATE DATABASE_DEFAULT) OR (d.[NonTraceableNote] IS NULL AND s.[NonTraceableNote] IS NULL))) OR (NOT ((d.[StockQty] IS NOT NULL AND s.[StockQty] IS NOT NULL AND d.[StockQty] = s.[StockQty]) OR (d.[StockQty] IS NULL AND s.[StockQty] IS NULL))) OR (NOT ((d.[StockConsumed] IS NOT NULL AND s.[StockConsumed] IS NOT NULL AND d.[StockConsumed] = s.[StockConsumed]) OR (d.[StockConsumed] IS NULL AND s.[StockConsumed] IS NULL))) OR (NOT ((d.[fldTransactionOrderID] IS NOT NULL AND s.[fldTransactionOrderID] IS NOT NULL AND d.[fldTransactionOrderID] = s.[fldTransactionOrderID]) OR (d.[fldTransactionOrderID] IS NULL AND s.[fldTransactionOrderID] IS NULL))) OR (NOT ((d.[fldKillNumber] IS NOT NULL AND s.[fldKillNumber] IS NOT NULL AND d.[fldKillNumber] = s.[fldKillNumber]) OR (d.[fldKillNumber] IS NULL AND s.[fldKillNumber] IS NULL))) OR (NOT ((d.[fldTemperature] IS NOT NULL AND s.[fldTemperature] IS NOT NULL AND d.[fldTemperature] = s.[fldTemperature]) OR (d.[fldTemperature] IS NULL AND s.[fldTemperature] IS NULL))))" + vbCrLf
            ' The SET list copies all 33 data columns but never fldTransactionID, so a matched row
            ' keeps its key.
            strSQL += "    THEN UPDATE SET d.[fldProductCode] = s.[fldProductCode], d.[fldGradeCode] = s.[fldGradeCode], d.[fldTransactionFresh] = s.[fldTransactionFresh], d.[fldPackageCode] = s.[fldPackageCode], d.[fldTransactionDateTime] = s.[fldTransactionDateTime], d.[fldTransactionExpiryOffset] = s.[fldTransactionExpiryOffset], d.[fldTransactionExpiryDate] = s.[fldTransactionExpiryDate], d.[fldTransactionPieces] = s.[fldTransactionPieces], d.[fldTransactionNetWeight] = s.[fldTransactionNetWeight], d.[fldTransactionExport] = s.[fldTransactionExport], d.[fldOperatorCode] = s.[fldOperatorCode], d.[fldTransactionCarton] = s.[fldTransactionCarton], d.[fldProductEAN] = s.[fldProductEAN], d.[fldTransactionStateID] = s.[fldTransactionStateID], d.[fldTransactionSold] = s.[fldTransactionSold], d.[fldTransactionPC] = s.[fldTransactionPC], d.[fldBatchID] = s.[fldBatchID], d.[fldTrasnactionMark] = s.[fldTrasnactionMark], d.[fldTrasnactionNote] = s.[fldTrasnactionNote], d.[fldTransactionSupplier] = s.[fldTransactionSupplier], d.[fldTransactionTareWeight] = s.[fldTransactionTareWeight], d.[fldTransactionCustomer] = s.[fldTransactionCustomer], d.[fldTransactionPrice] = s.[fldTransactionPrice], d.[fldExternalSerial] = s.[fldExternalSerial], d.[fldIsProcessed] = s.[fldIsProcessed], d.[fldTransactionActualWeight] = s.[fldTransactionActualWeight], d.[fldTransactionSubOp] = s.[fldTransactionSubOp], d.[NonTraceableNote] = s.[NonTraceableNote], d.[StockQty] = s.[StockQty], d.[StockConsumed] = s.[StockConsumed], d.[fldTransactionOrderID] = s.[fldTransactionOrderID], d.[fldKillNumber] = s.[fldKillNumber], d.[fldTemperature] = s.[fldTemperature]" + vbCrLf
        End If

        ' Each output row carries the affected fldTransactionID, the $action text (INSERT, UPDATE
        ' or DELETE) and the source row's __RecordIndex__, which lets the caller map results back
        ' to its own records. For a deleted row INSERTED yields NULL and there is no source row,
        ' so both the ID and __RecordIndex__ come back NULL.
        strSQL += "OUTPUT INSERTED.[fldTransactionID], " + "$action" + ", s.[__RecordIndex__] INTO @Output;" + vbCrLf
        ' SQL Server requires the semicolon that ends the MERGE before this SELECT, which returns
        ' the collected rows as the command's result set.
        strSQL += "SELECT * FROM @Output"

        ' The SQL is complete at this point. Unlike the single-record builders, this one adds no
        ' parameters, so any partition parameters are the caller's to add.
        Dim scCommand As New SqlCommand(strSQL, scConnection, stTransaction)
        scCommand.CommandTimeout = SQLTIMEOUT

        Return scCommand
    End Function

    ' SQL command text to delete recordset from [Transaction] table
    Private Shared Function CreateBulkDelete(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As SqlCommand
        ' Deletes every [Transaction] row whose fldTransactionID matches a row in [#Source], using
        ' the same NULL-safe key match as the merge, and returns no rows. Only fldTransactionID is
        ' read from [#Source], and target rows with no matching source row are untouched.
        Dim strSQL As String = "DELETE d
FROM [Transaction] d
INNER JOIN [#Source] s ON (((d.[fldTransactionID] IS NOT NULL AND s.[fldTransactionID] IS NOT NULL AND d.[fldTransactionID] = s.[fldTransactionID]) OR (d.[fldTransactionID] IS NULL AND s.[fldTransactionID] IS NULL)))"

        ' Returned unexecuted. ExecuteNonQuery on it reports the number of rows deleted.
        Dim scCommand As New SqlCommand(strSQL, scConnection, stTransaction)
        scCommand.CommandTimeout = SQLTIMEOUT

        Return scCommand
    End Function
#End Region

#Region "Utility functions"
    ' Escape MS Sql name
    Private Shared Function EscapeSqlName(ByVal strName As String) As String
        ' Wraps the name in square brackets and doubles any closing bracket inside it, so the
        ' whole name reads as one identifier; for example a]b becomes [a]]b]. A Nothing name
        ' throws NullReferenceException from Replace.
        Return "[" + strName.Replace("]", "]]") + "]"
    End Function

#End Region


    ' Field ordinals
    Public NotInheritable Class Ordinals
        ''' <summary>
        ''' Each field holds a column position for the matching [Transaction] column, one for
        ''' fldTransactionID and one for each of the 33 data columns. Every field is 0 until
        ''' assigned, so one left unset points at the first column.
        ''' </summary>
        Public FieldfldTransactionID As Integer
        Public FieldfldProductCode As Integer
        Public FieldfldGradeCode As Integer
        Public FieldfldTransactionFresh As Integer
        Public FieldfldPackageCode As Integer
        Public FieldfldTransactionDateTime As Integer
        Public FieldfldTransactionExpiryOffset As Integer
        Public FieldfldTransactionExpiryDate As Integer
        Public FieldfldTransactionPieces As Integer
        Public FieldfldTransactionNetWeight As Integer
        Public FieldfldTransactionExport As Integer
        Public FieldfldOperatorCode As Integer
        Public FieldfldTransactionCarton As Integer
        Public FieldfldProductEAN As Integer
        Public FieldfldTransactionStateID As Integer
        Public FieldfldTransactionSold As Integer
        Public FieldfldTransactionPC As Integer
        Public FieldfldBatchID As Integer
        Public FieldfldTrasnactionMark As Integer
        Public FieldfldTrasnactionNote As Integer
        Public FieldfldTransactionSupplier As Integer
        Public FieldfldTransactionTareWeight As Integer
        Public FieldfldTransactionCustomer As Integer
        Public FieldfldTransactionPrice As Integer
        Public FieldfldExternalSerial As Integer
        Public FieldfldIsProcessed As Integer
        Public FieldfldTransactionActualWeight As Integer
        Public FieldfldTransactionSubOp As Integer
        ''' <summary>
        ''' Each field name is Field followed by the exact column name, so columns without the fld
        ''' prefix give names such as FieldNonTraceableNote.
        ''' </summary>
        Public FieldNonTraceableNote As Integer
        Public FieldStockQty As Integer
        Public FieldStockConsumed As Integer
        Public FieldfldTransactionOrderID As Integer
        Public FieldfldKillNumber As Integer
        Public FieldfldTemperature As Integer
    End Class

End Class
