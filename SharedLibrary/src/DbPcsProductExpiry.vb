Imports System.Data.SqlClient

''' <summary>
''' One row of the PCS [ProductExpiry] table: a product's best-before offset by fresh flag and package.
''' </summary>
Public Class DbPcsProductExpiry : Implements ComponentModel.INotifyPropertyChanged

#Region " Constants "

    ''' <summary>
    ''' CommandTimeout is counted in seconds, so each command here may run for up to 30000 seconds,
    ''' about 500 minutes.
    ''' </summary>
    Public Const SQLTIMEOUT As Integer = 30000

    ''' <summary>
    ''' Names the bit column that carries each record's m_blnIsDirty into #Source. The MERGE updates
    ''' a matched row only when this column is 1.
    ''' </summary>
    Protected Const BULK_MERGE_MODIFIED_FLAG_FIELD As String = "__MODIFIED__"

    ''' <summary>
    ''' Bracketed column names in the order used by the reader constructor, the SetParams methods and SetRowMerge.
    ''' </summary>
    Public Shared ReadOnly EscapedSelectFields As String() = New String() {"[fldProductCode]", "[fldProductFresh]", "[fldPackageCode]", "[fldProductBestBeforeOffset]"}

#End Region

#Region " Class Member Declarations "

    ''' <summary>
    ''' Together with m_blnfldProductFresh and m_strfldPackageCode, this field forms the key that
    ''' CreateBulkMerge matches on.
    ''' </summary>
    Private m_strfldProductCode As String
    Private m_blnfldProductFresh As Boolean
    Private m_strfldPackageCode As String
    Private m_intfldProductBestBeforeOffset As Integer?

    ''' <summary>
    ''' True only for records made with New(); set False after a successful write.
    ''' </summary>
    Private m_blnIsNew As Boolean

    ''' <summary>
    ''' Set by every setter except the key's; cleared after a successful write.
    ''' </summary>
    Private m_blnIsDirty As Boolean

#End Region

#Region " Class Properties "

    Public Property fldProductCode As String
        Get
            Return m_strfldProductCode
        End Get
        Set(value As String)
            ' The three key properties raise PropertyChanged but leave m_blnIsDirty unchanged;
            ' only the offset setter marks a record dirty.
            If (Not Object.Equals(m_strfldProductCode, value)) Then
                m_strfldProductCode = value
                RaisePropertyChanged("fldProductCode")
            End If
        End Set
    End Property

    Public Property fldProductFresh As Boolean
        Get
            Return m_blnfldProductFresh
        End Get
        Set(value As Boolean)
            ' Object.Equals boxes both Booleans and compares their values, so assigning the
            ' current value again raises no event.
            If (Not Object.Equals(m_blnfldProductFresh, value)) Then
                m_blnfldProductFresh = value
                RaisePropertyChanged("fldProductFresh")
            End If
        End Set
    End Property

    Public Property fldPackageCode As String
        Get
            Return m_strfldPackageCode
        End Get
        Set(value As String)
            If (Not Object.Equals(m_strfldPackageCode, value)) Then
                m_strfldPackageCode = value
                RaisePropertyChanged("fldPackageCode")
            End If
        End Set
    End Property

    Public Property fldProductBestBeforeOffset As Integer?
        Get
            Return m_intfldProductBestBeforeOffset
        End Get
        Set(value As Integer?)
            ' Object.Equals on two Integer? values is True for two Nothing values or two equal
            ' numbers. Setting 5 and then 5 again therefore flags the record only once.
            If (Not Object.Equals(m_intfldProductBestBeforeOffset, value)) Then
                m_intfldProductBestBeforeOffset = value
                m_blnIsDirty = True
                RaisePropertyChanged("fldProductBestBeforeOffset")
            End If
        End Set
    End Property

#End Region

#Region " Class Events "

    Public Event PropertyChanged As ComponentModel.PropertyChangedEventHandler Implements ComponentModel.INotifyPropertyChanged.PropertyChanged

#End Region

