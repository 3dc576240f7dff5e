' Saves, loads and deletes DbPcsKill records in SQL Server, one at a time or as a batch through a
' per-session temp table. Single-record calls build a command through the shared Create* helpers,
' bind parameters, execute it, and then reset the record's new and dirty flags. Batch calls work
' in a fixed order: create #Source, fill it from a DataTable with SqlBulkCopy, run one merge or
' delete command against it, then drop it. Every step must run on the same connection, and on the
' same transaction when one is given, because #Source exists only in that session. The merge reads
' rows back to assign generated keys to the matching records and to count inserts, updates and
' deletes.
Imports System.Data.SqlClient
Imports Newtonsoft.Json

Partial Public Class DbPcsKill
    Implements System.ComponentModel.INotifyPropertyChanged

    '======================================================================================================================
    ' Protected Subroutines for the Bulk Merge
    '======================================================================================================================

    Protected Sub SetRowMerge(ByVal drRow As DataRow)
        ' Writes this record into a row by ordinal, in the same column order that
        ' CreateMergeSourceTempTable declares. The bulk copy maps by column name, so the DataTable
        ' from CreateBulkMergeTable must name its columns to match. Nullable values and Nothing
        ' strings become DBNull so that the temp columns receive NULL. Ordinals 0, 2–5 and 8–10
        ' are written as they are, with no DBNull mapping.
        drRow(0) = m_lngfldKillNumber
        drRow(1) = If(m_strfldKillNLISNo, DBNull.Value)
        drRow(2) = m_dfldKillDate
        drRow(3) = m_decfldKillWeight
        drRow(4) = m_shtfldKillFatScore
        drRow(5) = m_shtfldOperatorCode
        drRow(6) = If(m_blnfldKillNLISExported.HasValue, m_blnfldKillNLISExported.Value, DBNull.Value)
        drRow(7) = If(m_strfldRFID, DBNull.Value)
        drRow(8) = m_strfldGradeCode
        drRow(9) = m_strfldBruiseRight
        drRow(10) = m_strfldBruiseLeft
        drRow(11) = If(m_intfldBodyNo.HasValue, m_intfldBodyNo.Value, DBNull.Value)
        drRow(12) = If(m_shtfldMSAOSS.HasValue, m_shtfldMSAOSS.Value, DBNull.Value)
        drRow(13) = If(m_blnfldMSAFatDist.HasValue, m_blnfldMSAFatDist.Value, DBNull.Value)
        drRow(14) = If(m_shtfldMSAHumpHeight.HasValue, m_shtfldMSAHumpHeight.Value, DBNull.Value)
        drRow(15) = If(m_strfldMSADNABarcode, DBNull.Value)
        drRow(16) = If(m_strfldMSAMeatColour, DBNull.Value)
        drRow(17) = If(m_decfldMSAPHU.HasValue, m_decfldMSAPHU.Value, DBNull.Value)
        drRow(18) = If(m_decfldMSAAUSMB.HasValue, m_decfldMSAAUSMB.Value, DBNull.Value)
        drRow(19) = If(m_intfldMSAMB.HasValue, m_intfldMSAMB.Value, DBNull.Value)
        drRow(20) = If(m_intfldKillTrim.HasValue, m_intfldKillTrim.Value, DBNull.Value)
        drRow(21) = If(m_intfldKillDentition.HasValue, m_intfldKillDentition.Value, DBNull.Value)
        drRow(22) = If(m_strfldKillNote, DBNull.Value)
        drRow(23) = If(m_decfldPriceAdjust.HasValue, m_decfldPriceAdjust.Value, DBNull.Value)
        drRow(24) = If(m_strfldMuscleScore, DBNull.Value)
        drRow(25) = If(m_lngfldLotID.HasValue, m_lngfldLotID.Value, DBNull.Value)
        drRow(26) = If(m_decfldKillRightSideWeight.HasValue, m_decfldKillRightSideWeight.Value, DBNull.Value)
        drRow(27) = If(m_decfldKillLeftSideWeight.HasValue, m_decfldKillLeftSideWeight.Value, DBNull.Value)
        drRow(28) = If(m_strfldMSABoningGroup, DBNull.Value)
        drRow(29) = If(m_strfldEarTag, DBNull.Value)
        drRow(30) = If(m_strfldKillNLISUploadNo, DBNull.Value)
        drRow(31) = If(m_strfldKillLeftCondemedReason, DBNull.Value)
        drRow(32) = If(m_strfldKillLeftCondemed, DBNull.Value)
        drRow(33) = If(m_strfldKillRightCondemedReason, DBNull.Value)
        drRow(34) = If(m_strfldKillRightCondemed, DBNull.Value)
        drRow(35) = If(m_strfldKillTailtag, DBNull.Value)
        drRow(36) = If(m_decfldKillTareWeight.HasValue, m_decfldKillTareWeight.Value, DBNull.Value)
        drRow(37) = If(m_blnfldKillDataModified.HasValue, m_blnfldKillDataModified.Value, DBNull.Value)
        drRow(38) = If(m_shtfldMSAGradeCode.HasValue, m_shtfldMSAGradeCode.Value, DBNull.Value)
        drRow(39) = If(m_shtfldMSARib.HasValue, m_shtfldMSARib.Value, DBNull.Value)
        drRow(40) = If(m_shtfldMSARibFat.HasValue, m_shtfldMSARibFat.Value, DBNull.Value)
        drRow(41) = If(m_shtfldMSAEMA.HasValue, m_shtfldMSAEMA.Value, DBNull.Value)
        drRow(42) = If(m_shtfldMSAFatColour.HasValue, m_shtfldMSAFatColour.Value, DBNull.Value)
        drRow(43) = If(m_decfldMSALoinTemp.HasValue, m_decfldMSALoinTemp.Value, DBNull.Value)
        drRow(44) = If(m_strfldMSAGrader, DBNull.Value)
        drRow(45) = If(m_strfldKillSex, DBNull.Value)
        drRow(46) = If(m_intfldMSAChainNo.HasValue, m_intfldMSAChainNo.Value, DBNull.Value)
        drRow(47) = If(m_intfldMSAHidePullerDamage.HasValue, m_intfldMSAHidePullerDamage.Value, DBNull.Value)
        drRow(48) = If(m_intfldMSAFailMisc.HasValue, m_intfldMSAFailMisc.Value, DBNull.Value)
        drRow(49) = If(m_strfldMSAButtShape, DBNull.Value)
        drRow(50) = If(m_intfldMSAWeightClass.HasValue, m_intfldMSAWeightClass.Value, DBNull.Value)
        drRow(51) = If(m_intfldMSAIndex.HasValue, m_intfldMSAIndex.Value, DBNull.Value)
        drRow(52) = If(m_strfldMSAFatClass, DBNull.Value)
        drRow(53) = If(m_strfldKillDamageNote, DBNull.Value)
        drRow(54) = If(m_lngfldKillDestinationID.HasValue, m_lngfldKillDestinationID.Value, DBNull.Value)
        drRow(55) = If(m_decfldKillLiveWgt.HasValue, m_decfldKillLiveWgt.Value, DBNull.Value)
        drRow(56) = If(m_strKillRFIDRight, DBNull.Value)
        drRow(57) = If(m_strKillRFIDLeft, DBNull.Value)
        drRow(58) = If(m_blnfldKillStampHalal.HasValue, m_blnfldKillStampHalal.Value, DBNull.Value)
        drRow(59) = If(m_blnfldKillStampAA.HasValue, m_blnfldKillStampAA.Value, DBNull.Value)
        drRow(60) = If(m_strfldKillGroupCode, DBNull.Value)
        ' Ordinal 61 holds the dirty flag, not a field value. In the temp table, the only column
        ' after the data columns and the identity column is the NOT NULL bit __MODIFIED__, so this
        ' ordinal's column must carry that name for the flag to reach it.
        drRow(61) = m_blnIsDirty
    End Sub

    ''' <summary>
    ''' Only the key is needed, because the delete temp table has just the fldKillNumber column.
    ''' </summary>
    Protected Sub SetRowDelete(ByVal drRow As DataRow)
        drRow(0) = m_lngfldKillNumber
    End Sub

    '======================================================================================================================
    ' Shared Subroutines for Collections
    '======================================================================================================================

    Public Shared Function GetCount(ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Integer
        ' No filter clauses or parameters are passed, so the count covers the whole table.
        ' LoadFromScalar turns the single scalar into the result.
        Using scCommand As SqlCommand = CreateCount(Nothing, Nothing, scConnection, stTransaction)
            Return LoadFromScalar(scCommand)
        End Using
    End Function

    Public Shared Function LoadAll(ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As List(Of DbPcsKill)
        ' Every criteria argument is Nothing, so this selects all rows and materialises each one
        ' through LoadFromCommandList.
        Using scCommand As SqlCommand = CreateSelect(Nothing, Nothing, Nothing, scConnection, stTransaction)
            Return LoadFromCommandList(scCommand)
        End Using
    End Function


    Public Shared Function LoadByID(ByVal lngfldKillNumber As Long, ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As DbPcsKill
        ' One WHERE clause on the key, bound as a BigInt parameter, so at most one row can match.
        ' LoadFromCommand turns that row into the returned record.
        Using scCommand As SqlCommand = CreateSelect( _
             New String() {
                "[fldKillNumber] = @fldKillNumber"}, _
             New SqlParameter() {CreateParam("@fldKillNumber", SqlDbType.BigInt, lngfldKillNumber)}, _
             Nothing, scConnection, stTransaction)

            Return LoadFromCommand(scCommand)
        End Using
    End Function

    Public Sub Save(ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing)
        ' A new record is inserted, a dirty existing record is updated, and a clean existing
        ' record causes no database call at all.
        If m_blnIsNew Then
            'INSERT s
            Using scInsert As SqlCommand = CreateInsert(scConnection, stTransaction)

                SetParamsInsert(scInsert)

                ' The insert command returns a result set. The first column of its first row is
                ' taken as the generated key and assigned through the fldKillNumber property.
                Using drReader As SqlDataReader = scInsert.ExecuteReader()
                    Try
                        If drReader.Read() Then
                            fldKillNumber = drReader(0)
                        End If
                    Finally
                        ' The reader is closed before the flags change, so the connection is free
                        ' for the next command when the Using blocks unwind.
                        drReader.Close()
                    End Try
                End Using

                ' The flags are cleared even when the reader returned no row. If ExecuteReader
                ' throws, they stay set, so a later Save retries the insert.
                m_blnIsNew = False
                m_blnIsDirty = False
            End Using

        ElseIf m_blnIsDirty Then

            Using scUpdate As SqlCommand = CreateUpdate(scConnection, stTransaction)

                SetParamsUpdate(scUpdate)

                ' The affected row count is discarded. An update that matches no row still clears
                ' the flags.
                scUpdate.ExecuteNonQuery()

                m_blnIsNew = False
                m_blnIsDirty = False
            End Using

        End If
    End Sub

    Public Sub Delete(ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing)
        ' A record that was never inserted has no row to remove, so it is skipped. Neither flag is
        ' changed here.
        If Not m_blnIsNew Then
            Using scDelete As SqlCommand = CreateDelete(scConnection, stTransaction)

                SetParamsDelete(scDelete)
                scDelete.ExecuteNonQuery()

            End Using
        End If
    End Sub

    ' Save
    Public Shared Function Save(ByVal lstRecords As List(Of DbPcsKill), ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Changes
        ' Only new or dirty records are kept, in list order. Clean records are never uploaded, so
        ' the batch stays small. An empty result still runs the full temp-table merge with no
        ' rows.
        Dim llSave As New LinkedList(Of DbPcsKill)
        Dim recItem As DbPcsKill

        For Each recItem In lstRecords
            If (recItem.m_blnIsNew OrElse recItem.m_blnIsDirty) Then
                llSave.AddLast(recItem)
            End If

        Next

        ' Insert and update are enabled and delete is disabled. The indexes the merge returns
        ' refer to positions in this filtered array, but the keys are written onto the same record
        ' objects that lstRecords holds.
        Return BulkMerge(llSave.ToArray(), True, True, False, scConnection, stTransaction)
    End Function

    ' Sync
    Public Shared Function Sync(ByVal lstRecords As List(Of DbPcsKill), ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Changes
        ' Unlike the batch Save, every record is uploaded, clean ones included. The delete flag is
        ' True here, and any deletions the merge reports are counted in the returned Changes.
        Return BulkMerge(lstRecords.ToArray(), True, True, True, scConnection, stTransaction)
    End Function

    ' Delete
    Public Shared Function Delete(ByVal lstRecords As List(Of DbPcsKill), ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Integer
        ' Returns the number of rows the bulk delete command reported as affected. It can be lower
        ' than the list length when some keys no longer exist.
        Return BulkDelete(lstRecords.ToArray(), scConnection, stTransaction)
    End Function

    '======================================================================================================================
    ' Protected Shared Subroutines used for Bulk Updates
    '======================================================================================================================

    Protected Shared Function BulkMerge(ByVal atRecords As DbPcsKill(), ByVal blnInsert As Boolean, ByVal blnUpdate As Boolean, ByVal blnDelete As Boolean, ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As Changes
        ' Create the temporary tables
        Dim exXcp As Exception = Nothing
        ' Assigned only on the success path. It is read only after a captured exception has been
        ' rethrown.
        Dim tcChanges As Changes

        ' Called outside the Try, so if the table cannot be created the error propagates at once
        ' and no drop is attempted. A #Source left in the session by an earlier call that was not
        ' cleaned up makes this CREATE fail.
        CreateMergeSourceTempTable(scConnection, stTransaction)

        Try
            ' Upload records to the temp tables
            UploadMergeRecordsToTemp(atRecords, scConnection, stTransaction)

            ' The three flags choose which merge actions CreateBulkMerge builds. ProcessMerge
            ' executes the command and copies the generated keys back into atRecords.
            Using scMerge As SqlCommand = CreateBulkMerge(blnInsert, blnUpdate, blnDelete, Nothing, scConnection, stTransaction)
                tcChanges = ProcessMerge(atRecords, scMerge, scConnection, stTransaction)
            End Using

        Catch exErr As Exception
            ' The exception is held so the Finally block can decide on cleanup before it is
            ' rethrown.
            exXcp = exErr

        Finally
            ' With no transaction, or after success, the temp table is dropped. When a transaction
            ' failed, no further command is sent on it, and rolling the transaction back also
            ' undoes the CREATE TABLE.
            If (exXcp Is Nothing OrElse stTransaction Is Nothing) Then DropSourceTempTable(scConnection, stTransaction)
        End Try

        If Not exXcp Is Nothing Then Throw exXcp

        ' Flags are reset only after the whole merge succeeded. After any failure every record
        ' keeps its new and dirty state, so the batch can be retried.
        For Each recEach As DbPcsKill In atRecords
            recEach.m_blnIsNew = False
            recEach.m_blnIsDirty = False
        Next

        Return tcChanges
    End Function

    Protected Shared Function BulkDelete(ByVal atRecords As DbPcsKill(), ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As Integer
        ' Create the temporary tables
        Dim exXcp As Exception = Nothing
        Dim tblRecords As DataTable
        Dim rowRecord As DataRow
        Dim recEach As DbPcsKill
        Dim intRecordsDeleted As Integer

        ' Creates the single-column #Source. It shares its name with the merge table, so the same
        ' DropSourceTempTable call cleans up either one.
        CreateDeleteSourceTempTable(scConnection, stTransaction)

        Try
            ' Create a datatable
            tblRecords = CreateBulkDeleteTable()

            Try
                ' Upload records to the temp tables
                For Each recEach In atRecords
                    ' One row per record, holding only its key. Duplicate keys are uploaded as
                    ' they are.
                    rowRecord = tblRecords.NewRow()
                    recEach.SetRowDelete(rowRecord)
                    tblRecords.Rows.Add(rowRecord)
                Next

                ' Bulk Copy
                Using scBulkCopy As SqlBulkCopy = New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)
                    scBulkCopy.DestinationTableName = "#Source"

                    For Each colEach As DataColumn In tblRecords.Columns
                        ' Columns are mapped by name rather than by position, so the DataTable's
                        ' column names must match the temp table exactly.
                        scBulkCopy.ColumnMappings.Add(New SqlBulkCopyColumnMapping(colEach.ColumnName, colEach.ColumnName))
                    Next

                    scBulkCopy.WriteToServer(tblRecords)
                End Using

            Finally
                ' The table is disposed whether or not the bulk copy succeeded. Its data is
                ' already on the server by the time the delete command runs.
                If Not (tblRecords) Is Nothing Then
                    DirectCast(tblRecords, IDisposable).Dispose()
                End If
            End Try

            Using scMerge As SqlCommand = CreateBulkDelete(scConnection, stTransaction)
                ' ExecuteNonQuery reports the rows affected by the delete built in
                ' CreateBulkDelete, and that count becomes this method's result.
                intRecordsDeleted = scMerge.ExecuteNonQuery()
            End Using

        Catch exErr As Exception
            exXcp = exErr

        Finally
            ' Uses the same cleanup rule as BulkMerge: the drop happens on success or when no
            ' transaction is in play.
            If (exXcp Is Nothing OrElse stTransaction Is Nothing) Then DropSourceTempTable(scConnection, stTransaction)
        End Try

        If Not exXcp Is Nothing Then Throw exXcp

        Return intRecordsDeleted
    End Function

    ''' <summary>
    ''' Reads one output row per merge action. Column 0 is the key, column 1 is the action name, and
    ''' column 2, when it is not null, is the position of the source record. That position lines up
    ''' with atRecords because __RecordIndex__ is an IDENTITY(0, 1) filled in upload order.
    ''' </summary>
    Protected Shared Function ProcessMerge(ByVal atRecords As DbPcsKill(), ByVal scMerge As SqlCommand, ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As Changes
        Dim intInsCount As Integer
        Dim intUpdCount As Integer
        Dim intDelCount As Integer

        Using drReader As SqlDataReader = scMerge.ExecuteReader()
            Try
                While drReader.Read()
                    ' Example: three records are uploaded and get __RecordIndex__ 0, 1 and 2. If
                    ' the middle one is inserted and receives key 5012, the row (5012, "INSERT",
                    ' 1) sets atRecords(1).fldKillNumber to 5012. A row whose index column is null
                    ' sets no key but is still counted.
                    If Not drReader.IsDBNull(2) Then atRecords(drReader(2)).fldKillNumber = drReader(0)

                    ' The action text is lower-cased, so the match ignores case. Any action name
                    ' other than these three is read but not counted.
                    Select Case CStr(drReader(1)).ToLower()
                        Case "insert"
                            intInsCount += 1
                        Case "update"
                            intUpdCount += 1
                        Case "delete"
                            intDelCount += 1
                    End Select
                End While

            Finally
                drReader.Close()
            End Try
        End Using

        Return New Changes(intInsCount, intUpdCount, intDelCount)
    End Function

    ''' <summary>
    ''' Builds a DataTable holding every record in array order and bulk copies it into #Source. The
    ''' server assigns __RecordIndex__ from that order, which ProcessMerge later relies on to find
    ''' each record again.
    ''' </summary>
    Protected Shared Sub UploadMergeRecordsToTemp(ByVal atRecords As DbPcsKill(), ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction)
        Dim tblRecords As DataTable
        Dim rowRecord As DataRow
        Dim recEach As DbPcsKill

        ' Create a datatable
        tblRecords = CreateBulkMergeTable()

        Try
            ' Upload records to the temp tables
            For Each recEach In atRecords
                rowRecord = tblRecords.NewRow()
                ' SetRowMerge writes no value for __RecordIndex__. That column is the server-side
                ' identity and is filled during the copy.
                recEach.SetRowMerge(rowRecord)
                tblRecords.Rows.Add(rowRecord)
            Next

            ' Bulk Copy
            Using scBulkCopy As SqlBulkCopy = New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)
                scBulkCopy.DestinationTableName = "#Source"

                For Each colEach As DataColumn In tblRecords.Columns
                    scBulkCopy.ColumnMappings.Add(New SqlBulkCopyColumnMapping(colEach.ColumnName, colEach.ColumnName))
                Next

                ' Runs on the caller's connection and transaction, because #Source belongs only to
                ' that session.
                scBulkCopy.WriteToServer(tblRecords)
            End Using

        Finally
            If Not (tblRecords) Is Nothing Then
                DirectCast(tblRecords, IDisposable).Dispose()
            End If
        End Try
    End Sub

    Protected Shared Sub CreateMergeSourceTempTable(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction)
        ' Column types mirror the fields so that bulk-copied values convert without loss.
        ' __RecordIndex__ counts from 0 to give each record's array position, and __MODIFIED__ is
        ' NOT NULL, so every uploaded row must supply the flag.
        Dim strSQL As String = "CREATE TABLE [#Source] (" & _
                                    "[fldKillNumber] BIGINT, " & _
                                    "[fldKillNLISNo] VARCHAR(MAX), " & _
                                    "[fldKillDate] DATETIME, " & _
                                    "[fldKillWeight] MONEY, " & _
                                    "[fldKillFatScore] SMALLINT, " & _
                                    "[fldOperatorCode] SMALLINT, " & _
                                    "[fldKillNLISExported] BIT, " & _
                                    "[fldRFID] VARCHAR(MAX), " & _
                                    "[fldGradeCode] VARCHAR(MAX), " & _
                                    "[fldBruiseRight] VARCHAR(MAX), " & _
                                    "[fldBruiseLeft] VARCHAR(MAX), " & _
                                    "[fldBodyNo] INT, " & _
                                    "[fldMSAOSS] SMALLINT, " & _
                                    "[fldMSAFatDist] BIT, " & _
                                    "[fldMSAHumpHeight] SMALLINT, " & _
                                    "[fldMSADNABarcode] VARCHAR(MAX), " & _
                                    "[fldMSAMeatColour] VARCHAR(MAX), " & _
                                    "[fldMSAPHU] SMALLMONEY, " & _
                                    "[fldMSAAUSMB] SMALLMONEY, " & _
                                    "[fldMSAMB] INT, " & _
                                    "[fldKillTrim] INT, " & _
                                    "[fldKillDentition] INT, " & _
                                    "[fldKillNote] NVARCHAR(MAX), " & _
                                    "[fldPriceAdjust] SMALLMONEY, " & _
                                    "[fldMuscleScore] VARCHAR(MAX), " & _
                                    "[fldLotID] BIGINT, " & _
                                    "[fldKillRightSideWeight] MONEY, " & _
                                    "[fldKillLeftSideWeight] MONEY, " & _
                                    "[fldMSABoningGroup] VARCHAR(MAX), " & _
                                    "[fldEarTag] VARCHAR(MAX), " & _
                                    "[fldKillNLISUploadNo] VARCHAR(MAX), " & _
                                    "[fldKillLeftCondemedReason] VARCHAR(MAX), " & _
                                    "[fldKillLeftCondemed] VARCHAR(MAX), " & _
                                    "[fldKillRightCondemedReason] VARCHAR(MAX), " & _
                                    "[fldKillRightCondemed] VARCHAR(MAX), " & _
                                    "[fldKillTailtag] VARCHAR(MAX), " & _
                                    "[fldKillTareWeight] MONEY, " & _
                                    "[fldKillDataModified] BIT, " & _
                                    "[fldMSAGradeCode] SMALLINT, " & _
                                    "[fldMSARib] SMALLINT, " & _
                                    "[fldMSARibFat] SMALLINT, " & _
                                    "[fldMSAEMA] SMALLINT, " & _
                                    "[fldMSAFatColour] SMALLINT, " & _
                                    "[fldMSALoinTemp] SMALLMONEY, " & _
                                    "[fldMSAGrader] VARCHAR(MAX), " & _
                                    "[fldKillSex] VARCHAR(MAX), " & _
                                    "[fldMSAChainNo] INT, " & _
                                    "[fldMSAHidePullerDamage] INT, " & _
                                    "[fldMSAFailMisc] INT, " & _
                                    "[fldMSAButtShape] VARCHAR(MAX), " & _
                                    "[fldMSAWeightClass] INT, " & _
                                    "[fldMSAIndex] INT, " & _
                                    "[fldMSAFatClass] VARCHAR(MAX), " & _
                                    "[fldKillDamageNote] VARCHAR(MAX), " & _
                                    "[fldKillDestinationID] BIGINT, " & _
                                    "[fldKillLiveWgt] DECIMAL(29,9), " & _
                                    "[KillRFIDRight] NVARCHAR(MAX), " & _
                                    "[KillRFIDLeft] NVARCHAR(MAX), " & _
                                    "[fldKillStampHalal] BIT, " & _
                                    "[fldKillStampAA] BIT, " & _
                                    "[fldKillGroupCode] NVARCHAR(MAX), " & _
                                    "[__RecordIndex__] BIGINT IDENTITY(0, 1), " & _
                                    "[__MODIFIED__] BIT NOT NULL)"
        Using scCommand As SqlCommand = New SqlCommand(strSQL, scConnection, stTransaction)
            ' SQLTIMEOUT applies here, as on the other batch steps, so that creating the table is
            ' bounded by the same limit.
            scCommand.CommandTimeout = SQLTIMEOUT
            scCommand.ExecuteNonQuery()
        End Using
    End Sub

    Protected Shared Sub CreateDeleteSourceTempTable(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction)
        ' Holds only the keys to remove. The bulk delete command matches the target rows against
        ' it.
        Dim strSQL As String = "CREATE TABLE [#Source] (" & _
                                    "[fldKillNumber] BIGINT" & _
                               ")"
        Using scCommand As SqlCommand = New SqlCommand(strSQL, scConnection, stTransaction)
            scCommand.CommandTimeout = SQLTIMEOUT
            scCommand.ExecuteNonQuery()
        End Using
    End Sub

End Class
