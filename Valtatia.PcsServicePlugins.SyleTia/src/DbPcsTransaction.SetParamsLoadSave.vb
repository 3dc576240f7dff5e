' Moves one transaction record's fields between the object, SQL commands and data rows, and runs
' the load, save and delete round trips against SQL Server. The SetParams methods fill parameters
' by position on commands built by CreateInsert, CreateUpdate and CreateDelete, so each index must
' match the parameter order those builders produce. SetRowMerge and SetRowDelete do the same for
' DataRow columns. Save chooses insert or update from the new and dirty flags, then copies the
' generated ID and the returned row version back onto the object. Every database method takes an
' open connection and an optional transaction that is passed on to the command builders, so calls
' can join a caller's transaction.
Imports System.Data.SqlClient

Partial Class DbPcsTransaction
    Implements System.ComponentModel.INotifyPropertyChanged

#Region "Data Members"

    ''' <summary>
    ''' Marks that field values differ from what was last saved. Save skips the update round trip
    ''' while it is False and clears it after a successful insert or update, and SetRowMerge copies
    ''' it into column 38.
    ''' </summary>
    Private m_blnIsDirty As Boolean

#End Region

#Region "Assessor Methods"

    ''' <summary>
    ''' Sets the parameters for instering a new record or reuse an existing one.
    ''' </summary>
    ''' <param name="scCommand">SQLCommand</param>
    Protected Sub SetParamsInsert(ByVal scCommand As SqlCommand)
        ' Parameters are filled by index, not by name, so positions 0 to 36 must follow the insert
        ' command's parameter order. The record ID is absent because the insert returns it and
        ' Save reads it back. Fields without a null check, such as product code, net weight and
        ' operator code, are sent as they are. Nullable value fields become DBNull.Value when
        ' Nothing, since a SqlParameter needs DBNull to send SQL NULL.
        scCommand.Parameters(0).Value = m_strfldProductCode
        scCommand.Parameters(1).Value = m_strfldGradeCode
        scCommand.Parameters(2).Value = m_blnfldTransactionFresh
        scCommand.Parameters(3).Value = m_strfldPackageCode
        scCommand.Parameters(4).Value = m_dfldTransactionDateTime
        scCommand.Parameters(5).Value = m_intfldTransactionExpiryOffset
        scCommand.Parameters(6).Value = m_dfldTransactionExpiryDate
        scCommand.Parameters(7).Value = If(m_intfldTransactionPieces IsNot Nothing, m_intfldTransactionPieces, DBNull.Value)
        scCommand.Parameters(8).Value = m_decfldTransactionNetWeight
        scCommand.Parameters(9).Value = m_blnfldTransactionExport
        scCommand.Parameters(10).Value = m_shtfldOperatorCode
        scCommand.Parameters(11).Value = m_blnfldTransactionCarton
        scCommand.Parameters(12).Value = If(m_lngfldProductEAN IsNot Nothing, m_lngfldProductEAN, DBNull.Value)
        scCommand.Parameters(13).Value = If(m_lngfldTransactionStateID IsNot Nothing, m_lngfldTransactionStateID, DBNull.Value)
        scCommand.Parameters(14).Value = If(m_blnfldTransactionSold IsNot Nothing, m_blnfldTransactionSold, DBNull.Value)
        ' String fields use the two-argument If: a Nothing reference becomes DBNull.Value, while
        ' an empty string is kept and stored as an empty string, not as NULL.
        scCommand.Parameters(15).Value = If(m_strfldTransactionPC, DBNull.Value)
        scCommand.Parameters(16).Value = If(m_lngfldBatchID IsNot Nothing, m_lngfldBatchID, DBNull.Value)
        scCommand.Parameters(17).Value = If(m_blnfldTrasnactionMark IsNot Nothing, m_blnfldTrasnactionMark, DBNull.Value)
        scCommand.Parameters(18).Value = If(m_strfldTrasnactionNote, DBNull.Value)
        scCommand.Parameters(19).Value = If(m_strfldTransactionSupplier, DBNull.Value)
        scCommand.Parameters(20).Value = If(m_decfldTransactionTareWeight IsNot Nothing, m_decfldTransactionTareWeight, DBNull.Value)
        scCommand.Parameters(21).Value = If(m_strfldTransactionCustomer, DBNull.Value)
        scCommand.Parameters(22).Value = If(m_decfldTransactionPrice IsNot Nothing, m_decfldTransactionPrice, DBNull.Value)
        scCommand.Parameters(23).Value = If(m_strfldExternalSerial, DBNull.Value)
        scCommand.Parameters(24).Value = If(m_blnfldIsProcessed IsNot Nothing, m_blnfldIsProcessed, DBNull.Value)
        scCommand.Parameters(25).Value = If(m_decfldTransactionActualWeight IsNot Nothing, m_decfldTransactionActualWeight, DBNull.Value)
        scCommand.Parameters(26).Value = If(m_blnfldTransactionSubOp IsNot Nothing, m_blnfldTransactionSubOp, DBNull.Value)
        scCommand.Parameters(27).Value = If(m_strNonTraceableNote, DBNull.Value)
        scCommand.Parameters(28).Value = If(m_decStockQty IsNot Nothing, m_decStockQty, DBNull.Value)
        scCommand.Parameters(29).Value = If(m_decStockConsumed IsNot Nothing, m_decStockConsumed, DBNull.Value)
        scCommand.Parameters(30).Value = If(m_intfldTransactionOrderID IsNot Nothing, m_intfldTransactionOrderID, DBNull.Value)
        scCommand.Parameters(31).Value = If(m_lngfldKillNumber IsNot Nothing, m_lngfldKillNumber, DBNull.Value)
        scCommand.Parameters(32).Value = If(m_decfldTemperature IsNot Nothing, m_decfldTemperature, DBNull.Value)
        scCommand.Parameters(33).Value = If(m_lngProcessorID IsNot Nothing, m_lngProcessorID, DBNull.Value)
        scCommand.Parameters(34).Value = If(m_strExternalBatchId, DBNull.Value)
        scCommand.Parameters(35).Value = If(m_strfldTransactionAllocatedNote, DBNull.Value)
        scCommand.Parameters(36).Value = If(m_blnfldTransactionAllocated IsNot Nothing, m_blnfldTransactionAllocated, DBNull.Value)
    End Sub

    ''' <summary>
    ''' Sets the parameters for updating an existing record.
    ''' </summary>
    ''' <param name="scCommand">SQLCommand</param>
    Protected Sub SetParamsUpdate(ByVal scCommand As SqlCommand)
        ' Uses the same field order as SetParamsInsert shifted up by one, because index 0 carries
        ' the transaction ID that identifies the row. For example, the product code moves from
        ' index 0 to 1 and the allocated flag from 36 to 37. A field added to one of these methods
        ' must be added at the matching position in the other and in SetRowMerge.
        scCommand.Parameters(0).Value = m_lngfldTransactionID
        scCommand.Parameters(1).Value = m_strfldProductCode
        scCommand.Parameters(2).Value = m_strfldGradeCode
        scCommand.Parameters(3).Value = m_blnfldTransactionFresh
        scCommand.Parameters(4).Value = m_strfldPackageCode
        scCommand.Parameters(5).Value = m_dfldTransactionDateTime
        scCommand.Parameters(6).Value = m_intfldTransactionExpiryOffset
        scCommand.Parameters(7).Value = m_dfldTransactionExpiryDate
        scCommand.Parameters(8).Value = If(m_intfldTransactionPieces IsNot Nothing, m_intfldTransactionPieces, DBNull.Value)
        scCommand.Parameters(9).Value = m_decfldTransactionNetWeight
        scCommand.Parameters(10).Value = m_blnfldTransactionExport
        scCommand.Parameters(11).Value = m_shtfldOperatorCode
        scCommand.Parameters(12).Value = m_blnfldTransactionCarton
        scCommand.Parameters(13).Value = If(m_lngfldProductEAN IsNot Nothing, m_lngfldProductEAN, DBNull.Value)
        scCommand.Parameters(14).Value = If(m_lngfldTransactionStateID IsNot Nothing, m_lngfldTransactionStateID, DBNull.Value)
        scCommand.Parameters(15).Value = If(m_blnfldTransactionSold IsNot Nothing, m_blnfldTransactionSold, DBNull.Value)
        scCommand.Parameters(16).Value = If(m_strfldTransactionPC, DBNull.Value)
        scCommand.Parameters(17).Value = If(m_lngfldBatchID IsNot Nothing, m_lngfldBatchID, DBNull.Value)
        scCommand.Parameters(18).Value = If(m_blnfldTrasnactionMark IsNot Nothing, m_blnfldTrasnactionMark, DBNull.Value)
        scCommand.Parameters(19).Value = If(m_strfldTrasnactionNote, DBNull.Value)
        scCommand.Parameters(20).Value = If(m_strfldTransactionSupplier, DBNull.Value)
        scCommand.Parameters(21).Value = If(m_decfldTransactionTareWeight IsNot Nothing, m_decfldTransactionTareWeight, DBNull.Value)
        scCommand.Parameters(22).Value = If(m_strfldTransactionCustomer, DBNull.Value)
        scCommand.Parameters(23).Value = If(m_decfldTransactionPrice IsNot Nothing, m_decfldTransactionPrice, DBNull.Value)
        scCommand.Parameters(24).Value = If(m_strfldExternalSerial, DBNull.Value)
        scCommand.Parameters(25).Value = If(m_blnfldIsProcessed IsNot Nothing, m_blnfldIsProcessed, DBNull.Value)
        scCommand.Parameters(26).Value = If(m_decfldTransactionActualWeight IsNot Nothing, m_decfldTransactionActualWeight, DBNull.Value)
        scCommand.Parameters(27).Value = If(m_blnfldTransactionSubOp IsNot Nothing, m_blnfldTransactionSubOp, DBNull.Value)
        scCommand.Parameters(28).Value = If(m_strNonTraceableNote, DBNull.Value)
        scCommand.Parameters(29).Value = If(m_decStockQty IsNot Nothing, m_decStockQty, DBNull.Value)
        scCommand.Parameters(30).Value = If(m_decStockConsumed IsNot Nothing, m_decStockConsumed, DBNull.Value)
        scCommand.Parameters(31).Value = If(m_intfldTransactionOrderID IsNot Nothing, m_intfldTransactionOrderID, DBNull.Value)
        scCommand.Parameters(32).Value = If(m_lngfldKillNumber IsNot Nothing, m_lngfldKillNumber, DBNull.Value)
        scCommand.Parameters(33).Value = If(m_decfldTemperature IsNot Nothing, m_decfldTemperature, DBNull.Value)
        scCommand.Parameters(34).Value = If(m_lngProcessorID IsNot Nothing, m_lngProcessorID, DBNull.Value)
        scCommand.Parameters(35).Value = If(m_strExternalBatchId, DBNull.Value)
        scCommand.Parameters(36).Value = If(m_strfldTransactionAllocatedNote, DBNull.Value)
        scCommand.Parameters(37).Value = If(m_blnfldTransactionAllocated IsNot Nothing, m_blnfldTransactionAllocated, DBNull.Value)
    End Sub

    ''' <summary>
    ''' Sets the parameters for deleting an existing record.
    ''' </summary>
    ''' <param name="scCommand">SQLCommand</param>
    Protected Sub SetParamsDelete(ByVal scCommand As SqlCommand)
        ' Only the transaction ID is set, so the delete command is expected to carry a single
        ' parameter at index 0.
        scCommand.Parameters(0).Value = m_lngfldTransactionID
    End Sub

    ''' <summary>
    ''' Sets the row parameters for filling the data set.
    ''' </summary>
    ''' <param name="drRow">DataRow</param>
    Protected Sub SetRowMerge(ByVal drRow As DataRow)
        ' Column order matches SetParamsUpdate index for index, with 0 as the ID and 37 as the
        ' allocated flag, so the row needs at least 39 columns. The If checks store DBNull.Value
        ' for absent values, the form a DataRow uses for an empty cell.
        drRow(0) = m_lngfldTransactionID
        drRow(1) = m_strfldProductCode
        drRow(2) = m_strfldGradeCode
        drRow(3) = m_blnfldTransactionFresh
        drRow(4) = m_strfldPackageCode
        drRow(5) = m_dfldTransactionDateTime
        drRow(6) = m_intfldTransactionExpiryOffset
        drRow(7) = m_dfldTransactionExpiryDate
        drRow(8) = If(m_intfldTransactionPieces IsNot Nothing, m_intfldTransactionPieces, DBNull.Value)
        drRow(9) = m_decfldTransactionNetWeight
        drRow(10) = m_blnfldTransactionExport
        drRow(11) = m_shtfldOperatorCode
        drRow(12) = m_blnfldTransactionCarton
        drRow(13) = If(m_lngfldProductEAN IsNot Nothing, m_lngfldProductEAN, DBNull.Value)
        drRow(14) = If(m_lngfldTransactionStateID IsNot Nothing, m_lngfldTransactionStateID, DBNull.Value)
        drRow(15) = If(m_blnfldTransactionSold IsNot Nothing, m_blnfldTransactionSold, DBNull.Value)
        drRow(16) = If(m_strfldTransactionPC, DBNull.Value)
        drRow(17) = If(m_lngfldBatchID IsNot Nothing, m_lngfldBatchID, DBNull.Value)
        drRow(18) = If(m_blnfldTrasnactionMark IsNot Nothing, m_blnfldTrasnactionMark, DBNull.Value)
        drRow(19) = If(m_strfldTrasnactionNote, DBNull.Value)
        drRow(20) = If(m_strfldTransactionSupplier, DBNull.Value)
        drRow(21) = If(m_decfldTransactionTareWeight IsNot Nothing, m_decfldTransactionTareWeight, DBNull.Value)
        drRow(22) = If(m_strfldTransactionCustomer, DBNull.Value)
        drRow(23) = If(m_decfldTransactionPrice IsNot Nothing, m_decfldTransactionPrice, DBNull.Value)
        drRow(24) = If(m_strfldExternalSerial, DBNull.Value)
        drRow(25) = If(m_blnfldIsProcessed IsNot Nothing, m_blnfldIsProcessed, DBNull.Value)
        drRow(26) = If(m_decfldTransactionActualWeight IsNot Nothing, m_decfldTransactionActualWeight, DBNull.Value)
        drRow(27) = If(m_blnfldTransactionSubOp IsNot Nothing, m_blnfldTransactionSubOp, DBNull.Value)
        drRow(28) = If(m_strNonTraceableNote, DBNull.Value)
        drRow(29) = If(m_decStockQty IsNot Nothing, m_decStockQty, DBNull.Value)
        drRow(30) = If(m_decStockConsumed IsNot Nothing, m_decStockConsumed, DBNull.Value)
        drRow(31) = If(m_intfldTransactionOrderID IsNot Nothing, m_intfldTransactionOrderID, DBNull.Value)
        drRow(32) = If(m_lngfldKillNumber IsNot Nothing, m_lngfldKillNumber, DBNull.Value)
        drRow(33) = If(m_decfldTemperature IsNot Nothing, m_decfldTemperature, DBNull.Value)
        drRow(34) = If(m_lngProcessorID IsNot Nothing, m_lngProcessorID, DBNull.Value)
        drRow(35) = If(m_strExternalBatchId, DBNull.Value)
        drRow(36) = If(m_strfldTransactionAllocatedNote, DBNull.Value)
        drRow(37) = If(m_blnfldTransactionAllocated IsNot Nothing, m_blnfldTransactionAllocated, DBNull.Value)
        ' The extra column 38 holds the dirty flag, so a row built here records whether the object
        ' still had unsaved changes.
        drRow(38) = m_blnIsDirty
    End Sub

    ''' <summary>
    ''' Sets the row parameters for filling the data set.
    ''' </summary>
    ''' <param name="drRow">DataRow</param>
    Protected Sub SetRowDelete(ByVal drRow As DataRow)
        ' Fills only key column 0 with the transaction ID; every other column in the row is left
        ' as it was.
        drRow(0) = m_lngfldTransactionID
    End Sub

    ''' <summary>
    ''' Gets the row version and converts it into a number.
    ''' </summary>
    ''' <param name="abytInput">Byte array</param>
    Protected Shared Function GetRowVersion(ByVal abytInput As Byte()) As ULong
        ' Reverses the byte order and reads the first eight bytes as an unsigned 64-bit number, so
        ' a rowversion that arrives most significant byte first becomes a comparable ULong on a
        ' little-endian machine. For example, bytes 00 00 00 00 00 00 01 02 reverse to 02 01 00 00
        ' 00 00 00 00, which reads as 0x0102 = 258. The caller's array is reversed in place, and
        ' an array shorter than eight bytes makes BitConverter throw ArgumentException.
        Array.Reverse(abytInput)
        Return BitConverter.ToUInt64(abytInput, 0)
    End Function


#End Region


#Region "Static Methods"

    ''' <summary>
    ''' Gets the number of rows in the table.
    ''' </summary>
    ''' <returns>Integer</returns>
    Public Shared Function GetCount( _
                ByVal scConnection As SqlConnection, _
                Optional ByVal stTransaction As SqlTransaction = Nothing) _
                    As Integer

        ' Passes Nothing for both the filter and its parameters, so the count covers the whole
        ' table. The scalar comes back as Object and is narrowed with CInt.
        Using scCommand As SqlCommand = CreateCount(Nothing, Nothing, _
                        scConnection, stTransaction)
            Return CInt(LoadFromScalar(scCommand))
        End Using

    End Function

    ''' <summary>
    ''' Loads every record with no filter, no parameters and no third select argument, producing one
    ''' object per returned row through LoadFromCommandList. The Using block disposes the command
    ''' once the list has been built.
    ''' </summary>
    Public Shared Function LoadAll( _
                ByVal scConnection As SqlConnection, _
                Optional ByVal stTransaction As SqlTransaction = Nothing) _
                    As List(Of DbPcsTransaction)

        Using scCommand As SqlCommand = CreateSelect(Nothing, Nothing, Nothing, _
                        scConnection, stTransaction)
            Return DbPcsTransaction.LoadFromCommandList(scCommand)
        End Using
    End Function

    ''' <summary>
    ''' Gets a record from the database based on its unique ID.
    ''' </summary>
    ''' <param name="lngfldTransactionID">Long</param>
    ''' <returns>DbPcsTransaction</returns>
    Public Shared Function LoadByID( _
                ByVal lngfldTransactionID As Long, _
                ByVal scConnection As SqlConnection, _
                Optional ByVal stTransaction As SqlTransaction = Nothing) _
                    As DbPcsTransaction

        ' Builds a single WHERE clause on the key and sends the ID as a BigInt parameter instead
        ' of writing it into the SQL text. The clause string and the parameter array are paired by
        ' the name @fldTransactionID, so renaming one requires renaming the other.
        Using scCommand As SqlCommand = CreateSelect( _
                                        New String() {"[fldTransactionID] = @fldTransactionID"}, _
                                        New SqlParameter() {CreateParam("@fldTransactionID", SqlDbType.BigInt, lngfldTransactionID)}, _
                                        Nothing, scConnection, stTransaction)
            Return LoadFromCommand(scCommand)
        End Using
    End Function

#End Region

#Region "Save/Delete Methods"

    ''' <summary>
    ''' Saves a new record or updates an existing record.
    ''' </summary>
    Public Sub Save( _
                ByVal scConnection As SqlConnection, _
                Optional ByVal stTransaction As SqlTransaction = Nothing)

        ' New objects are always inserted, and existing ones are updated only when dirty. Calling
        ' Save on an unchanged, already saved object therefore makes no database call.
        If m_blnIsNew = True Then
            Using scCommand As SqlCommand = CreateInsert(scConnection, stTransaction)
                SetParamsInsert(scCommand)

                ' The insert runs as a reader because the statement returns a row containing the
                ' new ID and row version, not just a count of affected rows.
                Using datReader As SqlDataReader = scCommand.ExecuteReader
                    Try
                        If datReader.Read = True Then
                            ' Column 0 holds the generated ID and column 1 the rowversion bytes.
                            ' Both values are assigned through the fldTransactionID and
                            ' TransactionRowVersion properties rather than the fields. If no row
                            ' comes back, neither is set, yet the object is still marked as saved
                            ' below.
                            fldTransactionID = CLng(datReader.Item(0))
                            TransactionRowVersion = GetRowVersion(CType(datReader.Item(1), Byte()))
                        End If

                    Finally
                        datReader.Close()
                    End Try
                End Using

                ' If this point is reached, then no errors occured.
                m_blnIsNew = False
                ' The flags are cleared only after the reader block finishes. An exception from
                ' ExecuteReader or the reads skips this step, leaving the object new so that a
                ' later Save attempts the insert again.
                m_blnIsDirty = False
            End Using
        Else
            ' An object that is neither new nor dirty has not changed since the last load or save,
            ' so this branch ends without sending a command.
            If m_blnIsDirty = True Then
                Using scCommand As SqlCommand = CreateUpdate(scConnection, stTransaction)
                    SetParamsUpdate(scCommand)

                    Using datReader As SqlDataReader = scCommand.ExecuteReader
                        Try
                            If datReader.Read = True Then
                                ' The update returns only the new rowversion, in column 0. The ID
                                ' is already known, so only TransactionRowVersion is refreshed,
                                ' and a missing row leaves the old version in place.
                                TransactionRowVersion = GetRowVersion(CType(datReader.Item(0), Byte()))
                            End If

                        Finally
                            datReader.Close()
                        End Try
                    End Using

                    ' If this point is reached, then no errors occured.
                    m_blnIsNew = False
                    ' As with the insert, the dirty flag is cleared only when the update and its
                    ' read complete without an exception, so a failed update leaves the changes
                    ' marked for the next Save.
                    m_blnIsDirty = False
                End Using
            End If
        End If

    End Sub

    ''' <summary>
    ''' Deletes an existing record.
    ''' </summary>
    Public Sub Delete( _
                ByVal scConnection As SqlConnection, _
                Optional ByVal stTransaction As SqlTransaction = Nothing)

        ' A new object has no database row yet, so Delete issues no command for it.
        If m_blnIsNew = False Then
            ' Existing record.

            Using scCommand As SqlCommand = CreateDelete(scConnection, stTransaction)
                SetParamsDelete(scCommand)
                ' ExecuteNonQuery is used because no values come back. The new and dirty flags are
                ' not changed by a delete.
                scCommand.ExecuteNonQuery()
            End Using

        End If

    End Sub

#End Region

End Class