#Region " Class Methods "

    ''' <summary>
    ''' A new record is always inserted by Save, whether or not any property was set.
    ''' </summary>
    Public Sub New()

        ' A new record whose offset was never set has its dirty flag False. If its key already
        ' exists, the MERGE matches the row but leaves it unchanged, because its __MODIFIED__
        ' value is 0.
        m_blnIsNew = True

    End Sub

    ''' <summary>
    ''' Reads columns by position in the order of EscapedSelectFields; a NULL column gives the
    ''' property type's default. Records built here keep IsNew and IsDirty False.
    ''' </summary>
    Protected Sub New(ByVal drReader As SqlDataReader)
        m_strfldProductCode = CStr(If(drReader.IsDBNull(0), Nothing, drReader(0)))
        ' CBool(Nothing) is False, so a NULL fresh column reads as not fresh and cannot be told
        ' apart from a stored 0.
        m_blnfldProductFresh = CBool(If(drReader.IsDBNull(1), Nothing, drReader(1)))
        m_strfldPackageCode = CStr(If(drReader.IsDBNull(2), Nothing, drReader(2)))
        ' CType(Nothing, Integer?) keeps the If expression typed as Integer?, so NULL becomes
        ' Nothing rather than 0.
        m_intfldProductBestBeforeOffset = If(drReader.IsDBNull(3), CType(Nothing, Integer?), CInt(drReader(3)))
    End Sub

    ''' <summary>
    ''' Only columns found by Ordinals are read; a field whose ordinal is -1 keeps its default.
    ''' </summary>
    Public Sub New(ByVal drReader As SqlDataReader,
         ByVal oOrdinals As Ordinals)
        ' Like the positional constructor, this one leaves m_blnIsNew and m_blnIsDirty False, so
        ' SaveAsync skips the record until its offset changes.
        If (oOrdinals.FieldfldProductCode > -1) Then
            m_strfldProductCode = CStr(If(drReader.IsDBNull(oOrdinals.FieldfldProductCode), Nothing, drReader(oOrdinals.FieldfldProductCode)))
        End If
        If (oOrdinals.FieldfldProductFresh > -1) Then
            m_blnfldProductFresh = CBool(If(drReader.IsDBNull(oOrdinals.FieldfldProductFresh), Nothing, drReader(oOrdinals.FieldfldProductFresh)))
        End If
        If (oOrdinals.FieldfldPackageCode > -1) Then
            m_strfldPackageCode = CStr(If(drReader.IsDBNull(oOrdinals.FieldfldPackageCode), Nothing, drReader(oOrdinals.FieldfldPackageCode)))
        End If
        If (oOrdinals.FieldfldProductBestBeforeOffset > -1) Then
            m_intfldProductBestBeforeOffset = If(drReader.IsDBNull(oOrdinals.FieldfldProductBestBeforeOffset), CType(Nothing, Integer?), CInt(drReader(oOrdinals.FieldfldProductBestBeforeOffset)))
        End If

    End Sub

    Protected Sub RaisePropertyChanged(ByVal strPropertyName As String)

        RaiseEvent PropertyChanged(Me, New ComponentModel.PropertyChangedEventArgs(strPropertyName))

    End Sub

    ''' <summary>
    ''' Indexes follow the column order of CreateBulkMergeTable. Position 4 is the __MODIFIED__
    ''' flag that decides whether a matched row is updated.
    ''' </summary>
    Protected Sub SetRowMerge(ByVal drRow As DataRow)
        ' CObj lets If fall back to DBNull.Value when the string is Nothing; a DataRow cell takes
        ' DBNull to represent NULL.
        drRow(0) = If(CObj(m_strfldProductCode), DBNull.Value)
        drRow(1) = m_blnfldProductFresh
        drRow(2) = If(CObj(m_strfldPackageCode), DBNull.Value)
        ' A Nothing offset becomes DBNull, so the INSERT stores NULL and an update sets the column
        ' to NULL.
        drRow(3) = If(m_intfldProductBestBeforeOffset, DBNull.Value)
        ' Only this flag reaches the server, not m_blnIsNew. A new record is recognised by the
        ' MERGE finding no row with its key.
        drRow(4) = m_blnIsDirty
    End Sub

#End Region

