' Maps rows of the SQL Server table [Pallet] to objects that track their own changes, and persists
' them two ways: one row at a time through parameterised INSERT, UPDATE and DELETE commands, or in
' bulk through a #Source temporary table. Single-row loads read columns by position, in the order
' CreateSelect emits them, while the Ordinals class lets callers read by column name from their
' own queries. Each instance carries two flags, new and dirty. These flags choose between insert
' and update in Save, filter the list form of Save, and feed the __MODIFIED__ column that gates
' updates in the bulk MERGE. Bulk work runs in a fixed order: create #Source, bulk-copy rows into
' it, run a MERGE or a joined DELETE, then drop #Source. The drop is skipped only when a step
' failed inside a caller transaction. The async methods follow the same steps as their synchronous
' counterparts.
#Region "Imports"

Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Threading.Tasks
Imports System.ComponentModel

#End Region

''' <summary>
''' Each instance is one [Pallet] row. Shared members build and run the SQL, while instance members
''' carry the column values, the two change flags and the PropertyChanged notifications that data
''' binding can observe.
''' </summary>
Public Class DbPcsPallet
    Implements INotifyPropertyChanged

#Region "Constants"

    ''' <summary>
    ''' Assigned as CommandTimeout to each SqlCommand the class builds, including the temp-table
    ''' create and drop commands; the SqlBulkCopy uploads do not take a timeout from it.
    ''' </summary>
    Public Const SQLTIMEOUT As Integer = 30000
    ''' <summary>
    ''' Name of the extra bit column that ends both the merge DataTable and #Source. SetRowMerge
    ''' fills it from the dirty flag, and the MERGE updates a matched row only when it is 1.
    ''' </summary>
    Protected Const BULK_MERGE_MODIFIED_FLAG_FIELD As String = "__MODIFIED__"

#End Region

#Region "Field Name Constants"

    ''' <summary>
    ''' Bracketed column names in the order the positional reader constructor and SetRowMerge use,
    ''' with index 0 the key and index 23 MachineName. FieldLengths and FieldPrecisions are aligned
    ''' to these indexes, so adding or reordering a column means editing all three arrays together.
    ''' </summary>
    Public Shared ReadOnly EscapedSelectFields() As String = New String() { _
        "[fldPalletID]", _
        "[fldPalletQuantity]", _
        "[fldPalletWeight]", _
        "[fldPalletState]", _
        "[fldPalletDateTime]", _
        "[fldOperatorCode]", _
        "[fldPalletProductCode]", _
        "[fldPalletBatchNo]", _
        "[fldPalletUsedBy]", _
        "[fldPalletBayCode]", _
        "[fldPalletLocationID]", _
        "[fldPalletNote]", _
        "[fldPalletCompleted]", _
        "[fldPalletProductDescription]", _
        "[PalletTotalQty]", _
        "[PalletTotalWgt]", _
        "[BrandID]", _
        "[PalletIsStocktake]", _
        "[PalletPackOnDate]", _
        "[PalletInStorageEnable]", _
        "[PalletInStorageDate]", _
        "[PalletOuStorageEnable]", _
        "[PalletOutStorageDate]", _
        "[MachineName]"}

#End Region

#Region "Field Length Constants"

    ''' <summary>
    ''' Per-column character length, or Nothing where none applies, aligned index for index with
    ''' EscapedSelectFields. For example, index 6 ([fldPalletProductCode]) is 25 and index 23
    ''' ([MachineName]) is 50, matching the FieldLength_ constants below; index 15 holds 18 for
    ''' [PalletTotalWgt].
    ''' </summary>
    Public Shared ReadOnly FieldLengths() As Integer? = New Integer?() { _
        Nothing, _
        Nothing, _
        Nothing, _
        Nothing, _
        Nothing, _
        Nothing, _
        25, _
        15, _
        Nothing, _
        20, _
        Nothing, _
        50, _
        Nothing, _
        Nothing, _
        Nothing, _
        18, _
        Nothing, _
        Nothing, _
        Nothing, _
        Nothing, _
        Nothing, _
        Nothing, _
        Nothing, _
        50}

#End Region

#Region "Field Precision Constants"

    ''' <summary>
    ''' Per-column precision value, aligned with EscapedSelectFields; only index 15
    ''' ([PalletTotalWgt]) has one, 4, which pairs with the length of 18 at the same index in
    ''' FieldLengths.
    ''' </summary>
    Public Shared ReadOnly FieldPrecisions() As Integer? = New Integer?() { _
        Nothing, _
        Nothing, _
        Nothing, _
        Nothing, _
        Nothing, _
        Nothing, _
        Nothing, _
        Nothing, _
        Nothing, _
        Nothing, _
        Nothing, _
        Nothing, _
        Nothing, _
        Nothing, _
        Nothing, _
        4, _
        Nothing, _
        Nothing, _
        Nothing, _
        Nothing, _
        Nothing, _
        Nothing, _
        Nothing, _
        Nothing}

#End Region

#Region "Field Length Constants"

    ''' <summary>
    ''' Named copies of the non-Nothing entries in FieldLengths and FieldPrecisions; a change to one
    ''' must be mirrored in the array at the matching index (6, 7, 9, 11, 15 or 23).
    ''' </summary>
    Public Shared ReadOnly FieldLength_fldPalletProductCode As Integer = 25
    Public Shared ReadOnly FieldLength_fldPalletBatchNo As Integer = 15
    Public Shared ReadOnly FieldLength_fldPalletBayCode As Integer = 20
    Public Shared ReadOnly FieldLength_fldPalletNote As Integer = 50
    Public Shared ReadOnly FieldLength_PalletTotalWgt As Integer = 18
    Public Shared ReadOnly FieldPrecision_PalletTotalWgt As Integer = 4
    Public Shared ReadOnly FieldLength_MachineName As Integer = 50

#End Region

#Region "Private Members"

    ''' <summary>
    ''' One backing field per column. The non-Nullable ones (key, quantity, weight, state, the two
    ''' plain dates, operator code) are read from the database without a DBNull check, while strings
    ''' and Nullable fields map Nothing to DBNull and back.
    ''' </summary>
    Private m_lngfldPalletID As Long
    Private m_decfldPalletQuantity As Decimal
    Private m_decfldPalletWeight As Decimal
    Private m_blnfldPalletState As Boolean
    Private m_dfldPalletDateTime As Date
    Private m_shtfldOperatorCode As Short
    Private m_strfldPalletProductCode As String
    Private m_strfldPalletBatchNo As String
    Private m_dfldPalletUsedBy As Date
    Private m_strfldPalletBayCode As String
    Private m_lngfldPalletLocationID As Nullable(Of Long)
    Private m_strfldPalletNote As String
    Private m_blnfldPalletCompleted As Nullable(Of Boolean)
    Private m_strfldPalletProductDescription As String
    Private m_intPalletTotalQty As Nullable(Of Integer)
    Private m_decPalletTotalWgt As Nullable(Of Decimal)
    Private m_gBrandID As Nullable(Of Guid)
    Private m_blnPalletIsStocktake As Nullable(Of Boolean)
    Private m_dPalletPackOnDate As Nullable(Of Date)
    Private m_blnPalletInStorageEnable As Nullable(Of Boolean)
    Private m_dPalletInStorageDate As Nullable(Of Date)
    Private m_blnPalletOuStorageEnable As Nullable(Of Boolean)
    Private m_dPalletOutStorageDate As Nullable(Of Date)
    Private m_strMachineName As String

    ''' <summary>
    ''' True only for objects built by the parameterless constructor. It makes Save insert instead
    ''' of update and makes Delete a no-op, and it is cleared after a successful Save or bulk merge.
    ''' </summary>
    Private m_blnIsNew As Boolean
    ''' <summary>
    ''' Set by every property setter except fldPalletID, and only when the value actually changes.
    ''' Save uses it to decide whether an update is needed, and SetRowMerge copies it into
    ''' __MODIFIED__.
    ''' </summary>
    Private m_blnIsDirty As Boolean

#End Region

#Region "Changed Event"

    ''' <summary>
    ''' Raised through RaisePropertyChanged by each setter, and only when the new value differs from
    ''' the stored one, so listeners do not see no-op assignments.
    ''' </summary>
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

#End Region

#Region "Public Properties"

    ''' <summary>
    ''' The setter raises PropertyChanged but leaves the dirty flag alone, so changing only the key
    ''' does not by itself make Save issue an update. Save and the merge write the
    ''' database-generated id back through this property.
    ''' </summary>
    Public Property fldPalletID() As Long
        Get
            Return m_lngfldPalletID
        End Get
        Set(ByVal lngValue As Long)
            ' Object.Equals boxes both values and compares them, so assigning the value already
            ' held raises nothing.
            If Not Object.Equals(m_lngfldPalletID, lngValue) Then
                m_lngfldPalletID = lngValue
                RaisePropertyChanged("fldPalletID")
            End If
        End Set
    End Property


    Public Property fldPalletQuantity() As Decimal
        Get
            Return m_decfldPalletQuantity
        End Get
        Set(ByVal decValue As Decimal)
            ' Every setter below follows the same pattern: compare with Object.Equals, store, mark
            ' dirty, then notify. For Nullable and String properties two Nothing values compare
            ' equal, so clearing an already empty value is a no-op.
            If Not Object.Equals(m_decfldPalletQuantity, decValue) Then
                m_decfldPalletQuantity = decValue
                m_blnIsDirty = True
                RaisePropertyChanged("fldPalletQuantity")
            End If
        End Set
    End Property

    Public Property fldPalletWeight() As Decimal
        Get
            Return m_decfldPalletWeight
        End Get
        Set(ByVal decValue As Decimal)
            If Not Object.Equals(m_decfldPalletWeight, decValue) Then
                m_decfldPalletWeight = decValue
                m_blnIsDirty = True
                RaisePropertyChanged("fldPalletWeight")
            End If
        End Set
    End Property

    Public Property fldPalletState() As Boolean
        Get
            Return m_blnfldPalletState
        End Get
        Set(ByVal blnValue As Boolean)
            If Not Object.Equals(m_blnfldPalletState, blnValue) Then
                m_blnfldPalletState = blnValue
                m_blnIsDirty = True
                RaisePropertyChanged("fldPalletState")
            End If
        End Set
    End Property

    Public Property fldPalletDateTime() As Date
        Get
            Return m_dfldPalletDateTime
        End Get
        Set(ByVal dtmValue As Date)
            If Not Object.Equals(m_dfldPalletDateTime, dtmValue) Then
                m_dfldPalletDateTime = dtmValue
                m_blnIsDirty = True
                RaisePropertyChanged("fldPalletDateTime")
            End If
        End Set
    End Property

    Public Property fldOperatorCode() As Short
        Get
            Return m_shtfldOperatorCode
        End Get
        Set(ByVal shtValue As Short)
            If Not Object.Equals(m_shtfldOperatorCode, shtValue) Then
                m_shtfldOperatorCode = shtValue
                m_blnIsDirty = True
                RaisePropertyChanged("fldOperatorCode")
            End If
        End Set
    End Property

    Public Property fldPalletProductCode() As String
        Get
            Return m_strfldPalletProductCode
        End Get
        Set(ByVal strValue As String)
            ' String comparison through Object.Equals is ordinal and case-sensitive, so changing
            ' only letter case, such as "abc" to "ABC", counts as a change and marks the record
            ' dirty.
            If Not Object.Equals(m_strfldPalletProductCode, strValue) Then
                m_strfldPalletProductCode = strValue
                m_blnIsDirty = True
                RaisePropertyChanged("fldPalletProductCode")
            End If
        End Set
    End Property

    Public Property fldPalletBatchNo() As String
        Get
            Return m_strfldPalletBatchNo
        End Get
        Set(ByVal strValue As String)
            If Not Object.Equals(m_strfldPalletBatchNo, strValue) Then
                m_strfldPalletBatchNo = strValue
                m_blnIsDirty = True
                RaisePropertyChanged("fldPalletBatchNo")
            End If
        End Set
    End Property

    Public Property fldPalletUsedBy() As Date
        Get
            Return m_dfldPalletUsedBy
        End Get
        Set(ByVal dtmValue As Date)
            If Not Object.Equals(m_dfldPalletUsedBy, dtmValue) Then
                m_dfldPalletUsedBy = dtmValue
                m_blnIsDirty = True
                RaisePropertyChanged("fldPalletUsedBy")
            End If
        End Set
    End Property

    Public Property fldPalletBayCode() As String
        Get
            Return m_strfldPalletBayCode
        End Get
        Set(ByVal strValue As String)
            If Not Object.Equals(m_strfldPalletBayCode, strValue) Then
                m_strfldPalletBayCode = strValue
                m_blnIsDirty = True
                RaisePropertyChanged("fldPalletBayCode")
            End If
        End Set
    End Property

    Public Property fldPalletLocationID() As Nullable(Of Long)
        Get
            Return m_lngfldPalletLocationID
        End Get
        Set(ByVal lngValue As Nullable(Of Long))
            ' Nullable values are boxed before comparison: an empty Nullable boxes to Nothing and
            ' a set one boxes to the plain Long, so going from Nothing to 0 counts as a change.
            If Not Object.Equals(m_lngfldPalletLocationID, lngValue) Then
                m_lngfldPalletLocationID = lngValue
                m_blnIsDirty = True
                RaisePropertyChanged("fldPalletLocationID")
            End If
        End Set
    End Property

    Public Property fldPalletNote() As String
        Get
            Return m_strfldPalletNote
        End Get
        Set(ByVal strValue As String)
            If Not Object.Equals(m_strfldPalletNote, strValue) Then
                m_strfldPalletNote = strValue
                m_blnIsDirty = True
                RaisePropertyChanged("fldPalletNote")
            End If
        End Set
    End Property

    Public Property fldPalletCompleted() As Nullable(Of Boolean)
        Get
            Return m_blnfldPalletCompleted
        End Get
        Set(ByVal blnValue As Nullable(Of Boolean))
            If Not Object.Equals(m_blnfldPalletCompleted, blnValue) Then
                m_blnfldPalletCompleted = blnValue
                m_blnIsDirty = True
                RaisePropertyChanged("fldPalletCompleted")
            End If
        End Set
    End Property

    Public Property fldPalletProductDescription() As String
        Get
            Return m_strfldPalletProductDescription
        End Get
        Set(ByVal strValue As String)
            If Not Object.Equals(m_strfldPalletProductDescription, strValue) Then
                m_strfldPalletProductDescription = strValue
                m_blnIsDirty = True
                RaisePropertyChanged("fldPalletProductDescription")
            End If
        End Set
    End Property

    Public Property PalletTotalQty() As Nullable(Of Integer)
        Get
            Return m_intPalletTotalQty
        End Get
        Set(ByVal intValue As Nullable(Of Integer))
            If Not Object.Equals(m_intPalletTotalQty, intValue) Then
                m_intPalletTotalQty = intValue
                m_blnIsDirty = True
                RaisePropertyChanged("PalletTotalQty")
            End If
        End Set
    End Property

    Public Property PalletTotalWgt() As Nullable(Of Decimal)
        Get
            Return m_decPalletTotalWgt
        End Get
        Set(ByVal decValue As Nullable(Of Decimal))
            ' Decimal equality compares numeric value, so assigning 1.00 when 1.0 is stored is not
            ' a change and leaves the dirty flag as it was.
            If Not Object.Equals(m_decPalletTotalWgt, decValue) Then
                m_decPalletTotalWgt = decValue
                m_blnIsDirty = True
                RaisePropertyChanged("PalletTotalWgt")
            End If
        End Set
    End Property

    Public Property BrandID() As Nullable(Of Guid)
        Get
            Return m_gBrandID
        End Get
        Set(ByVal gValue As Nullable(Of Guid))
            If Not Object.Equals(m_gBrandID, gValue) Then
                m_gBrandID = gValue
                m_blnIsDirty = True
                RaisePropertyChanged("BrandID")
            End If
        End Set
    End Property

    Public Property PalletIsStocktake() As Nullable(Of Boolean)
        Get
            Return m_blnPalletIsStocktake
        End Get
        Set(ByVal blnValue As Nullable(Of Boolean))
            If Not Object.Equals(m_blnPalletIsStocktake, blnValue) Then
                m_blnPalletIsStocktake = blnValue
                m_blnIsDirty = True
                RaisePropertyChanged("PalletIsStocktake")
            End If
        End Set
    End Property

    Public Property PalletPackOnDate() As Nullable(Of Date)
        Get
            Return m_dPalletPackOnDate
        End Get
        Set(ByVal dValue As Nullable(Of Date))
            If Not Object.Equals(m_dPalletPackOnDate, dValue) Then
                m_dPalletPackOnDate = dValue
                m_blnIsDirty = True
                RaisePropertyChanged("PalletPackOnDate")
            End If
        End Set
    End Property

    Public Property PalletInStorageEnable() As Nullable(Of Boolean)
        Get
            Return m_blnPalletInStorageEnable
        End Get
        Set(ByVal blnValue As Nullable(Of Boolean))
            If Not Object.Equals(m_blnPalletInStorageEnable, blnValue) Then
                m_blnPalletInStorageEnable = blnValue
                m_blnIsDirty = True
                RaisePropertyChanged("PalletInStorageEnable")
            End If
        End Set
    End Property

    Public Property PalletInStorageDate() As Nullable(Of Date)
        Get
            Return m_dPalletInStorageDate
        End Get
        Set(ByVal dValue As Nullable(Of Date))
            If Not Object.Equals(m_dPalletInStorageDate, dValue) Then
                m_dPalletInStorageDate = dValue
                m_blnIsDirty = True
                RaisePropertyChanged("PalletInStorageDate")
            End If
        End Set
    End Property

    Public Property PalletOuStorageEnable() As Nullable(Of Boolean)
        Get
            Return m_blnPalletOuStorageEnable
        End Get
        Set(ByVal blnValue As Nullable(Of Boolean))
            If Not Object.Equals(m_blnPalletOuStorageEnable, blnValue) Then
                m_blnPalletOuStorageEnable = blnValue
                m_blnIsDirty = True
                RaisePropertyChanged("PalletOuStorageEnable")
            End If
        End Set
    End Property

    Public Property PalletOutStorageDate() As Nullable(Of Date)
        Get
            Return m_dPalletOutStorageDate
        End Get
        Set(ByVal dValue As Nullable(Of Date))
            If Not Object.Equals(m_dPalletOutStorageDate, dValue) Then
                m_dPalletOutStorageDate = dValue
                m_blnIsDirty = True
                RaisePropertyChanged("PalletOutStorageDate")
            End If
        End Set
    End Property

    Public Property MachineName() As String
        Get
            Return m_strMachineName
        End Get
        Set(ByVal strValue As String)
            If Not Object.Equals(m_strMachineName, strValue) Then
                m_strMachineName = strValue
                m_blnIsDirty = True
                RaisePropertyChanged("MachineName")
            End If
        End Set
    End Property

