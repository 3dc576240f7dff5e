' Maps rows of the CompanyAccount table to DbSmsCompanyAccount objects and writes them back.
' Writes go either one object at a time with parameterised INSERT, UPDATE and DELETE commands, or
' in bulk through a #Source temporary table. The select list, the reader constructor, the
' parameter setters and the bulk DataTable all rely on one shared column order. IsNew is set only
' by the parameterless constructor and IsDirty by the property setters; together they decide what
' Save does, and a successful save or merge clears both. Every database call expects the caller's
' connection to be open already.
Imports System.ComponentModel
Imports System.Data
Imports System.Data.SqlClient
Imports System.Linq

Partial Public Class DbSmsCompanyAccount
    Implements INotifyPropertyChanged

    ' Raised when a property on this object has a new value.
    Public Event PropertyChanged As PropertyChangedEventHandler _
        Implements INotifyPropertyChanged.PropertyChanged

    ' Standard SQL command timeout. If a command executes for longer 
    ' than this time (in seconds), an exception will be raised.
    ' Increase this delay if you have long-running queries.
    Public Const SQLTIMEOUT As Integer = 30000

    ' Constant indicating the special field name reserved for storing the
    ' "is modified" flag when doing a bulk merge
    Protected Const BULK_MERGE_MODIFIED_FLAG_FIELD As String = "__MODIFIED__" ' Must be uppercase!

    ' ============================================================================
    '  Field list
    ' 
    '   - Empty strings represent BLOB fields
    '   - Strings prefixed with "#" represent expressions
    '   - All other strings represent regular field names
    ' ============================================================================

    Public Shared ReadOnly EscapedSelectFields As String() = {
        "[CompanyAccountID]",
        "[CompanyAccountName]",
        "[CompanyID]",
        "[CompanyAccountDate]",
        "[CompanyAccountActive]",
        "[CompanyAccountGLAccount]",
        "[CompanyAccountGLAccountCost]"
    }

    ' ============================================================================
    '  Field lengths
    ' ============================================================================

    Public Shared ReadOnly FieldLengths As Integer?() = {
        Nothing,
        50,
        Nothing,
        Nothing,
        Nothing,
        50,
        50
    }

    ''' <summary>
    ''' Holds one entry per column, in the same order as EscapedSelectFields and FieldLengths; every
    ''' entry is Nothing, so no column here carries a numeric precision.
    ''' </summary>
    Public Shared ReadOnly FieldPrecisions As Integer?() = {
        Nothing,
        Nothing,
        Nothing,
        Nothing,
        Nothing,
        Nothing,
        Nothing
    }

    ''' <summary>
    ''' Shortcuts for the three text columns; each repeats the value 50 found at the matching index
    ''' of FieldLengths (1, 5 and 6), so a change to a length has to be made in both places.
    ''' </summary>
    Public Shared ReadOnly FieldLength_CompanyAccountName As Integer = 50
    Public Shared ReadOnly FieldLength_CompanyAccountGLAccount As Integer = 50
    Public Shared ReadOnly FieldLength_CompanyAccountGLAccountCost As Integer = 50

    ' ============================================================================
    '  Private members
    ' ============================================================================

    Private m_gCompanyAccountID As Guid
    ''' <summary>
    ''' Backing fields for the columns; Nothing in a string or an empty nullable stands for SQL NULL
    ''' and is written back as DBNull.Value by the parameter and row setters.
    ''' </summary>
    Private m_strCompanyAccountName As String
    Private m_intCompanyID As Integer?
    Private m_dCompanyAccountDate As Date?
    Private m_blnCompanyAccountActive As Boolean?
    Private m_strCompanyAccountGLAccount As String
    Private m_strCompanyAccountGLAccountCost As String

    ''' <summary>
    ''' True only for objects made by the parameterless constructor, and cleared once a save or bulk
    ''' merge succeeds; both reader constructors leave it False, so loaded objects are updated
    ''' rather than inserted.
    ''' </summary>
    Private m_blnIsNew As Boolean
    ''' <summary>
    ''' Set by every setter except the ID's when the value really changes; it selects the UPDATE
    ''' branch of Save and becomes the __MODIFIED__ flag in a bulk merge.
    ''' </summary>
    Private m_blnIsDirty As Boolean

    ' ============================================================================
    '  Exposed properties
    ' ============================================================================

    Public Property CompanyAccountID As Guid
        Get
            Return m_gCompanyAccountID
        End Get
        Set(ByVal value As Guid)
            ' Object.Equals on the boxed values makes assigning the same ID a no-op. Unlike the
            ' other setters this one leaves the dirty flag alone, so changing only the ID of a
            ' loaded object makes Save do nothing, while an UPDATE caused by another change
            ' matches the row by the new ID.
            If Not Object.Equals(m_gCompanyAccountID, value) Then
                m_gCompanyAccountID = value
                RaisePropertyChanged("CompanyAccountID")
            End If
        End Set
    End Property

    Public Property CompanyAccountName As String
        Get
            Return m_strCompanyAccountName
        End Get
        Set(ByVal value As String)
            ' Object.Equals treats two Nothing values as equal and compares strings by content, so
            ' setting an identical name neither marks the object dirty nor raises PropertyChanged.
            If Not Object.Equals(m_strCompanyAccountName, value) Then
                m_strCompanyAccountName = value
                m_blnIsDirty = True
                RaisePropertyChanged("CompanyAccountName")
            End If
        End Set
    End Property

    Public Property CompanyID As Integer?
        Get
            Return m_intCompanyID
        End Get
        Set(ByVal value As Integer?)
            ' Comparing the boxed nullables means Nothing to Nothing is no change, while Nothing
            ' to 0 is a change and marks the object dirty.
            If Not Object.Equals(m_intCompanyID, value) Then
                m_intCompanyID = value
                m_blnIsDirty = True
                RaisePropertyChanged("CompanyID")
            End If
        End Set
    End Property

    Public Property CompanyAccountDate As Date?
        Get
            Return m_dCompanyAccountDate
        End Get
        Set(ByVal value As Date?)
            If Not Object.Equals(m_dCompanyAccountDate, value) Then
                m_dCompanyAccountDate = value
                m_blnIsDirty = True
                RaisePropertyChanged("CompanyAccountDate")
            End If
        End Set
    End Property

    Public Property CompanyAccountActive As Boolean?
        Get
            Return m_blnCompanyAccountActive
        End Get
        Set(ByVal value As Boolean?)
            ' Three states are kept, True, False and Nothing, and the sorted async loaders rank
            ' rows by all three; any change between two of them marks the object dirty.
            If Not Object.Equals(m_blnCompanyAccountActive, value) Then
                m_blnCompanyAccountActive = value
                m_blnIsDirty = True
                RaisePropertyChanged("CompanyAccountActive")
            End If
        End Set
    End Property

    Public Property CompanyAccountGLAccount As String
        Get
            Return m_strCompanyAccountGLAccount
        End Get
        Set(ByVal value As String)
            If Not Object.Equals(m_strCompanyAccountGLAccount, value) Then
                m_strCompanyAccountGLAccount = value
                m_blnIsDirty = True
                RaisePropertyChanged("CompanyAccountGLAccount")
            End If
        End Set
    End Property

    Public Property CompanyAccountGLAccountCost As String
        Get
            Return m_strCompanyAccountGLAccountCost
        End Get
        Set(ByVal value As String)
            If Not Object.Equals(m_strCompanyAccountGLAccountCost, value) Then
                m_strCompanyAccountGLAccountCost = value
                m_blnIsDirty = True
                RaisePropertyChanged("CompanyAccountGLAccountCost")
            End If
        End Set
    End Property

    ' ============================================================================
    '  Constructors
    ' ============================================================================

    Public Sub New()
        MyBase.New()

        ' A fresh GUID is assigned locally so the key is known before saving; with the new flag
        ' set, the first Save inserts rather than updates, and IsDirty stays False until a setter
        ' changes a value.
        m_gCompanyAccountID = Guid.NewGuid
        m_blnIsNew = True
    End Sub

    Protected Sub New(ByVal drReader As SqlDataReader)
        MyBase.New()

        ' Columns are read by position 0 to 6, which only works for readers built from
        ' CreateSelect's fixed select list; IsNew and IsDirty keep their False defaults, so a
        ' loaded object counts as an unchanged existing row.
        m_gCompanyAccountID = drReader.Item(0)
        ' IsDBNull is checked before each nullable column so that SQL NULL becomes Nothing rather
        ' than a DBNull value that cannot be converted to a string or nullable.
        m_strCompanyAccountName = If(drReader.IsDBNull(1), Nothing, drReader.Item(1))
        m_intCompanyID = If(drReader.IsDBNull(2), Nothing, CType(drReader.Item(2), Integer?))
        m_dCompanyAccountDate = If(drReader.IsDBNull(3), Nothing, CType(drReader.Item(3), Date?))
        m_blnCompanyAccountActive = If(drReader.IsDBNull(4), Nothing, CType(drReader.Item(4), Boolean?))
        m_strCompanyAccountGLAccount = If(drReader.IsDBNull(5), Nothing, drReader.Item(5))
        m_strCompanyAccountGLAccountCost = If(drReader.IsDBNull(6), Nothing, drReader.Item(6))
    End Sub

    ' ============================================================================
    '  Constructors for data readers that contain extra (or missing) fields
    ' ============================================================================

    Public Sub New(ByVal drReader As SqlDataReader, ByVal oOrdinals As Ordinals)
        ' Each column is read only when its ordinal is not -1, so a reader lacking a column leaves
        ' that field at its default, and extra columns at any position are ignored. Like the
        ' positional constructor it leaves IsNew False, so objects built here are treated as
        ' existing rows.
        If oOrdinals.FieldCompanyAccountID > -1 Then m_gCompanyAccountID = drReader.Item(oOrdinals.FieldCompanyAccountID)
        If oOrdinals.FieldCompanyAccountName > -1 Then m_strCompanyAccountName = If(drReader.IsDBNull(oOrdinals.FieldCompanyAccountName), Nothing, drReader.Item(oOrdinals.FieldCompanyAccountName))
        If oOrdinals.FieldCompanyID > -1 Then m_intCompanyID = If(drReader.IsDBNull(oOrdinals.FieldCompanyID), Nothing, CType(drReader.Item(oOrdinals.FieldCompanyID), Integer?))
        If oOrdinals.FieldCompanyAccountDate > -1 Then m_dCompanyAccountDate = If(drReader.IsDBNull(oOrdinals.FieldCompanyAccountDate), Nothing, CType(drReader.Item(oOrdinals.FieldCompanyAccountDate), Date?))
        If oOrdinals.FieldCompanyAccountActive > -1 Then m_blnCompanyAccountActive = If(drReader.IsDBNull(oOrdinals.FieldCompanyAccountActive), Nothing, CType(drReader.Item(oOrdinals.FieldCompanyAccountActive), Boolean?))
        If oOrdinals.FieldCompanyAccountGLAccount > -1 Then m_strCompanyAccountGLAccount = If(drReader.IsDBNull(oOrdinals.FieldCompanyAccountGLAccount), Nothing, drReader.Item(oOrdinals.FieldCompanyAccountGLAccount))
        If oOrdinals.FieldCompanyAccountGLAccountCost > -1 Then m_strCompanyAccountGLAccountCost = If(drReader.IsDBNull(oOrdinals.FieldCompanyAccountGLAccountCost), Nothing, drReader.Item(oOrdinals.FieldCompanyAccountGLAccountCost))
    End Sub

    ' ============================================================================
    '  Raises the PropertyChanged event
    ' ============================================================================

    Protected Sub RaisePropertyChanged(ByVal strPropertyName As String)
        ' The sender is always this object and the argument carries the name passed by the setter,
        ' so listeners can tell which column changed.
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(strPropertyName))
    End Sub

    ' ============================================================================
    '  Populates the specified command's params based on property values
    ' ============================================================================

    Protected Sub SetParamsInsert(ByVal scCommand As SqlCommand)
        ' Parameters are set by index, so the order here has to match the Add calls in
        ' CreateInsert: ID, name, company, date, active flag and the two GL account columns.
        scCommand.Parameters(0).Value = m_gCompanyAccountID
        ' CType to Object gives both branches of If a common type, so a Nothing string is sent as
        ' DBNull.Value and any other string as itself.
        scCommand.Parameters(1).Value = If(m_strCompanyAccountName Is Nothing, DBNull.Value, CType(m_strCompanyAccountName, Object))
        ' For nullables HasValue chooses between the value and DBNull.Value, e.g. CompanyID
        ' Nothing sends NULL while CompanyID 7 sends 7.
        scCommand.Parameters(2).Value = If(m_intCompanyID.HasValue, m_intCompanyID.Value, DBNull.Value)
        scCommand.Parameters(3).Value = If(m_dCompanyAccountDate.HasValue, m_dCompanyAccountDate.Value, DBNull.Value)
        scCommand.Parameters(4).Value = If(m_blnCompanyAccountActive.HasValue, m_blnCompanyAccountActive.Value, DBNull.Value)
        scCommand.Parameters(5).Value = If(m_strCompanyAccountGLAccount Is Nothing, DBNull.Value, CType(m_strCompanyAccountGLAccount, Object))
        scCommand.Parameters(6).Value = If(m_strCompanyAccountGLAccountCost Is Nothing, DBNull.Value, CType(m_strCompanyAccountGLAccountCost, Object))
    End Sub

    Protected Sub SetParamsUpdate(ByVal scCommand As SqlCommand)
        ' Index 0 is the ID, which CreateUpdate uses only in its WHERE clause, so the row updated
        ' is the one whose key equals the object's current ID; the other indexes follow the SET
        ' order there.
        scCommand.Parameters(0).Value = m_gCompanyAccountID
        scCommand.Parameters(1).Value = If(m_strCompanyAccountName Is Nothing, DBNull.Value, CType(m_strCompanyAccountName, Object))
        scCommand.Parameters(2).Value = If(m_intCompanyID.HasValue, m_intCompanyID.Value, DBNull.Value)
        scCommand.Parameters(3).Value = If(m_dCompanyAccountDate.HasValue, m_dCompanyAccountDate.Value, DBNull.Value)
        scCommand.Parameters(4).Value = If(m_blnCompanyAccountActive.HasValue, m_blnCompanyAccountActive.Value, DBNull.Value)
        scCommand.Parameters(5).Value = If(m_strCompanyAccountGLAccount Is Nothing, DBNull.Value, CType(m_strCompanyAccountGLAccount, Object))
        scCommand.Parameters(6).Value = If(m_strCompanyAccountGLAccountCost Is Nothing, DBNull.Value, CType(m_strCompanyAccountGLAccountCost, Object))
    End Sub

    Protected Sub SetParamsDelete(ByVal scCommand As SqlCommand)
        ' Only the key is needed because CreateDelete matches solely on CompanyAccountID.
        scCommand.Parameters(0).Value = m_gCompanyAccountID
    End Sub

    Protected Sub SetRowMerge(ByVal drRow As DataRow)
        ' Items are filled by position and must follow CreateBulkMergeTable's column order, with
        ' item 7 being the __MODIFIED__ column.
        drRow.Item(0) = m_gCompanyAccountID
        drRow.Item(1) = If(m_strCompanyAccountName Is Nothing, DBNull.Value, CType(m_strCompanyAccountName, Object))
        drRow.Item(2) = If(m_intCompanyID.HasValue, m_intCompanyID.Value, DBNull.Value)
        drRow.Item(3) = If(m_dCompanyAccountDate.HasValue, m_dCompanyAccountDate.Value, DBNull.Value)
        drRow.Item(4) = If(m_blnCompanyAccountActive.HasValue, m_blnCompanyAccountActive.Value, DBNull.Value)
        drRow.Item(5) = If(m_strCompanyAccountGLAccount Is Nothing, DBNull.Value, CType(m_strCompanyAccountGLAccount, Object))
        drRow.Item(6) = If(m_strCompanyAccountGLAccountCost Is Nothing, DBNull.Value, CType(m_strCompanyAccountGLAccountCost, Object))
        ' The dirty flag goes into __MODIFIED__, which the MERGE tests before updating a matched
        ' row, so a record that exists in the table but was never changed produces no UPDATE and
        ' no output row.
        drRow.Item(7) = m_blnIsDirty
    End Sub

    Protected Sub SetRowDelete(ByVal drRow As DataRow)
        ' The delete DataTable has a single column, so only the key is uploaded.
        drRow.Item(0) = m_gCompanyAccountID
    End Sub

    ' ============================================================================
    '  Loads a collection of DbSmsCompanyAccount objects from the database.
    '  The connection to the database must already be open before calling this method.
    ' ============================================================================

    Public Shared Function GetCount(ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Integer
        ' COUNT(*) comes back from ExecuteScalar as an Object holding an int, and the return
        ' converts it to Integer; passing Nothing for clauses and parameters counts the whole
        ' table.
        Using scCommand As SqlCommand = CreateCount(Nothing, Nothing, scConnection, stTransaction)
            Return LoadFromScalar(scCommand)
        End Using
    End Function

    Public Shared Function LoadAll(ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As List(Of DbSmsCompanyAccount)
        ' No clauses, parameters or sort are given, so every row is returned in whatever order the
        ' server chooses; an empty table yields an empty list, not Nothing.
        Using scCommand As SqlCommand = CreateSelect(Nothing, Nothing, Nothing, scConnection, stTransaction)
            Return LoadFromCommandList(scCommand)
        End Using
    End Function

    ' ============================================================================
    '  Loads a DbSmsCompanyAccount object from the database.
    '  The connection to the database must already be open before calling this method.
    ' ============================================================================

    Public Shared Function LoadByID(ByVal gCompanyAccountID As Guid, ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As DbSmsCompanyAccount
        ' The ID travels as a UniqueIdentifier parameter rather than being spliced into the SQL;
        ' no sort is given, so if several rows shared the key the first one read would be
        ' returned.
        Using scCommand As SqlCommand = CreateSelect(
            New String() { _
                "[CompanyAccountID] = @CompanyAccountID" _
            },
            New SqlParameter() {
                CreateParam("@CompanyAccountID", SqlDbType.UniqueIdentifier, gCompanyAccountID)
            },
            Nothing, scConnection, stTransaction)
            ' LoadFromCommand returns Nothing when no row matches, so callers must check the
            ' result.
            Return LoadFromCommand(scCommand)
        End Using
    End Function

    ' ============================================================================
    '  Saves the DbSmsCompanyAccount object to the database.
    '  The connection to the database must already be open before calling this method.
    ' ============================================================================

    Public Sub Save(ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing)
        ' An object counts as new until a save succeeds, so it is inserted even when no property
        ' was set; if the command throws, the flags stay as they were and the call can be
        ' repeated.
        If m_blnIsNew Then
            Using scCommand As SqlCommand = CreateInsert(scConnection, stTransaction)
                SetParamsInsert(scCommand)
                scCommand.ExecuteNonQuery()
                m_blnIsNew = False
                m_blnIsDirty = False
            End Using
        ElseIf m_blnIsDirty Then
            ' Only dirty existing objects are updated; a clean existing object makes Save return
            ' without a round trip.
            Using scCommand As SqlCommand = CreateUpdate(scConnection, stTransaction)
                SetParamsUpdate(scCommand)
                ' The affected-row count is not read, so an UPDATE that matches no row still
                ' clears the flags.
                scCommand.ExecuteNonQuery()
                m_blnIsNew = False
                m_blnIsDirty = False
            End Using
        End If
    End Sub

    ' ============================================================================
    '  Deletes the DbSmsCompanyAccount object from the database.
    '  The connection to the database must already be open before calling this method.
    ' ============================================================================

    Public Sub Delete(ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing)
        ' An unsaved object has no row of its own, so nothing is sent. Delete leaves both flags as
        ' they are, so a deleted object that is changed again would be sent by Save as an UPDATE,
        ' not an INSERT.
        If m_blnIsNew Then
            ' Don't do anything
        Else
            Using scCommand As SqlCommand = CreateDelete(scConnection, stTransaction)
                SetParamsDelete(scCommand)
                scCommand.ExecuteNonQuery()
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Per-action counts read back from a bulk MERGE; Total is their sum, e.g. 2 inserted, 1
    ''' updated and 0 deleted gives Total 3.
    ''' </summary>
    Public Structure Changes
        Public Total As Integer
        Public Inserted As Integer
        Public Updated As Integer
        Public Deleted As Integer

        ''' <summary>
        ''' Total is computed once here; assigning the public fields directly later does not refresh
        ''' it.
        ''' </summary>
        Public Sub New(ByVal intInserted As Integer, ByVal intUpdated As Integer, ByVal intDeleted As Integer)
            Total = intInserted + intUpdated + intDeleted
            Inserted = intInserted
            Updated = intUpdated
            Deleted = intDeleted
        End Sub
    End Structure

    ' ============================================================================
    '  Saves a collection of DbSmsCompanyAccount objects to the database using the
    '  best possible method depending on how many objects need to be saved.
    '  The connection to the database must already be open before calling this method.
    ' ============================================================================

    Public Shared Function Save(ByVal lstRecords As List(Of DbSmsCompanyAccount), ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Changes
        ' Only new or dirty records are forwarded, so unchanged objects are neither uploaded nor
        ' have their flags touched.
        Dim oNewOrModified As New LinkedList(Of DbSmsCompanyAccount)

        For Each oRecord In lstRecords
            If oRecord.m_blnIsNew OrElse oRecord.m_blnIsDirty Then
                oNewOrModified.AddLast(oRecord)
            End If
        Next

        ' Insert and update are enabled and delete disabled, so rows absent from the list stay in
        ' the table; an empty selection still creates and drops #Source and returns all-zero
        ' Changes.
        Return BulkMerge(oNewOrModified.ToArray, True, True, False, scConnection, stTransaction)
    End Function

    ' ============================================================================
    '  Synchronises the specified collection of DbSmsCompanyAccount objects in the
    '  database (i.e. makes the database's contents match the specified collection).
    '  The connection to the database must already be open before calling this method.
    ' ============================================================================

    Public Shared Function Sync(ByVal lstRecords As List(Of DbSmsCompanyAccount), ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Changes
        ' Delete is enabled, so any CompanyAccount row whose ID is absent from the list is
        ' removed, and an empty list therefore deletes every row. Unchanged listed records are
        ' matched but not updated, and all listed records have their flags cleared afterwards.
        Return BulkMerge(lstRecords.ToArray, True, True, True, scConnection, stTransaction)
    End Function

    ' ============================================================================
    '  Deletes the supplied collection of DbSmsCompanyAccount objects in the
    '  database using the best possible method depending on how many objects
    '  need to be deleted.
    '  The connection to the database must already be open before calling this method.
    '
    '  Only 'delete' operations will be performed on the database - update or
    '  insert operations will not be performed, even if the objects are 'dirty'
    '  or newly-created.
    ' ============================================================================

    Public Shared Function Delete(ByVal lstRecords As List(Of DbSmsCompanyAccount), ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Integer
        ' Only the keys are used; the objects' flags are not changed, and new objects are sent
        ' too, matching no row unless their ID already exists.
        Return BulkDelete(lstRecords.ToArray, scConnection, stTransaction)
    End Function

    ' ============================================================================
    '  Saves the supplied array of DbSmsCompanyAccount objects to the database
    '  using a temporary table and a single merge.
    ' ============================================================================

    Protected Shared Function BulkMerge(ByVal atRecords As DbSmsCompanyAccount(), ByVal blnInsert As Boolean, ByVal blnUpdate As Boolean, ByVal blnDelete As Boolean, ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As Changes
        ' oChanges is read only after the rethrow check below, so an unassigned value is never
        ' returned.
        Dim oChanges As Changes
        Dim oError As Exception = Nothing

        ' Creation of #Source sits outside the Try, so if it fails the exception propagates
        ' directly and no drop is attempted. A temporary table belongs to the connection's
        ' session, so every later step must use this same connection and transaction.
        CreateMergeSourceTempTable(scConnection, stTransaction)

        Try
            UploadMergeRecordsToTemp(atRecords, scConnection, stTransaction)

            ' Partition fields are passed as Nothing, so the MERGE matches on the ID alone.
            Using scMerge As SqlCommand = CreateBulkMerge(blnInsert, blnUpdate, blnDelete, Nothing, scConnection, stTransaction)
                oChanges = ProcessMerge(atRecords, scMerge, scConnection, stTransaction)
            End Using
        Catch e As Exception
            ' The exception is held rather than rethrown at once so the Finally block can decide
            ' about the drop first.
            oError = e
        Finally
            ' The table is dropped after success, or after an error when no transaction was given;
            ' after an error inside the caller's transaction the drop is skipped and the original
            ' exception is rethrown below.
            If oError Is Nothing OrElse stTransaction Is Nothing Then DropSourceTempTable(scConnection, stTransaction)
        End Try

        If oError IsNot Nothing Then Throw oError

        ' Flags are cleared only once the merge has succeeded, and for every record sent,
        ' including those the MERGE left untouched; after a failure they remain as before.
        For Each oRecord In atRecords
            oRecord.m_blnIsNew = False
            oRecord.m_blnIsDirty = False
        Next

        Return oChanges
    End Function

    ' ============================================================================
    '  Deletes the supplied array of DbSmsCompanyAccount objects from the database
    '  using a temporary table and a join.
    ' ============================================================================

    Protected Shared Function BulkDelete(ByVal atRecords As DbSmsCompanyAccount(), ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As Integer
        Dim intDeletedRows As Integer
        Dim oError As Exception = Nothing

        ' Here #Source has only the ID column; it is created outside the Try so a failure to
        ' create it is not followed by a drop.
        CreateDeleteSourceTempTable(scConnection, stTransaction)

        Try
            Using dt As DataTable = CreateBulkDeleteTable()
                Dim drRow As DataRow

                ' Each record contributes only its key; duplicates and new objects are uploaded as
                ' they are.
                For Each oRecord In atRecords
                    drRow = dt.NewRow
                    oRecord.SetRowDelete(drRow)
                    dt.Rows.Add(drRow)
                Next

                Using bc As SqlBulkCopy = New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)
                    bc.DestinationTableName = "#Source"

                    ' Columns are mapped by name so the single DataTable column lands in #Source's
                    ' CompanyAccountID column.
                    For Each col As DataColumn In dt.Columns
                        bc.ColumnMappings.Add(New SqlBulkCopyColumnMapping(col.ColumnName, col.ColumnName))
                    Next

                    bc.WriteToServer(dt)
                End Using
            End Using

            ' The join deletes every CompanyAccount row whose ID matches an uploaded key, treating
            ' two NULL IDs as equal; ExecuteNonQuery reports the number of rows removed, which is
            ' returned.
            Using scDelete As SqlCommand = CreateBulkDelete(scConnection, stTransaction)
                intDeletedRows = scDelete.ExecuteNonQuery
            End Using
        Catch e As Exception
            oError = e
        Finally
            ' Same drop rule as in BulkMerge: skipped only when an error occurred and a
            ' transaction was supplied.
            If oError Is Nothing OrElse stTransaction Is Nothing Then DropSourceTempTable(scConnection, stTransaction)
        End Try

        If oError IsNot Nothing Then Throw oError

        Return intDeletedRows
    End Function

    ' ============================================================================
    '  Returns counts for the nature of changes made when the supplied command is run.
    ' ============================================================================

    Protected Shared Function ProcessMerge(ByVal atRecords As DbSmsCompanyAccount(), ByVal scMerge As SqlCommand, ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As Changes
        Dim intInserted, intUpdated, intDeleted As Integer

        ' The command's only result set is the SELECT from @Output, one row per action the MERGE
        ' took, with $action in column 0.
        Using drMerge As SqlDataReader = scMerge.ExecuteReader
            Try
                While drMerge.Read()
                    ' $action yields INSERT, UPDATE or DELETE; ToLower lets the cases match in
                    ' lower case, and any other value is ignored. For a Sync of one new record,
                    ' one changed record and one table row absent from the list, the counts come
                    ' out 1, 1 and 1.
                    Select Case CType(drMerge(0), String).ToLower
                        Case "insert" : intInserted += 1
                        Case "update" : intUpdated += 1
                        Case "delete" : intDeleted += 1
                    End Select
                End While
            Finally
                drMerge.Close()
            End Try
        End Using

        Return New Changes(intInserted, intUpdated, intDeleted)
    End Function

    ' ============================================================================
    '  Uploads the supplied array of DbSmsCompanyAccount objects to the #Source table
    ' ============================================================================

    Protected Shared Sub UploadMergeRecordsToTemp(ByVal atRecords As DbSmsCompanyAccount(), ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction)
        Dim drRow As DataRow

        ' The DataTable has eight columns while #Source has nine; __RecordIndex__ is left out so
        ' the server's identity fills it.
        Using dt As DataTable = CreateBulkMergeTable()
            For Each oRecord In atRecords
                drRow = dt.NewRow
                oRecord.SetRowMerge(drRow)
                dt.Rows.Add(drRow)
            Next

            Using bc As SqlBulkCopy = New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)
                bc.DestinationTableName = "#Source"

                ' Mapping by name rather than position keeps the absent __RecordIndex__ column
                ' from shifting __MODIFIED__ onto the identity column.
                For Each col As DataColumn In dt.Columns
                    bc.ColumnMappings.Add(New SqlBulkCopyColumnMapping(col.ColumnName, col.ColumnName))
                Next

                ' The caller's transaction is passed to the SqlBulkCopy constructor, so the
                ' uploaded rows are visible to the MERGE that follows.
                bc.WriteToServer(dt)
            End Using
        End Using
    End Sub

    ' ============================================================================
    '  Creates the temporary table required for a bulk upload of records
    '  that can be used with a merge command
    ' ============================================================================

    Protected Shared Sub CreateMergeSourceTempTable(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction)
        Dim strSQL As String

        ' Text columns are NVARCHAR(MAX), so the temporary table itself imposes no length limit.
        ' __RecordIndex__ numbers uploaded rows 0, 1, 2 and so on and is echoed in the MERGE
        ' output; __MODIFIED__ is NOT NULL, and SetRowMerge always fills it from a Boolean.
        strSQL =
            "CREATE TABLE [#Source] (" &
            "[CompanyAccountID] UNIQUEIDENTIFIER, " &
            "[CompanyAccountName] NVARCHAR(MAX), " &
            "[CompanyID] INT, " &
            "[CompanyAccountDate] DATETIME, " &
            "[CompanyAccountActive] BIT, " &
            "[CompanyAccountGLAccount] NVARCHAR(MAX), " &
            "[CompanyAccountGLAccountCost] NVARCHAR(MAX), " &
            "[__RecordIndex__] BIGINT IDENTITY(0, 1), " &
            "[" & BULK_MERGE_MODIFIED_FLAG_FIELD & "] BIT NOT NULL" &
            ")"

        Using scCommand As SqlCommand = New SqlCommand(strSQL, scConnection, stTransaction)
            ' SQLTIMEOUT is applied to every SqlCommand this class creates; the SqlBulkCopy
            ' uploads keep their own default timeout.
            scCommand.CommandTimeout = SQLTIMEOUT
            scCommand.ExecuteNonQuery()
        End Using
    End Sub

    ' ============================================================================
    '  Creates the temporary table required for a bulk deletion of records
    ' ============================================================================

    Protected Shared Sub CreateDeleteSourceTempTable(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction)
        Dim strSQL As String

        ' Holds only the key, matching the one-column DataTable from CreateBulkDeleteTable.
        strSQL =
            "CREATE TABLE [#Source] (" &
            "[CompanyAccountID] UNIQUEIDENTIFIER" &
            ")"

        Using scCommand As SqlCommand = New SqlCommand(strSQL, scConnection, stTransaction)
            scCommand.CommandTimeout = SQLTIMEOUT
            scCommand.ExecuteNonQuery()
        End Using
    End Sub

    ' ============================================================================
    '  Drops the #Source temporary table
    ' ============================================================================

    Protected Shared Sub DropSourceTempTable(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction)
        Dim strSQL As String

        ' Both bulk paths create a table named #Source on the connection, and creating it a second
        ' time without this drop would fail.
        strSQL = "DROP TABLE [#Source]"

        Using scCommand As SqlCommand = New SqlCommand(strSQL, scConnection, stTransaction)
            scCommand.CommandTimeout = SQLTIMEOUT
            scCommand.ExecuteNonQuery()
        End Using
    End Sub

    ' ============================================================================
    '  Creates a temporary DataTable object for bulk upload of DbSmsCompanyAccount
    '  records prior to calling a merge command
    ' ============================================================================

    Protected Shared Function CreateBulkMergeTable() As DataTable
        ' Column names must equal the #Source column names because the bulk copy maps by name; all
        ' columns accept DBNull for NULL values.
        Dim dt As New DataTable("CompanyAccount")

        dt.Columns.Add("CompanyAccountID", GetType(Guid))
        dt.Columns.Add("CompanyAccountName", GetType(String))
        dt.Columns.Add("CompanyID", GetType(Integer))
        dt.Columns.Add("CompanyAccountDate", GetType(Date))
        dt.Columns.Add("CompanyAccountActive", GetType(Boolean))
        dt.Columns.Add("CompanyAccountGLAccount", GetType(String))
        dt.Columns.Add("CompanyAccountGLAccountCost", GetType(String))
        ' The flag column is named from the same constant as the temp table column and the MERGE
        ' condition, so the three stay in step.
        dt.Columns.Add(BULK_MERGE_MODIFIED_FLAG_FIELD, GetType(Boolean))

        Return dt
    End Function

    ' ============================================================================
    '  Creates a temporary DataTable object for bulk deletion of DbSmsCompanyAccount
    '  records
    ' ============================================================================

    Protected Shared Function CreateBulkDeleteTable() As DataTable
        ' The single Guid column receives each record's key from SetRowDelete.
        Dim dt As New DataTable("CompanyAccount")

        dt.Columns.Add("CompanyAccountID", GetType(Guid))

        Return dt
    End Function

    ' ============================================================================
    '  Executes an SQL command and returns its scalar result.
    ' ============================================================================

    Protected Shared Function LoadFromScalar(ByVal scCommand As SqlCommand) As Object
        ' Returns the first column of the first row, or Nothing when there is no row; callers
        ' convert the Object themselves.
        Return scCommand.ExecuteScalar()
    End Function

    ' ============================================================================
    '  Loads a single DbSmsCompanyAccount object from an SQL command string.
    ' ============================================================================

    Protected Shared Function LoadFromCommand(ByVal scCommand As SqlCommand) As DbSmsCompanyAccount
        ' Only the first row is read and any further rows are ignored; Finally closes the reader
        ' even on the early Return, before Using disposes it.
        Using drReader As SqlDataReader = scCommand.ExecuteReader
            Try
                If drReader.Read Then
                    ' Found a row - create a new object with this data
                    Return New DbSmsCompanyAccount(drReader)
                End If
            Finally
                drReader.Close()
            End Try
        End Using

        ' No matching record found, so return null
        Return Nothing
    End Function

    ' ============================================================================
    '  Loads a List(Of DbSmsCompanyAccount) from an SQL command string.
    ' ============================================================================

    Protected Shared Function LoadFromCommandList(ByVal scCommand As SqlCommand) As List(Of DbSmsCompanyAccount)
        ' The list starts empty and is returned even when no row matches.
        Dim lstResults As New List(Of DbSmsCompanyAccount)

        Using drReader As SqlDataReader = scCommand.ExecuteReader
            Try
                While drReader.Read
                    ' Read the next row - store the object in the list
                    lstResults.Add(New DbSmsCompanyAccount(drReader))
                End While
            Finally
                drReader.Close()
            End Try
        End Using

        Return lstResults
    End Function

    ' ============================================================================
    '  Creates a parameter object for use with a command object
    ' ============================================================================

    Protected Shared Function CreateParam(ByVal strName As String, ByVal sdtType As SqlDbType, ByVal objValue As Object) As SqlParameter
        ' Use the Unicode variant of character-based data types, regardless of what has been
        ' passed in (for backward compatibility)
        Select Case sdtType
            ' Only the three non-Unicode character types are replaced; every other type is kept,
            ' and no size is set, so the parameter size comes from its value.
            Case SqlDbType.Char : sdtType = SqlDbType.NChar
            Case SqlDbType.VarChar : sdtType = SqlDbType.NVarChar
            Case SqlDbType.Text : sdtType = SqlDbType.NText
        End Select

        Return New SqlParameter(strName, sdtType) With {
            .Value = objValue
        }
    End Function

    ' ============================================================================
    '  Creates an SqlCommand object for counting DbSmsCompanyAccount objects
    ' ============================================================================

    Protected Shared Function CreateCount(ByVal astrWhere As String(), ByVal aspParams As SqlParameter(), ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As SqlCommand
        Dim strSQL As String

        strSQL = "SELECT COUNT(*)" & vbNewLine &
                 "FROM [CompanyAccount]"

        ' Each clause is wrapped in parentheses and joined with AND, e.g. clauses A = 1 and B = 2
        ' give WHERE (A = 1) AND (B = 2) on separate lines. Clauses are raw SQL, so values belong
        ' in aspParams.
        If Not astrWhere Is Nothing AndAlso astrWhere.Length > 0 Then
            strSQL += vbNewLine & "WHERE (" & String.Join(")" & vbNewLine & "AND (", astrWhere) & ")"
        End If

        CreateCount = New SqlCommand(strSQL, scConnection, stTransaction)

        CreateCount.CommandTimeout = SQLTIMEOUT

        If Not aspParams Is Nothing AndAlso aspParams.Length > 0 Then
            ' Parameter names must match the names used in the clauses.
            CreateCount.Parameters.AddRange(aspParams)
        End If
    End Function

    ' ============================================================================
    '  Creates an SqlCommand object for selecting DbSmsCompanyAccount objects
    ' ============================================================================

    Protected Shared Function CreateSelect(ByVal astrWhere As String(), ByVal aspParams As SqlParameter(), ByVal astrSort As String(), ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As SqlCommand
        ' Passing -1 leaves out the TOP clause.
        Return CreateSelect(astrWhere, aspParams, astrSort, -1, scConnection, stTransaction)
    End Function

    ' ============================================================================
    '  Creates an SqlCommand object for selecting DbSmsCompanyAccount objects.
    '  The intLimit parmaeter specifies the maximum number of results that
    '  should be returned;  pass in -1 to return all records.
    ' ============================================================================

    Protected Shared Function CreateSelect(ByVal astrWhere As String(), ByVal aspParams As SqlParameter(), ByVal astrSort As String(), ByVal intLimit As Integer, ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As SqlCommand
        Dim strSQL As String

        ' Any negative limit returns all rows; 0 builds TOP (0), which returns none, and 5 builds
        ' SELECT TOP (5).
        If intLimit < 0 Then
            strSQL = "SELECT "
        Else
            strSQL = "SELECT TOP (" & CStr(intLimit) & ") "
        End If

        ' This column order is what the positional reader constructor reads as indexes 0 to 6, and
        ' EscapedSelectFields and the field arrays follow the same order; changing one means
        ' changing them all.
        strSQL += "[CompanyAccountID], [CompanyAccountName], [CompanyID], [CompanyAccountDate], [CompanyAccountActive], [CompanyAccountGLAccount], [CompanyAccountGLAccountCost]" & vbNewLine &
                  "FROM [CompanyAccount]"

        If Not astrWhere Is Nothing AndAlso astrWhere.Length > 0 Then
            strSQL += vbNewLine & "WHERE (" & String.Join(")" & vbNewLine & "AND (", astrWhere) & ")"
        End If

        If Not astrSort Is Nothing AndAlso astrSort.Length > 0 Then
            ' Sort entries are raw SQL expressions joined with commas, which lets the async
            ' loaders pass a CASE expression.
            strSQL += vbNewLine & "ORDER BY " & String.Join(", ", astrSort)
        End If

        CreateSelect = New SqlCommand(strSQL, scConnection, stTransaction)

        CreateSelect.CommandTimeout = SQLTIMEOUT

        If Not aspParams Is Nothing AndAlso aspParams.Length > 0 Then
            CreateSelect.Parameters.AddRange(aspParams)
        End If
    End Function

    ' ============================================================================
    '  Creates an SqlCommand object for inserting DbSmsCompanyAccount objects
    ' ============================================================================

    Protected Shared Function CreateInsert(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As SqlCommand
        Dim strSQL As String

        strSQL = "INSERT INTO [CompanyAccount] ([CompanyAccountID], [CompanyAccountName], [CompanyID], [CompanyAccountDate], [CompanyAccountActive], [CompanyAccountGLAccount], [CompanyAccountGLAccountCost])" & vbNewLine &
                 "VALUES (@CompanyAccountID, @CompanyAccountName, @CompanyID, @CompanyAccountDate, @CompanyAccountActive, @CompanyAccountGLAccount, @CompanyAccountGLAccountCost)"

        CreateInsert = New SqlCommand(strSQL, scConnection, stTransaction) With {
            .CommandTimeout = SQLTIMEOUT
        }

        ' Parameters are added in the index order SetParamsInsert fills; text parameters get no
        ' size, so it is taken from each value.
        CreateInsert.Parameters.Add("@CompanyAccountID", SqlDbType.UniqueIdentifier)
        CreateInsert.Parameters.Add("@CompanyAccountName", SqlDbType.NVarChar)
        CreateInsert.Parameters.Add("@CompanyID", SqlDbType.Int)
        CreateInsert.Parameters.Add("@CompanyAccountDate", SqlDbType.DateTime)
        CreateInsert.Parameters.Add("@CompanyAccountActive", SqlDbType.Bit)
        CreateInsert.Parameters.Add("@CompanyAccountGLAccount", SqlDbType.NVarChar)
        CreateInsert.Parameters.Add("@CompanyAccountGLAccountCost", SqlDbType.NVarChar)
    End Function

    ' ============================================================================
    '  Creates an SqlCommand object for updating DbSmsCompanyAccount objects
    ' ============================================================================

    Protected Shared Function CreateUpdate(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As SqlCommand
        Dim strSQL As String

        strSQL = "UPDATE [CompanyAccount]" & vbNewLine &
                 "SET [CompanyAccountName] = @CompanyAccountName, [CompanyID] = @CompanyID, [CompanyAccountDate] = @CompanyAccountDate, [CompanyAccountActive] = @CompanyAccountActive, [CompanyAccountGLAccount] = @CompanyAccountGLAccount, [CompanyAccountGLAccountCost] = @CompanyAccountGLAccountCost" & vbNewLine &
                 "WHERE ([CompanyAccountID] = @CompanyAccountID)"

        CreateUpdate = New SqlCommand(strSQL, scConnection, stTransaction) With {
            .CommandTimeout = SQLTIMEOUT
        }

        ' Index 0 is the key for the WHERE clause, and the rest follow SetParamsUpdate's indexes.
        CreateUpdate.Parameters.Add("@CompanyAccountID", SqlDbType.UniqueIdentifier)
        CreateUpdate.Parameters.Add("@CompanyAccountName", SqlDbType.NVarChar)
        CreateUpdate.Parameters.Add("@CompanyID", SqlDbType.Int)
        CreateUpdate.Parameters.Add("@CompanyAccountDate", SqlDbType.DateTime)
        CreateUpdate.Parameters.Add("@CompanyAccountActive", SqlDbType.Bit)
        CreateUpdate.Parameters.Add("@CompanyAccountGLAccount", SqlDbType.NVarChar)
        CreateUpdate.Parameters.Add("@CompanyAccountGLAccountCost", SqlDbType.NVarChar)
    End Function

    ' ============================================================================
    '  Creates an SqlCommand object for deleting DbSmsCompanyAccount objects
    ' ============================================================================

    Protected Shared Function CreateDelete(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As SqlCommand
        Dim strSQL As String

        strSQL = "DELETE FROM [CompanyAccount]" & vbNewLine &
                 "WHERE [CompanyAccountID] = @CompanyAccountID"

        CreateDelete = New SqlCommand(strSQL, scConnection, stTransaction) With {
            .CommandTimeout = SQLTIMEOUT
        }

        CreateDelete.Parameters.Add("@CompanyAccountID", SqlDbType.UniqueIdentifier)
    End Function

    ' ============================================================================
    '  Creates an SqlCommand object for performing a bulk upload
    ' ============================================================================

    Protected Shared Function CreateBulkMerge(ByVal blnInsert As Boolean, ByVal blnUpdate As Boolean, ByVal blnDelete As Boolean, ByVal astrPartitionFields As String(), ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As SqlCommand
        Dim strSQL As String

        ' @Output collects one row per action, holding $action and the source row's
        ' __RecordIndex__; the ON clause matches IDs and also counts NULL against NULL as a match.
        strSQL = "DECLARE @Output TABLE([__Action__] NVARCHAR(10), [__RecordIndex__] BIGINT);" & vbNewLine &
                 "MERGE INTO [CompanyAccount] AS d" & vbNewLine &
                 "USING [#Source] AS s" & vbNewLine &
                 "ON (((d.[CompanyAccountID] IS NOT NULL AND s.[CompanyAccountID] IS NOT NULL AND d.[CompanyAccountID] = s.[CompanyAccountID]) OR (d.[CompanyAccountID] IS NULL AND s.[CompanyAccountID] IS NULL)))" & vbNewLine

        If Not astrPartitionFields Is Nothing AndAlso astrPartitionFields.Length > 0 Then
            ' Partition fields add escaped equality tests between target and source, e.g.
            ' CompanyID appends AND (d.[CompanyID] = s.[CompanyID]); with none, matching is by ID
            ' only.
            strSQL += "AND (" & String.Join(") AND (", astrPartitionFields.Select(Function(strField) "d." & EscapeSqlName(strField) & " = s." & EscapeSqlName(strField)).ToArray) & ")" & vbNewLine
        End If

        If blnInsert Then
            ' Source rows with no matching ID are inserted with all seven columns.
            strSQL += "WHEN NOT MATCHED BY TARGET" & vbNewLine
            strSQL += "    THEN INSERT ([CompanyAccountID], [CompanyAccountName], [CompanyID], [CompanyAccountDate], [CompanyAccountActive], [CompanyAccountGLAccount], [CompanyAccountGLAccountCost])" & vbNewLine
            strSQL += "    VALUES (s.[CompanyAccountID], s.[CompanyAccountName], s.[CompanyID], s.[CompanyAccountDate], s.[CompanyAccountActive], s.[CompanyAccountGLAccount], s.[CompanyAccountGLAccountCost])" & vbNewLine
        End If

        If blnDelete Then
            If Not astrPartitionFields Is Nothing AndAlso astrPartitionFields.Length > 0 Then
                ' With partition fields, only target rows whose field equals a parameter named
                ' after it are deleted; those parameters are not added here, so a caller using
                ' partitions must add them to the command.
                strSQL += "WHEN NOT MATCHED BY SOURCE AND (" & String.Join(") AND (", astrPartitionFields.Select(Function(strField) "d." & EscapeSqlName(strField) & " = @" & strField).ToArray) & ")" & vbNewLine
            Else
                ' Without partitions every target row absent from #Source is deleted.
                strSQL += "WHEN NOT MATCHED BY SOURCE" & vbNewLine
            End If

            strSQL += "    THEN DELETE" & vbNewLine
        End If

        If blnUpdate Then
            ' Matched rows are updated only when their __MODIFIED__ flag is 1, so unchanged
            ' records cost no write; the key itself is never in the SET list.
            strSQL += "WHEN MATCHED AND " & EscapeSqlName(BULK_MERGE_MODIFIED_FLAG_FIELD) & " = 1" & vbNewLine
            strSQL += "    THEN UPDATE SET d.[CompanyAccountName] = s.[CompanyAccountName], d.[CompanyID] = s.[CompanyID], d.[CompanyAccountDate] = s.[CompanyAccountDate], d.[CompanyAccountActive] = s.[CompanyAccountActive], d.[CompanyAccountGLAccount] = s.[CompanyAccountGLAccount], d.[CompanyAccountGLAccountCost] = s.[CompanyAccountGLAccountCost]" & vbNewLine
        End If

        ' A deleted row has no source row, so its __RecordIndex__ is NULL in the output.
        strSQL += "OUTPUT $action, s.[__RecordIndex__] INTO @Output;" & vbNewLine
        ' This final SELECT is the result set ProcessMerge reads.
        strSQL += "SELECT * FROM @Output"

        CreateBulkMerge = New SqlCommand(strSQL, scConnection, stTransaction) With {
            .CommandTimeout = SQLTIMEOUT
        }
    End Function

    ' ============================================================================
    '  Creates an SqlCommand object for performing a bulk delete
    ' ============================================================================

    Protected Shared Function CreateBulkDelete(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As SqlCommand
        Dim strSQL As String

        ' Uses the same NULL-aware key match as the MERGE, deleting target rows that join to any
        ' uploaded key.
        strSQL = "DELETE d" & vbNewLine &
                 "FROM [CompanyAccount] d" & vbNewLine &
                 "INNER JOIN [#Source] s ON (((d.[CompanyAccountID] IS NOT NULL AND s.[CompanyAccountID] IS NOT NULL AND d.[CompanyAccountID] = s.[CompanyAccountID]) OR (d.[CompanyAccountID] IS NULL AND s.[CompanyAccountID] IS NULL)))"

        CreateBulkDelete = New SqlCommand(strSQL, scConnection, stTransaction) With {
            .CommandTimeout = SQLTIMEOUT
        }
    End Function

    Protected Shared Function EscapeSqlName(ByVal strName As String) As String
        ' Wraps a name in brackets and doubles any closing bracket, e.g. a]b becomes [a]]b], so
        ' the name cannot end the quoting early.
        Return "[" & strName.Replace("]", "]]") & "]"
    End Function

    ' ============================================================================
    '  Helper class for retrieving field ordinals from a data reader
    ' ============================================================================

    Public NotInheritable Class Ordinals
        ''' <summary>
        ''' Each field holds the reader's column index for one property, or -1 when the reader has
        ''' no such column.
        ''' </summary>
        Public FieldCompanyAccountID As Integer
        Public FieldCompanyAccountName As Integer
        Public FieldCompanyID As Integer
        Public FieldCompanyAccountDate As Integer
        Public FieldCompanyAccountActive As Integer
        Public FieldCompanyAccountGLAccount As Integer
        Public FieldCompanyAccountGLAccountCost As Integer

        Public Sub New(ByVal drReader As SqlDataReader, Optional ByVal strFieldPrefix As String = Nothing)
            Dim aFields As New List(Of String)

            ' Names are lower-cased so lookup ignores case; the prefix is not lower-cased, so it
            ' must be given in lower case, e.g. prefix ca_ finds CA_CompanyID but prefix CA_ does
            ' not. If two columns share a name, IndexOf picks the first.
            For intField As Integer = 0 To drReader.FieldCount - 1
                aFields.Add(drReader.GetName(intField).ToLower)
            Next

            FieldCompanyAccountID = aFields.IndexOf((If(strFieldPrefix, String.Empty) & "companyaccountid"))
            FieldCompanyAccountName = aFields.IndexOf((If(strFieldPrefix, String.Empty) & "companyaccountname"))
            FieldCompanyID = aFields.IndexOf((If(strFieldPrefix, String.Empty) & "companyid"))
            FieldCompanyAccountDate = aFields.IndexOf((If(strFieldPrefix, String.Empty) & "companyaccountdate"))
            FieldCompanyAccountActive = aFields.IndexOf((If(strFieldPrefix, String.Empty) & "companyaccountactive"))
            FieldCompanyAccountGLAccount = aFields.IndexOf((If(strFieldPrefix, String.Empty) & "companyaccountglaccount"))
            FieldCompanyAccountGLAccountCost = aFields.IndexOf((If(strFieldPrefix, String.Empty) & "companyaccountglaccountcost"))
        End Sub
    End Class

    ''' <summary>
    ''' True until a save or merge succeeds; while True, Save inserts.
    ''' </summary>
    Public ReadOnly Property IsNew As Boolean
        Get
            Return m_blnIsNew
        End Get
    End Property

    ''' <summary>
    ''' Reports unsaved changes; for an existing object this decides whether Save sends an UPDATE.
    ''' </summary>
    Public ReadOnly Property IsDirty As Boolean
        Get
            Return m_blnIsDirty
        End Get
    End Property

End Class
