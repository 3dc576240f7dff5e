' Holds one database row whose 39 columns are listed, already bracket-escaped, in
' EscapedSelectFields. Each column lives in a private backing field and is exposed through a
' property of the same name. The shared arrays FieldLengths and FieldPrecisions run parallel to
' EscapedSelectFields: entry i holds the size limits of column i, or Nothing where none is
' recorded. The FieldLength_ and FieldPrecision_ constants repeat the non-Nothing entries by name.
' Every setter compares the incoming value with the stored one, and only when they differ does it
' store it, set m_blnIsDirty (except for fldTransactionID) and raise RaisePropertyChanged with the
' property name.
Imports Newtonsoft.Json
Imports System.Data.SqlClient
Partial Public Class DbPcsTransaction
    Implements System.ComponentModel.INotifyPropertyChanged

#Region " Properties "


#End Region

#Region "Constants"

    ' The SQL connection timeout for all PCS connections
    Public Const SQLTIMEOUT As Integer = 30000

    ''' <summary>
    ''' Protected, so only this class and derived classes can use it. Its double-underscore form
    ''' sets it apart from every name in EscapedSelectFields, none of which follows that pattern.
    ''' </summary>
    Protected Const BULK_MERGE_MODIFIED_FLAG_FIELD As String = "__MODIFIED__"
    ''' <summary>
    ''' Position is the key for the parallel arrays: FieldLengths and FieldPrecisions are read by
    ''' index into this array. Inserting, removing or reordering a name here means editing both
    ''' arrays at the same position. The square brackets let the names drop straight into SQL text.
    ''' The spellings fldTrasnactionMark and fldTrasnactionNote must stay identical to the property
    ''' names that use them.
    ''' </summary>
    Public Shared ReadOnly EscapedSelectFields As String() = {"[fldTransactionID]", "[fldProductCode]", "[fldGradeCode]", "[fldTransactionFresh]", "[fldPackageCode]", "[fldTransactionDateTime]", "[fldTransactionExpiryOffset]", "[fldTransactionExpiryDate]", "[fldTransactionPieces]", "[fldTransactionNetWeight]", "[fldTransactionExport]", "[fldOperatorCode]", "[fldTransactionCarton]", "[fldProductEAN]", "[fldTransactionStateID]", "[fldTransactionSold]", "[fldTransactionPC]", "[fldBatchID]", "[fldTrasnactionMark]", "[fldTrasnactionNote]", "[fldTransactionSupplier]", "[fldTransactionTareWeight]", "[fldTransactionCustomer]", "[fldTransactionPrice]", "[fldExternalSerial]", "[fldIsProcessed]", "[fldTransactionActualWeight]", "[fldTransactionSubOp]", "[NonTraceableNote]", "[StockQty]", "[StockConsumed]", "[fldTransactionOrderID]", "[fldKillNumber]", "[fldTemperature]", "[ProcessorID]", "[ExternalBatchId]", "[TransactionRowVersion]", "[fldTransactionAllocatedNote]", "[fldTransactionAllocated]"}


    ''' <summary>
    ''' Indexes are zero-based. Index 1 is [fldProductCode] and holds 25, the same as
    ''' FieldLength_fldProductCode. Index 26 is [fldTransactionActualWeight] with 18, and its 4 sits
    ''' at index 26 of FieldPrecisions. Nothing means no length is recorded, which includes the two
    ''' note columns at indexes 19 and 28. The array has 39 entries, one per select field.
    ''' </summary>
    Public Shared ReadOnly FieldLengths As Integer?() = {Nothing, 25, 20, Nothing, 20, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, 50, Nothing, Nothing, Nothing, 200, Nothing, 200, Nothing, 250, Nothing, 18, Nothing, Nothing, 18, 18, Nothing, Nothing, 18, Nothing, 100, Nothing, 300, Nothing}

    ''' <summary>
    ''' Only four entries are not Nothing. Index 26 (fldTransactionActualWeight) and index 33
    ''' (fldTemperature) hold 4, and index 29 (StockQty) and index 30 (StockConsumed) hold 0. Each
    ''' of these pairs with a length of 18 at the same index in FieldLengths.
    ''' </summary>
    Public Shared ReadOnly FieldPrecisions As Integer?() = {Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, 4, Nothing, Nothing, 0, 0, Nothing, Nothing, 4, Nothing, Nothing, Nothing, Nothing, Nothing}

    ''' <summary>
    ''' These are named copies of the non-Nothing FieldLengths entries, so code can read one
    ''' column's limit without knowing its array index. Neither is derived from the other, so a
    ''' change to a column's limit has to be made in both places.
    ''' </summary>
    Public Shared ReadOnly FieldLength_fldProductCode As Integer = 25
    Public Shared ReadOnly FieldLength_fldGradeCode As Integer = 20
    Public Shared ReadOnly FieldLength_fldPackageCode As Integer = 20
    Public Shared ReadOnly FieldLength_fldTransactionPC As Integer = 50
    Public Shared ReadOnly FieldLength_fldTransactionSupplier As Integer = 200
    Public Shared ReadOnly FieldLength_fldTransactionCustomer As Integer = 200
    Public Shared ReadOnly FieldLength_fldExternalSerial As Integer = 250
    Public Shared ReadOnly FieldLength_fldTransactionActualWeight As Integer = 18
    ''' <summary>
    ''' Together with the length above, this gives 18 and 4, the same pair found at index 26 of the
    ''' two arrays.
    ''' </summary>
    Public Shared ReadOnly FieldPrecision_fldTransactionActualWeight As Integer = 4
    Public Shared ReadOnly FieldLength_StockQty As Integer = 18
    ''' <summary>
    ''' Precision 0 here and for StockConsumed matches indexes 29 and 30 of FieldPrecisions, each
    ''' paired with length 18.
    ''' </summary>
    Public Shared ReadOnly FieldPrecision_StockQty As Integer = 0
    Public Shared ReadOnly FieldLength_StockConsumed As Integer = 18
    Public Shared ReadOnly FieldPrecision_StockConsumed As Integer = 0
    Public Shared ReadOnly FieldLength_fldTemperature As Integer = 18
    Public Shared ReadOnly FieldPrecision_fldTemperature As Integer = 4
    Public Shared ReadOnly FieldLength_ExternalBatchId As Integer = 100
    Public Shared ReadOnly FieldLength_fldTransactionAllocatedNote As Integer = 300

#End Region

#Region "Fields"

    ''' <summary>
    ''' There is one backing field per column, in EscapedSelectFields order. Nullable types
    ''' (Integer?, Long?, Boolean?, Decimal?) can hold no value at all. Plain value types start at
    ''' their type's default until set: 0, False or DateTime.MinValue. String fields start as
    ''' Nothing.
    ''' </summary>
    Private m_lngfldTransactionID As Long
    Private m_strfldProductCode As String
    Private m_strfldGradeCode As String
    Private m_blnfldTransactionFresh As Boolean
    Private m_strfldPackageCode As String
    Private m_dfldTransactionDateTime As DateTime
    Private m_intfldTransactionExpiryOffset As Integer
    Private m_dfldTransactionExpiryDate As DateTime
    Private m_intfldTransactionPieces As Integer?
    Private m_decfldTransactionNetWeight As Decimal
    Private m_blnfldTransactionExport As Boolean
    ''' <summary>
    ''' Short limits operator codes to the range -32768 to 32767, so a larger number cannot be
    ''' assigned to this property.
    ''' </summary>
    Private m_shtfldOperatorCode As Short
    Private m_blnfldTransactionCarton As Boolean
    Private m_lngfldProductEAN As Long?
    Private m_lngfldTransactionStateID As Long?
    Private m_blnfldTransactionSold As Boolean?
    Private m_strfldTransactionPC As String
    Private m_lngfldBatchID As Long?
    Private m_blnfldTrasnactionMark As Boolean?
    Private m_strfldTrasnactionNote As String
    Private m_strfldTransactionSupplier As String
    Private m_decfldTransactionTareWeight As Decimal?
    Private m_strfldTransactionCustomer As String
    Private m_decfldTransactionPrice As Decimal?
    Private m_strfldExternalSerial As String
    Private m_blnfldIsProcessed As Boolean?
    Private m_decfldTransactionActualWeight As Decimal?
    Private m_blnfldTransactionSubOp As Boolean?
    Private m_strNonTraceableNote As String
    Private m_decStockQty As Decimal?
    Private m_decStockConsumed As Decimal?
    Private m_intfldTransactionOrderID As Integer?
    Private m_lngfldKillNumber As Long?
    Private m_decfldTemperature As Decimal?
    Private m_lngProcessorID As Long?
    Private m_strExternalBatchId As String
    ''' <summary>
    ''' This is an unsigned 64-bit value. Only the class itself can write it through the property,
    ''' because the TransactionRowVersion setter is Private.
    ''' </summary>
    Private m_lngTransactionRowVersion As ULong
    Private m_strfldTransactionAllocatedNote As String
    Private m_blnfldTransactionAllocated As Boolean?

#End Region

#Region "State Variables"
    ''' <summary>
    ''' Starts True for each instance as it is created.
    ''' </summary>
    Protected m_blnIsNew As Boolean = True
