Imports System.Data.SqlClient
Imports System.Text
Imports System.ComponentModel


''' <summary>
''' Row object for the CoupaOrders table with change tracking. m_blnIsNew selects INSERT and
''' m_blnIsDirty selects UPDATE, and both are cleared after a successful save. Every command uses
''' SQLTIMEOUT, which CommandTimeout reads as seconds: 30000 s is 8 h 20 min.
''' </summary>
Public Class DbSmsCoupaOrder
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' SQL command timeout
    ''' </summary>
    Public Const SQLTIMEOUT As Integer = 30000

    ''' <summary>
    ''' Special field name used to specify if a record has been modified and should be updated
    ''' </summary>
    ''' <remarks>Intended to be used in WHEN MATCHED statements</remarks>
    Protected Const BULK_MERGE_MODIFIED_FLAG_FIELD As String = "__MODIFIED__"

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' (PK)
    ''' </summary>
    Private m_gCoupaOrdersID As Guid
    ''' <summary>
    ''' Changing the key raises PropertyChanged but does not set m_blnIsDirty. On an existing
    ''' record, a key change alone is not written by Save, and an UPDATE caused by other changes
    ''' targets the new key.
    ''' </summary>
    Public Property CoupaOrdersID() As Guid
        Get
            Return m_gCoupaOrdersID
        End Get
        Set
            ' Equals(Object, Object) compares by value, so assigning the current value raises no
            ' event and leaves the dirty flag alone.
            If Not Equals(m_gCoupaOrdersID, Value) Then
                m_gCoupaOrdersID = Value
                RaisePropertyChanged("CoupaOrdersID")
            End If
        End Set
    End Property

    Private m_lngOrderID As Long
    Public Property OrderID() As Long
        Get
            Return m_lngOrderID
        End Get
        Set
            If Not Equals(m_lngOrderID, Value) Then
                m_lngOrderID = Value
                m_blnIsDirty = True
                RaisePropertyChanged("OrderID")
            End If
        End Set
    End Property

    Private m_strCoupaOrderFile As String
    Public Property CoupaOrderFile() As String
        Get
            Return m_strCoupaOrderFile
        End Get
        Set
            If Not Equals(m_strCoupaOrderFile, Value) Then
                m_strCoupaOrderFile = Value
                m_blnIsDirty = True
                RaisePropertyChanged("CoupaOrderFile")
            End If
        End Set
    End Property

    Private m_dCoupaOrderDownloadedDate As Date
    Public Property CoupaOrderDownloadedDate() As Date
        Get
            Return m_dCoupaOrderDownloadedDate
        End Get
        Set
            If Not Equals(m_dCoupaOrderDownloadedDate, Value) Then
                m_dCoupaOrderDownloadedDate = Value
                m_blnIsDirty = True
                RaisePropertyChanged("CoupaOrderDownloadedDate")
            End If
        End Set
    End Property

    Private m_blnCoupaOrderIsUploaded As Boolean
    Public Property CoupaOrderIsUploaded() As Boolean
        Get
            Return m_blnCoupaOrderIsUploaded
        End Get
        Set
            If Not Equals(m_blnCoupaOrderIsUploaded, Value) Then
                m_blnCoupaOrderIsUploaded = Value
                m_blnIsDirty = True
                RaisePropertyChanged("CoupaOrderIsUploaded")
            End If
        End Set
    End Property

    Private m_dCoupaOrderUploadedDate As Date?
    Public Property CoupaOrderUploadedDate() As Date?
        Get
            Return m_dCoupaOrderUploadedDate
        End Get
        Set
            ' Nothing compared with Nothing counts as equal, so clearing an already empty date is
            ' not a change.
            If Not Equals(m_dCoupaOrderUploadedDate, Value) Then
                m_dCoupaOrderUploadedDate = Value
                m_blnIsDirty = True
                RaisePropertyChanged("CoupaOrderUploadedDate")
            End If
        End Set
    End Property

    Private m_strCoupaOrderSiteName As String
    Public Property CoupaOrderSiteName() As String
        Get
            Return m_strCoupaOrderSiteName
        End Get
        Set
            If Not Equals(m_strCoupaOrderSiteName, Value) Then
                m_strCoupaOrderSiteName = Value
                m_blnIsDirty = True
                RaisePropertyChanged("CoupaOrderSiteName")
            End If
        End Set
    End Property

    Private m_strCoupaOrderPayloadID As String
    Public Property CoupaOrderPayloadID() As String
        Get
            Return m_strCoupaOrderPayloadID
        End Get
        Set
            If Not Equals(m_strCoupaOrderPayloadID, Value) Then
                m_strCoupaOrderPayloadID = Value
                m_blnIsDirty = True
                RaisePropertyChanged("CoupaOrderPayloadID")
            End If
        End Set
    End Property

    Private m_strCoupaOrderOrderNo As String
    Public Property CoupaOrderOrderNo() As String
        Get
            Return m_strCoupaOrderOrderNo
        End Get
        Set
            If Not Equals(m_strCoupaOrderOrderNo, Value) Then
                m_strCoupaOrderOrderNo = Value
                m_blnIsDirty = True
                RaisePropertyChanged("CoupaOrderOrderNo")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Flag set when a record is new (used for saving)
    ''' </summary>
    Private m_blnIsNew As Boolean

#Region " Methods "

    ''' <summary>
    ''' Create a new record (sets all non-null fields)
    ''' </summary>
    Public Sub New()
        ' The key is made on the client, so the object can be saved or bulk merged without reading
        ' a key back. The other fields keep their defaults: OrderID 0, dates Date.MinValue,
        ' strings Nothing.
        m_gCoupaOrdersID = Guid.NewGuid()
        ' Marks the record for INSERT. m_blnIsDirty stays False, so Save(list) picks the record up
        ' through m_blnIsNew.
        m_blnIsNew = True
    End Sub

    ''' <summary>
    ''' Create a new record populated from a data reader
    ''' </summary>
    ''' <param name="drReader">Populated data reader</param>
    Protected Sub New(ByVal drReader As SqlDataReader)
        ' Ordinals 0 to 8 assume the column order of the SELECT built in CreateSelect. m_blnIsNew
        ' stays False, so a loaded record is treated as existing.
        m_gCoupaOrdersID = DirectCast(drReader(0), Guid)
        m_lngOrderID = CLng(drReader(1))
        ' Columns 2, 3, 4 and 6 are read without a DBNull check, so a NULL in any of them throws
        ' an InvalidCastException.
        m_strCoupaOrderFile = CStr(drReader(2))
        m_dCoupaOrderDownloadedDate = CDate(drReader(3))
        m_blnCoupaOrderIsUploaded = CBool(drReader(4))
        m_dCoupaOrderUploadedDate = If(Not drReader.IsDBNull(5), CDate(drReader(5)), New Date?)
        m_strCoupaOrderSiteName = CStr(drReader(6))
        ' CStr(Nothing) returns Nothing, so a NULL column becomes a Nothing string.
        m_strCoupaOrderPayloadID = CStr(If(drReader.IsDBNull(7), Nothing, drReader(7)))
        m_strCoupaOrderOrderNo = CStr(If(drReader.IsDBNull(8), Nothing, drReader(8)))
    End Sub

    ''' <summary>
    ''' Create a new object from serialized data
    ''' </summary>
    ''' <param name="drReader">Populated data reader</param>
    ''' <param name="oOrdinals">Field ordinals</param>
    Public Sub New(ByVal drReader As SqlDataReader, ByVal oOrdinals As Ordinals)
        ' An ordinal of -1 means the column is absent from the reader, and the field keeps its
        ' default; a missing key column leaves Guid.Empty. The record is treated as existing and
        ' clean.
        If oOrdinals.FieldCoupaOrdersID > -1 Then
            m_gCoupaOrdersID = DirectCast(drReader(oOrdinals.FieldCoupaOrdersID), Guid)
        End If
        If oOrdinals.FieldOrderID > -1 Then
            m_lngOrderID = CLng(drReader(oOrdinals.FieldOrderID))
        End If
        If oOrdinals.FieldCoupaOrderFile > -1 Then
            m_strCoupaOrderFile = CStr(drReader(oOrdinals.FieldCoupaOrderFile))
        End If
        If oOrdinals.FieldCoupaOrderDownloadedDate > -1 Then
            m_dCoupaOrderDownloadedDate = CDate(drReader(oOrdinals.FieldCoupaOrderDownloadedDate))
        End If
        If oOrdinals.FieldCoupaOrderIsUploaded > -1 Then
            m_blnCoupaOrderIsUploaded = CBool(drReader(oOrdinals.FieldCoupaOrderIsUploaded))
        End If
        If oOrdinals.FieldCoupaOrderUploadedDate > -1 Then
            m_dCoupaOrderUploadedDate = If(Not drReader.IsDBNull(oOrdinals.FieldCoupaOrderUploadedDate), CDate(drReader(oOrdinals.FieldCoupaOrderUploadedDate)), New Date?)
        End If
        If oOrdinals.FieldCoupaOrderSiteName > -1 Then
            m_strCoupaOrderSiteName = CStr(drReader(oOrdinals.FieldCoupaOrderSiteName))
        End If
        If oOrdinals.FieldCoupaOrderPayloadID > -1 Then
            m_strCoupaOrderPayloadID = CStr(If(drReader.IsDBNull(oOrdinals.FieldCoupaOrderPayloadID), Nothing, drReader(oOrdinals.FieldCoupaOrderPayloadID)))
        End If
        If oOrdinals.FieldCoupaOrderOrderNo > -1 Then
            m_strCoupaOrderOrderNo = CStr(If(drReader.IsDBNull(oOrdinals.FieldCoupaOrderOrderNo), Nothing, drReader(oOrdinals.FieldCoupaOrderOrderNo)))
        End If
    End Sub

    ''' <summary>
    ''' Escaped list of fields to use in SELECT statement
    ''' </summary>
    Public Shared ReadOnly EscapedSelectFields As String() = New String() {
            "[CoupaOrdersID]",
            "[OrderID]",
            "[CoupaOrderFile]",
            "[CoupaOrderDownloadedDate]",
            "[CoupaOrderIsUploaded]",
            "[CoupaOrderUploadedDate]",
            "[CoupaOrderSiteName]",
            "[CoupaOrderPayloadID]",
            "[CoupaOrderOrderNo]"
    }

    ''' <summary>
    ''' Raise a PropertyChanged event for a property that's changed
    ''' </summary>
    ''' <param name="strPropertyName">Name of the changed property</param>
    Protected Sub RaisePropertyChanged(ByVal strPropertyName As String)
        ' Raised after the field is set, so handlers that read the property see the new value.
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(strPropertyName))
    End Sub

    ''' <summary>
    ''' Set parameters for an insert statement
    ''' </summary>
    ''' <param name="scCommand">SQL command that's to be modified</param>
    Protected Sub SetParamsInsert(ByVal scCommand As SqlCommand)
        ' Positions 0 to 8 follow the order in which CreateInsert adds its parameters.
        scCommand.Parameters(0).Value = m_gCoupaOrdersID
        scCommand.Parameters(1).Value = m_lngOrderID
        ' CoupaOrderFile and CoupaOrderSiteName get no DBNull mapping. A Nothing value here leaves
        ' the parameter without a value, which SQL Server reports as a missing parameter.
        scCommand.Parameters(2).Value = m_strCoupaOrderFile
        ' A new record's download date is Date.MinValue unless set. That is below the DATETIME
        ' minimum of 1753, so the insert fails with an overflow.
        scCommand.Parameters(3).Value = m_dCoupaOrderDownloadedDate
        scCommand.Parameters(4).Value = m_blnCoupaOrderIsUploaded
        ' Casting to Object gives both branches of If a common type, so DBNull.Value can stand for
        ' an absent date, which is sent as SQL NULL.
        scCommand.Parameters(5).Value = If(m_dCoupaOrderUploadedDate Is Nothing, DBNull.Value, DirectCast(m_dCoupaOrderUploadedDate, Object))
        scCommand.Parameters(6).Value = m_strCoupaOrderSiteName
        scCommand.Parameters(7).Value = If(m_strCoupaOrderPayloadID Is Nothing, DBNull.Value, DirectCast(m_strCoupaOrderPayloadID, Object))
        scCommand.Parameters(8).Value = If(m_strCoupaOrderOrderNo Is Nothing, DBNull.Value, DirectCast(m_strCoupaOrderOrderNo, Object))
    End Sub

    ''' <summary>
    ''' Set parameters for an update statement
    ''' </summary>
    ''' <param name="scCommand">SQL command that's to be modified</param>
    Protected Sub SetParamsUpdate(ByVal scCommand As SqlCommand)
        ' Parameter 0 feeds the WHERE clause; the rest follow the order in CreateUpdate.
        scCommand.Parameters(0).Value = m_gCoupaOrdersID
        scCommand.Parameters(1).Value = m_lngOrderID
        scCommand.Parameters(2).Value = m_strCoupaOrderFile
        scCommand.Parameters(3).Value = m_dCoupaOrderDownloadedDate
        scCommand.Parameters(4).Value = m_blnCoupaOrderIsUploaded
        scCommand.Parameters(5).Value = If(m_dCoupaOrderUploadedDate Is Nothing, DBNull.Value, DirectCast(m_dCoupaOrderUploadedDate, Object))
        scCommand.Parameters(6).Value = m_strCoupaOrderSiteName
        scCommand.Parameters(7).Value = If(m_strCoupaOrderPayloadID Is Nothing, DBNull.Value, DirectCast(m_strCoupaOrderPayloadID, Object))
        scCommand.Parameters(8).Value = If(m_strCoupaOrderOrderNo Is Nothing, DBNull.Value, DirectCast(m_strCoupaOrderOrderNo, Object))
    End Sub

    ''' <summary>
    ''' Set parameters for a delete statement
    ''' </summary>
    ''' <param name="scCommand">SQL command that's to be modified</param>
    Protected Sub SetParamsDelete(ByVal scCommand As SqlCommand)
        scCommand.Parameters(0).Value = m_gCoupaOrdersID
    End Sub

    ''' <summary>
    ''' Set row data in a bulk merge table
    ''' </summary>
    ''' <param name="drRow">Data row where set</param>
    Protected Sub SetRowMerge(ByVal drRow As DataRow)
        ' Indexes 0 to 9 follow the column order of CreateBulkMergeTable; index 9 is the
        ' __MODIFIED__ flag.
        drRow(0) = m_gCoupaOrdersID
        drRow(1) = m_lngOrderID
        drRow(2) = m_strCoupaOrderFile
        drRow(3) = m_dCoupaOrderDownloadedDate
        drRow(4) = m_blnCoupaOrderIsUploaded
        drRow(5) = If(m_dCoupaOrderUploadedDate Is Nothing, DBNull.Value, DirectCast(m_dCoupaOrderUploadedDate, Object))
        drRow(6) = m_strCoupaOrderSiteName
        drRow(7) = If(m_strCoupaOrderPayloadID Is Nothing, DBNull.Value, DirectCast(m_strCoupaOrderPayloadID, Object))
        drRow(8) = If(m_strCoupaOrderOrderNo Is Nothing, DBNull.Value, DirectCast(m_strCoupaOrderOrderNo, Object))
        drRow(9) = m_blnIsDirty
    End Sub

    ''' <summary>
    ''' Set row data in a bulk delete table
    ''' </summary>
    ''' <param name="drRow">Data row where set</param>
    Protected Sub SetRowDelete(ByVal drRow As DataRow)
        drRow(0) = m_gCoupaOrdersID
    End Sub

    ''' <summary>
    ''' Flag set when a record has been modified (used for saving)
    ''' </summary>
    Private m_blnIsDirty As Boolean

    ''' <summary>
    ''' Get record count
    ''' </summary>
    ''' <returns>Number of records in the database</returns>
    Public Shared Function GetCount(ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Integer
        ' COUNT(*) returns an int, so CInt only unboxes it.
        Using scCommand As SqlCommand = CreateCount(Nothing, Nothing, scConnection, stTransaction)
            Return CInt(LoadFromScalar(scCommand))
        End Using
    End Function

    ''' <summary>
    ''' Load all records
    ''' </summary>
    ''' <returns>All database records for this table, deserialized into objects</returns>
    Public Shared Function LoadAll(ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As List(Of DbSmsCoupaOrder)
        Using scCommand As SqlCommand = CreateSelect(Nothing, Nothing, Nothing, scConnection, stTransaction)
            Return LoadFromCommandList(scCommand)
        End Using
    End Function

    ''' <summary>
    ''' Load record based on primary key
    ''' </summary>
    ''' <param name="gCoupaOrdersID">(PK)</param>
    ''' <returns>Null if not existing, object otherwise</returns>
    Public Shared Function LoadByID(ByVal gCoupaOrdersID As Guid, ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As DbSmsCoupaOrder
        ' The key is bound as a parameter rather than written into the SQL text.
        Using scCommand As SqlCommand = CreateSelect(New String() {"[CoupaOrdersID] = @CoupaOrdersID"}, New SqlParameter() {CreateParam("@CoupaOrdersID", SqlDbType.UniqueIdentifier, gCoupaOrdersID)}, Nothing, scConnection, stTransaction)
            Return LoadFromCommand(scCommand)
        End Using
    End Function

    ''' <summary>
    ''' Save a record
    ''' </summary>
    Public Sub Save(ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing)
        ' A new record is inserted even if no property was set. An existing record is written only
        ' when dirty, and a clean one causes no database call.
        If m_blnIsNew Then
            ' When our object is new, we need to insert it in the database
            Using scCommand As SqlCommand = CreateInsert(scConnection, stTransaction)
                SetParamsInsert(scCommand)
                scCommand.ExecuteNonQuery()
                ' Flags change only after ExecuteNonQuery returns, so an exception keeps the
                ' record marked for a retry.
                m_blnIsNew = False
                m_blnIsDirty = False
            End Using
        ElseIf m_blnIsDirty Then
            Using scCommand As SqlCommand = CreateUpdate(scConnection, stTransaction)
                SetParamsUpdate(scCommand)
                ' If no row has this key, the UPDATE affects zero rows. The count is not checked,
                ' and the flags are still cleared.
                scCommand.ExecuteNonQuery()
                m_blnIsNew = False
                m_blnIsDirty = False
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Delete a record
    ''' </summary>
    Public Sub Delete(ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing)
        ' A record never saved has no row, so no command is sent. The flags stay as they are after
        ' a delete, so a later Save of this object issues an UPDATE rather than an INSERT.
        If m_blnIsNew Then
            Exit Sub
        End If
        Using scCommand As SqlCommand = CreateDelete(scConnection, stTransaction)
            SetParamsDelete(scCommand)
            scCommand.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Save a series of records
    ''' </summary>
    ''' <param name="lstRecords">Records to be saved in the database</param>
    ''' <returns>Database updates caused by this save operation</returns>
    Public Shared Function Save(ByVal lstRecords As List(Of DbSmsCoupaOrder), ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Changes
        ' Only new or dirty records are uploaded. Deletes are off, so rows absent from the list
        ' are kept.
        Dim ltLinkedList As New LinkedList(Of DbSmsCoupaOrder)
        For Each tRecord As DbSmsCoupaOrder In lstRecords
            If tRecord.m_blnIsNew OrElse tRecord.m_blnIsDirty Then
                ltLinkedList.AddLast(tRecord)
            End If
        Next
        ' Perform bulk changes
        Return BulkMerge(ltLinkedList.ToArray(), True, True, False, scConnection, stTransaction)
    End Function

    ''' <summary>
    ''' Save and synchronize a series of records in the database
    ''' </summary>
    ''' <param name="lstRecords">Records to be saved in the database</param>
    ''' <returns>Database updates caused by this save operation</returns>
    ''' <remarks>
    ''' Actions performed on the database
    ''' (1) Existing records in the database but not in the provided record set are deleted
    ''' (2) Records in the database matching by primary key are updated
    ''' (3) Records in the record set not in the database are inserted
    ''' * This operation does not handle the relations of foreign keys
    ''' </remarks>
    Public Shared Function Sync(ByVal lstRecords As List(Of DbSmsCoupaOrder), ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Changes
        ' Perform bulk changes
        Return BulkMerge(lstRecords.ToArray(), True, True, True, scConnection, stTransaction)
    End Function

    ''' <summary>
    ''' Delete a series of records
    ''' </summary>
    ''' <param name="lstRecords">Records to be deleted in the database</param>
    ''' <returns>Number of rows affected by the operation</returns>
    Public Shared Function Delete(ByVal lstRecords As List(Of DbSmsCoupaOrder), ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Integer
        ' Perform bulk changes
        Return BulkDelete(lstRecords.ToArray(), scConnection, stTransaction)
    End Function

    ''' <summary>
    ''' Save and synchronize a number of records in the database
    ''' </summary>
    ''' <param name="atRecords">Records to be saved in the database</param>
    ''' <param name="blnInsert">Flag set to insert new records</param>
    ''' <param name="blnUpdate">Flag set to update records</param>
    ''' <param name="blnDelete">Flag set to delete old records</param>
    ''' <returns>Database updates caused by this operation</returns>
    Private Shared Function BulkMerge(ByVal atRecords() As DbSmsCoupaOrder, ByVal blnInsert As Boolean, ByVal blnUpdate As Boolean, ByVal blnDelete As Boolean, ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As Changes
        ' Prepare temporary data table
        CreateMergeSourceTempTable(scConnection, stTransaction)
        ' The temp table is created before the Try, so a failed CREATE leaves nothing to drop.
        ' Once it exists, it is dropped even when the upload or merge throws. The flags below are
        ' reset only when everything succeeded, so a failed call keeps each record's new and dirty
        ' state for a retry.
        Dim iResult As Changes
        Try
            ' We first copy our records into the temporary table
            UploadMergeRecordsToTemp(atRecords, scConnection, stTransaction)
            ' Next we execute a merge operation between our table and the temporary one
            Using scMerge As SqlCommand = CreateBulkMerge(blnInsert, blnUpdate, blnDelete, Nothing, scConnection, stTransaction)
                iResult = ProcessMerge(atRecords, scMerge, scConnection, stTransaction)
            End Using
        Finally
            ' We complete by removing the temporary table from the database
            DropSourceTempTable(scConnection, stTransaction)
        End Try
        ' Mark all records as not new and not dirty
        For Each tRecord As DbSmsCoupaOrder In atRecords
            ' Every record sent is marked saved, including clean matched rows that the MERGE left
            ' untouched.
            tRecord.m_blnIsNew = False
            tRecord.m_blnIsDirty = False
        Next
        Return iResult
    End Function

    ''' <summary>
    ''' Delete multiple records using a bulk merge operation
    ''' </summary>
    ''' <param name="atRecords">Records to be deleted</param>
    ''' <param name="scConnection">Connection on which to perform the bulk delete operation</param>
    ''' <param name="stTransaction">Transaction under which the bulk delete operation performed</param>
    ''' <returns>Number of records deleted</returns>
    Private Shared Function BulkDelete(ByVal atRecords() As DbSmsCoupaOrder, ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As Integer
        ' Prepare temporary data table
        CreateDeleteSourceTempTable(scConnection, stTransaction)
        ' As with the merge, the temp table is created outside the Try and dropped in Finally.
        ' Record flags are not touched by a bulk delete.
        Dim iResult As Integer
        Try
            ' We add the primary keys to the table to be deleted
            Using dt As DataTable = CreateBulkDeleteTable()
                Dim drRow As DataRow
                For Each tRecord As DbSmsCoupaOrder In atRecords
                    drRow = dt.NewRow()
                    tRecord.SetRowDelete(drRow)
                    dt.Rows.Add(drRow)
                Next
                ' Upload our temp-table to delete to the server
                Using sbc As New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)
                    sbc.DestinationTableName = "#Source"
                    For Each dc As DataColumn In dt.Columns
                        sbc.ColumnMappings.Add(New SqlBulkCopyColumnMapping(dc.ColumnName, dc.ColumnName))
                    Next
                    ' Perform the actual upload
                    sbc.WriteToServer(dt)
                End Using
            End Using
            ' Execute the bulk delete
            Using scDelete As SqlCommand = CreateBulkDelete(scConnection, stTransaction)
                ' ExecuteNonQuery returns the rows deleted; an empty list gives 0.
                iResult = scDelete.ExecuteNonQuery()
            End Using
        Finally
            ' Delete the source temp table to free up resources
            DropSourceTempTable(scConnection, stTransaction)
        End Try
        Return iResult
    End Function

    ''' <summary>
    ''' Process the results of a merge operation
    ''' </summary>
    ''' <param name="atRecords">Records that were merged</param>
    ''' <param name="scMerge">SQL Merge command</param>
    ''' <returns>Results obtained from processing the command</returns>
    Private Shared Function ProcessMerge(ByVal atRecords() As DbSmsCoupaOrder, ByVal scMerge As SqlCommand, ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As Changes
        Dim iInserted As Integer
        Dim iUpdated As Integer
        Dim iDeleted As Integer
        ' Results are counted by action text only. For example, output rows INSERT, INSERT,
        ' UPDATE, DELETE give Changes(2, 1, 1) with Total 4.
        Using drReader As SqlDataReader = scMerge.ExecuteReader()
            Try
                While drReader.Read()
                    ' $action comes back upper case, hence the lowering before comparison.
                    Select Case CStr(drReader(0)).ToLower() ' Our action is the first field in our updated output
                        Case "insert"
                            iInserted += 1
                        Case "update"
                            iUpdated += 1
                        Case "delete"
                            iDeleted += 1
                    End Select
                End While
            Finally
                drReader.Close()
            End Try
        End Using
        Return New Changes(iInserted, iUpdated, iDeleted)
    End Function

    ''' <summary>
    ''' Upload the records to be merged into the temporary source table
    ''' </summary>
    ''' <param name="atRecords">Records to be uploaded</param>
    Private Shared Sub UploadMergeRecordsToTemp(ByVal atRecords() As DbSmsCoupaOrder, ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction)
        ' Add our objects to the DataTable
        Dim dtData As DataTable = CreateBulkMergeTable()
        Try
            Dim drRow As DataRow
            For Each tRecord As DbSmsCoupaOrder In atRecords
                drRow = dtData.NewRow()
                tRecord.SetRowMerge(drRow)
                dtData.Rows.Add(drRow)
            Next
            ' Upload our temp-table to the server
            Using sbc As New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)
                sbc.DestinationTableName = "#Source"
                ' Mapping each column by name lets the server fill __RecordIndex__, which has no
                ' DataTable column. A column renamed here must also be renamed in the CREATE
                ' TABLE.
                For Each dc As DataColumn In dtData.Columns
                    sbc.ColumnMappings.Add(New SqlBulkCopyColumnMapping(dc.ColumnName, dc.ColumnName))
                Next
                ' Perform the actual upload
                sbc.WriteToServer(dtData)
            End Using
        Finally
            dtData.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Create the merge source temp table in the database
    ''' </summary>
    Protected Shared Sub CreateMergeSourceTempTable(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction)
        ' #Source is a local temp table, visible only to this connection's session. Creating,
        ' copying, merging and dropping must therefore all run on the same open connection, and a
        ' #Source left over on it makes this CREATE fail. Column names must match
        ' CreateBulkMergeTable exactly, because the bulk copy maps by name. __RecordIndex__ is an
        ' identity the server numbers 0, 1, 2... in upload order. __MODIFIED__ is NOT NULL, so
        ' every uploaded row must carry the flag.
        Dim strSQL As String = "CREATE TABLE [#Source] (" &
                               "[CoupaOrdersID] UNIQUEIDENTIFIER, " &
                               "[OrderID] BIGINT, " &
                               "[CoupaOrderFile] NVARCHAR(MAX), " &
                               "[CoupaOrderDownloadedDate] DATETIME, " &
                               "[CoupaOrderIsUploaded] BIT, " &
                               "[CoupaOrderUploadedDate] DATETIME, " &
                               "[CoupaOrderSiteName] VARCHAR(MAX), " &
                               "[CoupaOrderPayloadID] VARCHAR(MAX), " &
                               "[CoupaOrderOrderNo] VARCHAR(MAX), " &
                               "[__RecordIndex__] BIGINT IDENTITY(0, 1), " &
                               "[__MODIFIED__] BIT NOT NULL)"
        Using scCommand As New SqlCommand(strSQL, scConnection, stTransaction)
            scCommand.CommandTimeout = SQLTIMEOUT
            scCommand.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Create the delete source temp table in the database
    ''' </summary>
    Protected Shared Sub CreateDeleteSourceTempTable(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction)
        ' The delete table reuses the name #Source, so a bulk delete and a bulk merge cannot
        ' overlap on one connection.
        Dim strSQL As String = "CREATE TABLE [#Source] (" &
                               "[CoupaOrdersID] UNIQUEIDENTIFIER)"
        Using scCommand As New SqlCommand(strSQL, scConnection, stTransaction)
            scCommand.CommandTimeout = SQLTIMEOUT
            scCommand.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Drop the source temp table from the database
    ''' </summary>
    Protected Shared Sub DropSourceTempTable(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction)
        Dim strSQL As String = "DROP TABLE [#Source]"
        Using scCommand As New SqlCommand(strSQL, scConnection, stTransaction)
            scCommand.CommandTimeout = SQLTIMEOUT
            scCommand.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Create a data table with the schema required for merge operations
    ''' </summary>
    ''' <returns>Data table set up with the required schema</returns>
    Private Shared Function CreateBulkMergeTable() As DataTable
        ' Column order must match the indexes used by SetRowMerge. Names must match #Source,
        ' because the bulk copy maps by name.
        Dim tResult As New DataTable("CoupaOrders")
        With tResult.Columns
            .Add("CoupaOrdersID", GetType(Guid))
            .Add("OrderID", GetType(Long))
            .Add("CoupaOrderFile", GetType(String))
            .Add("CoupaOrderDownloadedDate", GetType(Date))
            .Add("CoupaOrderIsUploaded", GetType(Boolean))
            .Add("CoupaOrderUploadedDate", GetType(Date))
            .Add("CoupaOrderSiteName", GetType(String))
            .Add("CoupaOrderPayloadID", GetType(String))
            .Add("CoupaOrderOrderNo", GetType(String))
            ' Mark field that is a flag telling us if the record has been modified
            .Add(BULK_MERGE_MODIFIED_FLAG_FIELD, GetType(Boolean))
        End With
        Return tResult
    End Function

    ''' <summary>
    ''' Create a data table with the schema required for delete operations
    ''' </summary>
    ''' <returns>Data table set up with the required schema</returns>
    Private Shared Function CreateBulkDeleteTable() As DataTable
        Dim tResult As New DataTable("CoupaOrders")
        With tResult.Columns
            .Add("CoupaOrdersID", GetType(Guid))
        End With
        Return tResult
    End Function

    ''' <summary>
    ''' Load object from a scalar value
    ''' </summary>
    ''' <param name="scCommand">Command to be used to obtain scalar</param>
    ''' <returns>Scalar value obtained from command</returns>
    Protected Shared Function LoadFromScalar(ByVal scCommand As SqlCommand) As Object
        Dim objValue As Object = scCommand.ExecuteScalar()
        Return objValue
    End Function

    ''' <summary>
    ''' Load an object from a command
    ''' </summary>
    ''' <param name="scCommand">Command to be used to load object</param>
    ''' <returns>Null if no object obtained, new object otherwise</returns>
    Protected Shared Function LoadFromCommand(ByVal scCommand As SqlCommand) As DbSmsCoupaOrder
        Dim tRecord As DbSmsCoupaOrder = Nothing
        Using drReader As SqlDataReader = scCommand.ExecuteReader()
            Try
                ' Only the first row becomes an object; no row gives Nothing.
                If drReader.Read() Then
                    tRecord = New DbSmsCoupaOrder(drReader)
                End If
            Finally
                drReader.Close()
            End Try
        End Using
        Return tRecord
    End Function

    ''' <summary>
    ''' Load a list of objects from a command
    ''' </summary>
    ''' <param name="scCommand">Command to be used to load objects</param>
    ''' <returns>List of objects obtained from database</returns>
    Protected Shared Function LoadFromCommandList(ByVal scCommand As SqlCommand) As List(Of DbSmsCoupaOrder)
        Dim lstResults As New List(Of DbSmsCoupaOrder)
        Using drReader As SqlDataReader = scCommand.ExecuteReader()
            Try
                While drReader.Read()
                    lstResults.Add(New DbSmsCoupaOrder(drReader))
                End While
            Finally
                drReader.Close()
            End Try
        End Using
        Return lstResults
    End Function

    ''' <summary>
    ''' Create a new database parameter
    ''' </summary>
    ''' <param name="strName">Parameter name</param>
    ''' <param name="sdtType">Parameter type</param>
    ''' <param name="objValue">Parameter value</param>
    ''' <returns>New database parameter</returns>
    Protected Shared Function CreateParam(ByVal strName As String, ByVal sdtType As SqlDbType, ByVal objValue As Object) As SqlParameter
        Return New SqlParameter(strName, sdtType) With {.Value = objValue}
    End Function

    ''' <summary>
    ''' Create a COUNT command
    ''' </summary>
    ''' <param name="astrWhere">Where statements</param>
    ''' <param name="aspParams">Where parameters</param>
    ''' <returns>SQL Command</returns>
    Protected Shared Function CreateCount(ByVal astrWhere() As String, ByVal aspParams() As SqlParameter, ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As SqlCommand
        Dim sbCount As New StringBuilder("SELECT COUNT(*)" & vbNewLine &
                                         "FROM [CoupaOrders]")
        ' Where strings are joined exactly as in CreateSelect; with none, every row is counted.
        If (astrWhere IsNot Nothing) AndAlso (astrWhere.Length > 0) Then
            sbCount.Append(vbNewLine & "WHERE (" & String.Join(")" & vbNewLine & "AND (", astrWhere) & ")")
        End If
        Dim scCount As New SqlCommand(sbCount.ToString(), scConnection, stTransaction)
        scCount.CommandTimeout = SQLTIMEOUT
        If (aspParams IsNot Nothing) AndAlso (aspParams.Length > 0) Then
            scCount.Parameters.AddRange(aspParams)
        End If
        Return scCount
    End Function

    ''' <summary>
    ''' Create a SELECT command
    ''' </summary>
    ''' <param name="astrWhere">Where statements</param>
    ''' <param name="aspParams">Where parameters</param>
    ''' <param name="astrSort">Sort statements</param>
    ''' <returns>SQL Command</returns>
    Protected Shared Function CreateSelect(ByVal astrWhere() As String, ByVal aspParams() As SqlParameter, ByVal astrSort() As String, ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As SqlCommand
        Return CreateSelect(astrWhere, aspParams, astrSort, -1, scConnection, stTransaction)
    End Function

    ''' <summary>
    ''' Create a SELECT command
    ''' </summary>
    ''' <param name="astrWhere">Where statements</param>
    ''' <param name="aspParams">Where parameters</param>
    ''' <param name="astrSort">Sort statements</param>
    ''' <returns>SQL Command</returns>
    Protected Shared Function CreateSelect(ByVal astrWhere() As String, ByVal aspParams() As SqlParameter, ByVal astrSort() As String, ByVal intLimit As Integer, ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As SqlCommand
        Dim sbSelect As New StringBuilder
        ' A negative limit means no TOP clause; 0 gives TOP (0), which returns no rows.
        If intLimit < 0 Then
            sbSelect.Append("SELECT ")
        Else
            sbSelect.Append("SELECT TOP (" & CStr(intLimit) & ") ")
        End If
        ' This column order sets the ordinals read by the reader constructor. Keep it in step with
        ' that constructor and with EscapedSelectFields.
        sbSelect.Append("[CoupaOrdersID], [OrderID], [CoupaOrderFile], [CoupaOrderDownloadedDate], [CoupaOrderIsUploaded], [CoupaOrderUploadedDate], [CoupaOrderSiteName], [CoupaOrderPayloadID], [CoupaOrderOrderNo]" & vbNewLine &
                        "FROM [CoupaOrders]")
        If (astrWhere IsNot Nothing) AndAlso (astrWhere.Length > 0) Then
            ' Each where string is wrapped in brackets and ANDed. For example, {"a = @a", "b =
            ' @b"} becomes WHERE (a = @a) AND (b = @b). The strings are pasted in as SQL text, so
            ' values belong in aspParams.
            sbSelect.Append(vbNewLine & "WHERE (" & String.Join(")" & vbNewLine & "AND (", astrWhere) & ")")
        End If
        If (astrSort IsNot Nothing) AndAlso (astrSort.Length > 0) Then
            sbSelect.Append(vbNewLine & "ORDER BY " & String.Join(", ", astrSort))
        End If
        Dim scSelect As New SqlCommand(sbSelect.ToString(), scConnection, stTransaction)
        scSelect.CommandTimeout = SQLTIMEOUT
        ' A SqlParameter can belong to only one parameter collection, so the same array cannot be
        ' added to a second command while this one holds it.
        If (aspParams IsNot Nothing) AndAlso (aspParams.Length > 0) Then
            scSelect.Parameters.AddRange(aspParams)
        End If
        Return scSelect
    End Function

    ''' <summary>
    ''' Create an INSERT command
    ''' </summary>
    ''' <returns>SQL Command set up with all parameters</returns>
    Private Shared Function CreateInsert(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As SqlCommand
        Dim strSQL As String = "INSERT INTO [CoupaOrders] ([CoupaOrdersID], [OrderID], [CoupaOrderFile], [CoupaOrderDownloadedDate], [CoupaOrderIsUploaded], [CoupaOrderUploadedDate], [CoupaOrderSiteName], [CoupaOrderPayloadID], [CoupaOrderOrderNo])" & vbNewLine &
                               "VALUES (@CoupaOrdersID, @OrderID, @CoupaOrderFile, @CoupaOrderDownloadedDate, @CoupaOrderIsUploaded, @CoupaOrderUploadedDate, @CoupaOrderSiteName, @CoupaOrderPayloadID, @CoupaOrderOrderNo)"
        ' Parameters are added in the order SetParamsInsert fills them by index, so adding or
        ' moving one means changing both.
        Dim scCommand As New SqlCommand(strSQL, scConnection, stTransaction) With {.CommandTimeout = SQLTIMEOUT}
        With scCommand.Parameters
            .Add("@CoupaOrdersID", SqlDbType.UniqueIdentifier)
            .Add("@OrderID", SqlDbType.BigInt)
            .Add("@CoupaOrderFile", SqlDbType.NVarChar)
            .Add("@CoupaOrderDownloadedDate", SqlDbType.DateTime)
            .Add("@CoupaOrderIsUploaded", SqlDbType.Bit)
            .Add("@CoupaOrderUploadedDate", SqlDbType.DateTime)
            .Add("@CoupaOrderSiteName", SqlDbType.NVarChar)
            .Add("@CoupaOrderPayloadID", SqlDbType.NVarChar)
            .Add("@CoupaOrderOrderNo", SqlDbType.NVarChar)
        End With
        Return scCommand
    End Function

    ''' <summary>
    ''' Create an UPDATE command
    ''' </summary>
    ''' <returns>SQL Command set up with all parameters</returns>
    Private Shared Function CreateUpdate(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As SqlCommand
        ' The key is parameter 0 and appears only in WHERE, so an update can never change it.
        Dim strSQL As String = "UPDATE [CoupaOrders]" & vbNewLine &
                               "SET [OrderID] = @OrderID, [CoupaOrderFile] = @CoupaOrderFile, [CoupaOrderDownloadedDate] = @CoupaOrderDownloadedDate, [CoupaOrderIsUploaded] = @CoupaOrderIsUploaded, [CoupaOrderUploadedDate] = @CoupaOrderUploadedDate, [CoupaOrderSiteName] = @CoupaOrderSiteName, [CoupaOrderPayloadID] = @CoupaOrderPayloadID, [CoupaOrderOrderNo] = @CoupaOrderOrderNo" & vbNewLine &
                               "WHERE ([CoupaOrdersID] = @CoupaOrdersID)"
        Dim scCommand As New SqlCommand(strSQL, scConnection, stTransaction) With {.CommandTimeout = SQLTIMEOUT}
        With scCommand.Parameters
            .Add("@CoupaOrdersID", SqlDbType.UniqueIdentifier)
            .Add("@OrderID", SqlDbType.BigInt)
            .Add("@CoupaOrderFile", SqlDbType.NVarChar)
            .Add("@CoupaOrderDownloadedDate", SqlDbType.DateTime)
            .Add("@CoupaOrderIsUploaded", SqlDbType.Bit)
            .Add("@CoupaOrderUploadedDate", SqlDbType.DateTime)
            .Add("@CoupaOrderSiteName", SqlDbType.NVarChar)
            .Add("@CoupaOrderPayloadID", SqlDbType.NVarChar)
            .Add("@CoupaOrderOrderNo", SqlDbType.NVarChar)
        End With
        Return scCommand
    End Function

    ''' <summary>
    ''' Create a DELETE command
    ''' </summary>
    ''' <returns>SQL Command set up for deletes</returns>
    Private Shared Function CreateDelete(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As SqlCommand
        Dim strSQL As String = "DELETE FROM [CoupaOrders]" & vbNewLine &
                               "WHERE [CoupaOrdersID] = @CoupaOrdersID"
        Dim scCommand As New SqlCommand(strSQL, scConnection, stTransaction) With {.CommandTimeout = SQLTIMEOUT}
        With scCommand.Parameters
            .Add("@CoupaOrdersID", SqlDbType.UniqueIdentifier)
        End With
        Return scCommand
    End Function

    ''' <summary>
    ''' Create a bulk merge Sql Command
    ''' </summary>
    ''' <param name="blnInsert">Flag set when allowing inserts</param>
    ''' <param name="blnUpdate">Flag set when allowing updates</param>
    ''' <param name="blnDelete">Flag set when allowing deletions</param>
    ''' <returns>Sql command set up to do bulk merges</returns>
    Private Shared Function CreateBulkMerge(ByVal blnInsert As Boolean, ByVal blnUpdate As Boolean, ByVal blnDelete As Boolean, ByVal astrPartitionFields As String(), ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As SqlCommand
        ' MERGE pairs #Source with CoupaOrders by key. The extra IS NULL branch also pairs rows
        ' whose keys are both NULL, though a Guid field always uploads a value. Every action taken
        ' is written into @Output and returned by the final SELECT, so the reader gets one row per
        ' inserted, updated or deleted record. Matched rows that are left alone produce no row.
        Dim strSQL As String = "DECLARE @Output TABLE([__Action__] NVARCHAR(10), [__RecordIndex__] BIGINT);" & vbNewLine &
                               "MERGE INTO [CoupaOrders] AS d" & vbNewLine &
                               "USING [#Source] AS s" & vbNewLine &
                               "ON (((d.[CoupaOrdersID] IS NOT NULL AND s.[CoupaOrdersID] IS NOT NULL AND d.[CoupaOrdersID] = s.[CoupaOrdersID]) OR (d.[CoupaOrdersID] IS NULL AND s.[CoupaOrdersID] IS NULL)))" & vbNewLine
        ' If we want to force our partitioning fields' values during sync, the next block does that
        If (astrPartitionFields IsNot Nothing) AndAlso (astrPartitionFields.Length > 0) Then
            ' Partition fields narrow the match to rows that also agree on those columns. The
            ' names are bracket-escaped but are otherwise taken as given.
            strSQL &= "AND (" & String.Join(") AND (", astrPartitionFields.Select(Function(strField) "d." & EscapeSqlName(strField) & " = s." & EscapeSqlName(strField)).ToArray()) & ")" & vbNewLine
        End If
        ' Inserts ignore __MODIFIED__, so a new record with no property set is still inserted with
        ' its default values.
        If blnInsert Then
            strSQL &= "WHEN NOT MATCHED BY TARGET" & vbNewLine
            strSQL &= "    THEN INSERT ([CoupaOrdersID], [OrderID], [CoupaOrderFile], [CoupaOrderDownloadedDate], [CoupaOrderIsUploaded], [CoupaOrderUploadedDate], [CoupaOrderSiteName], [CoupaOrderPayloadID], [CoupaOrderOrderNo])" & vbNewLine
            strSQL &= "    VALUES (s.[CoupaOrdersID], s.[OrderID], s.[CoupaOrderFile], s.[CoupaOrderDownloadedDate], s.[CoupaOrderIsUploaded], s.[CoupaOrderUploadedDate], s.[CoupaOrderSiteName], s.[CoupaOrderPayloadID], s.[CoupaOrderOrderNo])" & vbNewLine
        End If
        If blnDelete Then
            ' If we want to force our partitioning fields' values during sync, the next block does that
            If (astrPartitionFields IsNot Nothing) AndAlso (astrPartitionFields.Length > 0) Then
                ' Each partition field here refers to a parameter named "@" plus the field name,
                ' which the caller must add to the returned command. BulkMerge and BulkMergeAsync
                ' both pass Nothing for the field list, so neither reaches this branch.
                strSQL &= "WHEN NOT MATCHED BY SOURCE AND (" & String.Join(") AND (", astrPartitionFields.Select(Function(strField) "d." & EscapeSqlName(strField) & " = @" & strField).ToArray()) & ")" & vbNewLine
            Else
                ' Without partition fields, every CoupaOrders row whose key is absent from #Source
                ' is deleted. A Sync with an empty list therefore removes every row in the table.
                strSQL &= "WHEN NOT MATCHED BY SOURCE" & vbNewLine
            End If
            strSQL &= "    THEN DELETE" & vbNewLine
        End If
        ' A matched row is updated only when its __MODIFIED__ is 1, which SetRowMerge fills from
        ' m_blnIsDirty. A clean matched row is neither changed nor output, so it adds nothing to
        ' the counts.
        If blnUpdate Then
            ' NOTE: Only update rows marked as modified
            strSQL &= "WHEN MATCHED AND " & EscapeSqlName(BULK_MERGE_MODIFIED_FLAG_FIELD) & " = 1" & vbNewLine
            strSQL &= "    THEN UPDATE SET d.[OrderID] = s.[OrderID], d.[CoupaOrderFile] = s.[CoupaOrderFile], d.[CoupaOrderDownloadedDate] = s.[CoupaOrderDownloadedDate], d.[CoupaOrderIsUploaded] = s.[CoupaOrderIsUploaded], d.[CoupaOrderUploadedDate] = s.[CoupaOrderUploadedDate], d.[CoupaOrderSiteName] = s.[CoupaOrderSiteName], d.[CoupaOrderPayloadID] = s.[CoupaOrderPayloadID], d.[CoupaOrderOrderNo] = s.[CoupaOrderOrderNo]" & vbNewLine
        End If
        ' $action yields INSERT, UPDATE or DELETE. __RecordIndex__ is NULL on delete rows, as
        ' those have no source row.
        strSQL &= "OUTPUT $action, s.[__RecordIndex__] INTO @Output;" & vbNewLine
        strSQL &= "SELECT * FROM @Output"
        Return New SqlCommand(strSQL, scConnection, stTransaction) With {.CommandTimeout = SQLTIMEOUT}
    End Function

    ''' <summary>
    ''' Create a bulk delete command
    ''' </summary>
    ''' <returns>Bulk delete Sql command</returns>
    Private Shared Function CreateBulkDelete(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As SqlCommand
        ' Rows are deleted through a join on the key. Keys not in the table are ignored, and a key
        ' listed twice still deletes one row, so the count is the rows actually removed.
        Dim strSQL As String = "DELETE d" & vbNewLine &
                               "FROM [CoupaOrders] d" & vbNewLine &
                               "INNER JOIN [#Source] s ON (((d.[CoupaOrdersID] IS NOT NULL AND s.[CoupaOrdersID] IS NOT NULL AND d.[CoupaOrdersID] = s.[CoupaOrdersID]) OR (d.[CoupaOrdersID] IS NULL AND s.[CoupaOrdersID] IS NULL)))"
        Return New SqlCommand(strSQL, scConnection, stTransaction) With {.CommandTimeout = SQLTIMEOUT}
    End Function

    ''' <summary>
    ''' Escape an SQL name
    ''' </summary>
    ''' <param name="strName">Name to be escaped</param>
    ''' <returns>Escaped SQL name</returns>
    Private Shared Function EscapeSqlName(ByVal strName As String) As String
        ' Doubling closing brackets keeps the name inside one bracketed identifier; for example,
        ' a]b becomes [a]]b].
        Return "[" & strName.Replace("]", "]]") & "]"
    End Function

    ''' <summary>
    ''' Load record based on unique key
    ''' </summary>
    ''' <returns>Null if not existing, object otherwise</returns>
    Public Shared Function LoadByOrderID(ByVal lngOrderID As Long, ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As DbSmsCoupaOrder
        ' Only the first row is read. If several rows share an OrderID, the one returned is up to
        ' the server, as no ORDER BY is given.
        Using scCommand As SqlCommand = CreateSelect(New String() {"[OrderID] = @OrderID"}, New SqlParameter() {CreateParam("@OrderID", SqlDbType.BigInt, lngOrderID)}, Nothing, scConnection, stTransaction)
            Return LoadFromCommand(scCommand)
        End Using
    End Function

#End Region

#Region " Structures "

    ''' <summary>
    ''' Field ordinal numbers (used for optimizing field accessing)
    ''' </summary>
    Public NotInheritable Class Ordinals

        Public FieldCoupaOrdersID As Integer
        Public FieldOrderID As Integer
        Public FieldCoupaOrderFile As Integer
        Public FieldCoupaOrderDownloadedDate As Integer
        Public FieldCoupaOrderIsUploaded As Integer
        Public FieldCoupaOrderUploadedDate As Integer
        Public FieldCoupaOrderSiteName As Integer
        Public FieldCoupaOrderPayloadID As Integer
        Public FieldCoupaOrderOrderNo As Integer

        ''' <summary>
        ''' Create a new ordinal object from an SQL data reader
        ''' </summary>
        ''' <param name="drReader">SQL Data reader</param>
        ''' <param name="strFieldPrefix">Prefix to add to all field names (for complex structures)</param>
        Public Sub New(ByVal drReader As SqlDataReader, Optional ByVal strFieldPrefix As String = Nothing)
            ' Names are lowercased but strFieldPrefix is not, so the prefix must be passed in
            ' lower case to match. A Nothing prefix adds nothing.
            Dim lstFieldNames As New List(Of String)
            For intIdx As Integer = 0 To (drReader.FieldCount - 1)
                lstFieldNames.Add(drReader.GetName(intIdx).ToLower())
            Next
            ' IndexOf returns the first match or -1, which the reader constructor treats as an
            ' absent column.
            FieldCoupaOrdersID = lstFieldNames.IndexOf((strFieldPrefix & "coupaordersid"))
            FieldOrderID = lstFieldNames.IndexOf((strFieldPrefix & "orderid"))
            FieldCoupaOrderFile = lstFieldNames.IndexOf((strFieldPrefix & "coupaorderfile"))
            FieldCoupaOrderDownloadedDate = lstFieldNames.IndexOf((strFieldPrefix & "coupaorderdownloadeddate"))
            FieldCoupaOrderIsUploaded = lstFieldNames.IndexOf((strFieldPrefix & "coupaorderisuploaded"))
            FieldCoupaOrderUploadedDate = lstFieldNames.IndexOf((strFieldPrefix & "coupaorderuploadeddate"))
            FieldCoupaOrderSiteName = lstFieldNames.IndexOf((strFieldPrefix & "coupaordersitename"))
            FieldCoupaOrderPayloadID = lstFieldNames.IndexOf((strFieldPrefix & "coupaorderpayloadid"))
            FieldCoupaOrderOrderNo = lstFieldNames.IndexOf((strFieldPrefix & "coupaorderorderno"))
        End Sub

    End Class

    ''' <summary>
    ''' Database changes caused by a save operation
    ''' </summary>
    Public Structure Changes

        ''' <summary>
        ''' Total changes
        ''' </summary>
        Public Total As Integer

        ''' <summary>
        ''' Total records inserted
        ''' </summary>
        Public Inserted As Integer

        ''' <summary>
        ''' Total records updated
        ''' </summary>
        Public Updated As Integer

        ''' <summary>
        ''' Total records deleted
        ''' </summary>
        Public Deleted As Integer

        ''' <summary>
        ''' Create a new Changes object
        ''' </summary>
        ''' <param name="intInserted">Total records inserted</param>
        ''' <param name="intUpdated">Total records updated</param>
        ''' <param name="intDeleted">Total records deleted</param>
        Public Sub New(ByVal intInserted As Integer, ByVal intUpdated As Integer, ByVal intDeleted As Integer)
            ' Total is the sum; for example, 3 inserted, 2 updated and 1 deleted give Total 6.
            Total = intInserted + intUpdated + intDeleted
            Inserted = intInserted
            Updated = intUpdated
            Deleted = intDeleted
        End Sub

    End Structure

#End Region

#Region " Async "

    ''' <summary>
    ''' Load record based on unique key
    ''' </summary>
    ''' <param name="lngOrderID">(UK)</param>
    ''' <returns>Null if not existing, object otherwise</returns>
    Public Shared Async Function LoadByOrderIDAsync(ByVal lngOrderID As Long, ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Task(Of DbSmsCoupaOrder)
        Using scCommand As SqlCommand = CreateSelect(New String() {"[OrderID] = @OrderID"}, New SqlParameter() {CreateParam("@OrderID", SqlDbType.BigInt, lngOrderID)}, Nothing, scConnection, stTransaction)
            Return Await LoadFromCommandAsync(scCommand)
        End Using
    End Function

    ''' <summary>
    ''' Get record count
    ''' </summary>
    ''' <returns>Number of records in the database</returns>
    Public Shared Async Function GetCountAsync(ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Task(Of Integer)
        Using scCommand As SqlCommand = CreateCount(Nothing, Nothing, scConnection, stTransaction)
            Return CInt(Await LoadFromScalarAsync(scCommand))
        End Using
    End Function

    ''' <summary>
    ''' Load all records
    ''' </summary>
    ''' <returns>All database records for this table, deserialized into objects</returns>
    Public Shared Async Function LoadAllAsync(ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Task(Of List(Of DbSmsCoupaOrder))
        Using scCommand As SqlCommand = CreateSelect(Nothing, Nothing, Nothing, scConnection, stTransaction)
            Return Await LoadFromCommandListAsync(scCommand)
        End Using
    End Function

    ''' <summary>
    ''' Load record based on primary key
    ''' </summary>
    ''' <param name="gCoupaOrdersID">(PK)</param>
    ''' <returns>Null if not existing, object otherwise</returns>
    Public Shared Async Function LoadByIDAsync(ByVal gCoupaOrdersID As Guid, ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Task(Of DbSmsCoupaOrder)
        Using scCommand As SqlCommand = CreateSelect(New String() {"[CoupaOrdersID] = @CoupaOrdersID"}, New SqlParameter() {CreateParam("@CoupaOrdersID", SqlDbType.UniqueIdentifier, gCoupaOrdersID)}, Nothing, scConnection, stTransaction)
            Return Await LoadFromCommandAsync(scCommand)
        End Using
    End Function

    ''' <summary>
    ''' Save a record
    ''' </summary>
    Public Async Function SaveAsync(ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Task
        ' Same rules as Save; the flags clear only after the awaited command completes.
        If m_blnIsNew Then
            ' When our object is new, we need to insert it in the database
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
    ''' Delete a record
    ''' </summary>
    Public Async Function DeleteAsync(ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Task
        If m_blnIsNew Then
            Exit Function
        End If
        Using scCommand As SqlCommand = CreateDelete(scConnection, stTransaction)
            SetParamsDelete(scCommand)
            Await scCommand.ExecuteNonQueryAsync()
        End Using
    End Function

    ''' <summary>
    ''' Save a series of records
    ''' </summary>
    ''' <param name="lstRecords">Records to be saved in the database</param>
    ''' <returns>Database updates caused by this save operation</returns>
    Public Shared Async Function SaveAsync(ByVal lstRecords As List(Of DbSmsCoupaOrder), ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Task(Of Changes)
        ' Same filter as Save(list): clean records are not sent.
        Dim ltLinkedList As New LinkedList(Of DbSmsCoupaOrder)
        For Each tRecord As DbSmsCoupaOrder In lstRecords
            If tRecord.m_blnIsNew OrElse tRecord.m_blnIsDirty Then
                ltLinkedList.AddLast(tRecord)
            End If
        Next
        ' Perform bulk changes
        Return Await BulkMergeAsync(ltLinkedList.ToArray(), True, True, False, scConnection, stTransaction)
    End Function

    ''' <summary>
    ''' Save and synchronize a series of records in the database
    ''' </summary>
    ''' <param name="lstRecords">Records to be saved in the database</param>
    ''' <returns>Database updates caused by this save operation</returns>
    ''' <remarks>
    ''' Actions performed on the database
    ''' (1) Existing records in the database but not in the provided record set are deleted
    ''' (2) Records in the database matching by primary key are updated
    ''' (3) Records in the record set not in the database are inserted
    ''' * This operation does not handle the relations of foreign keys
    ''' </remarks>
    Public Shared Async Function SyncAsync(ByVal lstRecords As List(Of DbSmsCoupaOrder), ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Task(Of Changes)
        ' Perform bulk changes
        Return Await BulkMergeAsync(lstRecords.ToArray(), True, True, True, scConnection, stTransaction)
    End Function

    ''' <summary>
    ''' Delete a series of records
    ''' </summary>
    ''' <param name="lstRecords">Records to be deleted in the database</param>
    ''' <returns>Number of rows affected by the operation</returns>
    Public Shared Async Function DeleteAsync(ByVal lstRecords As List(Of DbSmsCoupaOrder), ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Task(Of Integer)
        ' Perform bulk changes
        Return Await BulkDeleteAsync(lstRecords.ToArray(), scConnection, stTransaction)
    End Function

    ''' <summary>
    ''' Save and synchronize a number of records in the database
    ''' </summary>
    ''' <param name="atRecords">Records to be saved in the database</param>
    ''' <param name="blnInsert">Flag set to insert new records</param>
    ''' <param name="blnUpdate">Flag set to update records</param>
    ''' <param name="blnDelete">Flag set to delete old records</param>
    ''' <returns>Database updates caused by this operation</returns>
    Private Shared Async Function BulkMergeAsync(ByVal atRecords() As DbSmsCoupaOrder, ByVal blnInsert As Boolean, ByVal blnUpdate As Boolean, ByVal blnDelete As Boolean, ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As Task(Of Changes)
        ' Prepare temporary data table
        Await CreateMergeSourceTempTableAsync(scConnection, stTransaction)
        ' Same steps and failure rules as BulkMerge.
        Dim iResult As Changes
        ' VB does not allow Await inside Finally, so the drop below runs synchronously even on
        ' this async path.
        Try
            ' We first copy our records into the temporary table
            Await UploadMergeRecordsToTempAsync(atRecords, scConnection, stTransaction)
            ' Next we execute a merge operation between our table and the temporary one
            Using scMerge As SqlCommand = CreateBulkMerge(blnInsert, blnUpdate, blnDelete, Nothing, scConnection, stTransaction)
                iResult = Await ProcessMergeAsync(atRecords, scMerge, scConnection, stTransaction)
            End Using
        Finally
            ' We complete by removing the temporary table from the database
            DropSourceTempTable(scConnection, stTransaction)
        End Try
        ' Mark all records as not new and not dirty
        For Each tRecord As DbSmsCoupaOrder In atRecords
            tRecord.m_blnIsNew = False
            tRecord.m_blnIsDirty = False
        Next
        Return iResult
    End Function

    ''' <summary>
    ''' Delete multiple records using a bulk merge operation
    ''' </summary>
    ''' <param name="atRecords">Records to be deleted</param>
    ''' <param name="scConnection">Connection on which to perform the bulk delete operation</param>
    ''' <param name="stTransaction">Transaction under which the bulk delete operation performed</param>
    ''' <returns>Number of records deleted</returns>
    Private Shared Async Function BulkDeleteAsync(ByVal atRecords() As DbSmsCoupaOrder, ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As Task(Of Integer)
        ' Prepare temporary data table
        Await CreateDeleteSourceTempTableAsync(scConnection, stTransaction)
        ' The temp table is created outside the Try and dropped synchronously in Finally, for the
        ' same reason as in BulkMergeAsync.
        Dim iResult As Integer
        Try
            ' We add the primary keys to the table to be deleted
            Using dt As DataTable = CreateBulkDeleteTable()
                Dim drRow As DataRow
                For Each tRecord As DbSmsCoupaOrder In atRecords
                    drRow = dt.NewRow()
                    tRecord.SetRowDelete(drRow)
                    dt.Rows.Add(drRow)
                Next
                ' Upload our temp-table to delete to the server
                Using sbc As New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)
                    sbc.DestinationTableName = "#Source"
                    For Each dc As DataColumn In dt.Columns
                        sbc.ColumnMappings.Add(New SqlBulkCopyColumnMapping(dc.ColumnName, dc.ColumnName))
                    Next
                    ' Perform the actual upload
                    sbc.WriteToServer(dt)
                End Using
            End Using
            ' Execute the bulk delete
            Using scDelete As SqlCommand = CreateBulkDelete(scConnection, stTransaction)
                iResult = Await scDelete.ExecuteNonQueryAsync()
            End Using
        Finally
            ' Delete the source temp table to free up resources
            DropSourceTempTable(scConnection, stTransaction)
        End Try
        Return iResult
    End Function

    ''' <summary>
    ''' Process the results of a merge operation
    ''' </summary>
    ''' <param name="atRecords">Records that were merged</param>
    ''' <param name="scMerge">SQL Merge command</param>
    ''' <returns>Results obtained from processing the command</returns>
    Private Shared Async Function ProcessMergeAsync(ByVal atRecords() As DbSmsCoupaOrder, ByVal scMerge As SqlCommand, ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As Task(Of Changes)
        Dim iInserted As Integer
        Dim iUpdated As Integer
        Dim iDeleted As Integer
        Using drReader As SqlDataReader = Await scMerge.ExecuteReaderAsync()
            Try
                While Await drReader.ReadAsync()
                    Select Case CStr(drReader(0)).ToLower() ' Our action is the first field in our updated output
                        Case "insert"
                            iInserted += 1
                        Case "update"
                            iUpdated += 1
                        Case "delete"
                            iDeleted += 1
                    End Select
                End While
            Finally
                drReader.Close()
            End Try
        End Using
        Return New Changes(iInserted, iUpdated, iDeleted)
    End Function

    ''' <summary>
    ''' Upload the records to be merged into the temporary source table
    ''' </summary>
    ''' <param name="atRecords">Records to be uploaded</param>
    Private Shared Async Function UploadMergeRecordsToTempAsync(ByVal atRecords() As DbSmsCoupaOrder, ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As Task
        ' Add our objects to the DataTable
        Dim dtData As DataTable = CreateBulkMergeTable()
        Try
            Dim drRow As DataRow
            For Each tRecord As DbSmsCoupaOrder In atRecords
                drRow = dtData.NewRow()
                tRecord.SetRowMerge(drRow)
                dtData.Rows.Add(drRow)
            Next
            ' Upload our temp-table to the server
            Using sbc As New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)
                sbc.DestinationTableName = "#Source"
                ' Same name mapping as the blocking upload; the identity column is left to the
                ' server.
                For Each dc As DataColumn In dtData.Columns
                    sbc.ColumnMappings.Add(New SqlBulkCopyColumnMapping(dc.ColumnName, dc.ColumnName))
                Next
                ' Perform the actual upload
                Await sbc.WriteToServerAsync(dtData)
            End Using
        Finally
            dtData.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Create the merge source temp table in the database
    ''' </summary>
    Protected Shared Async Function CreateMergeSourceTempTableAsync(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As Task
        Dim strSQL As String = "CREATE TABLE [#Source] (" &
                               "[CoupaOrdersID] UNIQUEIDENTIFIER, " &
                               "[OrderID] BIGINT, " &
                               "[CoupaOrderFile] NVARCHAR(MAX), " &
                               "[CoupaOrderDownloadedDate] DATETIME, " &
                               "[CoupaOrderIsUploaded] BIT, " &
                               "[CoupaOrderUploadedDate] DATETIME, " &
                               "[CoupaOrderSiteName] VARCHAR(MAX), " &
                               "[CoupaOrderPayloadID] VARCHAR(MAX), " &
                               "[CoupaOrderOrderNo] VARCHAR(MAX), " &
                               "[__RecordIndex__] BIGINT IDENTITY(0, 1), " &
                               "[__MODIFIED__] BIT NOT NULL)"
        Using scCommand As New SqlCommand(strSQL, scConnection, stTransaction)
            scCommand.CommandTimeout = SQLTIMEOUT
            Await scCommand.ExecuteNonQueryAsync()
        End Using
    End Function

    ''' <summary>
    ''' Create the delete source temp table in the database
    ''' </summary>
    Protected Shared Async Function CreateDeleteSourceTempTableAsync(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As Task
        Dim strSQL As String = "CREATE TABLE [#Source] (" &
                               "[CoupaOrdersID] UNIQUEIDENTIFIER)"
        Using scCommand As New SqlCommand(strSQL, scConnection, stTransaction)
            scCommand.CommandTimeout = SQLTIMEOUT
            Await scCommand.ExecuteNonQueryAsync()
        End Using
    End Function

    ''' <summary>
    ''' Drop the source temp table from the database
    ''' </summary>
    Protected Shared Async Function DropSourceTempTableAsync(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As Task
        Dim strSQL As String = "DROP TABLE [#Source]"
        Using scCommand As New SqlCommand(strSQL, scConnection, stTransaction)
            scCommand.CommandTimeout = SQLTIMEOUT
            Await scCommand.ExecuteNonQueryAsync()
        End Using
    End Function

    ''' <summary>
    ''' Load object from a scalar value
    ''' </summary>
    ''' <param name="scCommand">Command to be used to obtain scalar</param>
    ''' <returns>Scalar value obtained from command</returns>
    Protected Shared Async Function LoadFromScalarAsync(ByVal scCommand As SqlCommand) As Task(Of Object)
        Dim objValue As Object = Await scCommand.ExecuteScalarAsync()
        Return objValue
    End Function

    ''' <summary>
    ''' Load an object from a command
    ''' </summary>
    ''' <param name="scCommand">Command to be used to load object</param>
    ''' <returns>Null if no object obtained, new object otherwise</returns>
    Protected Shared Async Function LoadFromCommandAsync(ByVal scCommand As SqlCommand) As Task(Of DbSmsCoupaOrder)
        Dim tRecord As DbSmsCoupaOrder = Nothing
        Using drReader As SqlDataReader = Await scCommand.ExecuteReaderAsync()
            Try
                If Await drReader.ReadAsync() Then
                    tRecord = New DbSmsCoupaOrder(drReader)
                End If
            Finally
                drReader.Close()
            End Try
        End Using
        Return tRecord
    End Function

    ''' <summary>
    ''' Load a list of objects from a command
    ''' </summary>
    ''' <param name="scCommand">Command to be used to load objects</param>
    ''' <returns>List of objects obtained from database</returns>
    Protected Shared Async Function LoadFromCommandListAsync(ByVal scCommand As SqlCommand) As Task(Of List(Of DbSmsCoupaOrder))
        Dim lstResults As New List(Of DbSmsCoupaOrder)
        Using drReader As SqlDataReader = Await scCommand.ExecuteReaderAsync()
            Try
                While Await drReader.ReadAsync()
                    lstResults.Add(New DbSmsCoupaOrder(drReader))
                End While
            Finally
                drReader.Close()
            End Try
        End Using
        Return lstResults
    End Function

#End Region

End Class