#End Region

#Region "Constructors"

    ''' <summary>
    ''' Creates a record meant for insertion: IsNew is set so the first Save runs the INSERT and
    ''' reads back the generated key. All fields start at their type defaults, which for the key is
    ''' 0.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        m_blnIsNew = True
    End Sub

    ''' <summary>
    ''' Reads columns strictly by position, so the reader must come from a query that selects in
    ''' EscapedSelectFields order, as CreateSelect does. IsNew and IsDirty stay False, so a loaded
    ''' record is written back only after a setter changes something.
    ''' </summary>
    Protected Sub New(ByVal drReader As SqlDataReader)
        MyBase.New()

        ' Columns 0 to 5 and 8 are assigned without a DBNull check; a NULL in any of them makes
        ' the conversion throw, so the result must hold values there.
        m_lngfldPalletID = drReader(0)
        m_decfldPalletQuantity = drReader(1)
        m_decfldPalletWeight = drReader(2)
        m_blnfldPalletState = drReader(3)
        m_dfldPalletDateTime = drReader(4)
        m_shtfldOperatorCode = drReader(5)
        ' Nullable columns are tested with IsDBNull first: strings become Nothing and value types
        ' an empty Nullable, which the SetParams and SetRowMerge methods later turn back into
        ' DBNull.
        m_strfldPalletProductCode = If(drReader.IsDBNull(6), Nothing, drReader(6))
        m_strfldPalletBatchNo = If(drReader.IsDBNull(7), Nothing, drReader(7))
        m_dfldPalletUsedBy = drReader(8)
        m_strfldPalletBayCode = If(drReader.IsDBNull(9), Nothing, drReader(9))
        m_lngfldPalletLocationID = If(drReader.IsDBNull(10), Nothing, New Nullable(Of Long)(drReader(10)))
        m_strfldPalletNote = If(drReader.IsDBNull(11), Nothing, drReader(11))
        m_blnfldPalletCompleted = If(drReader.IsDBNull(12), Nothing, New Nullable(Of Boolean)(drReader(12)))
        m_strfldPalletProductDescription = If(drReader.IsDBNull(13), Nothing, drReader(13))
        m_intPalletTotalQty = If(drReader.IsDBNull(14), Nothing, New Nullable(Of Integer)(drReader(14)))
        m_decPalletTotalWgt = If(drReader.IsDBNull(15), Nothing, New Nullable(Of Decimal)(drReader(15)))
        m_gBrandID = If(drReader.IsDBNull(16), Nothing, New Nullable(Of Guid)(drReader(16)))
        m_blnPalletIsStocktake = If(drReader.IsDBNull(17), Nothing, New Nullable(Of Boolean)(drReader(17)))
        m_dPalletPackOnDate = If(drReader.IsDBNull(18), Nothing, New Nullable(Of Date)(drReader(18)))
        m_blnPalletInStorageEnable = If(drReader.IsDBNull(19), Nothing, New Nullable(Of Boolean)(drReader(19)))
        m_dPalletInStorageDate = If(drReader.IsDBNull(20), Nothing, New Nullable(Of Date)(drReader(20)))
        m_blnPalletOuStorageEnable = If(drReader.IsDBNull(21), Nothing, New Nullable(Of Boolean)(drReader(21)))
        m_dPalletOutStorageDate = If(drReader.IsDBNull(22), Nothing, New Nullable(Of Date)(drReader(22)))
        m_strMachineName = If(drReader.IsDBNull(23), Nothing, drReader(23))

    End Sub

    ''' <summary>
    ''' Name-based counterpart for result sets with any column set or order. Each field is read only
    ''' when Ordinals found its column, so absent columns keep their type default. Unlike the
    ''' positional constructor, it is public, so callers can build records from their own joins.
    ''' </summary>
    Public Sub New(ByVal drReader As SqlDataReader, ByVal oOrdinals As Ordinals)
        MyBase.New()

        ' An ordinal of -1 means the column is missing from the result. The non-Nullable fields
        ' then stay at 0, False or the default Date instead of throwing.
        If oOrdinals.FieldfldPalletID > -1 Then m_lngfldPalletID = drReader(oOrdinals.FieldfldPalletID)
        If oOrdinals.FieldfldPalletQuantity > -1 Then m_decfldPalletQuantity = drReader(oOrdinals.FieldfldPalletQuantity)
        If oOrdinals.FieldfldPalletWeight > -1 Then m_decfldPalletWeight = drReader(oOrdinals.FieldfldPalletWeight)
        If oOrdinals.FieldfldPalletState > -1 Then m_blnfldPalletState = drReader(oOrdinals.FieldfldPalletState)
        If oOrdinals.FieldfldPalletDateTime > -1 Then m_dfldPalletDateTime = drReader(oOrdinals.FieldfldPalletDateTime)
        If oOrdinals.FieldfldOperatorCode > -1 Then m_shtfldOperatorCode = drReader(oOrdinals.FieldfldOperatorCode)
        If oOrdinals.FieldfldPalletProductCode > -1 Then m_strfldPalletProductCode = If(drReader.IsDBNull(oOrdinals.FieldfldPalletProductCode), Nothing, drReader(oOrdinals.FieldfldPalletProductCode))
        If oOrdinals.FieldfldPalletBatchNo > -1 Then m_strfldPalletBatchNo = If(drReader.IsDBNull(oOrdinals.FieldfldPalletBatchNo), Nothing, drReader(oOrdinals.FieldfldPalletBatchNo))
        If oOrdinals.FieldfldPalletUsedBy > -1 Then m_dfldPalletUsedBy = drReader(oOrdinals.FieldfldPalletUsedBy)
        If oOrdinals.FieldfldPalletBayCode > -1 Then m_strfldPalletBayCode = If(drReader.IsDBNull(oOrdinals.FieldfldPalletBayCode), Nothing, drReader(oOrdinals.FieldfldPalletBayCode))
        If oOrdinals.FieldfldPalletLocationID > -1 Then m_lngfldPalletLocationID = If(drReader.IsDBNull(oOrdinals.FieldfldPalletLocationID), Nothing, New Nullable(Of Long)(drReader(oOrdinals.FieldfldPalletLocationID)))
        If oOrdinals.FieldfldPalletNote > -1 Then m_strfldPalletNote = If(drReader.IsDBNull(oOrdinals.FieldfldPalletNote), Nothing, drReader(oOrdinals.FieldfldPalletNote))
        If oOrdinals.FieldfldPalletCompleted > -1 Then m_blnfldPalletCompleted = If(drReader.IsDBNull(oOrdinals.FieldfldPalletCompleted), Nothing, New Nullable(Of Boolean)(drReader(oOrdinals.FieldfldPalletCompleted)))
        If oOrdinals.FieldfldPalletProductDescription > -1 Then m_strfldPalletProductDescription = If(drReader.IsDBNull(oOrdinals.FieldfldPalletProductDescription), Nothing, drReader(oOrdinals.FieldfldPalletProductDescription))
        If oOrdinals.FieldPalletTotalQty > -1 Then m_intPalletTotalQty = If(drReader.IsDBNull(oOrdinals.FieldPalletTotalQty), Nothing, New Nullable(Of Integer)(drReader(oOrdinals.FieldPalletTotalQty)))
        If oOrdinals.FieldPalletTotalWgt > -1 Then m_decPalletTotalWgt = If(drReader.IsDBNull(oOrdinals.FieldPalletTotalWgt), Nothing, New Nullable(Of Decimal)(drReader(oOrdinals.FieldPalletTotalWgt)))
        If oOrdinals.FieldBrandID > -1 Then m_gBrandID = If(drReader.IsDBNull(oOrdinals.FieldBrandID), Nothing, New Nullable(Of Guid)(drReader(oOrdinals.FieldBrandID)))
        If oOrdinals.FieldPalletIsStocktake > -1 Then m_blnPalletIsStocktake = If(drReader.IsDBNull(oOrdinals.FieldPalletIsStocktake), Nothing, New Nullable(Of Boolean)(drReader(oOrdinals.FieldPalletIsStocktake)))
        If oOrdinals.FieldPalletPackOnDate > -1 Then m_dPalletPackOnDate = If(drReader.IsDBNull(oOrdinals.FieldPalletPackOnDate), Nothing, New Nullable(Of Date)(drReader(oOrdinals.FieldPalletPackOnDate)))
        If oOrdinals.FieldPalletInStorageEnable > -1 Then m_blnPalletInStorageEnable = If(drReader.IsDBNull(oOrdinals.FieldPalletInStorageEnable), Nothing, New Nullable(Of Boolean)(drReader(oOrdinals.FieldPalletInStorageEnable)))
        If oOrdinals.FieldPalletInStorageDate > -1 Then m_dPalletInStorageDate = If(drReader.IsDBNull(oOrdinals.FieldPalletInStorageDate), Nothing, New Nullable(Of Date)(drReader(oOrdinals.FieldPalletInStorageDate)))
        If oOrdinals.FieldPalletOuStorageEnable > -1 Then m_blnPalletOuStorageEnable = If(drReader.IsDBNull(oOrdinals.FieldPalletOuStorageEnable), Nothing, New Nullable(Of Boolean)(drReader(oOrdinals.FieldPalletOuStorageEnable)))
        If oOrdinals.FieldPalletOutStorageDate > -1 Then m_dPalletOutStorageDate = If(drReader.IsDBNull(oOrdinals.FieldPalletOutStorageDate), Nothing, New Nullable(Of Date)(drReader(oOrdinals.FieldPalletOutStorageDate)))
        If oOrdinals.FieldMachineName > -1 Then m_strMachineName = If(drReader.IsDBNull(oOrdinals.FieldMachineName), Nothing, drReader(oOrdinals.FieldMachineName))

    End Sub