#Region " Static Loader Functions "

    ''' <summary>
    ''' Returns every row in server order, and each loaded record has both flags False.
    ''' </summary>
    Public Shared Async Function LoadAllAsync(ByVal scConnection As SqlConnection,
         Optional ByVal stTransaction As SqlTransaction = Nothing) As Task(Of List(Of DbPcsProductExpiry))
        Using scCommand As SqlCommand = CreateSelect(Nothing,
                 Nothing,
                 Nothing,
                 scConnection,
                 stTransaction)
            Return Await LoadFromCommandListAsync(scCommand)
        End Using
    End Function

#End Region

#Region " Static Save Functions "

    ''' <summary>
    ''' Counts of target rows the merge reported for each action.
    ''' </summary>
    Public Structure Changes

        Dim Total As Integer

        Dim Inserted As Integer

        Dim Updated As Integer

        Dim Deleted As Integer

        Public Sub New(ByVal intInserted As Integer, ByVal intUpdated As Integer, ByVal intDeleted As Integer)
            ' Total is set only here, as the sum of the three counts; for example, 2 inserts and 3
            ' updates give a Total of 5. A default Changes holds 0 in all four fields.
            Total = intInserted + intUpdated + intDeleted
            Inserted = intInserted
            Updated = intUpdated
            Deleted = intDeleted
        End Sub

    End Structure

    ''' <summary>
    ''' Merges the new and dirty records into [ProductExpiry] by [fldProductCode], [fldProductFresh], [fldPackageCode]: new keys are inserted, dirty
    ''' matches updated; rows not in the list stay.
    ''' </summary>
    Public Shared Async Function SaveAsync(ByVal lstRecords As List(Of DbPcsProductExpiry),
         ByVal scConnection As SqlConnection,
         Optional ByVal stTransaction As SqlTransaction = Nothing) As Task(Of Changes)
        Dim lstModified As New LinkedList(Of DbPcsProductExpiry)
        For Each oRecord As DbPcsProductExpiry In lstRecords
            ' Example: of three records, one loaded and untouched, one made with New() and one
            ' loaded with a changed offset, the last two are sent. The first is neither written
            ' nor cleared.
            If oRecord.m_blnIsNew OrElse oRecord.m_blnIsDirty Then
                lstModified.AddLast(oRecord)
            End If
        Next

        ' Insert and update are enabled but delete is not, so target rows missing from the list
        ' are kept. An empty list still creates and drops #Source and returns all-zero counts. If
        ' two sent records share a key that matches an existing row and both are dirty, SQL Server
        ' rejects the MERGE, because it cannot update one target row twice.
        Return Await BulkMergeAsync(lstModified.ToArray, True, True, False, scConnection, stTransaction)
    End Function

#End Region

