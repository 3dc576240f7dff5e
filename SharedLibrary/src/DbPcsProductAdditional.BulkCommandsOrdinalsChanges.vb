' Builds the SQL that applies a batch of ProductAdditional rows from a staging temp table
' `[#Source]` to the real table, and adds async count, load and save helpers. Nested types map
' reader columns to indices and count inserted, updated and deleted rows. The merge and
' bulk-delete commands expect `[#Source]` to exist on the same connection, holding the
' ProductAdditional columns; the merge also needs a `__RecordIndex__` column and the modified-flag
' column. The merge returns one row per affected record: the action and that record's source
' index. The async helpers hand command building to the class's `CreateCount`, `CreateSelect`,
' `CreateInsert` and `CreateUpdate` methods, then run the command.
#Region "Imports"

Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Collections.Generic
Imports System.Threading.Tasks
Imports System.Runtime.CompilerServices
Imports System.ComponentModel

#End Region

Partial Public Class DbPcsProductAdditional
    Implements INotifyPropertyChanged

#Region "Constants"

#End Region

#Region "Fields"

#End Region 'Fields

#Region "Methods"

    ''' <summary>
    ''' Builds a MERGE whose WHEN clauses depend on the three flags. With all flags False, only the
    ''' ON clause and OUTPUT remain, so nothing is changed. The command is returned unexecuted,
    ''' bound to the given connection and transaction.
    ''' </summary>
    Protected Shared Function CreateBulkMerge(ByVal blnInsert As Boolean, ByVal blnUpdate As Boolean, ByVal blnDelete As Boolean, ByVal astrPartitionFields As String(), ByVal scConnection As System.Data.SqlClient.SqlConnection, ByVal stTransaction As System.Data.SqlClient.SqlTransaction) As SqlClient.SqlCommand

        Dim strCommand As String

        ' The ON test treats two NULL IDs as equal, since a plain `=` yields unknown for NULL and
        ' would never match. As a result, every NULL-ID target row matches every NULL-ID source
        ' row.
        strCommand = "DECLARE @Output TABLE([__Action__] NVARCHAR(10), [__RecordIndex__] BIGINT);" & vbNewLine & _
        "MERGE INTO [ProductAdditional] AS d" & vbNewLine & _
        "USING [#Source] AS s" & vbNewLine & _
        "ON (((d.[ProductAdditionalID] IS NOT NULL AND s.[ProductAdditionalID] IS NOT NULL AND d.[ProductAdditionalID] = s.[ProductAdditionalID]) OR (d.[ProductAdditionalID] IS NULL AND s.[ProductAdditionalID] IS NULL)))" & vbNewLine

        ' Partition fields narrow the match to rows that agree on those columns. For example,
        ' {"VehicleID"} appends `AND (d.[VehicleID] = s.[VehicleID])` after the ID test.
        If Not astrPartitionFields Is Nothing AndAlso astrPartitionFields.Length > 0 Then
            strCommand = strCommand & "AND (" & String.Join(") AND (", astrPartitionFields.Select(Function(strField) "d." & EscapeSqlName(strField) & " = s." & EscapeSqlName(strField)).ToArray) & ")" & vbNewLine
        End If

        ' Inserts copy every column, including the ID, from the source row. The source must
        ' therefore supply the ID values; NULL is stored as given.
        If blnInsert Then
            strCommand = strCommand & "WHEN NOT MATCHED BY TARGET" & vbNewLine
            strCommand = strCommand & "    THEN INSERT ([ProductAdditionalID], [ProductLogDateTime], [ProductCode], [FreightCost], [ProductCoOLPercentage], [ProductCoOLDescription], [ProductCoOLLogo], [ProductAdditionalLabelName1], [ProductAdditionalLabelName2], [ProductCreated], [VehicleID], [ProductWastePercentage], [ProductPurchaseWB], [ProductEnableSelection], [ProductOrderType], [ProductTraceble], [ProductPurchaseGLCode], [ProductPackagingPod], [ProductPackagingTray], [ProductPackagingFilm], [ProductBinNo], [ProductCostPrice], [ProductPOZeroValue], [ProductDefaultLocationID], [ProductOnCost], [ProductPackPerBag], [ProductAtriaSync], [ProductPrintLabel], [ProductBagSize], [ProductAveWeight], [ProductOrganic], [ProductPriority], [ProductStarRating], [ProductIsContainer])" & vbNewLine
            strCommand = strCommand & "    VALUES (s.[ProductAdditionalID], s.[ProductLogDateTime], s.[ProductCode], s.[FreightCost], s.[ProductCoOLPercentage], s.[ProductCoOLDescription], s.[ProductCoOLLogo], s.[ProductAdditionalLabelName1], s.[ProductAdditionalLabelName2], s.[ProductCreated], s.[VehicleID], s.[ProductWastePercentage], s.[ProductPurchaseWB], s.[ProductEnableSelection], s.[ProductOrderType], s.[ProductTraceble], s.[ProductPurchaseGLCode], s.[ProductPackagingPod], s.[ProductPackagingTray], s.[ProductPackagingFilm], s.[ProductBinNo], s.[ProductCostPrice], s.[ProductPOZeroValue], s.[ProductDefaultLocationID], s.[ProductOnCost], s.[ProductPackPerBag], s.[ProductAtriaSync], s.[ProductPrintLabel], s.[ProductBagSize], s.[ProductAveWeight], s.[ProductOrganic], s.[ProductPriority], s.[ProductStarRating], s.[ProductIsContainer])" & vbNewLine
        End If

        ' Without partition fields, every target row missing from `[#Source]` is deleted, which
        ' can be the whole table. With partition fields, deletes are limited to target rows
        ' matching a parameter per field. The parameter name is the raw field name after `@`, so
        ' {"VehicleID"} yields `d.[VehicleID] = @VehicleID`, and the caller must add that
        ' parameter to the command.
        If blnDelete Then
            If Not astrPartitionFields Is Nothing AndAlso astrPartitionFields.Length > 0 Then
                strCommand = strCommand & "WHEN NOT MATCHED BY SOURCE AND (" & String.Join(") AND (", astrPartitionFields.Select(Function(strField) "d." & EscapeSqlName(strField) & " = @" & strField).ToArray) & ")" & vbNewLine
            Else
                strCommand = strCommand & "WHEN NOT MATCHED BY SOURCE" & vbNewLine
            End If
            strCommand = strCommand & "    THEN DELETE" & vbNewLine
        End If

        ' Matched rows update only when the modified flag is 1. Other matched rows are left
        ' untouched and produce no OUTPUT row. The ID is left out of SET because it is the match
        ' key.
        If blnUpdate Then
            strCommand = strCommand & "WHEN MATCHED AND " & EscapeSqlName(BULK_MERGE_MODIFIED_FLAG_FIELD) & " = 1" & vbNewLine
            strCommand = strCommand & "    THEN UPDATE SET d.[ProductLogDateTime] = s.[ProductLogDateTime], d.[ProductCode] = s.[ProductCode], d.[FreightCost] = s.[FreightCost], d.[ProductCoOLPercentage] = s.[ProductCoOLPercentage], d.[ProductCoOLDescription] = s.[ProductCoOLDescription], d.[ProductCoOLLogo] = s.[ProductCoOLLogo], d.[ProductAdditionalLabelName1] = s.[ProductAdditionalLabelName1], d.[ProductAdditionalLabelName2] = s.[ProductAdditionalLabelName2], d.[ProductCreated] = s.[ProductCreated], d.[VehicleID] = s.[VehicleID], d.[ProductWastePercentage] = s.[ProductWastePercentage], d.[ProductPurchaseWB] = s.[ProductPurchaseWB], d.[ProductEnableSelection] = s.[ProductEnableSelection], d.[ProductOrderType] = s.[ProductOrderType], d.[ProductTraceble] = s.[ProductTraceble], d.[ProductPurchaseGLCode] = s.[ProductPurchaseGLCode], d.[ProductPackagingPod] = s.[ProductPackagingPod], d.[ProductPackagingTray] = s.[ProductPackagingTray], d.[ProductPackagingFilm] = s.[ProductPackagingFilm], d.[ProductBinNo] = s.[ProductBinNo], d.[ProductCostPrice] = s.[ProductCostPrice], d.[ProductPOZeroValue] = s.[ProductPOZeroValue], d.[ProductDefaultLocationID] = s.[ProductDefaultLocationID], d.[ProductOnCost] = s.[ProductOnCost], d.[ProductPackPerBag] = s.[ProductPackPerBag], d.[ProductAtriaSync] = s.[ProductAtriaSync], d.[ProductPrintLabel] = s.[ProductPrintLabel], d.[ProductBagSize] = s.[ProductBagSize], d.[ProductAveWeight] = s.[ProductAveWeight], d.[ProductOrganic] = s.[ProductOrganic], d.[ProductPriority] = s.[ProductPriority], d.[ProductStarRating] = s.[ProductStarRating], d.[ProductIsContainer] = s.[ProductIsContainer]" & vbNewLine
        End If

        ' `$action` gives 'INSERT', 'UPDATE' or 'DELETE'. For deleted rows there is no source row,
        ' so `__RecordIndex__` comes back NULL. The final SELECT returns the captured rows as the
        ' command's result set.
        strCommand = strCommand & "OUTPUT $action, s.[__RecordIndex__] INTO @Output;" & vbNewLine
        strCommand = strCommand & "SELECT * FROM @Output"

        Return New SqlClient.SqlCommand(strCommand, scConnection, stTransaction) With {.CommandTimeout = SQLTIMEOUT}

    End Function

    ''' <summary>
    ''' Deletes every target row whose ID matches a `[#Source]` row, using the same NULL-safe match
    ''' as the merge. Partition fields and modified flags play no part, and no result set is
    ''' produced.
    ''' </summary>
    Protected Shared Function CreateBulkDelete(ByVal scConnection As System.Data.SqlClient.SqlConnection, ByVal stTransaction As System.Data.SqlClient.SqlTransaction) As SqlClient.SqlCommand

        Dim strCommand As String

        strCommand = "DELETE d" & vbNewLine & _
        "FROM [ProductAdditional] d" & vbNewLine & _
        "INNER JOIN [#Source] s ON (((d.[ProductAdditionalID] IS NOT NULL AND s.[ProductAdditionalID] IS NOT NULL AND d.[ProductAdditionalID] = s.[ProductAdditionalID]) OR (d.[ProductAdditionalID] IS NULL AND s.[ProductAdditionalID] IS NULL)))"

        Return New SqlClient.SqlCommand(strCommand, scConnection, stTransaction) With {.CommandTimeout = SQLTIMEOUT}

    End Function

    ''' <summary>
    ''' Brackets a name and doubles any closing bracket, so "a]b" becomes "[a]]b]" and cannot end
    ''' the quoted name early. A Nothing name throws when Replace is called.
    ''' </summary>
    Protected Shared Function EscapeSqlName(ByVal strName As String) As String

        Return "[" & strName.Replace("]", "]]") & "]"

    End Function

    ''' <summary>
    ''' Passing Nothing for the filter and parameters counts every row. The scalar result is
    ''' converted with CInt.
    ''' </summary>
    Public Shared Async Function GetCountAsync(ByVal scConnection As System.Data.SqlClient.SqlConnection, Optional ByVal stTransaction As System.Data.SqlClient.SqlTransaction = Nothing) As Task(Of Integer)

        Using scCommand As SqlClient.SqlCommand = CreateCount(Nothing, Nothing, scConnection, stTransaction)
            Return CInt(Await LoadFromScalarAsync(scCommand))
        End Using

    End Function

    ''' <summary>
    ''' Loads every row with no filter or ordering passed in, materialised as a list.
    ''' </summary>
    Public Shared Async Function LoadAllAsync(ByVal scConnection As System.Data.SqlClient.SqlConnection, Optional ByVal stTransaction As System.Data.SqlClient.SqlTransaction = Nothing) As Task(Of List(Of DbPcsProductAdditional))

        Using scCommand As SqlClient.SqlCommand = CreateSelect(Nothing, Nothing, Nothing, scConnection, stTransaction)
            Return Await LoadFromCommandListAsync(scCommand)
        End Using

    End Function

    ''' <summary>
    ''' The ID goes in as a UniqueIdentifier parameter, not text in the SQL. The result is whatever
    ''' `LoadFromCommandAsync` yields for the first matching row.
    ''' </summary>
    Public Shared Async Function LoadByIDAsync(ByVal gProductAdditionalID As System.Guid, ByVal scConnection As System.Data.SqlClient.SqlConnection, Optional ByVal stTransaction As System.Data.SqlClient.SqlTransaction = Nothing) As Task(Of DbPcsProductAdditional)

        Using scCommand As SqlClient.SqlCommand = CreateSelect(New String() {"[ProductAdditionalID] = @ProductAdditionalID"}, New SqlClient.SqlParameter() {CreateParam("@ProductAdditionalID", SqlDbType.UniqueIdentifier, gProductAdditionalID)}, Nothing, scConnection, stTransaction)
            Return Await LoadFromCommandAsync(scCommand)
        End Using

    End Function

    ''' <summary>
    ''' New objects are inserted and dirty existing ones updated; a clean, existing object sends
    ''' nothing. The flags are cleared only after the command finishes. If it throws, they stay set,
    ''' so the same SaveAsync can be called again.
    ''' </summary>
    Public Async Function SaveAsync(ByVal scConnection As System.Data.SqlClient.SqlConnection, Optional ByVal stTransaction As System.Data.SqlClient.SqlTransaction = Nothing) As Task

        If m_blnIsNew Then
            Using scCommand As SqlClient.SqlCommand = CreateInsert(scConnection, stTransaction)
                SetParamsInsert(scCommand)
                Await scCommand.ExecuteNonQueryAsync()
                m_blnIsNew = False
                m_blnIsDirty = False
            End Using
        ElseIf m_blnIsDirty Then
            Using scCommand As SqlClient.SqlCommand = CreateUpdate(scConnection, stTransaction)
                SetParamsUpdate(scCommand)
                Await scCommand.ExecuteNonQueryAsync()
                m_blnIsNew = False
                m_blnIsDirty = False
            End Using
        End If

    End Function