#End Region

#Region "Raise Property Changed"

    ''' <summary>
    ''' Single point that raises PropertyChanged; VB's RaiseEvent does nothing when no handler is
    ''' attached, so no null check is needed.
    ''' </summary>
    Protected Sub RaisePropertyChanged(ByVal strPropertyName As String)

        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(strPropertyName))

    End Sub

#End Region

#Region "Set Params, Row"

    ''' <summary>
    ''' Fills the 23 parameters CreateInsert adds, by index and in the same order. There is no key
    ''' parameter because the database generates the key, so index 0 is quantity here while it is
    ''' the key in SetParamsUpdate. Reordering CreateInsert's Parameters.Add calls without changing
    ''' these indexes would put values into the wrong columns.
    ''' </summary>
    Protected Sub SetParamsInsert(ByVal scCommand As SqlCommand)

        scCommand.Parameters(0).Value = m_decfldPalletQuantity
        scCommand.Parameters(1).Value = m_decfldPalletWeight
        scCommand.Parameters(2).Value = m_blnfldPalletState
        scCommand.Parameters(3).Value = m_dfldPalletDateTime
        scCommand.Parameters(4).Value = m_shtfldOperatorCode
        ' DirectCast to Object gives both branches of If the common type Object, so DBNull.Value
        ' and the string can come from one expression. Nothing is translated to DBNull.Value, the
        ' value ADO.NET uses for SQL NULL.
        scCommand.Parameters(5).Value = If(m_strfldPalletProductCode Is Nothing, DBNull.Value, DirectCast(m_strfldPalletProductCode, Object))
        scCommand.Parameters(6).Value = If(m_strfldPalletBatchNo Is Nothing, DBNull.Value, DirectCast(m_strfldPalletBatchNo, Object))
        scCommand.Parameters(7).Value = m_dfldPalletUsedBy
        scCommand.Parameters(8).Value = If(m_strfldPalletBayCode Is Nothing, DBNull.Value, DirectCast(m_strfldPalletBayCode, Object))
        ' For a Nullable field, Is Nothing tests whether it holds a value; the DirectCast boxes
        ' the underlying Long, so a set value goes out as a plain number.
        scCommand.Parameters(9).Value = If(m_lngfldPalletLocationID Is Nothing, DBNull.Value, DirectCast(m_lngfldPalletLocationID, Object))
        scCommand.Parameters(10).Value = If(m_strfldPalletNote Is Nothing, DBNull.Value, DirectCast(m_strfldPalletNote, Object))
        scCommand.Parameters(11).Value = If(m_blnfldPalletCompleted Is Nothing, DBNull.Value, DirectCast(m_blnfldPalletCompleted, Object))
        scCommand.Parameters(12).Value = If(m_strfldPalletProductDescription Is Nothing, DBNull.Value, DirectCast(m_strfldPalletProductDescription, Object))
        scCommand.Parameters(13).Value = If(m_intPalletTotalQty Is Nothing, DBNull.Value, DirectCast(m_intPalletTotalQty, Object))
        scCommand.Parameters(14).Value = If(m_decPalletTotalWgt Is Nothing, DBNull.Value, DirectCast(m_decPalletTotalWgt, Object))
        scCommand.Parameters(15).Value = If(m_gBrandID Is Nothing, DBNull.Value, DirectCast(m_gBrandID, Object))
        scCommand.Parameters(16).Value = If(m_blnPalletIsStocktake Is Nothing, DBNull.Value, DirectCast(m_blnPalletIsStocktake, Object))
        scCommand.Parameters(17).Value = If(m_dPalletPackOnDate Is Nothing, DBNull.Value, DirectCast(m_dPalletPackOnDate, Object))
        scCommand.Parameters(18).Value = If(m_blnPalletInStorageEnable Is Nothing, DBNull.Value, DirectCast(m_blnPalletInStorageEnable, Object))
        scCommand.Parameters(19).Value = If(m_dPalletInStorageDate Is Nothing, DBNull.Value, DirectCast(m_dPalletInStorageDate, Object))
        scCommand.Parameters(20).Value = If(m_blnPalletOuStorageEnable Is Nothing, DBNull.Value, DirectCast(m_blnPalletOuStorageEnable, Object))
        scCommand.Parameters(21).Value = If(m_dPalletOutStorageDate Is Nothing, DBNull.Value, DirectCast(m_dPalletOutStorageDate, Object))
        scCommand.Parameters(22).Value = If(m_strMachineName Is Nothing, DBNull.Value, DirectCast(m_strMachineName, Object))

    End Sub

    Protected Sub SetParamsUpdate(ByVal scCommand As SqlCommand)

        scCommand.Parameters(0).Value = m_lngfldPalletID
        scCommand.Parameters(1).Value = m_decfldPalletQuantity
        scCommand.Parameters(2).Value = m_decfldPalletWeight
        scCommand.Parameters(3).Value = m_blnfldPalletState
        scCommand.Parameters(4).Value = m_dfldPalletDateTime
        scCommand.Parameters(5).Value = m_shtfldOperatorCode
        scCommand.Parameters(6).Value = If(m_strfldPalletProductCode Is Nothing, DBNull.Value, DirectCast(m_strfldPalletProductCode, Object))
        scCommand.Parameters(7).Value = If(m_strfldPalletBatchNo Is Nothing, DBNull.Value, DirectCast(m_strfldPalletBatchNo, Object))
        scCommand.Parameters(8).Value = m_dfldPalletUsedBy
        scCommand.Parameters(9).Value = If(m_strfldPalletBayCode Is Nothing, DBNull.Value, DirectCast(m_strfldPalletBayCode, Object))
        scCommand.Parameters(10).Value = If(m_lngfldPalletLocationID Is Nothing, DBNull.Value, DirectCast(m_lngfldPalletLocationID, Object))
        scCommand.Parameters(11).Value = If(m_strfldPalletNote Is Nothing, DBNull.Value, DirectCast(m_strfldPalletNote, Object))
        scCommand.Parameters(12).Value = If(m_blnfldPalletCompleted Is Nothing, DBNull.Value, DirectCast(m_blnfldPalletCompleted, Object))
        scCommand.Parameters(13).Value = If(m_strfldPalletProductDescription Is Nothing, DBNull.Value, DirectCast(m_strfldPalletProductDescription, Object))
        scCommand.Parameters(14).Value = If(m_intPalletTotalQty Is Nothing, DBNull.Value, DirectCast(m_intPalletTotalQty, Object))
        scCommand.Parameters(15).Value = If(m_decPalletTotalWgt Is Nothing, DBNull.Value, DirectCast(m_decPalletTotalWgt, Object))
        scCommand.Parameters(16).Value = If(m_gBrandID Is Nothing, DBNull.Value, DirectCast(m_gBrandID, Object))
        scCommand.Parameters(17).Value = If(m_blnPalletIsStocktake Is Nothing, DBNull.Value, DirectCast(m_blnPalletIsStocktake, Object))
        scCommand.Parameters(18).Value = If(m_dPalletPackOnDate Is Nothing, DBNull.Value, DirectCast(m_dPalletPackOnDate, Object))
        scCommand.Parameters(19).Value = If(m_blnPalletInStorageEnable Is Nothing, DBNull.Value, DirectCast(m_blnPalletInStorageEnable, Object))
        scCommand.Parameters(20).Value = If(m_dPalletInStorageDate Is Nothing, DBNull.Value, DirectCast(m_dPalletInStorageDate, Object))
        scCommand.Parameters(21).Value = If(m_blnPalletOuStorageEnable Is Nothing, DBNull.Value, DirectCast(m_blnPalletOuStorageEnable, Object))
        scCommand.Parameters(22).Value = If(m_dPalletOutStorageDate Is Nothing, DBNull.Value, DirectCast(m_dPalletOutStorageDate, Object))
        scCommand.Parameters(23).Value = If(m_strMachineName Is Nothing, DBNull.Value, DirectCast(m_strMachineName, Object))

    End Sub

    ''' <summary>
    ''' Only the key is bound. Delete returns before reaching this for new records, whose key is
    ''' still 0.
    ''' </summary>
    Protected Sub SetParamsDelete(ByVal scCommand As SqlCommand)

        scCommand.Parameters(0).Value = m_lngfldPalletID

    End Sub

    ''' <summary>
    ''' Writes one #Source staging row: indexes 0 to 23 follow EscapedSelectFields order and index
    ''' 24 is __MODIFIED__, taken from the dirty flag. The key is always written, even for a new
    ''' record, where it is 0; the MERGE then chooses insert or update by matching that key.
    ''' </summary>
    Protected Sub SetRowMerge(ByVal drRow As DataRow)

        drRow(0) = m_lngfldPalletID
        drRow(1) = m_decfldPalletQuantity
        drRow(2) = m_decfldPalletWeight
        drRow(3) = m_blnfldPalletState
        drRow(4) = m_dfldPalletDateTime
        drRow(5) = m_shtfldOperatorCode
        drRow(6) = If(m_strfldPalletProductCode Is Nothing, DBNull.Value, DirectCast(m_strfldPalletProductCode, Object))
        drRow(7) = If(m_strfldPalletBatchNo Is Nothing, DBNull.Value, DirectCast(m_strfldPalletBatchNo, Object))
        drRow(8) = m_dfldPalletUsedBy
        drRow(9) = If(m_strfldPalletBayCode Is Nothing, DBNull.Value, DirectCast(m_strfldPalletBayCode, Object))
        drRow(10) = If(m_lngfldPalletLocationID Is Nothing, DBNull.Value, DirectCast(m_lngfldPalletLocationID, Object))
        drRow(11) = If(m_strfldPalletNote Is Nothing, DBNull.Value, DirectCast(m_strfldPalletNote, Object))
        drRow(12) = If(m_blnfldPalletCompleted Is Nothing, DBNull.Value, DirectCast(m_blnfldPalletCompleted, Object))
        drRow(13) = If(m_strfldPalletProductDescription Is Nothing, DBNull.Value, DirectCast(m_strfldPalletProductDescription, Object))
        drRow(14) = If(m_intPalletTotalQty Is Nothing, DBNull.Value, DirectCast(m_intPalletTotalQty, Object))
        drRow(15) = If(m_decPalletTotalWgt Is Nothing, DBNull.Value, DirectCast(m_decPalletTotalWgt, Object))
        drRow(16) = If(m_gBrandID Is Nothing, DBNull.Value, DirectCast(m_gBrandID, Object))
        drRow(17) = If(m_blnPalletIsStocktake Is Nothing, DBNull.Value, DirectCast(m_blnPalletIsStocktake, Object))
        drRow(18) = If(m_dPalletPackOnDate Is Nothing, DBNull.Value, DirectCast(m_dPalletPackOnDate, Object))
        drRow(19) = If(m_blnPalletInStorageEnable Is Nothing, DBNull.Value, DirectCast(m_blnPalletInStorageEnable, Object))
        drRow(20) = If(m_dPalletInStorageDate Is Nothing, DBNull.Value, DirectCast(m_dPalletInStorageDate, Object))
        drRow(21) = If(m_blnPalletOuStorageEnable Is Nothing, DBNull.Value, DirectCast(m_blnPalletOuStorageEnable, Object))
        drRow(22) = If(m_dPalletOutStorageDate Is Nothing, DBNull.Value, DirectCast(m_dPalletOutStorageDate, Object))
        drRow(23) = If(m_strMachineName Is Nothing, DBNull.Value, DirectCast(m_strMachineName, Object))
        ' Feeds the NOT NULL __MODIFIED__ column. A matched row staged with False here is left
        ' unchanged by the merge, so Sync can send unchanged records without rewriting them.
        drRow(24) = m_blnIsDirty

    End Sub

    ''' <summary>
    ''' Stages only the key for the joined DELETE in BulkDelete.
    ''' </summary>
    Protected Sub SetRowDelete(ByVal drRow As DataRow)

        drRow(0) = m_lngfldPalletID

    End Sub

