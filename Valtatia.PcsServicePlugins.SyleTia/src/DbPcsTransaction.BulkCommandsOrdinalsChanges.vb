' Builds and runs SQL for the [Transaction] table: bulk MERGE and DELETE commands that read from a
' [#Source] temp table, filtered and async loads, and column-ordinal lookup for reading result
' rows. The bulk commands only build SqlCommand objects, so [#Source] must already exist and be
' filled on the same connection before they execute, because temp tables are scoped to their
' session. Any partition parameters the merge refers to must also be added to the command by the
' caller. The merge returns one output row per affected record, tagged with its action and source
' record index, so callers can map generated IDs and row versions back to their inputs.
Imports System
Imports System.Collections.Generic
Imports System.Data
Imports System.Data.SqlClient
Imports System.Linq
Imports System.ComponentModel
Imports System.Threading.Tasks

Partial Public Class DbPcsTransaction
    Implements INotifyPropertyChanged

#Region " Constructors "
    Protected Shared Function CreateBulkMerge(ByVal blnInsert As Boolean, ByVal blnUpdate As Boolean, ByVal blnDelete As Boolean, ByVal astrPartitionFields() As String, ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As SqlCommand
        ' The @Output table variable collects the OUTPUT rows so that a single SELECT at the end
        ' returns them as one result set. __RecordIndex__ ties each output row back to the source
        ' row that caused it.
        Dim strSql As String = "DECLARE @Output TABLE([fldTransactionID] BIGINT, [TransactionRowVersion] VARBINARY(8), [__Action__] NVARCHAR(10), [__RecordIndex__] BIGINT);" & vbNewLine
        strSql &= "MERGE INTO [Transaction] AS d" & vbNewLine
        strSql &= "USING [#Source] AS s" & vbNewLine
        ' A plain equality never matches NULLs, so the second branch lets a source row with a NULL
        ' ID match a target row with a NULL ID, instead of being treated as a new row.
        strSql &= "ON (((d.[fldTransactionID] IS NOT NULL AND s.[fldTransactionID] IS NOT NULL AND d.[fldTransactionID] = s.[fldTransactionID]) OR (d.[fldTransactionID] IS NULL AND s.[fldTransactionID] IS NULL)))" & vbNewLine
        If astrPartitionFields IsNot Nothing AndAlso astrPartitionFields.Length > 0 Then
            ' Each partition field adds an extra equality, so a source row only matches target
            ' rows in the same partition.
            strSql &= "AND (" & String.Join(") AND (", astrPartitionFields.Select(Function(strField) "d." & EscapeSqlName(strField) & " = s." & EscapeSqlName(strField)).ToArray) & ")" & vbNewLine
        End If
        If blnInsert Then
            strSql &= "WHEN NOT MATCHED BY TARGET" & vbNewLine
            ' fldTransactionID and TransactionRowVersion are not written here. Their stored values
            ' are read back through INSERTED in the OUTPUT clause.
            strSql &= "    THEN INSERT ([fldProductCode], [fldGradeCode], [fldTransactionFresh], [fldPackageCode], [fldTransactionDateTime], [fldTransactionExpiryOffset], [fldTransactionExpiryDate], [fldTransactionPieces], [fldTransactionNetWeight], [fldTransactionExport], [fldOperatorCode], [fldTransactionCarton], [fldProductEAN], [fldTransactionStateID], [fldTransactionSold], [fldTransactionPC], [fldBatchID], [fldTrasnactionMark], [fldTrasnactionNote], [fldTransactionSupplier], [fldTransactionTareWeight], [fldTransactionCustomer], [fldTransactionPrice], [fldExternalSerial], [fldIsProcessed], [fldTransactionActualWeight], [fldTransactionSubOp], [NonTraceableNote], [StockQty], [StockConsumed], [fldTransactionOrderID], [fldKillNumber], [fldTemperature], [ProcessorID], [ExternalBatchId], [fldTransactionAllocatedNote], [fldTransactionAllocated])" & vbNewLine
            strSql &= "    VALUES (s.[fldProductCode], s.[fldGradeCode], s.[fldTransactionFresh], s.[fldPackageCode], s.[fldTransactionDateTime], s.[fldTransactionExpiryOffset], s.[fldTransactionExpiryDate], s.[fldTransactionPieces], s.[fldTransactionNetWeight], s.[fldTransactionExport], s.[fldOperatorCode], s.[fldTransactionCarton], s.[fldProductEAN], s.[fldTransactionStateID], s.[fldTransactionSold], s.[fldTransactionPC], s.[fldBatchID], s.[fldTrasnactionMark], s.[fldTrasnactionNote], s.[fldTransactionSupplier], s.[fldTransactionTareWeight], s.[fldTransactionCustomer], s.[fldTransactionPrice], s.[fldExternalSerial], s.[fldIsProcessed], s.[fldTransactionActualWeight], s.[fldTransactionSubOp], s.[NonTraceableNote], s.[StockQty], s.[StockConsumed], s.[fldTransactionOrderID], s.[fldKillNumber], s.[fldTemperature], s.[ProcessorID], s.[ExternalBatchId], s.[fldTransactionAllocatedNote], s.[fldTransactionAllocated])" & vbNewLine
        End If
        If blnDelete Then
            ' Without partition fields, every target row that has no match in [#Source] is
            ' deleted. The partition condition limits deletion to rows whose partition columns
            ' equal the parameter values.
            If astrPartitionFields IsNot Nothing AndAlso astrPartitionFields.Length > 0 Then
                strSql &= "WHEN NOT MATCHED BY SOURCE AND (" & String.Join(") AND (", astrPartitionFields.Select(Function(strField) "d." & EscapeSqlName(strField) & " = @" & strField).ToArray) & ")" & vbNewLine
            Else
                strSql &= "WHEN NOT MATCHED BY SOURCE" & vbNewLine
            End If
            strSql &= "    THEN DELETE" & vbNewLine
        End If
        If blnUpdate Then
            ' Only matched rows whose source flag column equals 1 are rewritten. Matched rows with
            ' any other value are left untouched and produce no output row.
            strSql &= "WHEN MATCHED AND " & EscapeSqlName(BULK_MERGE_MODIFIED_FLAG_FIELD) & " = 1" & vbNewLine
            strSql &= "    THEN UPDATE SET d.[fldProductCode] = s.[fldProductCode], d.[fldGradeCode] = s.[fldGradeCode], d.[fldTransactionFresh] = s.[fldTransactionFresh], d.[fldPackageCode] = s.[fldPackageCode], d.[fldTransactionDateTime] = s.[fldTransactionDateTime], d.[fldTransactionExpiryOffset] = s.[fldTransactionExpiryOffset], d.[fldTransactionExpiryDate] = s.[fldTransactionExpiryDate], d.[fldTransactionPieces] = s.[fldTransactionPieces], d.[fldTransactionNetWeight] = s.[fldTransactionNetWeight], d.[fldTransactionExport] = s.[fldTransactionExport], d.[fldOperatorCode] = s.[fldOperatorCode], d.[fldTransactionCarton] = s.[fldTransactionCarton], d.[fldProductEAN] = s.[fldProductEAN], d.[fldTransactionStateID] = s.[fldTransactionStateID], d.[fldTransactionSold] = s.[fldTransactionSold], d.[fldTransactionPC] = s.[fldTransactionPC], d.[fldBatchID] = s.[fldBatchID], d.[fldTrasnactionMark] = s.[fldTrasnactionMark], d.[fldTrasnactionNote] = s.[fldTrasnactionNote], d.[fldTransactionSupplier] = s.[fldTransactionSupplier], d.[fldTransactionTareWeight] = s.[fldTransactionTareWeight], d.[fldTransactionCustomer] = s.[fldTransactionCustomer], d.[fldTransactionPrice] = s.[fldTransactionPrice], d.[fldExternalSerial] = s.[fldExternalSerial], d.[fldIsProcessed] = s.[fldIsProcessed], d.[fldTransactionActualWeight] = s.[fldTransactionActualWeight], d.[fldTransactionSubOp] = s.[fldTransactionSubOp], d.[NonTraceableNote] = s.[NonTraceableNote], d.[StockQty] = s.[StockQty], d.[StockConsumed] = s.[StockConsumed], d.[fldTransactionOrderID] = s.[fldTransactionOrderID], d.[fldKillNumber] = s.[fldKillNumber], d.[fldTemperature] = s.[fldTemperature], d.[ProcessorID] = s.[ProcessorID], d.[ExternalBatchId] = s.[ExternalBatchId], d.[fldTransactionAllocatedNote] = s.[fldTransactionAllocatedNote], d.[fldTransactionAllocated] = s.[fldTransactionAllocated]" & vbNewLine
        End If
        ' $action yields INSERT, UPDATE or DELETE. For deleted rows, INSERTED values are NULL. For
        ' rows deleted as not matched by source, s.[__RecordIndex__] is also NULL because no
        ' source row exists.
        strSql &= "OUTPUT INSERTED.[fldTransactionID], INSERTED.[TransactionRowVersion], $action, s.[__RecordIndex__] INTO @Output;" & vbNewLine
        strSql &= "SELECT * FROM @Output"

        ' The command is enlisted in the given transaction. That way the merge commits or rolls
        ' back together with the rest of the caller's work.
        Return New SqlCommand(strSql, scConnection, stTransaction) With {.CommandTimeout = SQLTIMEOUT}
    End Function
    ''' <summary>
    ''' Deletes every [Transaction] row that has a partner in [#Source]. It uses the same ID test as
    ''' the merge, including the NULL-to-NULL match.
    ''' </summary>
    Protected Shared Function CreateBulkDelete(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As SqlCommand
        Dim strSql As String = "DELETE d" & vbNewLine
        strSql &= "FROM [Transaction] d" & vbNewLine
        strSql &= "INNER JOIN [#Source] s ON (((d.[fldTransactionID] IS NOT NULL AND s.[fldTransactionID] IS NOT NULL AND d.[fldTransactionID] = s.[fldTransactionID]) OR (d.[fldTransactionID] IS NULL AND s.[fldTransactionID] IS NULL)))"

        Return New SqlCommand(strSql, scConnection, stTransaction) With {.CommandTimeout = SQLTIMEOUT}
    End Function
    ''' <summary>
    ''' Wraps a name in square brackets and doubles any closing bracket inside it, so "a]b" becomes
    ''' "[a]]b]". A Nothing name throws when Replace is called.
    ''' </summary>
    Protected Shared Function EscapeSqlName(ByVal strName As String) As String
        Return "[" & strName.Replace("]", "]]") & "]"
    End Function

    ''' <summary>
    ''' Reads m_blnIsNew; this property has no setter.
    ''' </summary>
    Public ReadOnly Property IsNew() As Boolean
        Get
            Return m_blnIsNew
        End Get
    End Property
    ''' <summary>
    ''' Reads m_blnIsDirty; this property has no setter.
    ''' </summary>
    Public ReadOnly Property IsDirty() As Boolean
        Get
            Return m_blnIsDirty
        End Get
    End Property
#End Region

#Region " Selecting "
    Public Shared Function LoadBySoldProcessorID(ByVal blnSold As Boolean?, ByVal lngProcessorID As Long?, ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As List(Of DbPcsTransaction)
        Dim lst_strFilters As New List(Of String)
        Dim lst_spParameters As New List(Of SqlParameter)

        If blnSold IsNot Nothing Then
            lst_strFilters.Add("[fldTransactionSold] = @fldTransactionSold")
            lst_spParameters.Add(CreateParam("@fldTransactionSold", SqlDbType.Bit, blnSold.Value))
        End If
        If lngProcessorID IsNot Nothing Then
            lst_strFilters.Add("[ProcessorID] = @ProcessorID")
            lst_spParameters.Add(CreateParam("@ProcessorID", SqlDbType.BigInt, lngProcessorID.Value))
        End If

        ' The Using block disposes the command once LoadFromCommandList has returned the list.
        Using cmdCommand As SqlCommand = CreateSelect(lst_strFilters.ToArray, lst_spParameters.ToArray, Nothing, scConnection, stTransaction)
            Return LoadFromCommandList(cmdCommand)
        End Using
    End Function

#End Region

#Region " Mapping dataRecord to object fields "
    ''' <summary>
    ''' Holds the position of each known column in a reader's result set, looked up once by name so
    ''' that rows can then be read by index. A column missing from the result gets -1, because
    ''' List.IndexOf returns -1 when nothing matches.
    ''' </summary>
    Public NotInheritable Class Ordinals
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
        Public FieldNonTraceableNote As Integer
        Public FieldStockQty As Integer
        Public FieldStockConsumed As Integer
        Public FieldfldTransactionOrderID As Integer
        Public FieldfldKillNumber As Integer
        Public FieldfldTemperature As Integer
        Public FieldProcessorID As Integer
        Public FieldExternalBatchId As Integer
        Public FieldTransactionRowVersion As Integer
        Public FieldfldTransactionAllocatedNote As Integer
        Public FieldfldTransactionAllocated As Integer
        ''' <summary>
        ''' Column names are lower-cased before the lookup, so matching ignores case in the reader's
        ''' names. The prefix is prepended as given, however, so it only matches if it is written in
        ''' lower case. With prefix "t_", the ID column is found only if the reader has a column
        ''' named t_fldTransactionID in any casing.
        ''' </summary>
        Public Sub New(ByVal drReader As SqlDataReader, Optional ByVal strFieldPrefix As String = Nothing)
            Dim lst_strFieldNames As New List(Of String)

            For intFieldIndex As Integer = 0 To drReader.FieldCount - 1
                ' If the reader has duplicate column names, IndexOf returns the first one, so
                ' later duplicates are never used.
                lst_strFieldNames.Add(drReader.GetName(intFieldIndex).ToLower)
            Next

            ' If(strFieldPrefix, String.Empty) turns a Nothing prefix into an empty string, so
            ' unprefixed names are looked up unchanged.
            Me.FieldfldTransactionID = lst_strFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldtransactionid"))
            Me.FieldfldProductCode = lst_strFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldproductcode"))
            Me.FieldfldGradeCode = lst_strFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldgradecode"))
            Me.FieldfldTransactionFresh = lst_strFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldtransactionfresh"))
            Me.FieldfldPackageCode = lst_strFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldpackagecode"))
            Me.FieldfldTransactionDateTime = lst_strFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldtransactiondatetime"))
            Me.FieldfldTransactionExpiryOffset = lst_strFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldtransactionexpiryoffset"))
            Me.FieldfldTransactionExpiryDate = lst_strFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldtransactionexpirydate"))
            Me.FieldfldTransactionPieces = lst_strFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldtransactionpieces"))
            Me.FieldfldTransactionNetWeight = lst_strFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldtransactionnetweight"))
            Me.FieldfldTransactionExport = lst_strFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldtransactionexport"))
            Me.FieldfldOperatorCode = lst_strFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldoperatorcode"))
            Me.FieldfldTransactionCarton = lst_strFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldtransactioncarton"))
            Me.FieldfldProductEAN = lst_strFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldproductean"))
            Me.FieldfldTransactionStateID = lst_strFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldtransactionstateid"))
            Me.FieldfldTransactionSold = lst_strFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldtransactionsold"))
            Me.FieldfldTransactionPC = lst_strFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldtransactionpc"))
            Me.FieldfldBatchID = lst_strFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldbatchid"))
            Me.FieldfldTrasnactionMark = lst_strFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldtrasnactionmark"))
            Me.FieldfldTrasnactionNote = lst_strFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldtrasnactionnote"))
            Me.FieldfldTransactionSupplier = lst_strFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldtransactionsupplier"))
            Me.FieldfldTransactionTareWeight = lst_strFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldtransactiontareweight"))
            Me.FieldfldTransactionCustomer = lst_strFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldtransactioncustomer"))
            Me.FieldfldTransactionPrice = lst_strFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldtransactionprice"))
            Me.FieldfldExternalSerial = lst_strFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldexternalserial"))
            Me.FieldfldIsProcessed = lst_strFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldisprocessed"))
            Me.FieldfldTransactionActualWeight = lst_strFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldtransactionactualweight"))
            Me.FieldfldTransactionSubOp = lst_strFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldtransactionsubop"))
            Me.FieldNonTraceableNote = lst_strFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "nontraceablenote"))
            Me.FieldStockQty = lst_strFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "stockqty"))
            Me.FieldStockConsumed = lst_strFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "stockconsumed"))
            Me.FieldfldTransactionOrderID = lst_strFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldtransactionorderid"))
            Me.FieldfldKillNumber = lst_strFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldkillnumber"))
            Me.FieldfldTemperature = lst_strFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldtemperature"))
            Me.FieldProcessorID = lst_strFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "processorid"))
            Me.FieldExternalBatchId = lst_strFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "externalbatchid"))
            ' TransactionRowVersion is looked up here even though the bulk merge never writes it.
            ' It reaches callers through the merge output and through reads.
            Me.FieldTransactionRowVersion = lst_strFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "transactionrowversion"))
            Me.FieldfldTransactionAllocatedNote = lst_strFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldtransactionallocatednote"))
            Me.FieldfldTransactionAllocated = lst_strFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldtransactionallocated"))
        End Sub

    End Class

#End Region

    ''' <summary>
    ''' Counts of rows inserted, updated and deleted, with Total as their sum.
    ''' </summary>
    Public Structure Changes
        Public Total As Integer
        Public Inserted As Integer
        Public Updated As Integer
        Public Deleted As Integer

        ''' <summary>
        ''' Total is computed only here, so New(2, 3, 1) gives Total 6. The fields are public and
        ''' writable, so changing any of them afterwards leaves Total unchanged.
        ''' </summary>
        Public Sub New(ByVal intInserted As Integer, ByVal intUpdated As Integer, ByVal intDeleted As Integer)
            Me.Total = intInserted + intUpdated + intDeleted
            Me.Inserted = intInserted
            Me.Updated = intUpdated
            Me.Deleted = intDeleted
        End Sub

    End Structure

#Region " Selecting "
    ''' <summary>
    ''' Nothing is passed for both filters and parameters, so the count covers the whole table. The
    ''' value comes from LoadFromScalarAsync.
    ''' </summary>
    Public Shared Async Function GetCountAsync(ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Task(Of Integer)
        Using cmdCommand As SqlCommand = CreateCount(Nothing, Nothing, scConnection, stTransaction)
            Return Await LoadFromScalarAsync(cmdCommand)
        End Using
    End Function
    ''' <summary>
    ''' With no filters, parameters or third argument, CreateSelect builds an unfiltered select.
    ''' Every row is then materialized by LoadFromCommandListAsync.
    ''' </summary>
    Public Shared Async Function LoadAllAsync(ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Task(Of List(Of DbPcsTransaction))
        Using cmdCommand As SqlCommand = CreateSelect(Nothing, Nothing, Nothing, scConnection, stTransaction)
            Return Await LoadFromCommandListAsync(cmdCommand)
        End Using
    End Function
    ''' <summary>
    ''' Filters on the key column with a BigInt parameter and returns whatever LoadFromCommandAsync
    ''' builds from the result.
    ''' </summary>
    Public Shared Async Function LoadByIDAsync(ByVal lngfldTransactionID As Long, ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Task(Of DbPcsTransaction)
        Using cmdCommand As SqlCommand = CreateSelect({"[fldTransactionID] = @fldTransactionID"}, {CreateParam("@fldTransactionID", SqlDbType.BigInt, lngfldTransactionID)}, Nothing, scConnection, stTransaction)
            Return Await LoadFromCommandAsync(cmdCommand)
        End Using
    End Function
#End Region

End Class
