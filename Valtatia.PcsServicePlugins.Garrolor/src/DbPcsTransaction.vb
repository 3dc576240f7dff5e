' Holds one transaction row in memory, with one field per column and one property per field that
' notifies listeners and tracks modification. Objects are built in two ways: the public
' constructor makes a blank object flagged as new, and the protected constructor copies the
' current row of a SqlDataReader by column ordinal, in the order listed in EscapedSelectFields.
' Each setter compares the incoming value with the stored one and acts only when they differ. It
' then stores the value, sets the dirty flag (all setters except fldTransactionID do this) and
' calls RaisePropertyChanged with the property name. The reader constructor writes the fields
' directly, so loading a row raises no notifications and leaves the object neither dirty nor new.
#Region " Imports "

Imports System
Imports System.ComponentModel
Imports System.Data
Imports System.Data.SqlClient

#End Region

Partial Public Class DbPcsTransaction
    Implements INotifyPropertyChanged

#Region " Constants "

    Public Const SQLTIMEOUT As Integer = 30000

#End Region

#Region " Class Member Declarations "
    ''' <summary>
    ''' Backing fields, one per entry of EscapedSelectFields and in the same order. Value-type
    ''' columns that may hold NULL use Nullable(Of T), and String fields hold Nothing for NULL.
    ''' </summary>
    Private m_lngfldTransactionID As Long
    Private m_strfldProductCode, m_strfldGradeCode As String
    Private m_blnfldTransactionFresh As Boolean
    Private m_strfldPackageCode As String
    Private m_dfldTransactionDateTime As Date
    Private m_intfldTransactionExpiryOffset As Integer
    Private m_dfldTransactionExpiryDate As Date
    Private m_intfldTransactionPieces As Nullable(Of Integer)
    Private m_decfldTransactionNetWeight As Decimal
    Private m_blnfldTransactionExport As Boolean
    Private m_shtfldOperatorCode As Short
    Private m_blnfldTransactionCarton As Boolean
    Private m_lngfldProductEAN As Nullable(Of Long)
    Private m_lngfldTransactionStateID As Nullable(Of Long)
    Private m_blnfldTransactionSold As Nullable(Of Boolean)
    Private m_strfldTransactionPC As String
    Private m_lngfldBatchID As Nullable(Of Long)
    Private m_blnfldTrasnactionMark As Nullable(Of Boolean)
    Private m_strfldTrasnactionNote As String
    Private m_strfldTransactionSupplier As String
    Private m_decfldTransactionTareWeight As Nullable(Of Decimal)
    Private m_strfldTransactionCustomer As String
    Private m_decfldTransactionPrice As Nullable(Of Decimal)
    Private m_strfldExternalSerial As String
    Private m_blnfldIsProcessed As Nullable(Of Boolean)
    Private m_decfldTransactionActualWeight As Nullable(Of Decimal)
    Private m_blnfldTransactionSubOp As Nullable(Of Boolean)
    Private m_strNonTraceableNote As String
    Private m_decStockQty As Nullable(Of Decimal)
    Private m_decStockConsumed As Nullable(Of Decimal)
    Private m_intfldTransactionOrderID As Nullable(Of Integer)

    Private m_lngfldKillNumber As Nullable(Of Long)

    Private m_decfldTemperature As Nullable(Of Decimal)

    ''' <summary>
    ''' True only for objects made by the parameterless constructor. The reader constructor leaves
    ''' it at its default False, which marks the object as a loaded row.
    ''' </summary>
    Private m_blnIsNew As Boolean
    ''' <summary>
    ''' Set by every setter except fldTransactionID, and only when the value actually changes. Both
    ''' constructors leave it False, so a newly created or newly loaded object starts unmodified.
    ''' </summary>
    Private m_blnIsDirty As Boolean

    ''' <summary>
    ''' Bracket-quoted column names in exactly the order the reader constructor reads them: index 0
    ''' here is ordinal 0 there, and so on through index 33. A SELECT built from this array in order
    ''' yields rows the constructor can load. Inserting a name anywhere but the end shifts every
    ''' later ordinal, so the constructor's indexes must change with it. ReadOnly only stops the
    ''' field from being reassigned; the array elements can still be overwritten.
    ''' </summary>
    Public Shared ReadOnly EscapedSelectFields As String() = {"[fldTransactionID]", "[fldProductCode]", "[fldGradeCode]", "[fldTransactionFresh]", "[fldPackageCode]", "[fldTransactionDateTime]", "[fldTransactionExpiryOffset]", "[fldTransactionExpiryDate]", "[fldTransactionPieces]", "[fldTransactionNetWeight]", "[fldTransactionExport]", "[fldOperatorCode]", "[fldTransactionCarton]", "[fldProductEAN]", "[fldTransactionStateID]", "[fldTransactionSold]", "[fldTransactionPC]", "[fldBatchID]", "[fldTrasnactionMark]", "[fldTrasnactionNote]", "[fldTransactionSupplier]", "[fldTransactionTareWeight]", "[fldTransactionCustomer]", "[fldTransactionPrice]", "[fldExternalSerial]", "[fldIsProcessed]", "[fldTransactionActualWeight]", "[fldTransactionSubOp]", "[NonTraceableNote]", "[StockQty]", "[StockConsumed]", "[fldTransactionOrderID]", "[fldKillNumber]", "[fldTemperature]"}
#End Region


#Region " Class Properties "

    ''' <summary>
    ''' Unlike the other setters, this one raises the notification without setting the dirty flag,
    ''' so assigning a key alone does not make the object count as modified. With Long arguments the
    ''' shared Object.Equals(Object, Object) overload is chosen, which boxes both values: assigning
    ''' 42 while 42 is held does nothing.
    ''' </summary>
    Public Property fldTransactionID As Long
        Get
            Return m_lngfldTransactionID
        End Get
        Set(value As Long)
            If (Not [String].Equals(m_lngfldTransactionID, value)) Then
                m_lngfldTransactionID = value
                RaisePropertyChanged("fldTransactionID")
            End If
        End Set
    End Property

    ''' <summary>
    ''' For two strings the String overload is chosen, which compares ordinally and
    ''' case-sensitively. Replacing "ab" with "AB" counts as a change, and Nothing and an empty
    ''' string are treated as different values.
    ''' </summary>
    Public Property fldProductCode As String
        Get
            Return m_strfldProductCode
        End Get
        Set(value As String)
            If (Not [String].Equals(m_strfldProductCode, value)) Then
                m_strfldProductCode = value
                m_blnIsDirty = True
                RaisePropertyChanged("fldProductCode")
            End If
        End Set
    End Property

    Public Property fldGradeCode As String
        Get
            Return m_strfldGradeCode
        End Get
        Set(value As String)
            If (Not [String].Equals(m_strfldGradeCode, value)) Then
                m_strfldGradeCode = value
                m_blnIsDirty = True
                RaisePropertyChanged("fldGradeCode")
            End If
        End Set
    End Property

    ''' <summary>
    ''' On a new object the field already defaults to False. Assigning False there is therefore a
    ''' no-op: no event is raised and the object stays unmodified.
    ''' </summary>
    Public Property fldTransactionFresh As Boolean
        Get
            Return m_blnfldTransactionFresh
        End Get
        Set(value As Boolean)
            If (Not [String].Equals(m_blnfldTransactionFresh, value)) Then
                m_blnfldTransactionFresh = value
                m_blnIsDirty = True
                RaisePropertyChanged("fldTransactionFresh")
            End If
        End Set
    End Property

    Public Property fldPackageCode As String
        Get
            Return m_strfldPackageCode
        End Get
        Set(value As String)
            If (Not [String].Equals(m_strfldPackageCode, value)) Then
                m_strfldPackageCode = value
                m_blnIsDirty = True
                RaisePropertyChanged("fldPackageCode")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Date equality compares ticks only. Assigning the same instant with a different DateTimeKind
    ''' is not seen as a change, and the stored Kind stays as it was.
    ''' </summary>
    Public Property fldTransactionDateTime As Date
        Get
            Return m_dfldTransactionDateTime
        End Get
        Set(value As Date)
            If (Not [String].Equals(m_dfldTransactionDateTime, value)) Then
                m_dfldTransactionDateTime = value
                m_blnIsDirty = True
                RaisePropertyChanged("fldTransactionDateTime")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Stored independently of fldTransactionExpiryDate; changing one does not recalculate the
    ''' other.
    ''' </summary>
    Public Property fldTransactionExpiryOffset As Integer
        Get
            Return m_intfldTransactionExpiryOffset
        End Get
        Set(value As Integer)
            If (Not [String].Equals(m_intfldTransactionExpiryOffset, value)) Then
                m_intfldTransactionExpiryOffset = value
                m_blnIsDirty = True
                RaisePropertyChanged("fldTransactionExpiryOffset")
            End If
        End Set
    End Property

    Public Property fldTransactionExpiryDate As Date
        Get
            Return m_dfldTransactionExpiryDate
        End Get
        Set(value As Date)
            If (Not [String].Equals(m_dfldTransactionExpiryDate, value)) Then
                m_dfldTransactionExpiryDate = value
                m_blnIsDirty = True
                RaisePropertyChanged("fldTransactionExpiryDate")
            End If
        End Set
    End Property

    ''' <summary>
    ''' A Nullable with no value boxes to Nothing, so two empty values compare equal and an empty
    ''' value differs from 0. Going from no value to 0 stores the 0, sets the dirty flag and raises
    ''' the event.
    ''' </summary>
    Public Property fldTransactionPieces As Nullable(Of Integer)
        Get
            Return m_intfldTransactionPieces
        End Get
        Set(value As Nullable(Of Integer))
            If (Not [String].Equals(m_intfldTransactionPieces, value)) Then
                m_intfldTransactionPieces = value
                m_blnIsDirty = True
                RaisePropertyChanged("fldTransactionPieces")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Decimal equality is numeric and ignores scale. If 1.5 is held and 1.50 is assigned, nothing
    ''' is stored and the field keeps scale 1.
    ''' </summary>
    Public Property fldTransactionNetWeight As Decimal
        Get
            Return m_decfldTransactionNetWeight
        End Get
        Set(value As Decimal)
            If (Not [String].Equals(m_decfldTransactionNetWeight, value)) Then
                m_decfldTransactionNetWeight = value
                m_blnIsDirty = True
                RaisePropertyChanged("fldTransactionNetWeight")
            End If
        End Set
    End Property

    Public Property fldTransactionExport As Boolean
        Get
            Return m_blnfldTransactionExport
        End Get
        Set(value As Boolean)
            If (Not [String].Equals(m_blnfldTransactionExport, value)) Then
                m_blnfldTransactionExport = value
                m_blnIsDirty = True
                RaisePropertyChanged("fldTransactionExport")
            End If
        End Set
    End Property

    Public Property fldOperatorCode As Short
        Get
            Return m_shtfldOperatorCode
        End Get
        Set(value As Short)
            If (Not [String].Equals(m_shtfldOperatorCode, value)) Then
                m_shtfldOperatorCode = value
                m_blnIsDirty = True
                RaisePropertyChanged("fldOperatorCode")
            End If
        End Set
    End Property

    Public Property fldTransactionCarton As Boolean
        Get
            Return m_blnfldTransactionCarton
        End Get
        Set(value As Boolean)
            If (Not [String].Equals(m_blnfldTransactionCarton, value)) Then
                m_blnfldTransactionCarton = value
                m_blnIsDirty = True
                RaisePropertyChanged("fldTransactionCarton")
            End If
        End Set
    End Property

    Public Property fldProductEAN As Nullable(Of Long)
        Get
            Return m_lngfldProductEAN
        End Get
        Set(value As Nullable(Of Long))
            If (Not [String].Equals(m_lngfldProductEAN, value)) Then
                m_lngfldProductEAN = value
                m_blnIsDirty = True
                RaisePropertyChanged("fldProductEAN")
            End If
        End Set
    End Property

    Public Property fldTransactionStateID As Nullable(Of Long)
        Get
            Return m_lngfldTransactionStateID
        End Get
        Set(value As Nullable(Of Long))
            If (Not [String].Equals(m_lngfldTransactionStateID, value)) Then
                m_lngfldTransactionStateID = value
                m_blnIsDirty = True
                RaisePropertyChanged("fldTransactionStateID")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Nothing, False and True are three distinct states here, so moving from Nothing to False
    ''' counts as a change.
    ''' </summary>
    Public Property fldTransactionSold As Nullable(Of Boolean)
        Get
            Return m_blnfldTransactionSold
        End Get
        Set(value As Nullable(Of Boolean))
            If (Not [String].Equals(m_blnfldTransactionSold, value)) Then
                m_blnfldTransactionSold = value
                m_blnIsDirty = True
                RaisePropertyChanged("fldTransactionSold")
            End If
        End Set
    End Property

    Public Property fldTransactionPC As String
        Get
            Return m_strfldTransactionPC
        End Get
        Set(value As String)
            If (Not [String].Equals(m_strfldTransactionPC, value)) Then
                m_strfldTransactionPC = value
                m_blnIsDirty = True
                RaisePropertyChanged("fldTransactionPC")
            End If
        End Set
    End Property

    Public Property fldBatchID As Nullable(Of Long)
        Get
            Return m_lngfldBatchID
        End Get
        Set(value As Nullable(Of Long))
            If (Not [String].Equals(m_lngfldBatchID, value)) Then
                m_lngfldBatchID = value
                m_blnIsDirty = True
                RaisePropertyChanged("fldBatchID")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Spelled the same as its column in EscapedSelectFields. The name passed to
    ''' RaisePropertyChanged uses that spelling as well, so listeners matching on the property name
    ''' must use it too.
    ''' </summary>
    Public Property fldTrasnactionMark As Nullable(Of Boolean)
        Get
            Return m_blnfldTrasnactionMark
        End Get
        Set(value As Nullable(Of Boolean))
            If (Not [String].Equals(m_blnfldTrasnactionMark, value)) Then
                m_blnfldTrasnactionMark = value
                m_blnIsDirty = True
                RaisePropertyChanged("fldTrasnactionMark")
            End If
        End Set
    End Property

    Public Property fldTrasnactionNote As String
        Get
            Return m_strfldTrasnactionNote
        End Get
        Set(value As String)
            If (Not [String].Equals(m_strfldTrasnactionNote, value)) Then
                m_strfldTrasnactionNote = value
                m_blnIsDirty = True
                RaisePropertyChanged("fldTrasnactionNote")
            End If
        End Set
    End Property

    Public Property fldTransactionSupplier As String
        Get
            Return m_strfldTransactionSupplier
        End Get
        Set(value As String)
            If (Not [String].Equals(m_strfldTransactionSupplier, value)) Then
                m_strfldTransactionSupplier = value
                m_blnIsDirty = True
                RaisePropertyChanged("fldTransactionSupplier")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Tare, net and actual weight are stored separately; no setter derives any of them from the
    ''' others.
    ''' </summary>
    Public Property fldTransactionTareWeight As Nullable(Of Decimal)
        Get
            Return m_decfldTransactionTareWeight
        End Get
        Set(value As Nullable(Of Decimal))
            If (Not [String].Equals(m_decfldTransactionTareWeight, value)) Then
                m_decfldTransactionTareWeight = value
                m_blnIsDirty = True
                RaisePropertyChanged("fldTransactionTareWeight")
            End If
        End Set
    End Property

    Public Property fldTransactionCustomer As String
        Get
            Return m_strfldTransactionCustomer
        End Get
        Set(value As String)
            If (Not [String].Equals(m_strfldTransactionCustomer, value)) Then
                m_strfldTransactionCustomer = value
                m_blnIsDirty = True
                RaisePropertyChanged("fldTransactionCustomer")
            End If
        End Set
    End Property

    Public Property fldTransactionPrice As Nullable(Of Decimal)
        Get
            Return m_decfldTransactionPrice
        End Get
        Set(value As Nullable(Of Decimal))
            If (Not [String].Equals(m_decfldTransactionPrice, value)) Then
                m_decfldTransactionPrice = value
                m_blnIsDirty = True
                RaisePropertyChanged("fldTransactionPrice")
            End If
        End Set
    End Property

    Public Property fldExternalSerial As String
        Get
            Return m_strfldExternalSerial
        End Get
        Set(value As String)
            If (Not [String].Equals(m_strfldExternalSerial, value)) Then
                m_strfldExternalSerial = value
                m_blnIsDirty = True
                RaisePropertyChanged("fldExternalSerial")
            End If
        End Set
    End Property

    Public Property fldIsProcessed As Nullable(Of Boolean)
        Get
            Return m_blnfldIsProcessed
        End Get
        Set(value As Nullable(Of Boolean))
            If (Not [String].Equals(m_blnfldIsProcessed, value)) Then
                m_blnfldIsProcessed = value
                m_blnIsDirty = True
                RaisePropertyChanged("fldIsProcessed")
            End If
        End Set
    End Property

    Public Property fldTransactionActualWeight As Nullable(Of Decimal)
        Get
            Return m_decfldTransactionActualWeight
        End Get
        Set(value As Nullable(Of Decimal))
            If (Not [String].Equals(m_decfldTransactionActualWeight, value)) Then
                m_decfldTransactionActualWeight = value
                m_blnIsDirty = True
                RaisePropertyChanged("fldTransactionActualWeight")
            End If
        End Set
    End Property

    Public Property fldTransactionSubOp As Nullable(Of Boolean)
        Get
            Return m_blnfldTransactionSubOp
        End Get
        Set(value As Nullable(Of Boolean))
            If (Not [String].Equals(m_blnfldTransactionSubOp, value)) Then
                m_blnfldTransactionSubOp = value
                m_blnIsDirty = True
                RaisePropertyChanged("fldTransactionSubOp")
            End If
        End Set
    End Property

    ''' <summary>
    ''' This property and the next two drop the fld prefix, matching their unprefixed column names
    ''' at ordinals 28 to 30.
    ''' </summary>
    Public Property NonTraceableNote As String
        Get
            Return m_strNonTraceableNote
        End Get
        Set(value As String)
            If (Not [String].Equals(m_strNonTraceableNote, value)) Then
                m_strNonTraceableNote = value
                m_blnIsDirty = True
                RaisePropertyChanged("NonTraceableNote")
            End If
        End Set
    End Property

    Public Property StockQty As Nullable(Of Decimal)
        Get
            Return m_decStockQty
        End Get
        Set(value As Nullable(Of Decimal))
            If (Not [String].Equals(m_decStockQty, value)) Then
                m_decStockQty = value
                m_blnIsDirty = True
                RaisePropertyChanged("StockQty")
            End If
        End Set
    End Property

    Public Property StockConsumed As Nullable(Of Decimal)
        Get
            Return m_decStockConsumed
        End Get
        Set(value As Nullable(Of Decimal))
            If (Not [String].Equals(m_decStockConsumed, value)) Then
                m_decStockConsumed = value
                m_blnIsDirty = True
                RaisePropertyChanged("StockConsumed")
            End If
        End Set
    End Property

    Public Property fldTransactionOrderID As Nullable(Of Integer)
        Get
            Return m_intfldTransactionOrderID
        End Get
        Set(value As Nullable(Of Integer))
            If (Not [String].Equals(m_intfldTransactionOrderID, value)) Then
                m_intfldTransactionOrderID = value
                m_blnIsDirty = True
                RaisePropertyChanged("fldTransactionOrderID")
            End If
        End Set
    End Property


    ''' <summary>
    ''' This column and fldTemperature sit at the last two ordinals, 32 and 33. A column appended
    ''' after them leaves every existing ordinal valid.
    ''' </summary>
    Public Property fldKillNumber As Nullable(Of Long)
        Get
            Return m_lngfldKillNumber
        End Get
        Set(value As Nullable(Of Long))
            If (Not [String].Equals(m_lngfldKillNumber, value)) Then
                m_lngfldKillNumber = value
                m_blnIsDirty = True
                RaisePropertyChanged("fldKillNumber")
            End If
        End Set
    End Property


    Public Property fldTemperature As Nullable(Of Decimal)
        Get
            Return m_decfldTemperature
        End Get
        Set(value As Nullable(Of Decimal))
            If (Not [String].Equals(m_decfldTemperature, value)) Then
                m_decfldTemperature = value
                m_blnIsDirty = True
                RaisePropertyChanged("fldTemperature")
            End If
        End Set
    End Property