#End Region

#Region "Public Shared Sub Load, Save, Delete, Save List, Sync, Delete List"

    ''' <summary>
    ''' Counts every row of [Pallet]: CreateCount gets no WHERE parts, and the COUNT(*) result comes
    ''' back as an int that CType unboxes.
    ''' </summary>
    Public Shared Function GetCount(ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Integer

        Using scCommand As SqlCommand = CreateCount(Nothing, Nothing, scConnection, stTransaction)

            Return CType(LoadFromScalar(scCommand), Integer)

        End Using

    End Function

    ''' <summary>
    ''' Loads every row with no filter and no ORDER BY, so the list order is whatever SQL Server
    ''' returns.
    ''' </summary>
    Public Shared Function LoadAll(ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As List(Of DbPcsPallet)

        Using scCommand As SqlCommand = CreateSelect(Nothing, Nothing, Nothing, scConnection, stTransaction)

            Return LoadFromCommandList(scCommand)

        End Using

    End Function

    ''' <summary>
    ''' Returns the row whose key equals the argument, or Nothing when no row matches; the key is
    ''' passed as a BigInt parameter rather than spliced into the SQL text.
    ''' </summary>
    Public Shared Function LoadByID( _
        ByVal lngfldPalletID As Long, _
        ByVal scConnection As SqlConnection, _
        Optional ByVal stTransaction As SqlTransaction = Nothing) As DbPcsPallet

        Using scCommand As SqlCommand = CreateSelect( _
        New String() {"[fldPalletID] = @fldPalletID"}, _
        New SqlParameter() {CreateParam("@fldPalletID", SqlDbType.BigInt, lngfldPalletID)}, _
        Nothing, scConnection, stTransaction)

            Return LoadFromCommand(scCommand)

        End Using

    End Function

    ''' <summary>
    ''' Writes one record. A new one is inserted and receives its generated key; a loaded one is
    ''' updated only if a setter changed it; an unchanged loaded record causes no round trip. Both
    ''' flags are cleared only after the statement succeeds, so if it throws they keep their values
    ''' and a retry repeats the same action.
    ''' </summary>
    Public Sub Save(ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing)

        If m_blnIsNew Then

            Using scCommand As SqlCommand = CreateInsert(scConnection, stTransaction)

                SetParamsInsert(scCommand)

                ' The INSERT batch ends with SELECT * FROM @Output, so the first column of the
                ' reader's first row is the new key.
                Using drReader As SqlDataReader = scCommand.ExecuteReader()

                    Try

                        If drReader.Read() Then

                            ' Goes through the property so listeners get PropertyChanged for the
                            ' new id; the setter does not touch the dirty flag.
                            Me.fldPalletID = drReader(0)

                        End If

                    Finally

                        drReader.Close()

                    End Try

                End Using

                ' Reached only after the reader has been read and closed, that is, after the
                ' INSERT succeeded; from now on Save takes the update branch.
                m_blnIsNew = False
                m_blnIsDirty = False

            End Using

        ElseIf m_blnIsDirty Then

            ' The update rewrites every column, not only the changed ones, and finds the row by
            ' fldPalletID.
            Using scCommand As SqlCommand = CreateUpdate(scConnection, stTransaction)

                SetParamsUpdate(scCommand)

                scCommand.ExecuteNonQuery()

                m_blnIsNew = False
                m_blnIsDirty = False

            End Using

        End If

    End Sub

    ''' <summary>
    ''' Deletes by key. A record that was never saved has no row in the table, so the method returns
    ''' without sending a command. Neither flag changes afterward, so the object still reports
    ''' itself as a saved record.
    ''' </summary>
    Public Sub Delete(ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing)

        If m_blnIsNew Then Exit Sub

        Using scCommand As SqlCommand = CreateDelete(scConnection, stTransaction)

            SetParamsDelete(scCommand)

            scCommand.ExecuteNonQuery()

        End Using

    End Sub

    ''' <summary>
    ''' Keeps only records that are new or dirty, then runs one bulk MERGE with insert and update on
    ''' and delete off, so rows missing from the list are untouched. Example: 10 loaded records, 2
    ''' of them edited, plus 1 new record stage 3 rows and return Inserted 1 and Updated 2. Only
    ''' those 3 records get their flags cleared; the other 8 are not sent.
    ''' </summary>
    Public Shared Function Save(ByVal lstRecords As List(Of DbPcsPallet), ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Changes

        Dim tRecord As DbPcsPallet
        Dim lstChanged As New LinkedList(Of DbPcsPallet)

        For Each tRecord In lstRecords

            ' Reading another instance's private flags is allowed because this code is inside the
            ' same class.
            If tRecord.m_blnIsNew OrElse tRecord.m_blnIsDirty Then lstChanged.AddLast(tRecord)

        Next

        Return BulkMerge(lstChanged.ToArray, True, True, False, scConnection, stTransaction)

    End Function

    ''' <summary>
    ''' Makes [Pallet] match the list: new records are inserted, dirty ones are updated, and every
    ''' table row whose key is not in the list is deleted, so an empty list deletes every row.
    ''' Example: the table holds keys 1, 2 and 3, and the list holds unchanged 1 and 3 plus one new
    ''' record. The result is Inserted 1, Updated 0, Deleted 1, Total 2.
    ''' </summary>
    Public Shared Function Sync(ByVal lstRecords As List(Of DbPcsPallet), ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Changes

        Return BulkMerge(lstRecords.ToArray, True, True, True, scConnection, stTransaction)

    End Function

    ''' <summary>
    ''' Deletes the rows whose keys are in the list and returns the number of table rows removed;
    ''' the objects' flags are not changed.
    ''' </summary>
    Public Shared Function Delete(ByVal lstRecords As List(Of DbPcsPallet), ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Integer

        Return BulkDelete(lstRecords.ToArray, scConnection, stTransaction)

    End Function

#End Region

#Region "Protected Shared Sub BulkMerge, LoadFromScalar, LoadFromCommand, LoadFromCommandList"

    ''' <summary>
    ''' Shared engine behind the list forms of Save and Sync. It creates #Source, uploads the
    ''' records so each gets its array position as __RecordIndex__, runs the MERGE built from the
    ''' three switches, and writes generated keys back by position. On success every record passed
    ''' in has both flags cleared, including ones the MERGE left alone. On failure the exception is
    ''' rethrown and the flags stay as they were.
    ''' </summary>
    Protected Shared Function BulkMerge( _
        ByVal atRecords() As DbPcsPallet, _
        ByVal blnInsert As Boolean, _
        ByVal blnUpdate As Boolean, _
        ByVal blnDelete As Boolean, _
        ByVal scConnection As SqlConnection, _
        ByVal stTransaction As SqlTransaction) As Changes

        ' Holds a caught exception so the Finally block can tell whether the work failed before
        ' the exception is rethrown. The table creation sits before Try, so if it fails there is
        ' nothing to drop.
        Dim oProcessError As Exception = Nothing

        ' create temporary table
        CreateMergeSourceTempTable(scConnection, stTransaction)

        ' upload records to temporary table
        Try

            ' Must run after #Source exists and before the MERGE reads it. All steps share one
            ' connection and transaction, because a local temp table is visible only to the
            ' session that created it.
            UploadMergeRecordsToTemp(atRecords, scConnection, stTransaction)

            Using scCommand As SqlCommand = CreateBulkMerge(blnInsert, blnUpdate, blnDelete, Nothing, scConnection, stTransaction)

                ' Assigning to the function name sets the return value; the flag loop below then
                ' runs, and the value is returned at End Function.
                BulkMerge = ProcessMerge(atRecords, scCommand, scConnection, stTransaction)

            End Using

        Catch oErr As Exception

            oProcessError = oErr

        Finally

            ' Drops #Source on success, and on failure only when there is no caller transaction.
            ' Inside a failed transaction the table is left in place and the rethrown exception is
            ' the original one, not one from a drop; if the caller rolls back, the table creation
            ' made inside that transaction is rolled back with it.
            If oProcessError Is Nothing OrElse stTransaction Is Nothing Then

                DropSourceTempTable(scConnection, stTransaction)

            End If

        End Try

        If oProcessError IsNot Nothing Then

            Throw oProcessError

        Else

            ' Runs only after the MERGE finished; the records' keys were already written back
            ' inside ProcessMerge.
            For Each toRecord In atRecords
                toRecord.m_blnIsNew = False
                toRecord.m_blnIsDirty = False
            Next

        End If

    End Function

    ''' <summary>
    ''' Deletes rows by key in bulk. It stages the keys in a one-column #Source, removes the
    ''' matching [Pallet] rows with a joined DELETE, and returns that DELETE's affected-row count.
    ''' It follows the same create, upload and drop sequence and error handling as BulkMerge, and it
    ''' does not touch the objects' flags.
    ''' </summary>
    Protected Shared Function BulkDelete( _
        ByVal atRecords() As DbPcsPallet, _
        ByVal scConnection As SqlConnection, _
        ByVal stTransaction As SqlTransaction) As Integer

        Dim drRow As DataRow
        Dim oProcessError As Exception = Nothing

        ' create temporary table
        CreateDeleteSourceTempTable(scConnection, stTransaction)

        ' upload records to temporary table
        Try

            ' The DataTable is filled in memory first so that all keys reach the server in one
            ' SqlBulkCopy call instead of one command per record.
            Using dtTable As DataTable = CreateBulkDeleteTable()

                For Each toRecord In atRecords

                    drRow = dtTable.NewRow

                    toRecord.SetRowDelete(drRow)

                    dtTable.Rows.Add(drRow)

                Next

                ' The copy runs on the caller's connection and transaction, the same session in
                ' which #Source was created.
                Using bcBulk As New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)

                    bcBulk.DestinationTableName = "#Source"

                    ' Maps columns by name; with a single key column on both sides this matches
                    ' ordinal mapping, but it keeps the copy independent of column order.
                    For Each oColumn As DataColumn In dtTable.Columns

                        bcBulk.ColumnMappings.Add(New SqlBulkCopyColumnMapping(oColumn.ColumnName, oColumn.ColumnName))

                    Next

                    bcBulk.WriteToServer(dtTable)

                End Using

            End Using

            Using scCommand As SqlCommand = CreateBulkDelete(scConnection, stTransaction)

                ' A Return inside Try still runs Finally first, so #Source is dropped before the
                ' count reaches the caller.
                Return scCommand.ExecuteNonQuery()

            End Using

        Catch oErr As Exception

            oProcessError = oErr

        Finally

            ' Same rule as in BulkMerge: the drop is skipped only when a step failed inside a
            ' caller transaction.
            If oProcessError Is Nothing OrElse stTransaction Is Nothing Then

                DropSourceTempTable(scConnection, stTransaction)

            End If

        End Try

        ' Reached only on failure, because on success the Return inside Try has already left the
        ' function.
        If oProcessError IsNot Nothing Then

            Throw oProcessError

        End If

    End Function

    ''' <summary>
    ''' Reads the MERGE's OUTPUT rows to count actions and copy generated keys back. Each row holds
    ''' the key from INSERTED, the action name and the staged __RecordIndex__, and the three
    ''' counters become a Changes value. Rows for deletes have no staged row, so their index is NULL
    ''' and no record is touched.
    ''' </summary>
    Protected Shared Function ProcessMerge( _
        ByVal atRecords() As DbPcsPallet, _
        ByVal scMerge As SqlCommand, _
        ByVal scConnection As SqlConnection, _
        ByVal stTransaction As SqlTransaction) As Changes

        Dim intInserted As Integer, intUpdated As Integer, intDeleted As Integer

        Using drReader As SqlDataReader = scMerge.ExecuteReader()

            Try

                While (drReader.Read)

                    ' Deleted rows come from NOT MATCHED BY SOURCE and have no s row, so their
                    ' __RecordIndex__ is NULL. For inserts and updates the index is the record's
                    ' array position.
                    If Not drReader.IsDBNull(2) Then

                        ' Relies on #Source numbering the uploaded rows 0, 1, 2 and so on in
                        ' DataTable order, which is array order. Example: the third record staged
                        ' has index 2, so an output row (57, INSERT, 2) sets
                        ' atRecords(2).fldPalletID to 57. For an update the key is the one already
                        ' held, so the setter sees no change and raises nothing.
                        atRecords(drReader(2)).fldPalletID = drReader(0)

                    End If

                    ' $action yields upper-case words, and lowering them makes the three Case
                    ' labels match; any other text is not counted.
                    Select Case CType(drReader(1), String).ToLower()

                        Case "insert"

                            intInserted = intInserted + 1


                        Case "update"

                            intUpdated = intUpdated + 1


                        Case "delete"

                            intDeleted = intDeleted + 1


                    End Select

                End While

            Finally

                drReader.Close()

            End Try

        End Using

        ' Changes adds the three counters together into Total.
        Return New Changes(intInserted, intUpdated, intDeleted)

    End Function

    ''' <summary>
    ''' Builds an in-memory table with one row per record, in array order, and bulk-copies it into
    ''' #Source on the caller's connection and transaction.
    ''' </summary>
    Protected Shared Sub UploadMergeRecordsToTemp(ByVal atRecords() As DbPcsPallet, ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction)

        Dim drRow As DataRow

        ' Rows are added in array order, which fixes the __RecordIndex__ each record receives in
        ' #Source; the Using block disposes the table after the copy.
        Using dtTable As DataTable = CreateBulkMergeTable()

            For Each toRecord In atRecords

                drRow = dtTable.NewRow

                toRecord.SetRowMerge(drRow)

                dtTable.Rows.Add(drRow)

            Next

            Using bcBulk As New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)

                bcBulk.DestinationTableName = "#Source"

                ' Name mappings are needed because #Source has __RecordIndex__ at position 24 and
                ' __MODIFIED__ at 25, while the DataTable has __MODIFIED__ at 24 and no index
                ' column. Mapped by ordinal, the flag would land in the identity column. Left
                ' unmapped, __RecordIndex__ is filled by the server's IDENTITY(0, 1).
                For Each oColumn As DataColumn In dtTable.Columns

                    bcBulk.ColumnMappings.Add(New SqlBulkCopyColumnMapping(oColumn.ColumnName, oColumn.ColumnName))

                Next

                ' Sends all rows in one bulk operation. A type or NOT NULL violation here throws
                ' before the MERGE runs, and BulkMerge then rethrows it.
                bcBulk.WriteToServer(dtTable)

            End Using

        End Using

    End Sub

    ''' <summary>
    ''' Creates the session-local staging table the MERGE reads from; it must not already exist on
    ''' the connection, or CREATE TABLE fails. Its columns match CreateBulkMergeTable by name, plus
    ''' __RecordIndex__, an identity starting at 0 that lines staged rows up with array positions.
    ''' __MODIFIED__ is declared NOT NULL.
    ''' </summary>
    Protected Shared Sub CreateMergeSourceTempTable(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction)

        ' String columns are declared VARCHAR(MAX) or NVARCHAR(MAX) here, so any length limit
        ' applies only when the MERGE writes into [Pallet], not during the bulk copy.
        Const SQL_TEMP_TABLE_QUERY As String = _
            "CREATE TABLE [#Source] ([fldPalletID] BIGINT, [fldPalletQuantity] SMALLMONEY, [fldPalletWeight] SMALLMONEY, [fldPalletState] BIT, [fldPalletDateTime] DATETIME, [fldOperatorCode] SMALLINT, [fldPalletProductCode] VARCHAR(MAX), [fldPalletBatchNo] VARCHAR(MAX), [fldPalletUsedBy] DATETIME, [fldPalletBayCode] VARCHAR(MAX), [fldPalletLocationID] BIGINT, [fldPalletNote] VARCHAR(MAX), [fldPalletCompleted] BIT, [fldPalletProductDescription] NVARCHAR(MAX), [PalletTotalQty] INT, [PalletTotalWgt] DECIMAL(29,9), [BrandID] UNIQUEIDENTIFIER, [PalletIsStocktake] BIT, [PalletPackOnDate] DATETIME, [PalletInStorageEnable] BIT, [PalletInStorageDate] DATETIME, [PalletOuStorageEnable] BIT, [PalletOutStorageDate] DATETIME, [MachineName] NVARCHAR(MAX), [__RecordIndex__] BIGINT IDENTITY(0, 1), [__MODIFIED__] BIT NOT NULL)"

        Using scCommand As New SqlCommand(SQL_TEMP_TABLE_QUERY, scConnection, stTransaction)

            scCommand.CommandTimeout = SQLTIMEOUT
            scCommand.ExecuteNonQuery()

        End Using

    End Sub

    ''' <summary>
    ''' Staging table for BulkDelete, holding only the key. It shares the #Source name with the
    ''' merge table, so only one bulk operation can stage on a connection at a time.
    ''' </summary>
    Protected Shared Sub CreateDeleteSourceTempTable(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction)

        Const SQL_TEMP_TABLE_QUERY As String = _
            "CREATE TABLE [#Source] ([fldPalletID] BIGINT)"

        Using scCommand As New SqlCommand(SQL_TEMP_TABLE_QUERY, scConnection, stTransaction)

            scCommand.CommandTimeout = SQLTIMEOUT
            scCommand.ExecuteNonQuery()

        End Using

    End Sub

    ''' <summary>
    ''' Removes #Source; called from the Finally blocks of both the synchronous and the async bulk
    ''' methods.
    ''' </summary>
    Protected Shared Sub DropSourceTempTable(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction)

        Const SQL_DROP_TEMP_TABLE_QUERY As String = _
            "DROP TABLE [#Source]"

        Using scCommand As New SqlCommand(SQL_DROP_TEMP_TABLE_QUERY, scConnection, stTransaction)

            scCommand.CommandTimeout = SQLTIMEOUT
            scCommand.ExecuteNonQuery()

        End Using

    End Sub

    ''' <summary>
    ''' In-memory counterpart of #Source without __RecordIndex__. Column names must equal those in
    ''' #Source because SqlBulkCopy is mapped by name, and the column order must match the indexes 0
    ''' to 24 that SetRowMerge writes.
    ''' </summary>
    Protected Shared Function CreateBulkMergeTable() As DataTable

        Dim dtTable As New DataTable("Pallet")

        dtTable.Columns.AddRange(New DataColumn() { _
            New DataColumn("fldPalletID", GetType(Long)), _
            New DataColumn("fldPalletQuantity", GetType(Decimal)), _
            New DataColumn("fldPalletWeight", GetType(Decimal)), _
            New DataColumn("fldPalletState", GetType(Boolean)), _
            New DataColumn("fldPalletDateTime", GetType(DateTime)), _
            New DataColumn("fldOperatorCode", GetType(Short)), _
            New DataColumn("fldPalletProductCode", GetType(String)), _
            New DataColumn("fldPalletBatchNo", GetType(String)), _
            New DataColumn("fldPalletUsedBy", GetType(DateTime)), _
            New DataColumn("fldPalletBayCode", GetType(String)), _
            New DataColumn("fldPalletLocationID", GetType(Long)), _
            New DataColumn("fldPalletNote", GetType(String)), _
            New DataColumn("fldPalletCompleted", GetType(Boolean)), _
            New DataColumn("fldPalletProductDescription", GetType(String)), _
            New DataColumn("PalletTotalQty", GetType(Integer)), _
            New DataColumn("PalletTotalWgt", GetType(Decimal)), _
            New DataColumn("BrandID", GetType(Guid)), _
            New DataColumn("PalletIsStocktake", GetType(Boolean)), _
            New DataColumn("PalletPackOnDate", GetType(DateTime)), _
            New DataColumn("PalletInStorageEnable", GetType(Boolean)), _
            New DataColumn("PalletInStorageDate", GetType(DateTime)), _
            New DataColumn("PalletOuStorageEnable", GetType(Boolean)), _
            New DataColumn("PalletOutStorageDate", GetType(DateTime)), _
            New DataColumn("MachineName", GetType(String)), _
            New DataColumn(BULK_MERGE_MODIFIED_FLAG_FIELD, GetType(Boolean))})

        Return dtTable

    End Function

    ''' <summary>
    ''' Single-column table that SetRowDelete fills and BulkDelete copies into the delete #Source.
    ''' </summary>
    Protected Shared Function CreateBulkDeleteTable() As DataTable

        Dim dtTable As New DataTable("Pallet")

        dtTable.Columns.AddRange(New DataColumn() { _
            New DataColumn("fldPalletID", GetType(Long))})

        Return dtTable

    End Function

    ''' <summary>
    ''' Returns the first column of the first row, or Nothing when the query yields no rows.
    ''' </summary>
    Protected Shared Function LoadFromScalar(ByVal scCommand As SqlCommand) As Object

        Return scCommand.ExecuteScalar

    End Function

    ''' <summary>
    ''' Builds a record from the first row only, using the positional constructor, so the command
    ''' must select columns in EscapedSelectFields order. Returns Nothing for an empty result and
    ''' ignores any further rows.
    ''' </summary>
    Protected Shared Function LoadFromCommand(ByVal scCommand As SqlCommand) As DbPcsPallet

        Dim toRecord As DbPcsPallet = Nothing

        Using drReader As SqlDataReader = scCommand.ExecuteReader()

            Try

                If drReader.Read() Then

                    toRecord = New DbPcsPallet(drReader)

                End If

            Finally

                drReader.Close()

            End Try

        End Using

        Return toRecord

    End Function

    ''' <summary>
    ''' Builds one record per row with the positional constructor; an empty result yields an empty
    ''' list, not Nothing.
    ''' </summary>
    Protected Shared Function LoadFromCommandList(ByVal scCommand As SqlCommand) As List(Of DbPcsPallet)

        Dim lstRecords As New List(Of DbPcsPallet)

        Using drReader As SqlDataReader = scCommand.ExecuteReader()

            Try

                While drReader.Read()

                    lstRecords.Add(New DbPcsPallet(drReader))

                End While

            Finally

                drReader.Close()

            End Try

        End Using

        Return lstRecords

    End Function