#Region " Bulk Internals "

    ''' <summary>
    ''' Uploads the records to #Source, merges them into [ProductExpiry] and clears their flags once the
    ''' merge succeeded. With a transaction, #Source is dropped only when no error occurred,
    ''' since a rollback could undo its creation.
    ''' </summary>
    Protected Shared Async Function BulkMergeAsync(ByVal atRecords() As DbPcsProductExpiry,
         ByVal blnInsert As Boolean,
         ByVal blnUpdate As Boolean,
         ByVal blnDelete As Boolean,
         ByVal scConnection As SqlConnection,
         ByVal stTransaction As SqlTransaction) As Task(Of Changes)
        ' Assigned only when the merge completes, and returned only on that path, since any
        ' exception is rethrown first.
        Dim oChanges As Changes
        Dim oException As Exception = Nothing
        'The temp table must be created outside of TRY-FINALLY to avoid it being dropped
        'if it already exists.
        Await CreateMergeSourceTempTableAsync(scConnection, stTransaction)
        Try

            ' #Source is a session temp table, so the upload, the merge and the drop must all run
            ' on this same open connection, and in the given transaction when there is one.
            Await UploadMergeRecordsToTempAsync(atRecords, scConnection, stTransaction)

            Using scMerge As SqlCommand = CreateBulkMerge(blnInsert,
                     blnUpdate,
                     blnDelete,
                     scConnection,
                     stTransaction)

                oChanges = Await ProcessMergeAsync(scMerge)

            End Using

        Catch ex As Exception
            ' The exception is held rather than rethrown at once, so the Finally block can first
            ' decide whether to drop #Source.
            oException = ex
        Finally
            ' Without a transaction the table is dropped even after an error, so a later call on
            ' the same connection can run CREATE TABLE [#Source] again.
            If oException Is Nothing OrElse stTransaction Is Nothing Then
                DropSourceTempTable(scConnection, stTransaction)
            End If
        End Try

        If Not (oException Is Nothing) Then
            Throw oException
        End If

        ' Flags are cleared only after success, so after a failure the next SaveAsync selects the
        ' same records again.
        For Each oRecord As DbPcsProductExpiry In atRecords
            oRecord.m_blnIsNew = False
            oRecord.m_blnIsDirty = False
        Next

        Return oChanges
    End Function

    Protected Shared Async Function ProcessMergeAsync(ByVal scMerge As SqlCommand) As Task(Of Changes)
        Dim intInserted As Integer

        Dim intUpdated As Integer

        Dim intDeleted As Integer

        Using drMerge As SqlDataReader = Await scMerge.ExecuteReaderAsync
            Try

                While Await drMerge.ReadAsync
                    ' $action yields INSERT, UPDATE or DELETE, and lowercasing matches them
                    ' whatever their case; any other text is ignored. Matched rows with a
                    ' __MODIFIED__ value of 0 produce no output row and so are not counted.
                    Select Case CStr(drMerge(0)).ToLower

                        Case "insert"
                            intInserted += 1

                        Case "update"
                            intUpdated += 1

                        Case "delete"
                            intDeleted += 1

                    End Select
                End While

            Finally
                drMerge.Close()
            End Try
        End Using

        Return New Changes(intInserted, intUpdated, intDeleted)
    End Function

    Protected Shared Async Function UploadMergeRecordsToTempAsync(ByVal atRecords() As DbPcsProductExpiry,
         ByVal scConnection As SqlConnection,
         ByVal stTransaction As SqlTransaction) As Task
        Using dtMerge As DataTable = CreateBulkMergeTable()

            Dim drRow As DataRow
            For Each oRecord As DbPcsProductExpiry In atRecords
                drRow = dtMerge.NewRow
                ' SetRowMerge fills the five columns by index, in the order CreateBulkMergeTable
                ' defines them.
                oRecord.SetRowMerge(drRow)
                dtMerge.Rows.Add(drRow)
            Next

            Using scBulkCopy As New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)

                scBulkCopy.DestinationTableName = "#Source"

                ' Mapping by name pairs the five DataTable columns with the #Source columns of the
                ' same names. [__RecordIndex__] stays unmapped, so the server fills it from its
                ' IDENTITY(0, 1).
                For Each oColumn As DataColumn In dtMerge.Columns
                    scBulkCopy.ColumnMappings.Add(
                    New SqlBulkCopyColumnMapping(oColumn.ColumnName,
                    oColumn.ColumnName))
                Next

                Await scBulkCopy.WriteToServerAsync(dtMerge)

            End Using

        End Using
    End Function

    Protected Shared Async Function CreateMergeSourceTempTableAsync(ByVal scConnection As SqlConnection,
         ByVal stTransaction As SqlTransaction) As Task
        ' The column names must match CreateBulkMergeTable for the bulk-copy mapping. __MODIFIED__
        ' is NOT NULL, which SetRowMerge satisfies by always writing a Boolean.
        Dim strSql As String = "CREATE TABLE [#Source] (" &
                                    "[fldProductCode] NVARCHAR(MAX), " &
                                    "[fldProductFresh] BIT, " &
                                    "[fldPackageCode] NVARCHAR(MAX), " &
                                    "[fldProductBestBeforeOffset] INT, " &
                                    "[__RecordIndex__] BIGINT IDENTITY(0, 1), " &
                                    "[" & BULK_MERGE_MODIFIED_FLAG_FIELD & "] BIT NOT NULL)"
        Using scCommand As New SqlCommand(strSql, scConnection, stTransaction)
            scCommand.CommandTimeout = SQLTIMEOUT
            Await scCommand.ExecuteNonQueryAsync
        End Using
    End Function

    Protected Shared Sub DropSourceTempTable(ByVal scConnection As SqlConnection,
         ByVal stTransaction As SqlTransaction)
        Dim strSql As String = "DROP TABLE [#Source]"
        ' The drop uses the connection and transaction of the create, so it finds the same
        ' session-scoped table.
        Using scCommand As New SqlCommand(strSql, scConnection, stTransaction)
            scCommand.CommandTimeout = SQLTIMEOUT
            scCommand.ExecuteNonQuery()
        End Using
    End Sub

    Protected Shared Function CreateBulkMergeTable() As DataTable
        ' The column order must match the indexes 0 to 4 that SetRowMerge writes, and the names
        ' must match #Source for the bulk-copy mapping.
        Dim dtTable As New DataTable("ProductExpiry")
        dtTable.Columns.Add("fldProductCode", GetType(String))
        dtTable.Columns.Add("fldProductFresh", GetType(Boolean))
        dtTable.Columns.Add("fldPackageCode", GetType(String))
        dtTable.Columns.Add("fldProductBestBeforeOffset", GetType(Integer))
        dtTable.Columns.Add(BULK_MERGE_MODIFIED_FLAG_FIELD, GetType(Boolean))
        Return dtTable
    End Function

#End Region

#Region " Command Builders "

    Protected Shared Async Function LoadFromCommandListAsync(ByVal scCommand As SqlCommand) As Task(Of List(Of DbPcsProductExpiry))
        Dim lstRecords As New List(Of DbPcsProductExpiry)
        ' The Protected reader constructor reads by position, so the command's columns must follow
        ' EscapedSelectFields, as CreateSelect ensures.
        Using drReader As SqlDataReader = Await scCommand.ExecuteReaderAsync
            Try

                While Await drReader.ReadAsync
                    lstRecords.Add(New DbPcsProductExpiry(drReader))
                End While

            Finally
                drReader.Close()
            End Try
        End Using

        Return lstRecords
    End Function

    ''' <summary>
    ''' Each where fragment is wrapped in parentheses and joined with AND; values belong in
    ''' aspParams.
    ''' </summary>
    Protected Shared Function CreateSelect(ByVal astrWhere() As String,
         ByVal aspParams() As SqlParameter,
         ByVal astrSort() As String,
         ByVal scConnection As SqlConnection,
         ByVal stTransaction As SqlTransaction) As SqlCommand
        ' Example: a single fragment "[fldProductFresh] = @Fresh" with sort {"[fldProductCode]"}
        ' gives "WHERE ([fldProductFresh] = @Fresh)" and then "ORDER BY [fldProductCode]"; all
        ' text is inserted unchanged.
        Dim strSql As String = "SELECT " & String.Join(", ", EscapedSelectFields) &
                               vbCrLf & "FROM [ProductExpiry]"

        If Not (astrWhere Is Nothing) AndAlso astrWhere.Length > 0 Then
            strSql += vbCrLf & "WHERE (" & String.Join(")" & vbCrLf & "AND (", astrWhere) & ")"
        End If

        If Not (astrSort Is Nothing) AndAlso astrSort.Length > 0 Then
            strSql += vbCrLf & "ORDER BY " & String.Join(", ", astrSort)
        End If

        Dim scCommand As New SqlCommand(strSql, scConnection, stTransaction) With {.CommandTimeout = SQLTIMEOUT}
        ' A null or empty array adds nothing, so every parameter named in a where fragment must be
        ' passed here.
        If Not (aspParams Is Nothing) AndAlso aspParams.Length > 0 Then
            scCommand.Parameters.AddRange(aspParams)
        End If

        Return scCommand
    End Function

    ''' <summary>
    ''' The merge writes each action with its source row's __RecordIndex__ into a table variable
    ''' and then selects it. The ON test counts two NULL keys as a match.
    ''' </summary>
    Protected Shared Function CreateBulkMerge(ByVal blnInsert As Boolean,
         ByVal blnUpdate As Boolean,
         ByVal blnDelete As Boolean,
         ByVal scConnection As SqlConnection,
         ByVal stTransaction As SqlTransaction) As SqlCommand
        ' The table variable collects the MERGE output so that the final SELECT can return it as
        ' an ordinary result set to ProcessMergeAsync. In the ON test, COLLATE DATABASE_DEFAULT on
        ' both sides keeps the temp table's tempdb collation from clashing with the table's own
        ' collation.
        Dim strSql As String = "DECLARE @Output TABLE([__Action__] NVARCHAR(10), [__RecordIndex__] BIGINT);" &
                               vbCrLf & "MERGE INTO [ProductExpiry] AS d" &
                               vbCrLf & "USING [#Source] AS s" &
                               vbCrLf & "ON (((d.[fldProductCode] IS NOT NULL AND s.[fldProductCode] IS NOT NULL AND d.[fldProductCode] COLLATE DATABASE_DEFAULT = s.[fldProductCode] COLLATE DATABASE_DEFAULT) OR (d.[fldProductCode] IS NULL AND s.[fldProductCode] IS NULL)) AND ((d.[fldProductFresh] IS NOT NULL AND s.[fldProductFresh] IS NOT NULL AND d.[fldProductFresh] = s.[fldProductFresh]) OR (d.[fldProductFresh] IS NULL AND s.[fldProductFresh] IS NULL)) AND ((d.[fldPackageCode] IS NOT NULL AND s.[fldPackageCode] IS NOT NULL AND d.[fldPackageCode] COLLATE DATABASE_DEFAULT = s.[fldPackageCode] COLLATE DATABASE_DEFAULT) OR (d.[fldPackageCode] IS NULL AND s.[fldPackageCode] IS NULL)))" &
                               vbCrLf

        ' Each flag adds its own WHEN clause; SaveAsync enables only the insert and update
        ' clauses.
        If blnInsert Then
            strSql += "WHEN NOT MATCHED BY TARGET" & vbCrLf
            strSql += "    THEN INSERT ([fldProductCode], [fldProductFresh], [fldPackageCode], [fldProductBestBeforeOffset])" & vbCrLf
            strSql += "    VALUES (s.[fldProductCode], s.[fldProductFresh], s.[fldPackageCode], s.[fldProductBestBeforeOffset])" & vbCrLf
        End If

        If blnDelete Then
            strSql += "WHEN NOT MATCHED BY SOURCE" & vbCrLf
            strSql += "    THEN DELETE" & vbCrLf
        End If

        If blnUpdate Then
            strSql += "WHEN MATCHED AND [" & BULK_MERGE_MODIFIED_FLAG_FIELD & "] = 1" & vbCrLf
            ' Only the offset is updated, because on a match the key columns already equal the
            ' source.
            strSql += "    THEN UPDATE SET d.[fldProductBestBeforeOffset] = s.[fldProductBestBeforeOffset]" & vbCrLf
        End If

        ' For a delete there is no source row, so s.[__RecordIndex__] is NULL in that output row.
        strSql += "OUTPUT $action, s.[__RecordIndex__] INTO @Output;" & vbCrLf
        strSql += "SELECT * FROM @Output"

        Return New SqlCommand(strSql, scConnection, stTransaction) With {.CommandTimeout = SQLTIMEOUT}
    End Function

#End Region

    Public NotInheritable Class Ordinals

        Public FieldfldProductCode As Integer
        Public FieldfldProductFresh As Integer
        Public FieldfldPackageCode As Integer
        Public FieldfldProductBestBeforeOffset As Integer
        Public Sub New(ByVal drReader As SqlDataReader,
             Optional ByVal strFieldPrefix As String = Nothing)
            Dim strFieldNames As List(Of String) = New List(Of String)
            For intField As Integer = 0 To drReader.FieldCount - 1
                ' Names are lowercased so that the lookup ignores case. IndexOf returns the first
                ' match, or -1 when the column is absent.
                strFieldNames.Add(drReader.GetName(intField).ToLower)
            Next

            ' The prefix is joined without being lowercased, so it only matches when written in
            ' lowercase. Prefix "e_" finds "E_fldProductCode", while "E_" finds nothing.
            Me.FieldfldProductCode = strFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldproductcode"))
            Me.FieldfldProductFresh = strFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldproductfresh"))
            Me.FieldfldPackageCode = strFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldpackagecode"))
            Me.FieldfldProductBestBeforeOffset = strFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldproductbestbeforeoffset"))
        End Sub

    End Class

End Class
