' Turns one transaction row from a SqlDataReader into private fields, then writes those fields
' back out as SqlCommand parameter values for insert, update and delete commands. The constructor
' takes an Ordinals object that holds one column index per field, where -1 means the column is not
' in the result set, so one Ordinals instance can serve queries that select different column
' subsets. The SetParams methods assign parameters by index, not by name, so each command's
' parameter order must match the order written here exactly. Property changes are announced
' through INotifyPropertyChanged by way of RaisePropertyChanged.
Imports System.Data.SqlClient

Partial Public Class DbPcsTransaction
    Implements System.ComponentModel.INotifyPropertyChanged

#Region "Properties"
    ''' <summary>
    ''' Raised only through RaisePropertyChanged; if no handlers are attached, raising it does
    ''' nothing.
    ''' </summary>
    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

#End Region

#Region "Methods"
    ''' <summary>
    ''' Reads the reader's current row, so the caller must have advanced the reader with Read before
    ''' calling this. Each field is filled only when its ordinal is greater than -1; otherwise it
    ''' keeps its initial value. For example, if the query selects only the ID and product code,
    ''' oOrdinals holds -1 for every other field, and the resulting object carries initial values
    ''' for all of them.
    ''' </summary>
    Public Sub New(ByVal drReader As SqlDataReader, ByVal oOrdinals As Ordinals)
        ' Except for the piece count, the columns from here through the carton flag are converted
        ' with no IsDBNull check, so they must be non-null in the row. Applying CLng, CStr, CBool,
        ' CDate, CInt, CDec or CShort to DBNull.Value throws InvalidCastException.
        If oOrdinals.FieldfldTransactionID > -1 Then
            m_lngfldTransactionID = CLng(drReader(oOrdinals.FieldfldTransactionID))
        End If
        If oOrdinals.FieldfldProductCode > -1 Then
            m_strfldProductCode = CStr(drReader(oOrdinals.FieldfldProductCode))
        End If
        If oOrdinals.FieldfldGradeCode > -1 Then
            m_strfldGradeCode = CStr(drReader(oOrdinals.FieldfldGradeCode))
        End If
        If oOrdinals.FieldfldTransactionFresh > -1 Then
            m_blnfldTransactionFresh = CBool(drReader(oOrdinals.FieldfldTransactionFresh))
        End If
        If oOrdinals.FieldfldPackageCode > -1 Then
            m_strfldPackageCode = CStr(drReader(oOrdinals.FieldfldPackageCode))
        End If
        If oOrdinals.FieldfldTransactionDateTime > -1 Then
            m_dfldTransactionDateTime = CDate(drReader(oOrdinals.FieldfldTransactionDateTime))
        End If
        If oOrdinals.FieldfldTransactionExpiryOffset > -1 Then
            m_intfldTransactionExpiryOffset = CInt(drReader(oOrdinals.FieldfldTransactionExpiryOffset))
        End If
        If oOrdinals.FieldfldTransactionExpiryDate > -1 Then
            ' The expiry date is read as stored, separately from the expiry offset above; nothing
            ' here derives one from the other.
            m_dfldTransactionExpiryDate = CDate(drReader(oOrdinals.FieldfldTransactionExpiryDate))
        End If
        If oOrdinals.FieldfldTransactionPieces > -1 Then
            ' A NULL column becomes New Nullable(Of Int32), which has no value, so callers can
            ' tell a stored NULL from a stored zero. The same pattern is used for every nullable
            ' numeric and Boolean column below.
            m_intfldTransactionPieces = If(drReader.IsDBNull(oOrdinals.FieldfldTransactionPieces), New System.Nullable(Of Int32), CInt(drReader(oOrdinals.FieldfldTransactionPieces)))
        End If
        If oOrdinals.FieldfldTransactionNetWeight > -1 Then
            m_decfldTransactionNetWeight = CDec(drReader(oOrdinals.FieldfldTransactionNetWeight))
        End If
        If oOrdinals.FieldfldTransactionExport > -1 Then
            m_blnfldTransactionExport = CBool(drReader(oOrdinals.FieldfldTransactionExport))
        End If
        If oOrdinals.FieldfldOperatorCode > -1 Then
            m_shtfldOperatorCode = CShort(drReader(oOrdinals.FieldfldOperatorCode))
        End If
        If oOrdinals.FieldfldTransactionCarton > -1 Then
            m_blnfldTransactionCarton = CBool(drReader(oOrdinals.FieldfldTransactionCarton))
        End If
        If oOrdinals.FieldfldProductEAN > -1 Then
            m_lngfldProductEAN = If(drReader.IsDBNull(oOrdinals.FieldfldProductEAN), New System.Nullable(Of Int64), CLng(drReader(oOrdinals.FieldfldProductEAN)))
        End If
        If oOrdinals.FieldfldTransactionStateID > -1 Then
            m_lngfldTransactionStateID = If(drReader.IsDBNull(oOrdinals.FieldfldTransactionStateID), New System.Nullable(Of Int64), CLng(drReader(oOrdinals.FieldfldTransactionStateID)))
        End If
        If oOrdinals.FieldfldTransactionSold > -1 Then
            m_blnfldTransactionSold = If(drReader.IsDBNull(oOrdinals.FieldfldTransactionSold), New System.Nullable(Of Boolean), CBool(drReader(oOrdinals.FieldfldTransactionSold)))
        End If
        If oOrdinals.FieldfldTransactionPC > -1 Then
            ' The If operator yields Object here, so a NULL column passes Nothing to CStr and the
            ' field ends up Nothing rather than an empty string. SetParamsInsert and
            ' SetParamsUpdate turn that Nothing back into DBNull.Value, and the same round trip
            ' applies to the other string columns below.
            m_strfldTransactionPC = CStr(If(drReader.IsDBNull(oOrdinals.FieldfldTransactionPC), Nothing, drReader(oOrdinals.FieldfldTransactionPC)))
        End If
        If oOrdinals.FieldfldBatchID > -1 Then
            m_lngfldBatchID = If(drReader.IsDBNull(oOrdinals.FieldfldBatchID), New System.Nullable(Of Int64), CLng(drReader(oOrdinals.FieldfldBatchID)))
        End If
        If oOrdinals.FieldfldTrasnactionMark > -1 Then
            m_blnfldTrasnactionMark = If(drReader.IsDBNull(oOrdinals.FieldfldTrasnactionMark), New System.Nullable(Of Boolean), CBool(drReader(oOrdinals.FieldfldTrasnactionMark)))
        End If
        If oOrdinals.FieldfldTrasnactionNote > -1 Then
            m_strfldTrasnactionNote = CStr(If(drReader.IsDBNull(oOrdinals.FieldfldTrasnactionNote), Nothing, drReader(oOrdinals.FieldfldTrasnactionNote)))
        End If
        If oOrdinals.FieldfldTransactionSupplier > -1 Then
            m_strfldTransactionSupplier = CStr(If(drReader.IsDBNull(oOrdinals.FieldfldTransactionSupplier), Nothing, drReader(oOrdinals.FieldfldTransactionSupplier)))
        End If
        If oOrdinals.FieldfldTransactionTareWeight > -1 Then
            m_decfldTransactionTareWeight = If(drReader.IsDBNull(oOrdinals.FieldfldTransactionTareWeight), New System.Nullable(Of [Decimal]), CDec(drReader(oOrdinals.FieldfldTransactionTareWeight)))
        End If
        If oOrdinals.FieldfldTransactionCustomer > -1 Then
            m_strfldTransactionCustomer = CStr(If(drReader.IsDBNull(oOrdinals.FieldfldTransactionCustomer), Nothing, drReader(oOrdinals.FieldfldTransactionCustomer)))
        End If
        If oOrdinals.FieldfldTransactionPrice > -1 Then
            m_decfldTransactionPrice = If(drReader.IsDBNull(oOrdinals.FieldfldTransactionPrice), New System.Nullable(Of [Decimal]), CDec(drReader(oOrdinals.FieldfldTransactionPrice)))
        End If
        If oOrdinals.FieldfldExternalSerial > -1 Then
            m_strfldExternalSerial = CStr(If(drReader.IsDBNull(oOrdinals.FieldfldExternalSerial), Nothing, drReader(oOrdinals.FieldfldExternalSerial)))
        End If
        If oOrdinals.FieldfldIsProcessed > -1 Then
            m_blnfldIsProcessed = If(drReader.IsDBNull(oOrdinals.FieldfldIsProcessed), New System.Nullable(Of Boolean), CBool(drReader(oOrdinals.FieldfldIsProcessed)))
        End If
        If oOrdinals.FieldfldTransactionActualWeight > -1 Then
            m_decfldTransactionActualWeight = If(drReader.IsDBNull(oOrdinals.FieldfldTransactionActualWeight), New System.Nullable(Of [Decimal]), CDec(drReader(oOrdinals.FieldfldTransactionActualWeight)))
        End If
        If oOrdinals.FieldfldTransactionSubOp > -1 Then
            m_blnfldTransactionSubOp = If(drReader.IsDBNull(oOrdinals.FieldfldTransactionSubOp), New System.Nullable(Of Boolean), CBool(drReader(oOrdinals.FieldfldTransactionSubOp)))
        End If
        If oOrdinals.FieldNonTraceableNote > -1 Then
            m_strNonTraceableNote = CStr(If(drReader.IsDBNull(oOrdinals.FieldNonTraceableNote), Nothing, drReader(oOrdinals.FieldNonTraceableNote)))
        End If
        If oOrdinals.FieldStockQty > -1 Then
            m_decStockQty = If(drReader.IsDBNull(oOrdinals.FieldStockQty), New System.Nullable(Of [Decimal]), CDec(drReader(oOrdinals.FieldStockQty)))
        End If
        If oOrdinals.FieldStockConsumed > -1 Then
            m_decStockConsumed = If(drReader.IsDBNull(oOrdinals.FieldStockConsumed), New System.Nullable(Of [Decimal]), CDec(drReader(oOrdinals.FieldStockConsumed)))
        End If
        If oOrdinals.FieldfldTransactionOrderID > -1 Then
            m_intfldTransactionOrderID = If(drReader.IsDBNull(oOrdinals.FieldfldTransactionOrderID), New System.Nullable(Of Int32), CInt(drReader(oOrdinals.FieldfldTransactionOrderID)))
        End If
        If oOrdinals.FieldfldKillNumber > -1 Then
            m_lngfldKillNumber = If(drReader.IsDBNull(oOrdinals.FieldfldKillNumber), New System.Nullable(Of Int64), CLng(drReader(oOrdinals.FieldfldKillNumber)))
        End If
        If oOrdinals.FieldfldTemperature > -1 Then
            m_decfldTemperature = If(drReader.IsDBNull(oOrdinals.FieldfldTemperature), New System.Nullable(Of [Decimal]), CDec(drReader(oOrdinals.FieldfldTemperature)))
        End If
    End Sub

    ''' <summary>
    ''' Protected so that property setters in this class or in derived classes can notify bindings.
    ''' strPropertyName goes into the event args unchanged, so it has to match the property name
    ''' that a listener checks for.
    ''' </summary>
    Protected Sub RaisePropertyChanged(ByVal strPropertyName As String)
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(strPropertyName))
    End Sub

    ''' <summary>
    ''' Fills the 33 parameters of an insert command, indexes 0 through 32, and leaves out the
    ''' transaction ID. Assignment is positional, so scCommand must already hold at least 33
    ''' parameters in exactly this column order; a shorter collection makes the indexer throw, and a
    ''' reordered one silently puts values into the wrong columns.
    ''' </summary>
    Protected Sub SetParamsInsert(ByVal scCommand As SqlCommand)
        ' Non-nullable fields are assigned directly, with no DBNull mapping, just as the
        ' constructor read them.
        scCommand.Parameters(0).Value = m_strfldProductCode
        scCommand.Parameters(1).Value = m_strfldGradeCode
        scCommand.Parameters(2).Value = m_blnfldTransactionFresh
        scCommand.Parameters(3).Value = m_strfldPackageCode
        scCommand.Parameters(4).Value = m_dfldTransactionDateTime
        scCommand.Parameters(5).Value = m_intfldTransactionExpiryOffset
        scCommand.Parameters(6).Value = m_dfldTransactionExpiryDate
        ' An empty Nullable maps to DBNull.Value. CObj boxes the value so that both branches of If
        ' share the Object type. GetValueOrDefault runs only when HasValue is True, so it returns
        ' the stored value: a piece count of 12 sends 12, and an empty one sends DBNull.Value.
        scCommand.Parameters(7).Value = If(m_intfldTransactionPieces.HasValue, CObj(m_intfldTransactionPieces.GetValueOrDefault()), DBNull.Value)
        scCommand.Parameters(8).Value = m_decfldTransactionNetWeight
        scCommand.Parameters(9).Value = m_blnfldTransactionExport
        scCommand.Parameters(10).Value = m_shtfldOperatorCode
        scCommand.Parameters(11).Value = m_blnfldTransactionCarton
        scCommand.Parameters(12).Value = If(m_lngfldProductEAN.HasValue, CObj(m_lngfldProductEAN.GetValueOrDefault()), DBNull.Value)
        scCommand.Parameters(13).Value = If(m_lngfldTransactionStateID.HasValue, CObj(m_lngfldTransactionStateID.GetValueOrDefault()), DBNull.Value)
        scCommand.Parameters(14).Value = If(m_blnfldTransactionSold.HasValue, CObj(m_blnfldTransactionSold.GetValueOrDefault()), DBNull.Value)
        ' Strings are reference types, so they use an Is Nothing test instead of HasValue. CType
        ' to Object again gives both branches of If the same type.
        scCommand.Parameters(15).Value = If(m_strfldTransactionPC Is Nothing, DBNull.Value, CType(m_strfldTransactionPC, Object))
        scCommand.Parameters(16).Value = If(m_lngfldBatchID.HasValue, CObj(m_lngfldBatchID.GetValueOrDefault()), DBNull.Value)
        scCommand.Parameters(17).Value = If(m_blnfldTrasnactionMark.HasValue, CObj(m_blnfldTrasnactionMark.GetValueOrDefault()), DBNull.Value)
        scCommand.Parameters(18).Value = If(m_strfldTrasnactionNote Is Nothing, DBNull.Value, CType(m_strfldTrasnactionNote, Object))
        scCommand.Parameters(19).Value = If(m_strfldTransactionSupplier Is Nothing, DBNull.Value, CType(m_strfldTransactionSupplier, Object))
        scCommand.Parameters(20).Value = If(m_decfldTransactionTareWeight.HasValue, CObj(m_decfldTransactionTareWeight.GetValueOrDefault()), DBNull.Value)
        scCommand.Parameters(21).Value = If(m_strfldTransactionCustomer Is Nothing, DBNull.Value, CType(m_strfldTransactionCustomer, Object))
        scCommand.Parameters(22).Value = If(m_decfldTransactionPrice.HasValue, CObj(m_decfldTransactionPrice.GetValueOrDefault()), DBNull.Value)
        scCommand.Parameters(23).Value = If(m_strfldExternalSerial Is Nothing, DBNull.Value, CType(m_strfldExternalSerial, Object))
        scCommand.Parameters(24).Value = If(m_blnfldIsProcessed.HasValue, CObj(m_blnfldIsProcessed.GetValueOrDefault()), DBNull.Value)
        scCommand.Parameters(25).Value = If(m_decfldTransactionActualWeight.HasValue, CObj(m_decfldTransactionActualWeight.GetValueOrDefault()), DBNull.Value)
        scCommand.Parameters(26).Value = If(m_blnfldTransactionSubOp.HasValue, CObj(m_blnfldTransactionSubOp.GetValueOrDefault()), DBNull.Value)
        scCommand.Parameters(27).Value = If(m_strNonTraceableNote Is Nothing, DBNull.Value, CType(m_strNonTraceableNote, Object))
        scCommand.Parameters(28).Value = If(m_decStockQty.HasValue, CObj(m_decStockQty.GetValueOrDefault()), DBNull.Value)
        scCommand.Parameters(29).Value = If(m_decStockConsumed.HasValue, CObj(m_decStockConsumed.GetValueOrDefault()), DBNull.Value)
        scCommand.Parameters(30).Value = If(m_intfldTransactionOrderID.HasValue, CObj(m_intfldTransactionOrderID.GetValueOrDefault()), DBNull.Value)
        scCommand.Parameters(31).Value = If(m_lngfldKillNumber.HasValue, CObj(m_lngfldKillNumber.GetValueOrDefault()), DBNull.Value)
        ' Temperature is the last parameter. Any column added to the constructor must also be
        ' appended here, and in SetParamsUpdate one index higher, or it is never written back.
        scCommand.Parameters(32).Value = If(m_decfldTemperature.HasValue, CObj(m_decfldTemperature.GetValueOrDefault()), DBNull.Value)
    End Sub

    ''' <summary>
    ''' Uses the same mapping as SetParamsInsert, except that the transaction ID sits at index 0 and
    ''' every other field moves one index higher. The piece count is index 7 on insert and 8 here,
    ''' and temperature moves from 32 to 33, for 34 parameters in all. The update command's
    ''' parameters must follow this shifted order.
    ''' </summary>
    Protected Sub SetParamsUpdate(ByVal scCommand As SqlCommand)
        ' This is the ID the constructor read. If the reader had no ID column, the field keeps its
        ' initial value, and that value is what gets sent.
        scCommand.Parameters(0).Value = m_lngfldTransactionID
        scCommand.Parameters(1).Value = m_strfldProductCode
        scCommand.Parameters(2).Value = m_strfldGradeCode
        scCommand.Parameters(3).Value = m_blnfldTransactionFresh
        scCommand.Parameters(4).Value = m_strfldPackageCode
        scCommand.Parameters(5).Value = m_dfldTransactionDateTime
        scCommand.Parameters(6).Value = m_intfldTransactionExpiryOffset
        scCommand.Parameters(7).Value = m_dfldTransactionExpiryDate
        ' This is the same nullable mapping as on insert, at an index one higher.
        scCommand.Parameters(8).Value = If(m_intfldTransactionPieces.HasValue, CObj(m_intfldTransactionPieces.GetValueOrDefault()), DBNull.Value)
        scCommand.Parameters(9).Value = m_decfldTransactionNetWeight
        scCommand.Parameters(10).Value = m_blnfldTransactionExport
        scCommand.Parameters(11).Value = m_shtfldOperatorCode
        scCommand.Parameters(12).Value = m_blnfldTransactionCarton
        scCommand.Parameters(13).Value = If(m_lngfldProductEAN.HasValue, CObj(m_lngfldProductEAN.GetValueOrDefault()), DBNull.Value)
        scCommand.Parameters(14).Value = If(m_lngfldTransactionStateID.HasValue, CObj(m_lngfldTransactionStateID.GetValueOrDefault()), DBNull.Value)
        scCommand.Parameters(15).Value = If(m_blnfldTransactionSold.HasValue, CObj(m_blnfldTransactionSold.GetValueOrDefault()), DBNull.Value)
        scCommand.Parameters(16).Value = If(m_strfldTransactionPC Is Nothing, DBNull.Value, CType(m_strfldTransactionPC, Object))
        scCommand.Parameters(17).Value = If(m_lngfldBatchID.HasValue, CObj(m_lngfldBatchID.GetValueOrDefault()), DBNull.Value)
        scCommand.Parameters(18).Value = If(m_blnfldTrasnactionMark.HasValue, CObj(m_blnfldTrasnactionMark.GetValueOrDefault()), DBNull.Value)
        scCommand.Parameters(19).Value = If(m_strfldTrasnactionNote Is Nothing, DBNull.Value, CType(m_strfldTrasnactionNote, Object))
        scCommand.Parameters(20).Value = If(m_strfldTransactionSupplier Is Nothing, DBNull.Value, CType(m_strfldTransactionSupplier, Object))
        scCommand.Parameters(21).Value = If(m_decfldTransactionTareWeight.HasValue, CObj(m_decfldTransactionTareWeight.GetValueOrDefault()), DBNull.Value)
        scCommand.Parameters(22).Value = If(m_strfldTransactionCustomer Is Nothing, DBNull.Value, CType(m_strfldTransactionCustomer, Object))
        scCommand.Parameters(23).Value = If(m_decfldTransactionPrice.HasValue, CObj(m_decfldTransactionPrice.GetValueOrDefault()), DBNull.Value)
        scCommand.Parameters(24).Value = If(m_strfldExternalSerial Is Nothing, DBNull.Value, CType(m_strfldExternalSerial, Object))
        scCommand.Parameters(25).Value = If(m_blnfldIsProcessed.HasValue, CObj(m_blnfldIsProcessed.GetValueOrDefault()), DBNull.Value)
        scCommand.Parameters(26).Value = If(m_decfldTransactionActualWeight.HasValue, CObj(m_decfldTransactionActualWeight.GetValueOrDefault()), DBNull.Value)
        scCommand.Parameters(27).Value = If(m_blnfldTransactionSubOp.HasValue, CObj(m_blnfldTransactionSubOp.GetValueOrDefault()), DBNull.Value)
        scCommand.Parameters(28).Value = If(m_strNonTraceableNote Is Nothing, DBNull.Value, CType(m_strNonTraceableNote, Object))
        scCommand.Parameters(29).Value = If(m_decStockQty.HasValue, CObj(m_decStockQty.GetValueOrDefault()), DBNull.Value)
        scCommand.Parameters(30).Value = If(m_decStockConsumed.HasValue, CObj(m_decStockConsumed.GetValueOrDefault()), DBNull.Value)
        scCommand.Parameters(31).Value = If(m_intfldTransactionOrderID.HasValue, CObj(m_intfldTransactionOrderID.GetValueOrDefault()), DBNull.Value)
        scCommand.Parameters(32).Value = If(m_lngfldKillNumber.HasValue, CObj(m_lngfldKillNumber.GetValueOrDefault()), DBNull.Value)
        scCommand.Parameters(33).Value = If(m_decfldTemperature.HasValue, CObj(m_decfldTemperature.GetValueOrDefault()), DBNull.Value)
    End Sub

    ''' <summary>
    ''' Only the transaction ID is needed, at parameter 0, and every other field is ignored. As with
    ''' update, an object built without the ID column sends the field's initial value.
    ''' </summary>
    Protected Sub SetParamsDelete(ByVal scCommand As SqlCommand)
        scCommand.Parameters(0).Value = m_lngfldTransactionID
    End Sub
#End Region

End Class