#End Region

#Region "Methods"
#End Region

#Region "Table Properties"

    ''' <summary>
    ''' This is the only setter that raises the notification without setting m_blnIsDirty, so
    ''' assigning a new ID on its own leaves the dirty state as it was.
    ''' </summary>
    Public Property fldTransactionID As Long
        Set(ByVal value As Long)
            ' Both Longs are boxed and compared by value. Assigning the ID already held, for
            ' example 42 over 42, skips the block and raises nothing.
            If Not Object.Equals(m_lngfldTransactionID, value) Then
                m_lngfldTransactionID = value
                ' The string must match the property name exactly, because listeners of
                ' PropertyChanged identify the property by this text. Renaming a property means
                ' renaming its literal too.
                RaisePropertyChanged("fldTransactionID")
            End If
        End Set
        Get
            Return m_lngfldTransactionID
        End Get
    End Property
    Public Property fldProductCode As String
        Set(ByVal value As String)
            ' Strings are compared by ordinal content. "abc" replacing "ABC" counts as a change,
            ' while a separate instance with identical characters does not. Nothing equals only
            ' Nothing, so going from Nothing to any string counts as a change.
            If Not Object.Equals(m_strfldProductCode, value) Then
                m_strfldProductCode = value
                ' The flag is set before the event is raised, so any PropertyChanged handler
                ' already sees the object as dirty.
                m_blnIsDirty = True
                RaisePropertyChanged("fldProductCode")
            End If
        End Set
        Get
            Return m_strfldProductCode
        End Get
    End Property
    Public Property fldGradeCode As String
        Set(ByVal value As String)
            If Not Object.Equals(m_strfldGradeCode, value) Then
                m_strfldGradeCode = value
                m_blnIsDirty = True
                RaisePropertyChanged("fldGradeCode")
            End If
        End Set
        Get
            Return m_strfldGradeCode
        End Get
    End Property
    Public Property fldTransactionFresh As Boolean
        Set(ByVal value As Boolean)
            If Not Object.Equals(m_blnfldTransactionFresh, value) Then
                m_blnfldTransactionFresh = value
                m_blnIsDirty = True
                RaisePropertyChanged("fldTransactionFresh")
            End If
        End Set
        Get
            Return m_blnfldTransactionFresh
        End Get
    End Property
    Public Property fldPackageCode As String
        Set(ByVal value As String)
            If Not Object.Equals(m_strfldPackageCode, value) Then
                m_strfldPackageCode = value
                m_blnIsDirty = True
                RaisePropertyChanged("fldPackageCode")
            End If
        End Set
        Get
            Return m_strfldPackageCode
        End Get
    End Property
    Public Property fldTransactionDateTime As DateTime
        Set(ByVal value As DateTime)
            ' DateTime equality compares ticks only. A value that differs from the stored one only
            ' in Kind, with the same ticks, counts as unchanged: it is not stored, not flagged and
            ' not announced.
            If Not Object.Equals(m_dfldTransactionDateTime, value) Then
                m_dfldTransactionDateTime = value
                m_blnIsDirty = True
                RaisePropertyChanged("fldTransactionDateTime")
            End If
        End Set
        Get
            Return m_dfldTransactionDateTime
        End Get
    End Property
    Public Property fldTransactionExpiryOffset As Integer
        Set(ByVal value As Integer)
            If Not Object.Equals(m_intfldTransactionExpiryOffset, value) Then
                m_intfldTransactionExpiryOffset = value
                m_blnIsDirty = True
                RaisePropertyChanged("fldTransactionExpiryOffset")
            End If
        End Set
        Get
            Return m_intfldTransactionExpiryOffset
        End Get
    End Property
    Public Property fldTransactionExpiryDate As DateTime
        Set(ByVal value As DateTime)
            If Not Object.Equals(m_dfldTransactionExpiryDate, value) Then
                m_dfldTransactionExpiryDate = value
                m_blnIsDirty = True
                RaisePropertyChanged("fldTransactionExpiryDate")
            End If
        End Set
        Get
            Return m_dfldTransactionExpiryDate
        End Get
    End Property
    Public Property fldTransactionPieces As Integer?
        Set(ByVal value As Integer?)
            ' With Integer?, a Nothing boxes to a null reference and Object.Equals(Nothing,
            ' Nothing) is True, so clearing an already empty value does nothing. Going from
            ' Nothing to 0 is a change, because a null and a boxed 0 differ.
            If Not Object.Equals(m_intfldTransactionPieces, value) Then
                m_intfldTransactionPieces = value
                m_blnIsDirty = True
                RaisePropertyChanged("fldTransactionPieces")
            End If
        End Set
        Get
            Return m_intfldTransactionPieces
        End Get
    End Property
    Public Property fldTransactionNetWeight As Decimal
        Set(ByVal value As Decimal)
            ' Decimal equality ignores scale. Assigning 2.50 while 2.5 is held compares equal, so
            ' the new scale is not stored and no event fires.
            If Not Object.Equals(m_decfldTransactionNetWeight, value) Then
                m_decfldTransactionNetWeight = value
                m_blnIsDirty = True
                RaisePropertyChanged("fldTransactionNetWeight")
            End If
        End Set
        Get
            Return m_decfldTransactionNetWeight
        End Get
    End Property
    Public Property fldTransactionExport As Boolean
        Set(ByVal value As Boolean)
            If Not Object.Equals(m_blnfldTransactionExport, value) Then
                m_blnfldTransactionExport = value
                m_blnIsDirty = True
                RaisePropertyChanged("fldTransactionExport")
            End If
        End Set
        Get
            Return m_blnfldTransactionExport
        End Get
    End Property
    Public Property fldOperatorCode As Short
        Set(ByVal value As Short)
            ' Same-value assignments are skipped here as well: writing operator 7 over 7 neither
            ' flags nor notifies.
            If Not Object.Equals(m_shtfldOperatorCode, value) Then
                m_shtfldOperatorCode = value
                m_blnIsDirty = True
                RaisePropertyChanged("fldOperatorCode")
            End If
        End Set
        Get
            Return m_shtfldOperatorCode
        End Get
    End Property
    Public Property fldTransactionCarton As Boolean
        Set(ByVal value As Boolean)
            If Not Object.Equals(m_blnfldTransactionCarton, value) Then
                m_blnfldTransactionCarton = value
                m_blnIsDirty = True
                RaisePropertyChanged("fldTransactionCarton")
            End If
        End Set
        Get
            Return m_blnfldTransactionCarton
        End Get
    End Property
    Public Property fldProductEAN As Long?
        Set(ByVal value As Long?)
            If Not Object.Equals(m_lngfldProductEAN, value) Then
                m_lngfldProductEAN = value
                m_blnIsDirty = True
                RaisePropertyChanged("fldProductEAN")
            End If
        End Set
        Get
            Return m_lngfldProductEAN
        End Get
    End Property
    Public Property fldTransactionStateID As Long?
        Set(ByVal value As Long?)
            If Not Object.Equals(m_lngfldTransactionStateID, value) Then
                m_lngfldTransactionStateID = value
                m_blnIsDirty = True
                RaisePropertyChanged("fldTransactionStateID")
            End If
        End Set
        Get
            Return m_lngfldTransactionStateID
        End Get
    End Property
    Public Property fldTransactionSold As Boolean?
        Set(ByVal value As Boolean?)
            ' Boolean? has three states. Nothing, False and True all differ from each other, so
            ' going from Nothing to False marks the object dirty and raises the event.
            If Not Object.Equals(m_blnfldTransactionSold, value) Then
                m_blnfldTransactionSold = value
                m_blnIsDirty = True
                RaisePropertyChanged("fldTransactionSold")
            End If
        End Set
        Get
            Return m_blnfldTransactionSold
        End Get
    End Property
    Public Property fldTransactionPC As String
        Set(ByVal value As String)
            If Not Object.Equals(m_strfldTransactionPC, value) Then
                m_strfldTransactionPC = value
                m_blnIsDirty = True
                RaisePropertyChanged("fldTransactionPC")
            End If
        End Set
        Get
            Return m_strfldTransactionPC
        End Get
    End Property
    Public Property fldBatchID As Long?
        Set(ByVal value As Long?)
            If Not Object.Equals(m_lngfldBatchID, value) Then
                m_lngfldBatchID = value
                m_blnIsDirty = True
                RaisePropertyChanged("fldBatchID")
            End If
        End Set
        Get
            Return m_lngfldBatchID
        End Get
    End Property
    Public Property fldTrasnactionMark As Boolean?
        Set(ByVal value As Boolean?)
            If Not Object.Equals(m_blnfldTrasnactionMark, value) Then
                m_blnfldTrasnactionMark = value
                m_blnIsDirty = True
                RaisePropertyChanged("fldTrasnactionMark")
            End If
        End Set
        Get
            Return m_blnfldTrasnactionMark
        End Get
    End Property
    Public Property fldTrasnactionNote As String
        Set(ByVal value As String)
            If Not Object.Equals(m_strfldTrasnactionNote, value) Then
                m_strfldTrasnactionNote = value
                m_blnIsDirty = True
                RaisePropertyChanged("fldTrasnactionNote")
            End If
        End Set
        Get
            Return m_strfldTrasnactionNote
        End Get
    End Property
    Public Property fldTransactionSupplier As String
        Set(ByVal value As String)
            If Not Object.Equals(m_strfldTransactionSupplier, value) Then
                m_strfldTransactionSupplier = value
                m_blnIsDirty = True
                RaisePropertyChanged("fldTransactionSupplier")
            End If
        End Set
        Get
            Return m_strfldTransactionSupplier
        End Get
    End Property
    Public Property fldTransactionTareWeight As Decimal?
        Set(ByVal value As Decimal?)
            ' This combines the nullable and decimal rules: Nothing to 0 is a change, but 1.0 to
            ' 1.00 is not.
            If Not Object.Equals(m_decfldTransactionTareWeight, value) Then
                m_decfldTransactionTareWeight = value
                m_blnIsDirty = True
                RaisePropertyChanged("fldTransactionTareWeight")
            End If
        End Set
        Get
            Return m_decfldTransactionTareWeight
        End Get
    End Property
    Public Property fldTransactionCustomer As String
        Set(ByVal value As String)
            If Not Object.Equals(m_strfldTransactionCustomer, value) Then
                m_strfldTransactionCustomer = value
                m_blnIsDirty = True
                RaisePropertyChanged("fldTransactionCustomer")
            End If
        End Set
        Get
            Return m_strfldTransactionCustomer
        End Get
    End Property
    Public Property fldTransactionPrice As Decimal?
        Set(ByVal value As Decimal?)
            If Not Object.Equals(m_decfldTransactionPrice, value) Then
                m_decfldTransactionPrice = value
                m_blnIsDirty = True
                RaisePropertyChanged("fldTransactionPrice")
            End If
        End Set
        Get
            Return m_decfldTransactionPrice
        End Get
    End Property
    Public Property fldExternalSerial As String
        Set(ByVal value As String)
            If Not Object.Equals(m_strfldExternalSerial, value) Then
                m_strfldExternalSerial = value
                m_blnIsDirty = True
                RaisePropertyChanged("fldExternalSerial")
            End If
        End Set
        Get
            Return m_strfldExternalSerial
        End Get
    End Property
    Public Property fldIsProcessed As Boolean?
        Set(ByVal value As Boolean?)
            If Not Object.Equals(m_blnfldIsProcessed, value) Then
                m_blnfldIsProcessed = value
                m_blnIsDirty = True
                RaisePropertyChanged("fldIsProcessed")
            End If
        End Set
        Get
            Return m_blnfldIsProcessed
        End Get
    End Property
    Public Property fldTransactionActualWeight As Decimal?
        Set(ByVal value As Decimal?)
            ' The value is paired with length 18 and precision 4 at index 26 of the shared arrays.
            ' The setter stores whatever Decimal it receives.
            If Not Object.Equals(m_decfldTransactionActualWeight, value) Then
                m_decfldTransactionActualWeight = value
                m_blnIsDirty = True
                RaisePropertyChanged("fldTransactionActualWeight")
            End If
        End Set
        Get
            Return m_decfldTransactionActualWeight
        End Get
    End Property
    Public Property fldTransactionSubOp As Boolean?
        Set(ByVal value As Boolean?)
            If Not Object.Equals(m_blnfldTransactionSubOp, value) Then
                m_blnfldTransactionSubOp = value
                m_blnIsDirty = True
                RaisePropertyChanged("fldTransactionSubOp")
            End If
        End Set
        Get
            Return m_blnfldTransactionSubOp
        End Get
    End Property
    Public Property NonTraceableNote As String
        Set(ByVal value As String)
            If Not Object.Equals(m_strNonTraceableNote, value) Then
                m_strNonTraceableNote = value
                m_blnIsDirty = True
                RaisePropertyChanged("NonTraceableNote")
            End If
        End Set
        Get
            Return m_strNonTraceableNote
        End Get
    End Property
    Public Property StockQty As Decimal?
        Set(ByVal value As Decimal?)
            ' StockQty sits at index 29, with length 18 and precision 0 recorded.
            If Not Object.Equals(m_decStockQty, value) Then
                m_decStockQty = value
                m_blnIsDirty = True
                RaisePropertyChanged("StockQty")
            End If
        End Set
        Get
            Return m_decStockQty
        End Get
    End Property
    Public Property StockConsumed As Decimal?
        Set(ByVal value As Decimal?)
            If Not Object.Equals(m_decStockConsumed, value) Then
                m_decStockConsumed = value
                m_blnIsDirty = True
                RaisePropertyChanged("StockConsumed")
            End If
        End Set
        Get
            Return m_decStockConsumed
        End Get
    End Property
    Public Property fldTransactionOrderID As Integer?
        Set(ByVal value As Integer?)
            If Not Object.Equals(m_intfldTransactionOrderID, value) Then
                m_intfldTransactionOrderID = value
                m_blnIsDirty = True
                RaisePropertyChanged("fldTransactionOrderID")
            End If
        End Set
        Get
            Return m_intfldTransactionOrderID
        End Get
    End Property
    Public Property fldKillNumber As Long?
        Set(ByVal value As Long?)
            If Not Object.Equals(m_lngfldKillNumber, value) Then
                m_lngfldKillNumber = value
                m_blnIsDirty = True
                RaisePropertyChanged("fldKillNumber")
            End If
        End Set
        Get
            Return m_lngfldKillNumber
        End Get
    End Property
    Public Property fldTemperature As Decimal?
        Set(ByVal value As Decimal?)
            If Not Object.Equals(m_decfldTemperature, value) Then
                m_decfldTemperature = value
                m_blnIsDirty = True
                RaisePropertyChanged("fldTemperature")
            End If
        End Set
        Get
            Return m_decfldTemperature
        End Get
    End Property
    Public Property ProcessorID As Long?
        Set(ByVal value As Long?)
            If Not Object.Equals(m_lngProcessorID, value) Then
                m_lngProcessorID = value
                m_blnIsDirty = True
                RaisePropertyChanged("ProcessorID")
            End If
        End Set
        Get
            Return m_lngProcessorID
        End Get
    End Property
    Public Property ExternalBatchId As String
        Set(ByVal value As String)
            ' ExternalBatchId is index 35 in the shared arrays, where a length of 100 is recorded,
            ' the same as FieldLength_ExternalBatchId.
            If Not Object.Equals(m_strExternalBatchId, value) Then
                m_strExternalBatchId = value
                m_blnIsDirty = True
                RaisePropertyChanged("ExternalBatchId")
            End If
        End Set
        Get
            Return m_strExternalBatchId
        End Get
    End Property
    ''' <summary>
    ''' Callers outside the class can read the row version but can never assign it, because the
    ''' setter is Private. When the class does assign a different value, the object is marked dirty
    ''' and notified like any column edit.
    ''' </summary>
    Public Property TransactionRowVersion As ULong
        Private Set(ByVal value As ULong)
            If Not Object.Equals(m_lngTransactionRowVersion, value) Then
                m_lngTransactionRowVersion = value
                m_blnIsDirty = True
                RaisePropertyChanged("TransactionRowVersion")
            End If
        End Set
        Get
            Return m_lngTransactionRowVersion
        End Get
    End Property

    ''' <summary>
    ''' This is the second-to-last column, index 37, with the largest recorded length in
    ''' FieldLengths (300), matching FieldLength_fldTransactionAllocatedNote.
    ''' </summary>
    Public Property fldTransactionAllocatedNote As String
        Set(ByVal value As String)
            If Not Object.Equals(m_strfldTransactionAllocatedNote, value) Then
                m_strfldTransactionAllocatedNote = value
                m_blnIsDirty = True
                RaisePropertyChanged("fldTransactionAllocatedNote")
            End If
        End Set
        Get
            Return m_strfldTransactionAllocatedNote
        End Get
    End Property
    ''' <summary>
    ''' This is the last column, index 38, with no length or precision recorded. Like the other
    ''' Boolean? properties, a change between Nothing, False and True flags the object and raises
    ''' the event.
    ''' </summary>
    Public Property fldTransactionAllocated As Boolean?
        Set(ByVal value As Boolean?)
            If Not Object.Equals(m_blnfldTransactionAllocated, value) Then
                m_blnfldTransactionAllocated = value
                m_blnIsDirty = True
                RaisePropertyChanged("fldTransactionAllocated")
            End If
        End Set
        Get
            Return m_blnfldTransactionAllocated
        End Get
    End Property

#End Region
End Class
