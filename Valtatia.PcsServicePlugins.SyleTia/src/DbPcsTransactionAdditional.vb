''' <summary>
''' Maps rows of the TransactionAdditional SQL Server table to change-tracking objects and moves
''' them between memory and the database. Reads build parameterized commands through CreateSelect or
''' CreateCount and turn each row into an instance through a reader constructor. Single-record
''' writes go through Save and Delete, which choose INSERT, UPDATE or nothing from the IsNew and
''' IsDirty flags. Bulk writes stage records in a per-connection #Source temp table with
''' SqlBulkCopy, run one MERGE or joined DELETE against it, then drop it. Column positions 0–11 are
''' shared by the SELECT list, the positional constructor, the command parameters and the staging
''' rows, so all of them must change together; each synchronous path has an async twin that follows
''' the same steps.
''' </summary>
Public Class DbPcsTransactionAdditional
    Implements System.ComponentModel.INotifyPropertyChanged

    ''' <summary>
    ''' CommandTimeout counts seconds, so every command this class builds may run for up to 30000
    ''' seconds before the client gives up.
    ''' </summary>
    Public Const SQLTIMEOUT As Integer = 30000

    ''' <summary>
    ''' Names the staging column that carries each record's dirty flag into the MERGE. The same name
    ''' is also spelled out literally in both CREATE TABLE strings for #Source, so renaming it means
    ''' editing those strings too.
    ''' </summary>
    Protected Const BULK_MERGE_MODIFIED_FLAG_FIELD As String = "__MODIFIED__"

    ''' <summary>
    ''' Bracketed column names in the same order as the SELECT list and the positional reader
    ''' indexes 0–11. The length and precision arrays below are indexed in step with this one.
    ''' </summary>
    Public Shared ReadOnly EscapedSelectFields As String() = {"[TransactionAdditionalID]", "[fldTransactionID]", "[fldPalletLocationID]", "[CreatedDateTime]", "[ModifiedDateTime]", "[fldPreviousLocationID]", "[fldOperatorCode]", "[TransactionAdditionalGroup]", "[TransactionAdditionalStatus]", "[TransactionAdditionalBinNo]", "[TransactionTemperature]", "[TransactionKillDate]"}

    ''' <summary>
    ''' One entry per column of EscapedSelectFields. Nothing marks a column with no recorded length;
    ''' the values 50, 50 and 18 repeat the single-field constants below.
    ''' </summary>
    Public Shared ReadOnly FieldLengths As Integer?() = {Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, 50, 50, 18, Nothing}

    ''' <summary>
    ''' Only index 10, TransactionTemperature, carries a precision; it matches
    ''' FieldPrecision_TransactionTemperature.
    ''' </summary>
    Public Shared ReadOnly FieldPrecisions As Integer?() = {Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, 4, Nothing}

    ''' <summary>
    ''' Single-field forms of the array entries above, so callers can read one limit without knowing
    ''' its array index.
    ''' </summary>
    Public Shared ReadOnly FieldLength_TransactionAdditionalStatus As Integer = 50

    Public Shared ReadOnly FieldLength_TransactionAdditionalBinNo As Integer = 50

    Public Shared ReadOnly FieldLength_TransactionTemperature As Integer = 18

    Public Shared ReadOnly FieldPrecision_TransactionTemperature As Integer = 4

    ''' <summary>
    ''' Row key. A new object gets a fresh Guid and a loaded object gets the value from the reader.
    ''' This value alone identifies the row in UPDATE, DELETE and both bulk statements.
    ''' </summary>
    Private m_gTransactionAdditionalID As Guid
    Private m_lngfldTransactionID As Long?
    Private m_lngfldPalletLocationID As Long?
    Private m_dCreatedDateTime As DateTime?
    Private m_dModifiedDateTime As DateTime?
    Private m_lngfldPreviousLocationID As Long?
    Private m_intfldOperatorCode As Integer?
    Private m_gTransactionAdditionalGroup As Guid?
    Private m_strTransactionAdditionalStatus As String
    Private m_strTransactionAdditionalBinNo As String
    Private m_decTransactionTemperature As Decimal?
    Private m_dTransactionKillDate As DateTime?

    ''' <summary>
    ''' True only for objects made by the parameterless constructor, until a successful save or bulk
    ''' merge. Objects built from a reader start as False.
    ''' </summary>
    Private m_blnIsNew As Boolean
    ''' <summary>
    ''' Set by every setter except the key's when the value actually changes, and cleared after a
    ''' successful save or bulk merge. It is also copied into the __MODIFIED__ staging column, where
    ''' it gates the MERGE update branch.
    ''' </summary>
    Private m_blnIsDirty As Boolean

    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    Public Property TransactionAdditionalID As Guid
        Get
            Return m_gTransactionAdditionalID
        End Get
        Set(value As Guid)
            ' Unlike the other setters, a change here raises PropertyChanged but leaves
            ' m_blnIsDirty alone. On a loaded record, Save therefore sends nothing for a new key
            ' alone. Once another field is edited, the UPDATE's WHERE uses the new key value.
            If Not Object.Equals(m_gTransactionAdditionalID, value) Then
                m_gTransactionAdditionalID = value
                RaisePropertyChanged("TransactionAdditionalID")
            End If
        End Set
    End Property

    Public Property fldTransactionID As Long?
        Get
            Return m_lngfldTransactionID
        End Get
        Set(value As Long?)
            ' Object.Equals compares the boxed nullables by value. Nothing against Nothing counts
            ' as equal and raises nothing, while 5 against Nothing differs, so the record is
            ' marked dirty and the event fires. Every setter below follows the same rule.
            If Not Object.Equals(m_lngfldTransactionID, value) Then
                m_lngfldTransactionID = value
                m_blnIsDirty = True
                RaisePropertyChanged("fldTransactionID")
            End If
        End Set
    End Property

    Public Property fldPalletLocationID As Long?
        Get
            Return m_lngfldPalletLocationID
        End Get
        Set(value As Long?)
            If Not Object.Equals(m_lngfldPalletLocationID, value) Then
                m_lngfldPalletLocationID = value
                m_blnIsDirty = True
                RaisePropertyChanged("fldPalletLocationID")
            End If
        End Set
    End Property

    Public Property CreatedDateTime As DateTime?
        Get
            Return m_dCreatedDateTime
        End Get
        Set(value As DateTime?)
            If Not Object.Equals(m_dCreatedDateTime, value) Then
                m_dCreatedDateTime = value
                m_blnIsDirty = True
                RaisePropertyChanged("CreatedDateTime")
            End If
        End Set
    End Property

    Public Property ModifiedDateTime As DateTime?
        Get
            Return m_dModifiedDateTime
        End Get
        Set(value As DateTime?)
            If Not Object.Equals(m_dModifiedDateTime, value) Then
                m_dModifiedDateTime = value
                m_blnIsDirty = True
                RaisePropertyChanged("ModifiedDateTime")
            End If
        End Set
    End Property

    Public Property fldPreviousLocationID As Long?
        Get
            Return m_lngfldPreviousLocationID
        End Get
        Set(value As Long?)
            If Not Object.Equals(m_lngfldPreviousLocationID, value) Then
                m_lngfldPreviousLocationID = value
                m_blnIsDirty = True
                RaisePropertyChanged("fldPreviousLocationID")
            End If
        End Set
    End Property

    Public Property fldOperatorCode As Integer?
        Get
            Return m_intfldOperatorCode
        End Get
        Set(value As Integer?)
            If Not Object.Equals(m_intfldOperatorCode, value) Then
                m_intfldOperatorCode = value
                m_blnIsDirty = True
                RaisePropertyChanged("fldOperatorCode")
            End If
        End Set
    End Property

    Public Property TransactionAdditionalGroup As Guid?
        Get
            Return m_gTransactionAdditionalGroup
        End Get
        Set(value As Guid?)
            If Not Object.Equals(m_gTransactionAdditionalGroup, value) Then
                m_gTransactionAdditionalGroup = value
                m_blnIsDirty = True
                RaisePropertyChanged("TransactionAdditionalGroup")
            End If
        End Set
    End Property

    Public Property TransactionAdditionalStatus As String
        Get
            Return m_strTransactionAdditionalStatus
        End Get
        Set(value As String)
            ' For strings, Object.Equals compares ordinally and case-sensitively. Changing "ab" to
            ' "AB" therefore counts as a change and marks the record dirty, while assigning an
            ' equal string does not.
            If Not Object.Equals(m_strTransactionAdditionalStatus, value) Then
                m_strTransactionAdditionalStatus = value
                m_blnIsDirty = True
                RaisePropertyChanged("TransactionAdditionalStatus")
            End If
        End Set
    End Property

    Public Property TransactionAdditionalBinNo As String
        Get
            Return m_strTransactionAdditionalBinNo
        End Get
        Set(value As String)
            If Not Object.Equals(m_strTransactionAdditionalBinNo, value) Then
                m_strTransactionAdditionalBinNo = value
                m_blnIsDirty = True
                RaisePropertyChanged("TransactionAdditionalBinNo")
            End If
        End Set
    End Property

    Public Property TransactionTemperature As Decimal?
        Get
            Return m_decTransactionTemperature
        End Get
        Set(value As Decimal?)
            If Not Object.Equals(m_decTransactionTemperature, value) Then
                m_decTransactionTemperature = value
                m_blnIsDirty = True
                RaisePropertyChanged("TransactionTemperature")
            End If
        End Set
    End Property

    Public Property TransactionKillDate As DateTime?
        Get
            Return m_dTransactionKillDate
        End Get
        Set(value As DateTime?)
            If Not Object.Equals(m_dTransactionKillDate, value) Then
                m_dTransactionKillDate = value
                m_blnIsDirty = True
                RaisePropertyChanged("TransactionKillDate")
            End If
        End Set
    End Property

    ''' <summary>
    ''' A new record gets a client-generated key at once. The ID is then known before the INSERT and
    ''' is sent as parameter 0 instead of being produced by the database.
    ''' </summary>
    Public Sub New()
        m_gTransactionAdditionalID = Guid.NewGuid()
        m_blnIsNew = True
    End Sub

    ''' <summary>
    ''' Reads by fixed position, so it depends on the column order CreateSelect emits: the key at 0
    ''' through TransactionKillDate at 11. Both flags keep their default False, so an unchanged
    ''' loaded record is skipped by Save.
    ''' </summary>
    Protected Sub New(drReader As SqlClient.SqlDataReader)
        ' Column 0 must hold a non-NULL uniqueidentifier, because DirectCast of a DBNull value to
        ' Guid throws an InvalidCastException.
        m_gTransactionAdditionalID = DirectCast(drReader(0), Guid)
        m_lngfldTransactionID = If(Not drReader.IsDBNull(1), CType(drReader(1), Long?), Nothing)
        m_lngfldPalletLocationID = If(Not drReader.IsDBNull(2), CType(drReader(2), Long?), Nothing)
        m_dCreatedDateTime = If(Not drReader.IsDBNull(3), CType(drReader(3), DateTime?), Nothing)
        m_dModifiedDateTime = If(Not drReader.IsDBNull(4), CType(drReader(4), DateTime?), Nothing)
        m_lngfldPreviousLocationID = If(Not drReader.IsDBNull(5), CType(drReader(5), Long?), Nothing)
        m_intfldOperatorCode = If(Not drReader.IsDBNull(6), CType(drReader(6), Integer?), Nothing)
        ' The boxed value is unboxed to Guid and then wrapped as Guid?. A DBNull column gives
        ' Nothing instead.
        m_gTransactionAdditionalGroup = If(Not drReader.IsDBNull(7), CType(CType(drReader(7), Guid), Guid?), Nothing)
        ' The test is reversed compared with the nullable fields: DBNull maps to Nothing, and any
        ' other value is taken as text.
        m_strTransactionAdditionalStatus = If(drReader.IsDBNull(8), Nothing, CType(drReader(8), String))
        m_strTransactionAdditionalBinNo = If(drReader.IsDBNull(9), Nothing, CType(drReader(9), String))
        m_decTransactionTemperature = If(Not drReader.IsDBNull(10), CType(drReader(10), Decimal?), Nothing)
        m_dTransactionKillDate = If(Not drReader.IsDBNull(11), CType(drReader(11), DateTime?), Nothing)

    End Sub

    ''' <summary>
    ''' Public constructor for result sets whose layout is not this class's own, such as joins or
    ''' prefixed columns. A field is read only when Ordinals found its column (index above -1); a
    ''' missing column leaves the field at its type default. Both flags stay False, so the object
    ''' behaves as saved and unchanged.
    ''' </summary>
    Public Sub New(drReader As SqlClient.SqlDataReader, oOrdinals As Ordinals)
        ' If Ordinals found the key at position 3, drReader(3) is read here. If the query had no
        ' such column, the index is -1 and the key is never assigned.
        If oOrdinals.FieldTransactionAdditionalID > -1 Then
            m_gTransactionAdditionalID = DirectCast(drReader(oOrdinals.FieldTransactionAdditionalID), Guid)
        End If

        If oOrdinals.FieldfldTransactionID > -1 Then
            m_lngfldTransactionID = If(Not drReader.IsDBNull(oOrdinals.FieldfldTransactionID), CType(drReader(oOrdinals.FieldfldTransactionID), Long?), Nothing)
        End If

        If oOrdinals.FieldfldPalletLocationID > -1 Then
            m_lngfldPalletLocationID = If(Not drReader.IsDBNull(oOrdinals.FieldfldPalletLocationID), CType(drReader(oOrdinals.FieldfldPalletLocationID), Long?), Nothing)
        End If

        If oOrdinals.FieldCreatedDateTime > -1 Then
            m_dCreatedDateTime = If(Not drReader.IsDBNull(oOrdinals.FieldCreatedDateTime), CType(drReader(oOrdinals.FieldCreatedDateTime), DateTime?), Nothing)
        End If

        If oOrdinals.FieldModifiedDateTime > -1 Then
            m_dModifiedDateTime = If(Not drReader.IsDBNull(oOrdinals.FieldModifiedDateTime), CType(drReader(oOrdinals.FieldModifiedDateTime), DateTime?), Nothing)
        End If

        If oOrdinals.FieldfldPreviousLocationID > -1 Then
            m_lngfldPreviousLocationID = If(Not drReader.IsDBNull(oOrdinals.FieldfldPreviousLocationID), CType(drReader(oOrdinals.FieldfldPreviousLocationID), Long?), Nothing)
        End If

        If oOrdinals.FieldfldOperatorCode > -1 Then
            m_intfldOperatorCode = If(Not drReader.IsDBNull(oOrdinals.FieldfldOperatorCode), CType(drReader(oOrdinals.FieldfldOperatorCode), Integer?), Nothing)
        End If

        If oOrdinals.FieldTransactionAdditionalGroup > -1 Then
            m_gTransactionAdditionalGroup = If(Not drReader.IsDBNull(oOrdinals.FieldTransactionAdditionalGroup), CType(CType(drReader(oOrdinals.FieldTransactionAdditionalGroup), Guid), Guid?), Nothing)
        End If

        If oOrdinals.FieldTransactionAdditionalStatus > -1 Then
            m_strTransactionAdditionalStatus = If(drReader.IsDBNull(oOrdinals.FieldTransactionAdditionalStatus), Nothing, CType(drReader(oOrdinals.FieldTransactionAdditionalStatus), String))
        End If

        If oOrdinals.FieldTransactionAdditionalBinNo > -1 Then
            m_strTransactionAdditionalBinNo = If(drReader.IsDBNull(oOrdinals.FieldTransactionAdditionalBinNo), Nothing, CType(drReader(oOrdinals.FieldTransactionAdditionalBinNo), String))
        End If

        If oOrdinals.FieldTransactionTemperature > -1 Then
            m_decTransactionTemperature = If(Not drReader.IsDBNull(oOrdinals.FieldTransactionTemperature), CType(drReader(oOrdinals.FieldTransactionTemperature), Decimal?), Nothing)
        End If

        If oOrdinals.FieldTransactionKillDate > -1 Then
            m_dTransactionKillDate = If(Not drReader.IsDBNull(oOrdinals.FieldTransactionKillDate), CType(drReader(oOrdinals.FieldTransactionKillDate), DateTime?), Nothing)
        End If

    End Sub

    ''' <summary>
    ''' Called only after the backing field has been updated, so a handler that reads the property
    ''' sees the new value.
    ''' </summary>
    Protected Sub RaisePropertyChanged(strPropertyName As String)
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(strPropertyName))
    End Sub

    ''' <summary>
    ''' Positions must match the order in which CreateInsert adds its parameters: 0 is the key, and
    ''' 1–11 follow the SELECT column order. A nullable without a value, or a Nothing string, is
    ''' sent as DBNull, so that column is written as NULL.
    ''' </summary>
    Protected Sub SetParamsInsert(scCommand As SqlClient.SqlCommand)
        scCommand.Parameters(0).Value = m_gTransactionAdditionalID
        scCommand.Parameters(1).Value = If(m_lngfldTransactionID.HasValue, CObj(m_lngfldTransactionID), System.DBNull.Value)
        scCommand.Parameters(2).Value = If(m_lngfldPalletLocationID.HasValue, CObj(m_lngfldPalletLocationID), System.DBNull.Value)
        scCommand.Parameters(3).Value = If(m_dCreatedDateTime.HasValue, CObj(m_dCreatedDateTime), System.DBNull.Value)
        scCommand.Parameters(4).Value = If(m_dModifiedDateTime.HasValue, CObj(m_dModifiedDateTime), System.DBNull.Value)
        scCommand.Parameters(5).Value = If(m_lngfldPreviousLocationID.HasValue, CObj(m_lngfldPreviousLocationID), System.DBNull.Value)
        scCommand.Parameters(6).Value = If(m_intfldOperatorCode.HasValue, CObj(m_intfldOperatorCode), System.DBNull.Value)
        scCommand.Parameters(7).Value = If(m_gTransactionAdditionalGroup.HasValue, CObj(m_gTransactionAdditionalGroup), System.DBNull.Value)
        scCommand.Parameters(8).Value = If(m_strTransactionAdditionalStatus Is Nothing, System.DBNull.Value, CObj(m_strTransactionAdditionalStatus))
        scCommand.Parameters(9).Value = If(m_strTransactionAdditionalBinNo Is Nothing, System.DBNull.Value, CObj(m_strTransactionAdditionalBinNo))
        scCommand.Parameters(10).Value = If(m_decTransactionTemperature.HasValue, CObj(m_decTransactionTemperature), System.DBNull.Value)
        scCommand.Parameters(11).Value = If(m_dTransactionKillDate.HasValue, CObj(m_dTransactionKillDate), System.DBNull.Value)

    End Sub

    ''' <summary>
    ''' Same mapping as the insert, in the order CreateUpdate adds its parameters. Parameter 0 feeds
    ''' the WHERE clause rather than the SET list, so it selects which row changes.
    ''' </summary>
    Protected Sub SetParamsUpdate(scCommand As SqlClient.SqlCommand)
        scCommand.Parameters(0).Value = m_gTransactionAdditionalID
        scCommand.Parameters(1).Value = If(m_lngfldTransactionID.HasValue, CObj(m_lngfldTransactionID), System.DBNull.Value)
        scCommand.Parameters(2).Value = If(m_lngfldPalletLocationID.HasValue, CObj(m_lngfldPalletLocationID), System.DBNull.Value)
        scCommand.Parameters(3).Value = If(m_dCreatedDateTime.HasValue, CObj(m_dCreatedDateTime), System.DBNull.Value)
        scCommand.Parameters(4).Value = If(m_dModifiedDateTime.HasValue, CObj(m_dModifiedDateTime), System.DBNull.Value)
        scCommand.Parameters(5).Value = If(m_lngfldPreviousLocationID.HasValue, CObj(m_lngfldPreviousLocationID), System.DBNull.Value)
        scCommand.Parameters(6).Value = If(m_intfldOperatorCode.HasValue, CObj(m_intfldOperatorCode), System.DBNull.Value)
        scCommand.Parameters(7).Value = If(m_gTransactionAdditionalGroup.HasValue, CObj(m_gTransactionAdditionalGroup), System.DBNull.Value)
        scCommand.Parameters(8).Value = If(m_strTransactionAdditionalStatus Is Nothing, System.DBNull.Value, CObj(m_strTransactionAdditionalStatus))
        scCommand.Parameters(9).Value = If(m_strTransactionAdditionalBinNo Is Nothing, System.DBNull.Value, CObj(m_strTransactionAdditionalBinNo))
        scCommand.Parameters(10).Value = If(m_decTransactionTemperature.HasValue, CObj(m_decTransactionTemperature), System.DBNull.Value)
        scCommand.Parameters(11).Value = If(m_dTransactionKillDate.HasValue, CObj(m_dTransactionKillDate), System.DBNull.Value)

    End Sub

    ''' <summary>
    ''' The DELETE command from CreateDelete has a single parameter, at position 0.
    ''' </summary>
    Protected Sub SetParamsDelete(scCommand As SqlClient.SqlCommand)
        scCommand.Parameters(0).Value = m_gTransactionAdditionalID

    End Sub

    ''' <summary>
    ''' Fills one staging row in the layout from CreateBulkMergeTable: positions 0–11 in SELECT
    ''' order, then the __MODIFIED__ flag at 12. Position 12 holds the dirty flag, not IsNew, so a
    ''' new record that was never edited is staged with 0 and can be inserted but never updated.
    ''' </summary>
    Protected Sub SetRowMerge(drRow As DataRow)
        drRow(0) = m_gTransactionAdditionalID
        drRow(1) = If(m_lngfldTransactionID.HasValue, CObj(m_lngfldTransactionID), System.DBNull.Value)
        drRow(2) = If(m_lngfldPalletLocationID.HasValue, CObj(m_lngfldPalletLocationID), System.DBNull.Value)
        drRow(3) = If(m_dCreatedDateTime.HasValue, CObj(m_dCreatedDateTime), System.DBNull.Value)
        drRow(4) = If(m_dModifiedDateTime.HasValue, CObj(m_dModifiedDateTime), System.DBNull.Value)
        drRow(5) = If(m_lngfldPreviousLocationID.HasValue, CObj(m_lngfldPreviousLocationID), System.DBNull.Value)
        drRow(6) = If(m_intfldOperatorCode.HasValue, CObj(m_intfldOperatorCode), System.DBNull.Value)
        drRow(7) = If(m_gTransactionAdditionalGroup.HasValue, CObj(m_gTransactionAdditionalGroup), System.DBNull.Value)
        drRow(8) = If(m_strTransactionAdditionalStatus Is Nothing, System.DBNull.Value, CObj(m_strTransactionAdditionalStatus))
        drRow(9) = If(m_strTransactionAdditionalBinNo Is Nothing, System.DBNull.Value, CObj(m_strTransactionAdditionalBinNo))
        drRow(10) = If(m_decTransactionTemperature.HasValue, CObj(m_decTransactionTemperature), System.DBNull.Value)
        drRow(11) = If(m_dTransactionKillDate.HasValue, CObj(m_dTransactionKillDate), System.DBNull.Value)

        ' A loaded record whose ModifiedDateTime was set is staged with 1 and updated if its key
        ' matches. An untouched loaded record is staged with 0, and the MERGE leaves its row
        ' alone.
        drRow(12) = m_blnIsDirty
    End Sub

    ''' <summary>
    ''' The delete staging table has only the key column, so the key is the only value copied.
    ''' </summary>
    Protected Sub SetRowDelete(drRow As DataRow)
        drRow(0) = m_gTransactionAdditionalID

    End Sub

    ''' <summary>
    ''' Counts every row in TransactionAdditional. COUNT(*) returns an int, so CInt only unboxes it.
    ''' </summary>
    Public Shared Function GetCount(scConnection As SqlClient.SqlConnection, Optional stTransaction As SqlClient.SqlTransaction = Nothing) As Integer
        Using scCommand = CreateCount(Nothing, Nothing, scConnection, stTransaction)
            Return CInt(LoadFromScalar(scCommand))
        End Using
    End Function

    ''' <summary>
    ''' Loads every row with no filter and no sort, so the list comes back in whatever order SQL
    ''' Server returns.
    ''' </summary>
    Public Shared Function LoadAll(scConnection As SqlClient.SqlConnection, Optional stTransaction As SqlClient.SqlTransaction = Nothing) As List(Of DbPcsTransactionAdditional)
        Using scCommand = CreateSelect(Nothing, Nothing, Nothing, scConnection, stTransaction)
            Return LoadFromCommandList(scCommand)
        End Using
    End Function

    ''' <summary>
    ''' The key travels as a typed UniqueIdentifier parameter and is never spliced into the SQL
    ''' text. Returns Nothing when no row matches.
    ''' </summary>
    Public Shared Function LoadByID(gTransactionAdditionalID As Guid, scConnection As SqlClient.SqlConnection, Optional stTransaction As SqlClient.SqlTransaction = Nothing) As DbPcsTransactionAdditional
        Using scCommand = CreateSelect({"[TransactionAdditionalID] = @TransactionAdditionalID"}, {CreateParam("@TransactionAdditionalID", SqlDbType.UniqueIdentifier, gTransactionAdditionalID)}, Nothing, scConnection, stTransaction)
            Return LoadFromCommand(scCommand)
        End Using
    End Function

    ''' <summary>
    ''' Sends INSERT when the record is new, even if no property was set, and UPDATE when it is
    ''' loaded and dirty; otherwise it sends nothing. The flags are cleared only after
    ''' ExecuteNonQuery returns, so a failure leaves them unchanged and the save can be retried.
    ''' </summary>
    Public Sub Save(scConnection As SqlClient.SqlConnection, Optional stTransaction As SqlClient.SqlTransaction = Nothing)
        If m_blnIsNew Then
            Using scCommand = CreateInsert(scConnection, stTransaction)
                SetParamsInsert(scCommand)
                scCommand.ExecuteNonQuery()
                m_blnIsNew = False
                m_blnIsDirty = False
            End Using
        ElseIf m_blnIsDirty Then
            Using scCommand = CreateUpdate(scConnection, stTransaction)
                SetParamsUpdate(scCommand)
                ' The affected-row count is discarded, so an UPDATE that matches no row ends
                ' without an error and still clears the flags.
                scCommand.ExecuteNonQuery()
                m_blnIsNew = False
                m_blnIsDirty = False
            End Using
        End If
    End Sub

    ''' <summary>
    ''' A record that was never saved has no row, so nothing is sent. For a saved record the DELETE
    ''' runs by key, and IsNew and IsDirty are left as they were.
    ''' </summary>
    Public Sub Delete(scConnection As SqlClient.SqlConnection, Optional stTransaction As SqlClient.SqlTransaction = Nothing)
        If Not m_blnIsNew Then
            Using scCommand = CreateDelete(scConnection, stTransaction)
                SetParamsDelete(scCommand)
                scCommand.ExecuteNonQuery()
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Stages only records that are new or dirty, then merges with insert and update on and delete
    ''' off. Of 10 records where 2 are new and 3 were edited, 5 rows reach #Source, and the result
    ''' reports at most 2 inserts and 3 updates.
    ''' </summary>
    Public Shared Function Save(lstRecords As List(Of DbPcsTransactionAdditional), scConnection As SqlClient.SqlConnection, Optional stTransaction As SqlClient.SqlTransaction = Nothing) As Changes
        Dim lstDirtyRecords As New LinkedList(Of DbPcsTransactionAdditional)
        For Each oRecord In lstRecords
            If oRecord.m_blnIsNew OrElse oRecord.m_blnIsDirty Then
                lstDirtyRecords.AddLast(oRecord)
            End If
        Next
        Return BulkMerge(lstDirtyRecords.ToArray(), True, True, False, scConnection, stTransaction)
    End Function

    ''' <summary>
    ''' Stages every record with delete enabled, so any table row whose key is not in the list is
    ''' deleted; an empty list removes every row in the table. Unchanged records are staged with
    ''' __MODIFIED__ 0 and produce no update.
    ''' </summary>
    Public Shared Function Sync(lstRecords As List(Of DbPcsTransactionAdditional), scConnection As SqlClient.SqlConnection, Optional stTransaction As SqlClient.SqlTransaction = Nothing) As Changes
        Return BulkMerge(lstRecords.ToArray(), True, True, True, scConnection, stTransaction)
    End Function

    ''' <summary>
    ''' Deletes by key in one statement. The result is the number of rows SQL Server removed, so
    ''' keys that are not in the table do not count.
    ''' </summary>
    Public Shared Function Delete(lstRecords As List(Of DbPcsTransactionAdditional), scConnection As SqlClient.SqlConnection, Optional stTransaction As SqlClient.SqlTransaction = Nothing) As Integer
        Return BulkDelete(lstRecords.ToArray(), scConnection, stTransaction)
    End Function

    ''' <summary>
    ''' Shared pipeline for Save and Sync: create #Source, bulk-copy the records into it, run the
    ''' MERGE and count its actions, then drop #Source. The temp table belongs to the connection's
    ''' session, so every step must run in this order on the same open connection and within the
    ''' same transaction, if any.
    ''' </summary>
    Protected Shared Function BulkMerge(atRecords As DbPcsTransactionAdditional(), blnInsert As Boolean, blnUpdate As Boolean, blnDelete As Boolean, scConnection As SqlClient.SqlConnection, stTransaction As SqlClient.SqlTransaction) As Changes
        Dim tChanges As Changes
        Dim exError As Exception = Nothing
        ' Created outside the Try block: if the CREATE fails there is no table to drop, and the
        ' exception propagates directly.
        CreateMergeSourceTempTable(scConnection, stTransaction)
        Try
            UploadMergeRecordsToTemp(atRecords, scConnection, stTransaction)
            ' Nothing is passed as the partition list, so source and target rows match on the key
            ' alone.
            Using scCommand = CreateBulkMerge(blnInsert, blnUpdate, blnDelete, Nothing, scConnection, stTransaction)
                tChanges = ProcessMerge(atRecords, scCommand, scConnection, stTransaction)
            End Using
        Catch ex As Exception
            ' The exception is held rather than rethrown here, so the Finally block can decide
            ' whether to drop #Source before the error surfaces.
            exError = ex
        Finally
            ' The drop runs after success, or after a failure when no transaction was given. When
            ' a step fails under a caller's transaction, no further command is sent on it and
            ' #Source stays in place. Rolling that transaction back also undoes the CREATE TABLE.
            If exError Is Nothing OrElse stTransaction Is Nothing Then
                DropSourceTempTable(scConnection, stTransaction)
            End If
        End Try
        If exError IsNot Nothing Then
            ' The failure surfaces only after cleanup, and the flag reset below is skipped, so a
            ' retry stages the same records again.
            Throw exError
        End If
        ' Reached only on success. Every staged record is marked saved, including the unchanged
        ' records passed to Sync and records the MERGE did not touch.
        For Each oRecord In atRecords
            oRecord.m_blnIsNew = False
            oRecord.m_blnIsDirty = False
        Next
        Return tChanges
    End Function

    ''' <summary>
    ''' Same create, upload, execute and drop pattern as BulkMerge, but #Source holds only keys and
    ''' a joined DELETE follows. The records' flags are not changed.
    ''' </summary>
    Protected Shared Function BulkDelete(atRecords As DbPcsTransactionAdditional(), scConnection As SqlClient.SqlConnection, stTransaction As SqlClient.SqlTransaction) As Integer
        Dim intDeleted As Integer
        Dim exError As Exception = Nothing
        CreateDeleteSourceTempTable(scConnection, stTransaction)
        Try
            Using dtTable = CreateBulkDeleteTable()
                For Each oRecord In atRecords
                    Dim drRow = dtTable.NewRow()
                    oRecord.SetRowDelete(drRow)
                    dtTable.Rows.Add(drRow)
                Next
                ' Runs inside the caller's transaction when one is given, so a rollback also
                ' removes the copied keys.
                Using sbcCopy As New SqlClient.SqlBulkCopy(scConnection, SqlClient.SqlBulkCopyOptions.Default, stTransaction)
                    sbcCopy.DestinationTableName = "#Source"
                    For Each dcColumn As DataColumn In dtTable.Columns
                        sbcCopy.ColumnMappings.Add(New SqlClient.SqlBulkCopyColumnMapping(dcColumn.ColumnName, dcColumn.ColumnName))
                    Next
                    sbcCopy.WriteToServer(dtTable)
                End Using
            End Using
            Using scCommand = CreateBulkDelete(scConnection, stTransaction)
                ' Returns the number of table rows the join deleted. With keys A, A and B where
                ' only A exists, the count is 1.
                intDeleted = scCommand.ExecuteNonQuery()
            End Using
        Catch ex As Exception
            exError = ex
        Finally
            If exError Is Nothing OrElse stTransaction Is Nothing Then
                DropSourceTempTable(scConnection, stTransaction)
            End If
        End Try
        If exError IsNot Nothing Then
            Throw exError
        End If
        Return intDeleted
    End Function

    ''' <summary>
    ''' Reads the rows that the MERGE's SELECT returns, one per affected target row, and tallies
    ''' them by action text. Output rows INSERT, INSERT, UPDATE give Changes(2, 1, 0) with a Total
    ''' of 3.
    ''' </summary>
    Protected Shared Function ProcessMerge(atRecords As DbPcsTransactionAdditional(), scMerge As SqlClient.SqlCommand, scConnection As SqlClient.SqlConnection, stTransaction As SqlClient.SqlTransaction) As Changes
        Dim intInserted, intUpdated, intDeleted As Integer
        Using drReader = scMerge.ExecuteReader()
            Try
                While drReader.Read()
                    ' $action yields upper-case INSERT, UPDATE or DELETE. Lowering the text makes
                    ' the match case-independent, and any other text is ignored.
                    Select Case CStr(drReader(0)).ToLower()
                        Case "insert"
                            intInserted += 1
                        Case "update"
                            intUpdated += 1
                        Case "delete"
                            intDeleted += 1
                    End Select
                End While
            Finally
                drReader.Close()
            End Try
        End Using
        Return New Changes(intInserted, intUpdated, intDeleted)
    End Function

    ''' <summary>
    ''' Builds an in-memory DataTable with one row per record, in array order, and bulk-copies it
    ''' into #Source. The DataTable has no __RecordIndex__ column, so the server fills it from the
    ''' IDENTITY(0, 1) definition.
    ''' </summary>
    Protected Shared Sub UploadMergeRecordsToTemp(atRecords As DbPcsTransactionAdditional(), scConnection As SqlClient.SqlConnection, stTransaction As SqlClient.SqlTransaction)
        Using dtTable = CreateBulkMergeTable()
            For Each oRecord In atRecords
                Dim drRow = dtTable.NewRow()
                oRecord.SetRowMerge(drRow)
                dtTable.Rows.Add(drRow)
            Next
            ' Mapping by name is required. #Source has the extra __RecordIndex__ column at
            ' position 12, so positional pairing would send the DataTable's __MODIFIED__ value,
            ' also at position 12, to __RecordIndex__ instead of its own column.
            Using sbcCopy As New SqlClient.SqlBulkCopy(scConnection, SqlClient.SqlBulkCopyOptions.Default, stTransaction)
                sbcCopy.DestinationTableName = "#Source"
                For Each dcColumn As DataColumn In dtTable.Columns
                    sbcCopy.ColumnMappings.Add(New SqlClient.SqlBulkCopyColumnMapping(dcColumn.ColumnName, dcColumn.ColumnName))
                Next
                sbcCopy.WriteToServer(dtTable)
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Merge staging table: the 12 data columns, then __RecordIndex__ numbered from 0 and returned
    ''' in the MERGE output, then the NOT NULL __MODIFIED__ flag. The # prefix makes it a local temp
    ''' table seen only by this connection's session. Other connections never collide with it, but a
    ''' second CREATE on the same connection fails while one exists.
    ''' </summary>
    Protected Shared Sub CreateMergeSourceTempTable(scConnection As SqlClient.SqlConnection, stTransaction As SqlClient.SqlTransaction)
        Dim strQuery As String = "CREATE TABLE [#Source] ([TransactionAdditionalID] UNIQUEIDENTIFIER, [fldTransactionID] BIGINT, [fldPalletLocationID] BIGINT, [CreatedDateTime] DATETIME, [ModifiedDateTime] DATETIME, [fldPreviousLocationID] BIGINT, [fldOperatorCode] INT, [TransactionAdditionalGroup] UNIQUEIDENTIFIER, [TransactionAdditionalStatus] NVARCHAR(MAX), [TransactionAdditionalBinNo] NVARCHAR(MAX), [TransactionTemperature] DECIMAL(29,9), [TransactionKillDate] DATETIME, [__RecordIndex__] BIGINT IDENTITY(0, 1), [__MODIFIED__] BIT NOT NULL)"
        Using scCommand As New SqlClient.SqlCommand(strQuery, scConnection, stTransaction)
            scCommand.CommandTimeout = SQLTIMEOUT
            scCommand.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Key-only staging table for BulkDelete under the same #Source name, so a merge and a delete
    ''' cannot be staged at the same time on one connection.
    ''' </summary>
    Protected Shared Sub CreateDeleteSourceTempTable(scConnection As SqlClient.SqlConnection, stTransaction As SqlClient.SqlTransaction)
        Dim strQuery As String = "CREATE TABLE [#Source] ([TransactionAdditionalID] UNIQUEIDENTIFIER)"
        Using scCommand As New SqlClient.SqlCommand(strQuery, scConnection, stTransaction)
            scCommand.CommandTimeout = SQLTIMEOUT
            scCommand.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Serves both staging layouts, since they share the name #Source.
    ''' </summary>
    Protected Shared Sub DropSourceTempTable(scConnection As SqlClient.SqlConnection, stTransaction As SqlClient.SqlTransaction)
        Dim strQuery As String = "DROP TABLE [#Source]"
        Using scCommand As New SqlClient.SqlCommand(strQuery, scConnection, stTransaction)
            scCommand.CommandTimeout = SQLTIMEOUT
            scCommand.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Column names and order must match #Source. The bulk-copy mappings are built from these
    ''' names, and SetRowMerge writes by these positions, with the flag last at 12.
    ''' </summary>
    Protected Shared Function CreateBulkMergeTable() As DataTable
        Dim dtTable As New DataTable("TransactionAdditional")
        dtTable.Columns.Add("TransactionAdditionalID", GetType(Guid))
        dtTable.Columns.Add("fldTransactionID", GetType(Long))
        dtTable.Columns.Add("fldPalletLocationID", GetType(Long))
        dtTable.Columns.Add("CreatedDateTime", GetType(DateTime))
        dtTable.Columns.Add("ModifiedDateTime", GetType(DateTime))
        dtTable.Columns.Add("fldPreviousLocationID", GetType(Long))
        dtTable.Columns.Add("fldOperatorCode", GetType(Integer))
        dtTable.Columns.Add("TransactionAdditionalGroup", GetType(Guid))
        dtTable.Columns.Add("TransactionAdditionalStatus", GetType(String))
        dtTable.Columns.Add("TransactionAdditionalBinNo", GetType(String))
        dtTable.Columns.Add("TransactionTemperature", GetType(Decimal))
        dtTable.Columns.Add("TransactionKillDate", GetType(DateTime))
        ' Maps to the BIT __MODIFIED__ column. SetRowMerge sets this column on every row it fills,
        ' as the NOT NULL constraint requires.
        dtTable.Columns.Add(BULK_MERGE_MODIFIED_FLAG_FIELD, GetType(Boolean))
        Return dtTable
    End Function

    ''' <summary>
    ''' Key-only layout, used by BulkDelete and filled by SetRowDelete.
    ''' </summary>
    Protected Shared Function CreateBulkDeleteTable() As DataTable
        Dim dtTable As New DataTable("TransactionAdditional")
        dtTable.Columns.Add("TransactionAdditionalID", GetType(Guid))
        Return dtTable
    End Function

    Protected Shared Function LoadFromScalar(scCommand As SqlClient.SqlCommand) As Object
        Return scCommand.ExecuteScalar()
    End Function

    ''' <summary>
    ''' Takes only the first row; further rows are left unread and discarded when the reader closes.
    ''' Returns Nothing when the result is empty.
    ''' </summary>
    Protected Shared Function LoadFromCommand(scCommand As SqlClient.SqlCommand) As DbPcsTransactionAdditional
        Dim oRecord As DbPcsTransactionAdditional = Nothing
        Using drReader = scCommand.ExecuteReader()
            Try
                If drReader.Read() Then
                    oRecord = New DbPcsTransactionAdditional(drReader)
                End If
            Finally
                drReader.Close()
            End Try
        End Using
        Return oRecord
    End Function

    ''' <summary>
    ''' Builds one instance per row through the positional constructor, so the command must select
    ''' its columns in CreateSelect's order.
    ''' </summary>
    Protected Shared Function LoadFromCommandList(scCommand As SqlClient.SqlCommand) As List(Of DbPcsTransactionAdditional)
        Dim lstRecords As New List(Of DbPcsTransactionAdditional)
        Using drReader = scCommand.ExecuteReader()
            Try
                While drReader.Read()
                    lstRecords.Add(New DbPcsTransactionAdditional(drReader))
                End While
            Finally
                drReader.Close()
            End Try
        End Using
        Return lstRecords
    End Function

    ''' <summary>
    ''' The type is fixed here rather than inferred from the value, and the value stays out of the
    ''' SQL text.
    ''' </summary>
    Protected Shared Function CreateParam(strName As String, sdtType As SqlDbType, objValue As Object) As SqlClient.SqlParameter
        Return New SqlClient.SqlParameter(strName, sdtType) With {.Value = objValue}
    End Function

    Protected Shared Function CreateCount(astrWhere As String(), aspParams As SqlClient.SqlParameter(), scConnection As SqlClient.SqlConnection, stTransaction As SqlClient.SqlTransaction) As SqlClient.SqlCommand
        Dim strQuery = "SELECT COUNT(*)" & vbCrLf &
                       "FROM [TransactionAdditional]"
        If astrWhere IsNot Nothing AndAlso astrWhere.Length > 0 Then
            strQuery &= vbCrLf & "WHERE (" & String.Join(")" & vbCrLf & "AND (", astrWhere) & ")"
        End If
        Dim scCommand As New SqlClient.SqlCommand(strQuery, scConnection, stTransaction)
        scCommand.CommandTimeout = SQLTIMEOUT
        If aspParams IsNot Nothing AndAlso aspParams.Length > 0 Then
            scCommand.Parameters.AddRange(aspParams)
        End If
        Return scCommand
    End Function

    ''' <summary>
    ''' Convenience overload that passes -1, which means no row limit.
    ''' </summary>
    Protected Shared Function CreateSelect(astrWhere As String(), aspParams As SqlClient.SqlParameter(), astrSort As String(), scConnection As SqlClient.SqlConnection, stTransaction As SqlClient.SqlTransaction) As SqlClient.SqlCommand
        Return CreateSelect(astrWhere, aspParams, astrSort, -1, scConnection, stTransaction)
    End Function

    ''' <summary>
    ''' A limit below zero emits a plain SELECT; zero or more emits TOP (n), so 5 gives SELECT TOP
    ''' (5) and 0 returns no rows. Sort entries are raw ORDER BY terms joined with commas. Without a
    ''' sort, TOP picks an unspecified set of rows.
    ''' </summary>
    Protected Shared Function CreateSelect(astrWhere As String(), aspParams As SqlClient.SqlParameter(), astrSort As String(), intLimit As Integer, scConnection As SqlClient.SqlConnection, stTransaction As SqlClient.SqlTransaction) As SqlClient.SqlCommand
        Dim strQuery As String
        If intLimit < 0 Then
            strQuery = "SELECT "
        Else
            strQuery = "SELECT TOP (" & intLimit & ") "
        End If
        ' This column order is the contract that the positional constructor reads and that
        ' EscapedSelectFields mirrors.
        strQuery &= "[TransactionAdditionalID], [fldTransactionID], [fldPalletLocationID], [CreatedDateTime], [ModifiedDateTime], [fldPreviousLocationID], [fldOperatorCode], [TransactionAdditionalGroup], [TransactionAdditionalStatus], [TransactionAdditionalBinNo], [TransactionTemperature], [TransactionKillDate]" & vbCrLf &
                    "FROM [TransactionAdditional]"
        If astrWhere IsNot Nothing AndAlso astrWhere.Length > 0 Then
            strQuery &= vbCrLf & "WHERE (" & String.Join(")" & vbCrLf & "AND (", astrWhere) & ")"
        End If
        If astrSort IsNot Nothing AndAlso astrSort.Length > 0 Then
            strQuery &= vbCrLf & "ORDER BY " & String.Join(", ", astrSort)
        End If
        Dim scCommand As New SqlClient.SqlCommand(strQuery, scConnection, stTransaction)
        scCommand.CommandTimeout = SQLTIMEOUT
        If aspParams IsNot Nothing AndAlso aspParams.Length > 0 Then
            scCommand.Parameters.AddRange(aspParams)
        End If
        Return scCommand
    End Function

    ''' <summary>
    ''' Parameters are added without values, in the exact order SetParamsInsert fills them by index.
    ''' Adding or moving one here shifts every later index.
    ''' </summary>
    Protected Shared Function CreateInsert(scConnection As SqlClient.SqlConnection, stTransaction As SqlClient.SqlTransaction) As SqlClient.SqlCommand
        Dim strQuery As String = "INSERT INTO [TransactionAdditional] ([TransactionAdditionalID], [fldTransactionID], [fldPalletLocationID], [CreatedDateTime], [ModifiedDateTime], [fldPreviousLocationID], [fldOperatorCode], [TransactionAdditionalGroup], [TransactionAdditionalStatus], [TransactionAdditionalBinNo], [TransactionTemperature], [TransactionKillDate])" & vbCrLf &
                                 "VALUES (@TransactionAdditionalID, @fldTransactionID, @fldPalletLocationID, @CreatedDateTime, @ModifiedDateTime, @fldPreviousLocationID, @fldOperatorCode, @TransactionAdditionalGroup, @TransactionAdditionalStatus, @TransactionAdditionalBinNo, @TransactionTemperature, @TransactionKillDate)"
        Dim scCommand As New SqlClient.SqlCommand(strQuery, scConnection, stTransaction)
        scCommand.CommandTimeout = SQLTIMEOUT
        scCommand.Parameters.Add("@TransactionAdditionalID", SqlDbType.UniqueIdentifier)
        scCommand.Parameters.Add("@fldTransactionID", SqlDbType.BigInt)
        scCommand.Parameters.Add("@fldPalletLocationID", SqlDbType.BigInt)
        scCommand.Parameters.Add("@CreatedDateTime", SqlDbType.DateTime)
        scCommand.Parameters.Add("@ModifiedDateTime", SqlDbType.DateTime)
        scCommand.Parameters.Add("@fldPreviousLocationID", SqlDbType.BigInt)
        scCommand.Parameters.Add("@fldOperatorCode", SqlDbType.Int)
        scCommand.Parameters.Add("@TransactionAdditionalGroup", SqlDbType.UniqueIdentifier)
        ' No size is given, so the client sizes each NVarChar parameter from the value assigned to
        ' it.
        scCommand.Parameters.Add("@TransactionAdditionalStatus", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@TransactionAdditionalBinNo", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@TransactionTemperature", SqlDbType.Decimal)
        scCommand.Parameters.Add("@TransactionKillDate", SqlDbType.DateTime)
        Return scCommand
    End Function

    ''' <summary>
    ''' The key is parameter 0 but appears only in WHERE. Every other column is overwritten with
    ''' whatever the object holds, CreatedDateTime included.
    ''' </summary>
    Protected Shared Function CreateUpdate(scConnection As SqlClient.SqlConnection, stTransaction As SqlClient.SqlTransaction) As SqlClient.SqlCommand
        Dim strQuery As String = "UPDATE [TransactionAdditional]" & vbCrLf &
                                 "SET [fldTransactionID] = @fldTransactionID, [fldPalletLocationID] = @fldPalletLocationID, [CreatedDateTime] = @CreatedDateTime, [ModifiedDateTime] = @ModifiedDateTime, [fldPreviousLocationID] = @fldPreviousLocationID, [fldOperatorCode] = @fldOperatorCode, [TransactionAdditionalGroup] = @TransactionAdditionalGroup, [TransactionAdditionalStatus] = @TransactionAdditionalStatus, [TransactionAdditionalBinNo] = @TransactionAdditionalBinNo, [TransactionTemperature] = @TransactionTemperature, [TransactionKillDate] = @TransactionKillDate" & vbCrLf &
                                 "WHERE ([TransactionAdditionalID] = @TransactionAdditionalID)"
        Dim scCommand As New SqlClient.SqlCommand(strQuery, scConnection, stTransaction)
        scCommand.CommandTimeout = SQLTIMEOUT
        scCommand.Parameters.Add("@TransactionAdditionalID", SqlDbType.UniqueIdentifier)
        scCommand.Parameters.Add("@fldTransactionID", SqlDbType.BigInt)
        scCommand.Parameters.Add("@fldPalletLocationID", SqlDbType.BigInt)
        scCommand.Parameters.Add("@CreatedDateTime", SqlDbType.DateTime)
        scCommand.Parameters.Add("@ModifiedDateTime", SqlDbType.DateTime)
        scCommand.Parameters.Add("@fldPreviousLocationID", SqlDbType.BigInt)
        scCommand.Parameters.Add("@fldOperatorCode", SqlDbType.Int)
        scCommand.Parameters.Add("@TransactionAdditionalGroup", SqlDbType.UniqueIdentifier)
        scCommand.Parameters.Add("@TransactionAdditionalStatus", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@TransactionAdditionalBinNo", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@TransactionTemperature", SqlDbType.Decimal)
        scCommand.Parameters.Add("@TransactionKillDate", SqlDbType.DateTime)
        Return scCommand
    End Function

    ''' <summary>
    ''' Deletes by exact key; the single parameter is filled by SetParamsDelete.
    ''' </summary>
    Protected Shared Function CreateDelete(scConnection As SqlClient.SqlConnection, stTransaction As SqlClient.SqlTransaction) As SqlClient.SqlCommand
        Dim strQuery As String = "DELETE FROM [TransactionAdditional]" & vbCrLf &
                                 "WHERE [TransactionAdditionalID] = @TransactionAdditionalID"
        Dim scCommand As New SqlClient.SqlCommand(strQuery, scConnection, stTransaction)
        scCommand.CommandTimeout = SQLTIMEOUT
        scCommand.Parameters.Add("@TransactionAdditionalID", SqlDbType.UniqueIdentifier)
        Return scCommand
    End Function

    ''' <summary>
    ''' Builds one batch: declare a table variable for the output, MERGE #Source into
    ''' TransactionAdditional, then SELECT the captured rows so a reader can consume them. The three
    ''' flags switch the insert, delete and update branches independently. When partition fields are
    ''' given, the match additionally requires their columns to agree; the callers here pass
    ''' Nothing.
    ''' </summary>
    Protected Shared Function CreateBulkMerge(blnInsert As Boolean, blnUpdate As Boolean, blnDelete As Boolean, astrPartitionFields As String(), scConnection As SqlClient.SqlConnection, stTransaction As SqlClient.SqlTransaction) As SqlClient.SqlCommand
        ' The ON test also pairs a NULL key in #Source with a NULL key in the target, since a
        ' plain = never matches NULLs; non-NULL keys match by equality. SQL Server raises an error
        ' when two source rows with the same key both reach the update branch for one target row.
        Dim strQuery As String = "DECLARE @Output TABLE([__Action__] NVARCHAR(10), [__RecordIndex__] BIGINT);" & vbCrLf &
                                 "MERGE INTO [TransactionAdditional] AS d" & vbCrLf &
                                 "USING [#Source] AS s" & vbCrLf &
                                 "ON (((d.[TransactionAdditionalID] IS NOT NULL AND s.[TransactionAdditionalID] IS NOT NULL AND d.[TransactionAdditionalID] = s.[TransactionAdditionalID]) OR (d.[TransactionAdditionalID] IS NULL AND s.[TransactionAdditionalID] IS NULL)))" & vbCrLf
        If astrPartitionFields IsNot Nothing AndAlso astrPartitionFields.Length > 0 Then
            strQuery &= "AND (" & String.Join(") AND (", astrPartitionFields.Select(Function(strField) "d." & EscapeSqlName(strField) & " = s." & EscapeSqlName(strField)).ToArray()) & ")" & vbCrLf
        End If
        ' Insert branch: any source row without a matching target row is inserted with all 12
        ' columns, key included.
        If blnInsert Then
            strQuery &= "WHEN NOT MATCHED BY TARGET" & vbCrLf
            strQuery &= "    THEN INSERT ([TransactionAdditionalID], [fldTransactionID], [fldPalletLocationID], [CreatedDateTime], [ModifiedDateTime], [fldPreviousLocationID], [fldOperatorCode], [TransactionAdditionalGroup], [TransactionAdditionalStatus], [TransactionAdditionalBinNo], [TransactionTemperature], [TransactionKillDate])" & vbCrLf
            strQuery &= "    VALUES (s.[TransactionAdditionalID], s.[fldTransactionID], s.[fldPalletLocationID], s.[CreatedDateTime], s.[ModifiedDateTime], s.[fldPreviousLocationID], s.[fldOperatorCode], s.[TransactionAdditionalGroup], s.[TransactionAdditionalStatus], s.[TransactionAdditionalBinNo], s.[TransactionTemperature], s.[TransactionKillDate])" & vbCrLf
        End If
        ' Delete branch: target rows with no matching source row are deleted. Without partition
        ' fields, that covers every such row in the whole table.
        If blnDelete Then
            If astrPartitionFields IsNot Nothing AndAlso astrPartitionFields.Length > 0 Then
                strQuery &= "WHEN NOT MATCHED BY SOURCE AND (" & String.Join(") AND (", astrPartitionFields.Select(Function(strField) "d." & EscapeSqlName(strField) & " = @" & strField).ToArray()) & ")" & vbCrLf
            Else
                strQuery &= "WHEN NOT MATCHED BY SOURCE" & vbCrLf
            End If
            strQuery &= "    THEN DELETE" & vbCrLf
        End If
        ' Update branch: fires only for matched rows staged with __MODIFIED__ = 1. The unqualified
        ' name resolves to #Source, the only side with that column. A matched row staged with 0
        ' produces no action and no output row.
        If blnUpdate Then
            strQuery &= "WHEN MATCHED AND " & EscapeSqlName(BULK_MERGE_MODIFIED_FLAG_FIELD) & " = 1" & vbCrLf
            strQuery &= "    THEN UPDATE SET d.[fldTransactionID] = s.[fldTransactionID], d.[fldPalletLocationID] = s.[fldPalletLocationID], d.[CreatedDateTime] = s.[CreatedDateTime], d.[ModifiedDateTime] = s.[ModifiedDateTime], d.[fldPreviousLocationID] = s.[fldPreviousLocationID], d.[fldOperatorCode] = s.[fldOperatorCode], d.[TransactionAdditionalGroup] = s.[TransactionAdditionalGroup], d.[TransactionAdditionalStatus] = s.[TransactionAdditionalStatus], d.[TransactionAdditionalBinNo] = s.[TransactionAdditionalBinNo], d.[TransactionTemperature] = s.[TransactionTemperature], d.[TransactionKillDate] = s.[TransactionKillDate]" & vbCrLf
        End If
        ' One output row per affected target row: the action name plus s.__RecordIndex__, which is
        ' NULL for deletions because they have no source row. ProcessMerge reads only column 0.
        strQuery &= "OUTPUT $action, s.[__RecordIndex__] INTO @Output;" & vbCrLf
        strQuery &= "SELECT * FROM @Output"
        Return New SqlClient.SqlCommand(strQuery, scConnection, stTransaction) With {.CommandTimeout = SQLTIMEOUT}
    End Function

    ''' <summary>
    ''' Deletes every table row whose key appears in the key-only #Source, using the same NULL-aware
    ''' key match as the MERGE.
    ''' </summary>
    Protected Shared Function CreateBulkDelete(scConnection As SqlClient.SqlConnection, stTransaction As SqlClient.SqlTransaction) As SqlClient.SqlCommand
        Dim strQuery As String = "DELETE d" & vbCrLf &
                                 "FROM [TransactionAdditional] d" & vbCrLf &
                                 "INNER JOIN [#Source] s ON (((d.[TransactionAdditionalID] IS NOT NULL AND s.[TransactionAdditionalID] IS NOT NULL AND d.[TransactionAdditionalID] = s.[TransactionAdditionalID]) OR (d.[TransactionAdditionalID] IS NULL AND s.[TransactionAdditionalID] IS NULL)))"
        Return New SqlClient.SqlCommand(strQuery, scConnection, stTransaction) With {.CommandTimeout = SQLTIMEOUT}
    End Function

    ''' <summary>
    ''' Wraps a name in brackets and doubles any closing bracket inside it, so a]b becomes [a]]b].
    ''' </summary>
    Protected Shared Function EscapeSqlName(strName As String) As String
        Return "[" & strName.Replace("]", "]]") & "]"
    End Function

    ''' <summary>
    ''' True for objects from the parameterless constructor until the first successful Save,
    ''' SaveAsync or bulk merge. Objects built from a reader report False.
    ''' </summary>
    Public ReadOnly Property IsNew As Boolean
        Get
            Return m_blnIsNew
        End Get
    End Property

    ''' <summary>
    ''' Reports pending edits. It is set only by a property setter whose value changes, never by
    ''' construction.
    ''' </summary>
    Public ReadOnly Property IsDirty As Boolean
        Get
            Return m_blnIsDirty
        End Get
    End Property

    ''' <summary>
    ''' Records each column's position in a reader by case-insensitive name lookup. It is computed
    ''' once per result set and reused for every row passed to the Ordinals constructor. A position
    ''' of -1 means the column is absent.
    ''' </summary>
    Public NotInheritable Class Ordinals
        Public FieldTransactionAdditionalID As Integer
        Public FieldfldTransactionID As Integer
        Public FieldfldPalletLocationID As Integer
        Public FieldCreatedDateTime As Integer
        Public FieldModifiedDateTime As Integer
        Public FieldfldPreviousLocationID As Integer
        Public FieldfldOperatorCode As Integer
        Public FieldTransactionAdditionalGroup As Integer
        Public FieldTransactionAdditionalStatus As Integer
        Public FieldTransactionAdditionalBinNo As Integer
        Public FieldTransactionTemperature As Integer
        Public FieldTransactionKillDate As Integer

        Public Sub New(drReader As SqlClient.SqlDataReader, Optional strFieldPrefix As String = Nothing)
            Dim lstColumns As New List(Of String)

            ' Names are lowered once here, so the lookups below ignore the column's case. When
            ' names repeat, IndexOf returns the first position.
            For i = 0 To drReader.FieldCount - 1
                lstColumns.Add(drReader.GetName(i).ToLower())
            Next

            ' The prefix is concatenated without being lowered, so it must be given in lower case.
            ' The prefix "ta_" finds a column named TA_TransactionAdditionalID, because that name
            ' lowers to "ta_transactionadditionalid"; the prefix "TA_" would find nothing and
            ' yield -1.
            FieldTransactionAdditionalID = lstColumns.IndexOf((If(strFieldPrefix, String.Empty) + "transactionadditionalid"))
            FieldfldTransactionID = lstColumns.IndexOf((If(strFieldPrefix, String.Empty) + "fldtransactionid"))
            FieldfldPalletLocationID = lstColumns.IndexOf((If(strFieldPrefix, String.Empty) + "fldpalletlocationid"))
            FieldCreatedDateTime = lstColumns.IndexOf((If(strFieldPrefix, String.Empty) + "createddatetime"))
            FieldModifiedDateTime = lstColumns.IndexOf((If(strFieldPrefix, String.Empty) + "modifieddatetime"))
            FieldfldPreviousLocationID = lstColumns.IndexOf((If(strFieldPrefix, String.Empty) + "fldpreviouslocationid"))
            FieldfldOperatorCode = lstColumns.IndexOf((If(strFieldPrefix, String.Empty) + "fldoperatorcode"))
            FieldTransactionAdditionalGroup = lstColumns.IndexOf((If(strFieldPrefix, String.Empty) + "transactionadditionalgroup"))
            FieldTransactionAdditionalStatus = lstColumns.IndexOf((If(strFieldPrefix, String.Empty) + "transactionadditionalstatus"))
            FieldTransactionAdditionalBinNo = lstColumns.IndexOf((If(strFieldPrefix, String.Empty) + "transactionadditionalbinno"))
            FieldTransactionTemperature = lstColumns.IndexOf((If(strFieldPrefix, String.Empty) + "transactiontemperature"))
            FieldTransactionKillDate = lstColumns.IndexOf((If(strFieldPrefix, String.Empty) + "transactionkilldate"))

        End Sub
    End Class

    ''' <summary>
    ''' Result of a bulk merge: counts taken from the MERGE output, with Total as their sum.
    ''' </summary>
    Public Structure Changes
        Public Total As Integer
        Public Inserted As Integer
        Public Updated As Integer
        Public Deleted As Integer

        ''' <summary>
        ''' New Changes(3, 2, 1) gives Inserted 3, Updated 2, Deleted 1 and Total 6.
        ''' </summary>
        Public Sub New(intInserted As Integer, intUpdated As Integer, intDeleted As Integer)
            Total = intInserted + intUpdated + intDeleted
            Inserted = intInserted
            Updated = intUpdated
            Deleted = intDeleted
        End Sub
    End Structure

    ''' <summary>
    ''' Async twin of CreateDeleteSourceTempTable, with the same statement and the same
    ''' one-#Source-per-connection limit.
    ''' </summary>
    Protected Shared Async Function CreateDeleteSourceTempTableAsync(scConnection As SqlClient.SqlConnection, stTransaction As SqlClient.SqlTransaction) As Task
        Dim strQuery As String = "CREATE TABLE [#Source] ([TransactionAdditionalID] UNIQUEIDENTIFIER)"
        Using scCommand As New SqlClient.SqlCommand(strQuery, scConnection, stTransaction)
            scCommand.CommandTimeout = SQLTIMEOUT
            Await scCommand.ExecuteNonQueryAsync()
        End Using
    End Function

    ''' <summary>
    ''' Async twin of DropSourceTempTable. The async bulk methods here still call the synchronous
    ''' version from their Finally blocks.
    ''' </summary>
    Protected Shared Async Function DropSourceTempTableAsync(scConnection As SqlClient.SqlConnection, stTransaction As SqlClient.SqlTransaction) As Task
        Dim strQuery As String = "DROP TABLE [#Source]"
        Using scCommand As New SqlClient.SqlCommand(strQuery, scConnection, stTransaction)
            scCommand.CommandTimeout = SQLTIMEOUT
            Await scCommand.ExecuteNonQueryAsync()
        End Using
    End Function

    ''' <summary>
    ''' ExecuteScalar returns the first column of the first row, or Nothing when the result is
    ''' empty.
    ''' </summary>
    Protected Shared Async Function LoadFromScalarAsync(scCommand As SqlClient.SqlCommand) As Task(Of Object)
        Return Await scCommand.ExecuteScalarAsync()
    End Function

    ''' <summary>
    ''' Async form of LoadFromCommand: first row only, Nothing when there are no rows.
    ''' </summary>
    Protected Shared Async Function LoadFromCommandAsync(scCommand As SqlClient.SqlCommand) As Task(Of DbPcsTransactionAdditional)
        Dim oRecord As DbPcsTransactionAdditional = Nothing
        Using drReader = Await scCommand.ExecuteReaderAsync()
            Try
                If Await drReader.ReadAsync() Then
                    oRecord = New DbPcsTransactionAdditional(drReader)
                End If
            Finally
                drReader.Close()
            End Try
        End Using
        Return oRecord
    End Function

    ''' <summary>
    ''' Async form of LoadFromCommandList, with the same positional column contract.
    ''' </summary>
    Protected Shared Async Function LoadFromCommandListAsync(scCommand As SqlClient.SqlCommand) As Task(Of List(Of DbPcsTransactionAdditional))
        Dim lstRecords As New List(Of DbPcsTransactionAdditional)
        Using drReader = Await scCommand.ExecuteReaderAsync()
            Try
                While Await drReader.ReadAsync()
                    lstRecords.Add(New DbPcsTransactionAdditional(drReader))
                End While
            Finally
                drReader.Close()
            End Try
        End Using
        Return lstRecords
    End Function

    ''' <summary>
    ''' Filters on fldTransactionID without an ORDER BY, so when several rows share that ID the one
    ''' returned is unspecified. Returns Nothing when none match.
    ''' </summary>
    Public Shared Async Function LoadByTransactionIDAsync(lngTransactionID As Long, scConnection As SqlClient.SqlConnection, Optional stTransaction As SqlClient.SqlTransaction = Nothing) As Task(Of DbPcsTransactionAdditional)
        Using scCommand = CreateSelect({"[fldTransactionID] = @fldTransactionID"}, {CreateParam("@fldTransactionID", SqlDbType.BigInt, lngTransactionID)}, Nothing, scConnection, stTransaction)
            Return Await LoadFromCommandAsync(scCommand)
        End Using
    End Function

    ''' <summary>
    ''' Same COUNT(*) over the whole table as GetCount.
    ''' </summary>
    Public Shared Async Function GetCountAsync(scConnection As SqlClient.SqlConnection, Optional stTransaction As SqlClient.SqlTransaction = Nothing) As Task(Of Integer)
        Using scCommand = CreateCount(Nothing, Nothing, scConnection, stTransaction)
            Return CInt(Await LoadFromScalarAsync(scCommand))
        End Using
    End Function

    Public Shared Async Function LoadAllAsync(scConnection As SqlClient.SqlConnection, Optional stTransaction As SqlClient.SqlTransaction = Nothing) As Task(Of List(Of DbPcsTransactionAdditional))
        Using scCommand = CreateSelect(Nothing, Nothing, Nothing, scConnection, stTransaction)
            Return Await LoadFromCommandListAsync(scCommand)
        End Using
    End Function

    ''' <summary>
    ''' Async form of LoadByID, with the same typed key parameter and a Nothing result when no row
    ''' matches.
    ''' </summary>
    Public Shared Async Function LoadByIDAsync(gTransactionAdditionalID As Guid, scConnection As SqlClient.SqlConnection, Optional stTransaction As SqlClient.SqlTransaction = Nothing) As Task(Of DbPcsTransactionAdditional)
        Using scCommand = CreateSelect({"[TransactionAdditionalID] = @TransactionAdditionalID"}, {CreateParam("@TransactionAdditionalID", SqlDbType.UniqueIdentifier, gTransactionAdditionalID)}, Nothing, scConnection, stTransaction)
            Return Await LoadFromCommandAsync(scCommand)
        End Using
    End Function

    ''' <summary>
    ''' Same choice as Save: insert for a new record, update for a loaded dirty one, otherwise
    ''' nothing. The flags are cleared only after the awaited statement completes.
    ''' </summary>
    Public Async Function SaveAsync(scConnection As SqlClient.SqlConnection, Optional stTransaction As SqlClient.SqlTransaction = Nothing) As Task
        If m_blnIsNew Then
            Using scCommand = CreateInsert(scConnection, stTransaction)
                SetParamsInsert(scCommand)
                Await scCommand.ExecuteNonQueryAsync()
                m_blnIsNew = False
                m_blnIsDirty = False
            End Using
        ElseIf m_blnIsDirty Then
            Using scCommand = CreateUpdate(scConnection, stTransaction)
                SetParamsUpdate(scCommand)
                Await scCommand.ExecuteNonQueryAsync()
                m_blnIsNew = False
                m_blnIsDirty = False
            End Using
        End If
    End Function

    ''' <summary>
    ''' Same as Delete: an unsaved record sends nothing, and the flags stay as they are.
    ''' </summary>
    Public Async Function DeleteAsync(scConnection As SqlClient.SqlConnection, Optional stTransaction As SqlClient.SqlTransaction = Nothing) As Task
        If Not m_blnIsNew Then
            Using scCommand = CreateDelete(scConnection, stTransaction)
                SetParamsDelete(scCommand)
                Await scCommand.ExecuteNonQueryAsync()
            End Using
        End If
    End Function

    ''' <summary>
    ''' Same filtering as the synchronous list Save: only new or dirty records are staged, then
    ''' merged with insert and update only.
    ''' </summary>
    Public Shared Async Function SaveAsync(lstRecords As List(Of DbPcsTransactionAdditional), scConnection As SqlClient.SqlConnection, Optional stTransaction As SqlClient.SqlTransaction = Nothing) As Task(Of Changes)
        Dim lstDirtyRecords As New LinkedList(Of DbPcsTransactionAdditional)
        For Each oRecord In lstRecords
            If oRecord.m_blnIsNew OrElse oRecord.m_blnIsDirty Then
                lstDirtyRecords.AddLast(oRecord)
            End If
        Next
        Return Await BulkMergeAsync(lstDirtyRecords.ToArray(), True, True, False, scConnection, stTransaction)
    End Function

    ''' <summary>
    ''' Like Sync, every record is staged with delete on, so table rows missing from the list are
    ''' removed.
    ''' </summary>
    Public Shared Async Function SyncAsync(lstRecords As List(Of DbPcsTransactionAdditional), scConnection As SqlClient.SqlConnection, Optional stTransaction As SqlClient.SqlTransaction = Nothing) As Task(Of Changes)
        Return Await BulkMergeAsync(lstRecords.ToArray(), True, True, True, scConnection, stTransaction)
    End Function

    ''' <summary>
    ''' Async form of the list Delete; returns the number of rows the joined DELETE removed.
    ''' </summary>
    Public Shared Async Function DeleteAsync(lstRecords As List(Of DbPcsTransactionAdditional), scConnection As SqlClient.SqlConnection, Optional stTransaction As SqlClient.SqlTransaction = Nothing) As Task(Of Integer)
        Return Await BulkDeleteAsync(lstRecords.ToArray(), scConnection, stTransaction)
    End Function

    ''' <summary>
    ''' Async twin of BulkMerge, with the same order of create, upload, merge, count and drop, and
    ''' the same rule for when the drop is skipped.
    ''' </summary>
    Protected Shared Async Function BulkMergeAsync(atRecords As DbPcsTransactionAdditional(), blnInsert As Boolean, blnUpdate As Boolean, blnDelete As Boolean, scConnection As SqlClient.SqlConnection, stTransaction As SqlClient.SqlTransaction) As Task(Of Changes)
        Dim tChanges As Changes
        Dim exError As Exception = Nothing
        Await CreateMergeSourceTempTableAsync(scConnection, stTransaction)
        Try
            Await UploadMergeRecordsToTempAsync(atRecords, scConnection, stTransaction)
            Using scCommand = CreateBulkMerge(blnInsert, blnUpdate, blnDelete, Nothing, scConnection, stTransaction)
                tChanges = Await ProcessMergeAsync(atRecords, scCommand, scConnection, stTransaction)
            End Using
        Catch ex As Exception
            exError = ex
        Finally
            If exError Is Nothing OrElse stTransaction Is Nothing Then
                ' Visual Basic does not allow Await inside a Finally block, so the drop runs
                ' synchronously here on the same connection.
                DropSourceTempTable(scConnection, stTransaction)
            End If
        End Try
        If exError IsNot Nothing Then
            Throw exError
        End If
        ' As in BulkMerge, the flags of every staged record are cleared only after success.
        For Each oRecord In atRecords
            oRecord.m_blnIsNew = False
            oRecord.m_blnIsDirty = False
        Next
        Return tChanges
    End Function

    ''' <summary>
    ''' Async twin of BulkDelete: key-only staging, joined DELETE, and the same conditional drop.
    ''' </summary>
    Protected Shared Async Function BulkDeleteAsync(atRecords As DbPcsTransactionAdditional(), scConnection As SqlClient.SqlConnection, stTransaction As SqlClient.SqlTransaction) As Task(Of Integer)
        Dim intDeleted As Integer
        Dim exError As Exception = Nothing
        Await CreateDeleteSourceTempTableAsync(scConnection, stTransaction)
        Try
            Using dtTable = CreateBulkDeleteTable()
                For Each oRecord In atRecords
                    Dim drRow = dtTable.NewRow()
                    oRecord.SetRowDelete(drRow)
                    dtTable.Rows.Add(drRow)
                Next
                Using sbcCopy As New SqlClient.SqlBulkCopy(scConnection, SqlClient.SqlBulkCopyOptions.Default, stTransaction)
                    sbcCopy.DestinationTableName = "#Source"
                    For Each dcColumn As DataColumn In dtTable.Columns
                        sbcCopy.ColumnMappings.Add(New SqlClient.SqlBulkCopyColumnMapping(dcColumn.ColumnName, dcColumn.ColumnName))
                    Next
                    Await sbcCopy.WriteToServerAsync(dtTable)
                End Using
            End Using
            Using scCommand = CreateBulkDelete(scConnection, stTransaction)
                intDeleted = Await scCommand.ExecuteNonQueryAsync()
            End Using
        Catch ex As Exception
            exError = ex
        Finally
            If exError Is Nothing OrElse stTransaction Is Nothing Then
                ' Await is not allowed in Finally, so this drop also runs synchronously.
                DropSourceTempTable(scConnection, stTransaction)
            End If
        End Try
        If exError IsNot Nothing Then
            Throw exError
        End If
        Return intDeleted
    End Function

    ''' <summary>
    ''' Async twin of ProcessMerge; it tallies the action text of each returned row.
    ''' </summary>
    Protected Shared Async Function ProcessMergeAsync(atRecords As DbPcsTransactionAdditional(), scMerge As SqlClient.SqlCommand, scConnection As SqlClient.SqlConnection, stTransaction As SqlClient.SqlTransaction) As Task(Of Changes)
        Dim intInserted, intUpdated, intDeleted As Integer
        Using drReader = Await scMerge.ExecuteReaderAsync()
            Try
                While Await drReader.ReadAsync()
                    Select Case CStr(drReader(0)).ToLower()
                        Case "insert"
                            intInserted += 1
                        Case "update"
                            intUpdated += 1
                        Case "delete"
                            intDeleted += 1
                    End Select
                End While
            Finally
                drReader.Close()
            End Try
        End Using
        Return New Changes(intInserted, intUpdated, intDeleted)
    End Function

    ''' <summary>
    ''' Async twin of UploadMergeRecordsToTemp. Name-based mappings are needed for the same reason:
    ''' __RecordIndex__ sits between the data columns and __MODIFIED__.
    ''' </summary>
    Protected Shared Async Function UploadMergeRecordsToTempAsync(atRecords As DbPcsTransactionAdditional(), scConnection As SqlClient.SqlConnection, stTransaction As SqlClient.SqlTransaction) As Task
        Using dtTable = CreateBulkMergeTable()
            For Each oRecord In atRecords
                Dim drRow = dtTable.NewRow()
                oRecord.SetRowMerge(drRow)
                dtTable.Rows.Add(drRow)
            Next
            Using sbcCopy As New SqlClient.SqlBulkCopy(scConnection, SqlClient.SqlBulkCopyOptions.Default, stTransaction)
                sbcCopy.DestinationTableName = "#Source"
                For Each dcColumn As DataColumn In dtTable.Columns
                    sbcCopy.ColumnMappings.Add(New SqlClient.SqlBulkCopyColumnMapping(dcColumn.ColumnName, dcColumn.ColumnName))
                Next
                Await sbcCopy.WriteToServerAsync(dtTable)
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Async twin of CreateMergeSourceTempTable. Its column list must stay identical to the
    ''' synchronous string so that both paths stage the same layout.
    ''' </summary>
    Protected Shared Async Function CreateMergeSourceTempTableAsync(scConnection As SqlClient.SqlConnection, stTransaction As SqlClient.SqlTransaction) As Task
        Dim strQuery As String = "CREATE TABLE [#Source] ([TransactionAdditionalID] UNIQUEIDENTIFIER, [fldTransactionID] BIGINT, [fldPalletLocationID] BIGINT, [CreatedDateTime] DATETIME, [ModifiedDateTime] DATETIME, [fldPreviousLocationID] BIGINT, [fldOperatorCode] INT, [TransactionAdditionalGroup] UNIQUEIDENTIFIER, [TransactionAdditionalStatus] NVARCHAR(MAX), [TransactionAdditionalBinNo] NVARCHAR(MAX), [TransactionTemperature] DECIMAL(29,9), [TransactionKillDate] DATETIME, [__RecordIndex__] BIGINT IDENTITY(0, 1), [__MODIFIED__] BIT NOT NULL)"
        Using scCommand As New SqlClient.SqlCommand(strQuery, scConnection, stTransaction)
            scCommand.CommandTimeout = SQLTIMEOUT
            Await scCommand.ExecuteNonQueryAsync()
        End Using
    End Function

End Class
