' Maps rows of the PalletDetails table, keyed by the pair fldPalletID and fldTransactionID, to
' change-tracking objects, and reads and writes them through SqlClient. Single records are saved
' with parameterised INSERT or UPDATE statements, chosen by the new and dirty flags, and each
' write reads back the row's rowversion. Lists are saved by bulk-copying them into a session temp
' table named #Source and running one MERGE or DELETE joined against it. The merge output is then
' matched back to the list by position. Every command is built by a shared factory method, so the
' column order in the SELECT, the parameter order and the temp-table layout must stay in step with
' the positional readers and setters. Each public operation has an async twin that follows the
' same steps.
Imports System.ComponentModel
Imports System.Data.SqlClient

Public Class DbPcsPalletDetails
Implements INotifyPropertyChanged

    ''' <summary>
    ''' Assigned to the CommandTimeout of every command this class builds; that property is in
    ''' seconds.
    ''' </summary>
    Public Const SQLTIMEOUT As Integer = 30000
    ''' <summary>
    ''' Name of the extra bit column in the merge source table that carries each record's dirty
    ''' flag, so the MERGE updates only rows whose flag is set.
    ''' </summary>
    Protected Const BULK_MERGE_MODIFIED_FLAG_FIELD As String = "__MODIFIED__"

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Bracketed column names in the same order as the SELECT built by CreateSelect; FieldLengths
    ''' and FieldPrecisions are parallel arrays indexed the same way.
    ''' </summary>
    Public Shared ReadOnly EscapedSelectFields() As String = {"[fldPalletID]", _
                                                              "[fldTransactionID]", _
                                                              "[fldPalletCartonSold]", _
                                                              "[PalletDetailDatetime]", _
                                                              "[PalletDetailNote]", _
                                                              "[PalletDetailRowVersion]"}
    
    ''' <summary>
    ''' Nothing means the column has no declared length; only the note column, at index 4, has one.
    ''' </summary>
    Public Shared ReadOnly FieldLengths() As Integer? = {Nothing, _
                                                         Nothing, _
                                                         Nothing, _
                                                         Nothing, _
                                                         500, _
                                                         Nothing}
    
    Public Shared ReadOnly FieldPrecisions() As Integer? = {Nothing, _
                                                            Nothing, _
                                                            Nothing, _
                                                            Nothing, _
                                                            Nothing, _
                                                            Nothing}
    
    ''' <summary>
    ''' Same limit as FieldLengths(4), exposed by name for the note column.
    ''' </summary>
    Public Shared ReadOnly FieldLength_PalletDetailNote As Integer = 500


    Private m_lngfldPalletID As Long
    ''' <summary>
    ''' Key column: its setter raises PropertyChanged but leaves the dirty flag untouched, so on a
    ''' loaded record a change to only this value makes Save do nothing.
    ''' </summary>
    Public Property fldPalletID As Long
        Get
            Return m_lngfldPalletID
        End Get
        Set(ByVal value As Long)
            ' Object.Equals compares boxed values, so assigning an equal value raises no event and
            ' does not mark the record dirty.
            If Not Object.Equals(m_lngfldPalletID, value) Then
                m_lngfldPalletID = value
                RaisePropertyChanged("fldPalletID")
            End If
        End Set
    End Property

    Private m_lngfldTransactionID As Long
    ''' <summary>
    ''' Second half of the composite key; like fldPalletID, its setter does not touch the dirty
    ''' flag.
    ''' </summary>
    Public Property fldTransactionID As Long
        Get
            Return m_lngfldTransactionID
        End Get
        Set(ByVal value As Long)
            If Not Object.Equals(m_lngfldTransactionID, value) Then
                m_lngfldTransactionID = value
                RaisePropertyChanged("fldTransactionID")
            End If
        End Set
    End Property

    Private m_blnfldPalletCartonSold As Boolean?
    ''' <summary>
    ''' Nullable bit column; a change here marks the record dirty, so an existing record is written
    ''' back on the next Save.
    ''' </summary>
    Public Property fldPalletCartonSold As Boolean?
        Get
            Return m_blnfldPalletCartonSold
        End Get
        Set(ByVal value? As Boolean)
            ' Object.Equals treats two empty Nullables as equal, so setting Nothing over Nothing
            ' is not a change.
            If Not Object.Equals(m_blnfldPalletCartonSold, value) Then
                m_blnfldPalletCartonSold = value
                m_blnIsDirty = True
                RaisePropertyChanged("fldPalletCartonSold")
            End If
        End Set
    End Property

    Private m_dPalletDetailDatetime As Date?
    Public Property PalletDetailDatetime As Date?
        Get
            Return m_dPalletDetailDatetime
        End Get
        Set(ByVal value? As Date)
            If Not Object.Equals(m_dPalletDetailDatetime, value) Then
                m_dPalletDetailDatetime = value
                m_blnIsDirty = True
                RaisePropertyChanged("PalletDetailDatetime")
            End If
        End Set
    End Property

    Private m_strPalletDetailNote As String
    ''' <summary>
    ''' Free-text column; FieldLength_PalletDetailNote gives its declared limit of 500.
    ''' </summary>
    Public Property PalletDetailNote As String
        Get
            Return m_strPalletDetailNote
        End Get
        Set(ByVal value As String)
            ' For strings this is an ordinal value comparison, so a change of letter case counts
            ' as a change.
            If Not Object.Equals(m_strPalletDetailNote, value) Then
                m_strPalletDetailNote = value
                m_blnIsDirty = True
                RaisePropertyChanged("PalletDetailNote")
            End If
        End Set
    End Property

    Private m_lngPalletDetailRowVersion As ULong
    ''' <summary>
    ''' Server-generated rowversion as an unsigned 64-bit number; only this class sets it, after an
    ''' insert, an update or a merge reads the new value back.
    ''' </summary>
    Public Property PalletDetailRowVersion As ULong
        Get
            Return m_lngPalletDetailRowVersion
        End Get
        Private Set(ByVal value As ULong)
            If Not Object.Equals(m_lngPalletDetailRowVersion, value) Then
                m_lngPalletDetailRowVersion = value
                ' Setting the version also marks the record dirty; the callers of this setter
                ' clear the flag afterwards, so a freshly saved record does not look changed.
                m_blnIsDirty = True
                RaisePropertyChanged("PalletDetailRowVersion")
            End If
        End Set
    End Property


    ''' <summary>
    ''' True only for objects made with the parameterless constructor, until their first Save or
    ''' bulk merge; it picks INSERT over UPDATE and blocks Delete.
    ''' </summary>
    Private m_blnIsNew As Boolean
    ''' <summary>
    ''' Set by the non-key setters and by SetRowMerge's caller; cleared after a successful write.
    ''' </summary>
    Private m_blnIsDirty As Boolean

    ''' <summary>
    ''' A new record is not dirty, so a plain Save still runs the INSERT because the new flag is
    ''' checked first.
    ''' </summary>
    Public Sub New()
        m_blnIsNew = True
    End Sub
    ''' <summary>
    ''' Reads by fixed position, so the reader must return columns in the exact order of
    ''' CreateSelect; the two key columns are assumed to be non-null.
    ''' </summary>
    Protected Sub New(ByVal drReader As SqlDataReader)
        m_lngfldPalletID = drReader(0)
        m_lngfldTransactionID = drReader(1)
        m_blnfldPalletCartonSold = If(drReader.IsDBNull(2), Nothing, CType(drReader(2), Boolean?))
        m_dPalletDetailDatetime = If(drReader.IsDBNull(3), Nothing, CType(drReader(3), Date?))
        m_strPalletDetailNote = If(drReader.IsDBNull(4), Nothing, CType(drReader(4), String))

        ' The raw column value is handed to GetRowVersion, which reverses the byte array it
        ' receives.
        m_lngPalletDetailRowVersion = GetRowVersion(drReader(5))
    End Sub
    ''' <summary>
    ''' Reads by looked-up position, for result sets whose column order or set of columns differs
    ''' from CreateSelect; a column the reader lacks leaves its field at the type's default.
    ''' </summary>
    Public Sub New(ByVal drReader As SqlDataReader, _
                   ByVal oOrdinals As Ordinals)

        ' An ordinal of -1 means Ordinals did not find the column, so the field is skipped rather
        ' than read.
        If oOrdinals.FieldfldPalletID > -1 Then
            m_lngfldPalletID = drReader(oOrdinals.FieldfldPalletID)
        End If
        If oOrdinals.FieldfldTransactionID > -1 Then
            m_lngfldTransactionID = drReader(oOrdinals.FieldfldTransactionID)
        End If
        If oOrdinals.FieldfldPalletCartonSold > -1 Then
            m_blnfldPalletCartonSold = If(drReader.IsDBNull(oOrdinals.FieldfldPalletCartonSold), Nothing, CType(drReader(oOrdinals.FieldfldPalletCartonSold), Boolean?))
        End If
        If oOrdinals.FieldPalletDetailDatetime > -1 Then
            m_dPalletDetailDatetime = If(drReader.IsDBNull(oOrdinals.FieldPalletDetailDatetime), Nothing, CType(drReader(oOrdinals.FieldPalletDetailDatetime), Date?))
        End If
        If oOrdinals.FieldPalletDetailNote > -1 Then
            m_strPalletDetailNote = If(drReader.IsDBNull(oOrdinals.FieldPalletDetailNote), Nothing, CType(drReader(oOrdinals.FieldPalletDetailNote), String))
        End If
        If oOrdinals.FieldPalletDetailRowVersion > -1 Then
            m_lngPalletDetailRowVersion = GetRowVersion(drReader(oOrdinals.FieldPalletDetailRowVersion))
        End If
    End Sub

    ''' <summary>
    ''' Shared by all property setters so that each change raises the event with the property's own
    ''' name.
    ''' </summary>
    Protected Sub RaisePropertyChanged(ByVal strPropertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(strPropertyName))
    End Sub

    ''' <summary>
    ''' Parameters are set by index, so the order here must match the Add order in CreateInsert:
    ''' pallet, transaction, carton sold, datetime, note. An empty Nullable or a null string becomes
    ''' DBNull.
    ''' </summary>
    Protected Sub SetParamsInsert(ByVal scCommand As SqlCommand)
        scCommand.Parameters(0).Value = m_lngfldPalletID
        scCommand.Parameters(1).Value = m_lngfldTransactionID
        scCommand.Parameters(2).Value = If(m_blnfldPalletCartonSold, DBNull.Value)
        scCommand.Parameters(3).Value = If(m_dPalletDetailDatetime, DBNull.Value)
        scCommand.Parameters(4).Value = If(m_strPalletDetailNote, DBNull.Value)
    End Sub
    ''' <summary>
    ''' Same order as the parameters added in CreateUpdate; the two keys fill the WHERE clause and
    ''' the rest fill the SET list.
    ''' </summary>
    Protected Sub SetParamsUpdate(ByVal scCommand As SqlCommand)
        scCommand.Parameters(0).Value = m_lngfldPalletID
        scCommand.Parameters(1).Value = m_lngfldTransactionID
        scCommand.Parameters(2).Value = If(m_blnfldPalletCartonSold, DBNull.Value)
        scCommand.Parameters(3).Value = If(m_dPalletDetailDatetime, DBNull.Value)
        scCommand.Parameters(4).Value = If(m_strPalletDetailNote, DBNull.Value)
    End Sub
    ''' <summary>
    ''' Only the two key values are needed, in the order CreateDelete adds them.
    ''' </summary>
    Protected Sub SetParamsDelete(ByVal scCommand As SqlCommand)
        scCommand.Parameters(0).Value = m_lngfldPalletID
        scCommand.Parameters(1).Value = m_lngfldTransactionID
    End Sub
    ''' <summary>
    ''' Fills a row of CreateBulkMergeTable by column index; column 5 is the modified flag, so an
    ''' unchanged record can still be matched without being rewritten.
    ''' </summary>
    Protected Sub SetRowMerge(ByVal drRow As DataRow)
        drRow(0) = m_lngfldPalletID
        drRow(1) = m_lngfldTransactionID
        drRow(2) = If(m_blnfldPalletCartonSold, DBNull.Value)
        drRow(3) = If(m_dPalletDetailDatetime, DBNull.Value)
        drRow(4) = If(m_strPalletDetailNote, DBNull.Value)
        ' The dirty flag, not the new flag, goes into __MODIFIED__; a new record whose key already
        ' exists in the table is updated only if one of its non-key values was also set.
        drRow(5) = m_blnIsDirty
    End Sub
    ''' <summary>
    ''' Fills a row of CreateBulkDeleteTable, which holds only the two key columns.
    ''' </summary>
    Protected Sub SetRowDelete(ByVal drRow As DataRow)
        drRow(0) = m_lngfldPalletID
        drRow(1) = m_lngfldTransactionID
    End Sub


    ''' <summary>
    ''' SQL Server returns a rowversion as 8 big-endian bytes, while BitConverter reads the host's
    ''' byte order; reversing first gives the right number on little-endian hosts. Example: bytes 00
    ''' 00 00 00 00 00 00 01 become 01 00 00 00 00 00 00 00, which reads as 1.
    ''' </summary>
    Protected Shared Function GetRowVersion(ByVal abytInput() As Byte) As ULong
        ' Reverses the caller's array in place, so the same byte array must not be converted
        ' twice.
        Array.Reverse(abytInput)
        Return BitConverter.ToUInt64(abytInput, 0)
    End Function


    ''' <summary>
    ''' Counts every row of PalletDetails; the Object returned by ExecuteScalar is converted to
    ''' Integer on return.
    ''' </summary>
    Public Shared Function GetCount(ByVal scConnection As SqlClient.SqlConnection, _
                                    Optional ByVal stTransaction As SqlClient.SqlTransaction = Nothing) As Integer

        Using scCommand As SqlClient.SqlCommand = CreateCount(Nothing, Nothing, scConnection, stTransaction)
            Return LoadFromScalar(scCommand)
        End Using
    End Function

    ''' <summary>
    ''' Reads all rows with no filter and no sort, so the order of the list is whatever the server
    ''' returns.
    ''' </summary>
    Public Shared Function LoadAll(ByVal scConnection As SqlConnection, _
                                   Optional ByVal stTransaction As SqlTransaction = Nothing) As List(Of DbPcsPalletDetails)
        Using scCommand As SqlCommand = CreateSelect(Nothing, Nothing, Nothing, scConnection, stTransaction)
            Return LoadFromCommandList(scCommand)
        End Using
    End Function

    ''' <summary>
    ''' The two WHERE fragments are joined with AND by CreateSelect and bound to typed BigInt
    ''' parameters; the result is Nothing when no row has this key pair.
    ''' </summary>
    Public Shared Function LoadByID(ByVal lngfldPalletID As Long, ByVal lngfldTransactionID As Long, _
                                    ByVal scConnection As SqlConnection, _
                                    Optional ByVal stTransaction As SqlTransaction = Nothing) As DbPcsPalletDetails
        Using scCommand As SqlCommand = CreateSelect({"[fldPalletID] = @fldPalletID", _
                                                      "[fldTransactionID] = @fldTransactionID"}, _
                                                     {CreateParam("@fldPalletID", SqlDbType.BigInt, lngfldPalletID), _
                                                      CreateParam("@fldTransactionID", SqlDbType.BigInt, lngfldTransactionID)}, _
                                                     Nothing, _
                                                     scConnection, stTransaction)
            Return LoadFromCommand(scCommand)
        End Using
    End Function

    ''' <summary>
    ''' Chooses one statement from the flags: INSERT for a new record, UPDATE for a dirty loaded
    ''' one, and nothing otherwise.
    ''' </summary>
    Public Sub Save(ByVal scConnection As SqlClient.SqlConnection, _
                    Optional ByVal stTransaction As SqlClient.SqlTransaction = Nothing)

        ' The new flag is checked first, so a new record is always inserted whether or not it is
        ' dirty.
        If m_blnIsNew Then
            Using scCommand As SqlCommand = CreateInsert(scConnection, stTransaction)
                SetParamsInsert(scCommand)
                Using drReader = scCommand.ExecuteReader()
                    Try
                        If drReader.Read() Then
                            ' The INSERT batch ends by selecting the output table, so the first
                            ' row holds the new rowversion.
                            PalletDetailRowVersion = GetRowVersion(drReader(0))
                        End If
                    Finally
                        drReader.Close()
                    End Try
                End Using
                ' The flags are cleared only after the reader closes; if ExecuteReader throws, the
                ' record keeps its flags and can be saved again.
                m_blnIsNew = False
                m_blnIsDirty = False
            End Using
        ElseIf m_blnIsDirty Then
            ' Writes only the three non-key columns; the key pair picks the row to update.
            Using scCommand As SqlCommand = CreateUpdate(scConnection, stTransaction)
                SetParamsUpdate(scCommand)
                Using drReader As SqlDataReader = scCommand.ExecuteReader()
                    Try
                        If drReader.Read() Then
                            ' When no row matches the key pair, the output table is empty, Read
                            ' returns False and the stored version stays as it was.
                            PalletDetailRowVersion = GetRowVersion(drReader(0))
                        End If
                    Finally
                        drReader.Close()
                    End Try
                End Using
                ' The flags are cleared even when the UPDATE matched no row.
                m_blnIsNew = False
                m_blnIsDirty = False
            End Using
        End If
    End Sub
    ''' <summary>
    ''' A never-saved record is skipped; after the DELETE runs, the flags are left as they were, so
    ''' a later Save on this object would issue an UPDATE.
    ''' </summary>
    Public Sub Delete(ByVal scConnection As SqlClient.SqlConnection, _
                      Optional ByVal stTransaction As SqlClient.SqlTransaction = Nothing)
        If Not m_blnIsNew Then
            Using scCommand As SqlCommand = CreateDelete(scConnection, stTransaction)
                SetParamsDelete(scCommand)
                scCommand.ExecuteNonQuery()
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Keeps only new or dirty records, then merges them with insert and update on and delete off,
    ''' so rows missing from the list stay in the table.
    ''' </summary>
    Public Shared Function Save(ByVal lstRecords As List(Of DbPcsPalletDetails), _
                                ByVal scConnection As SqlConnection, _
                                Optional ByVal stTransaction As SqlTransaction = Nothing) As Changes
        ' A LinkedList keeps the input order; the array built from it fixes the positions that
        ' __RecordIndex__ later points back to.
        Dim lstChanging As New LinkedList(Of DbPcsPalletDetails)
        For Each oRecord As DbPcsPalletDetails In lstRecords
            With oRecord
                If .m_blnIsNew OrElse _
                   .m_blnIsDirty Then
                    lstChanging.AddLast(oRecord)
                End If
            End With
        Next
        ' All records passed in, including any that were matched but not rewritten, have their
        ' flags cleared by BulkMerge.
        Return BulkMerge(lstChanging.ToArray(), True, True, False, scConnection, stTransaction)
    End Function
    ''' <summary>
    ''' Merges the whole list with delete on and no partition fields, so any PalletDetails row whose
    ''' key pair is not in the list is deleted; an empty list therefore deletes every row.
    ''' </summary>
    Public Shared Function Sync(ByVal lstRecords As List(Of DbPcsPalletDetails), _
                                ByVal scConnection As SqlConnection, _
                                Optional ByVal stTransaction As SqlTransaction = Nothing) As Changes
        Return BulkMerge(lstRecords.ToArray(), True, True, True, scConnection, stTransaction)
    End Function
    ''' <summary>
    ''' Deletes by key pair through a temp table and returns the number of rows the server removed.
    ''' </summary>
    Public Shared Function Delete(ByVal lstRecords As List(Of DbPcsPalletDetails), _
                                  ByVal scConnection As SqlConnection, _
                                  Optional ByVal stTransaction As SqlTransaction = Nothing) As Integer
        Return BulkDelete(lstRecords.ToArray(), scConnection, stTransaction)
    End Function
    ''' <summary>
    ''' Runs the steps in order: create #Source, bulk-copy the records, run the MERGE, read its
    ''' output. The temp table must exist before the upload, and the upload must finish before the
    ''' MERGE reads it.
    ''' </summary>
    Protected Shared Function BulkMerge(ByVal atRecords() As DbPcsPalletDetails, _
                                        ByVal blnInsert As Boolean, _
                                        ByVal blnUpdate As Boolean, _
                                        ByVal blnDelete As Boolean, _
                                        ByVal scConnection As SqlConnection, _
                                        ByVal stTransaction As SqlTransaction) As Changes
        Dim tChanges As Changes
        Dim oExceptionThrow As Exception = Nothing
        ' Created outside the Try, so if the CREATE fails there is no table to drop and the
        ' exception propagates directly.
        CreateMergeSourceTempTable(scConnection, stTransaction)
        Try
            UploadMergeRecordsToTemp(atRecords, scConnection, stTransaction)
            ' Partition fields are passed as Nothing, so the MERGE compares only the key pair.
            Using scMerge As SqlCommand = CreateBulkMerge(blnInsert, blnUpdate, blnDelete, Nothing, scConnection, stTransaction)
                tChanges = ProcessMerge(atRecords, scMerge, scConnection, stTransaction)
            End Using
        Catch oException As Exception
            oExceptionThrow = oException
        Finally
            ' With no transaction the table is always dropped. With a transaction and a failure it
            ' is left in place, and the caller's rollback or the end of the session removes it,
            ' because a drop issued in a failed transaction could itself fail and hide the first
            ' error.
            If oExceptionThrow Is Nothing OrElse _
               stTransaction Is Nothing Then
                DropSourceTempTable(scConnection, stTransaction)
            End If
        End Try
        ' The caught exception is thrown again only after the cleanup above has run.
        If oExceptionThrow IsNot Nothing Then
            Throw oExceptionThrow
        End If
        ' Reached only on success; the flags are cleared after ProcessMerge set the row versions,
        ' which also cancels the dirty flag those setters raised.
        For Each oRecord As DbPcsPalletDetails In atRecords
            With oRecord
                .m_blnIsNew = False
                .m_blnIsDirty = False
            End With
        Next
        Return tChanges
    End Function
    ''' <summary>
    ''' Same temp-table lifecycle as BulkMerge, but #Source holds only the two key columns.
    ''' </summary>
    Protected Shared Function BulkDelete(ByVal atRecords() As DbPcsPalletDetails, _
                                         ByVal scConnection As SqlConnection, _
                                         ByVal stTransaction As SqlTransaction) As Integer
        Dim oExceptionThrow As Exception = Nothing
        CreateDeleteSourceTempTable(scConnection, stTransaction)
        Try
            Dim drRow As DataRow
            ' Records become DataTable rows in array order before the whole table is sent in one
            ' bulk copy.
            Using dt As DataTable = CreateBulkDeleteTable()
                For Each oRecord As DbPcsPalletDetails In atRecords
                    drRow = dt.NewRow()
                    oRecord.SetRowDelete(drRow)
                    dt.Rows.Add(drRow)
                Next

                ' Passing the caller's transaction puts the bulk copy in the same transaction as
                ' the CREATE TABLE, so it can see #Source.
                Using oUploader As New SqlBulkCopy(scConnection, _
                                                   SqlBulkCopyOptions.Default, _
                                                   stTransaction)
                    oUploader.DestinationTableName = "#Source"
                    For Each oColumn As DataColumn In dt.Columns
                        ' Columns are mapped by name, so the DataTable column names must match the
                        ' temp-table columns exactly.
                        oUploader.ColumnMappings.Add(New SqlBulkCopyColumnMapping(oColumn.ColumnName, oColumn.ColumnName))
                    Next
                    oUploader.WriteToServer(dt)
                End Using
            End Using
            
            ' The Return sits inside Try, so the Finally block still drops #Source before the
            ' count goes back to the caller.
            Using scDelete As SqlCommand = CreateBulkDelete(scConnection, stTransaction)
                Return scDelete.ExecuteNonQuery()
            End Using
        Catch oException As Exception
            oExceptionThrow = oException
        Finally
            ' Same cleanup rule as in BulkMerge: always drop without a transaction; with a
            ' transaction, drop only when nothing failed.
            If oExceptionThrow Is Nothing OrElse _
               stTransaction Is Nothing Then
                DropSourceTempTable(scConnection, stTransaction)
            End If
        End Try
        If oExceptionThrow IsNot Nothing Then
            Throw oExceptionThrow
        End If
    End Function


    ''' <summary>
    ''' Reads one output row per action the MERGE took: the rowversion is in column 0, the action
    ''' name in column 1 and the source index in column 2. It counts the actions and copies the new
    ''' versions back onto the records.
    ''' </summary>
    Protected Shared Function ProcessMerge(ByVal atRecords() As DbPcsPalletDetails, _
                                           ByVal scMerge As SqlCommand, _
                                           ByVal scConnection As SqlConnection, _
                                           ByVal stTransaction As SqlTransaction) As Changes
        Dim intInsertds As Integer
        Dim intUpdateds As Integer
        Dim intDeleteds As Integer

        Using drReader As SqlDataReader = scMerge.ExecuteReader()
            Try
                While drReader.Read()
                    ' A deleted target row has no source row, so its index is NULL and no record
                    ' is updated. Example: with three records where only the second changed, one
                    ' row comes back with index 1 and action UPDATE, and atRecords(1) gets the new
                    ' version.
                    If Not drReader.IsDBNull(2) Then
                        atRecords(drReader(2)).PalletDetailRowVersion = GetRowVersion(drReader(0))
                    End If
                    ' $action yields upper-case names; lowering them makes the Case labels match.
                    Select Case CStr(drReader(1)).ToLower
                        Case "insert"
                            intInsertds += 1
                        Case "update"
                            intUpdateds += 1
                        Case "delete"
                            intDeleteds += 1
                    End Select
                End While
            Finally
                drReader.Close()
            End Try
        End Using
        Return New Changes(intInsertds, intUpdateds, intDeleteds)
    End Function
    ''' <summary>
    ''' Rows are added in array order; #Source's identity column numbers them 0, 1, 2 and so on as
    ''' they arrive, and ProcessMerge relies on that number equalling the array position.
    ''' </summary>
    Protected Shared Sub UploadMergeRecordsToTemp(ByVal atRecords() As DbPcsPalletDetails, _
                                                  ByVal scConnection As SqlConnection, _
                                                  ByVal stTransaction As SqlTransaction)
        Dim drRow As DataRow
        Using dt As DataTable = CreateBulkMergeTable()
            For Each oRecord As DbPcsPalletDetails In atRecords
                drRow = dt.NewRow()
                oRecord.SetRowMerge(drRow)
                dt.Rows.Add(drRow)
            Next
            Using oUploader As New SqlBulkCopy(scConnection, _
                                               SqlBulkCopyOptions.Default, _
                                               stTransaction)
                ' A name starting with # refers to a temp table of this session, so the same
                ' connection must be used for the CREATE, this upload and the MERGE.
                oUploader.DestinationTableName = "#Source"
                For Each oColumn As DataColumn In dt.Columns
                    ' The DataTable has no __RecordIndex__ column, so the server fills it from the
                    ' identity.
                    oUploader.ColumnMappings.Add(New SqlBulkCopyColumnMapping(oColumn.ColumnName, oColumn.ColumnName))
                Next
                oUploader.WriteToServer(dt)
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Builds the merge source with the table's data columns plus an identity index starting at 0
    ''' and a NOT NULL modified flag.
    ''' </summary>
    Protected Shared Sub CreateMergeSourceTempTable(ByVal scConnection As SqlConnection, _
                                                    ByVal stTransaction As SqlTransaction)
        ' Creating #Source twice in one session fails, so every create must be paired with
        ' DropSourceTempTable before the next bulk call on that connection.
        Dim strSql As String = "CREATE TABLE [#Source] ([fldPalletID] BIGINT, [fldTransactionID] BIGINT, [fldPalletCartonSold] BIT, [PalletDetailDatetime] DATETIME, [PalletDetailNote] NVARCHAR(MAX), [__RecordIndex__] BIGINT IDENTITY(0, 1), [__MODIFIED__] BIT NOT NULL)"
        Using scCommand As New SqlCommand(strSql, scConnection, stTransaction)
            scCommand.CommandTimeout = SQLTIMEOUT
            scCommand.ExecuteNonQuery()
        End Using
    End Sub
    ''' <summary>
    ''' Key-only source table for BulkDelete; it shares the #Source name, so a merge and a delete
    ''' cannot overlap on one connection.
    ''' </summary>
    Protected Shared Sub CreateDeleteSourceTempTable(ByVal scConnection As SqlConnection, _
                                                     ByVal stTransaction As SqlTransaction)
        Dim strSql As String = "CREATE TABLE [#Source] ([fldPalletID] BIGINT, [fldTransactionID] BIGINT)"
        Using scCommand As New SqlCommand(strSql, scConnection, stTransaction)
            scCommand.CommandTimeout = SQLTIMEOUT
            scCommand.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Used by both bulk paths and their async versions to remove #Source after a run.
    ''' </summary>
    Protected Shared Sub DropSourceTempTable(ByVal scConnection As SqlConnection, _
                                             ByVal stTransaction As SqlTransaction)
        Dim strSql As String = "DROP TABLE [#Source]"
        Using scCommand As New SqlCommand(strSql, scConnection, stTransaction)
            scCommand.CommandTimeout = SQLTIMEOUT
            scCommand.ExecuteNonQuery()
        End Using
    End Sub


    ''' <summary>
    ''' Column names match the #Source columns for name-based mapping; the column order matches the
    ''' indices used by SetRowMerge.
    ''' </summary>
    Protected Shared Function CreateBulkMergeTable() As DataTable
        Dim dt As New DataTable("PalletDetails")
        dt.Columns.Add("fldPalletID", GetType(Long))
        dt.Columns.Add("fldTransactionID", GetType(Long))
        dt.Columns.Add("fldPalletCartonSold", GetType(Boolean))
        dt.Columns.Add("PalletDetailDatetime", GetType(Date))
        dt.Columns.Add("PalletDetailNote", GetType(String))
        ' Typed Boolean so that the value fits the NOT NULL BIT column in #Source.
        dt.Columns.Add(BULK_MERGE_MODIFIED_FLAG_FIELD, GetType(Boolean))
        Return dt
    End Function
    ''' <summary>
    ''' Key-only table matching CreateDeleteSourceTempTable and the indices used by SetRowDelete.
    ''' </summary>
    Protected Shared Function CreateBulkDeleteTable() As DataTable
        Dim dt As New DataTable("PalletDetails")
        dt.Columns.Add("fldPalletID", GetType(Long))
        dt.Columns.Add("fldTransactionID", GetType(Long))
        Return dt
    End Function

    ''' <summary>
    ''' Returns the first column of the first row, which for CreateCount is the COUNT(*) value.
    ''' </summary>
    Protected Shared Function LoadFromScalar(ByVal scCommand As SqlCommand) As Object
        Return scCommand.ExecuteScalar()
    End Function
    ''' <summary>
    ''' Builds a record from the first row only, using the positional constructor; any further rows
    ''' are ignored and Nothing is returned when there is no row.
    ''' </summary>
    Protected Shared Function LoadFromCommand(ByVal scCommand As SqlCommand) As DbPcsPalletDetails
        Using drReader As SqlDataReader = scCommand.ExecuteReader()
            Try
                If drReader.Read() Then
                    Return New DbPcsPalletDetails(drReader)
                End If
            Finally
                drReader.Close()
            End Try
        End Using
        Return Nothing
    End Function
    ''' <summary>
    ''' Builds one record per row with the positional constructor, so the command must select
    ''' columns in CreateSelect order; an empty result gives an empty list, never Nothing.
    ''' </summary>
    Protected Shared Function LoadFromCommandList(ByVal scCommand As SqlCommand) As List(Of DbPcsPalletDetails)
        Dim oRecords As New List(Of DbPcsPalletDetails)
        Using drReader As SqlDataReader = scCommand.ExecuteReader()
            Try
                While drReader.Read()
                    oRecords.Add(New DbPcsPalletDetails(drReader))
                End While
            Finally
                drReader.Close()
            End Try
        End Using
        Return oRecords
    End Function


    ''' <summary>
    ''' Typed parameter helper used to bind key values for the WHERE fragments.
    ''' </summary>
    Protected Shared Function CreateParam(ByVal strName As String, _
                                          ByVal sdtType As SqlDbType, _
                                          ByVal objValue As Object) As SqlParameter
        Return New SqlParameter(strName, sdtType) With {.Value = objValue}
    End Function


    ''' <summary>
    ''' Each entry in astrWhere is a raw SQL condition written into the text as it stands; values
    ''' must arrive through aspParams, not inside the strings.
    ''' </summary>
    Protected Shared Function CreateCount(ByVal astrWhere() As String, _
                                          ByVal aspParams() As SqlParameter, _
                                          ByVal scConnection As SqlConnection, _
                                          ByVal stTransaction As SqlTransaction) As SqlCommand
        
        Dim strSql As String = "SELECT COUNT(*)" & vbNewLine & _
                               "FROM [PalletDetails]"
        ' Conditions are wrapped in brackets and joined with AND. Example: {"a = @a", "b = @b"}
        ' gives "WHERE (a = @a)" then a new line "AND (b = @b)".
        If astrWhere IsNot Nothing AndAlso _
           astrWhere.Length > 0 Then
            strSql &= vbNewLine & _
                      "WHERE (" & String.Join(")" & vbNewLine & _
                                              "AND (", astrWhere) & ")"
        End If

        Dim scCommand As New SqlCommand(strSql, scConnection, stTransaction)
        scCommand.CommandTimeout = SQLTIMEOUT

        If aspParams IsNot Nothing AndAlso aspParams.Length > 0 Then
            scCommand.Parameters.AddRange(aspParams)
        End If

        Return scCommand
    End Function
    ''' <summary>
    ''' Overload without a row limit; it passes -1, which means no TOP clause.
    ''' </summary>
    Protected Shared Function CreateSelect(ByVal astrWhere() As String, _
                                           ByVal aspParams() As SqlParameter, _
                                           ByVal astrSort() As String, _
                                           ByVal scConnection As SqlConnection, _
                                           ByVal stTransaction As SqlTransaction) As SqlCommand
        Return CreateSelect(astrWhere, aspParams, astrSort, -1, scConnection, stTransaction)
    End Function
    ''' <summary>
    ''' A negative limit reads all rows; zero or more adds TOP. Example: 10 gives "SELECT TOP (10)
    ''' ", and 0 gives a query that returns no rows.
    ''' </summary>
    Protected Shared Function CreateSelect(ByVal astrWhere() As String, _
                                           ByVal aspParams() As SqlParameter, _
                                           ByVal astrSort() As String, _
                                           ByVal intLimit As Integer, _
                                           ByVal scConnection As SqlConnection, _
                                           ByVal stTransaction As SqlTransaction) As SqlCommand

        Dim strSql As String
        If intLimit < 0 Then
            strSql = "SELECT "
        Else
            strSql = "SELECT TOP (" & intLimit & ") "
        End If
        ' This column order is what the positional constructor and EscapedSelectFields assume.
        strSql &= "[fldPalletID], [fldTransactionID], [fldPalletCartonSold], [PalletDetailDatetime], [PalletDetailNote], [PalletDetailRowVersion]" & vbNewLine & _
                  "FROM [PalletDetails]"
        If astrWhere IsNot Nothing AndAlso _
           astrWhere.Length > 0 Then
            strSql &= vbNewLine & _
                      "WHERE (" & String.Join(")" & vbNewLine & _
                                              "AND (", astrWhere) & ")"
        End If
        ' Sort entries are raw SQL expressions joined with commas, in the order given.
        If astrSort IsNot Nothing AndAlso _
           astrSort.Length > 0 Then
            strSql &= vbNewLine & _
                      "ORDER BY " & String.Join(", ", astrSort)
        End If

        Dim scCommand As New SqlCommand(strSql, scConnection, stTransaction)
        scCommand.CommandTimeout = SQLTIMEOUT

        If aspParams IsNot Nothing AndAlso aspParams.Length > 0 Then
            scCommand.Parameters.AddRange(aspParams)
        End If

        Return scCommand
    End Function
    ''' <summary>
    ''' The parameters are added in the order SetParamsInsert fills them by index.
    ''' </summary>
    Protected Shared Function CreateInsert(ByVal scConnection As SqlConnection, _
                                           ByVal stTransaction As SqlTransaction) As SqlCommand
        ' OUTPUT goes into a table variable and is then selected, so the batch returns the new
        ' rowversion in one round trip and stays valid even if the table has enabled triggers,
        ' which is not true of OUTPUT sent straight to the client.
        Dim strSql As String = "DECLARE @Output TABLE([PalletDetailRowVersion] VARBINARY(8));" & vbNewLine & _
                               "INSERT INTO [PalletDetails] ([fldPalletID], [fldTransactionID], [fldPalletCartonSold], [PalletDetailDatetime], [PalletDetailNote])" & vbNewLine & _
                               "OUTPUT INSERTED.[PalletDetailRowVersion] INTO @Output" & vbNewLine & _
                               "VALUES (@fldPalletID, @fldTransactionID, @fldPalletCartonSold, @PalletDetailDatetime, @PalletDetailNote);" & vbNewLine & _
                               "SELECT * FROM @Output"
        Dim scCommand As New SqlCommand(strSql, scConnection, stTransaction)
        scCommand.CommandTimeout = SQLTIMEOUT
        scCommand.Parameters.Add("@fldPalletID", SqlDbType.BigInt)
        scCommand.Parameters.Add("@fldTransactionID", SqlDbType.BigInt)
        scCommand.Parameters.Add("@fldPalletCartonSold", SqlDbType.Bit)
        scCommand.Parameters.Add("@PalletDetailDatetime", SqlDbType.DateTime)
        scCommand.Parameters.Add("@PalletDetailNote", SqlDbType.NVarChar)
        Return scCommand
    End Function
    ''' <summary>
    ''' The key parameters are added first even though they appear last in the SQL; SetParamsUpdate
    ''' fills them by the same index order.
    ''' </summary>
    Protected Shared Function CreateUpdate(ByVal scConnection As SqlConnection, _
                                           ByVal stTransaction As SqlTransaction) As SqlCommand
        ' INSERTED in an UPDATE's OUTPUT gives the row after the change, so the new rowversion is
        ' read back.
        Dim strSql As String = "DECLARE @Output TABLE([PalletDetailRowVersion] VARBINARY(8));" & vbNewLine & _
                               "UPDATE [PalletDetails]" & vbNewLine & _
                               "SET [fldPalletCartonSold] = @fldPalletCartonSold, [PalletDetailDatetime] = @PalletDetailDatetime, [PalletDetailNote] = @PalletDetailNote" & vbNewLine & _
                               "OUTPUT INSERTED.[PalletDetailRowVersion] INTO @Output" & vbNewLine & _
                               "WHERE [fldPalletID] = @fldPalletID AND [fldTransactionID] = @fldTransactionID;" & vbNewLine & _
                               "SELECT * FROM @Output"
        Dim scCommand As New SqlCommand(strSql, scConnection, stTransaction)
        scCommand.CommandTimeout = SQLTIMEOUT
        scCommand.Parameters.Add("@fldPalletID", SqlDbType.BigInt)
        scCommand.Parameters.Add("@fldTransactionID", SqlDbType.BigInt)
        scCommand.Parameters.Add("@fldPalletCartonSold", SqlDbType.Bit)
        scCommand.Parameters.Add("@PalletDetailDatetime", SqlDbType.DateTime)
        scCommand.Parameters.Add("@PalletDetailNote", SqlDbType.NVarChar)
        Return scCommand
    End Function
    ''' <summary>
    ''' Deletes at most the one row that has this key pair.
    ''' </summary>
    Protected Shared Function CreateDelete(ByVal scConnection As SqlConnection, _
                                           ByVal stTransaction As SqlTransaction) As SqlCommand
        Dim strSql As String = "DELETE FROM [PalletDetails]" & vbNewLine & _
                               "WHERE [fldPalletID] = @fldPalletID AND [fldTransactionID] = @fldTransactionID"
        Dim scCommand As New SqlCommand(strSql, scConnection, stTransaction)
        scCommand.CommandTimeout = SQLTIMEOUT
        scCommand.Parameters.Add("@fldPalletID", SqlDbType.BigInt)
        scCommand.Parameters.Add("@fldTransactionID", SqlDbType.BigInt)
        Return scCommand
    End Function
    ''' <summary>
    ''' Builds one MERGE from #Source into PalletDetails, with a WHEN clause for each of insert,
    ''' update and delete that is switched on, and returns the output through a table variable.
    ''' </summary>
    Protected Shared Function CreateBulkMerge(ByVal blnInsert As Boolean, _
                                              ByVal blnUpdate As Boolean, _
                                              ByVal blnDelete As Boolean, _
                                              ByVal astrPartitionFields() As String, _
                                              ByVal scConnection As SqlClient.SqlConnection, _
                                              ByVal stTransaction As SqlTransaction) As SqlCommand

        Dim strSql As String
        ' The ON clause treats two NULL keys as equal, unlike plain "=", so a NULL key in the
        ' source still finds a NULL key in the target.
        strSql = "DECLARE @Output TABLE([PalletDetailRowVersion] VARBINARY(8), [__Action__] NVARCHAR(10), [__RecordIndex__] BIGINT);" & vbNewLine & _
                 "MERGE INTO [PalletDetails] AS d" & vbNewLine & _
                 "USING [#Source] AS s" & vbNewLine & _
                 "ON (((d.[fldPalletID] IS NOT NULL AND s.[fldPalletID] IS NOT NULL AND d.[fldPalletID] = s.[fldPalletID]) OR (d.[fldPalletID] IS NULL AND s.[fldPalletID] IS NULL))) AND (((d.[fldTransactionID] IS NOT NULL AND s.[fldTransactionID] IS NOT NULL AND d.[fldTransactionID] = s.[fldTransactionID]) OR (d.[fldTransactionID] IS NULL AND s.[fldTransactionID] IS NULL)))" & vbNewLine
        ' Extra equality conditions on partition columns narrow which rows can match; each name is
        ' escaped with EscapeSqlName.
        If astrPartitionFields IsNot Nothing AndAlso astrPartitionFields.Length > 0 Then
            strSql &= "AND (" & String.Join(") AND (", astrPartitionFields.Select(Function(strField) "d." & EscapeSqlName(strField) & " = s." & EscapeSqlName(strField)).ToArray()) & ")" & vbNewLine
        End If
        ' Source rows with no matching key pair are inserted; the rowversion is not listed because
        ' the server generates it.
        If blnInsert Then
            strSql &= "WHEN NOT MATCHED BY TARGET" & vbNewLine & _
                      "    THEN INSERT ([fldPalletID], [fldTransactionID], [fldPalletCartonSold], [PalletDetailDatetime], [PalletDetailNote])" & vbNewLine & _
                      "    VALUES (s.[fldPalletID], s.[fldTransactionID], s.[fldPalletCartonSold], s.[PalletDetailDatetime], s.[PalletDetailNote])" & vbNewLine
        End If
        ' Target rows with no source row are deleted; with partition fields, the delete is limited
        ' to rows whose partition columns equal parameters named @ plus the field name, which the
        ' caller must add to the command.
        If blnDelete Then
            If astrPartitionFields IsNot Nothing AndAlso astrPartitionFields.Length > 0 Then
                strSql &= "WHEN NOT MATCHED BY SOURCE AND (" & String.Join(") AND (", astrPartitionFields.Select(Function(strField) "d." & EscapeSqlName(strField) & " = @" & strField).ToArray()) & ")" & vbNewLine
            Else
                strSql &= "WHEN NOT MATCHED BY SOURCE" & vbNewLine
            End If
            strSql &= "    THEN DELETE" & vbNewLine
        End If
        ' Matched rows are updated only when their __MODIFIED__ flag is 1; matched rows with the
        ' flag at 0 produce no action and no output row.
        If blnUpdate Then
            strSql &= "WHEN MATCHED AND " & EscapeSqlName(BULK_MERGE_MODIFIED_FLAG_FIELD) & " = 1" & vbNewLine & _
                      "    THEN UPDATE SET d.[fldPalletCartonSold] = s.[fldPalletCartonSold], d.[PalletDetailDatetime] = s.[PalletDetailDatetime], d.[PalletDetailNote] = s.[PalletDetailNote]" & vbNewLine
        End If
        ' One output row per affected row, carrying the new rowversion, the action and the source
        ' index that ProcessMerge reads by position.
        strSql &= "OUTPUT INSERTED.[PalletDetailRowVersion], $action, s.[__RecordIndex__] INTO @Output;" & vbNewLine & _
                  "SELECT * FROM @Output"
        Return New SqlCommand(strSql, scConnection, stTransaction) With {.CommandTimeout = SQLTIMEOUT}
    End Function
    ''' <summary>
    ''' Deletes every PalletDetails row whose key pair appears in #Source, using the same NULL-aware
    ''' key match as the MERGE.
    ''' </summary>
    Protected Shared Function CreateBulkDelete(ByVal scConnection As SqlConnection, _
                                               ByVal stTransaction As SqlTransaction) As SqlCommand
        Dim strSql As String = "DELETE d" & vbNewLine & _
               "FROM [PalletDetails] d" & vbNewLine & _
               "INNER JOIN [#Source] s ON (((d.[fldPalletID] IS NOT NULL AND s.[fldPalletID] IS NOT NULL AND d.[fldPalletID] = s.[fldPalletID]) OR (d.[fldPalletID] IS NULL AND s.[fldPalletID] IS NULL))) And (((d.[fldTransactionID] IS NOT NULL AND s.[fldTransactionID] IS NOT NULL AND d.[fldTransactionID] = s.[fldTransactionID]) OR (d.[fldTransactionID] IS NULL AND s.[fldTransactionID] IS NULL)))"

        Return New SqlCommand(strSql, scConnection, stTransaction) With {.CommandTimeout = SQLTIMEOUT}
    End Function


    ''' <summary>
    ''' Doubles any closing bracket before wrapping the name. Example: "a]b" becomes "[a]]b]".
    ''' </summary>
    Protected Shared Function EscapeSqlName(ByVal strName As String) As String
        Return "[" & strName.Replace("]", "]]") & "]"
    End Function


    ''' <summary>
    ''' Holds where each mapped column sits in a reader's result set, or -1 when it is absent, for
    ''' the ordinal-based constructor.
    ''' </summary>
    Public NotInheritable Class Ordinals
        Public FieldfldPalletID As Integer
        Public FieldfldTransactionID As Integer
        Public FieldfldPalletCartonSold As Integer
        Public FieldPalletDetailDatetime As Integer
        Public FieldPalletDetailNote As Integer
        Public FieldPalletDetailRowVersion As Integer

        ''' <summary>
        ''' Reader column names are lowered before lookup, but the prefix is prepended as given, so
        ''' the prefix must be lower case to match.
        ''' </summary>
        Public Sub New(ByVal drReader As SqlDataReader, _
                       Optional ByVal strFieldPrefix As String = Nothing)
            Dim astrCols As New List(Of String)
            For intCol As Integer = 0 To drReader.FieldCount - 1
                ' Builds the lowered name list once, so each field lookup below is a simple
                ' IndexOf.
                astrCols.Add(drReader.GetName(intCol).ToLower())
            Next
            ' With the prefix "p_", a column named "P_FLDPALLETID" is found at its position; a
            ' missing column gives -1. When several columns have the same name, IndexOf returns
            ' the first.
            FieldfldPalletID = astrCols.IndexOf((If(strFieldPrefix, String.Empty) & "fldpalletid"))
            FieldfldTransactionID = astrCols.IndexOf((If(strFieldPrefix, String.Empty) & "fldtransactionid"))
            FieldfldPalletCartonSold = astrCols.IndexOf((If(strFieldPrefix, String.Empty) & "fldpalletcartonsold"))
            FieldPalletDetailDatetime = astrCols.IndexOf((If(strFieldPrefix, String.Empty) & "palletdetaildatetime"))
            FieldPalletDetailNote = astrCols.IndexOf((If(strFieldPrefix, String.Empty) & "palletdetailnote"))
            FieldPalletDetailRowVersion = astrCols.IndexOf((If(strFieldPrefix, String.Empty) & "palletdetailrowversion"))
        End Sub
    End Class


    ''' <summary>
    ''' Counts of the rows a bulk merge inserted, updated and deleted.
    ''' </summary>
    Public Structure Changes
        Public Total As Integer
        Public Inserted As Integer
        Public Updated As Integer
        Public Deleted As Integer

        ''' <summary>
        ''' Total is the sum of the three counts. Example: 2 inserted, 3 updated and 1 deleted give
        ''' a Total of 6.
        ''' </summary>
        Public Sub New(ByVal intInserted As Integer, _
                       ByVal intUpdated As Integer, _
                       ByVal intDeleted As Integer)
            Total = intInserted + intUpdated + intDeleted
            Inserted = intInserted
            Updated = intUpdated
            Deleted = intDeleted
        End Sub
    End Structure


    ''' <summary>
    ''' Async twin of GetCount; the awaited Object is converted to Integer on return.
    ''' </summary>
    Public Shared Async Function GetCountAsync(ByVal scConnection As SqlConnection, _
                                               Optional ByVal stTransaction As SqlTransaction = Nothing) As Task(Of Integer)

        Using scCommand As SqlCommand = CreateCount(Nothing, Nothing, scConnection, stTransaction)
            Return Await LoadFromScalarAsync(scCommand)
        End Using
    End Function

    ''' <summary>
    ''' Async twin of LoadAll, using the same unfiltered and unsorted SELECT.
    ''' </summary>
    Public Shared Async Function LoadAllAsync(ByVal scConnection As SqlConnection, _
                                              Optional ByVal stTransaction As SqlTransaction = Nothing) As Task(Of List(Of DbPcsPalletDetails))
        Using scCommand As SqlCommand = CreateSelect(Nothing, Nothing, Nothing, scConnection, stTransaction)
            Return Await LoadFromCommandListAsync(scCommand)
        End Using
    End Function

    ''' <summary>
    ''' Async twin of LoadByID; it returns Nothing when no row has the key pair.
    ''' </summary>
    Public Shared Async Function LoadByIDAsync(ByVal lngfldPalletID As Long, ByVal lngfldTransactionID As Long, ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Task(Of DbPcsPalletDetails)
        Using scCommand As SqlCommand = CreateSelect({"[fldPalletID] = @fldPalletID", _
                                                      "[fldTransactionID] = @fldTransactionID"}, _
                                                     {CreateParam("@fldPalletID", SqlDbType.BigInt, lngfldPalletID), _
                                                      CreateParam("@fldTransactionID", SqlDbType.BigInt, lngfldTransactionID)}, _
                                                     Nothing, _
                                                     scConnection, stTransaction)
            Return Await LoadFromCommandAsync(scCommand)
        End Using
    End Function

    ''' <summary>
    ''' Async twin of Save, with the same choice of INSERT for new, UPDATE for dirty and nothing
    ''' otherwise; the flags are cleared only once the reader has been read and closed.
    ''' </summary>
    Public Async Function SaveAsync(ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Task
        If m_blnIsNew Then
            Using scCommand As SqlCommand = CreateInsert(scConnection, stTransaction)
                SetParamsInsert(scCommand)
                Using drReader = Await scCommand.ExecuteReaderAsync
                    Try
                        If Await drReader.ReadAsync Then
                            PalletDetailRowVersion = GetRowVersion(drReader(0))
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
                Using drReader As SqlDataReader = Await scCommand.ExecuteReaderAsync
                    Try
                        If Await drReader.ReadAsync Then
                            PalletDetailRowVersion = GetRowVersion(drReader(0))
                        End If
                    Finally
                        drReader.Close()
                    End Try
                End Using
                m_blnIsNew = False
                m_blnIsDirty = False
            End Using
        End If
    End Function
    ''' <summary>
    ''' Async twin of Delete; a never-saved record is skipped, and the flags are not changed.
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
    ''' Async twin of the list Save: only new or dirty records are merged, and deletes stay off.
    ''' </summary>
    Public Shared Async Function SaveAsync(ByVal lstRecords As List(Of DbPcsPalletDetails), ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Task(Of Changes)
        Dim lstChanging As New LinkedList(Of DbPcsPalletDetails)
        For Each oRecord As DbPcsPalletDetails In lstRecords
            With oRecord
                If .m_blnIsNew OrElse _
                   .m_blnIsDirty Then
                    lstChanging.AddLast(oRecord)
                End If
            End With
        Next
        Return Await BulkMergeAsync(lstChanging.ToArray(), True, True, False, scConnection, stTransaction)
    End Function
    ''' <summary>
    ''' Async twin of Sync; with delete on and no partition fields, rows whose key pair is not in
    ''' the list are removed.
    ''' </summary>
    Public Shared Async Function SyncAsync(ByVal lstRecords As List(Of DbPcsPalletDetails), ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Task(Of Changes)
        Return Await BulkMergeAsync(lstRecords.ToArray(), True, True, True, scConnection, stTransaction)
    End Function
    ''' <summary>
    ''' Async twin of the list Delete; it returns the server's count of deleted rows.
    ''' </summary>
    Public Shared Async Function DeleteAsync(ByVal lstRecords As List(Of DbPcsPalletDetails), ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Task(Of Integer)
        Return Await BulkDeleteAsync(lstRecords.ToArray(), scConnection, stTransaction)
    End Function
    ''' <summary>
    ''' Same create, upload, merge and read steps as BulkMerge, each awaited in turn on the one
    ''' connection.
    ''' </summary>
    Protected Shared Async Function BulkMergeAsync(ByVal atRecords() As DbPcsPalletDetails, ByVal blnInsert As Boolean, ByVal blnUpdate As Boolean, ByVal blnDelete As Boolean, ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As Task(Of Changes)
        Dim tChanges As Changes
        Dim oExceptionThrow As Exception = Nothing
        Await CreateMergeSourceTempTableAsync(scConnection, stTransaction)
        Try
            Await UploadMergeRecordsToTempAsync(atRecords, scConnection, stTransaction)
            Using scMerge As SqlCommand = CreateBulkMerge(blnInsert, blnUpdate, blnDelete, Nothing, scConnection, stTransaction)
                tChanges = Await ProcessMergeAsync(atRecords, scMerge, scConnection, stTransaction)
            End Using
        Catch oException As Exception
            oExceptionThrow = oException
        Finally
            ' The cleanup uses the synchronous drop, with the same rule as BulkMerge about keeping
            ' the table when a transaction is given and a step failed.
            If oExceptionThrow Is Nothing OrElse _
               stTransaction Is Nothing Then
                DropSourceTempTable(scConnection, stTransaction)
            End If
        End Try
        If oExceptionThrow IsNot Nothing Then
            Throw oExceptionThrow
        End If
        For Each oRecord As DbPcsPalletDetails In atRecords
            With oRecord
                .m_blnIsNew = False
                .m_blnIsDirty = False
            End With
        Next
        Return tChanges
    End Function
    ''' <summary>
    ''' Async twin of BulkDelete, with the same key-only #Source, name-based column mapping and drop
    ''' rule.
    ''' </summary>
    Protected Shared Async Function BulkDeleteAsync(ByVal atRecords() As DbPcsPalletDetails, ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As Task(Of Integer)
        Dim oExceptionThrow As Exception = Nothing
        Await CreateDeleteSourceTempTableAsync(scConnection, stTransaction)
        Try
            Dim drRow As DataRow
            Using dt As DataTable = CreateBulkDeleteTable()
                For Each oRecord As DbPcsPalletDetails In atRecords
                    drRow = dt.NewRow()
                    oRecord.SetRowDelete(drRow)
                    dt.Rows.Add(drRow)
                Next

                Using oUploader As New SqlBulkCopy(scConnection, _
                                                   SqlBulkCopyOptions.Default, _
                                                   stTransaction)
                    oUploader.DestinationTableName = "#Source"
                    For Each oColumn As DataColumn In dt.Columns
                        oUploader.ColumnMappings.Add(New SqlBulkCopyColumnMapping(oColumn.ColumnName, oColumn.ColumnName))
                    Next
                    Await oUploader.WriteToServerAsync(dt)
                End Using
            End Using

            Using scDelete As SqlCommand = CreateBulkDelete(scConnection, stTransaction)
                Return Await scDelete.ExecuteNonQueryAsync()
            End Using
        Catch oException As Exception
            oExceptionThrow = oException
        Finally
            If oExceptionThrow Is Nothing OrElse _
               stTransaction Is Nothing Then
                DropSourceTempTable(scConnection, stTransaction)
            End If
        End Try
        If oExceptionThrow IsNot Nothing Then
            Throw oExceptionThrow
        End If
    End Function
    ''' <summary>
    ''' Async twin of ProcessMerge: the same column positions, action counting and write-back of
    ''' versions by source index.
    ''' </summary>
    Protected Shared Async Function ProcessMergeAsync(ByVal atRecords() As DbPcsPalletDetails, ByVal scMerge As SqlCommand, ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As Task(Of Changes)
        Dim intInsertds As Integer
        Dim intUpdateds As Integer
        Dim intDeleteds As Integer

        Using drReader As SqlDataReader = Await scMerge.ExecuteReaderAsync()
            Try
                While Await drReader.ReadAsync()
                    If Not drReader.IsDBNull(2) Then
                        atRecords(drReader(2)).PalletDetailRowVersion = GetRowVersion(drReader(0))
                    End If
                    Select Case CStr(drReader(1)).ToLower
                        Case "insert"
                            intInsertds += 1
                        Case "update"
                            intUpdateds += 1
                        Case "delete"
                            intDeleteds += 1
                    End Select
                End While
            Finally
                drReader.Close()
            End Try
        End Using
        Return New Changes(intInsertds, intUpdateds, intDeleteds)
    End Function
    ''' <summary>
    ''' Async twin of UploadMergeRecordsToTemp; rows are still added in array order so that the
    ''' identity numbers match the array positions.
    ''' </summary>
    Protected Shared Async Function UploadMergeRecordsToTempAsync(ByVal atRecords() As DbPcsPalletDetails, ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As Task
        Dim drRow As DataRow
        Using dt As DataTable = CreateBulkMergeTable()
            For Each oRecord As DbPcsPalletDetails In atRecords
                drRow = dt.NewRow()
                oRecord.SetRowMerge(drRow)
                dt.Rows.Add(drRow)
            Next
            Using oUploader As New SqlBulkCopy(scConnection, _
                                               SqlBulkCopyOptions.Default, _
                                               stTransaction)
                oUploader.DestinationTableName = "#Source"
                For Each oColumn As DataColumn In dt.Columns
                    oUploader.ColumnMappings.Add(New SqlBulkCopyColumnMapping(oColumn.ColumnName, oColumn.ColumnName))
                Next
                Await oUploader.WriteToServerAsync(dt)
            End Using
        End Using
    End Function
    ''' <summary>
    ''' Async twin of CreateMergeSourceTempTable with the same column layout, including the identity
    ''' index starting at 0.
    ''' </summary>
    Protected Shared Async Function CreateMergeSourceTempTableAsync(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As Task
        Dim strSql As String = "CREATE TABLE [#Source] ([fldPalletID] BIGINT, [fldTransactionID] BIGINT, [fldPalletCartonSold] BIT, [PalletDetailDatetime] DATETIME, [PalletDetailNote] NVARCHAR(MAX), [__RecordIndex__] BIGINT IDENTITY(0, 1), [__MODIFIED__] BIT NOT NULL)"
        Using scCommand As New SqlCommand(strSql, scConnection, stTransaction)
            scCommand.CommandTimeout = SQLTIMEOUT
            Await scCommand.ExecuteNonQueryAsync()
        End Using
    End Function
    ''' <summary>
    ''' Async twin of CreateDeleteSourceTempTable, creating the key-only #Source.
    ''' </summary>
    Protected Shared Async Function CreateDeleteSourceTempTableAsync(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As Task
        Dim strSql As String = "CREATE TABLE [#Source] ([fldPalletID] BIGINT, [fldTransactionID] BIGINT)"
        Using scCommand As New SqlCommand(strSql, scConnection, stTransaction)
            scCommand.CommandTimeout = SQLTIMEOUT
            Await scCommand.ExecuteNonQueryAsync
        End Using
    End Function
    ''' <summary>
    ''' Async form of the drop, issuing the same DROP TABLE statement as DropSourceTempTable.
    ''' </summary>
    Protected Shared Async Function DropSourceTempTableAsync(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As Task
        Dim strSql As String = "DROP TABLE [#Source]"
        Using scCommand As New SqlCommand(strSql, scConnection, stTransaction)
            scCommand.CommandTimeout = SQLTIMEOUT
            Await scCommand.ExecuteNonQueryAsync
        End Using
    End Function
    ''' <summary>
    ''' Async twin of LoadFromScalar; it returns the first column of the first row.
    ''' </summary>
    Protected Shared Async Function LoadFromScalarAsync(ByVal scCommand As SqlCommand) As Task(Of Object)
        Return Await scCommand.ExecuteScalarAsync()
    End Function
    ''' <summary>
    ''' Async twin of LoadFromCommand: the first row only, read by position, or Nothing when there
    ''' is no row.
    ''' </summary>
    Protected Shared Async Function LoadFromCommandAsync(ByVal scCommand As SqlCommand) As Task(Of DbPcsPalletDetails)
        Using drReader As SqlDataReader = Await scCommand.ExecuteReaderAsync()
            Try
                If Await drReader.ReadAsync() Then
                    Return New DbPcsPalletDetails(drReader)
                End If
            Finally
                drReader.Close()
            End Try
        End Using
        Return Nothing
    End Function
    ''' <summary>
    ''' Async twin of LoadFromCommandList; an empty result gives an empty list.
    ''' </summary>
    Protected Shared Async Function LoadFromCommandListAsync(ByVal scCommand As SqlCommand) As Task(Of List(Of DbPcsPalletDetails))
        Dim oRecords As New List(Of DbPcsPalletDetails)
        Using drReader As SqlDataReader = Await scCommand.ExecuteReaderAsync()
            Try
                While Await drReader.ReadAsync()
                    oRecords.Add(New DbPcsPalletDetails(drReader))
                End While
            Finally
                drReader.Close()
            End Try
        End Using
        Return oRecords
    End Function
End Class