#End Region

#Region " Class Events "

#End Region
#Region " Class Methods "

    ''' <summary>
    ''' Creates an empty object marked as new. Every field holds its type default (0, False, Nothing
    ''' or a Nullable with no value), and the dirty flag stays False until a setter changes
    ''' something.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        m_blnIsNew = True
    End Sub

    ''' <summary>
    ''' Copies the reader's current row into the fields by ordinal, bypassing the setters so no
    ''' events fire and the dirty flag stays False. The reader must already be positioned on a row
    ''' by Read, and its columns must follow EscapedSelectFields order. Ordinals 0 to 7 and 9 to 12
    ''' are converted without a DBNull check, so a NULL there throws InvalidCastException. The
    ''' remaining ordinals map DBNull to Nothing or to an empty Nullable.
    ''' </summary>
    Protected Sub New(ByVal drReader As SqlDataReader)
        MyBase.New()
        ' The VB conversion functions accept any boxed numeric value that fits, so a column
        ' holding an int still converts to Long here.
        m_lngfldTransactionID = CLng(drReader.Item(0))
        m_strfldProductCode = CStr(drReader.Item(1))
        m_strfldGradeCode = CStr(drReader.Item(2))
        m_blnfldTransactionFresh = CBool(drReader.Item(3))
        m_strfldPackageCode = CStr(drReader.Item(4))
        m_dfldTransactionDateTime = CDate(drReader.Item(5))
        m_intfldTransactionExpiryOffset = CInt(drReader.Item(6))
        m_dfldTransactionExpiryDate = CDate(drReader.Item(7))
        ' Both branches of If have type Nullable(Of Integer), so a NULL column yields an empty
        ' Nullable rather than 0.
        m_intfldTransactionPieces = If(drReader.IsDBNull(8), New Nullable(Of Integer)(), CInt(drReader.Item(8)))
        m_decfldTransactionNetWeight = CDec(drReader.Item(9))
        m_blnfldTransactionExport = CBool(drReader.Item(10))
        ' CShort throws OverflowException if the column holds a value outside -32768 to 32767.
        m_shtfldOperatorCode = CShort(drReader.Item(11))
        m_blnfldTransactionCarton = CBool(drReader.Item(12))
        m_lngfldProductEAN = If(drReader.IsDBNull(13), New Nullable(Of Long)(), CLng(drReader.Item(13)))
        m_lngfldTransactionStateID = If(drReader.IsDBNull(14), New Nullable(Of Long)(), CLng(drReader.Item(14)))
        m_blnfldTransactionSold = If(drReader.IsDBNull(15), New Nullable(Of Boolean)(), CBool(drReader.Item(15)))
        ' For string columns a NULL becomes Nothing, which the String setters treat as different
        ' from an empty string.
        m_strfldTransactionPC = If(drReader.IsDBNull(16), Nothing, CStr(drReader.Item(16)))
        m_lngfldBatchID = If(drReader.IsDBNull(17), New Nullable(Of Long)(), CLng(drReader.Item(17)))
        m_blnfldTrasnactionMark = If(drReader.IsDBNull(18), New Nullable(Of Boolean)(), CBool(drReader.Item(18)))
        m_strfldTrasnactionNote = If(drReader.IsDBNull(19), Nothing, CStr(drReader.Item(19)))
        m_strfldTransactionSupplier = If(drReader.IsDBNull(20), Nothing, CStr(drReader.Item(20)))
        m_decfldTransactionTareWeight = If(drReader.IsDBNull(21), New Nullable(Of Decimal)(), CDec(drReader.Item(21)))
        m_strfldTransactionCustomer = If(drReader.IsDBNull(22), Nothing, CStr(drReader.Item(22)))
        m_decfldTransactionPrice = If(drReader.IsDBNull(23), New Nullable(Of Decimal)(), CDec(drReader.Item(23)))
        m_strfldExternalSerial = If(drReader.IsDBNull(24), Nothing, CStr(drReader.Item(24)))
        m_blnfldIsProcessed = If(drReader.IsDBNull(25), New Nullable(Of Boolean)(), CBool(drReader.Item(25)))
        m_decfldTransactionActualWeight = If(drReader.IsDBNull(26), New Nullable(Of Decimal)(), CDec(drReader.Item(26)))
        m_blnfldTransactionSubOp = If(drReader.IsDBNull(27), New Nullable(Of Boolean)(), CBool(drReader.Item(27)))
        m_strNonTraceableNote = If(drReader.IsDBNull(28), Nothing, CStr(drReader.Item(28)))
        m_decStockQty = If(drReader.IsDBNull(29), New Nullable(Of Decimal)(), CDec(drReader.Item(29)))
        m_decStockConsumed = If(drReader.IsDBNull(30), New Nullable(Of Decimal)(), CDec(drReader.Item(30)))
        ' CInt throws OverflowException for a value beyond the Int32 range, even though this field
        ' is nullable.
        m_intfldTransactionOrderID = If(drReader.IsDBNull(31), New Nullable(Of Integer)(), CInt(drReader.Item(31)))
        m_lngfldKillNumber = If(drReader.IsDBNull(32), New Nullable(Of Long)(), CLng(drReader.Item(32)))
        ' Last ordinal read. A column added to the select list must be read here at the next
        ' ordinal, 34, in the same position it takes in EscapedSelectFields.
        m_decfldTemperature = If(drReader.IsDBNull(33), New Nullable(Of Decimal)(), CDec(drReader.Item(33)))
    End Sub
#End Region

End Class