#End Region

#Region "Protected Shared Function CreateParam, CreateCount, CreateSelect, CreateInsert, CreateUpdate, CreateDelete, CreateBulkMerge, CreateBulkDelete"

    ''' <summary>
    ''' Creates a typed parameter whose value is passed through as given, so callers supply
    ''' DBNull.Value rather than Nothing for SQL NULL.
    ''' </summary>
    Protected Shared Function CreateParam(ByVal strName As String, ByVal sdtType As SqlDbType, ByVal objValue As Object) As SqlParameter

        Return New SqlParameter(strName, sdtType) With { _
            .Value = objValue _
        }

    End Function

    ''' <summary>
    ''' Builds SELECT COUNT(*) over [Pallet] with optional WHERE parts. Each part is wrapped in
    ''' parentheses and the parts are joined with AND, so an OR inside one part cannot spread to the
    ''' others. The returned command carries any parameters given, and the caller disposes it.
    ''' </summary>
    Protected Shared Function CreateCount( _
        ByVal astrWhere() As String, _
        ByVal aspParams() As SqlParameter, _
        ByVal scConnection As SqlConnection, _
        ByVal stTransaction As SqlTransaction) As SqlCommand

        Dim strQuery As String = _
            "SELECT COUNT(*)" & vbCrLf & _
            "FROM [Pallet]"

        ' Example: parts {"[A] = @A", "[B] > 0"} give WHERE ([A] = @A) and, on the next line, AND
        ' ([B] > 0). The parts are pasted in as SQL text, so values belong in aspParams.
        If astrWhere IsNot Nothing AndAlso astrWhere.Length > 0 Then

            strQuery = strQuery & vbCrLf & _
                "WHERE (" & String.Join(")" & vbCrLf & _
                    "AND (", astrWhere) & ")"

        End If

        Dim scCommand As New SqlCommand(strQuery, scConnection, stTransaction) With { _
            .CommandTimeout = SQLTIMEOUT _
        }

        ' Parameters are attached only when some are given; a WHERE part that names a parameter
        ' not supplied here fails when the command runs.
        If aspParams IsNot Nothing AndAlso aspParams.Length > 0 Then scCommand.Parameters.AddRange(aspParams)

        Return scCommand

    End Function

    ''' <summary>
    ''' Overload without a row limit; it passes -1, which the other overload treats as no TOP
    ''' clause.
    ''' </summary>
    Protected Shared Function CreateSelect( _
        ByVal astrWhere() As String, _
        ByVal aspParams() As SqlParameter, _
        ByVal astrSort() As String, _
        ByVal scConnection As SqlConnection, _
        ByVal stTransaction As SqlTransaction) As SqlCommand

        Return CreateSelect(astrWhere, aspParams, astrSort, -1, scConnection, stTransaction)

    End Function

    ''' <summary>
    ''' Builds the column list in EscapedSelectFields order, which the positional constructor
    ''' requires, then adds optional WHERE parts joined with AND and optional ORDER BY items joined
    ''' with commas.
    ''' </summary>
    Protected Shared Function CreateSelect( _
        ByVal astrWhere() As String, _
        ByVal aspParams() As SqlParameter, _
        ByVal astrSort() As String, _
        ByVal intLimit As Integer, _
        ByVal scConnection As SqlConnection, _
        ByVal stTransaction As SqlTransaction) As SqlCommand

        Dim strQuery As String

        ' Any negative limit omits TOP; 0 is a real limit that returns no rows, and 5 becomes
        ' SELECT TOP (5).
        If intLimit < 0 Then

            strQuery = "SELECT "

        Else

            strQuery = "SELECT TOP (" & intLimit & ") "

        End If

        strQuery = strQuery & "[fldPalletID], [fldPalletQuantity], [fldPalletWeight], [fldPalletState], [fldPalletDateTime], [fldOperatorCode], [fldPalletProductCode], [fldPalletBatchNo], [fldPalletUsedBy], [fldPalletBayCode], [fldPalletLocationID], [fldPalletNote], [fldPalletCompleted], [fldPalletProductDescription], [PalletTotalQty], [PalletTotalWgt], [BrandID], [PalletIsStocktake], [PalletPackOnDate], [PalletInStorageEnable], [PalletInStorageDate], [PalletOuStorageEnable], [PalletOutStorageDate], [MachineName]" & vbCrLf & _
            "FROM [Pallet]"

        If astrWhere IsNot Nothing AndAlso astrWhere.Length > 0 Then

            strQuery = strQuery & vbCrLf & _
                "WHERE (" & String.Join(")" & vbCrLf & _
                    "AND (", astrWhere) & ")"

        End If

        ' Sort items are pasted in as given, for example "[fldPalletDateTime] DESC".
        If astrSort IsNot Nothing AndAlso astrSort.Length > 0 Then

            strQuery = strQuery & vbCrLf & _
                "ORDER BY " & String.Join(", ", astrSort)

        End If

        Dim scCommand As New SqlCommand(strQuery, scConnection, stTransaction) With { _
            .CommandTimeout = SQLTIMEOUT _
        }

        If aspParams IsNot Nothing AndAlso aspParams.Length > 0 Then scCommand.Parameters.AddRange(aspParams)

        Return scCommand

    End Function

    ''' <summary>
    ''' Builds the INSERT for every column except the key and adds 23 typed parameters in the exact
    ''' order SetParamsInsert fills them by index. The generated key is captured with OUTPUT INTO a
    ''' table variable and returned by the final SELECT, which Save reads.
    ''' </summary>
    Protected Shared Function CreateInsert( _
        ByVal scConnection As SqlConnection, _
        ByVal stTransaction As SqlTransaction) As SqlCommand

        ' OUTPUT goes into @Output instead of straight to the client; SQL Server rejects a plain
        ' OUTPUT clause on a table that has enabled triggers, and the INTO form works either way.
        Const SQL_INSERT_QUERY As String = _
            "DECLARE @Output TABLE([fldPalletID] BIGINT);" & vbCrLf & _
            "INSERT INTO [Pallet] ([fldPalletQuantity], [fldPalletWeight], [fldPalletState], [fldPalletDateTime], [fldOperatorCode], [fldPalletProductCode], [fldPalletBatchNo], [fldPalletUsedBy], [fldPalletBayCode], [fldPalletLocationID], [fldPalletNote], [fldPalletCompleted], [fldPalletProductDescription], [PalletTotalQty], [PalletTotalWgt], [BrandID], [PalletIsStocktake], [PalletPackOnDate], [PalletInStorageEnable], [PalletInStorageDate], [PalletOuStorageEnable], [PalletOutStorageDate], [MachineName])" & vbCrLf & _
            "OUTPUT INSERTED.[fldPalletID] INTO @Output" & vbCrLf & _
            "VALUES (@fldPalletQuantity, @fldPalletWeight, @fldPalletState, @fldPalletDateTime, @fldOperatorCode, @fldPalletProductCode, @fldPalletBatchNo, @fldPalletUsedBy, @fldPalletBayCode, @fldPalletLocationID, @fldPalletNote, @fldPalletCompleted, @fldPalletProductDescription, @PalletTotalQty, @PalletTotalWgt, @BrandID, @PalletIsStocktake, @PalletPackOnDate, @PalletInStorageEnable, @PalletInStorageDate, @PalletOuStorageEnable, @PalletOutStorageDate, @MachineName);" & vbCrLf & _
            "SELECT * FROM @Output"

        Dim scCommand As New SqlCommand(SQL_INSERT_QUERY, scConnection, stTransaction) With { _
            .CommandTimeout = SQLTIMEOUT _
        }

        ' Parameters are added without values. Their position is the contract with
        ' SetParamsInsert, and the types set here decide how values are sent, for example quantity
        ' and weight as SmallMoney and text as NVarChar.
        scCommand.Parameters.Add("@fldPalletQuantity", SqlDbType.SmallMoney)
        scCommand.Parameters.Add("@fldPalletWeight", SqlDbType.SmallMoney)
        scCommand.Parameters.Add("@fldPalletState", SqlDbType.Bit)
        scCommand.Parameters.Add("@fldPalletDateTime", SqlDbType.DateTime)
        scCommand.Parameters.Add("@fldOperatorCode", SqlDbType.SmallInt)
        scCommand.Parameters.Add("@fldPalletProductCode", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@fldPalletBatchNo", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@fldPalletUsedBy", SqlDbType.DateTime)
        scCommand.Parameters.Add("@fldPalletBayCode", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@fldPalletLocationID", SqlDbType.BigInt)
        scCommand.Parameters.Add("@fldPalletNote", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@fldPalletCompleted", SqlDbType.Bit)
        scCommand.Parameters.Add("@fldPalletProductDescription", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@PalletTotalQty", SqlDbType.Int)
        scCommand.Parameters.Add("@PalletTotalWgt", SqlDbType.Decimal)
        scCommand.Parameters.Add("@BrandID", SqlDbType.UniqueIdentifier)
        scCommand.Parameters.Add("@PalletIsStocktake", SqlDbType.Bit)
        scCommand.Parameters.Add("@PalletPackOnDate", SqlDbType.DateTime)
        scCommand.Parameters.Add("@PalletInStorageEnable", SqlDbType.Bit)
        scCommand.Parameters.Add("@PalletInStorageDate", SqlDbType.DateTime)
        scCommand.Parameters.Add("@PalletOuStorageEnable", SqlDbType.Bit)
        scCommand.Parameters.Add("@PalletOutStorageDate", SqlDbType.DateTime)
        scCommand.Parameters.Add("@MachineName", SqlDbType.NVarChar)

        Return scCommand

    End Function

    Protected Shared Function CreateUpdate( _
        ByVal scConnection As SqlConnection, _
        ByVal stTransaction As SqlTransaction) As SqlCommand

        Const SQL_UPDATE_QUERY As String = _
            "UPDATE [Pallet]" & vbCrLf & _
            "SET [fldPalletQuantity] = @fldPalletQuantity, [fldPalletWeight] = @fldPalletWeight, [fldPalletState] = @fldPalletState, [fldPalletDateTime] = @fldPalletDateTime, [fldOperatorCode] = @fldOperatorCode, [fldPalletProductCode] = @fldPalletProductCode, [fldPalletBatchNo] = @fldPalletBatchNo, [fldPalletUsedBy] = @fldPalletUsedBy, [fldPalletBayCode] = @fldPalletBayCode, [fldPalletLocationID] = @fldPalletLocationID, [fldPalletNote] = @fldPalletNote, [fldPalletCompleted] = @fldPalletCompleted, [fldPalletProductDescription] = @fldPalletProductDescription, [PalletTotalQty] = @PalletTotalQty, [PalletTotalWgt] = @PalletTotalWgt, [BrandID] = @BrandID, [PalletIsStocktake] = @PalletIsStocktake, [PalletPackOnDate] = @PalletPackOnDate, [PalletInStorageEnable] = @PalletInStorageEnable, [PalletInStorageDate] = @PalletInStorageDate, [PalletOuStorageEnable] = @PalletOuStorageEnable, [PalletOutStorageDate] = @PalletOutStorageDate, [MachineName] = @MachineName" & vbCrLf & _
            "WHERE ([fldPalletID] = @fldPalletID)"

        Dim scCommand As New SqlCommand(SQL_UPDATE_QUERY, scConnection, stTransaction) With { _
            .CommandTimeout = SQLTIMEOUT _
        }

        scCommand.Parameters.Add("@fldPalletID", SqlDbType.BigInt)
        scCommand.Parameters.Add("@fldPalletQuantity", SqlDbType.SmallMoney)
        scCommand.Parameters.Add("@fldPalletWeight", SqlDbType.SmallMoney)
        scCommand.Parameters.Add("@fldPalletState", SqlDbType.Bit)
        scCommand.Parameters.Add("@fldPalletDateTime", SqlDbType.DateTime)
        scCommand.Parameters.Add("@fldOperatorCode", SqlDbType.SmallInt)
        scCommand.Parameters.Add("@fldPalletProductCode", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@fldPalletBatchNo", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@fldPalletUsedBy", SqlDbType.DateTime)
        scCommand.Parameters.Add("@fldPalletBayCode", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@fldPalletLocationID", SqlDbType.BigInt)
        scCommand.Parameters.Add("@fldPalletNote", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@fldPalletCompleted", SqlDbType.Bit)
        scCommand.Parameters.Add("@fldPalletProductDescription", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@PalletTotalQty", SqlDbType.Int)
        scCommand.Parameters.Add("@PalletTotalWgt", SqlDbType.Decimal)
        scCommand.Parameters.Add("@BrandID", SqlDbType.UniqueIdentifier)
        scCommand.Parameters.Add("@PalletIsStocktake", SqlDbType.Bit)
        scCommand.Parameters.Add("@PalletPackOnDate", SqlDbType.DateTime)
        scCommand.Parameters.Add("@PalletInStorageEnable", SqlDbType.Bit)
        scCommand.Parameters.Add("@PalletInStorageDate", SqlDbType.DateTime)
        scCommand.Parameters.Add("@PalletOuStorageEnable", SqlDbType.Bit)
        scCommand.Parameters.Add("@PalletOutStorageDate", SqlDbType.DateTime)
        scCommand.Parameters.Add("@MachineName", SqlDbType.NVarChar)

        Return scCommand

    End Function

    Protected Shared Function CreateDelete( _
        ByVal scConnection As SqlConnection, _
        ByVal stTransaction As SqlTransaction) As SqlCommand

        Const SQL_DELETE_QUERY = _
            "DELETE FROM [Pallet]" & vbCrLf & _
            "WHERE [fldPalletID] = @fldPalletID"

        Dim scCommand As New SqlCommand(SQL_DELETE_QUERY, scConnection, stTransaction) With { _
            .CommandTimeout = SQLTIMEOUT _
        }

        scCommand.Parameters.Add("@fldPalletID", SqlDbType.BigInt)

        Return scCommand

    End Function

    Protected Shared Function CreateBulkMerge( _
        ByVal blnInsert As Boolean, _
        ByVal blnUpdate As Boolean, _
        ByVal blnDelete As Boolean, _
        ByVal astrPartitionFields() As String, _
        ByVal scConnection As SqlConnection, _
        ByVal stTransaction As SqlTransaction) As SqlCommand

        Dim strQuery As String

        ' The join treats two NULL keys as equal. New records are staged with key 0, not NULL, so
        ' they pair only with a table row whose key is 0 and otherwise fall through to the insert
        ' branch.
        strQuery = _
            "DECLARE @Output TABLE([fldPalletID] BIGINT, [__Action__] NVARCHAR(10), [__RecordIndex__] BIGINT);" & vbCrLf & _
            "MERGE INTO [Pallet] AS d" & vbCrLf & _
            "USING [#Source] AS s" & vbCrLf & _
            "ON (((d.[fldPalletID] IS NOT NULL AND s.[fldPalletID] IS NOT NULL AND d.[fldPalletID] = s.[fldPalletID]) OR (d.[fldPalletID] IS NULL AND s.[fldPalletID] IS NULL)))" & vbCrLf

        ' Each partition field adds an equality condition on that column to the join, with the
        ' name bracket-escaped; for example "BrandID" adds AND (d.[BrandID] = s.[BrandID]).
        If astrPartitionFields IsNot Nothing AndAlso astrPartitionFields.Length > 0 Then

            strQuery = strQuery & _
                "AND (" & String.Join(") AND (", astrPartitionFields.Select( _
                    Function(strField As String) _
                    "d." & EscapeSqlName(strField) & " = s." & EscapeSqlName(strField)).ToArray()) & _
                ")" & vbCrLf

        End If

        ' The insert lists every column except the key, so the database generates it, and OUTPUT
        ' INSERTED.[fldPalletID] returns the new value.
        If blnInsert Then

            strQuery = strQuery & _
                "WHEN NOT MATCHED BY TARGET" & vbCrLf & _
                "    THEN INSERT ([fldPalletQuantity], [fldPalletWeight], [fldPalletState], [fldPalletDateTime], [fldOperatorCode], [fldPalletProductCode], [fldPalletBatchNo], [fldPalletUsedBy], [fldPalletBayCode], [fldPalletLocationID], [fldPalletNote], [fldPalletCompleted], [fldPalletProductDescription], [PalletTotalQty], [PalletTotalWgt], [BrandID], [PalletIsStocktake], [PalletPackOnDate], [PalletInStorageEnable], [PalletInStorageDate], [PalletOuStorageEnable], [PalletOutStorageDate], [MachineName])" & vbCrLf & _
                "    VALUES (s.[fldPalletQuantity], s.[fldPalletWeight], s.[fldPalletState], s.[fldPalletDateTime], s.[fldOperatorCode], s.[fldPalletProductCode], s.[fldPalletBatchNo], s.[fldPalletUsedBy], s.[fldPalletBayCode], s.[fldPalletLocationID], s.[fldPalletNote], s.[fldPalletCompleted], s.[fldPalletProductDescription], s.[PalletTotalQty], s.[PalletTotalWgt], s.[BrandID], s.[PalletIsStocktake], s.[PalletPackOnDate], s.[PalletInStorageEnable], s.[PalletInStorageDate], s.[PalletOuStorageEnable], s.[PalletOutStorageDate], s.[MachineName])" & vbCrLf

        End If

        ' Without partition fields, NOT MATCHED BY SOURCE deletes every table row that is absent
        ' from #Source; this is how Sync removes rows missing from its list. With partition
        ' fields, the delete is limited to rows whose partition columns equal parameters named
        ' @field, which the caller must add to the returned command.
        If blnDelete Then

            If astrPartitionFields IsNot Nothing AndAlso astrPartitionFields.Length > 0 Then

                strQuery = strQuery & _
                    "WHEN NOT MATCHED BY SOURCE AND (" & String.Join(") AND (", astrPartitionFields.Select( _
                    Function(strField As String) _
                    "d." & EscapeSqlName(strField) & " = @" & strField).ToArray()) & ")" & vbCrLf

            Else

                strQuery = strQuery & _
                    "WHEN NOT MATCHED BY SOURCE" & vbCrLf

            End If

            strQuery = strQuery & _
                "    THEN DELETE" & vbCrLf

        End If

        ' __MODIFIED__ is written without a table prefix and only #Source has it, so it refers to
        ' the staged row. Clean records pair with their row but produce no action and no OUTPUT
        ' row.
        If blnUpdate Then

            strQuery = strQuery & _
                "WHEN MATCHED AND " & EscapeSqlName(BULK_MERGE_MODIFIED_FLAG_FIELD) & " = 1" & vbCrLf & _
                "    THEN UPDATE SET d.[fldPalletQuantity] = s.[fldPalletQuantity], d.[fldPalletWeight] = s.[fldPalletWeight], d.[fldPalletState] = s.[fldPalletState], d.[fldPalletDateTime] = s.[fldPalletDateTime], d.[fldOperatorCode] = s.[fldOperatorCode], d.[fldPalletProductCode] = s.[fldPalletProductCode], d.[fldPalletBatchNo] = s.[fldPalletBatchNo], d.[fldPalletUsedBy] = s.[fldPalletUsedBy], d.[fldPalletBayCode] = s.[fldPalletBayCode], d.[fldPalletLocationID] = s.[fldPalletLocationID], d.[fldPalletNote] = s.[fldPalletNote], d.[fldPalletCompleted] = s.[fldPalletCompleted], d.[fldPalletProductDescription] = s.[fldPalletProductDescription], d.[PalletTotalQty] = s.[PalletTotalQty], d.[PalletTotalWgt] = s.[PalletTotalWgt], d.[BrandID] = s.[BrandID], d.[PalletIsStocktake] = s.[PalletIsStocktake], d.[PalletPackOnDate] = s.[PalletPackOnDate], d.[PalletInStorageEnable] = s.[PalletInStorageEnable], d.[PalletInStorageDate] = s.[PalletInStorageDate], d.[PalletOuStorageEnable] = s.[PalletOuStorageEnable], d.[PalletOutStorageDate] = s.[PalletOutStorageDate], d.[MachineName] = s.[MachineName]" & vbCrLf

        End If

        ' For deletes, INSERTED.[fldPalletID] and s.[__RecordIndex__] are NULL, which ProcessMerge
        ' checks before touching a record.
        strQuery = strQuery & _
            "OUTPUT INSERTED.[fldPalletID], $action, s.[__RecordIndex__] INTO @Output;" & vbCrLf & _
            "SELECT * FROM @Output"

        Return New SqlCommand(strQuery, scConnection, stTransaction) With { _
            .CommandTimeout = SQLTIMEOUT}

    End Function

    ''' <summary>
    ''' Deletes the table rows that pair with staged keys, using the same NULL-aware join as the
    ''' MERGE.
    ''' </summary>
    Protected Shared Function CreateBulkDelete( _
        ByVal scConnection As SqlConnection, _
        ByVal stTransaction As SqlTransaction) As SqlCommand

        Const SQL_DELETE_QUERY As String = _
            "DELETE d" & vbCrLf & _
            "FROM [Pallet] d" & vbCrLf & _
            "INNER JOIN [#Source] s ON (((d.[fldPalletID] IS NOT NULL AND s.[fldPalletID] IS NOT NULL AND d.[fldPalletID] = s.[fldPalletID]) OR (d.[fldPalletID] IS NULL AND s.[fldPalletID] IS NULL)))"

        Return New SqlCommand(SQL_DELETE_QUERY, scConnection, stTransaction) With { _
            .CommandTimeout = SQLTIMEOUT}

    End Function

    ''' <summary>
    ''' Brackets a name and doubles any ] inside it, so "a]b" becomes "[a]]b]". CreateBulkMerge uses
    ''' it for the partition fields and for the __MODIFIED__ flag.
    ''' </summary>
    Protected Shared Function EscapeSqlName(ByVal strName As String) As String

        Return "[" & strName.Replace("]", "]]") & "]"

    End Function

#End Region

#Region "Public Class Ordinals"

    ''' <summary>
    ''' Column positions of one result set, looked up by name once and reused for every row read
    ''' with the public reader constructor; -1 marks a column the result does not have.
    ''' </summary>
    Public NotInheritable Class Ordinals

        Public FieldfldPalletID As Integer
        Public FieldfldPalletQuantity As Integer
        Public FieldfldPalletWeight As Integer
        Public FieldfldPalletState As Integer
        Public FieldfldPalletDateTime As Integer
        Public FieldfldOperatorCode As Integer
        Public FieldfldPalletProductCode As Integer
        Public FieldfldPalletBatchNo As Integer
        Public FieldfldPalletUsedBy As Integer
        Public FieldfldPalletBayCode As Integer
        Public FieldfldPalletLocationID As Integer
        Public FieldfldPalletNote As Integer
        Public FieldfldPalletCompleted As Integer
        Public FieldfldPalletProductDescription As Integer
        Public FieldPalletTotalQty As Integer
        Public FieldPalletTotalWgt As Integer
        Public FieldBrandID As Integer
        Public FieldPalletIsStocktake As Integer
        Public FieldPalletPackOnDate As Integer
        Public FieldPalletInStorageEnable As Integer
        Public FieldPalletInStorageDate As Integer
        Public FieldPalletOuStorageEnable As Integer
        Public FieldPalletOutStorageDate As Integer
        Public FieldMachineName As Integer

        ''' <summary>
        ''' Names are lowered before the lookup, so case in the reader's column names does not
        ''' matter. The prefix is prepended as given and is not lowered, so it must be written in
        ''' lower case. Example: prefix "p_" finds a column returned as "P_fldPalletID", while
        ''' prefix "P_" does not, and the index is then -1.
        ''' </summary>
        Public Sub New(ByVal drReader As SqlDataReader, Optional ByVal strFieldPrefix As String = Nothing)

            Dim lstFields As New List(Of String)

            For intField = 0 To drReader.FieldCount - 1

                ' A list of lowered names lets IndexOf return -1 for an absent column, where
                ' GetOrdinal would throw, and return the first position when a name appears twice.
                lstFields.Add(drReader.GetName(intField).ToLower)

            Next

            Me.FieldfldPalletID = lstFields.IndexOf(strFieldPrefix & "fldpalletid")
            Me.FieldfldPalletQuantity = lstFields.IndexOf(strFieldPrefix & "fldpalletquantity")
            Me.FieldfldPalletWeight = lstFields.IndexOf(strFieldPrefix & "fldpalletweight")
            Me.FieldfldPalletState = lstFields.IndexOf(strFieldPrefix & "fldpalletstate")
            Me.FieldfldPalletDateTime = lstFields.IndexOf(strFieldPrefix & "fldpalletdatetime")
            Me.FieldfldOperatorCode = lstFields.IndexOf(strFieldPrefix & "fldoperatorcode")
            Me.FieldfldPalletProductCode = lstFields.IndexOf(strFieldPrefix & "fldpalletproductcode")
            Me.FieldfldPalletBatchNo = lstFields.IndexOf(strFieldPrefix & "fldpalletbatchno")
            Me.FieldfldPalletUsedBy = lstFields.IndexOf(strFieldPrefix & "fldpalletusedby")
            Me.FieldfldPalletBayCode = lstFields.IndexOf(strFieldPrefix & "fldpalletbaycode")
            Me.FieldfldPalletLocationID = lstFields.IndexOf(strFieldPrefix & "fldpalletlocationid")
            Me.FieldfldPalletNote = lstFields.IndexOf(strFieldPrefix & "fldpalletnote")
            Me.FieldfldPalletCompleted = lstFields.IndexOf(strFieldPrefix & "fldpalletcompleted")
            Me.FieldfldPalletProductDescription = lstFields.IndexOf(strFieldPrefix & "fldpalletproductdescription")
            Me.FieldPalletTotalQty = lstFields.IndexOf(strFieldPrefix & "pallettotalqty")
            Me.FieldPalletTotalWgt = lstFields.IndexOf(strFieldPrefix & "pallettotalwgt")
            Me.FieldBrandID = lstFields.IndexOf(strFieldPrefix & "brandid")
            Me.FieldPalletIsStocktake = lstFields.IndexOf(strFieldPrefix & "palletisstocktake")
            Me.FieldPalletPackOnDate = lstFields.IndexOf(strFieldPrefix & "palletpackondate")
            Me.FieldPalletInStorageEnable = lstFields.IndexOf(strFieldPrefix & "palletinstorageenable")
            Me.FieldPalletInStorageDate = lstFields.IndexOf(strFieldPrefix & "palletinstoragedate")
            Me.FieldPalletOuStorageEnable = lstFields.IndexOf(strFieldPrefix & "palletoustorageenable")
            Me.FieldPalletOutStorageDate = lstFields.IndexOf(strFieldPrefix & "palletoutstoragedate")
            Me.FieldMachineName = lstFields.IndexOf(strFieldPrefix & "machinename")

        End Sub

    End Class

#End Region

#Region "Public Structure Changes"

    ''' <summary>
    ''' Counts returned by the bulk merge, one per OUTPUT row, split by action.
    ''' </summary>
    Public Structure Changes

        Public Total As Integer, Inserted As Integer, Updated As Integer, Deleted As Integer

        Public Sub New(ByVal intInserted As Integer, ByVal intUpdated As Integer, ByVal intDeleted As Integer)

            ' Example: 3 inserted, 2 updated and 1 deleted give Total 6.
            Total = intInserted + intUpdated + intDeleted

            Inserted = intInserted
            Updated = intUpdated
            Deleted = intDeleted

        End Sub

    End Structure

