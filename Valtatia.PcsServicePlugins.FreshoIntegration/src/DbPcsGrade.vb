' Maps the Grade table to one in-memory record per row, with synchronous and asynchronous ways to
' count, load, save and delete rows one at a time or in bulk. Single-row work builds a
' parameterised INSERT, UPDATE or DELETE and fills its parameters from the private fields in a
' fixed order. Bulk work first creates a session temp table named #Source, copies the records into
' it with SqlBulkCopy, and then runs one MERGE or one joined DELETE against Grade. The MERGE
' reports each action it took, and those rows are tallied into a Changes value. Two private flags,
' new and dirty, decide which statement a save issues and are cleared after each successful write.
Imports System.Data.SqlClient

''' <summary>
''' Each instance holds one Grade row in typed fields, and PropertyChanged is raised through
''' RaisePropertyChanged whenever a setter stores a different value.
''' </summary>
Public Class DbPcsGrade : Implements ComponentModel.INotifyPropertyChanged


    ''' <summary>
    ''' Assigned to SqlCommand.CommandTimeout on every command built here, and that property is
    ''' measured in seconds.
    ''' </summary>
    Public Const SQLTIMEOUT As Integer = 30000


    ''' <summary>
    ''' Name of the extra bit column that carries each record's dirty flag into #Source. The MERGE
    ''' updates a matched row only where this column is 1.
    ''' </summary>
    Protected Const BULK_MERGE_MODIFIED_FLAG_FIELD As String = "__MODIFIED__"



    ''' <summary>
    ''' Bracketed column names in the same order as the SELECT list and the reader ordinals 0 to 9.
    ''' FieldLengths and FieldPrecisions line up with this array by index.
    ''' </summary>
    Public Shared ReadOnly EscapedSelectFields As String() = New String() {"[fldGradeCode]", "[fldGradeDescription]", "[fldGradeActive]", "[fldSexCode]", "[fldDentition]", "[fldMinWeight]", "[fldMaxWeight]", "[fldSpecieCode]", "[fldGradeTare]", "[fldGRADEBarcode]"}
    ''' <summary>
    ''' Nothing marks a column with no declared length. For example, index 0 pairs [fldGradeCode]
    ''' with 20 and index 2 pairs [fldGradeActive] with Nothing.
    ''' </summary>
    Public Shared ReadOnly FieldLengths As Integer?() = New Integer?() {20, 50, Nothing, 3, Nothing, Nothing, Nothing, Nothing, Nothing, 50}

    ''' <summary>
    ''' Every entry is Nothing, one per column of EscapedSelectFields.
    ''' </summary>
    Public Shared ReadOnly FieldPrecisions As Integer?() = New Integer?() {Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing}
    ''' <summary>
    ''' These per-column lengths repeat the non-Nothing entries of FieldLengths. No code in this
    ''' class checks them before writing.
    ''' </summary>
    Public Shared ReadOnly FieldLength_fldGradeCode As Integer = 20
    Public Shared ReadOnly FieldLength_fldGradeDescription As Integer = 50
    Public Shared ReadOnly FieldLength_fldSexCode As Integer = 3
    Public Shared ReadOnly FieldLength_fldGRADEBarcode As Integer = 50

    Private m_strfldGradeCode As String

    Private m_strfldGradeDescription As String

    Private m_blnfldGradeActive As Boolean

    Private m_strfldSexCode As String

    Private m_shtfldDentition As Short?

    Private m_decfldMinWeight As Decimal?

    Private m_decfldMaxWeight As Decimal?

    Private m_shtfldSpecieCode As Short?

    Private m_decfldGradeTare As Decimal?

    Private m_strfldGRADEBarcode As String


    ''' <summary>
    ''' True only for records built with the parameterless constructor and not yet written. Save
    ''' uses it to choose INSERT, and Delete skips records that have it set.
    ''' </summary>
    Private m_blnIsNew As Boolean

    ''' <summary>
    ''' Set by every setter except fldGradeCode. It is copied into the __MODIFIED__ column of
    ''' #Source, where it decides whether a matched row gets updated.
    ''' </summary>
    Private m_blnIsDirty As Boolean

    ''' <summary>
    ''' Key column used in every WHERE, join and MERGE match. This setter leaves the dirty flag
    ''' unchanged, so changing only the key never makes Save issue an UPDATE.
    ''' </summary>
    Public Property fldGradeCode As String
        Get
            Return m_strfldGradeCode
        End Get
        Set(value As String)
            ' Object.Equals boxes both values and treats two Nothings as equal, so assigning the
            ' current value raises no event and does not mark the record dirty.
            If (Not Object.Equals(m_strfldGradeCode, value)) Then
                m_strfldGradeCode = value
                RaisePropertyChanged("fldGradeCode")
            End If
        End Set
    End Property

    ''' <summary>
    ''' This setter and every one below it follow the same pattern: store the value, mark the record
    ''' dirty, then notify.
    ''' </summary>
    Public Property fldGradeDescription As String
        Get
            Return m_strfldGradeDescription
        End Get
        Set(value As String)
            If (Not Object.Equals(m_strfldGradeDescription, value)) Then
                m_strfldGradeDescription = value
                m_blnIsDirty = True
                RaisePropertyChanged("fldGradeDescription")
            End If
        End Set
    End Property

    Public Property fldGradeActive As Boolean
        Get
            Return m_blnfldGradeActive
        End Get
        Set(value As Boolean)
            If (Not Object.Equals(m_blnfldGradeActive, value)) Then
                m_blnfldGradeActive = value
                m_blnIsDirty = True
                RaisePropertyChanged("fldGradeActive")
            End If
        End Set
    End Property

    Public Property fldSexCode As String
        Get
            Return m_strfldSexCode
        End Get
        Set(value As String)
            If (Not Object.Equals(m_strfldSexCode, value)) Then
                m_strfldSexCode = value
                m_blnIsDirty = True
                RaisePropertyChanged("fldSexCode")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Nullable properties such as this one map Nothing to DBNull on write and DBNull to Nothing on
    ''' read.
    ''' </summary>
    Public Property fldDentition As Short?
        Get
            Return m_shtfldDentition
        End Get
        Set(value As Short?)
            If (Not Object.Equals(m_shtfldDentition, value)) Then
                m_shtfldDentition = value
                m_blnIsDirty = True
                RaisePropertyChanged("fldDentition")
            End If
        End Set
    End Property

    Public Property fldMinWeight As Decimal?
        Get
            Return m_decfldMinWeight
        End Get
        Set(value As Decimal?)
            If (Not Object.Equals(m_decfldMinWeight, value)) Then
                m_decfldMinWeight = value
                m_blnIsDirty = True
                RaisePropertyChanged("fldMinWeight")
            End If
        End Set
    End Property

    Public Property fldMaxWeight As Decimal?
        Get
            Return m_decfldMaxWeight
        End Get
        Set(value As Decimal?)
            If (Not Object.Equals(m_decfldMaxWeight, value)) Then
                m_decfldMaxWeight = value
                m_blnIsDirty = True
                RaisePropertyChanged("fldMaxWeight")
            End If
        End Set
    End Property

    Public Property fldSpecieCode As Short?
        Get
            Return m_shtfldSpecieCode
        End Get
        Set(value As Short?)
            If (Not Object.Equals(m_shtfldSpecieCode, value)) Then
                m_shtfldSpecieCode = value
                m_blnIsDirty = True
                RaisePropertyChanged("fldSpecieCode")
            End If
        End Set
    End Property

    Public Property fldGradeTare As Decimal?
        Get
            Return m_decfldGradeTare
        End Get
        Set(value As Decimal?)
            If (Not Object.Equals(m_decfldGradeTare, value)) Then
                m_decfldGradeTare = value
                m_blnIsDirty = True
                RaisePropertyChanged("fldGradeTare")
            End If
        End Set
    End Property

    Public Property fldGRADEBarcode As String
        Get
            Return m_strfldGRADEBarcode
        End Get
        Set(value As String)
            If (Not Object.Equals(m_strfldGRADEBarcode, value)) Then
                m_strfldGRADEBarcode = value
                m_blnIsDirty = True
                RaisePropertyChanged("fldGRADEBarcode")
            End If
        End Set
    End Property


    ''' <summary>
    ''' Raised only through RaisePropertyChanged, which passes the property name as a plain string.
    ''' </summary>
    Public Event PropertyChanged As ComponentModel.PropertyChangedEventHandler Implements ComponentModel.INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Creates an unsaved record, so the first Save runs INSERT. The fields start as Nothing or
    ''' False until they are set.
    ''' </summary>
    Public Sub New()


        m_blnIsNew = True

    End Sub

    ''' <summary>
    ''' Reads columns by position 0 to 9, so the command must select them in the order that
    ''' CreateSelect writes. Records built here are not new and not dirty, so Save does nothing
    ''' until a setter changes a value.
    ''' </summary>
    Protected Sub New(ByVal drReader As SqlDataReader)

        ' The first three columns are converted without a DBNull check, so the reader must return
        ' non-null values for them or the conversion throws.
        m_strfldGradeCode = CStr(drReader(0))

        m_strfldGradeDescription = CStr(drReader(1))

        m_blnfldGradeActive = CBool(drReader(2))

        ' Strings map DBNull to Nothing. Numeric columns use CType(Nothing, Short?) or
        ' CType(Nothing, Decimal?) so that If yields an empty nullable rather than zero.
        m_strfldSexCode = CStr(If(drReader.IsDBNull(3), Nothing, drReader(3)))

        m_shtfldDentition = If(drReader.IsDBNull(4), CType(Nothing, Short?), CShort(drReader(4)))

        m_decfldMinWeight = If(drReader.IsDBNull(5), CType(Nothing, Decimal?), CDec(drReader(5)))

        m_decfldMaxWeight = If(drReader.IsDBNull(6), CType(Nothing, Decimal?), CDec(drReader(6)))

        m_shtfldSpecieCode = If(drReader.IsDBNull(7), CType(Nothing, Short?), CShort(drReader(7)))

        m_decfldGradeTare = If(drReader.IsDBNull(8), CType(Nothing, Decimal?), CDec(drReader(8)))

        m_strfldGRADEBarcode = CStr(If(drReader.IsDBNull(9), Nothing, drReader(9)))

    End Sub

    ''' <summary>
    ''' Reads columns by looked-up ordinals, so it works with any column order or with a prefixed
    ''' join. A field whose ordinal is -1 keeps its default value.
    ''' </summary>
    Public Sub New(ByVal drReader As SqlDataReader,
         ByVal oOrdinals As Ordinals)
        ' An ordinal of -1 means Ordinals did not find the column in the reader. For example, a
        ' reader with only fldGradeCode and fldGradeTare fills just those two fields.
        If (oOrdinals.FieldfldGradeCode > -1) Then

            m_strfldGradeCode = CStr(drReader(oOrdinals.FieldfldGradeCode))

        End If
        If (oOrdinals.FieldfldGradeDescription > -1) Then

            m_strfldGradeDescription = CStr(drReader(oOrdinals.FieldfldGradeDescription))

        End If
        If (oOrdinals.FieldfldGradeActive > -1) Then

            m_blnfldGradeActive = CBool(drReader(oOrdinals.FieldfldGradeActive))

        End If
        If (oOrdinals.FieldfldSexCode > -1) Then

            m_strfldSexCode = CStr(If(drReader.IsDBNull(oOrdinals.FieldfldSexCode), Nothing, drReader(oOrdinals.FieldfldSexCode)))

        End If
        If (oOrdinals.FieldfldDentition > -1) Then

            m_shtfldDentition = If(drReader.IsDBNull(oOrdinals.FieldfldDentition), CType(Nothing, Short?), CShort(drReader(oOrdinals.FieldfldDentition)))

        End If
        If (oOrdinals.FieldfldMinWeight > -1) Then

            m_decfldMinWeight = If(drReader.IsDBNull(oOrdinals.FieldfldMinWeight), CType(Nothing, Decimal?), CDec(drReader(oOrdinals.FieldfldMinWeight)))

        End If
        If (oOrdinals.FieldfldMaxWeight > -1) Then

            m_decfldMaxWeight = If(drReader.IsDBNull(oOrdinals.FieldfldMaxWeight), CType(Nothing, Decimal?), CDec(drReader(oOrdinals.FieldfldMaxWeight)))

        End If
        If (oOrdinals.FieldfldSpecieCode > -1) Then

            m_shtfldSpecieCode = If(drReader.IsDBNull(oOrdinals.FieldfldSpecieCode), CType(Nothing, Short?), CShort(drReader(oOrdinals.FieldfldSpecieCode)))

        End If
        If (oOrdinals.FieldfldGradeTare > -1) Then

            m_decfldGradeTare = If(drReader.IsDBNull(oOrdinals.FieldfldGradeTare), CType(Nothing, Decimal?), CDec(drReader(oOrdinals.FieldfldGradeTare)))

        End If
        If (oOrdinals.FieldfldGRADEBarcode > -1) Then

            m_strfldGRADEBarcode = CStr(If(drReader.IsDBNull(oOrdinals.FieldfldGRADEBarcode), Nothing, drReader(oOrdinals.FieldfldGRADEBarcode)))

        End If

    End Sub

    ''' <summary>
    ''' Passes Me as the sender. Handlers run synchronously inside the setter, after the new value
    ''' has already been stored.
    ''' </summary>
    Protected Sub RaisePropertyChanged(ByVal strPropertyName As String)

        RaiseEvent PropertyChanged(Me, New ComponentModel.PropertyChangedEventArgs(strPropertyName))

    End Sub

    Protected Sub SetParamsInsert(ByVal scCommand As SqlCommand)
        scCommand.Parameters(0).Value = m_strfldGradeCode
        scCommand.Parameters(1).Value = m_strfldGradeDescription
        scCommand.Parameters(2).Value = m_blnfldGradeActive
        ' CObj lets If fall back from a Nothing string to DBNull.Value. For the nullable fields,
        ' If picks the boxed value or DBNull directly.
        scCommand.Parameters(3).Value = If(CObj(m_strfldSexCode), DBNull.Value)
        scCommand.Parameters(4).Value = If(m_shtfldDentition, DBNull.Value)
        scCommand.Parameters(5).Value = If(m_decfldMinWeight, DBNull.Value)
        scCommand.Parameters(6).Value = If(m_decfldMaxWeight, DBNull.Value)
        scCommand.Parameters(7).Value = If(m_shtfldSpecieCode, DBNull.Value)
        scCommand.Parameters(8).Value = If(m_decfldGradeTare, DBNull.Value)
        scCommand.Parameters(9).Value = If(CObj(m_strfldGRADEBarcode), DBNull.Value)
    End Sub

    Protected Sub SetParamsUpdate(ByVal scCommand As SqlCommand)
        scCommand.Parameters(0).Value = m_strfldGradeCode
        scCommand.Parameters(1).Value = m_strfldGradeDescription
        scCommand.Parameters(2).Value = m_blnfldGradeActive
        scCommand.Parameters(3).Value = If(CObj(m_strfldSexCode), DBNull.Value)
        scCommand.Parameters(4).Value = If(m_shtfldDentition, DBNull.Value)
        scCommand.Parameters(5).Value = If(m_decfldMinWeight, DBNull.Value)
        scCommand.Parameters(6).Value = If(m_decfldMaxWeight, DBNull.Value)
        scCommand.Parameters(7).Value = If(m_shtfldSpecieCode, DBNull.Value)
        scCommand.Parameters(8).Value = If(m_decfldGradeTare, DBNull.Value)
        scCommand.Parameters(9).Value = If(CObj(m_strfldGRADEBarcode), DBNull.Value)
    End Sub

    ''' <summary>
    ''' Only the key is needed, because CreateDelete has a single parameter.
    ''' </summary>
    Protected Sub SetParamsDelete(ByVal scCommand As SqlCommand)
        scCommand.Parameters(0).Value = m_strfldGradeCode
    End Sub


    ''' <summary>
    ''' Fills a row of the DataTable built by CreateBulkMergeTable, by column index in that table's
    ''' order.
    ''' </summary>
    Protected Sub SetRowMerge(ByVal drRow As DataRow)
        drRow(0) = m_strfldGradeCode
        drRow(1) = m_strfldGradeDescription
        drRow(2) = m_blnfldGradeActive
        drRow(3) = If(CObj(m_strfldSexCode), DBNull.Value)
        drRow(4) = If(m_shtfldDentition, DBNull.Value)
        drRow(5) = If(m_decfldMinWeight, DBNull.Value)
        drRow(6) = If(m_decfldMaxWeight, DBNull.Value)
        drRow(7) = If(m_shtfldSpecieCode, DBNull.Value)
        drRow(8) = If(m_decfldGradeTare, DBNull.Value)
        drRow(9) = If(CObj(m_strfldGRADEBarcode), DBNull.Value)
        ' Column 10 is __MODIFIED__. It receives the dirty flag only, not the new flag, because
        ' whether a row is inserted or updated is decided by the key match.
        drRow(10) = m_blnIsDirty
    End Sub

    ''' <summary>
    ''' Fills the single key column of the table built by CreateBulkDeleteTable.
    ''' </summary>
    Protected Sub SetRowDelete(ByVal drRow As DataRow)
        drRow(0) = m_strfldGradeCode
    End Sub

    ''' <summary>
    ''' Runs SELECT COUNT(*) over the whole table with no filter. ExecuteScalar returns an Int32,
    ''' which CInt unboxes.
    ''' </summary>
    Public Shared Function GetCount(ByVal scConnection As SqlConnection,
         Optional ByVal stTransaction As SqlTransaction = Nothing) As Integer
        Using scCommand As SqlCommand = CreateCount(Nothing,
                 Nothing,
                 scConnection,
                 stTransaction)
            Return CInt(LoadFromScalar(scCommand))
        End Using
    End Function

    ''' <summary>
    ''' Selects every row, unfiltered and unsorted, and wraps each one through the positional
    ''' constructor.
    ''' </summary>
    Public Shared Function LoadAll(ByVal scConnection As SqlConnection,
         Optional ByVal stTransaction As SqlTransaction = Nothing) As List(Of DbPcsGrade)
        Using scCommand As SqlCommand = CreateSelect(Nothing,
                 Nothing,
                 Nothing,
                 scConnection,
                 stTransaction)
            Return LoadFromCommandList(scCommand)
        End Using
    End Function

    ''' <summary>
    ''' The VarChar type passed here is turned into NVarChar by CreateParam. Returns Nothing when no
    ''' row has this code.
    ''' </summary>
    Public Shared Function LoadByID(ByVal strfldGradeCode As String,
         ByVal scConnection As SqlConnection,
         Optional ByVal stTransaction As SqlTransaction = Nothing) As DbPcsGrade
        Using scCommand As SqlCommand = CreateSelect(New String() {"[fldGradeCode] = @fldGradeCode"},
                 New SqlParameter() {CreateParam("@fldGradeCode", SqlDbType.VarChar, strfldGradeCode)},
                 Nothing,
                 scConnection,
                 stTransaction)
            Return LoadFromCommand(scCommand)
        End Using
    End Function

    ''' <summary>
    ''' Inserts when the record is new, updates when it is loaded and dirty, and otherwise sends
    ''' nothing to the database.
    ''' </summary>
    Public Sub Save(ByVal scConnection As SqlConnection,
         Optional ByVal stTransaction As SqlTransaction = Nothing)
        If m_blnIsNew Then

            Using scCommand As SqlCommand = CreateInsert(scConnection, stTransaction)

                SetParamsInsert(scCommand)

                scCommand.ExecuteNonQuery()

                ' Clearing both flags after a successful insert means the next Save issues nothing
                ' unless a setter marks the record dirty again. If the command throws, both flags
                ' stay set.
                m_blnIsNew = False

                m_blnIsDirty = False

            End Using

        ElseIf m_blnIsDirty Then

            Using scCommand As SqlCommand = CreateUpdate(scConnection, stTransaction)

                SetParamsUpdate(scCommand)

                scCommand.ExecuteNonQuery()

                m_blnIsNew = False

                m_blnIsDirty = False

            End Using

        End If
    End Sub

    ''' <summary>
    ''' Runs only for records that are not new. The flags are left unchanged afterwards, so the
    ''' instance still looks like a stored row.
    ''' </summary>
    Public Sub Delete(ByVal scConnection As SqlConnection,
         Optional ByVal stTransaction As SqlTransaction = Nothing)
        If Not (m_blnIsNew) Then

            Using scCommand As SqlCommand = CreateDelete(scConnection, stTransaction)

                SetParamsDelete(scCommand)

                scCommand.ExecuteNonQuery()

            End Using

        End If
    End Sub

    ''' <summary>
    ''' Per-action counts read back from a MERGE, where Total is the sum of the other three.
    ''' </summary>
    Public Structure Changes

        Dim Total As Integer

        Dim Inserted As Integer

        Dim Updated As Integer

        Dim Deleted As Integer

        ''' <summary>
        ''' For example, New Changes(2, 3, 1) gives Total 6.
        ''' </summary>
        Public Sub New(ByVal intInserted As Integer, ByVal intUpdated As Integer, ByVal intDeleted As Integer)
            Total = intInserted + intUpdated + intDeleted
            Inserted = intInserted
            Updated = intUpdated
            Deleted = intDeleted
        End Sub

    End Structure

    ''' <summary>
    ''' Sends only records that are new or dirty, so unchanged loaded records are never copied to
    ''' #Source. Rows in the table that are absent from the list are never deleted.
    ''' </summary>
    Public Shared Function Save(ByVal lstRecords As List(Of DbPcsGrade),
         ByVal scConnection As SqlConnection,
         Optional ByVal stTransaction As SqlTransaction = Nothing) As Changes

        Dim lstModified As New LinkedList(Of DbPcsGrade)
        For Each oRecord As DbPcsGrade In lstRecords
            ' A record that is new but was never changed through a setter has a dirty flag of
            ' False. If its code already exists in the table, the MERGE matches it and does not
            ' update it.
            If oRecord.m_blnIsNew OrElse oRecord.m_blnIsDirty Then
                lstModified.AddLast(oRecord)
            End If
        Next

        'Partitioned merge should be disabled because the generated alphabetic query 
        'parameter names are too long and the merge will fail due to the SQL parameter limit
        Return BulkMerge(lstModified.ToArray, True, True, False, scConnection, stTransaction)
    End Function

    ''' <summary>
    ''' Passes every record with delete enabled, so afterwards the table holds only the listed
    ''' codes. For example, a table with A, B and C, synced with dirty A and new D, updates A,
    ''' inserts D and deletes B and C, giving Changes(1, 1, 2) with Total 4.
    ''' </summary>
    Public Shared Function Sync(ByVal lstRecords As List(Of DbPcsGrade),
         ByVal scConnection As SqlConnection,
         Optional ByVal stTransaction As SqlTransaction = Nothing) As Changes
        Return BulkMerge(lstRecords.ToArray, True, True, True, scConnection, stTransaction)
    End Function

    ''' <summary>
    ''' Deletes every table row whose code matches a code in the list, whatever the records' flags.
    ''' Returns the server's count of deleted rows.
    ''' </summary>
    Public Shared Function Delete(ByVal lstRecords As List(Of DbPcsGrade),
         ByVal scConnection As SqlConnection,
         Optional ByVal stTransaction As SqlTransaction = Nothing) As Integer
        Return BulkDelete(lstRecords.ToArray, scConnection, stTransaction)
    End Function

    ''' <summary>
    ''' Steps in order: create #Source, bulk copy the records, run the MERGE and count its output
    ''' rows, drop #Source, then clear the flags. Any exception is held until the drop decision is
    ''' made and is then thrown again.
    ''' </summary>
    Protected Shared Function BulkMerge(ByVal atRecords() As DbPcsGrade,
         ByVal blnInsert As Boolean,
         ByVal blnUpdate As Boolean,
         ByVal blnDelete As Boolean,
         ByVal scConnection As SqlConnection,
         ByVal stTransaction As SqlTransaction) As Changes
        Dim oChanges As Changes
        Dim oException As Exception = Nothing
        'The temp table must be created outside of TRY-FINALLY to avoid it being dropped
        'if it already exists.
        CreateMergeSourceTempTable(scConnection, stTransaction)
        ' Every step from the upload onward sits inside the Try, so #Source is handled by the
        ' Finally rule for any failure after it was created.
        Try

            ' The rows must be in #Source before the MERGE is built and run, because the MERGE
            ' reads its source from that table.
            UploadMergeRecordsToTemp(atRecords, scConnection, stTransaction)

            ' Partition fields are Nothing, so the MERGE matches on the key alone.
            Using scMerge As SqlCommand = CreateBulkMerge(blnInsert,
                     blnUpdate,
                     blnDelete,
                     Nothing,
                     scConnection,
                     stTransaction)

                oChanges = ProcessMerge(atRecords, scMerge, scConnection, stTransaction)

            End Using

        Catch ex As Exception
            ' The exception is stored rather than left to propagate, so the Finally can test
            ' whether a failure happened.
            oException = ex
        Finally
            'If no transaction was specified, then drop the temp table in any outcome.
            'When a transaction is specified, only drop the table if no error occurred since
            'a rollback could undo the table creation.
            If oException Is Nothing OrElse stTransaction Is Nothing Then
                DropSourceTempTable(scConnection, stTransaction)
            End If
        End Try

        ' On failure the flags on the records are left as they were, so a retry sends the same
        ' records again.
        If Not (oException Is Nothing) Then
            Throw oException
        End If

        ' Runs only after success. Every record passed in, including the unchanged ones passed by
        ' Sync, is marked as stored and clean.
        For Each oRecord As DbPcsGrade In atRecords
            oRecord.m_blnIsNew = False
            oRecord.m_blnIsDirty = False
        Next

        Return oChanges
    End Function

    ''' <summary>
    ''' Works like BulkMerge but with a one-column #Source holding only the keys, and with a joined
    ''' DELETE in place of a MERGE.
    ''' </summary>
    Protected Shared Function BulkDelete(ByVal atRecords() As DbPcsGrade,
         ByVal scConnection As SqlConnection,
         ByVal stTransaction As SqlTransaction) As Integer
        Dim intRecordsAffected As Integer
        Dim oException As Exception = Nothing
        'The temp table must be created outside of TRY-FINALLY to avoid it being dropped
        'if it already exists.
        CreateDeleteSourceTempTable(scConnection, stTransaction)
        Try

            ' Each record contributes one row holding its code. Duplicate codes give duplicate
            ' rows in #Source, but each matching Grade row is deleted only once.
            Using dtDelete As DataTable = CreateBulkDeleteTable()

                Dim drRow As DataRow
                For Each oRecord As DbPcsGrade In atRecords
                    drRow = dtDelete.NewRow
                    oRecord.SetRowDelete(drRow)
                    dtDelete.Rows.Add(drRow)
                Next

                ' Passing the transaction makes the bulk copy run inside it. This matters because
                ' the temp table was created on the same connection and transaction.
                Using scBulkCopy As New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)

                    ' #Source is a local temp table, so the bulk copy only finds it on the
                    ' connection that created it.
                    scBulkCopy.DestinationTableName = "#Source"


                    ' Maps by name rather than by position, so #Source columns that the DataTable
                    ' lacks are skipped.
                    For Each oColumn As DataColumn In dtDelete.Columns
                        scBulkCopy.ColumnMappings.Add(
                        New SqlBulkCopyColumnMapping(oColumn.ColumnName,
                        oColumn.ColumnName))
                    Next

                    scBulkCopy.WriteToServer(dtDelete)

                End Using

            End Using

            Using scMerge As SqlCommand = CreateBulkDelete(scConnection, stTransaction)

                ' ExecuteNonQuery returns the number of Grade rows the DELETE removed.
                intRecordsAffected = scMerge.ExecuteNonQuery

            End Using

        Catch ex As Exception
            oException = ex
        Finally
            'If no transaction was specified, then drop the temp table in any outcome.
            'When a transaction is specified, only drop the table if no error occurred since
            'a rollback could undo the table creation.
            If oException Is Nothing OrElse stTransaction Is Nothing Then
                DropSourceTempTable(scConnection, stTransaction)
            End If
        End Try

        If Not (oException Is Nothing) Then
            Throw oException
        End If

        Return intRecordsAffected
    End Function

    ''' <summary>
    ''' Reads one row per action from the SELECT at the end of the MERGE. The first column holds the
    ''' $action text, and that text is lowercased before it is counted.
    ''' </summary>
    Protected Shared Function ProcessMerge(ByVal atRecords() As DbPcsGrade,
         ByVal scMerge As SqlCommand,
         ByVal scConnection As SqlConnection,
         ByVal stTransaction As SqlTransaction) As Changes
        Dim intInserted As Integer
        Dim intUpdated As Integer
        Dim intDeleted As Integer

        Using drMerge As SqlDataReader = scMerge.ExecuteReader
            Try

                ' For example, output rows INSERT, UPDATE and UPDATE produce Changes(1, 2, 0).
                While drMerge.Read
                    ' Values other than the three actions fall through the Select Case without
                    ' being counted.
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

    ''' <summary>
    ''' Builds the whole DataTable in memory and then sends it to #Source in a single bulk copy.
    ''' </summary>
    Protected Shared Sub UploadMergeRecordsToTemp(ByVal atRecords() As DbPcsGrade,
         ByVal scConnection As SqlConnection,
         ByVal stTransaction As SqlTransaction)
        Using dtMerge As DataTable = CreateBulkMergeTable()

            Dim drRow As DataRow
            For Each oRecord As DbPcsGrade In atRecords
                drRow = dtMerge.NewRow
                oRecord.SetRowMerge(drRow)
                dtMerge.Rows.Add(drRow)
            Next

            ' The __RecordIndex__ column is not in the DataTable, so the server fills it from its
            ' IDENTITY, starting at 0 in the order the rows arrive.
            Using scBulkCopy As New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)

                scBulkCopy.DestinationTableName = "#Source"

                For Each oColumn As DataColumn In dtMerge.Columns
                    scBulkCopy.ColumnMappings.Add(
                    New SqlBulkCopyColumnMapping(oColumn.ColumnName,
                    oColumn.ColumnName))
                Next

                ' After this call, #Source holds one row per record with the dirty flag in
                ' __MODIFIED__. The MERGE is the next step to run.
                scBulkCopy.WriteToServer(dtMerge)

            End Using

        End Using
    End Sub

    ''' <summary>
    ''' Creating the table fails if #Source already exists in this session, which is why callers run
    ''' this outside their Try blocks.
    ''' </summary>
    Protected Shared Sub CreateMergeSourceTempTable(ByVal scConnection As SqlConnection,
         ByVal stTransaction As SqlTransaction)
        ' String columns are NVARCHAR(MAX), so the temp table never truncates values. Any length
        ' limits apply only when the MERGE writes into Grade. __RecordIndex__ is what lets the
        ' MERGE OUTPUT identify which source row caused each action.
        Dim strSql As String = "CREATE TABLE [#Source] " &
                                    "([fldGradeCode] NVARCHAR(MAX), " &
                                    "[fldGradeDescription] NVARCHAR(MAX), " &
                                    "[fldGradeActive] BIT, " &
                                    "[fldSexCode] NVARCHAR(MAX), " &
                                    "[fldDentition] SMALLINT, " &
                                    "[fldMinWeight] SMALLMONEY, " &
                                    "[fldMaxWeight] SMALLMONEY, " &
                                    "[fldSpecieCode] SMALLINT, " &
                                    "[fldGradeTare] MONEY, " &
                                    "[fldGRADEBarcode] NVARCHAR(MAX), " &
                                    "[__RecordIndex__] BIGINT IDENTITY(0, 1), " &
                                    "[" & BULK_MERGE_MODIFIED_FLAG_FIELD & "] BIT NOT NULL)"
        Using scCommand As New SqlCommand(strSql, scConnection, stTransaction)
            scCommand.CommandTimeout = SQLTIMEOUT
            scCommand.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Holds only the key, because the bulk delete joins on fldGradeCode alone.
    ''' </summary>
    Protected Shared Sub CreateDeleteSourceTempTable(ByVal scConnection As SqlConnection,
         ByVal stTransaction As SqlTransaction)
        Dim strSql As String = "CREATE TABLE [#Source] " &
                                    "([fldGradeCode] NVARCHAR(MAX))"
        Using scCommand As New SqlCommand(strSql, scConnection, stTransaction)
            scCommand.CommandTimeout = SQLTIMEOUT
            scCommand.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Used by both bulk paths, since the merge table and the delete table share the name #Source.
    ''' </summary>
    Protected Shared Sub DropSourceTempTable(ByVal scConnection As SqlConnection,
         ByVal stTransaction As SqlTransaction)
        Dim strSql As String = "DROP TABLE [#Source]"
        Using scCommand As New SqlCommand(strSql, scConnection, stTransaction)
            scCommand.CommandTimeout = SQLTIMEOUT
            scCommand.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Column order here must match the indexes used in SetRowMerge, and column names must match
    ''' #Source for the bulk copy mapping.
    ''' </summary>
    Protected Shared Function CreateBulkMergeTable() As DataTable
        Dim dtTable As New DataTable("Grade")
        dtTable.Columns.Add("fldGradeCode", GetType(String))
        dtTable.Columns.Add("fldGradeDescription", GetType(String))
        dtTable.Columns.Add("fldGradeActive", GetType(Boolean))
        dtTable.Columns.Add("fldSexCode", GetType(String))
        dtTable.Columns.Add("fldDentition", GetType(Short))
        dtTable.Columns.Add("fldMinWeight", GetType(Decimal))
        dtTable.Columns.Add("fldMaxWeight", GetType(Decimal))
        dtTable.Columns.Add("fldSpecieCode", GetType(Short))
        dtTable.Columns.Add("fldGradeTare", GetType(Decimal))
        dtTable.Columns.Add("fldGRADEBarcode", GetType(String))
        ' No __RecordIndex__ column is defined here, so the IDENTITY column of #Source is filled
        ' by the server.
        dtTable.Columns.Add(BULK_MERGE_MODIFIED_FLAG_FIELD, GetType(Boolean))
        Return dtTable
    End Function

    Protected Shared Function CreateBulkDeleteTable() As DataTable
        Dim dtTable As New DataTable("Grade")
        dtTable.Columns.Add("fldGradeCode", GetType(String))
        Return dtTable
    End Function

    ''' <summary>
    ''' Returns the first column of the first row, or Nothing when the query returns no rows.
    ''' </summary>
    Protected Shared Function LoadFromScalar(ByVal scCommand As SqlCommand) As Object
        Return scCommand.ExecuteScalar
    End Function

    ''' <summary>
    ''' Reads at most one row and ignores any rows after it. Returns Nothing when the result is
    ''' empty.
    ''' </summary>
    Protected Shared Function LoadFromCommand(ByVal scCommand As SqlCommand) As DbPcsGrade
        Dim oRecord As DbPcsGrade = Nothing
        Using drReader As SqlDataReader = scCommand.ExecuteReader
            Try

                If drReader.Read Then
                    oRecord = New DbPcsGrade(drReader)
                End If

            Finally
                drReader.Close()
            End Try
        End Using

        Return oRecord
    End Function

    ''' <summary>
    ''' Returns an empty list, never Nothing, when there are no rows.
    ''' </summary>
    Protected Shared Function LoadFromCommandList(ByVal scCommand As SqlCommand) As List(Of DbPcsGrade)
        Dim lstRecords As New List(Of DbPcsGrade)
        Using drReader As SqlDataReader = scCommand.ExecuteReader
            Try

                While drReader.Read
                    lstRecords.Add(New DbPcsGrade(drReader))
                End While

            Finally
                drReader.Close()
            End Try
        End Using

        Return lstRecords
    End Function

    ''' <summary>
    ''' Looks up the reader's column positions by name once, so that a row can be read by name when
    ''' the column order is not the one CreateSelect writes.
    ''' </summary>
    Public NotInheritable Class Ordinals

        Public FieldfldGradeCode As Integer

        Public FieldfldGradeDescription As Integer

        Public FieldfldGradeActive As Integer

        Public FieldfldSexCode As Integer

        Public FieldfldDentition As Integer

        Public FieldfldMinWeight As Integer

        Public FieldfldMaxWeight As Integer

        Public FieldfldSpecieCode As Integer

        Public FieldfldGradeTare As Integer

        Public FieldfldGRADEBarcode As Integer

        ''' <summary>
        ''' Names are lowercased before matching, but strFieldPrefix is not, so a prefix only
        ''' matches when it is given in lower case. For example, the prefix "g_" looks for
        ''' "g_fldgradecode".
        ''' </summary>
        Public Sub New(ByVal drReader As SqlDataReader,
             Optional ByVal strFieldPrefix As String = Nothing)
            Dim strFieldNames As List(Of String) = New List(Of String)
            ' Collects the names in ordinal order, so a name's list index equals its reader
            ' ordinal.
            For intField As Integer = 0 To drReader.FieldCount - 1
                strFieldNames.Add(drReader.GetName(intField).ToLower)
            Next

            ' IndexOf returns -1 when the column is absent and the first position when a name
            ' appears twice.
            Me.FieldfldGradeCode = strFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldgradecode"))

            Me.FieldfldGradeDescription = strFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldgradedescription"))

            Me.FieldfldGradeActive = strFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldgradeactive"))

            Me.FieldfldSexCode = strFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldsexcode"))

            Me.FieldfldDentition = strFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "flddentition"))

            Me.FieldfldMinWeight = strFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldminweight"))

            Me.FieldfldMaxWeight = strFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldmaxweight"))

            Me.FieldfldSpecieCode = strFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldspeciecode"))

            Me.FieldfldGradeTare = strFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldgradetare"))

            Me.FieldfldGRADEBarcode = strFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldgradebarcode"))

        End Sub

    End Class

    ''' <summary>
    ''' Asynchronous counterpart of LoadFromCommand with the same result on an empty reader. The
    ''' reader is still closed in the Finally.
    ''' </summary>
    Protected Shared Async Function LoadFromCommandAsync(ByVal scCommand As SqlCommand) As Task(Of DbPcsGrade)
        Dim oRecord As DbPcsGrade = Nothing
        Using drReader As SqlDataReader = Await scCommand.ExecuteReaderAsync
            Try

                If Await drReader.ReadAsync Then
                    oRecord = New DbPcsGrade(drReader)
                End If

            Finally
                drReader.Close()
            End Try
        End Using

        Return oRecord
    End Function

    ''' <summary>
    ''' Asynchronous counterpart of LoadFromCommandList. It also returns an empty list when there
    ''' are no rows.
    ''' </summary>
    Protected Shared Async Function LoadFromCommandListAsync(ByVal scCommand As SqlCommand) As Task(Of List(Of DbPcsGrade))
        Dim lstRecords As New List(Of DbPcsGrade)
        Using drReader As SqlDataReader = Await scCommand.ExecuteReaderAsync
            Try

                While Await drReader.ReadAsync
                    lstRecords.Add(New DbPcsGrade(drReader))
                End While

            Finally
                drReader.Close()
            End Try
        End Using

        Return lstRecords
    End Function

    ''' <summary>
    ''' Same COUNT(*) over the whole table as GetCount, awaited.
    ''' </summary>
    Public Shared Async Function GetCountAsync(ByVal scConnection As SqlConnection,
         Optional ByVal stTransaction As SqlTransaction = Nothing) As Task(Of Integer)
        Using scCommand As SqlCommand = CreateCount(Nothing,
                 Nothing,
                 scConnection,
                 stTransaction)
            Return CInt(Await LoadFromScalarAsync(scCommand))
        End Using
    End Function

    ''' <summary>
    ''' Same unfiltered select as LoadAll, awaited.
    ''' </summary>
    Public Shared Async Function LoadAllAsync(ByVal scConnection As SqlConnection,
         Optional ByVal stTransaction As SqlTransaction = Nothing) As Task(Of List(Of DbPcsGrade))
        Using scCommand As SqlCommand = CreateSelect(Nothing,
                 Nothing,
                 Nothing,
                 scConnection,
                 stTransaction)
            Return Await LoadFromCommandListAsync(scCommand)
        End Using
    End Function

    ''' <summary>
    ''' Same key lookup as LoadByID, returning Nothing when no row has the code.
    ''' </summary>
    Public Shared Async Function LoadByIDAsync(ByVal strfldGradeCode As String,
         ByVal scConnection As SqlConnection,
         Optional ByVal stTransaction As SqlTransaction = Nothing) As Task(Of DbPcsGrade)
        Using scCommand As SqlCommand = CreateSelect(New String() {"[fldGradeCode] = @fldGradeCode"},
                 New SqlParameter() {CreateParam("@fldGradeCode", SqlDbType.VarChar, strfldGradeCode)},
                 Nothing,
                 scConnection,
                 stTransaction)
            Return Await LoadFromCommandAsync(scCommand)
        End Using
    End Function

    ''' <summary>
    ''' Same insert, update or no-op choice as Save, with the flags cleared only after the awaited
    ''' command completes.
    ''' </summary>
    Public Async Function SaveAsync(ByVal scConnection As SqlConnection,
         Optional ByVal stTransaction As SqlTransaction = Nothing) As Task
        If Me.m_blnIsNew Then
            Using scCommand As SqlCommand = CreateInsert(scConnection, stTransaction)
                SetParamsInsert(scCommand)

                Await scCommand.ExecuteNonQueryAsync

                Me.m_blnIsNew = False

                Me.m_blnIsDirty = False
            End Using
        ElseIf Me.m_blnIsDirty Then
            Using scCommand As SqlCommand = CreateUpdate(scConnection, stTransaction)
                SetParamsUpdate(scCommand)

                Await scCommand.ExecuteNonQueryAsync

                Me.m_blnIsNew = False

                Me.m_blnIsDirty = False
            End Using
        End If
    End Function

    ''' <summary>
    ''' Same rule as Delete: records that are new send nothing.
    ''' </summary>
    Public Async Function DeleteAsync(ByVal scConnection As SqlConnection,
         Optional ByVal stTransaction As SqlTransaction = Nothing) As Task
        If Not (Me.m_blnIsNew) Then
            Using scCommand As SqlCommand = CreateDelete(scConnection, stTransaction)
                SetParamsDelete(scCommand)

                Await scCommand.ExecuteNonQueryAsync
            End Using
        End If
    End Function

    ''' <summary>
    ''' Same filter as Save for a list. Only new or dirty records are passed, and deletion is turned
    ''' off.
    ''' </summary>
    Public Shared Async Function SaveAsync(ByVal lstRecords As List(Of DbPcsGrade),
         ByVal scConnection As SqlConnection,
         Optional ByVal stTransaction As SqlTransaction = Nothing) As Task(Of Changes)
        Dim lstModified As New LinkedList(Of DbPcsGrade)
        For Each oRecord As DbPcsGrade In lstRecords
            If oRecord.m_blnIsNew OrElse oRecord.m_blnIsDirty Then
                lstModified.AddLast(oRecord)
            End If
        Next

        Return Await BulkMergeAsync(lstModified.ToArray, True, True, False, scConnection, stTransaction)
    End Function

    ''' <summary>
    ''' Same as Sync: every listed record is sent, and table rows that are absent from the list are
    ''' deleted.
    ''' </summary>
    Public Shared Async Function SyncAsync(ByVal lstRecords As List(Of DbPcsGrade),
         ByVal scConnection As SqlConnection,
         Optional ByVal stTransaction As SqlTransaction = Nothing) As Task(Of Changes)
        Return Await BulkMergeAsync(lstRecords.ToArray, True, True, True, scConnection, stTransaction)
    End Function

    ''' <summary>
    ''' Same key-based bulk delete as Delete for a list, awaited.
    ''' </summary>
    Public Shared Async Function DeleteAsync(ByVal lstRecords As List(Of DbPcsGrade),
         ByVal scConnection As SqlConnection,
         Optional ByVal stTransaction As SqlTransaction = Nothing) As Task(Of Integer)
        Return Await BulkDeleteAsync(lstRecords.ToArray, scConnection, stTransaction)
    End Function

    ''' <summary>
    ''' Same create, upload, merge, drop and clear order as BulkMerge, with the database calls
    ''' awaited.
    ''' </summary>
    Protected Shared Async Function BulkMergeAsync(ByVal atRecords() As DbPcsGrade,
         ByVal blnInsert As Boolean,
         ByVal blnUpdate As Boolean,
         ByVal blnDelete As Boolean,
         ByVal scConnection As SqlConnection,
         ByVal stTransaction As SqlTransaction) As Task(Of Changes)
        Dim oChanges As Changes
        Dim oException As Exception = Nothing
        'The temp table must be created outside of TRY-FINALLY to avoid it being dropped
        'if it already exists.
        Await CreateMergeSourceTempTableAsync(scConnection, stTransaction)
        ' As in BulkMerge, any failure after the table was created is stored and thrown again once
        ' the drop decision is made.
        Try

            Await UploadMergeRecordsToTempAsync(atRecords, scConnection, stTransaction)

            Using scMerge As SqlCommand = CreateBulkMerge(blnInsert,
                     blnUpdate,
                     blnDelete,
                     Nothing,
                     scConnection,
                     stTransaction)

                oChanges = Await ProcessMergeAsync(atRecords, scMerge, scConnection, stTransaction)

            End Using

        Catch ex As Exception
            oException = ex
        Finally
            'If no transaction was specified, then drop the temp table in any outcome.
            'When a transaction is specified, only drop the table if no error occurred since
            'a rollback could undo the table creation.
            If oException Is Nothing OrElse stTransaction Is Nothing Then
                DropSourceTempTable(scConnection, stTransaction)
            End If
        End Try

        If Not (oException Is Nothing) Then
            Throw oException
        End If

        ' Reached only on success, and clears the flags on every record passed in.
        For Each oRecord As DbPcsGrade In atRecords
            oRecord.m_blnIsNew = False
            oRecord.m_blnIsDirty = False
        Next

        Return oChanges
    End Function

    ''' <summary>
    ''' Same steps as BulkDelete, with the table creation, the bulk copy and the DELETE awaited.
    ''' </summary>
    Protected Shared Async Function BulkDeleteAsync(ByVal atRecords() As DbPcsGrade,
         ByVal scConnection As SqlConnection,
         ByVal stTransaction As SqlTransaction) As Task(Of Integer)
        Dim intRecordsAffected As Integer
        Dim oException As Exception = Nothing
        'The temp table must be created outside of TRY-FINALLY to avoid it being dropped
        'if it already exists.
        Await CreateDeleteSourceTempTableAsync(scConnection, stTransaction)
        Try

            Using dtDelete As DataTable = CreateBulkDeleteTable()

                Dim drRow As DataRow
                For Each oRecord As DbPcsGrade In atRecords
                    drRow = dtDelete.NewRow
                    oRecord.SetRowDelete(drRow)
                    dtDelete.Rows.Add(drRow)
                Next

                Using scBulkCopy As New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)

                    scBulkCopy.DestinationTableName = "#Source"


                    For Each oColumn As DataColumn In dtDelete.Columns
                        scBulkCopy.ColumnMappings.Add(
                        New SqlBulkCopyColumnMapping(oColumn.ColumnName,
                        oColumn.ColumnName))
                    Next

                    Await scBulkCopy.WriteToServerAsync(dtDelete)

                End Using

            End Using

            Using scMerge As SqlCommand = CreateBulkDelete(scConnection, stTransaction)
                intRecordsAffected = Await scMerge.ExecuteNonQueryAsync
            End Using

        Catch ex As Exception
            oException = ex
        Finally
            'If no transaction was specified, then drop the temp table in any outcome.
            'When a transaction is specified, only drop the table if no error occurred since
            'a rollback could undo the table creation.
            If oException Is Nothing OrElse stTransaction Is Nothing Then
                DropSourceTempTable(scConnection, stTransaction)
            End If
        End Try

        If Not (oException Is Nothing) Then
            Throw oException
        End If

        Return intRecordsAffected
    End Function

    ''' <summary>
    ''' Same tally as ProcessMerge, reading the output rows asynchronously.
    ''' </summary>
    Protected Shared Async Function ProcessMergeAsync(ByVal atRecords() As DbPcsGrade,
         ByVal scMerge As SqlCommand,
         ByVal scConnection As SqlConnection,
         ByVal stTransaction As SqlTransaction) As Task(Of Changes)
        Dim intInserted As Integer

        Dim intUpdated As Integer

        Dim intDeleted As Integer

        Using drMerge As SqlDataReader = Await scMerge.ExecuteReaderAsync
            Try

                While Await drMerge.ReadAsync
                    ' The first column is the action name written by OUTPUT $action.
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

    ''' <summary>
    ''' Same upload as UploadMergeRecordsToTemp. The DataTable is fully built before the awaited
    ''' bulk copy starts.
    ''' </summary>
    Protected Shared Async Function UploadMergeRecordsToTempAsync(ByVal atRecords() As DbPcsGrade,
         ByVal scConnection As SqlConnection,
         ByVal stTransaction As SqlTransaction) As Task
        Using dtMerge As DataTable = CreateBulkMergeTable()

            Dim drRow As DataRow
            For Each oRecord As DbPcsGrade In atRecords
                drRow = dtMerge.NewRow
                oRecord.SetRowMerge(drRow)
                dtMerge.Rows.Add(drRow)
            Next

            Using scBulkCopy As New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)

                scBulkCopy.DestinationTableName = "#Source"

                For Each oColumn As DataColumn In dtMerge.Columns
                    scBulkCopy.ColumnMappings.Add(
                    New SqlBulkCopyColumnMapping(oColumn.ColumnName,
                    oColumn.ColumnName))
                Next

                Await scBulkCopy.WriteToServerAsync(dtMerge)

            End Using

        End Using
    End Function

    ''' <summary>
    ''' Must create the same columns as CreateMergeSourceTempTable, because the same DataTable
    ''' layout and MERGE text are used with either version.
    ''' </summary>
    Protected Shared Async Function CreateMergeSourceTempTableAsync(ByVal scConnection As SqlConnection,
         ByVal stTransaction As SqlTransaction) As Task
        Dim strSql As String = "CREATE TABLE [#Source] " &
                                    "([fldGradeCode] NVARCHAR(MAX), " &
                                    "[fldGradeDescription] NVARCHAR(MAX), " &
                                    "[fldGradeActive] BIT, " &
                                    "[fldSexCode] NVARCHAR(MAX), " &
                                    "[fldDentition] SMALLINT, " &
                                    "[fldMinWeight] SMALLMONEY, " &
                                    "[fldMaxWeight] SMALLMONEY, " &
                                    "[fldSpecieCode] SMALLINT, " &
                                    "[fldGradeTare] MONEY, " &
                                    "[fldGRADEBarcode] NVARCHAR(MAX), " &
                                    "[__RecordIndex__] BIGINT IDENTITY(0, 1), " &
                                    "[" & BULK_MERGE_MODIFIED_FLAG_FIELD & "] BIT NOT NULL)"
        Using scCommand As New SqlCommand(strSql, scConnection, stTransaction)
            scCommand.CommandTimeout = SQLTIMEOUT
            Await scCommand.ExecuteNonQueryAsync
        End Using
    End Function

    ''' <summary>
    ''' Must match CreateDeleteSourceTempTable, with the single key column.
    ''' </summary>
    Protected Shared Async Function CreateDeleteSourceTempTableAsync(ByVal scConnection As SqlConnection,
         ByVal stTransaction As SqlTransaction) As Task
        Dim strSql As String = "CREATE TABLE [#Source] " &
                                    "([fldGradeCode] NVARCHAR(MAX))"
        Using scCommand As New SqlCommand(strSql, scConnection, stTransaction)
            scCommand.CommandTimeout = SQLTIMEOUT
            Await scCommand.ExecuteNonQueryAsync
        End Using
    End Function

    ''' <summary>
    ''' Drops the session's #Source table, awaited.
    ''' </summary>
    Protected Shared Async Function DropSourceTempTableAsync(ByVal scConnection As SqlConnection,
         ByVal stTransaction As SqlTransaction) As Task
        Dim strSql As String = "DROP TABLE [#Source]"
        Using scCommand As New SqlCommand(strSql, scConnection, stTransaction)
            scCommand.CommandTimeout = SQLTIMEOUT
            Await scCommand.ExecuteNonQueryAsync
        End Using
    End Function

    ''' <summary>
    ''' The awaited result is boxed, and callers convert it with CInt.
    ''' </summary>
    Protected Shared Async Function LoadFromScalarAsync(ByVal scCommand As SqlCommand) As Task(Of Object)
        Return Await scCommand.ExecuteScalarAsync
    End Function

    ''' <summary>
    ''' Switches the non-Unicode string types to their Unicode forms, so string values are always
    ''' sent as N types. For example, SqlDbType.VarChar becomes NVarChar. Other types pass through
    ''' unchanged.
    ''' </summary>
    Protected Shared Function CreateParam(ByVal strName As String,
         ByVal sdtType As SqlDbType,
         ByVal objValue As Object) As SqlParameter
        Select Case sdtType

            Case SqlDbType.Char
                sdtType = SqlDbType.NChar

            Case SqlDbType.VarChar
                sdtType = SqlDbType.NVarChar

            Case SqlDbType.Text
                sdtType = SqlDbType.NText

        End Select

        Return New SqlParameter(strName, sdtType) With {.Value = objValue}
    End Function

    ''' <summary>
    ''' astrWhere and aspParams are optional, and Nothing or an empty array adds neither a WHERE
    ''' clause nor any parameters.
    ''' </summary>
    Protected Shared Function CreateCount(ByVal astrWhere() As String,
         ByVal aspParams() As SqlParameter,
         ByVal scConnection As SqlConnection,
         ByVal stTransaction As SqlTransaction) As SqlCommand
        Dim strSql As String = "SELECT COUNT(*)" &
                                    vbCrLf & "FROM [Grade]"

        ' Each fragment is inserted verbatim and wrapped in parentheses. For example, {"a = 1", "b
        ' = 2"} becomes WHERE (a = 1) AND (b = 2) across two lines, so values should be supplied
        ' through aspParams.
        If Not (astrWhere Is Nothing) AndAlso astrWhere.Length > 0 Then
            strSql += vbCrLf & "WHERE (" & String.Join(")" & vbCrLf & "AND (", astrWhere) & ")"
        End If

        ' The two paths differ only in whether the parameters are attached.
        If Not (aspParams Is Nothing) AndAlso aspParams.Length > 0 Then
            Dim scCommand As New SqlCommand(strSql, scConnection, stTransaction) With {.CommandTimeout = SQLTIMEOUT}

            scCommand.Parameters.AddRange(aspParams)
            Return scCommand
        End If

        Return New SqlCommand(strSql, scConnection, stTransaction) With {.CommandTimeout = SQLTIMEOUT}
    End Function

    ''' <summary>
    ''' Passes -1 as the limit, which means no TOP clause.
    ''' </summary>
    Protected Shared Function CreateSelect(ByVal astrWhere() As String,
         ByVal aspParams() As SqlParameter,
         ByVal astrSort() As String,
         ByVal scConnection As SqlConnection,
         ByVal stTransaction As SqlTransaction) As SqlCommand
        Return CreateSelect(astrWhere, aspParams, astrSort, -1, scConnection, stTransaction)
    End Function

    ''' <summary>
    ''' The column list is fixed and in the order that the positional constructor reads. The where,
    ''' sort and parameter arrays are optional.
    ''' </summary>
    Protected Shared Function CreateSelect(ByVal astrWhere() As String,
         ByVal aspParams() As SqlParameter,
         ByVal astrSort() As String,
         ByVal intLimit As Integer,
         ByVal scConnection As SqlConnection,
         ByVal stTransaction As SqlTransaction) As SqlCommand
        Dim strSql As String
        ' Any negative limit leaves TOP out. A limit of 0 gives TOP (0), which returns no rows,
        ' and a limit of 5 gives SELECT TOP (5).
        If (intLimit < 0) Then
            strSql = "SELECT "
        Else
            strSql = "SELECT TOP (" & intLimit & ") "
        End If

        strSql += "[fldGradeCode], [fldGradeDescription], [fldGradeActive], [fldSexCode], [fldDentition], [fldMinWeight], [fldMaxWeight], [fldSpecieCode], [fldGradeTare], [fldGRADEBarcode]" &
                  vbCrLf & "FROM [Grade]"

        ' Conditions are joined with AND in the same way as in CreateCount.
        If Not (astrWhere Is Nothing) AndAlso astrWhere.Length > 0 Then
            strSql += vbCrLf & "WHERE (" & String.Join(")" & vbCrLf & "AND (", astrWhere) & ")"
        End If

        ' Sort expressions are joined with commas and inserted verbatim. For example,
        ' {"[fldGradeCode] DESC"} gives ORDER BY [fldGradeCode] DESC.
        If Not (astrSort Is Nothing) AndAlso astrSort.Length > 0 Then
            strSql += vbCrLf & "ORDER BY " & String.Join(", ", astrSort)
        End If

        If Not (aspParams Is Nothing) AndAlso aspParams.Length > 0 Then
            Dim scCommand As New SqlCommand(strSql, scConnection, stTransaction) With {.CommandTimeout = SQLTIMEOUT}

            scCommand.Parameters.AddRange(aspParams)
            Return scCommand
        End If

        Return New SqlCommand(strSql, scConnection, stTransaction) With {.CommandTimeout = SQLTIMEOUT}
    End Function

    ''' <summary>
    ''' Parameters are created without values and filled later by SetParamsInsert using their
    ''' indexes, so this order must match that method.
    ''' </summary>
    Protected Shared Function CreateInsert(ByVal scConnection As SqlConnection,
         ByVal stTransaction As SqlTransaction) As SqlCommand
        Dim strSql As String = "INSERT INTO [Grade] ([fldGradeCode], [fldGradeDescription], [fldGradeActive], [fldSexCode], [fldDentition], [fldMinWeight], [fldMaxWeight], [fldSpecieCode], [fldGradeTare], [fldGRADEBarcode])" &
                                    vbCrLf & "VALUES (@fldGradeCode, @fldGradeDescription, @fldGradeActive, @fldSexCode, @fldDentition, @fldMinWeight, @fldMaxWeight, @fldSpecieCode, @fldGradeTare, @fldGRADEBarcode)"

        Dim scCommand As New SqlCommand(strSql, scConnection, stTransaction) With {.CommandTimeout = SQLTIMEOUT}
        ' String parameters are NVarChar without a size, and weights use SmallMoney while the tare
        ' uses Money, matching the #Source column types.
        scCommand.Parameters.Add("@fldGradeCode", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@fldGradeDescription", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@fldGradeActive", SqlDbType.Bit)
        scCommand.Parameters.Add("@fldSexCode", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@fldDentition", SqlDbType.SmallInt)
        scCommand.Parameters.Add("@fldMinWeight", SqlDbType.SmallMoney)
        scCommand.Parameters.Add("@fldMaxWeight", SqlDbType.SmallMoney)
        scCommand.Parameters.Add("@fldSpecieCode", SqlDbType.SmallInt)
        scCommand.Parameters.Add("@fldGradeTare", SqlDbType.Money)
        scCommand.Parameters.Add("@fldGRADEBarcode", SqlDbType.NVarChar)
        Return scCommand
    End Function

    ''' <summary>
    ''' The key is added first so that SetParamsUpdate can fill it at index 0, even though it
    ''' appears last in the SQL text.
    ''' </summary>
    Protected Shared Function CreateUpdate(ByVal scConnection As SqlConnection,
         ByVal stTransaction As SqlTransaction) As SqlCommand
        ' Every column except the key is overwritten from the record, so a partly loaded record
        ' writes defaults for the fields it never read.
        Dim strSql As String = "UPDATE [Grade]" &
                                    vbCrLf & "SET [fldGradeDescription] = @fldGradeDescription, [fldGradeActive] = @fldGradeActive, [fldSexCode] = @fldSexCode, [fldDentition] = @fldDentition, [fldMinWeight] = @fldMinWeight, [fldMaxWeight] = @fldMaxWeight, [fldSpecieCode] = @fldSpecieCode, [fldGradeTare] = @fldGradeTare, [fldGRADEBarcode] = @fldGRADEBarcode" &
                                    vbCrLf & "WHERE ([fldGradeCode] = @fldGradeCode)"

        Dim scCommand As New SqlCommand(strSql, scConnection, stTransaction) With {.CommandTimeout = SQLTIMEOUT}
        scCommand.Parameters.Add("@fldGradeCode", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@fldGradeDescription", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@fldGradeActive", SqlDbType.Bit)
        scCommand.Parameters.Add("@fldSexCode", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@fldDentition", SqlDbType.SmallInt)
        scCommand.Parameters.Add("@fldMinWeight", SqlDbType.SmallMoney)
        scCommand.Parameters.Add("@fldMaxWeight", SqlDbType.SmallMoney)
        scCommand.Parameters.Add("@fldSpecieCode", SqlDbType.SmallInt)
        scCommand.Parameters.Add("@fldGradeTare", SqlDbType.Money)
        scCommand.Parameters.Add("@fldGRADEBarcode", SqlDbType.NVarChar)
        Return scCommand
    End Function

    ''' <summary>
    ''' Deletes by key only, and the single parameter is filled by SetParamsDelete.
    ''' </summary>
    Protected Shared Function CreateDelete(ByVal scConnection As SqlConnection,
         ByVal stTransaction As SqlTransaction) As SqlCommand
        Dim strSql As String = "DELETE FROM [Grade]" &
                                    vbCrLf & "WHERE [fldGradeCode] = @fldGradeCode"

        Dim scCommand As New SqlCommand(strSql, scConnection, stTransaction) With {.CommandTimeout = SQLTIMEOUT}
        scCommand.Parameters.Add("@fldGradeCode", SqlDbType.NVarChar)
        Return scCommand
    End Function

    ''' <summary>
    ''' Builds one batch that declares a table variable, runs the MERGE with OUTPUT into it, and
    ''' then selects that table. The flags choose which WHEN clauses are included.
    ''' </summary>
    Protected Shared Function CreateBulkMerge(ByVal blnInsert As Boolean,
         ByVal blnUpdate As Boolean,
         ByVal blnDelete As Boolean,
         ByVal astrPartitionFields() As String,
         ByVal scConnection As SqlConnection,
         ByVal stTransaction As SqlTransaction) As SqlCommand
        ' The key match is null-safe: codes match when both are null or when both are equal under
        ' the database's default collation. COLLATE DATABASE_DEFAULT keeps the comparison working
        ' when the tempdb collation differs from the database collation.
        Dim strSql As String = "DECLARE @Output TABLE([__Action__] NVARCHAR(10), [__RecordIndex__] BIGINT);" &
                               vbCrLf & "MERGE INTO [Grade] AS d" &
                               vbCrLf & "USING [#Source] AS s" &
                               vbCrLf & "ON (((d.[fldGradeCode] IS NOT NULL AND s.[fldGradeCode] IS NOT NULL AND d.[fldGradeCode] COLLATE DATABASE_DEFAULT = s.[fldGradeCode] COLLATE DATABASE_DEFAULT) OR (d.[fldGradeCode] IS NULL AND s.[fldGradeCode] IS NULL)))" &
                               vbCrLf

        ' Each partition field adds an equality between the target and the source to the match
        ' condition. For example, "X" adds AND (d.[X] = s.[X]).
        If Not (astrPartitionFields Is Nothing) AndAlso astrPartitionFields.Length > 0 Then
            strSql += "AND (" & String.Join(") AND (", astrPartitionFields.Select(Function(strField) "d." & EscapeSqlName(strField) & " = s." & EscapeSqlName(strField)).ToArray) & ")" & vbCrLf
        End If

        ' Source rows with no matching key are inserted with all ten columns.
        If blnInsert Then
            strSql += "WHEN NOT MATCHED BY TARGET" & vbCrLf
            strSql += "    THEN INSERT ([fldGradeCode], [fldGradeDescription], [fldGradeActive], [fldSexCode], [fldDentition], [fldMinWeight], [fldMaxWeight], [fldSpecieCode], [fldGradeTare], [fldGRADEBarcode])" & vbCrLf
            strSql += "    VALUES (s.[fldGradeCode], s.[fldGradeDescription], s.[fldGradeActive], s.[fldSexCode], s.[fldDentition], s.[fldMinWeight], s.[fldMaxWeight], s.[fldSpecieCode], s.[fldGradeTare], s.[fldGRADEBarcode])" & vbCrLf
        End If

        ' With no partition fields, every table row missing from #Source is deleted. This is the
        ' branch Sync uses to make the table mirror the list.
        If blnDelete Then
            If Not (astrPartitionFields Is Nothing) AndAlso astrPartitionFields.Length > 0 Then
                ' With partition fields, the delete is limited to rows whose fields equal
                ' parameters named @ followed by the field name, and the command must carry those
                ' parameters.
                strSql += "WHEN NOT MATCHED BY SOURCE AND (" & String.Join(") AND (", astrPartitionFields.Select(Function(strField) "d." & EscapeSqlName(strField) & " = @" & strField).ToArray) & ")" & vbCrLf
            Else
                strSql += "WHEN NOT MATCHED BY SOURCE" & vbCrLf
            End If
            strSql += "    THEN DELETE" & vbCrLf
        End If

        ' Matched rows are updated only when their __MODIFIED__ flag is 1. Matched clean rows
        ' produce no action and no output row.
        If blnUpdate Then
            ' Duplicate codes in #Source that cause the same target row to be updated more than
            ' once make SQL Server reject the MERGE.
            strSql += "WHEN MATCHED AND " & EscapeSqlName(BULK_MERGE_MODIFIED_FLAG_FIELD) & " = 1" & vbCrLf
            strSql += "    THEN UPDATE SET d.[fldGradeDescription] = s.[fldGradeDescription], d.[fldGradeActive] = s.[fldGradeActive], d.[fldSexCode] = s.[fldSexCode], d.[fldDentition] = s.[fldDentition], d.[fldMinWeight] = s.[fldMinWeight], d.[fldMaxWeight] = s.[fldMaxWeight], d.[fldSpecieCode] = s.[fldSpecieCode], d.[fldGradeTare] = s.[fldGradeTare], d.[fldGRADEBarcode] = s.[fldGRADEBarcode]" & vbCrLf
        End If

        ' $action gives INSERT, UPDATE or DELETE. For deleted rows the source index is null,
        ' because no source row exists for them.
        strSql += "OUTPUT $action, s.[__RecordIndex__] INTO @Output;" & vbCrLf
        strSql += "SELECT * FROM @Output"

        Return New SqlCommand(strSql, scConnection, stTransaction) With {.CommandTimeout = SQLTIMEOUT}
    End Function

    ''' <summary>
    ''' Removes every Grade row whose key matches a key in #Source, using the same null-safe,
    ''' collation-neutral match as the MERGE.
    ''' </summary>
    Protected Shared Function CreateBulkDelete(ByVal scConnection As SqlConnection,
         ByVal stTransaction As SqlTransaction) As SqlCommand
        Dim strSql As String = "DELETE d" & vbCrLf &
                                    "FROM [Grade] d" & vbCrLf &
                                    "INNER JOIN [#Source] s ON (((d.[fldGradeCode] IS NOT NULL AND s.[fldGradeCode] IS NOT NULL AND d.[fldGradeCode] COLLATE DATABASE_DEFAULT = s.[fldGradeCode] COLLATE DATABASE_DEFAULT) OR (d.[fldGradeCode] IS NULL AND s.[fldGradeCode] IS NULL)))"

        Return New SqlCommand(strSql, scConnection, stTransaction) With {.CommandTimeout = SQLTIMEOUT}
    End Function

    ''' <summary>
    ''' Wraps a name in brackets and doubles any closing bracket inside it. For example, a]b becomes
    ''' [a]]b].
    ''' </summary>
    Protected Shared Function EscapeSqlName(ByVal strName As String) As String
        Return "[" & strName.Replace("]", "]]") & "]"
    End Function

End Class
