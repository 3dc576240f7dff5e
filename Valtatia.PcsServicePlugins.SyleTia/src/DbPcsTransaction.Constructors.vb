' Builds DbPcsTransaction instances from SQL Server result rows and lets the class tell listeners
' when a property changes. The protected constructor reads a row by fixed column positions 0 to
' 38. The public one reads only the columns that an Ordinals object marks as present, so the same
' class can load full rows as well as partial or reordered selects. Both set m_blnIsNew to False
' and check IsDBNull before reading any column that may be NULL, mapping NULL to Nothing. Both
' also turn the binary row version into a Long with GetRowVersion. The caller owns the
' SqlDataReader and must have moved it onto a row before either constructor runs, and
' RaisePropertyChanged is the one place in this part of the class that fires PropertyChanged.
Imports System.Data.SqlClient
Imports System.ComponentModel
Imports System.Net.Mail
Imports Valtatia.TeltaBexLib
Imports Valtatia

Partial Public Class DbPcsTransaction
    Implements INotifyPropertyChanged

#Region " Class Member Declarations "
    ''' <summary>
    ''' Raised only through RaisePropertyChanged here. Each notification carries the name of the
    ''' property that changed, so bound views and other listeners can refresh just that member.
    ''' </summary>
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

#End Region

#Region " Constructors "
    ''' <summary>
    ''' Creates an instance without touching any field, so m_blnIsNew and the data fields keep
    ''' whatever values their declarations give them. Only the two reader constructors below force
    ''' m_blnIsNew to False.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Loads one row by fixed position, so the query feeding the reader must return these 39
    ''' columns in exactly this order, 0 through 38. A reordered or shorter select either throws on
    ''' a cast or an out-of-range index, or silently puts a value in the wrong field when the types
    ''' happen to convert, for example when two string columns are swapped. This constructor never
    ''' calls Read, so the reader must already sit on a row.
    ''' </summary>
    Protected Sub New(ByVal drReader As SqlDataReader)
        ' Marks the instance as loaded from an existing row rather than newly created.
        m_blnIsNew = False
        ' Columns 0 to 7 are read without a DBNull check, so they must never be NULL. CType on
        ' DBNull.Value to Long, String, Boolean or Date throws InvalidCastException, and the whole
        ' construction fails.
        Me.m_lngfldTransactionID = CType(drReader.Item(0), Long)
        Me.m_strfldProductCode = CType(drReader.Item(1), String)
        Me.m_strfldGradeCode = CType(drReader.Item(2), String)
        Me.m_blnfldTransactionFresh = CType(drReader.Item(3), Boolean)
        Me.m_strfldPackageCode = CType(drReader.Item(4), String)
        Me.m_dfldTransactionDateTime = CType(drReader.Item(5), Date)
        Me.m_intfldTransactionExpiryOffset = CType(drReader.Item(6), Integer)
        Me.m_dfldTransactionExpiryDate = CType(drReader.Item(7), Date)
        ' Nullable columns follow this pattern: test IsDBNull first and cast only when a real
        ' value is present, because casting DBNull.Value would throw.
        If (Not drReader.IsDBNull(8)) Then
            Me.m_intfldTransactionPieces = CType(drReader.Item(8), Integer)
        Else
            ' Assigning Nothing gives the field its type's default. If the field is a plain
            ' Integer, a NULL pieces count becomes 0 and cannot be told apart from a stored zero;
            ' only a Nullable field would keep the absence.
            Me.m_intfldTransactionPieces = Nothing
        End If
        ' Columns 9 to 12 are again cast directly, so they must be non-NULL in every row.
        Me.m_decfldTransactionNetWeight = CType(drReader.Item(9), Decimal)
        Me.m_blnfldTransactionExport = CType(drReader.Item(10), Boolean)
        Me.m_shtfldOperatorCode = CType(drReader.Item(11), Short)
        Me.m_blnfldTransactionCarton = CType(drReader.Item(12), Boolean)
        If (Not drReader.IsDBNull(13)) Then
            Me.m_lngfldProductEAN = CType(drReader.Item(13), Long)
        Else
            Me.m_lngfldProductEAN = Nothing
        End If
        If (Not drReader.IsDBNull(14)) Then
            Me.m_lngfldTransactionStateID = CType(drReader.Item(14), Long)
        Else
            Me.m_lngfldTransactionStateID = Nothing
        End If
        If (Not drReader.IsDBNull(15)) Then
            Me.m_blnfldTransactionSold = CType(drReader.Item(15), Boolean)
        Else
            Me.m_blnfldTransactionSold = Nothing
        End If
        ' The If operator evaluates only the branch it picks, so the String cast runs only for
        ' non-NULL values. A NULL column leaves the string as a Nothing reference.
        Me.m_strfldTransactionPC = If(drReader.IsDBNull(16), Nothing, CType(drReader.Item(16), String))
        If (Not drReader.IsDBNull(17)) Then
            Me.m_lngfldBatchID = CType(drReader.Item(17), Long)
        Else
            Me.m_lngfldBatchID = Nothing
        End If
        If (Not drReader.IsDBNull(18)) Then
            Me.m_blnfldTrasnactionMark = CType(drReader.Item(18), Boolean)
        Else
            Me.m_blnfldTrasnactionMark = Nothing
        End If

        Me.m_strfldTrasnactionNote = If(drReader.IsDBNull(19), Nothing, CType(drReader.Item(19), String))
        Me.m_strfldTransactionSupplier = If(drReader.IsDBNull(20), Nothing, CType(drReader.Item(20), String))
        If (Not drReader.IsDBNull(21)) Then
            Me.m_decfldTransactionTareWeight = CType(drReader.Item(21), Decimal)
        Else
            Me.m_decfldTransactionTareWeight = Nothing
        End If
        Me.m_strfldTransactionCustomer = If(drReader.IsDBNull(22), Nothing, CType(drReader.Item(22), String))
        If (Not drReader.IsDBNull(23)) Then
            Me.m_decfldTransactionPrice = CType(drReader.Item(23), Decimal)
        Else
            Me.m_decfldTransactionPrice = Nothing
        End If
        Me.m_strfldExternalSerial = If(drReader.IsDBNull(24), Nothing, CType(drReader.Item(24), String))
        If (Not drReader.IsDBNull(25)) Then
            Me.m_blnfldIsProcessed = CType(drReader.Item(25), Boolean)
        Else
            Me.m_blnfldIsProcessed = Nothing
        End If

        If (Not drReader.IsDBNull(26)) Then
            Me.m_decfldTransactionActualWeight = CType(drReader.Item(26), Decimal)
        Else
            Me.m_decfldTransactionActualWeight = Nothing
        End If
        If (Not drReader.IsDBNull(27)) Then
            Me.m_blnfldTransactionSubOp = CType(drReader.Item(27), Boolean)
        Else
            Me.m_blnfldTransactionSubOp = Nothing
        End If
        Me.m_strNonTraceableNote = If(drReader.IsDBNull(28), Nothing, CType(drReader.Item(28), String))
        ' Stock quantity and stock consumed are read independently. A NULL in one leaves the other
        ' unaffected, and each NULL falls back to Nothing on its own.
        If (Not drReader.IsDBNull(29)) Then
            Me.m_decStockQty = CType(drReader.Item(29), Decimal)
        Else
            Me.m_decStockQty = Nothing
        End If
        If (Not drReader.IsDBNull(30)) Then
            Me.m_decStockConsumed = CType(drReader.Item(30), Decimal)
        Else
            Me.m_decStockConsumed = Nothing
        End If
        If (Not drReader.IsDBNull(31)) Then
            Me.m_intfldTransactionOrderID = CType(drReader.Item(31), Integer)
        Else
            Me.m_intfldTransactionOrderID = Nothing
        End If
        If (Not drReader.IsDBNull(32)) Then
            Me.m_lngfldKillNumber = CType(drReader.Item(32), Long)
        Else
            Me.m_lngfldKillNumber = Nothing
        End If
        If (Not drReader.IsDBNull(33)) Then
            Me.m_decfldTemperature = CType(drReader.Item(33), Decimal)
        Else
            Me.m_decfldTemperature = Nothing
        End If
        If (Not drReader.IsDBNull(34)) Then
            Me.m_lngProcessorID = CType(drReader.Item(34), Long)
        Else
            Me.m_lngProcessorID = Nothing
        End If

        Me.m_strExternalBatchId = If(drReader.IsDBNull(35), Nothing, CType(drReader.Item(35), String))

        ' Column 36 is the binary column and is read without a NULL check, so it must always hold
        ' bytes. GetRowVersion turns that byte array into the Long kept in
        ' m_lngTransactionRowVersion.
        Me.m_lngTransactionRowVersion = GetRowVersion(CType(drReader.Item(36), Byte()))
        Me.m_strfldTransactionAllocatedNote = If(drReader.IsDBNull(37), Nothing, CType(drReader.Item(37), String))

        ' Column 38 is the last column this constructor reads, so any further columns in the row
        ' are ignored.
        If (Not drReader.IsDBNull(38)) Then
            Me.m_blnfldTransactionAllocated = CType(drReader.Item(38), Boolean)
        Else
            Me.m_blnfldTransactionAllocated = Nothing
        End If

    End Sub

    ''' <summary>
    ''' Loads a row whose columns may be a subset of the table or come in any order. Each Ordinals
    ''' field holds the reader position of one column, or -1 when the query did not select it. The
    ''' test is greater than -1, so position 0 counts as present, and skipped fields keep their
    ''' declared defaults. For example, with FieldfldTransactionID = 0, FieldfldProductCode = 1 and
    ''' every other ordinal -1, only the ID and the product code are set.
    ''' </summary>
    Public Sub New(ByVal drReader As SqlDataReader, ByVal oOrdinals As DbPcsTransaction.Ordinals)
        m_blnIsNew = False
        ' Columns read here without a DBNull check must still be non-NULL whenever the query
        ' selects them. A NULL in a present column throws on the cast, just as in the positional
        ' constructor.
        If (oOrdinals.FieldfldTransactionID > -1) Then
            Me.m_lngfldTransactionID = CType(drReader.Item(oOrdinals.FieldfldTransactionID), Long)
        End If
        If (oOrdinals.FieldfldProductCode > -1) Then
            Me.m_strfldProductCode = CType(drReader.Item(oOrdinals.FieldfldProductCode), String)
        End If
        If (oOrdinals.FieldfldGradeCode > -1) Then
            Me.m_strfldGradeCode = CType(drReader.Item(oOrdinals.FieldfldGradeCode), String)
        End If
        If (oOrdinals.FieldfldTransactionFresh > -1) Then
            Me.m_blnfldTransactionFresh = CType(drReader.Item(oOrdinals.FieldfldTransactionFresh), Boolean)
        End If
        If (oOrdinals.FieldfldPackageCode > -1) Then
            Me.m_strfldPackageCode = CType(drReader.Item(oOrdinals.FieldfldPackageCode), String)
        End If
        If (oOrdinals.FieldfldTransactionDateTime > -1) Then
            Me.m_dfldTransactionDateTime = CType(drReader.Item(oOrdinals.FieldfldTransactionDateTime), Date)
        End If
        If (oOrdinals.FieldfldTransactionExpiryOffset > -1) Then
            Me.m_intfldTransactionExpiryOffset = CType(drReader.Item(oOrdinals.FieldfldTransactionExpiryOffset), Integer)
        End If
        If (oOrdinals.FieldfldTransactionExpiryDate > -1) Then
            Me.m_dfldTransactionExpiryDate = CType(drReader.Item(oOrdinals.FieldfldTransactionExpiryDate), Date)
        End If
        ' Nullable columns need two checks: the first asks whether the column was selected at all,
        ' the second whether this row holds NULL. A missing column leaves the field untouched,
        ' while a NULL column explicitly resets it to Nothing.
        If (oOrdinals.FieldfldTransactionPieces > -1) Then
            If (Not drReader.IsDBNull(oOrdinals.FieldfldTransactionPieces)) Then
                Me.m_intfldTransactionPieces = CType(drReader.Item(oOrdinals.FieldfldTransactionPieces), Integer)
            Else
                Me.m_intfldTransactionPieces = Nothing
            End If
        End If
        If (oOrdinals.FieldfldTransactionNetWeight > -1) Then
            Me.m_decfldTransactionNetWeight = CType(drReader.Item(oOrdinals.FieldfldTransactionNetWeight), Decimal)
        End If
        If (oOrdinals.FieldfldTransactionExport > -1) Then
            Me.m_blnfldTransactionExport = CType(drReader.Item(oOrdinals.FieldfldTransactionExport), Boolean)
        End If
        If (oOrdinals.FieldfldOperatorCode > -1) Then
            Me.m_shtfldOperatorCode = CType(drReader.Item(oOrdinals.FieldfldOperatorCode), Short)
        End If
        If (oOrdinals.FieldfldTransactionCarton > -1) Then
            Me.m_blnfldTransactionCarton = CType(drReader.Item(oOrdinals.FieldfldTransactionCarton), Boolean)
        End If
        If (oOrdinals.FieldfldProductEAN > -1) Then
            If (Not drReader.IsDBNull(oOrdinals.FieldfldProductEAN)) Then
                Me.m_lngfldProductEAN = CType(drReader.Item(oOrdinals.FieldfldProductEAN), Long)
            Else
                Me.m_lngfldProductEAN = Nothing
            End If
        End If
        If (oOrdinals.FieldfldTransactionStateID > -1) Then
            If (Not drReader.IsDBNull(oOrdinals.FieldfldTransactionStateID)) Then
                Me.m_lngfldTransactionStateID = CType(drReader.Item(oOrdinals.FieldfldTransactionStateID), Long)
            Else
                Me.m_lngfldTransactionStateID = Nothing
            End If
        End If

        If (oOrdinals.FieldfldTransactionSold > -1) Then
            If (Not drReader.IsDBNull(oOrdinals.FieldfldTransactionSold)) Then
                Me.m_blnfldTransactionSold = CType(drReader.Item(oOrdinals.FieldfldTransactionSold), Boolean)
            Else
                Me.m_blnfldTransactionSold = Nothing
            End If
        End If
        If (oOrdinals.FieldfldTransactionPC > -1) Then
            ' String columns use the If operator, so only the chosen branch is evaluated and
            ' DBNull.Value is never cast.
            Me.m_strfldTransactionPC = If(drReader.IsDBNull(oOrdinals.FieldfldTransactionPC), Nothing, CType(drReader.Item(oOrdinals.FieldfldTransactionPC), String))
        End If
        If (oOrdinals.FieldfldBatchID > -1) Then
            If (Not drReader.IsDBNull(oOrdinals.FieldfldBatchID)) Then
                Me.m_lngfldBatchID = CType(drReader.Item(oOrdinals.FieldfldBatchID), Long)
            Else
                Me.m_lngfldBatchID = Nothing
            End If
        End If
        If (oOrdinals.FieldfldTrasnactionMark > -1) Then
            If (Not drReader.IsDBNull(oOrdinals.FieldfldTrasnactionMark)) Then
                Me.m_blnfldTrasnactionMark = CType(drReader.Item(oOrdinals.FieldfldTrasnactionMark), Boolean)
            Else
                Me.m_blnfldTrasnactionMark = Nothing
            End If
        End If

        If (oOrdinals.FieldfldTrasnactionNote > -1) Then
            Me.m_strfldTrasnactionNote = If(drReader.IsDBNull(oOrdinals.FieldfldTrasnactionNote), Nothing, CType(drReader.Item(oOrdinals.FieldfldTrasnactionNote), String))
        End If
        If (oOrdinals.FieldfldTransactionSupplier > -1) Then
            Me.m_strfldTransactionSupplier = If(drReader.IsDBNull(oOrdinals.FieldfldTransactionSupplier), Nothing, CType(drReader.Item(oOrdinals.FieldfldTransactionSupplier), String))
        End If
        If (oOrdinals.FieldfldTransactionTareWeight > -1) Then
            If (Not drReader.IsDBNull(oOrdinals.FieldfldTransactionTareWeight)) Then
                Me.m_decfldTransactionTareWeight = CType(drReader.Item(oOrdinals.FieldfldTransactionTareWeight), Decimal)
            Else
                Me.m_decfldTransactionTareWeight = Nothing
            End If
        End If
        If (oOrdinals.FieldfldTransactionCustomer > -1) Then
            Me.m_strfldTransactionCustomer = If(drReader.IsDBNull(oOrdinals.FieldfldTransactionCustomer), Nothing, CType(drReader.Item(oOrdinals.FieldfldTransactionCustomer), String))
        End If
        If (oOrdinals.FieldfldTransactionPrice > -1) Then
            If (Not drReader.IsDBNull(oOrdinals.FieldfldTransactionPrice)) Then
                Me.m_decfldTransactionPrice = CType(drReader.Item(oOrdinals.FieldfldTransactionPrice), Decimal)
            Else
                Me.m_decfldTransactionPrice = Nothing
            End If
        End If
        If (oOrdinals.FieldfldExternalSerial > -1) Then
            Me.m_strfldExternalSerial = If(drReader.IsDBNull(oOrdinals.FieldfldExternalSerial), Nothing, CType(drReader.Item(oOrdinals.FieldfldExternalSerial), String))
        End If

        If (oOrdinals.FieldfldIsProcessed > -1) Then
            If (Not drReader.IsDBNull(oOrdinals.FieldfldIsProcessed)) Then
                Me.m_blnfldIsProcessed = CType(drReader.Item(oOrdinals.FieldfldIsProcessed), Boolean)
            Else
                Me.m_blnfldIsProcessed = Nothing
            End If
        End If

        If (oOrdinals.FieldfldTransactionActualWeight > -1) Then
            If (Not drReader.IsDBNull(oOrdinals.FieldfldTransactionActualWeight)) Then
                Me.m_decfldTransactionActualWeight = CType(drReader.Item(oOrdinals.FieldfldTransactionActualWeight), Decimal)
            Else
                Me.m_decfldTransactionActualWeight = Nothing
            End If
        End If

        If (oOrdinals.FieldfldTransactionSubOp > -1) Then
            If (Not drReader.IsDBNull(oOrdinals.FieldfldTransactionSubOp)) Then
                Me.m_blnfldTransactionSubOp = CType(drReader.Item(oOrdinals.FieldfldTransactionSubOp), Boolean)
            Else
                Me.m_blnfldTransactionSubOp = Nothing
            End If
        End If

        If (oOrdinals.FieldNonTraceableNote > -1) Then
            Me.m_strNonTraceableNote = If(drReader.IsDBNull(oOrdinals.FieldNonTraceableNote), Nothing, CType(drReader.Item(oOrdinals.FieldNonTraceableNote), String))
        End If

        If (oOrdinals.FieldStockQty > -1) Then
            If (Not drReader.IsDBNull(oOrdinals.FieldStockQty)) Then
                Me.m_decStockQty = CType(drReader.Item(oOrdinals.FieldStockQty), Decimal)
            Else
                Me.m_decStockQty = Nothing
            End If
        End If

        If (oOrdinals.FieldStockConsumed > -1) Then
            If (Not drReader.IsDBNull(oOrdinals.FieldStockConsumed)) Then
                Me.m_decStockConsumed = CType(drReader.Item(oOrdinals.FieldStockConsumed), Decimal)
            Else
                Me.m_decStockConsumed = Nothing
            End If
        End If


        If (oOrdinals.FieldfldTransactionOrderID > -1) Then
            If (Not drReader.IsDBNull(oOrdinals.FieldfldTransactionOrderID)) Then
                Me.m_intfldTransactionOrderID = CType(drReader.Item(oOrdinals.FieldfldTransactionOrderID), Integer)
            Else
                Me.m_intfldTransactionOrderID = Nothing
            End If
        End If

        If (oOrdinals.FieldfldKillNumber > -1) Then
            If (Not drReader.IsDBNull(oOrdinals.FieldfldKillNumber)) Then
                Me.m_lngfldKillNumber = CType(drReader.Item(oOrdinals.FieldfldKillNumber), Long)
            Else
                Me.m_lngfldKillNumber = Nothing
            End If
        End If

        If (oOrdinals.FieldfldTemperature > -1) Then
            If (Not drReader.IsDBNull(oOrdinals.FieldfldTemperature)) Then
                Me.m_decfldTemperature = CType(drReader.Item(oOrdinals.FieldfldTemperature), Decimal)
            Else
                Me.m_decfldTemperature = Nothing
            End If
        End If
        If (oOrdinals.FieldProcessorID > -1) Then
            If (Not drReader.IsDBNull(oOrdinals.FieldProcessorID)) Then
                Me.m_lngProcessorID = CType(drReader.Item(oOrdinals.FieldProcessorID), Long)
            Else
                Me.m_lngProcessorID = Nothing
            End If
        End If
        If (oOrdinals.FieldExternalBatchId > -1) Then
            Me.m_strExternalBatchId = If(drReader.IsDBNull(oOrdinals.FieldExternalBatchId), Nothing, CType(drReader.Item(oOrdinals.FieldExternalBatchId), String))
        End If
        ' A missing row version column leaves m_lngTransactionRowVersion at its default. When the
        ' column is present it must be non-NULL, because the Byte() cast has no DBNull check.
        If (oOrdinals.FieldTransactionRowVersion > -1) Then
            Me.m_lngTransactionRowVersion = GetRowVersion(CType(drReader.Item(oOrdinals.FieldTransactionRowVersion), Byte()))
        End If
        If (oOrdinals.FieldfldTransactionAllocatedNote > -1) Then
            Me.m_strfldTransactionAllocatedNote = If(drReader.IsDBNull(oOrdinals.FieldfldTransactionAllocatedNote), Nothing, CType(drReader.Item(oOrdinals.FieldfldTransactionAllocatedNote), String))
        End If

        ' The allocated flag gets the same presence and NULL checks as the other nullable columns.
        ' Nothing runs after this, so fields whose ordinals were -1 stay exactly as their
        ' declarations set them.
        If (oOrdinals.FieldfldTransactionAllocated > -1) Then
            If (Not drReader.IsDBNull(oOrdinals.FieldfldTransactionAllocated)) Then
                Me.m_blnfldTransactionAllocated = CType(drReader.Item(oOrdinals.FieldfldTransactionAllocated), Boolean)
            Else
                Me.m_blnfldTransactionAllocated = Nothing
            End If
        End If


    End Sub
#End Region

#Region " Class Methods "
    ''' <summary>
    ''' Lets members of the class and derived classes notify listeners with a property name. The
    ''' name is passed through as given, so a misspelt name still raises the event, but listeners
    ''' bound to the real property will not react.
    ''' </summary>
    Protected Sub RaisePropertyChanged(ByVal strPropertyName As String)
        ' RaiseEvent does nothing when no handler is attached, so no subscriber check is needed
        ' before it.
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(strPropertyName))
    End Sub
#End Region

End Class