#End Region

#Region "Public Async Shared Function GetCount"

    ''' <summary>
    ''' Async form of GetCount; the command is disposed after the awaited result has been unboxed.
    ''' </summary>
    Public Async Shared Function GetCountAsync(ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Task(Of Integer)

        Using scCommand As SqlCommand = CreateCount(Nothing, Nothing, scConnection, stTransaction)


            Return CType(Await LoadFromScalarAsync(scCommand), Integer)

        End Using

    End Function

#End Region

#Region "Public Async Shared Function LoadAll"

    ''' <summary>
    ''' Async form of LoadAll, awaiting both the reader and each row.
    ''' </summary>
    Public Async Shared Function LoadAllAsync(ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Task(Of List(Of DbPcsPallet))

        Using scCommand As SqlCommand = CreateSelect(Nothing, Nothing, Nothing, scConnection, stTransaction)


            Return Await LoadFromCommandListAsync(scCommand)

        End Using

    End Function

#End Region

#Region "Public Async Shared Function LoadByID"

    ''' <summary>
    ''' Async form of LoadByID; returns Nothing when no row has the key.
    ''' </summary>
    Public Async Shared Function LoadByIDAsync(ByVal lngfldPalletID As Long, ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Task(Of DbPcsPallet)

        Using scCommand As SqlCommand = CreateSelect( _
        New String() {"[fldPalletID] = @fldPalletID"}, _
        New SqlParameter() {CreateParam("@fldPalletID", SqlDbType.BigInt, lngfldPalletID)}, _
        Nothing, scConnection, stTransaction)


            Return Await LoadFromCommandAsync(scCommand)

        End Using

    End Function

#End Region

#Region "Public Async Sub Save"

    ''' <summary>
    ''' Async form of Save, with the same branches and flag handling; the flags are cleared only
    ''' after the awaited command completes, so a failure leaves them set for a retry.
    ''' </summary>
    Public Async Function SaveAsync(ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Task

        If m_blnIsNew Then


            Using scCommand As SqlCommand = CreateInsert(scConnection, stTransaction)

                SetParamsInsert(scCommand)


                Using drReader As SqlDataReader = Await scCommand.ExecuteReaderAsync()


                    Try


                        ' The first row of the INSERT batch's final SELECT holds the generated
                        ' key.
                        If Await drReader.ReadAsync() Then


                            Me.fldPalletID = drReader(0)


                        End If


                    Finally


                        drReader.Close()


                    End Try


                End Using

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

#End Region

#Region "Public Async Sub Delete"

    ''' <summary>
    ''' Async form of Delete; for a record that was never saved it completes without sending a
    ''' command.
    ''' </summary>
    Public Async Function DeleteAsync(ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Task

        If m_blnIsNew Then Exit Function


        Using scCommand As SqlCommand = CreateDelete(scConnection, stTransaction)

            SetParamsDelete(scCommand)


            Await scCommand.ExecuteNonQueryAsync()


        End Using

    End Function

#End Region

#Region "Public Async Shared Function Save"

    ''' <summary>
    ''' Async form of the list Save: it stages only new or dirty records and merges with deletes
    ''' turned off.
    ''' </summary>
    Public Async Shared Function SaveAsync(ByVal lstRecords As List(Of DbPcsPallet), ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Task(Of Changes)

        Dim tRecord As DbPcsPallet
        Dim lstChanged As New LinkedList(Of DbPcsPallet)

        For Each tRecord In lstRecords

            If tRecord.m_blnIsNew OrElse tRecord.m_blnIsDirty Then lstChanged.AddLast(tRecord)

        Next


        Return Await BulkMergeAsync(lstChanged.ToArray, True, True, False, scConnection, stTransaction)


    End Function

#End Region

#Region "Public Async Shared Function Sync"

    ''' <summary>
    ''' Async form of Sync; as in the synchronous version, an empty list deletes every row in
    ''' [Pallet].
    ''' </summary>
    Public Async Shared Function SyncAsync(ByVal lstRecords As List(Of DbPcsPallet), ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Task(Of Changes)


        Return Await BulkMergeAsync(lstRecords.ToArray, True, True, True, scConnection, stTransaction)


    End Function

#End Region

#Region "Public Async Shared Function Delete"

    ''' <summary>
    ''' Async form of the list Delete, returning the joined DELETE's affected-row count.
    ''' </summary>
    Public Async Shared Function DeleteAsync(ByVal lstRecords As List(Of DbPcsPallet), ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Task(Of Integer)


        Return Await BulkDeleteAsync(lstRecords.ToArray, scConnection, stTransaction)


    End Function

#End Region

#Region "Protected Async Shared Function BulkMerge"

    ''' <summary>
    ''' Async counterpart of BulkMerge. The result is held in tChanges rather than assigned to the
    ''' function name, and is returned only after the Finally block and the flag loop have run.
    ''' </summary>
    Protected Async Shared Function BulkMergeAsync( _
        ByVal atRecords() As DbPcsPallet, _
        ByVal blnInsert As Boolean, _
        ByVal blnUpdate As Boolean, _
        ByVal blnDelete As Boolean, _
        ByVal scConnection As SqlConnection, _
        ByVal stTransaction As SqlTransaction) As Task(Of Changes)

        Dim oProcessError As Exception = Nothing
        Dim tChanges As Changes

        ' create temporary table
        Await CreateMergeSourceTempTableAsync(scConnection, stTransaction)

        ' upload records to temporary table
        Try

            Await UploadMergeRecordsToTempAsync(atRecords, scConnection, stTransaction)

            Using scCommand As SqlCommand = CreateBulkMerge(blnInsert, blnUpdate, blnDelete, Nothing, scConnection, stTransaction)


                tChanges = Await ProcessMergeAsync(atRecords, scCommand, scConnection, stTransaction)


            End Using

        Catch oErr As Exception

            oProcessError = oErr

        Finally

            ' The cleanup here calls the synchronous DropSourceTempTable, so the drop blocks the
            ' calling thread; the rule for when to drop matches BulkMerge.
            If oProcessError Is Nothing OrElse stTransaction Is Nothing Then


                DropSourceTempTable(scConnection, stTransaction)


            End If

        End Try

        If oProcessError IsNot Nothing Then

            Throw oProcessError

        Else

            For Each toRecord In atRecords
                toRecord.m_blnIsNew = False
                toRecord.m_blnIsDirty = False
            Next

        End If

        ' Reached only when no exception was caught; a failure leaves through the Throw above.
        Return tChanges

    End Function

#End Region

#Region "Protected Async Shared Function BulkDelete"

    ''' <summary>
    ''' Async counterpart of BulkDelete, with the same create, upload, joined DELETE and drop
    ''' sequence.
    ''' </summary>
    Protected Async Shared Function BulkDeleteAsync( _
        ByVal atRecords() As DbPcsPallet, _
        ByVal scConnection As SqlConnection, _
        ByVal stTransaction As SqlTransaction) As Task(Of Integer)

        Dim drRow As DataRow
        Dim oProcessError As Exception = Nothing

        ' create temporary table
        Await CreateDeleteSourceTempTableAsync(scConnection, stTransaction)

        ' upload records to temporary table
        Try

            Using dtTable As DataTable = CreateBulkDeleteTable()

                For Each toRecord In atRecords

                    drRow = dtTable.NewRow

                    toRecord.SetRowDelete(drRow)

                    dtTable.Rows.Add(drRow)

                Next

                Using bcBulk As New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)

                    bcBulk.DestinationTableName = "#Source"

                    For Each oColumn As DataColumn In dtTable.Columns

                        bcBulk.ColumnMappings.Add(New SqlBulkCopyColumnMapping(oColumn.ColumnName, oColumn.ColumnName))

                    Next


                    Await bcBulk.WriteToServerAsync(dtTable)


                End Using

            End Using

            Using scCommand As SqlCommand = CreateBulkDelete(scConnection, stTransaction)


                ' Finally runs, and drops #Source, before the awaited count is returned.
                Return Await scCommand.ExecuteNonQueryAsync()


            End Using

        Catch oErr As Exception

            oProcessError = oErr

        Finally

            ' Synchronous drop, with the same rule as in BulkDelete.
            If oProcessError Is Nothing OrElse stTransaction Is Nothing Then


                DropSourceTempTable(scConnection, stTransaction)


            End If

        End Try

        If oProcessError IsNot Nothing Then

            Throw oProcessError

        End If

    End Function

#End Region

#Region "Protected Async Shared Function ProcessMerge"

    ''' <summary>
    ''' Async counterpart of ProcessMerge, with the same key write-back by __RecordIndex__ and the
    ''' same action counting.
    ''' </summary>
    Protected Async Shared Function ProcessMergeAsync( _
        ByVal atRecords() As DbPcsPallet, _
        ByVal scMerge As SqlCommand, _
        ByVal scConnection As SqlConnection, _
        ByVal stTransaction As SqlTransaction) As Task(Of Changes)

        Dim intInserted As Integer, intUpdated As Integer, intDeleted As Integer


        Using drReader As SqlDataReader = Await scMerge.ExecuteReaderAsync()


            Try

                ' Each awaited ReadAsync moves to the next OUTPUT row; the loop ends when the rows
                ' from the batch's final SELECT are used up.
                While Await drReader.ReadAsync()

                    If Not drReader.IsDBNull(2) Then

                        ' Same positional link as in ProcessMerge: the staged row's index is the
                        ' record's array position.
                        atRecords(drReader(2)).fldPalletID = drReader(0)

                    End If

                    Select Case CType(drReader(1), String).ToLower()

                        Case "insert"

                            intInserted = intInserted + 1


                        Case "update"

                            intUpdated = intUpdated + 1


                        Case "delete"

                            intDeleted = intDeleted + 1


                    End Select

                End While

            Finally

                drReader.Close()


            End Try


        End Using

        Return New Changes(intInserted, intUpdated, intDeleted)

    End Function

#End Region

#Region "Protected Async Shared Sub UploadMergeRecordsToTemp"

    ''' <summary>
    ''' Async counterpart of UploadMergeRecordsToTemp; the DataTable is still filled synchronously,
    ''' and only the copy to #Source is awaited.
    ''' </summary>
    Protected Async Shared Function UploadMergeRecordsToTempAsync(ByVal atRecords() As DbPcsPallet, ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As Task

        Dim drRow As DataRow

        Using dtTable As DataTable = CreateBulkMergeTable()

            For Each toRecord In atRecords

                drRow = dtTable.NewRow

                toRecord.SetRowMerge(drRow)

                dtTable.Rows.Add(drRow)

            Next

            Using bcBulk As New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)

                bcBulk.DestinationTableName = "#Source"

                For Each oColumn As DataColumn In dtTable.Columns

                    bcBulk.ColumnMappings.Add(New SqlBulkCopyColumnMapping(oColumn.ColumnName, oColumn.ColumnName))

                Next


                ' Name mappings are required here for the same reason as in the synchronous
                ' upload: #Source has the extra identity column before __MODIFIED__.
                Await bcBulk.WriteToServerAsync(dtTable)


            End Using

        End Using

    End Function

#End Region

#Region "Protected Async Shared Sub CreateMergeSourceTempTable"

    ''' <summary>
    ''' Async counterpart of CreateMergeSourceTempTable; its table definition must stay identical to
    ''' the synchronous one, since both feed the same MERGE.
    ''' </summary>
    Protected Async Shared Function CreateMergeSourceTempTableAsync(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As Task

        Const SQL_TEMP_TABLE_QUERY As String = _
            "CREATE TABLE [#Source] ([fldPalletID] BIGINT, [fldPalletQuantity] SMALLMONEY, [fldPalletWeight] SMALLMONEY, [fldPalletState] BIT, [fldPalletDateTime] DATETIME, [fldOperatorCode] SMALLINT, [fldPalletProductCode] VARCHAR(MAX), [fldPalletBatchNo] VARCHAR(MAX), [fldPalletUsedBy] DATETIME, [fldPalletBayCode] VARCHAR(MAX), [fldPalletLocationID] BIGINT, [fldPalletNote] VARCHAR(MAX), [fldPalletCompleted] BIT, [fldPalletProductDescription] NVARCHAR(MAX), [PalletTotalQty] INT, [PalletTotalWgt] DECIMAL(29,9), [BrandID] UNIQUEIDENTIFIER, [PalletIsStocktake] BIT, [PalletPackOnDate] DATETIME, [PalletInStorageEnable] BIT, [PalletInStorageDate] DATETIME, [PalletOuStorageEnable] BIT, [PalletOutStorageDate] DATETIME, [MachineName] NVARCHAR(MAX), [__RecordIndex__] BIGINT IDENTITY(0, 1), [__MODIFIED__] BIT NOT NULL)"

        Using scCommand As New SqlCommand(SQL_TEMP_TABLE_QUERY, scConnection, stTransaction)

            scCommand.CommandTimeout = SQLTIMEOUT

            Await scCommand.ExecuteNonQueryAsync()


        End Using

    End Function

#End Region

#Region "Protected Async Shared Sub CreateDeleteSourceTempTable"

    ''' <summary>
    ''' Async counterpart of CreateDeleteSourceTempTable, staging only the key.
    ''' </summary>
    Protected Async Shared Function CreateDeleteSourceTempTableAsync(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As Task

        Const SQL_TEMP_TABLE_QUERY As String = _
            "CREATE TABLE [#Source] ([fldPalletID] BIGINT)"

        Using scCommand As New SqlCommand(SQL_TEMP_TABLE_QUERY, scConnection, stTransaction)

            scCommand.CommandTimeout = SQLTIMEOUT

            Await scCommand.ExecuteNonQueryAsync()


        End Using

    End Function

#End Region

#Region "Protected Async Shared Sub DropSourceTempTable"

    ''' <summary>
    ''' Async counterpart of DropSourceTempTable, running the same DROP TABLE [#Source].
    ''' </summary>
    Protected Async Shared Function DropSourceTempTableAsync(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As Task

        Const SQL_DROP_TEMP_TABLE_QUERY As String = _
            "DROP TABLE [#Source]"

        Using scCommand As New SqlCommand(SQL_DROP_TEMP_TABLE_QUERY, scConnection, stTransaction)

            scCommand.CommandTimeout = SQLTIMEOUT

            Await scCommand.ExecuteNonQueryAsync()


        End Using

    End Function

#End Region

#Region "Protected Async Shared Function LoadFromScalar"

    ''' <summary>
    ''' Awaits ExecuteScalarAsync; the result is Nothing when the query returns no rows.
    ''' </summary>
    Protected Async Shared Function LoadFromScalarAsync(ByVal scCommand As SqlCommand) As Task(Of Object)


        Return Await scCommand.ExecuteScalarAsync()


    End Function

#End Region

#Region "Protected Async Shared Function LoadFromCommand"

    ''' <summary>
    ''' Async counterpart of LoadFromCommand: reads the first row only with the positional
    ''' constructor and returns Nothing on an empty result.
    ''' </summary>
    Protected Async Shared Function LoadFromCommandAsync(ByVal scCommand As SqlCommand) As Task(Of DbPcsPallet)

        Dim toRecord As DbPcsPallet = Nothing


        Using drReader As SqlDataReader = Await scCommand.ExecuteReaderAsync()


            Try

                If Await drReader.ReadAsync() Then


                    toRecord = New DbPcsPallet(drReader)


                End If

            Finally

                drReader.Close()


            End Try


        End Using


        Return toRecord

    End Function

#End Region

#Region "Protected Async Shared Function LoadFromCommandList"

    ''' <summary>
    ''' Async counterpart of LoadFromCommandList; an empty result gives an empty list.
    ''' </summary>
    Protected Async Shared Function LoadFromCommandListAsync(ByVal scCommand As SqlCommand) As Task(Of List(Of DbPcsPallet))

        Dim lstRecords As New List(Of DbPcsPallet)


        Using drReader As SqlDataReader = Await scCommand.ExecuteReaderAsync()


            Try

                While Await drReader.ReadAsync()


                    lstRecords.Add(New DbPcsPallet(drReader))

                End While

            Finally

                drReader.Close()


            End Try


        End Using


        Return lstRecords

    End Function

#End Region


End Class
