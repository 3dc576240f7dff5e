' Maps rows of the TransactionPC table to change-tracked objects and moves them between those
' objects and SQL Server, either one row at a time or in bulk. Readers feed the constructors,
' either by fixed column position or through an Ordinals lookup by column name. Property setters
' raise PropertyChanged and set a dirty flag, and Save uses that flag with a new-record flag to
' choose INSERT, UPDATE or nothing. Bulk Save, Sync and Delete copy records into a session temp
' table named #Source with SqlBulkCopy, run a MERGE or a joined DELETE against it, and then drop
' it, so each sequence must run on one open connection. The Async members follow the same paths
' with awaited calls.
Imports System.Data.SqlClient

''' <summary>
''' Each instance holds one row keyed by fldTransactionPC. Shared members build and run the SQL,
''' while instance members carry the column values and the two flags that steer saving.
''' </summary>
Public Class DbPcsTransactionPC
    Implements System.ComponentModel.INotifyPropertyChanged

    ''' <summary>
    ''' Assigned to CommandTimeout on every command built here. CommandTimeout counts seconds, so
    ''' 30000 lets a command run about 8 hours 20 minutes before it is cancelled.
    ''' </summary>
    Public Const SQLTIMEOUT As Integer = 30000
    ''' <summary>
    ''' Names the extra bit column carried in the bulk-merge DataTable and in #Source. It holds each
    ''' record's dirty flag, and the MERGE updates a matched row only where this column is 1.
    ''' </summary>
    Protected Const BULK_MERGE_MODIFIED_FLAG_FIELD As String = "__MODIFIED__"

    ''' <summary>
    ''' Bracket-quoted column names in the same order as the positional reader constructor, the
    ''' command parameter indexes and the merge row indexes 0 to 13. A column that is added or moved
    ''' has to change in all of these places together.
    ''' </summary>
    Public Shared ReadOnly EscapedSelectFields As String() = New String() {
        "[fldTransactionPC]",
        "[fldTransactionPCName]",
        "[fldTransactionPCActive]",
        "[fldTransactionPCIsRequestPC]",
        "[TransactionPCOrderPickingAdjustLevel]",
        "[TransactionPCOverideLock]",
        "[TransactionPCEnableOnSplitScreen]",
        "[ApplicationVersion]",
        "[TransactionPCLastLoggedOn]",
        "[TransactionPCIPAddress]",
        "[fldTransactionPCDefaultSite]",
        "[fldTransactionPCCategory]",
        "[ApplicationVersionSMS]",
        "[TransactionPCLastLoggedOnSMS]"
    }

    ''' <summary>
    ''' Maximum lengths indexed in parallel with EscapedSelectFields, with Nothing for columns that
    ''' have no length, such as the bit and datetime ones. For example, index 11 is
    ''' fldTransactionPCCategory at 200, which matches FieldLength_fldTransactionPCCategory.
    ''' </summary>
    Public Shared ReadOnly FieldLengths As Integer?() = New Integer?() {
        50, 50, Nothing, Nothing, Nothing, Nothing, Nothing, 50, Nothing, 50, 100, 200, 50, Nothing
    }

    ''' <summary>
    ''' Also parallel to EscapedSelectFields. No column here carries a precision, so every entry is
    ''' Nothing.
    ''' </summary>
    Public Shared ReadOnly FieldPrecisions As Integer?() = New Integer?() {
        Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing
    }

    ''' <summary>
    ''' Per-column copies of the non-null entries in FieldLengths. A changed length has to be
    ''' updated both here and in that array.
    ''' </summary>
    Public Shared ReadOnly FieldLength_fldTransactionPC As Integer = 50
    Public Shared ReadOnly FieldLength_fldTransactionPCName As Integer = 50
    Public Shared ReadOnly FieldLength_ApplicationVersion As Integer = 50
    Public Shared ReadOnly FieldLength_TransactionPCIPAddress As Integer = 50
    Public Shared ReadOnly FieldLength_fldTransactionPCDefaultSite As Integer = 100
    Public Shared ReadOnly FieldLength_fldTransactionPCCategory As Integer = 200
    Public Shared ReadOnly FieldLength_ApplicationVersionSMS As Integer = 50

    ''' <summary>
    ''' Raised only through RaisePropertyChanged, and only when a setter receives a value that
    ''' differs from the stored one.
    ''' </summary>
    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    #Region "Properties"
    ''' <summary>
    ''' The backing fields mirror the table columns. Nullable types stand for nullable columns, and
    ''' the constructors and parameter setters translate their Nothing to and from DBNull.
    ''' </summary>
    Private m_strfldTransactionPC As String
    Private m_strfldTransactionPCName As String
    ''' <summary>
    ''' A plain Boolean with no null state, so an object made by the parameterless constructor
    ''' starts with False here.
    ''' </summary>
    Private m_blnfldTransactionPCActive As Boolean
    Private m_blnfldTransactionPCIsRequestPC As Boolean?
    Private m_blnTransactionPCOrderPickingAdjustLevel As Boolean?
    Private m_blnTransactionPCOverideLock As Boolean?
    Private m_blnTransactionPCEnableOnSplitScreen As Boolean?
    Private m_strApplicationVersion As String
    Private m_dTransactionPCLastLoggedOn As DateTime?
    Private m_strTransactionPCIPAddress As String
    Private m_strfldTransactionPCDefaultSite As String
    Private m_strfldTransactionPCCategory As String
    Private m_strApplicationVersionSMS As String
    Private m_dTransactionPCLastLoggedOnSMS As DateTime?
    ''' <summary>
    ''' True only for objects made by the public parameterless constructor, and only until a Save or
    ''' bulk merge succeeds. Reader-built objects start with False.
    ''' </summary>
    Private m_blnIsNew As Boolean
    ''' <summary>
    ''' Set by every setter except fldTransactionPC's, and cleared after a successful Save or bulk
    ''' merge. During bulk merges it is written to the __MODIFIED__ column.
    ''' </summary>
    Private m_blnIsDirty As Boolean

    Public Property fldTransactionPC() As String
        Get
            Return m_strfldTransactionPC
        End Get
        Set(ByVal value As String)
            ' Object.Equals accepts Nothing on either side. Assigning Nothing over Nothing, or an
            ' equal string, therefore leaves the object unchanged and raises no event.
            If Not Object.Equals(m_strfldTransactionPC, value) Then
                ' Unlike the other setters, this one does not set m_blnIsDirty. On a stored record
                ' a change to the key alone is therefore invisible to Save and to the bulk Save
                ' filter.
                m_strfldTransactionPC = value
                RaisePropertyChanged("fldTransactionPC")
            End If
        End Set
    End Property

    Public Property fldTransactionPCName() As String
        Get
            Return m_strfldTransactionPCName
        End Get
        Set(ByVal value As String)
            If Not Object.Equals(m_strfldTransactionPCName, value) Then
                m_strfldTransactionPCName = value
                ' The dirty flag is set before the event is raised, so a handler already sees the
                ' object as changed.
                m_BlnIsDirty = True
                RaisePropertyChanged("fldTransactionPCName")
            End If
        End Set
    End Property

    Public Property fldTransactionPCActive() As Boolean
        Get
            Return m_blnfldTransactionPCActive
        End Get
        Set(ByVal value As Boolean)
            ' Both Booleans are boxed and compared by value, so setting True over True does
            ' nothing.
            If Not Object.Equals(m_blnfldTransactionPCActive, value) Then
                m_blnfldTransactionPCActive = value
                m_BlnIsDirty = True
                RaisePropertyChanged("fldTransactionPCActive")
            End If
        End Set
    End Property

    Public Property fldTransactionPCIsRequestPC() As Boolean?
        Get
            Return m_blnfldTransactionPCIsRequestPC
        End Get
        Set(ByVal value As Boolean?)
            ' For Boolean? values, Object.Equals treats two Nothing values as equal but Nothing
            ' against False as different. Clearing a set value therefore marks the record dirty.
            If Not Object.Equals(m_blnfldTransactionPCIsRequestPC, value) Then
                m_blnfldTransactionPCIsRequestPC = value
                m_BlnIsDirty = True
                RaisePropertyChanged("fldTransactionPCIsRequestPC")
            End If
        End Set
    End Property

    Public Property TransactionPCOrderPickingAdjustLevel() As Boolean?
        Get
            Return m_blnTransactionPCOrderPickingAdjustLevel
        End Get
        Set(ByVal value As Boolean?)
            If Not Object.Equals(m_blnTransactionPCOrderPickingAdjustLevel, value) Then
                m_blnTransactionPCOrderPickingAdjustLevel = value
                m_BlnIsDirty = True
                RaisePropertyChanged("TransactionPCOrderPickingAdjustLevel")
            End If
        End Set
    End Property

    Public Property TransactionPCOverideLock() As Boolean?
        Get
            Return m_blnTransactionPCOverideLock
        End Get
        Set(ByVal value As Boolean?)
            If Not Object.Equals(m_blnTransactionPCOverideLock, value) Then
                m_blnTransactionPCOverideLock = value
                m_BlnIsDirty = True
                RaisePropertyChanged("TransactionPCOverideLock")
            End If
        End Set
    End Property

    Public Property TransactionPCEnableOnSplitScreen() As Boolean?
        Get
            Return m_blnTransactionPCEnableOnSplitScreen
        End Get
        Set(ByVal value As Boolean?)
            If Not Object.Equals(m_blnTransactionPCEnableOnSplitScreen, value) Then
                m_blnTransactionPCEnableOnSplitScreen = value
                m_BlnIsDirty = True
                RaisePropertyChanged("TransactionPCEnableOnSplitScreen")
            End If
        End Set
    End Property

    Public Property ApplicationVersion() As String
        Get
            Return m_strApplicationVersion
        End Get
        Set(ByVal value As String)
            If Not Object.Equals(m_strApplicationVersion, value) Then
                m_strApplicationVersion = value
                m_BlnIsDirty = True
                RaisePropertyChanged("ApplicationVersion")
            End If
        End Set
    End Property

    Public Property TransactionPCLastLoggedOn() As DateTime?
        Get
            Return m_dTransactionPCLastLoggedOn
        End Get
        Set(ByVal value As DateTime?)
            ' DateTime equality compares ticks. A time that differs only by milliseconds still
            ' counts as a change and marks the record dirty.
            If Not Object.Equals(m_dTransactionPCLastLoggedOn, value) Then
                m_dTransactionPCLastLoggedOn = value
                m_BlnIsDirty = True
                RaisePropertyChanged("TransactionPCLastLoggedOn")
            End If
        End Set
    End Property

    Public Property TransactionPCIPAddress() As String
        Get
            Return m_strTransactionPCIPAddress
        End Get
        Set(ByVal value As String)
            If Not Object.Equals(m_strTransactionPCIPAddress, value) Then
                m_strTransactionPCIPAddress = value
                m_BlnIsDirty = True
                RaisePropertyChanged("TransactionPCIPAddress")
            End If
        End Set
    End Property

    Public Property fldTransactionPCDefaultSite() As String
        Get
            Return m_strfldTransactionPCDefaultSite
        End Get
        Set(ByVal value As String)
            If Not Object.Equals(m_strfldTransactionPCDefaultSite, value) Then
                m_strfldTransactionPCDefaultSite = value
                m_BlnIsDirty = True
                RaisePropertyChanged("fldTransactionPCDefaultSite")
            End If
        End Set
    End Property

    Public Property fldTransactionPCCategory() As String
        Get
            Return m_strfldTransactionPCCategory
        End Get
        Set(ByVal value As String)
            If Not Object.Equals(m_strfldTransactionPCCategory, value) Then
                m_strfldTransactionPCCategory = value
                m_BlnIsDirty = True
                RaisePropertyChanged("fldTransactionPCCategory")
            End If
        End Set
    End Property

    Public Property ApplicationVersionSMS() As String
        Get
            Return m_strApplicationVersionSMS
        End Get
        Set(ByVal value As String)
            If Not Object.Equals(m_strApplicationVersionSMS, value) Then
                m_strApplicationVersionSMS = value
                m_BlnIsDirty = True
                RaisePropertyChanged("ApplicationVersionSMS")
            End If
        End Set
    End Property

    Public Property TransactionPCLastLoggedOnSMS() As DateTime?
        Get
            Return m_dTransactionPCLastLoggedOnSMS
        End Get
        Set(ByVal value As DateTime?)
            If Not Object.Equals(m_dTransactionPCLastLoggedOnSMS, value) Then
                m_dTransactionPCLastLoggedOnSMS = value
                m_BlnIsDirty = True
                RaisePropertyChanged("TransactionPCLastLoggedOnSMS")
            End If
        End Set
    End Property

    #End Region

    #Region "Contructors"
    ''' <summary>
    ''' Objects built here count as not yet stored: Save inserts them and the instance Delete skips
    ''' them. All fields start at Nothing or False.
    ''' </summary>
    Public Sub New()
        m_blnIsNew = True
    End Sub

    ''' <summary>
    ''' Reads by position, so the reader's columns must arrive in CreateSelect's order, 0
    ''' fldTransactionPC through 13 TransactionPCLastLoggedOnSMS. Both flags stay False, so the
    ''' object counts as stored and clean.
    ''' </summary>
    Protected Sub New(ByVal drReader As SqlDataReader)
        ' The first three columns are assigned without a DBNull check, so this code expects them
        ' to hold values.
        m_strfldTransactionPC = drReader(0)
        m_strfldTransactionPCName = drReader(1)
        m_blnfldTransactionPCActive = drReader(2)
        ' CType(Nothing, Boolean?) gives both branches of If the type Boolean?. A DBNull therefore
        ' becomes an empty nullable rather than False.
        m_blnfldTransactionPCIsRequestPC = If(drReader.IsDBNull(3),
            CType(Nothing, Boolean?), CType(drReader(3), Boolean))
        m_blnTransactionPCOrderPickingAdjustLevel = If(drReader.IsDBNull(4),
            CType(Nothing, Boolean?), CType(drReader(4), Boolean))
        m_blnTransactionPCOverideLock = If(drReader.IsDBNull(5),
            CType(Nothing, Boolean?), CType(drReader(5), Boolean))
        m_blnTransactionPCEnableOnSplitScreen = If(drReader.IsDBNull(6),
            CType(Nothing, Boolean?), CType(drReader(6), Boolean))
        ' For string columns Nothing already fits String, so a DBNull becomes Nothing without any
        ' cast.
        m_strApplicationVersion = If(drReader.IsDBNull(7), Nothing, drReader(7))
        m_dTransactionPCLastLoggedOn = If(drReader.IsDBNull(8),
            CType(Nothing, DateTime?), CType(drReader(8), DateTime))
        m_strTransactionPCIPAddress = If(drReader.IsDBNull(9), Nothing, drReader(9))
        m_strfldTransactionPCDefaultSite = If(drReader.IsDBNull(10), Nothing, drReader(10))
        m_strfldTransactionPCCategory = If(drReader.IsDBNull(11), Nothing, drReader(11))
        m_strApplicationVersionSMS = If(drReader.IsDBNull(12), Nothing, drReader(12))
        m_dTransactionPCLastLoggedOnSMS = If(drReader.IsDBNull(13),
            CType(Nothing, DateTime?), CType(drReader(13), DateTime))
    End Sub

    ''' <summary>
    ''' Reads at positions resolved by name, so it can load from any query that holds some or all of
    ''' the columns, optionally under a prefix. An index of -1 means the column is absent, and that
    ''' field keeps its default of Nothing or False.
    ''' </summary>
    Public Sub New(ByVal drReader As SqlDataReader, ByVal oOrdinals As Ordinals)
        ' Each column is tested on its own. A partial result set therefore yields a partly filled
        ' object that still counts as stored and clean, and a later Save of it would write the
        ' unfilled fields too.
        If oOrdinals.FieldfldTransactionPC > -1 Then
            m_strfldTransactionPC = drReader(oOrdinals.FieldfldTransactionPC)
        End If
        If oOrdinals.FieldfldTransactionPCName > -1 Then
            m_strfldTransactionPCName = drReader(oOrdinals.FieldfldTransactionPCName)
        End If
        If oOrdinals.FieldfldTransactionPCActive > -1 Then
            m_blnfldTransactionPCActive = drReader(oOrdinals.FieldfldTransactionPCActive)
        End If
        If oOrdinals.FieldfldTransactionPCIsRequestPC > -1 Then
            m_blnfldTransactionPCIsRequestPC = If(drReader.IsDBNull(oOrdinals.FieldfldTransactionPCIsRequestPC),
                CType(Nothing, Boolean?), CType(drReader(oOrdinals.FieldfldTransactionPCIsRequestPC), Boolean))
        End If
        If oOrdinals.FieldTransactionPCOrderPickingAdjustLevel > -1 Then
            m_blnTransactionPCOrderPickingAdjustLevel = If(drReader.IsDBNull(oOrdinals.FieldTransactionPCOrderPickingAdjustLevel),
                CType(Nothing, Boolean?), CType(drReader(oOrdinals.FieldTransactionPCOrderPickingAdjustLevel), Boolean))
        End If
        If oOrdinals.FieldTransactionPCOverideLock > -1 Then
            m_blnTransactionPCOverideLock = If(drReader.IsDBNull(oOrdinals.FieldTransactionPCOverideLock),
                CType(Nothing, Boolean?), CType(drReader(oOrdinals.FieldTransactionPCOverideLock), Boolean))
        End If
        If oOrdinals.FieldTransactionPCEnableOnSplitScreen > -1 Then
            m_blnTransactionPCEnableOnSplitScreen = If(drReader.IsDBNull(oOrdinals.FieldTransactionPCEnableOnSplitScreen),
                CType(Nothing, Boolean?), CType(drReader(oOrdinals.FieldTransactionPCEnableOnSplitScreen), Boolean))
        End If
        If oOrdinals.FieldApplicationVersion > -1 Then
            m_strApplicationVersion = If(drReader.IsDBNull(oOrdinals.FieldApplicationVersion), Nothing, drReader(oOrdinals.FieldApplicationVersion))
        End If
        If oOrdinals.FieldTransactionPCLastLoggedOn > -1 Then
            m_dTransactionPCLastLoggedOn = If(drReader.IsDBNull(oOrdinals.FieldTransactionPCLastLoggedOn),
                CType(Nothing, DateTime?), CType(drReader(oOrdinals.FieldTransactionPCLastLoggedOn), DateTime))
        End If
        If oOrdinals.FieldTransactionPCIPAddress > -1 Then
            m_strTransactionPCIPAddress = If(drReader.IsDBNull(oOrdinals.FieldTransactionPCIPAddress), Nothing, drReader(oOrdinals.FieldTransactionPCIPAddress))
        End If
        If oOrdinals.FieldfldTransactionPCDefaultSite > -1 Then
            m_strfldTransactionPCDefaultSite = If(drReader.IsDBNull(oOrdinals.FieldfldTransactionPCDefaultSite), Nothing, drReader(oOrdinals.FieldfldTransactionPCDefaultSite))
        End If
        If oOrdinals.FieldfldTransactionPCCategory > -1 Then
            m_strfldTransactionPCCategory = If(drReader.IsDBNull(oOrdinals.FieldfldTransactionPCCategory), Nothing, drReader(oOrdinals.FieldfldTransactionPCCategory))
        End If
        If oOrdinals.FieldApplicationVersionSMS > -1 Then
            m_strApplicationVersionSMS = If(drReader.IsDBNull(oOrdinals.FieldApplicationVersionSMS), Nothing, drReader(oOrdinals.FieldApplicationVersionSMS))
        End If
        If oOrdinals.FieldTransactionPCLastLoggedOnSMS > -1 Then
            m_dTransactionPCLastLoggedOnSMS = If(drReader.IsDBNull(oOrdinals.FieldTransactionPCLastLoggedOnSMS),
                CType(Nothing, DateTime?), CType(drReader(oOrdinals.FieldTransactionPCLastLoggedOnSMS), DateTime))
        End If
    End Sub
    #End Region

    ''' <summary>
    ''' The event arguments carry exactly the name passed in, so each setter's string has to match
    ''' its property name for bound listeners to react.
    ''' </summary>
    Protected Sub RaisePropertyChanged(ByVal strPropertyName As String)
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(strPropertyName))
    End Sub

    #Region "Save Methods"
    Protected Sub SetParamsInsert(ByVal scCommand As SqlCommand)
        scCommand.Parameters(0).Value = m_strfldTransactionPC
        scCommand.Parameters(1).Value = m_strfldTransactionPCName
        scCommand.Parameters(2).Value = m_blnfldTransactionPCActive
        ' If with two operands yields the stored value when there is one and DBNull.Value when it
        ' is Nothing. For example, a Boolean? holding Nothing sends NULL while False sends 0.
        scCommand.Parameters(3).Value = If(m_blnfldTransactionPCIsRequestPC, DBNull.Value)
        scCommand.Parameters(4).Value = If(m_blnTransactionPCOrderPickingAdjustLevel, DBNull.Value)
        scCommand.Parameters(5).Value = If(m_blnTransactionPCOverideLock, DBNull.Value)
        scCommand.Parameters(6).Value = If(m_blnTransactionPCEnableOnSplitScreen, DBNull.Value)
        ' Only Nothing becomes DBNull. An empty string is sent as an empty string.
        scCommand.Parameters(7).Value = If(m_strApplicationVersion, DBNull.Value)
        scCommand.Parameters(8).Value = If(m_dTransactionPCLastLoggedOn, DBNull.Value)
        scCommand.Parameters(9).Value = If(m_strTransactionPCIPAddress, DBNull.Value)
        scCommand.Parameters(10).Value = If(m_strfldTransactionPCDefaultSite, DBNull.Value)
        scCommand.Parameters(11).Value = If(m_strfldTransactionPCCategory, DBNull.Value)
        scCommand.Parameters(12).Value = If(m_strApplicationVersionSMS, DBNull.Value)
        scCommand.Parameters(13).Value = If(m_dTransactionPCLastLoggedOnSMS, DBNull.Value)
    End Sub

    ''' <summary>
    ''' Follows the same index order as CreateUpdate's Add calls. Index 0 is the key, which the
    ''' UPDATE uses only in its WHERE clause, so this command never changes the key itself.
    ''' </summary>
    Protected Sub SetParamsUpdate(ByVal scCommand As SqlCommand)
        scCommand.Parameters(0).Value = m_strfldTransactionPC
        scCommand.Parameters(1).Value = m_strfldTransactionPCName
        scCommand.Parameters(2).Value = m_blnfldTransactionPCActive
        scCommand.Parameters(3).Value = If(m_blnfldTransactionPCIsRequestPC, DBNull.Value)
        scCommand.Parameters(4).Value = If(m_blnTransactionPCOrderPickingAdjustLevel, DBNull.Value)
        scCommand.Parameters(5).Value = If(m_blnTransactionPCOverideLock, DBNull.Value)
        scCommand.Parameters(6).Value = If(m_blnTransactionPCEnableOnSplitScreen, DBNull.Value)
        scCommand.Parameters(7).Value = If(m_strApplicationVersion, DBNull.Value)
        scCommand.Parameters(8).Value = If(m_dTransactionPCLastLoggedOn, DBNull.Value)
        scCommand.Parameters(9).Value = If(m_strTransactionPCIPAddress, DBNull.Value)
        scCommand.Parameters(10).Value = If(m_strfldTransactionPCDefaultSite, DBNull.Value)
        scCommand.Parameters(11).Value = If(m_strfldTransactionPCCategory, DBNull.Value)
        scCommand.Parameters(12).Value = If(m_strApplicationVersionSMS, DBNull.Value)
        scCommand.Parameters(13).Value = If(m_dTransactionPCLastLoggedOnSMS, DBNull.Value)
    End Sub

    ''' <summary>
    ''' Only the key is needed, and it fills CreateDelete's single parameter.
    ''' </summary>
    Protected Sub SetParamsDelete(ByVal scCommand As SqlCommand)
        scCommand.Parameters(0).Value = m_strfldTransactionPC
    End Sub

    ''' <summary>
    ''' Fills a row from CreateBulkMergeTable by position: columns 0 to 13 follow the field order
    ''' and column 14 is the __MODIFIED__ flag. The flag is copied from m_blnIsDirty so the MERGE
    ''' can skip unchanged matched rows. A new record whose setters were never called uploads 0
    ''' there, so if its key already exists the table row is left as it is.
    ''' </summary>
    Protected Sub SetRowMerge(ByVal drRow As DataRow)
        drRow(0) = m_strfldTransactionPC
        drRow(1) = m_strfldTransactionPCName
        drRow(2) = m_blnfldTransactionPCActive
        drRow(3) = If(m_blnfldTransactionPCIsRequestPC, DBNull.Value)
        drRow(4) = If(m_blnTransactionPCOrderPickingAdjustLevel, DBNull.Value)
        drRow(5) = If(m_blnTransactionPCOverideLock, DBNull.Value)
        drRow(6) = If(m_blnTransactionPCEnableOnSplitScreen, DBNull.Value)
        drRow(7) = If(m_strApplicationVersion, DBNull.Value)
        drRow(8) = If(m_dTransactionPCLastLoggedOn, DBNull.Value)
        drRow(9) = If(m_strTransactionPCIPAddress, DBNull.Value)
        drRow(10) = If(m_strfldTransactionPCDefaultSite, DBNull.Value)
        drRow(11) = If(m_strfldTransactionPCCategory, DBNull.Value)
        drRow(12) = If(m_strApplicationVersionSMS, DBNull.Value)
        drRow(13) = If(m_dTransactionPCLastLoggedOnSMS, DBNull.Value)
        drRow(14) = m_BlnIsDirty
    End Sub

    ''' <summary>
    ''' Fills the single key column of a row from CreateBulkDeleteTable.
    ''' </summary>
    Protected Sub SetRowDelete(ByVal drRow As DataRow)
        drRow(0) = m_strfldTransactionPC
    End Sub
    #End Region

    #Region "LoadAllMethods"
    ''' <summary>
    ''' COUNT(*) comes back as an Object holding an Integer and is converted on return. No filter is
    ''' passed, so the count covers every row in the table.
    ''' </summary>
    Public Shared Function GetCount(ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Integer
        Using scCommand As SqlCommand = CreateCount(Nothing, Nothing, scConnection, stTransaction)
            Return LoadFromScalar(scCommand)
        End Using
    End Function

    ''' <summary>
    ''' With no filter, sort or limit this reads every row, each through the positional constructor,
    ''' in whatever order the server returns them.
    ''' </summary>
    Public Shared Function LoadAll(ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As List(Of DbPcsTransactionPC)
        Using scCommand As SqlCommand = CreateSelect(Nothing, Nothing, Nothing, scConnection, stTransaction)
            Return LoadFromCommandList(scCommand)
        End Using
    End Function

    ''' <summary>
    ''' The key is sent as an NVarChar parameter. Returns Nothing when no row matches, and only the
    ''' first row read when more than one does.
    ''' </summary>
    Public Shared Function LoadByID(ByVal strfldTransactionPC As String, ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As DbPcsTransactionPC
        Using scCommand As SqlCommand = CreateSelect(
                New String() {"[fldTransactionPC] = @fldTransactionPC"},
                New SqlParameter() {CreateParam("@fldTransactionPC", SqlDbType.NVarChar, strfldTransactionPC)},
                Nothing, scConnection, stTransaction)
            Return LoadFromCommand(scCommand)
        End Using
    End Function
    #End Region

    #Region "Save and Delete Methods"
    ''' <summary>
    ''' The flags choose the statement: a new object is inserted, a stored dirty one is updated, and
    ''' a stored clean one causes no database call. The flags are cleared only after ExecuteNonQuery
    ''' returns. If that call throws, the object keeps its state and a later Save repeats the same
    ''' statement.
    ''' </summary>
    Public Sub Save(ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing)

        If m_BlnIsNew Then
            Using scCommand As SqlCommand = CreateInsert(scConnection, stTransaction)
                SetParamsInsert(scCommand)
                scCommand.ExecuteNonQuery()
                m_BlnIsNew = False
                m_BlnIsDirty = False
            End Using
        ElseIf m_BlnIsDirty
            Using scCommand As SqlCommand = CreateUpdate(scConnection, stTransaction)
                SetParamsUpdate(scCommand)
                scCommand.ExecuteNonQuery()
                m_BlnIsNew = False
                m_BlnIsDirty = False
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Runs only for stored objects and leaves both flags as they are. Afterwards the object still
    ''' counts as stored, so a later Save after changes issues an UPDATE rather than an INSERT.
    ''' </summary>
    Public Sub Delete(ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing)
        If Not m_BlnIsNew Then
            Using scCommand As SqlCommand = CreateDelete(scConnection, stTransaction)
                SetParamsDelete(scCommand)
                scCommand.ExecuteNonQuery()
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Uploads only new or dirty records and merges them with insert and update enabled but delete
    ''' disabled, so rows missing from the list stay in the table. Example: five records, two new,
    ''' one dirty and two loaded unchanged, upload three rows. If neither new key exists yet, the
    ''' result is Inserted 2, Updated 1, Total 3. An empty or all-clean list still creates and drops
    ''' #Source and returns all zeros.
    ''' </summary>
    Public Shared Function Save(ByVal lstRecords As List(Of DbPcsTransactionPC), ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Changes
        Dim llstThis As New LinkedList(Of DbPcsTransactionPC)
        For Each dbThis As DbPcsTransactionPC In lstRecords
            ' Reads the private flags directly. Records that were loaded and never changed, and
            ' stored records whose only change was the key, are left out of the upload.
            If dbThis.m_BlnIsNew OrElse dbThis.m_BlnIsDirty Then
                llstThis.AddLast(dbThis)
            End If
        Next
        Return BulkMerge(llstThis.ToArray(), True, True, False, scConnection, stTransaction)
    End Function

    ''' <summary>
    ''' Uploads every record and also enables delete, making the table match the list. Matched rows
    ''' flagged dirty are updated, unmatched records are inserted, and table rows whose key is not
    ''' in the list are deleted. Example: a table with A, B and C and a list of dirty A plus new D
    ''' gives Updated 1, Inserted 1, Deleted 2. An empty list deletes every row in the table.
    ''' </summary>
    Public Shared Function Sync(ByVal lstRecords As List(Of DbPcsTransactionPC), ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Changes
        Return BulkMerge(lstRecords.ToArray(), True, True, True, scConnection, stTransaction)
    End Function

    ''' <summary>
    ''' Removes the table rows whose keys appear in the list and returns the row count the DELETE
    ''' reports. The records' own flags are not changed.
    ''' </summary>
    Public Shared Function Delete(ByVal lstRecords As List(Of DbPcsTransactionPC), ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Integer
        Return BulkDelete(lstRecords.ToArray(), scConnection, stTransaction)
    End Function

    ''' <summary>
    ''' The steps must run in this order on one connection: create #Source, bulk copy the rows, run
    ''' the MERGE, then drop the table. If creating the table throws, nothing else runs and no drop
    ''' is attempted. On success every record passed in is marked stored and clean, including
    ''' records the MERGE left untouched.
    ''' </summary>
    Protected Shared Function BulkMerge(ByVal atRecords As DbPcsTransactionPC(), ByVal blnInsert As Boolean, ByVal blnUpdate As Boolean, ByVal blnDelete As Boolean, ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As Changes
        Dim oChanges As Changes
        ' The exception is held rather than thrown at once, so the Finally block can decide about
        ' dropping the table before it propagates.
        Dim exThrow As Exception = Nothing

        CreateMergeSourceTempTable(scConnection, stTransaction)
        Try
            UploadMergeRecordsToTemp(atRecords, scConnection, stTransaction)

            ' No partition fields are passed, so the MERGE matches on the key alone and, when
            ' delete is enabled, may remove any row of the table.
            Using scMerge As SqlCommand = CreateBulkMerge(blnInsert, blnUpdate, blnDelete, Nothing, scConnection, stTransaction)
                oChanges = ProcessMerge(atRecords, scMerge, scConnection, stTransaction)
            End Using
        Catch ex As Exception
            exThrow = ex
        Finally
            ' The drop runs after success, or after a failure when no transaction was given. After
            ' a failure inside a transaction it is skipped, and #Source stays on the connection
            ' until the caller's rollback undoes its creation or the session ends. While it
            ' exists, another bulk call on that connection fails at CREATE TABLE.
            If exThrow Is Nothing OrElse stTransaction Is Nothing Then
                DropSourceTempTable(scConnection, stTransaction)
            End If
        End Try
        If exThrow IsNot Nothing Then
            Throw exThrow
        End If

        ' Reached only after the MERGE succeeded, so the in-memory flags are reset only when the
        ' database accepted every row.
        For Each dbThis As DbPcsTransactionPC In atRecords
            dbThis.m_BlnIsNew = False
            dbThis.m_BlnIsDirty = False
        Next
        Return oChanges
    End Function

    ''' <summary>
    ''' Follows the same create, copy, run and drop sequence as BulkMerge. It uses the one-column
    ''' delete table and a joined DELETE instead of a MERGE, and applies the same rule for skipping
    ''' the drop.
    ''' </summary>
    Protected Shared Function BulkDelete(ByVal atRecords As DbPcsTransactionPC(), ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As Integer
        Dim intResult As Integer
        Dim exThrow As Exception = Nothing

        CreateDeleteSourceTempTable(scConnection, stTransaction)
        Try
            Using dtData As DataTable = CreateBulkDeleteTable()
                Dim drRow As DataRow
                For Each dbThis As DbPcsTransactionPC In atRecords
                    drRow = dtData.NewRow()
                    dbThis.SetRowDelete(drRow)
                    dtData.Rows.Add(drRow)
                Next

                ' The bulk copy must use the same connection and transaction as the CREATE,
                ' because #Source exists only in that connection's session.
                Using sbcCopy As New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)
                    sbcCopy.DestinationTableName = "#Source"
                    ' Columns are mapped by name, so the DataTable's column order does not need to
                    ' match the order in #Source.
                    For Each dcColumn As DataColumn In dtData.Columns
                        sbcCopy.ColumnMappings.Add(New SqlBulkCopyColumnMapping(dcColumn.ColumnName, dcColumn.ColumnName))
                    Next
                    sbcCopy.WriteToServer(dtData)
                End Using
            End Using

            Using scMerge As SqlCommand = CreateBulkDelete(scConnection, stTransaction)
                ' ExecuteNonQuery returns the number of table rows the DELETE removed. That number
                ' becomes the method's result.
                intResult = scMerge.ExecuteNonQuery()
            End Using
        Catch ex As Exception
            exThrow = ex
        Finally
            If exThrow Is Nothing OrElse stTransaction Is Nothing Then
                DropSourceTempTable(scConnection, stTransaction)
            End If
        End Try
        If exThrow IsNot Nothing Then
            Throw exThrow
        End If

        Return intResult
    End Function

    ''' <summary>
    ''' Reads the rows that the MERGE's OUTPUT clause collected, one for each affected table row,
    ''' and counts them by action. SQL Server reports $action as INSERT, UPDATE or DELETE, so the
    ''' value is lowercased before matching. Example: output rows INSERT, UPDATE, INSERT give
    ''' Changes(2, 1, 0) with Total 3.
    ''' </summary>
    Protected Shared Function ProcessMerge(ByVal atRecords As DbPcsTransactionPC(), ByVal scMerge As SqlCommand, ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As Changes
        Dim intTotalInserted As Integer
        Dim intTotalUpdated As Integer
        Dim intTotalDeleted As Integer

        Using drResults As SqlDataReader = scMerge.ExecuteReader()
            Try
                Dim strAction As String
                Do While drResults.Read()
                    ' Column 0 is the action. Column 1, the source row index, is not used for
                    ' counting.
                    strAction = CStr(drResults(0)).ToLower()
                    Select Case strAction
                        Case "insert"
                            intTotalInserted += 1
                        Case "update"
                            intTotalUpdated += 1
                        Case "delete"
                            intTotalDeleted += 1
                        Case Else
                            ' Should never get in here...
                    End Select
                Loop
            Finally
                drResults.Close()
            End Try
        End Using

        Return New Changes(intTotalInserted, intTotalUpdated, intTotalDeleted)
    End Function

    ''' <summary>
    ''' Builds one DataTable row per record through SetRowMerge and streams all of them into #Source
    ''' in a single bulk copy. The identity column [__RecordIndex__] is not in the DataTable and so
    ''' is not mapped, which lets the server number the rows from 0 as they arrive.
    ''' </summary>
    Protected Shared Sub UploadMergeRecordsToTemp(ByVal atRecords As DbPcsTransactionPC(), ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction)
        Using dtData As DataTable = CreateBulkMergeTable()
            Dim drRow As DataRow
            For Each dbThis As DbPcsTransactionPC In atRecords
                drRow = dtData.NewRow()
                dbThis.SetRowMerge(drRow)
                dtData.Rows.Add(drRow)
            Next

            ' Uses the same connection and transaction as the CREATE, because #Source is visible
            ' only in that session. An empty record array sends no rows and leaves #Source empty.
            Using sbcCopy As New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)
                sbcCopy.DestinationTableName = "#Source"
                For Each dcColumn As DataColumn In dtData.Columns
                    sbcCopy.ColumnMappings.Add(New SqlBulkCopyColumnMapping(dcColumn.ColumnName, dcColumn.ColumnName))
                Next
                sbcCopy.WriteToServer(dtData)
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Creates the session temp table that the MERGE reads from. Every column except __MODIFIED__
    ''' accepts NULL, so null fields upload as NULL. __MODIFIED__ is NOT NULL, which SetRowMerge
    ''' satisfies by always writing the dirty flag. [__RecordIndex__] counts from 0 and is what the
    ''' MERGE outputs next to each action.
    ''' </summary>
    Protected Shared Sub CreateMergeSourceTempTable(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction)
        Dim strSQLCreate As String = "CREATE TABLE [#Source] ([fldTransactionPC] VARCHAR(MAX), [fldTransactionPCName] VARCHAR(MAX), [fldTransactionPCActive] BIT, [fldTransactionPCIsRequestPC] BIT, [TransactionPCOrderPickingAdjustLevel] BIT, [TransactionPCOverideLock] BIT, [TransactionPCEnableOnSplitScreen] BIT, [ApplicationVersion] NVARCHAR(MAX), [TransactionPCLastLoggedOn] DATETIME, [TransactionPCIPAddress] NVARCHAR(MAX), [fldTransactionPCDefaultSite] NVARCHAR(MAX), [fldTransactionPCCategory] VARCHAR(MAX), [ApplicationVersionSMS] NVARCHAR(MAX), [TransactionPCLastLoggedOnSMS] DATETIME, [__RecordIndex__] BIGINT IDENTITY(0, 1), [__MODIFIED__] BIT NOT NULL)"

        Using scCreate As New SqlCommand(strSQLCreate, scConnection, stTransaction)
            scCreate.CommandTimeout = SQLTIMEOUT
            scCreate.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Key-only variant used by BulkDelete. Both variants use the name #Source, so only one of them
    ''' can exist on a connection at a time.
    ''' </summary>
    Protected Shared Sub CreateDeleteSourceTempTable(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction)
        Dim strSQLCreate As String = "CREATE TABLE [#Source] ([fldTransactionPC] VARCHAR(MAX))"

        Using scCreate As New SqlCommand(strSQLCreate, scConnection, stTransaction)
            scCreate.CommandTimeout = SQLTIMEOUT
            scCreate.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Drops whichever #Source variant currently exists, and throws if none does. Both bulk paths
    ''' call it from their Finally blocks.
    ''' </summary>
    Protected Shared Sub DropSourceTempTable(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction)
        Dim strSQLDrop As String = "DROP TABLE [#Source]"

        Using scDrop As New SqlCommand(strSQLDrop, scConnection, stTransaction)
            scDrop.CommandTimeout = SQLTIMEOUT
            scDrop.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' The column order here fixes the indexes that SetRowMerge writes to. The names must equal
    ''' those in #Source because the bulk copy maps by name. The DataTable's own name plays no part
    ''' in where the rows go.
    ''' </summary>
    Protected Shared Function CreateBulkMergeTable() As DataTable
        Dim dtbCreate As New DataTable("TransactionPC")
        With dtbCreate.Columns
            .Add("fldTransactionPC", GetType(System.String))
            .Add("fldTransactionPCName", GetType(System.String))
            .Add("fldTransactionPCActive", GetType(System.Boolean))
            .Add("fldTransactionPCIsRequestPC", GetType(System.Boolean))
            .Add("TransactionPCOrderPickingAdjustLevel", GetType(System.Boolean))
            .Add("TransactionPCOverideLock", GetType(System.Boolean))
            .Add("TransactionPCEnableOnSplitScreen", GetType(System.Boolean))
            .Add("ApplicationVersion", GetType(System.String))
            .Add("TransactionPCLastLoggedOn", GetType(System.DateTime))
            .Add("TransactionPCIPAddress", GetType(System.String))
            .Add("fldTransactionPCDefaultSite", GetType(System.String))
            .Add("fldTransactionPCCategory", GetType(System.String))
            .Add("ApplicationVersionSMS", GetType(System.String))
            .Add("TransactionPCLastLoggedOnSMS", GetType(System.DateTime))
            ' Added last, so it sits at index 14, the position SetRowMerge fills with the dirty
            ' flag.
            .Add(BULK_MERGE_MODIFIED_FLAG_FIELD, GetType(System.Boolean))
        End With
        Return dtbCreate
    End Function

    ''' <summary>
    ''' Holds one key column named like the one in #Source, filled by SetRowDelete.
    ''' </summary>
    Protected Shared Function CreateBulkDeleteTable() As DataTable
        Dim dtbCreate As New DataTable("TransactionPC")
        With dtbCreate.Columns
            .Add("fldTransactionPC", GetType(System.String))
        End With
        Return dtbCreate
    End Function
    #End Region

    #Region "Loader Methods"

    ''' <summary>
    ''' Returns the first column of the first row, or Nothing when the query returns no rows.
    ''' </summary>
    Protected Shared Function LoadFromScalar(ByVal scCommand As SqlCommand) As Object
        Return scCommand.ExecuteScalar()
    End Function


    ''' <summary>
    ''' Reads at most one row through the positional constructor, and Nothing means no row came
    ''' back. Any further rows are not read.
    ''' </summary>
    Protected Shared Function LoadFromCommand(ByVal scCommand As SqlCommand) As DbPcsTransactionPC
        Dim dbThis As DbPcsTransactionPC = Nothing
        Using drReader As SqlDataReader = scCommand.ExecuteReader()
            Try
                If drReader.Read() Then
                    dbThis = New DbPcsTransactionPC(drReader)
                End If
            Finally
                drReader.Close()
            End Try
        End Using
        Return dbThis
    End Function

    ''' <summary>
    ''' Returns an empty list, not Nothing, when no rows come back. Every row goes through the
    ''' positional constructor, so the command must select columns in CreateSelect's order.
    ''' </summary>
    Protected Shared Function LoadFromCommandList(ByVal scCommand As SqlCommand) As List(Of DbPcsTransactionPC)
        Dim lstRecords As New List(Of DbPcsTransactionPC)
        Using drReader As SqlDataReader = scCommand.ExecuteReader()
            Try
                Do While drReader.Read()
                    lstRecords.Add(New DbPcsTransactionPC(drReader))
                Loop
            Finally
                drReader.Close()
            End Try
        End Using
        Return lstRecords
    End Function

    #End Region

    #Region "Command Builders"

    ''' <summary>
    ''' The caller fixes the parameter type, and the value is attached exactly as given. A caller
    ''' that wants NULL passes DBNull.Value itself.
    ''' </summary>
    Protected Shared Function CreateParam(ByVal strName As String, ByVal sdtType As SqlDbType, ByVal objValue As Object) As SqlParameter
        Return New SqlParameter(strName, sdtType) With {
            .Value = objValue
        }
    End Function

    ''' <summary>
    ''' Each where clause is wrapped in its own parentheses and joined with AND, so an OR inside one
    ''' clause stays local. For example, {"A = 1", "B = 2 OR C = 3"} becomes WHERE (A = 1) AND (B =
    ''' 2 OR C = 3). Clauses are pasted into the SQL as text, while their values come through
    ''' aspParams.
    ''' </summary>
    Protected Shared Function CreateCount(ByVal astrWhere As String(), ByVal aspParams As SqlParameter(), ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As SqlCommand
        Dim strSQL As String = "SELECT COUNT(*)" & vbNewLine & "FROM [TransactionPC]"

        If (astrWhere IsNot Nothing AndAlso astrWhere.Length > 0) Then
            strSQL &= vbNewLine & "WHERE (" & String.Join(")" & vbNewLine & "AND (", astrWhere) & ")"
        End If

        ' Assigning to the function name sets the value the function returns.
        CreateCount = New SqlCommand(strSQL, scConnection, stTransaction)
        CreateCount.CommandTimeout = SQLTIMEOUT
        If (aspParams IsNot Nothing AndAlso aspParams.Length > 0) Then
            CreateCount.Parameters.AddRange(aspParams)
        End If
    End Function

    ''' <summary>
    ''' Passes -1 as the limit, which the full overload reads as no TOP.
    ''' </summary>
    Protected Shared Function CreateSelect(ByVal astrWhere As String(), ByVal aspParams As SqlParameter(), ByVal astrSort As String(), ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As SqlCommand
        Return CreateSelect(astrWhere, aspParams, astrSort, -1, scConnection, stTransaction)
    End Function

    ''' <summary>
    ''' A negative limit leaves out TOP, while zero or more adds TOP (n), so 0 returns no rows and 5
    ''' returns at most five. The column list written here fixes the positions the positional reader
    ''' constructor expects.
    ''' </summary>
    Protected Shared Function CreateSelect(ByVal astrWhere As String(), ByVal aspParams As SqlParameter(), ByVal astrSort As String(), ByVal intLimit As Integer, ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As SqlCommand
        Dim strSQL As String
        If intLimit < 0 Then
            strSQL = "SELECT "
        Else
            strSQL = "SELECT TOP (" & intLimit & ") "
        End If
        strSQL &= "[fldTransactionPC], [fldTransactionPCName], [fldTransactionPCActive], [fldTransactionPCIsRequestPC], [TransactionPCOrderPickingAdjustLevel], [TransactionPCOverideLock], [TransactionPCEnableOnSplitScreen], [ApplicationVersion], [TransactionPCLastLoggedOn], [TransactionPCIPAddress], [fldTransactionPCDefaultSite], [fldTransactionPCCategory], [ApplicationVersionSMS], [TransactionPCLastLoggedOnSMS]" & vbNewLine & "FROM [TransactionPC]"

        If (astrWhere IsNot Nothing AndAlso astrWhere.Length > 0) Then
            strSQL &= vbNewLine & "WHERE (" & String.Join(")" & vbNewLine & "AND (", astrWhere) & ")"
        End If

        ' Sort entries are inserted as written and joined with commas, for example
        ' {"[fldTransactionPCName]", "[fldTransactionPC] DESC"}.
        If (astrSort IsNot Nothing AndAlso astrSort.Length > 0) Then
            strSQL &= vbNewLine & "ORDER BY " & String.Join(", ", astrSort)
        End If

        CreateSelect = New SqlCommand(strSQL, scConnection, stTransaction)
        CreateSelect.CommandTimeout = SQLTIMEOUT
        If (aspParams IsNot Nothing AndAlso aspParams.Length > 0) Then
            CreateSelect.Parameters.AddRange(aspParams)
        End If
    End Function

    ''' <summary>
    ''' Parameter names match the VALUES list, and the order of the Add calls defines the indexes
    ''' that SetParamsInsert fills. No sizes are given, so each NVarChar parameter takes its length
    ''' from the value it is sent with.
    ''' </summary>
    Protected Shared Function CreateInsert(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As SqlCommand
        Dim strSQL As String = "INSERT INTO [TransactionPC] ([fldTransactionPC], [fldTransactionPCName], [fldTransactionPCActive], [fldTransactionPCIsRequestPC], [TransactionPCOrderPickingAdjustLevel], [TransactionPCOverideLock], [TransactionPCEnableOnSplitScreen], [ApplicationVersion], [TransactionPCLastLoggedOn], [TransactionPCIPAddress], [fldTransactionPCDefaultSite], [fldTransactionPCCategory], [ApplicationVersionSMS], [TransactionPCLastLoggedOnSMS])" & vbNewLine & "VALUES (@fldTransactionPC, @fldTransactionPCName, @fldTransactionPCActive, @fldTransactionPCIsRequestPC, @TransactionPCOrderPickingAdjustLevel, @TransactionPCOverideLock, @TransactionPCEnableOnSplitScreen, @ApplicationVersion, @TransactionPCLastLoggedOn, @TransactionPCIPAddress, @fldTransactionPCDefaultSite, @fldTransactionPCCategory, @ApplicationVersionSMS, @TransactionPCLastLoggedOnSMS)"

        CreateInsert = New SqlCommand(strSQL, scConnection, stTransaction)
        CreateInsert.CommandTimeout = SQLTIMEOUT
        CreateInsert.Parameters.Add("@fldTransactionPC", SqlDbType.NVarChar)
        CreateInsert.Parameters.Add("@fldTransactionPCName", SqlDbType.NVarChar)
        CreateInsert.Parameters.Add("@fldTransactionPCActive", SqlDbType.Bit)
        CreateInsert.Parameters.Add("@fldTransactionPCIsRequestPC", SqlDbType.Bit)
        CreateInsert.Parameters.Add("@TransactionPCOrderPickingAdjustLevel", SqlDbType.Bit)
        CreateInsert.Parameters.Add("@TransactionPCOverideLock", SqlDbType.Bit)
        CreateInsert.Parameters.Add("@TransactionPCEnableOnSplitScreen", SqlDbType.Bit)
        CreateInsert.Parameters.Add("@ApplicationVersion", SqlDbType.NVarChar)
        CreateInsert.Parameters.Add("@TransactionPCLastLoggedOn", SqlDbType.DateTime)
        CreateInsert.Parameters.Add("@TransactionPCIPAddress", SqlDbType.NVarChar)
        CreateInsert.Parameters.Add("@fldTransactionPCDefaultSite", SqlDbType.NVarChar)
        CreateInsert.Parameters.Add("@fldTransactionPCCategory", SqlDbType.NVarChar)
        CreateInsert.Parameters.Add("@ApplicationVersionSMS", SqlDbType.NVarChar)
        CreateInsert.Parameters.Add("@TransactionPCLastLoggedOnSMS", SqlDbType.DateTime)
    End Function

    ''' <summary>
    ''' The SET list leaves out the key, which serves only to find the row. If no row has that key,
    ''' the UPDATE affects nothing and raises no error.
    ''' </summary>
    Protected Shared Function CreateUpdate(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As SqlCommand
        Dim strSQL As String = "UPDATE [TransactionPC]" & vbNewLine & "SET [fldTransactionPCName] = @fldTransactionPCName, [fldTransactionPCActive] = @fldTransactionPCActive, [fldTransactionPCIsRequestPC] = @fldTransactionPCIsRequestPC, [TransactionPCOrderPickingAdjustLevel] = @TransactionPCOrderPickingAdjustLevel, [TransactionPCOverideLock] = @TransactionPCOverideLock, [TransactionPCEnableOnSplitScreen] = @TransactionPCEnableOnSplitScreen, [ApplicationVersion] = @ApplicationVersion, [TransactionPCLastLoggedOn] = @TransactionPCLastLoggedOn, [TransactionPCIPAddress] = @TransactionPCIPAddress, [fldTransactionPCDefaultSite] = @fldTransactionPCDefaultSite, [fldTransactionPCCategory] = @fldTransactionPCCategory, [ApplicationVersionSMS] = @ApplicationVersionSMS, [TransactionPCLastLoggedOnSMS] = @TransactionPCLastLoggedOnSMS" & vbNewLine & "WHERE ([fldTransactionPC] = @fldTransactionPC)"

        CreateUpdate = New SqlCommand(strSQL, scConnection, stTransaction)
        CreateUpdate.CommandTimeout = SQLTIMEOUT
        CreateUpdate.Parameters.Add("@fldTransactionPC", SqlDbType.NVarChar)
        CreateUpdate.Parameters.Add("@fldTransactionPCName", SqlDbType.NVarChar)
        CreateUpdate.Parameters.Add("@fldTransactionPCActive", SqlDbType.Bit)
        CreateUpdate.Parameters.Add("@fldTransactionPCIsRequestPC", SqlDbType.Bit)
        CreateUpdate.Parameters.Add("@TransactionPCOrderPickingAdjustLevel", SqlDbType.Bit)
        CreateUpdate.Parameters.Add("@TransactionPCOverideLock", SqlDbType.Bit)
        CreateUpdate.Parameters.Add("@TransactionPCEnableOnSplitScreen", SqlDbType.Bit)
        CreateUpdate.Parameters.Add("@ApplicationVersion", SqlDbType.NVarChar)
        CreateUpdate.Parameters.Add("@TransactionPCLastLoggedOn", SqlDbType.DateTime)
        CreateUpdate.Parameters.Add("@TransactionPCIPAddress", SqlDbType.NVarChar)
        CreateUpdate.Parameters.Add("@fldTransactionPCDefaultSite", SqlDbType.NVarChar)
        CreateUpdate.Parameters.Add("@fldTransactionPCCategory", SqlDbType.NVarChar)
        CreateUpdate.Parameters.Add("@ApplicationVersionSMS", SqlDbType.NVarChar)
        CreateUpdate.Parameters.Add("@TransactionPCLastLoggedOnSMS", SqlDbType.DateTime)
    End Function

    ''' <summary>
    ''' Removes the row or rows whose key equals the single parameter. With no match it removes
    ''' nothing and raises no error.
    ''' </summary>
    Protected Shared Function CreateDelete(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As SqlCommand
        Dim strSQL As String = "DELETE FROM [TransactionPC]" & vbNewLine & "WHERE [fldTransactionPC] = @fldTransactionPC"

        CreateDelete = New SqlCommand(strSQL, scConnection, stTransaction)
        CreateDelete.CommandTimeout = SQLTIMEOUT
        CreateDelete.Parameters.Add("@fldTransactionPC", SqlDbType.NVarChar)
    End Function

    ''' <summary>
    ''' Builds a MERGE from #Source into TransactionPC that inserts, deletes or updates according to
    ''' the three flags. Each action is recorded with the source row's [__RecordIndex__] in a table
    ''' variable, and those rows are then selected so that ProcessMerge can count them. In the
    ''' generated text the clauses appear in the order INSERT, DELETE, UPDATE.
    ''' </summary>
    Protected Shared Function CreateBulkMerge(ByVal blnInsert As Boolean, ByVal blnUpdate As Boolean, ByVal blnDelete As Boolean, ByVal astrPartitionFields As String(), ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As SqlCommand
        ' Rows match when their keys are equal under the database's default collation, or when
        ' both keys are NULL. #Source lives in tempdb, whose default collation can differ from the
        ' database's, and naming DATABASE_DEFAULT on both sides avoids a collation conflict. If
        ' two source rows with one key both reach the UPDATE for the same table row, SQL Server
        ' rejects the MERGE.
        Dim strSQLMerge As String = "DECLARE @Output TABLE([__Action__] NVARCHAR(10), [__RecordIndex__] BIGINT);" & vbNewLine & "MERGE INTO [TransactionPC] AS d" & vbNewLine & "USING [#Source] AS s" & vbNewLine & "ON (((d.[fldTransactionPC] IS NOT NULL AND s.[fldTransactionPC] IS NOT NULL AND d.[fldTransactionPC] COLLATE DATABASE_DEFAULT = s.[fldTransactionPC] COLLATE DATABASE_DEFAULT) OR (d.[fldTransactionPC] IS NULL AND s.[fldTransactionPC] IS NULL)))" & vbNewLine

        ' Partition fields narrow the match to rows that agree on each named column. Each name
        ' passes through EscapeSqlName.
        If (astrPartitionFields IsNot Nothing AndAlso astrPartitionFields.Length > 0) Then
            strSQLMerge &= "AND (" & String.Join(") AND (", astrPartitionFields.Select(Function(strField) "d." & EscapeSqlName(strField) & " = s." & EscapeSqlName(strField)).ToArray()) & ")" & vbNewLine
        End If

        If blnInsert Then
            strSQLMerge &= "WHEN NOT MATCHED BY TARGET" & vbNewLine
            strSQLMerge &= "    THEN INSERT ([fldTransactionPC], [fldTransactionPCName], [fldTransactionPCActive], [fldTransactionPCIsRequestPC], [TransactionPCOrderPickingAdjustLevel], [TransactionPCOverideLock], [TransactionPCEnableOnSplitScreen], [ApplicationVersion], [TransactionPCLastLoggedOn], [TransactionPCIPAddress], [fldTransactionPCDefaultSite], [fldTransactionPCCategory], [ApplicationVersionSMS], [TransactionPCLastLoggedOnSMS])" & vbNewLine
            strSQLMerge &= "    VALUES (s.[fldTransactionPC], s.[fldTransactionPCName], s.[fldTransactionPCActive], s.[fldTransactionPCIsRequestPC], s.[TransactionPCOrderPickingAdjustLevel], s.[TransactionPCOverideLock], s.[TransactionPCEnableOnSplitScreen], s.[ApplicationVersion], s.[TransactionPCLastLoggedOn], s.[TransactionPCIPAddress], s.[fldTransactionPCDefaultSite], s.[fldTransactionPCCategory], s.[ApplicationVersionSMS], s.[TransactionPCLastLoggedOnSMS])" & vbNewLine
        End If

        If blnDelete Then
            If (astrPartitionFields IsNot Nothing AndAlso astrPartitionFields.Length > 0) Then
                ' With partition fields, delete is limited to table rows whose partition columns
                ' equal parameters named @ plus the field name. CreateBulkMerge adds no
                ' parameters, so a caller using partitions must add them to the returned command.
                ' BulkMerge and BulkMergeAsync pass Nothing, so for them delete covers the whole
                ' table.
                strSQLMerge &= "WHEN NOT MATCHED BY SOURCE AND (" & String.Join(") AND (", astrPartitionFields.Select(Function(strField) "d." & EscapeSqlName(strField) & " = @" & strField).ToArray()) & ")" & vbNewLine
            Else
                strSQLMerge &= "WHEN NOT MATCHED BY SOURCE" & vbNewLine
            End If
            strSQLMerge &= "    THEN DELETE" & vbNewLine
        End If

        If blnUpdate Then
            ' The unqualified __MODIFIED__ column exists only in #Source, so this compares the
            ' uploaded dirty flag. Matched rows with 0 are left alone and produce no output row.
            strSQLMerge &= "WHEN MATCHED AND " & EscapeSqlName(BULK_MERGE_MODIFIED_FLAG_FIELD) & " = 1" & vbNewLine
            strSQLMerge &= "    THEN UPDATE SET d.[fldTransactionPCName] = s.[fldTransactionPCName], d.[fldTransactionPCActive] = s.[fldTransactionPCActive], d.[fldTransactionPCIsRequestPC] = s.[fldTransactionPCIsRequestPC], d.[TransactionPCOrderPickingAdjustLevel] = s.[TransactionPCOrderPickingAdjustLevel], d.[TransactionPCOverideLock] = s.[TransactionPCOverideLock], d.[TransactionPCEnableOnSplitScreen] = s.[TransactionPCEnableOnSplitScreen], d.[ApplicationVersion] = s.[ApplicationVersion], d.[TransactionPCLastLoggedOn] = s.[TransactionPCLastLoggedOn], d.[TransactionPCIPAddress] = s.[TransactionPCIPAddress], d.[fldTransactionPCDefaultSite] = s.[fldTransactionPCDefaultSite], d.[fldTransactionPCCategory] = s.[fldTransactionPCCategory], d.[ApplicationVersionSMS] = s.[ApplicationVersionSMS], d.[TransactionPCLastLoggedOnSMS] = s.[TransactionPCLastLoggedOnSMS]" & vbNewLine
        End If

        ' OUTPUT writes to @Output rather than straight to the client. The final SELECT then
        ' returns it as the single result set that ProcessMerge reads.
        strSQLMerge &= "OUTPUT $action, s.[__RecordIndex__] INTO @Output;" & vbNewLine
        strSQLMerge &= "SELECT * FROM @Output"

        CreateBulkMerge = New SqlCommand(strSQLMerge, scConnection, stTransaction)
        CreateBulkMerge.CommandTimeout = SQLTIMEOUT
    End Function

    ''' <summary>
    ''' Deletes every table row whose key matches a key in #Source, using the same collation and
    ''' null rules as the MERGE. Rows that are not listed are left untouched.
    ''' </summary>
    Protected Shared Function CreateBulkDelete(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As SqlCommand
        Dim strSQLDelete As String = "DELETE d" & vbNewLine & "FROM [TransactionPC] d" & vbNewLine & "INNER JOIN [#Source] s ON (((d.[fldTransactionPC] IS NOT NULL AND s.[fldTransactionPC] IS NOT NULL AND d.[fldTransactionPC] COLLATE DATABASE_DEFAULT = s.[fldTransactionPC] COLLATE DATABASE_DEFAULT) OR (d.[fldTransactionPC] IS NULL AND s.[fldTransactionPC] IS NULL)))"

        CreateBulkDelete = New SqlCommand(strSQLDelete, scConnection, stTransaction)
        CreateBulkDelete.CommandTimeout = SQLTIMEOUT
    End Function

    ''' <summary>
    ''' Wraps a name in brackets and doubles any closing bracket inside it, so "a]b" becomes
    ''' "[a]]b]" and stays a single identifier.
    ''' </summary>
    Protected Shared Function EscapeSqlName(ByVal strName As String) As String
        Return "[" & strName.Replace("]", "]]") & "]"
    End Function
    #End Region

    #Region "Helper Classes"
    ''' <summary>
    ''' Maps each column to its index in one particular reader, so the ordinal constructor can read
    ''' many rows without searching the names each time. An Ordinals built for one result set fits
    ''' only readers with the same column layout.
    ''' </summary>
    Public NotInheritable Class Ordinals
        Public FieldfldTransactionPC As Integer
        Public FieldfldTransactionPCName As Integer
        Public FieldfldTransactionPCActive As Integer
        Public FieldfldTransactionPCIsRequestPC As Integer
        Public FieldTransactionPCOrderPickingAdjustLevel As Integer
        Public FieldTransactionPCOverideLock As Integer
        Public FieldTransactionPCEnableOnSplitScreen As Integer
        Public FieldApplicationVersion As Integer
        Public FieldTransactionPCLastLoggedOn As Integer
        Public FieldTransactionPCIPAddress As Integer
        Public FieldfldTransactionPCDefaultSite As Integer
        Public FieldfldTransactionPCCategory As Integer
        Public FieldApplicationVersionSMS As Integer
        Public FieldTransactionPCLastLoggedOnSMS As Integer
        ''' <summary>
        ''' Column names are lowercased before lookup, so matching ignores case in the reader. The
        ''' prefix is prepended unchanged, so it has to be lowercase: prefix "pc_" finds column
        ''' "PC_fldTransactionPC", while "PC_" finds nothing and yields -1. A Nothing prefix adds no
        ''' characters.
        ''' </summary>
        Public Sub New(ByVal drReader As SqlDataReader, Optional ByVal strFieldPrefix As String = Nothing)
            Dim lstFieldNames As New List(Of String)
            For intField As Integer = 0 To drReader.FieldCount - 1
                lstFieldNames.Add(drReader.GetName(intField).ToLower())
            Next

            ' IndexOf returns the first position when a name repeats and -1 when it is missing. A
            ' value of -1 tells the constructor to skip that field.
            FieldfldTransactionPC = lstFieldNames.IndexOf(strFieldPrefix & "fldtransactionpc")
            FieldfldTransactionPCName = lstFieldNames.IndexOf(strFieldPrefix & "fldtransactionpcname")
            FieldfldTransactionPCActive = lstFieldNames.IndexOf(strFieldPrefix & "fldtransactionpcactive")
            FieldfldTransactionPCIsRequestPC = lstFieldNames.IndexOf(strFieldPrefix & "fldtransactionpcisrequestpc")
            FieldTransactionPCOrderPickingAdjustLevel = lstFieldNames.IndexOf(strFieldPrefix & "transactionpcorderpickingadjustlevel")
            FieldTransactionPCOverideLock = lstFieldNames.IndexOf(strFieldPrefix & "transactionpcoveridelock")
            FieldTransactionPCEnableOnSplitScreen = lstFieldNames.IndexOf(strFieldPrefix & "transactionpcenableonsplitscreen")
            FieldApplicationVersion = lstFieldNames.IndexOf(strFieldPrefix & "applicationversion")
            FieldTransactionPCLastLoggedOn = lstFieldNames.IndexOf(strFieldPrefix & "transactionpclastloggedon")
            FieldTransactionPCIPAddress = lstFieldNames.IndexOf(strFieldPrefix & "transactionpcipaddress")
            FieldfldTransactionPCDefaultSite = lstFieldNames.IndexOf(strFieldPrefix & "fldtransactionpcdefaultsite")
            FieldfldTransactionPCCategory = lstFieldNames.IndexOf(strFieldPrefix & "fldtransactionpccategory")
            FieldApplicationVersionSMS = lstFieldNames.IndexOf(strFieldPrefix & "applicationversionsms")
            FieldTransactionPCLastLoggedOnSMS = lstFieldNames.IndexOf(strFieldPrefix & "transactionpclastloggedonsms")
        End Sub
    End Class

    ''' <summary>
    ''' Holds the counts returned by the bulk merges, with Total as the sum of the other three. A
    ''' default instance has all four at zero.
    ''' </summary>
    Public Structure Changes
        Public Total As Integer
        Public Inserted As Integer
        Public Updated As Integer
        Public Deleted As Integer

        ''' <summary>
        ''' For example, New Changes(2, 1, 0) sets Total to 3.
        ''' </summary>
        Public Sub New(ByVal intInserted As Integer, ByVal intUpdated As Integer, ByVal intDeleted As Integer)
            Total = intInserted + intUpdated + intDeleted
            Inserted = intInserted
            Updated = intUpdated
            Deleted = intDeleted
        End Sub
    End Structure
    #End Region

    #Region "Async Methods"
    ''' <summary>
    ''' Follows the same create, copy, merge and drop sequence and the same flag reset as BulkMerge,
    ''' awaiting each database call along the way.
    ''' </summary>
    Protected Shared Async Function BulkMergeAsync(ByVal atRecords As DbPcsTransactionPC(), ByVal blnInsert As Boolean, ByVal blnUpdate As Boolean, ByVal blnDelete As Boolean, ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As Task(Of Changes)
        Dim oChanges As Changes
        Dim exThrow As Exception = Nothing

        Await CreateMergeSourceTempTableAsync(scConnection, stTransaction)
        Try
            Await UploadMergeRecordsToTempAsync(atRecords, scConnection, stTransaction)

            Using scMerge As SqlCommand = CreateBulkMerge(blnInsert, blnUpdate, blnDelete, Nothing, scConnection, stTransaction)
                oChanges = Await ProcessMergeAsync(atRecords, scMerge, scConnection, stTransaction)
            End Using
        Catch ex As Exception
            exThrow = ex
        Finally
            ' VB does not allow Await inside Finally, so this uses the synchronous
            ' DropSourceTempTable and blocks while the drop runs. The same rule applies: the drop
            ' runs after success, or after a failure without a transaction.
            If exThrow Is Nothing OrElse stTransaction Is Nothing Then
                DropSourceTempTable(scConnection, stTransaction)
            End If
        End Try
        If exThrow IsNot Nothing Then
            Throw exThrow
        End If

        For Each dbThis As DbPcsTransactionPC In atRecords
            dbThis.m_blnIsNew = False
            dbThis.m_blnIsDirty = False
        Next
        Return oChanges
    End Function

    ''' <summary>
    ''' Async counterpart of BulkDelete, with the same order of steps and the same rule for skipping
    ''' the drop.
    ''' </summary>
    Protected Shared Async Function BulkDeleteAsync(ByVal atRecords As DbPcsTransactionPC(), ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As Task(Of Integer)
        Dim intResult As Integer
        Dim exThrow As Exception = Nothing

        Await CreateDeleteSourceTempTableAsync(scConnection, stTransaction)
        Try
            Using dtData As DataTable = CreateBulkDeleteTable()
                Dim drRow As DataRow
                For Each dbThis As DbPcsTransactionPC In atRecords
                    drRow = dtData.NewRow()
                    dbThis.SetRowDelete(drRow)
                    dtData.Rows.Add(drRow)
                Next

                Using sbcCopy As New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)
                    sbcCopy.DestinationTableName = "#Source"
                    For Each dcColumn As DataColumn In dtData.Columns
                        sbcCopy.ColumnMappings.Add(New SqlBulkCopyColumnMapping(dcColumn.ColumnName, dcColumn.ColumnName))
                    Next
                    Await sbcCopy.WriteToServerAsync(dtData)
                End Using
            End Using

            Using scMerge As SqlCommand = CreateBulkDelete(scConnection, stTransaction)
                intResult = Await scMerge.ExecuteNonQueryAsync()
            End Using
        Catch ex As Exception
            exThrow = ex
        Finally
            If exThrow Is Nothing OrElse stTransaction Is Nothing Then
                ' Synchronous for the same reason as in BulkMergeAsync, since Await cannot appear
                ' in a Finally block.
                DropSourceTempTable(scConnection, stTransaction)
            End If
        End Try
        If exThrow IsNot Nothing Then
            Throw exThrow
        End If

        Return intResult
    End Function

    ''' <summary>
    ''' Async counterpart of ProcessMerge. Actions are lowercased and counted the same way.
    ''' </summary>
    Protected Shared Async Function ProcessMergeAsync(ByVal atRecords As DbPcsTransactionPC(), ByVal scMerge As SqlCommand, ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As Task(Of Changes)
        Dim intTotalInserted As Integer
        Dim intTotalUpdated As Integer
        Dim intTotalDeleted As Integer

        Using drResults As SqlDataReader = Await scMerge.ExecuteReaderAsync()
            Try
                Dim strAction As String
                Do While Await drResults.ReadAsync()
                    strAction = CStr(drResults(0)).ToLower()
                    Select Case strAction
                        Case "insert"
                            intTotalInserted += 1
                        Case "update"
                            intTotalUpdated += 1
                        Case "delete"
                            intTotalDeleted += 1
                        Case Else
                            ' Should never get in here...
                    End Select
                Loop
            Finally
                drResults.Close()
            End Try
        End Using

        Return New Changes(intTotalInserted, intTotalUpdated, intTotalDeleted)
    End Function

    ''' <summary>
    ''' Async counterpart of UploadMergeRecordsToTemp. Rows are built through SetRowMerge and mapped
    ''' by name, so [__RecordIndex__] is still numbered by the server.
    ''' </summary>
    Protected Shared Async Function UploadMergeRecordsToTempAsync(ByVal atRecords As DbPcsTransactionPC(), ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As Task
        Using dtData As DataTable = CreateBulkMergeTable()
            Dim drRow As DataRow
            For Each dbThis As DbPcsTransactionPC In atRecords
                drRow = dtData.NewRow()
                dbThis.SetRowMerge(drRow)
                dtData.Rows.Add(drRow)
            Next

            Using sbcCopy As New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)
                sbcCopy.DestinationTableName = "#Source"
                For Each dcColumn As DataColumn In dtData.Columns
                    sbcCopy.ColumnMappings.Add(New SqlBulkCopyColumnMapping(dcColumn.ColumnName, dcColumn.ColumnName))
                Next
                Await sbcCopy.WriteToServerAsync(dtData)
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Holds the same table definition as CreateMergeSourceTempTable. A change to either CREATE
    ''' statement has to be copied to the other, or the sync and async merges would stage different
    ''' columns.
    ''' </summary>
    Protected Shared Async Function CreateMergeSourceTempTableAsync(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As Task
        Dim strSQLCreate As String = "CREATE TABLE [#Source] ([fldTransactionPC] VARCHAR(MAX), [fldTransactionPCName] VARCHAR(MAX), [fldTransactionPCActive] BIT, [fldTransactionPCIsRequestPC] BIT, [TransactionPCOrderPickingAdjustLevel] BIT, [TransactionPCOverideLock] BIT, [TransactionPCEnableOnSplitScreen] BIT, [ApplicationVersion] NVARCHAR(MAX), [TransactionPCLastLoggedOn] DATETIME, [TransactionPCIPAddress] NVARCHAR(MAX), [fldTransactionPCDefaultSite] NVARCHAR(MAX), [fldTransactionPCCategory] VARCHAR(MAX), [ApplicationVersionSMS] NVARCHAR(MAX), [TransactionPCLastLoggedOnSMS] DATETIME, [__RecordIndex__] BIGINT IDENTITY(0, 1), [__MODIFIED__] BIT NOT NULL)"

        Using scCreate As New SqlCommand(strSQLCreate, scConnection, stTransaction)
            scCreate.CommandTimeout = SQLTIMEOUT
            Await scCreate.ExecuteNonQueryAsync()
        End Using
    End Function

    ''' <summary>
    ''' Holds the same key-only definition as CreateDeleteSourceTempTable.
    ''' </summary>
    Protected Shared Async Function CreateDeleteSourceTempTableAsync(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As Task
        Dim strSQLCreate As String = "CREATE TABLE [#Source] ([fldTransactionPC] VARCHAR(MAX))"

        Using scCreate As New SqlCommand(strSQLCreate, scConnection, stTransaction)
            scCreate.CommandTimeout = SQLTIMEOUT
            Await scCreate.ExecuteNonQueryAsync()
        End Using
    End Function

    ''' <summary>
    ''' Async form of DropSourceTempTable, and it also throws when no #Source exists.
    ''' </summary>
    Protected Shared Async Function DropSourceTempTableAsync(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As Task
        Dim strSQLDrop As String = "DROP TABLE [#Source]"

        Using scDrop As New SqlCommand(strSQLDrop, scConnection, stTransaction)
            scDrop.CommandTimeout = SQLTIMEOUT
            Await scDrop.ExecuteNonQueryAsync()
        End Using
    End Function

    ''' <summary>
    ''' Awaits ExecuteScalarAsync and, like LoadFromScalar, yields Nothing when no rows come back.
    ''' </summary>
    Protected Shared Async Function LoadFromScalarAsync(ByVal scCommand As SqlCommand) As Task(Of Object)
        Return Await scCommand.ExecuteScalarAsync()
    End Function

    ''' <summary>
    ''' Async counterpart of LoadFromCommand: it reads at most one row by position and returns
    ''' Nothing when there is none.
    ''' </summary>
    Protected Shared Async Function LoadFromCommandAsync(ByVal scCommand As SqlCommand) As Task(Of DbPcsTransactionPC)
        Dim dbThis As DbPcsTransactionPC = Nothing
        Using drReader As SqlDataReader = Await scCommand.ExecuteReaderAsync()
            Try
                If Await drReader.ReadAsync() Then
                    dbThis = New DbPcsTransactionPC(drReader)
                End If
            Finally
                drReader.Close()
            End Try
        End Using
        Return dbThis
    End Function

    ''' <summary>
    ''' Async counterpart of LoadFromCommandList, which returns an empty list when there are no
    ''' rows.
    ''' </summary>
    Protected Shared Async Function LoadFromCommandListAsync(ByVal scCommand As SqlCommand) As Task(Of List(Of DbPcsTransactionPC))
        Dim lstRecords As New List(Of DbPcsTransactionPC)
        Using drReader As SqlDataReader = Await scCommand.ExecuteReaderAsync()
            Try
                Do While Await drReader.ReadAsync()
                    lstRecords.Add(New DbPcsTransactionPC(drReader))
                Loop
            Finally
                drReader.Close()
            End Try
        End Using
        Return lstRecords
    End Function

    ''' <summary>
    ''' As in GetCount, the awaited Object is converted to Integer on return, and the count covers
    ''' the whole table.
    ''' </summary>
    Public Shared Async Function GetCountAsync(ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Task(Of Integer)
        Using scCommand As SqlCommand = CreateCount(Nothing, Nothing, scConnection, stTransaction)
            Return Await LoadFromScalarAsync(scCommand)
        End Using
    End Function

    Public Shared Async Function LoadAllAsync(ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Task(Of List(Of DbPcsTransactionPC))
        Using scCommand As SqlCommand = CreateSelect(Nothing, Nothing, Nothing, scConnection, stTransaction)
            Return Await LoadFromCommandListAsync(scCommand)
        End Using
    End Function

    ''' <summary>
    ''' Async counterpart of LoadByID: Nothing when no row matches, and only the first row when
    ''' several do.
    ''' </summary>
    Public Shared Async Function LoadByIDAsync(ByVal strfldTransactionPC As String, ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Task(Of DbPcsTransactionPC)
        Using scCommand As SqlCommand = CreateSelect(
                New String() {"[fldTransactionPC] = @fldTransactionPC"},
                New SqlParameter() {CreateParam("@fldTransactionPC", SqlDbType.NVarChar, strfldTransactionPC)},
                Nothing, scConnection, stTransaction)
            Return Await LoadFromCommandAsync(scCommand)
        End Using
    End Function

    ''' <summary>
    ''' Follows the same flag rules as Save: insert when new, update when stored and dirty,
    ''' otherwise nothing. The flags are cleared only after the awaited call completes without an
    ''' exception.
    ''' </summary>
    Public Async Function SaveAsync(ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Task
        If m_blnIsNew Then
            Using scCommand As SqlCommand = CreateInsert(scConnection, stTransaction)
                SetParamsInsert(scCommand)
                Await scCommand.ExecuteNonQueryAsync()
                m_blnIsNew = False
                m_blnIsDirty = False
            End Using
        ElseIf m_blnIsDirty Then
            Using scCommand As SqlCommand = CreateUpdate(scConnection, stTransaction)
                SetParamsUpdate(scCommand)
                Await scCommand.ExecuteNonQueryAsync()
                m_blnIsNew = False
                m_blnIsDirty = False
            End Using
        End If
    End Function

    ''' <summary>
    ''' Like Delete, this runs only for stored objects and leaves the flags unchanged afterwards.
    ''' </summary>
    Public Async Function DeleteAsync(ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Task
        If Not m_blnIsNew Then
            Using scCommand As SqlCommand = CreateDelete(scConnection, stTransaction)
                SetParamsDelete(scCommand)
                Await scCommand.ExecuteNonQueryAsync()
            End Using
        End If
    End Function

    ''' <summary>
    ''' Uses the same new-or-dirty filter as the synchronous list Save, then merges with insert and
    ''' update enabled and delete disabled.
    ''' </summary>
    Public Shared Async Function SaveAsync(ByVal lstRecords As List(Of DbPcsTransactionPC), ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Task(Of Changes)
        Dim llstThis As New LinkedList(Of DbPcsTransactionPC)
        For Each dbThis As DbPcsTransactionPC In lstRecords
            If dbThis.m_blnIsNew OrElse dbThis.m_blnIsDirty Then
                llstThis.AddLast(dbThis)
            End If
        Next
        Return Await BulkMergeAsync(llstThis.ToArray(), True, True, False, scConnection, stTransaction)
    End Function

    ''' <summary>
    ''' Like Sync, this uploads every record with delete enabled, so table rows whose key is not in
    ''' the list are removed. An empty list deletes every row.
    ''' </summary>
    Public Shared Async Function SyncAsync(ByVal lstRecords As List(Of DbPcsTransactionPC), ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Task(Of Changes)
        Return Await BulkMergeAsync(lstRecords.ToArray(), True, True, True, scConnection, stTransaction)
    End Function

    ''' <summary>
    ''' Async counterpart of the list Delete, returning the row count that the joined DELETE
    ''' reports.
    ''' </summary>
    Public Shared Async Function DeleteAsync(ByVal lstRecords As List(Of DbPcsTransactionPC), ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Task(Of Integer)
        Return Await BulkDeleteAsync(lstRecords.ToArray(), scConnection, stTransaction)
    End Function
    #End Region

End Class