#End Region 'Methods

#Region "Types"

    ''' <summary>
    ''' Resolves each ProductAdditional column to its position in a particular reader once. Rows can
    ''' then be read by index rather than by name.
    ''' </summary>
    Public NotInheritable Class Ordinals

#Region "Public Constructors"

        ''' <summary>
        ''' Names are matched case-insensitively by lowercasing the reader's names. The prefix is
        ''' prepended unchanged, so it must already be lower case: "pa_" finds "PA_ProductCode",
        ''' while "PA_" matches nothing.
        ''' </summary>
        Public Sub New(ByVal drReader As SqlClient.SqlDataReader, Optional ByVal strFieldPrefix As String = Nothing)

            Dim lstFields As List(Of String)

            ' Collects the names in reader order, so a list index equals the reader ordinal.
            lstFields = New List(Of String)
            For intIndex As Integer = 0 To drReader.FieldCount - 1
                lstFields.Add(drReader.GetName(intIndex).ToLower)
            Next

            ' IndexOf gives -1 when a column is absent and the first position when a name repeats.
            ' The prefix lets aliased join columns, such as "pa_productcode", be found.
            FieldProductAdditionalID = lstFields.IndexOf((If(strFieldPrefix, String.Empty) & "productadditionalid"))
            FieldProductLogDateTime = lstFields.IndexOf((If(strFieldPrefix, String.Empty) & "productlogdatetime"))
            FieldProductCode = lstFields.IndexOf((If(strFieldPrefix, String.Empty) & "productcode"))
            FieldFreightCost = lstFields.IndexOf((If(strFieldPrefix, String.Empty) & "freightcost"))
            FieldProductCoOLPercentage = lstFields.IndexOf((If(strFieldPrefix, String.Empty) & "productcoolpercentage"))
            FieldProductCoOLDescription = lstFields.IndexOf((If(strFieldPrefix, String.Empty) & "productcooldescription"))
            FieldProductCoOLLogo = lstFields.IndexOf((If(strFieldPrefix, String.Empty) & "productcoollogo"))
            FieldProductAdditionalLabelName1 = lstFields.IndexOf((If(strFieldPrefix, String.Empty) & "productadditionallabelname1"))
            FieldProductAdditionalLabelName2 = lstFields.IndexOf((If(strFieldPrefix, String.Empty) & "productadditionallabelname2"))
            FieldProductCreated = lstFields.IndexOf((If(strFieldPrefix, String.Empty) & "productcreated"))
            FieldVehicleID = lstFields.IndexOf((If(strFieldPrefix, String.Empty) & "vehicleid"))
            FieldProductWastePercentage = lstFields.IndexOf((If(strFieldPrefix, String.Empty) & "productwastepercentage"))
            FieldProductPurchaseWB = lstFields.IndexOf((If(strFieldPrefix, String.Empty) & "productpurchasewb"))
            FieldProductEnableSelection = lstFields.IndexOf((If(strFieldPrefix, String.Empty) & "productenableselection"))
            FieldProductOrderType = lstFields.IndexOf((If(strFieldPrefix, String.Empty) & "productordertype"))
            FieldProductTraceble = lstFields.IndexOf((If(strFieldPrefix, String.Empty) & "producttraceble"))
            FieldProductPurchaseGLCode = lstFields.IndexOf((If(strFieldPrefix, String.Empty) & "productpurchaseglcode"))
            FieldProductPackagingPod = lstFields.IndexOf((If(strFieldPrefix, String.Empty) & "productpackagingpod"))
            FieldProductPackagingTray = lstFields.IndexOf((If(strFieldPrefix, String.Empty) & "productpackagingtray"))
            FieldProductPackagingFilm = lstFields.IndexOf((If(strFieldPrefix, String.Empty) & "productpackagingfilm"))
            FieldProductBinNo = lstFields.IndexOf((If(strFieldPrefix, String.Empty) & "productbinno"))
            FieldProductCostPrice = lstFields.IndexOf((If(strFieldPrefix, String.Empty) & "productcostprice"))
            FieldProductPOZeroValue = lstFields.IndexOf((If(strFieldPrefix, String.Empty) & "productpozerovalue"))
            FieldProductDefaultLocationID = lstFields.IndexOf((If(strFieldPrefix, String.Empty) & "productdefaultlocationid"))
            FieldProductOnCost = lstFields.IndexOf((If(strFieldPrefix, String.Empty) & "productoncost"))
            FieldProductPackPerBag = lstFields.IndexOf((If(strFieldPrefix, String.Empty) & "productpackperbag"))
            FieldProductAtriaSync = lstFields.IndexOf((If(strFieldPrefix, String.Empty) & "productatriasync"))
            FieldProductPrintLabel = lstFields.IndexOf((If(strFieldPrefix, String.Empty) & "productprintlabel"))
            FieldProductBagSize = lstFields.IndexOf((If(strFieldPrefix, String.Empty) & "productbagsize"))
            FieldProductAveWeight = lstFields.IndexOf((If(strFieldPrefix, String.Empty) & "productaveweight"))
            FieldProductOrganic = lstFields.IndexOf((If(strFieldPrefix, String.Empty) & "productorganic"))
            FieldProductPriority = lstFields.IndexOf((If(strFieldPrefix, String.Empty) & "productpriority"))
            FieldProductStarRating = lstFields.IndexOf((If(strFieldPrefix, String.Empty) & "productstarrating"))
            FieldProductIsContainer = lstFields.IndexOf((If(strFieldPrefix, String.Empty) & "productiscontainer"))

        End Sub

#End Region 'Public Constructors

#Region "Fields"

        ''' <summary>
        ''' Each field holds a reader ordinal, or -1 when the reader lacks that column. The fields
        ''' are public and can be changed after construction.
        ''' </summary>
        Public FieldProductAdditionalID As Integer

        Public FieldProductLogDateTime As Integer

        Public FieldProductCode As Integer

        Public FieldFreightCost As Integer

        Public FieldProductCoOLPercentage As Integer

        Public FieldProductCoOLDescription As Integer

        Public FieldProductCoOLLogo As Integer

        Public FieldProductAdditionalLabelName1 As Integer

        Public FieldProductAdditionalLabelName2 As Integer

        Public FieldProductCreated As Integer

        Public FieldVehicleID As Integer

        Public FieldProductWastePercentage As Integer

        Public FieldProductPurchaseWB As Integer

        Public FieldProductEnableSelection As Integer

        Public FieldProductOrderType As Integer

        Public FieldProductTraceble As Integer

        Public FieldProductPurchaseGLCode As Integer

        Public FieldProductPackagingPod As Integer

        Public FieldProductPackagingTray As Integer

        Public FieldProductPackagingFilm As Integer

        Public FieldProductBinNo As Integer

        Public FieldProductCostPrice As Integer

        Public FieldProductPOZeroValue As Integer

        Public FieldProductDefaultLocationID As Integer

        Public FieldProductOnCost As Integer

        Public FieldProductPackPerBag As Integer

        Public FieldProductAtriaSync As Integer

        Public FieldProductPrintLabel As Integer

        Public FieldProductBagSize As Integer

        Public FieldProductAveWeight As Integer

        Public FieldProductOrganic As Integer

        Public FieldProductPriority As Integer

        Public FieldProductStarRating As Integer

        Public FieldProductIsContainer As Integer

#End Region 'Fields

    End Class

    ''' <summary>
    ''' Totals for one bulk operation, split by kind of change.
    ''' </summary>
    Public Structure Changes

#Region "Constructors"

        ''' <summary>
        ''' Total is fixed here as the sum of the three counts, so (3, 2, 1) gives a Total of 6.
        ''' </summary>
        Public Sub New(ByVal intInserted As Integer, ByVal intUpdated As Integer, ByVal intDeleted As Integer)

            Total = intInserted + intUpdated + intDeleted
            Inserted = intInserted
            Updated = intUpdated
            Deleted = intDeleted

        End Sub

#End Region 'Constructors

#Region "Fields"

        ''' <summary>
        ''' Total is not recomputed, so assigning Inserted, Updated or Deleted later leaves it
        ''' stale.
        ''' </summary>
        Public Total As Integer

        Public Inserted As Integer

        Public Updated As Integer

        Public Deleted As Integer

#End Region 'Fields

    End Structure

#End Region 'Types

End Class
