' Maps one row of the [Order] table to an object that tracks its own change state, and moves such
' objects to and from SQL Server. Single-row work goes through the instance Save/Delete, which
' choose INSERT, UPDATE or DELETE from the m_blnIsNew and m_blnIsDirty flags. List work is staged
' in a session temp table [#Source] through SqlBulkCopy, then applied with one MERGE or joined
' DELETE, and the table is dropped afterward. Reading depends on the SELECT column order matching
' Ordinals, and writing depends on parameter and DataRow positions matching the order in which the
' Create* helpers add them. Option Compare Text makes the = string comparisons in this file
' case-insensitive.
Option Compare Text

Imports System.ComponentModel
Imports System.Data
Imports System.Data.SqlClient

''' <summary>
''' A record starts in one of two states. The public constructor marks it new, and the reader
''' constructor leaves both flags False. Setters raise the dirty flag, and each successful save
''' clears both flags.
''' </summary>
Public Class DbOrder
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Raised by every property setter, only when the value actually changes. RaiseEvent does
    ''' nothing when no handler is attached.
    ''' </summary>
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

#Region "Private member variable(s)"
    ''' <summary>
    ''' Primary lookup value for single-row UPDATE and DELETE, for LoadByID, and for the MERGE and
    ''' bulk-delete joins against [#Source].
    ''' </summary>
    Private m_gOrderGuid As Guid
    Private m_strOrderID As String
    Private m_gCustomerID As Guid
    Private m_dOrderDate As Date
    Private m_dOrderDeliveryDate As Date?
    Private m_dOrderActualDeliveryDate As Date?
    Private m_decOrderedQty As Decimal
    Private m_decDispatchedQty As Decimal
    Private m_decDispatchedWeight As Decimal
    Private m_gStatusID As Guid
    Private m_strOrderGrade As String
    Private m_strOrderColor As String
    Private m_intOrderPickPriority As Integer?
    Private m_intOrderLoadPriority As Integer?
    Private m_strOrderComment As String
    Private m_strOrderCOONumber As String

    ''' <summary>
    ''' True only for objects built with the public constructor. It decides INSERT over UPDATE in
    ''' Save, and it stops Delete from issuing a statement for a row never written.
    ''' </summary>
    Private m_blnIsNew As Boolean
    ''' <summary>
    ''' Set by every setter except OrderGuid. Without it, Save on a record that is not new does
    ''' nothing, and the static Save leaves the record out of the merge.
    ''' </summary>
    Private m_blnIsDirty As Boolean
#End Region

#Region "Ordinals enumeration"
    ''' <summary>
    ''' Column positions in the reader produced by CreateSelect. They must follow the SELECT list in
    ''' that method exactly, or the reader constructor assigns columns to the wrong fields.
    ''' </summary>
    Protected NotInheritable Class Ordinals
        Public Const OrderGuid As Integer = 0
        Public Const OrderID As Integer = 1
        Public Const CustomerID As Integer = 2
        Public Const OrderDate As Integer = 3
        Public Const OrderDeliveryDate As Integer = 4
        Public Const OrderActualDeliveryDate As Integer = 5
        Public Const OrderedQty As Integer = 6
        Public Const DispatchedQty As Integer = 7
        Public Const DispatchedWeight As Integer = 8
        Public Const StatusID As Integer = 9
        Public Const OrderGrade As Integer = 10
        Public Const OrderColor As Integer = 11
        Public Const OrderPickPriority As Integer = 12
        Public Const OrderLoadPriority As Integer = 13
        Public Const OrderComment As Integer = 14
        Public Const OrderCOONumber As Integer = 15

        ''' <summary>
        ''' A private constructor with NotInheritable means the class only holds constants and can
        ''' never be instantiated.
        ''' </summary>
        Private Sub New()
        End Sub
    End Class
#End Region

#Region "Changes structure"
    ''' <summary>
    ''' Counts returned by the bulk operations, built by ProcessMerge from the MERGE output rows.
    ''' </summary>
    Public Structure Changes
        Public Total As Integer
        Public Inserted As Integer
        Public Updated As Integer
        Public Deleted As Integer

        Public Sub New(
            ByVal intInserted As Integer,
            ByVal intUpdated As Integer,
            ByVal intDeleted As Integer
        )
            ' Total is fixed here and is not recomputed if the public fields are later changed.
            ' For example, New Changes(2, 3, 0) gives Total 5.
            Total = intInserted + intUpdated + intDeleted
            Inserted = intInserted
            Updated = intUpdated
            Deleted = intDeleted
        End Sub
    End Structure
#End Region

#Region "Properties"

    ''' <summary>
    ''' Unlike the other setters, this one does not mark the record dirty. Changing only the key
    ''' therefore leaves Save with nothing to do on a record that is not new, and leaves the record
    ''' out of the static Save.
    ''' </summary>
    Public Property OrderGuid As Guid
        Get
            Return m_gOrderGuid
        End Get
        Set(ByVal gNewValue As Guid)
            ' Object.Equals compares the boxed values, so equal Guids count as no change. For
            ' strings it is an exact, case-sensitive comparison that ignores Option Compare Text,
            ' so "abc" to "ABC" still counts as a change.
            If Not Object.Equals(m_gOrderGuid, gNewValue) Then
                m_gOrderGuid = gNewValue
                RaisePropertyChanged("OrderGuid")
            End If
        End Set
    End Property

    ''' <summary>
    ''' A value that differs only in case still marks the record dirty, because the comparison goes
    ''' through Object.Equals rather than the = operator.
    ''' </summary>
    Public Property OrderID As String
        Get
            Return m_strOrderID
        End Get
        Set(ByVal strNewValue As String)
            If Not Object.Equals(m_strOrderID, strNewValue) Then
                m_strOrderID = strNewValue
                m_blnIsDirty = True
                RaisePropertyChanged("OrderID")
            End If
        End Set
    End Property

    Public Property CustomerID As Guid
        Get
            Return m_gCustomerID
        End Get
        Set(ByVal gNewValue As Guid)
            If Not Object.Equals(m_gCustomerID, gNewValue) Then
                m_gCustomerID = gNewValue
                m_blnIsDirty = True
                RaisePropertyChanged("CustomerID")
            End If
        End Set
    End Property

    ''' <summary>
    ''' The default Date value is earlier than the earliest value SQL Server's DATETIME accepts. A
    ''' new record therefore needs OrderDate set before it is inserted or merged.
    ''' </summary>
    Public Property OrderDate As Date
        Get
            Return m_dOrderDate
        End Get
        Set(ByVal dNewValue As Date)
            If Not Object.Equals(m_dOrderDate, dNewValue) Then
                m_dOrderDate = dNewValue
                m_blnIsDirty = True
                RaisePropertyChanged("OrderDate")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Object.Equals treats two empty nullables as equal. Assigning Nothing to an already empty
    ''' date therefore raises no event and leaves the dirty flag alone.
    ''' </summary>
    Public Property OrderDeliveryDate As Date?
        Get
            Return m_dOrderDeliveryDate
        End Get
        Set(ByVal dNewValue As Date?)
            If Not Object.Equals(m_dOrderDeliveryDate, dNewValue) Then
                m_dOrderDeliveryDate = dNewValue
                m_blnIsDirty = True
                RaisePropertyChanged("OrderDeliveryDate")
            End If
        End Set
    End Property

    Public Property OrderActualDeliveryDate As Date?
        Get
            Return m_dOrderActualDeliveryDate
        End Get
        Set(ByVal dNewValue As Date?)
            If Not Object.Equals(m_dOrderActualDeliveryDate, dNewValue) Then
                m_dOrderActualDeliveryDate = dNewValue
                m_blnIsDirty = True
                RaisePropertyChanged("OrderActualDeliveryDate")
            End If
        End Set
    End Property

    Public Property OrderedQty As Decimal
        Get
            Return m_decOrderedQty
        End Get
        Set(ByVal decNewValue As Decimal)
            If Not Object.Equals(m_decOrderedQty, decNewValue) Then
                m_decOrderedQty = decNewValue
                m_blnIsDirty = True
                RaisePropertyChanged("OrderedQty")
            End If
        End Set
    End Property

    Public Property DispatchedQty As Decimal
        Get
            Return m_decDispatchedQty
        End Get
        Set(ByVal decNewValue As Decimal)
            If Not Object.Equals(m_decDispatchedQty, decNewValue) Then
                m_decDispatchedQty = decNewValue
                m_blnIsDirty = True
                RaisePropertyChanged("DispatchedQty")
            End If
        End Set
    End Property

    Public Property DispatchedWeight As Decimal
        Get
            Return m_decDispatchedWeight
        End Get
        Set(ByVal decNewValue As Decimal)
            If Not Object.Equals(m_decDispatchedWeight, decNewValue) Then
                m_decDispatchedWeight = decNewValue
                m_blnIsDirty = True
                RaisePropertyChanged("DispatchedWeight")
            End If
        End Set
    End Property

    Public Property StatusID As Guid
        Get
            Return m_gStatusID
        End Get
        Set(ByVal gNewValue As Guid)
            If Not Object.Equals(m_gStatusID, gNewValue) Then
                m_gStatusID = gNewValue
                m_blnIsDirty = True
                RaisePropertyChanged("StatusID")
            End If
        End Set
    End Property

    Public Property OrderGrade As String
        Get
            Return m_strOrderGrade
        End Get
        Set(ByVal strNewValue As String)
            If Not Object.Equals(m_strOrderGrade, strNewValue) Then
                m_strOrderGrade = strNewValue
                m_blnIsDirty = True
                RaisePropertyChanged("OrderGrade")
            End If
        End Set
    End Property

    Public Property OrderColor As String
        Get
            Return m_strOrderColor
        End Get
        Set(ByVal strNewValue As String)
            If Not Object.Equals(m_strOrderColor, strNewValue) Then
                m_strOrderColor = strNewValue
                m_blnIsDirty = True
                RaisePropertyChanged("OrderColor")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Nothing here becomes DBNull on every write path, and a NULL column reads back as Nothing.
    ''' </summary>
    Public Property OrderPickPriority As Integer?
        Get
            Return m_intOrderPickPriority
        End Get
        Set(ByVal intNewValue As Integer?)
            If Not Object.Equals(m_intOrderPickPriority, intNewValue) Then
                m_intOrderPickPriority = intNewValue
                m_blnIsDirty = True
                RaisePropertyChanged("OrderPickPriority")
            End If
        End Set
    End Property

    Public Property OrderLoadPriority As Integer?
        Get
            Return m_intOrderLoadPriority
        End Get
        Set(ByVal intNewValue As Integer?)
            If Not Object.Equals(m_intOrderLoadPriority, intNewValue) Then
                m_intOrderLoadPriority = intNewValue
                m_blnIsDirty = True
                RaisePropertyChanged("OrderLoadPriority")
            End If
        End Set
    End Property

    Public Property OrderComment As String
        Get
            Return m_strOrderComment
        End Get
        Set(ByVal strNewValue As String)
            If Not Object.Equals(m_strOrderComment, strNewValue) Then
                m_strOrderComment = strNewValue
                m_blnIsDirty = True
                RaisePropertyChanged("OrderComment")
            End If
        End Set
    End Property

    Public Property OrderCOONumber As String
        Get
            Return m_strOrderCOONumber
        End Get
        Set(ByVal strNewValue As String)
            If Not Object.Equals(m_strOrderCOONumber, strNewValue) Then
                m_strOrderCOONumber = strNewValue
                m_blnIsDirty = True
                RaisePropertyChanged("OrderCOONumber")
            End If
        End Set
    End Property
#End Region

#Region "Constructors"

    ''' <summary>
    ''' Generates the key on the client, so the record can be inserted or merged without reading an
    ''' identity value back from the server.
    ''' </summary>
    Public Sub New()
        m_gOrderGuid = Guid.NewGuid()
        m_blnIsNew = True
    End Sub

    ''' <summary>
    ''' Builds a clean record from the current reader row. Fields are assigned directly rather than
    ''' through the setters, so no events fire and both flags stay False.
    ''' </summary>
    Protected Sub New(ByVal drReader As SqlDataReader)
        ' These non-nullable fields are converted from Object with no DBNull check. A NULL in any
        ' of these columns makes the conversion throw, and the row cannot be loaded.
        m_gOrderGuid = drReader(Ordinals.OrderGuid)
        m_strOrderID = drReader(Ordinals.OrderID)
        m_gCustomerID = drReader(Ordinals.CustomerID)
        m_dOrderDate = drReader(Ordinals.OrderDate)
        ' An explicit DBNull test is needed because CDate cannot convert DBNull. CType(Nothing,
        ' Date?) keeps both branches of If typed as Date? so that NULL becomes an empty nullable.
        m_dOrderDeliveryDate = If(drReader.IsDBNull(Ordinals.OrderDeliveryDate), CType(Nothing, Date?), CDate(drReader(Ordinals.OrderDeliveryDate)))
        m_dOrderActualDeliveryDate = If(drReader.IsDBNull(Ordinals.OrderActualDeliveryDate), CType(Nothing, Date?), CDate(drReader(Ordinals.OrderActualDeliveryDate)))
        m_decOrderedQty = drReader(Ordinals.OrderedQty)
        m_decDispatchedQty = drReader(Ordinals.DispatchedQty)
        m_decDispatchedWeight = drReader(Ordinals.DispatchedWeight)
        m_gStatusID = drReader(Ordinals.StatusID)
        ' Only the nullable text columns are tested for DBNull. A NULL column becomes Nothing, and
        ' any other value is converted to String on assignment.
        m_strOrderGrade = If(drReader.IsDBNull(Ordinals.OrderGrade), Nothing, drReader(Ordinals.OrderGrade))
        m_strOrderColor = If(drReader.IsDBNull(Ordinals.OrderColor), Nothing, drReader(Ordinals.OrderColor))
        m_intOrderPickPriority = If(drReader.IsDBNull(Ordinals.OrderPickPriority), CType(Nothing, Integer?), CInt(drReader(Ordinals.OrderPickPriority)))
        m_intOrderLoadPriority = If(drReader.IsDBNull(Ordinals.OrderLoadPriority), CType(Nothing, Integer?), CInt(drReader(Ordinals.OrderLoadPriority)))
        m_strOrderComment = If(drReader.IsDBNull(Ordinals.OrderComment), Nothing, drReader(Ordinals.OrderComment))
        m_strOrderCOONumber = If(drReader.IsDBNull(Ordinals.OrderCOONumber), Nothing, drReader(Ordinals.OrderCOONumber))
    End Sub

#End Region

#Region "Public methods"

    ''' <summary>
    ''' Uses the literal property name as the event argument. A renamed property must have its
    ''' string updated too, or bound listeners will miss the change.
    ''' </summary>
    Protected Sub RaisePropertyChanged(ByVal strPropertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(strPropertyName))
    End Sub

    ''' <summary>
    ''' Fills parameters by position, so index n must be the nth parameter added in CreateInsert.
    ''' Reordering either method silently swaps values between columns of the same type.
    ''' </summary>
    Protected Sub SetParamsInsert(ByVal scCommand As SqlCommand)
        scCommand.Parameters(0).Value = m_gOrderGuid
        scCommand.Parameters(1).Value = m_strOrderID
        scCommand.Parameters(2).Value = m_gCustomerID
        scCommand.Parameters(3).Value = m_dOrderDate
        ' The If operator passes the value through when the nullable has one, and otherwise
        ' supplies DBNull.Value, which ADO.NET sends as SQL NULL.
        scCommand.Parameters(4).Value = If(m_dOrderDeliveryDate, DBNull.Value)
        scCommand.Parameters(5).Value = If(m_dOrderActualDeliveryDate, DBNull.Value)
        scCommand.Parameters(6).Value = m_decOrderedQty
        scCommand.Parameters(7).Value = m_decDispatchedQty
        scCommand.Parameters(8).Value = m_decDispatchedWeight
        scCommand.Parameters(9).Value = m_gStatusID
        ' Only Nothing becomes NULL, so an empty string is stored as an empty string. The merge's
        ' change test treats NULL and '' as different values.
        scCommand.Parameters(10).Value = If(m_strOrderGrade, DBNull.Value)
        scCommand.Parameters(11).Value = If(m_strOrderColor, DBNull.Value)
        scCommand.Parameters(12).Value = If(m_intOrderPickPriority, DBNull.Value)
        scCommand.Parameters(13).Value = If(m_intOrderLoadPriority, DBNull.Value)
        scCommand.Parameters(14).Value = If(m_strOrderComment, DBNull.Value)
        scCommand.Parameters(15).Value = If(m_strOrderCOONumber, DBNull.Value)
    End Sub

    Protected Sub SetParamsUpdate(ByVal scCommand As SqlCommand)
        scCommand.Parameters(0).Value = m_gOrderGuid
        scCommand.Parameters(1).Value = m_strOrderID
        scCommand.Parameters(2).Value = m_gCustomerID
        scCommand.Parameters(3).Value = m_dOrderDate
        scCommand.Parameters(4).Value = If(m_dOrderDeliveryDate, DBNull.Value)
        scCommand.Parameters(5).Value = If(m_dOrderActualDeliveryDate, DBNull.Value)
        scCommand.Parameters(6).Value = m_decOrderedQty
        scCommand.Parameters(7).Value = m_decDispatchedQty
        scCommand.Parameters(8).Value = m_decDispatchedWeight
        scCommand.Parameters(9).Value = m_gStatusID
        scCommand.Parameters(10).Value = If(m_strOrderGrade, DBNull.Value)
        scCommand.Parameters(11).Value = If(m_strOrderColor, DBNull.Value)
        scCommand.Parameters(12).Value = If(m_intOrderPickPriority, DBNull.Value)
        scCommand.Parameters(13).Value = If(m_intOrderLoadPriority, DBNull.Value)
        scCommand.Parameters(14).Value = If(m_strOrderComment, DBNull.Value)
        scCommand.Parameters(15).Value = If(m_strOrderCOONumber, DBNull.Value)
    End Sub

    ''' <summary>
    ''' Only the key is needed, because the DELETE command has a single parameter matching
    ''' [OrderGuid].
    ''' </summary>
    Protected Sub SetParamsDelete(ByVal scCommand As SqlCommand)
        scCommand.Parameters(0).Value = m_gOrderGuid
    End Sub

    ''' <summary>
    ''' Column positions follow the order of CreateBulkMergeTable. Nullable fields become DBNull in
    ''' the same way as the command parameters.
    ''' </summary>
    Protected Sub SetRowMerge(ByVal drRow As DataRow)
        drRow(0) = m_gOrderGuid
        drRow(1) = m_strOrderID
        drRow(2) = m_gCustomerID
        drRow(3) = m_dOrderDate
        drRow(4) = If(m_dOrderDeliveryDate, DBNull.Value)
        drRow(5) = If(m_dOrderActualDeliveryDate, DBNull.Value)
        drRow(6) = m_decOrderedQty
        drRow(7) = m_decDispatchedQty
        drRow(8) = m_decDispatchedWeight
        drRow(9) = m_gStatusID
        drRow(10) = If(m_strOrderGrade, DBNull.Value)
        drRow(11) = If(m_strOrderColor, DBNull.Value)
        drRow(12) = If(m_intOrderPickPriority, DBNull.Value)
        drRow(13) = If(m_intOrderLoadPriority, DBNull.Value)
        drRow(14) = If(m_strOrderComment, DBNull.Value)
        drRow(15) = If(m_strOrderCOONumber, DBNull.Value)
    End Sub

    ''' <summary>
    ''' The delete table has one column, so only the key is copied.
    ''' </summary>
    Protected Sub SetRowDelete(ByVal drRow As DataRow)
        drRow(0) = m_gOrderGuid
    End Sub

    ''' <summary>
    ''' With no filter, sort or parameters, CreateSelect returns every row of [Order] in whatever
    ''' order the server produces.
    ''' </summary>
    Public Shared Function LoadAll(ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As List(Of DbOrder)
        Using scCommand As SqlCommand = CreateSelect(Nothing, Nothing, Nothing, scConnection, stTransaction)
            Return LoadFromCommandList(scCommand)
        End Using
    End Function 'LoadAll

    ''' <summary>
    ''' Filters on the key through a typed parameter. The value is never concatenated into the SQL
    ''' text.
    ''' </summary>
    Public Shared Function LoadByID(ByVal gOrderGuid As Guid, ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As DbOrder
        Using scCommand As SqlCommand = CreateSelect(
            New String() {"[OrderGuid] = @OrderGuid"},
            New SqlParameter() {
                CreateParam("@OrderGuid", SqlDbType.UniqueIdentifier, gOrderGuid)
            },
            Nothing, scConnection, stTransaction)

            ' Returns Nothing when no row matches. If more than one row matched, only the first
            ' would be used.
            Return LoadFromCommand(scCommand)
        End Using
    End Function 'LoadByID

    ''' <summary>
    ''' Issues at most one statement. It is an INSERT for a new record, an UPDATE for a dirty loaded
    ''' record, and nothing for a clean one.
    ''' </summary>
    Public Sub Save(ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing)
        If m_blnIsNew Then
            Using scCommand As SqlCommand = CreateInsert(scConnection, stTransaction)
                SetParamsInsert(scCommand)

                ' If execution throws, the flags below are not cleared, so calling Save again
                ' retries the same statement.
                scCommand.ExecuteNonQuery()

                m_blnIsNew = False
                m_blnIsDirty = False
            End Using
        ElseIf m_blnIsDirty Then
            ' The UPDATE runs even when the values already equal the stored ones. Being dirty only
            ' records that a setter saw a change.
            Using scCommand As SqlCommand = CreateUpdate(scConnection, stTransaction)
                SetParamsUpdate(scCommand)

                scCommand.ExecuteNonQuery()

                m_blnIsNew = False
                m_blnIsDirty = False
            End Using
        End If
    End Sub 'Save

    ''' <summary>
    ''' Does nothing for a record that was never inserted. Afterward the object keeps its flags, so
    ''' a later Save on it issues an UPDATE that matches no row.
    ''' </summary>
    Public Sub Delete(ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing)
        If Not m_blnIsNew Then
            Using scCommand As SqlCommand = CreateDelete(scConnection, stTransaction)
                SetParamsDelete(scCommand)

                scCommand.ExecuteNonQuery()
            End Using
        End If
    End Sub 'Delete

    ''' <summary>
    ''' Sends only new or dirty records. Inserts and updates are allowed and deletes are not, so
    ''' table rows missing from the list are left alone.
    ''' </summary>
    Public Shared Function Save(ByVal lstRecords As List(Of DbOrder), ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Changes
        Dim llChanged As New LinkedList(Of DbOrder)
        For Each dbv As DbOrder In lstRecords
            ' The LinkedList only gathers the matching records, and it is turned into an array for
            ' BulkMerge.
            If dbv.m_blnIsNew OrElse dbv.m_blnIsDirty Then
                llChanged.AddLast(dbv)
            End If
        Next

        ' Because this goes through MERGE, a new record whose key already exists in the table is
        ' updated rather than failing as an INSERT would. An empty selection still creates, fills
        ' and drops the temp table, and returns all zeros.
        Return BulkMerge(llChanged.ToArray(), True, True, False, scConnection, stTransaction)
    End Function 'Save

    ''' <summary>
    ''' Makes [Order] match the list. Missing keys are inserted, differing rows are updated, and
    ''' with no partition fields every table row whose key is absent from the list is deleted. An
    ''' empty list therefore deletes every row. Example: the table holds A, B, C and the list holds
    ''' a changed A plus a new D. The result is Changes(1, 1, 2), Total 4.
    ''' </summary>
    Public Shared Function Sync(ByVal lstRecords As List(Of DbOrder), ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Changes
        Return BulkMerge(lstRecords.ToArray(), True, True, True, scConnection, stTransaction)
    End Function 'Sync

    ''' <summary>
    ''' Deletes the rows whose keys appear in the list and returns the number of table rows removed.
    ''' The objects' flags are not changed.
    ''' </summary>
    Public Shared Function Delete(ByVal lstRecords As List(Of DbOrder), ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Integer
        Return BulkDelete(lstRecords.ToArray(), scConnection, stTransaction)
    End Function 'Delete

    ''' <summary>
    ''' The temp table is created outside the Try. If creation fails there is nothing to drop, and
    ''' once it exists the Finally always removes it. Because the name [#Source] is fixed, the table
    ''' must not already exist on the session.
    ''' </summary>
    Private Shared Function BulkMerge(ByVal atRecords() As DbOrder, ByVal blnInsert As Boolean, ByVal blnUpdate As Boolean,
            ByVal blnDelete As Boolean, ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As Changes
        CreateMergeSourceTempTable(scConnection, stTransaction)

        Dim ccResult As Changes
        Try
            ' All records, not only the changed ones, are copied into [#Source]. The MERGE sees
            ' exactly this array.
            UploadMergeRecordsToTemp(atRecords, scConnection, stTransaction)

            Using scMerge As SqlCommand = CreateBulkMerge(blnInsert, blnUpdate, blnDelete, Nothing, scConnection, stTransaction)
                ccResult = ProcessMerge(atRecords, scMerge, scConnection, stTransaction)
            End Using
        Finally
            ' Dropping in Finally frees the name [#Source] for the next bulk call on the same
            ' connection, even when the upload or the merge throws.
            DropSourceTempTable(scConnection, stTransaction)
        End Try

        ' Reached only when the merge succeeded. Every record in the array is marked clean,
        ' including records the merge left untouched because their values already matched.
        For Each dbv As DbOrder In atRecords
            dbv.m_blnIsNew = False
            dbv.m_blnIsDirty = False
        Next

        Return ccResult
    End Function

    ''' <summary>
    ''' Follows the same create, upload, act and drop sequence as BulkMerge, but with a one-column
    ''' temp table and a joined DELETE instead of MERGE.
    ''' </summary>
    Private Shared Function BulkDelete(ByVal atRecords() As DbOrder, ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As Integer
        CreateDeleteSourceTempTable(scConnection, stTransaction)

        Try
            Dim dr As DataRow

            ' Upload delete list
            Using dt As DataTable = CreateBulkDeleteTable()
                ' One DataRow per record, each holding only the key. Duplicate keys become
                ' duplicate temp rows.
                For Each dbv As DbOrder In atRecords
                    dr = dt.NewRow()

                    dbv.SetRowDelete(dr)

                    dt.Rows.Add(dr)
                Next

                ' Passing the transaction makes the bulk copy part of the caller's transaction.
                ' This is needed because the temp table and the later DELETE run under the same
                ' transaction.
                Using sbc As New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)
                    sbc.DestinationTableName = "#Source"

                    ' Maps source to destination by column name, not position.
                    For Each dcColumn As DataColumn In dt.Columns
                        sbc.ColumnMappings.Add(New SqlBulkCopyColumnMapping(dcColumn.ColumnName, dcColumn.ColumnName))
                    Next

                    sbc.WriteToServer(dt)
                End Using
            End Using

            ' Perform bulk delete
            Using scDelete As SqlCommand = CreateBulkDelete(scConnection, stTransaction)
                ' Returns the rows affected by the joined DELETE. Keys with no matching row add
                ' nothing to the count.
                Return scDelete.ExecuteNonQuery()
            End Using
        Finally
            DropSourceTempTable(scConnection, stTransaction)
        End Try
    End Function

    ''' <summary>
    ''' Counts the MERGE output rows by action. atRecords and the row index column are not used
    ''' here, so the result is just the three tallies.
    ''' </summary>
    Private Shared Function ProcessMerge(
            ByVal atRecords() As DbOrder,
            ByVal scMerge As SqlCommand,
            ByVal scConnection As SqlConnection,
            ByVal stTransaction As SqlTransaction
        ) As Changes
        Dim intInserts As Integer, intUpdates As Integer, intDeletes As Integer

        ' The command returns the contents of @Output, one row for each row the MERGE inserted,
        ' updated or deleted.
        Using drReader As SqlDataReader = scMerge.ExecuteReader()
            Try
                Dim strAction As String
                While drReader.Read()
                    ' $action comes back in upper case. Lowercasing plus Option Compare Text makes
                    ' the matches below work in any case, and any other value is ignored.
                    strAction = CStr(drReader(0)).ToLower()
                    If strAction = "insert" Then
                        intInserts += 1
                    ElseIf strAction = "update" Then
                        intUpdates += 1
                    ElseIf strAction = "delete" Then
                        intDeletes += 1
                    End If
                End While
            Finally
                drReader.Close()
            End Try
        End Using

        ' For example, output actions INSERT, UPDATE, UPDATE give New Changes(1, 2, 0) with Total
        ' 3.
        Return New Changes(intInserts, intUpdates, intDeletes)
    End Function 'ProcessMerge

    ''' <summary>
    ''' Builds an in-memory table shaped like [#Source] without its identity column, fills one row
    ''' per record, then streams it to the server in one bulk operation.
    ''' </summary>
    Private Shared Sub UploadMergeRecordsToTemp(ByVal atRecords() As DbOrder, ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction)
        Dim dr As DataRow

        ' Upload merge list
        Using dt As DataTable = CreateBulkMergeTable()
            For Each dbv As DbOrder In atRecords
                dr = dt.NewRow()

                dbv.SetRowMerge(dr)

                dt.Rows.Add(dr)
            Next

            ' Rows go into the caller's transaction when one is given, just as the MERGE that
            ' reads them does.
            Using sbc As New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)
                sbc.DestinationTableName = "#Source"

                ' Mapping by name leaves [__RecordIndex__] unmapped, so the server numbers the
                ' uploaded rows itself.
                For Each dcColumn As DataColumn In dt.Columns
                    sbc.ColumnMappings.Add(New SqlBulkCopyColumnMapping(dcColumn.ColumnName, dcColumn.ColumnName))
                Next

                sbc.WriteToServer(dt)
            End Using
        End Using
    End Sub 'UploadMergeRecordsToTemp

#End Region

#Region "Protected methods"

    ''' <summary>
    ''' Creates the session-local staging table that the MERGE reads. Column names must match
    ''' CreateBulkMergeTable and the MERGE text. The trailing IDENTITY(0, 1) column numbers rows
    ''' from 0 and is what the OUTPUT clause returns alongside each action.
    ''' </summary>
    Protected Shared Sub CreateMergeSourceTempTable(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction)
        Using scCommand As SqlCommand = SqlCommandFactory.Create(
            "CREATE TABLE [#Source] (" &
            "[OrderGuid] UNIQUEIDENTIFIER, " &
            "[OrderID] VARCHAR(MAX), " &
            "[CustomerID] UNIQUEIDENTIFIER, " &
            "[OrderDate] DATETIME, " &
            "[OrderDeliveryDate] DATETIME, " &
            "[OrderActualDeliveryDate] DATETIME, " &
            "[OrderedQty] DECIMAL(29,9), " &
            "[DispatchedQty] DECIMAL(29,9), " &
            "[DispatchedWeight] DECIMAL(29,9), " &
            "[StatusID] UNIQUEIDENTIFIER, " &
            "[OrderGrade] NVARCHAR(MAX), " &
            "[OrderColor] NVARCHAR(MAX), " &
            "[OrderPickPriority] INT, " &
            "[OrderLoadPriority] INT, " &
            "[OrderComment] NVARCHAR(MAX), " &
            "[OrderCOONumber] NVARCHAR(MAX), " &
            "[__RecordIndex__] BIGINT IDENTITY(0, 1))", scConnection, stTransaction)

            scCommand.ExecuteNonQuery()
        End Using
    End Sub 'CreateMergeSourceTempTable

    ''' <summary>
    ''' Staging table for BulkDelete. It holds only the key column joined by CreateBulkDelete.
    ''' </summary>
    Protected Shared Sub CreateDeleteSourceTempTable(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction)
        Using scCommand As SqlCommand = SqlCommandFactory.Create(
            "CREATE TABLE [#Source] (" &
            "[OrderGuid] UNIQUEIDENTIFIER)", scConnection, stTransaction)

            scCommand.ExecuteNonQuery()
        End Using
    End Sub 'CreateDeleteSourceTempTable

    ''' <summary>
    ''' Used by both bulk paths, because both stage into the same temp table name.
    ''' </summary>
    Protected Shared Sub DropSourceTempTable(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction)
        Using scCommand As SqlCommand = SqlCommandFactory.Create("DROP TABLE [#Source]", scConnection, stTransaction)
            scCommand.ExecuteNonQuery()
        End Using
    End Sub 'DropSourceTempTable

    ''' <summary>
    ''' Columns are typed to match [#Source] so that SqlBulkCopy can convert each one. DataTable
    ''' columns accept DBNull by default, which is how NULLs reach the temp table.
    ''' </summary>
    Private Shared Function CreateBulkMergeTable() As DataTable
        Dim data As New DataTable("Order")
        With data.Columns
            .Add("OrderGuid", GetType(Guid))
            .Add("OrderID", GetType(String))
            .Add("CustomerID", GetType(Guid))
            .Add("OrderDate", GetType(Date))
            .Add("OrderDeliveryDate", GetType(Date))
            .Add("OrderActualDeliveryDate", GetType(Date))
            .Add("OrderedQty", GetType(Decimal))
            .Add("DispatchedQty", GetType(Decimal))
            .Add("DispatchedWeight", GetType(Decimal))
            .Add("StatusID", GetType(Guid))
            .Add("OrderGrade", GetType(String))
            .Add("OrderColor", GetType(String))
            .Add("OrderPickPriority", GetType(Integer))
            .Add("OrderLoadPriority", GetType(Integer))
            .Add("OrderComment", GetType(String))
            .Add("OrderCOONumber", GetType(String))

        End With
        Return data
    End Function

    ''' <summary>
    ''' Single key column matching the delete version of [#Source].
    ''' </summary>
    Private Shared Function CreateBulkDeleteTable() As DataTable
        Dim data As New DataTable("Order")
        With data.Columns
            .Add("OrderGuid", GetType(Guid))

        End With
        Return data
    End Function

    ''' <summary>
    ''' Reads at most one row. Closing the reader in Finally releases the connection for the next
    ''' command even if the reader constructor throws.
    ''' </summary>
    Protected Shared Function LoadFromCommand(ByVal scCommand As SqlCommand) As DbOrder
        Dim dbvValue As DbOrder = Nothing

        Using drReader As SqlDataReader = scCommand.ExecuteReader()
            Try
                ' The reader constructor reads the current row by position, so the command must
                ' select the columns in Ordinals order, as CreateSelect does.
                If drReader.Read() Then dbvValue = New DbOrder(drReader)
            Finally
                drReader.Close()
            End Try
        End Using

        Return dbvValue
    End Function

    ''' <summary>
    ''' Builds one object per row, each with clean flags. An empty result gives an empty list, not
    ''' Nothing.
    ''' </summary>
    Protected Shared Function LoadFromCommandList(ByVal scCommand As SqlCommand) As List(Of DbOrder)
        Dim dbvList As New List(Of DbOrder)

        Using drReader As SqlDataReader = scCommand.ExecuteReader()
            Try
                Do While drReader.Read()
                    dbvList.Add(New DbOrder(drReader))
                Loop
            Finally
                drReader.Close()
            End Try
        End Using

        Return dbvList
    End Function

    ''' <summary>
    ''' Sets type and value together so that a null-free typed parameter can be passed straight into
    ''' CreateSelect.
    ''' </summary>
    Protected Shared Function CreateParam(ByVal strName As String, ByVal sdtType As SqlDbType, ByVal objValue As Object) As SqlParameter
        Return New SqlParameter(strName, sdtType) With {
            .Value = objValue
        }
    End Function

    ''' <summary>
    ''' Each WHERE fragment and sort term is pasted into the SQL as given, so values must travel
    ''' through aspParams, never inside the fragments. The SELECT list fixes the column order that
    ''' Ordinals and the reader constructor depend on.
    ''' </summary>
    Protected Shared Function CreateSelect(ByVal astrWhere() As String, ByVal aspParams() As SqlParameter, ByVal astrSort() As String,
            ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As SqlCommand
        Dim strIntSelect As String = "SELECT [OrderGuid], [OrderID], [CustomerID], [OrderDate], [OrderDeliveryDate], [OrderActualDeliveryDate], [OrderedQty], [DispatchedQty], [DispatchedWeight], [StatusID], [OrderGrade], [OrderColor], [OrderPickPriority], [OrderLoadPriority], [OrderComment], [OrderCOONumber]" & vbNewLine & "FROM [Order]"

        ' Each fragment is wrapped in parentheses and joined with AND. For example, {"A = 1", "B =
        ' 2 OR C = 3"} gives WHERE (A = 1) AND (B = 2 OR C = 3), which keeps the OR from escaping.
        If astrWhere IsNot Nothing AndAlso astrWhere.Length > 0 Then
            strIntSelect &= vbNewLine & "WHERE (" & String.Join(")" & vbNewLine & "AND (", astrWhere) & ")"
        End If

        ' Terms are joined with commas. For example, {"[OrderDate] DESC", "[OrderID]"} gives ORDER
        ' BY [OrderDate] DESC, [OrderID].
        If astrSort IsNot Nothing AndAlso astrSort.Length > 0 Then
            strIntSelect &= vbNewLine & "ORDER BY " & String.Join(", ", astrSort)
        End If

        Dim scCommand As SqlCommand = SqlCommandFactory.Create(strIntSelect, scConnection, stTransaction)

        ' Parameters are attached only when given, so a filter that uses @names needs matching
        ' entries here.
        If aspParams IsNot Nothing AndAlso aspParams.Length > 0 Then scCommand.Parameters.AddRange(aspParams)

        Return scCommand
    End Function

    ''' <summary>
    ''' Parameters are added without values, and SetParamsInsert fills them in afterward by
    ''' position.
    ''' </summary>
    Private Shared Function CreateInsert(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As SqlCommand
        Dim scInsert As SqlCommand = SqlCommandFactory.Create(
            "INSERT INTO [Order] (" &
            "[OrderGuid], [OrderID], [CustomerID], [OrderDate], [OrderDeliveryDate], [OrderActualDeliveryDate], [OrderedQty], [DispatchedQty], [DispatchedWeight], [StatusID], [OrderGrade], [OrderColor], [OrderPickPriority], [OrderLoadPriority], [OrderComment], [OrderCOONumber])" & vbNewLine &
            "VALUES (" &
            "@OrderGuid, @OrderID, @CustomerID, @OrderDate, @OrderDeliveryDate, @OrderActualDeliveryDate, @OrderedQty, @DispatchedQty, @DispatchedWeight, @StatusID, @OrderGrade, @OrderColor, @OrderPickPriority, @OrderLoadPriority, @OrderComment, @OrderCOONumber)",
            scConnection, stTransaction)
        ' The order of these Add calls defines the indexes that SetParamsInsert writes. Keep it in
        ' step with the column list and with Ordinals.
        scInsert.Parameters.Add("@OrderGuid", SqlDbType.UniqueIdentifier)
        scInsert.Parameters.Add("@OrderID", SqlDbType.NVarChar)
        scInsert.Parameters.Add("@CustomerID", SqlDbType.UniqueIdentifier)
        scInsert.Parameters.Add("@OrderDate", SqlDbType.DateTime)
        scInsert.Parameters.Add("@OrderDeliveryDate", SqlDbType.DateTime)
        scInsert.Parameters.Add("@OrderActualDeliveryDate", SqlDbType.DateTime)
        scInsert.Parameters.Add("@OrderedQty", SqlDbType.Decimal)
        scInsert.Parameters.Add("@DispatchedQty", SqlDbType.Decimal)
        scInsert.Parameters.Add("@DispatchedWeight", SqlDbType.Decimal)
        scInsert.Parameters.Add("@StatusID", SqlDbType.UniqueIdentifier)
        scInsert.Parameters.Add("@OrderGrade", SqlDbType.NVarChar)
        scInsert.Parameters.Add("@OrderColor", SqlDbType.NVarChar)
        scInsert.Parameters.Add("@OrderPickPriority", SqlDbType.Int)
        scInsert.Parameters.Add("@OrderLoadPriority", SqlDbType.Int)
        scInsert.Parameters.Add("@OrderComment", SqlDbType.NVarChar)
        scInsert.Parameters.Add("@OrderCOONumber", SqlDbType.NVarChar)

        Return scInsert
    End Function

    ''' <summary>
    ''' Writes every non-key column on the row whose [OrderGuid] matches, whether or not each column
    ''' changed.
    ''' </summary>
    Private Shared Function CreateUpdate(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As SqlCommand
        Dim scUpdate As SqlCommand = SqlCommandFactory.Create(
            "UPDATE [Order]" & vbNewLine &
            "SET [OrderID] = @OrderID, [CustomerID] = @CustomerID, [OrderDate] = @OrderDate, [OrderDeliveryDate] = @OrderDeliveryDate, [OrderActualDeliveryDate] = @OrderActualDeliveryDate, [OrderedQty] = @OrderedQty, [DispatchedQty] = @DispatchedQty, [DispatchedWeight] = @DispatchedWeight, [StatusID] = @StatusID, [OrderGrade] = @OrderGrade, [OrderColor] = @OrderColor, [OrderPickPriority] = @OrderPickPriority, [OrderLoadPriority] = @OrderLoadPriority, [OrderComment] = @OrderComment, [OrderCOONumber] = @OrderCOONumber" & vbNewLine &
             "WHERE [OrderGuid] = @OrderGuid",
            scConnection, stTransaction)
        ' @OrderGuid is added first so that index 0 holds the key in both this command and the
        ' insert command, which lets SetParamsUpdate use the same positions as SetParamsInsert.
        scUpdate.Parameters.Add("@OrderGuid", SqlDbType.UniqueIdentifier)
        scUpdate.Parameters.Add("@OrderID", SqlDbType.NVarChar)
        scUpdate.Parameters.Add("@CustomerID", SqlDbType.UniqueIdentifier)
        scUpdate.Parameters.Add("@OrderDate", SqlDbType.DateTime)
        scUpdate.Parameters.Add("@OrderDeliveryDate", SqlDbType.DateTime)
        scUpdate.Parameters.Add("@OrderActualDeliveryDate", SqlDbType.DateTime)
        scUpdate.Parameters.Add("@OrderedQty", SqlDbType.Decimal)
        scUpdate.Parameters.Add("@DispatchedQty", SqlDbType.Decimal)
        scUpdate.Parameters.Add("@DispatchedWeight", SqlDbType.Decimal)
        scUpdate.Parameters.Add("@StatusID", SqlDbType.UniqueIdentifier)
        scUpdate.Parameters.Add("@OrderGrade", SqlDbType.NVarChar)
        scUpdate.Parameters.Add("@OrderColor", SqlDbType.NVarChar)
        scUpdate.Parameters.Add("@OrderPickPriority", SqlDbType.Int)
        scUpdate.Parameters.Add("@OrderLoadPriority", SqlDbType.Int)
        scUpdate.Parameters.Add("@OrderComment", SqlDbType.NVarChar)
        scUpdate.Parameters.Add("@OrderCOONumber", SqlDbType.NVarChar)

        Return scUpdate
    End Function

    ''' <summary>
    ''' Single-key DELETE. SetParamsDelete fills index 0.
    ''' </summary>
    Private Shared Function CreateDelete(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As SqlCommand
        Dim scDelete As SqlCommand = SqlCommandFactory.Create(
            "DELETE FROM [Order]" & vbNewLine &
            "WHERE [OrderGuid] = @OrderGuid",
            scConnection, stTransaction)
        scDelete.Parameters.Add("@OrderGuid", SqlDbType.UniqueIdentifier)

        Return scDelete
    End Function

    ''' <summary>
    ''' Builds a MERGE from [#Source] into [Order] keyed on [OrderGuid]. Each Boolean adds or omits
    ''' one WHEN clause, so the same builder serves both Save (insert and update) and Sync (insert,
    ''' update and delete).
    ''' </summary>
    Private Shared Function CreateBulkMerge(ByVal blnInsert As Boolean, ByVal blnUpdate As Boolean, ByVal blnDelete As Boolean,
            ByVal astrPartitionFields() As String, ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As SqlCommand
        Dim strIntMerge As String
        ' OUTPUT rows are collected in a table variable and returned by a final SELECT. This form
        ' stays valid even if [Order] has enabled triggers, which SQL Server refuses for a bare
        ' OUTPUT clause.
        strIntMerge = "DECLARE @Output TABLE([__Action__] NVARCHAR(10), [__RecordIndex__] BIGINT);" & vbNewLine
        strIntMerge &= "MERGE INTO [Order] AS d" & vbNewLine
        strIntMerge &= "USING [#Source] AS s" & vbNewLine
        ' Rows are matched only by key. A key appearing twice in [#Source] and matching one target
        ' row makes SQL Server reject the MERGE.
        strIntMerge &= "ON (d.[OrderGuid] = s.[OrderGuid])" & vbNewLine

        ' The callers in this class pass Nothing, so the extra equality conditions on partition
        ' columns are not added for them.
        If astrPartitionFields IsNot Nothing AndAlso astrPartitionFields.Length > 0 Then
            strIntMerge &= "AND (" & String.Join(") AND (", astrPartitionFields.Select(Function(strField As String) "d.[" & strField & "] = s.[" & strField & "]").ToArray()) & ")" & vbNewLine
        End If

        ' A source key with no table row is inserted with all sixteen columns copied from the temp
        ' row.
        If blnInsert Then
            strIntMerge &= "WHEN NOT MATCHED BY TARGET" & vbNewLine
            strIntMerge &= "    THEN INSERT ([OrderGuid], [OrderID], [CustomerID], [OrderDate], [OrderDeliveryDate], [OrderActualDeliveryDate], [OrderedQty], [DispatchedQty], [DispatchedWeight], [StatusID], [OrderGrade], [OrderColor], [OrderPickPriority], [OrderLoadPriority], [OrderComment], [OrderCOONumber])" & vbNewLine
            strIntMerge &= "    VALUES (s.[OrderGuid], s.[OrderID], s.[CustomerID], s.[OrderDate], s.[OrderDeliveryDate], s.[OrderActualDeliveryDate], s.[OrderedQty], s.[DispatchedQty], s.[DispatchedWeight], s.[StatusID], s.[OrderGrade], s.[OrderColor], s.[OrderPickPriority], s.[OrderLoadPriority], s.[OrderComment], s.[OrderCOONumber])" & vbNewLine
        End If

        ' Without partition fields, every [Order] row whose key is absent from [#Source] is
        ' deleted. This is why Sync with a short list removes everything else in the table.
        If blnDelete Then
            If astrPartitionFields IsNot Nothing AndAlso astrPartitionFields.Length > 0 Then
                strIntMerge &= "WHEN NOT MATCHED BY SOURCE AND (" & String.Join(") AND (", astrPartitionFields.Select(Function(strField As String) "d.[" & strField & "] = @" & strField).ToArray()) & ")" & vbNewLine
            Else
                strIntMerge &= "WHEN NOT MATCHED BY SOURCE" & vbNewLine
            End If
            strIntMerge &= "    THEN DELETE" & vbNewLine
        End If

        ' Updates a matched row only when at least one column differs. Rows whose values already
        ' agree produce no output row and are not counted as updated.
        If blnUpdate Then
            ' Each column uses a NULL-safe comparison: values differ unless both are non-NULL and
            ' equal, or both are NULL. For example, a stored NULL comment against an uploaded ''
            ' counts as a difference. String columns are compared under DATABASE_DEFAULT so that
            ' the temp table's collation and the target table's collation do not conflict.
            strIntMerge &= "WHEN MATCHED AND ((NOT ((d.[OrderID] IS NOT NULL AND s.[OrderID] IS NOT NULL AND d.[OrderID] COLLATE DATABASE_DEFAULT = s.[OrderID] COLLATE DATABASE_DEFAULT) OR (d.[OrderID] IS NULL AND s.[OrderID] IS NULL))) OR (NOT ((d.[CustomerID] IS NOT NULL AND s.[CustomerID] IS NOT NULL AND d.[CustomerID] = s.[CustomerID]) OR (d.[CustomerID] IS NULL AND s.[CustomerID] IS NULL))) OR (NOT ((d.[OrderDate] IS NOT NULL AND s.[OrderDate] IS NOT NULL AND d.[OrderDate] = s.[OrderDate]) OR (d.[OrderDate] IS NULL AND s.[OrderDate] IS NULL))) OR (NOT ((d.[OrderDeliveryDate] IS NOT NULL AND s.[OrderDeliveryDate] IS NOT NULL AND d.[OrderDeliveryDate] = s.[OrderDeliveryDate]) OR (d.[OrderDeliveryDate] IS NULL AND s.[OrderDeliveryDate] IS NULL))) OR (NOT ((d.[OrderActualDeliveryDate] IS NOT NULL AND s.[OrderActualDeliveryDate] IS NOT NULL AND d.[OrderActualDeliveryDate] = s.[OrderActualDeliveryDate]) OR (d.[OrderActualDeliveryDate] IS NULL AND s.[OrderActualDeliveryDate] IS NULL))) OR (NOT ((d.[OrderedQty] IS NOT NULL AND s.[OrderedQty] IS NOT NULL AND d.[OrderedQty] = s.[OrderedQty]) OR (d.[OrderedQty] IS NULL AND s.[OrderedQty] IS NULL))) OR (NOT ((d.[DispatchedQty] IS NOT NULL AND s.[DispatchedQty] IS NOT NULL AND d.[DispatchedQty] = s.[DispatchedQty]) OR (d.[DispatchedQty] IS NULL AND s.[DispatchedQty] IS NULL))) OR (NOT ((d.[DispatchedWeight] IS NOT NULL AND s.[DispatchedWeight] IS NOT NULL AND d.[DispatchedWeight] = s.[DispatchedWeight]) OR (d.[DispatchedWeight] IS NULL AND s.[DispatchedWeight] IS NULL))) OR (NOT ((d.[StatusID] IS NOT NULL AND s.[StatusID] IS NOT NULL AND d.[StatusID] = s.[StatusID]) OR (d.[StatusID] IS NULL AND s.[StatusID] IS NULL))) OR (NOT ((d.[OrderGrade] IS NOT NULL AND s.[OrderGrade] IS NOT NULL AND d.[OrderGrade] COLLATE DATABASE_DEFAULT = s.[OrderGrade] COLLATE DATABASE_DEFAULT) OR (d.[OrderGrade] IS NULL AND s.[OrderGrade] IS NULL))) OR (NOT ((d.[OrderColor] IS NOT NULL AND s.[OrderColor] IS NOT NULL AND d.[OrderColor] COLLATE DATABASE_DEFAULT = s.[OrderColor] COLLATE DATABASE_DEFAULT) OR (d.[OrderColor] IS NULL AND s.[OrderColor] IS NULL))) OR (NOT ((d.[OrderPickPriority] IS NOT NULL AND s.[OrderPickPriority] IS NOT NULL AND d.[OrderPickPriority] = s.[OrderPickPriority]) OR (d.[OrderPickPriority] IS NULL AND s.[OrderPickPriority] IS NULL))) OR (NOT ((d.[OrderLoadPriority] IS NOT NULL AND s.[OrderLoadPriority] IS NOT NULL AND d.[OrderLoadPriority] = s.[OrderLoadPriority]) OR (d.[OrderLoadPriority] IS NULL AND s.[OrderLoadPriority] IS NULL))) OR (NOT ((d.[OrderComment] IS NOT NULL AND s.[OrderComment] IS NOT NULL AND d.[OrderComment] COLLATE DATABASE_DEFAULT = s.[OrderComment] COLLATE DATABASE_DEFAULT) OR (d.[OrderComment] IS NULL AND s.[OrderComment] IS NULL))) OR (NOT ((d.[OrderCOONumber] IS NOT NULL AND s.[OrderCOONumber] IS NOT NULL AND d.[OrderCOONumber] COLLATE DATABASE_DEFAULT = s.[OrderCOONumber] COLLATE DATABASE_DEFAULT) OR (d.[OrderCOONumber] IS NULL AND s.[OrderCOONumber] IS NULL))))" & vbNewLine
            strIntMerge &= "    THEN UPDATE SET d.[OrderID] = s.[OrderID], d.[CustomerID] = s.[CustomerID], d.[OrderDate] = s.[OrderDate], d.[OrderDeliveryDate] = s.[OrderDeliveryDate], d.[OrderActualDeliveryDate] = s.[OrderActualDeliveryDate], d.[OrderedQty] = s.[OrderedQty], d.[DispatchedQty] = s.[DispatchedQty], d.[DispatchedWeight] = s.[DispatchedWeight], d.[StatusID] = s.[StatusID], d.[OrderGrade] = s.[OrderGrade], d.[OrderColor] = s.[OrderColor], d.[OrderPickPriority] = s.[OrderPickPriority], d.[OrderLoadPriority] = s.[OrderLoadPriority], d.[OrderComment] = s.[OrderComment], d.[OrderCOONumber] = s.[OrderCOONumber]" & vbNewLine
        End If

        ' $action gives INSERT, UPDATE or DELETE. For deleted rows there is no source row, so the
        ' record index is NULL.
        strIntMerge &= "OUTPUT $action, s.[__RecordIndex__] INTO @Output;" & vbNewLine

        ' This SELECT is the result set that ProcessMerge reads.
        strIntMerge &= "SELECT * FROM @Output"

        Return SqlCommandFactory.Create(strIntMerge, scConnection, stTransaction)
    End Function 'CreateBulkMerge

    ''' <summary>
    ''' Deletes each [Order] row that joins to a staged key. Duplicate staged keys still delete the
    ''' row only once.
    ''' </summary>
    Private Shared Function CreateBulkDelete(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As SqlCommand
        Return SqlCommandFactory.Create("DELETE d" & vbNewLine & "FROM [Order] d" & vbNewLine & "INNER JOIN [#Source] s ON d.[OrderGuid] = s.[OrderGuid]", scConnection, stTransaction)

    End Function 'CreateBulkDelete
#End Region

#Region "Asynchronous methods"
    ''' <summary>
    ''' Async form of CreateMergeSourceTempTable with the same column layout, which must be kept
    ''' identical.
    ''' </summary>
    Protected Shared Async Function CreateMergeSourceTempTableAsync(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As Task
        Using scCommand As SqlCommand = SqlCommandFactory.Create(
            "CREATE TABLE [#Source] (" &
            "[OrderGuid] UNIQUEIDENTIFIER, " &
            "[OrderID] VARCHAR(MAX), " &
            "[CustomerID] UNIQUEIDENTIFIER, " &
            "[OrderDate] DATETIME, " &
            "[OrderDeliveryDate] DATETIME, " &
            "[OrderActualDeliveryDate] DATETIME, " &
            "[OrderedQty] DECIMAL(29,9), " &
            "[DispatchedQty] DECIMAL(29,9), " &
            "[DispatchedWeight] DECIMAL(29,9), " &
            "[StatusID] UNIQUEIDENTIFIER, " &
            "[OrderGrade] NVARCHAR(MAX), " &
            "[OrderColor] NVARCHAR(MAX), " &
            "[OrderPickPriority] INT, " &
            "[OrderLoadPriority] INT, " &
            "[OrderComment] NVARCHAR(MAX), " &
            "[OrderCOONumber] NVARCHAR(MAX), " &
            "[__RecordIndex__] BIGINT IDENTITY(0, 1))", scConnection, stTransaction)

            Await scCommand.ExecuteNonQueryAsync()
        End Using
    End Function

    Protected Shared Async Function CreateDeleteSourceTempTableAsync(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As Task
        Using scCommand As SqlCommand = SqlCommandFactory.Create(
            "CREATE TABLE [#Source] (" &
            "[OrderGuid] UNIQUEIDENTIFIER)", scConnection, stTransaction)

            Await scCommand.ExecuteNonQueryAsync()
        End Using
    End Function

    Protected Shared Async Function DropSourceTempTableAsync(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As Task
        Using scCommand As SqlCommand = SqlCommandFactory.Create("DROP TABLE [#Source]", scConnection, stTransaction)
            Await scCommand.ExecuteNonQueryAsync()
        End Using
    End Function

    ''' <summary>
    ''' Async form of LoadFromCommand: first row only, or Nothing when the result is empty.
    ''' </summary>
    Protected Shared Async Function LoadFromCommandAsync(ByVal scCommand As SqlCommand) As Task(Of DbOrder)
        Dim dbvValue As DbOrder = Nothing

        Using drReader As SqlDataReader = Await scCommand.ExecuteReaderAsync()
            Try
                If Await drReader.ReadAsync() Then dbvValue = New DbOrder(drReader)
            Finally
                drReader.Close()
            End Try
        End Using

        Return dbvValue
    End Function

    ''' <summary>
    ''' Async form of LoadFromCommandList. Each row is still converted by the same reader
    ''' constructor.
    ''' </summary>
    Protected Shared Async Function LoadFromCommandListAsync(ByVal scCommand As SqlCommand) As Task(Of List(Of DbOrder))
        Dim dbvList As New List(Of DbOrder)

        Using drReader As SqlDataReader = Await scCommand.ExecuteReaderAsync()
            Try
                Do While Await drReader.ReadAsync()
                    dbvList.Add(New DbOrder(drReader))
                Loop
            Finally
                drReader.Close()
            End Try
        End Using

        Return dbvList
    End Function

    ''' <summary>
    ''' Returns every row of [Order] with no filter or sort, like LoadAll.
    ''' </summary>
    Public Shared Async Function LoadAllAsync(ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Task(Of List(Of DbOrder))
        Using scCommand As SqlCommand = CreateSelect(Nothing, Nothing, Nothing, scConnection, stTransaction)
            Return Await LoadFromCommandListAsync(scCommand)
        End Using
    End Function

    ''' <summary>
    ''' Same single-key lookup as LoadByID, so the result is Nothing when no row matches.
    ''' </summary>
    Public Shared Async Function LoadByIDAsync(ByVal gOrderGuid As Guid, ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Task(Of DbOrder)
        Using scCommand As SqlCommand = CreateSelect(
            New String() {"[OrderGuid] = @OrderGuid"},
            New SqlParameter() {
                CreateParam("@OrderGuid", SqlDbType.UniqueIdentifier, gOrderGuid)
            },
            Nothing, scConnection, stTransaction)

            Return Await LoadFromCommandAsync(scCommand)
        End Using
    End Function

    ''' <summary>
    ''' Same decision as Save: INSERT when new, UPDATE when dirty, otherwise nothing. The flags are
    ''' cleared only after the awaited execution completes without throwing.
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
    End Function 'SaveAsync

    ''' <summary>
    ''' Skips records never inserted and leaves the flags unchanged afterward, as Delete does.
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
    ''' Same filter as the static Save: only new or dirty records reach the merge, which inserts and
    ''' updates but never deletes.
    ''' </summary>
    Public Shared Async Function SaveAsync(ByVal lstRecords As List(Of DbOrder), ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Task(Of Changes)
        Dim llChanged As New LinkedList(Of DbOrder)
        For Each dbv As DbOrder In lstRecords
            If dbv.m_blnIsNew OrElse dbv.m_blnIsDirty Then
                llChanged.AddLast(dbv)
            End If
        Next

        Return Await BulkMergeAsync(llChanged.ToArray(), True, True, False, scConnection, stTransaction)
    End Function 'SaveAsync

    ''' <summary>
    ''' Same semantics as Sync. Any table row whose key is not in the list is deleted, so an empty
    ''' list clears the table.
    ''' </summary>
    Public Shared Async Function SyncAsync(ByVal lstRecords As List(Of DbOrder), ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Task(Of Changes)
        Return Await BulkMergeAsync(lstRecords.ToArray(), True, True, True, scConnection, stTransaction)
    End Function 'SyncAsync

    ''' <summary>
    ''' Returns the number of table rows removed. The records' flags are left unchanged.
    ''' </summary>
    Public Shared Async Function DeleteAsync(ByVal lstRecords As List(Of DbOrder), ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Task(Of Integer)
        Return Await BulkDeleteAsync(lstRecords.ToArray(), scConnection, stTransaction)
    End Function 'DeleteAsync

    ''' <summary>
    ''' Same create, upload, merge and drop sequence as BulkMerge. Only table creation and the merge
    ''' itself are awaited. The upload and the final drop call the synchronous helpers and block the
    ''' calling thread for their duration.
    ''' </summary>
    Private Shared Async Function BulkMergeAsync(ByVal atRecords() As DbOrder, ByVal blnInsert As Boolean, ByVal blnUpdate As Boolean,
            ByVal blnDelete As Boolean, ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As Task(Of Changes)
        Await CreateMergeSourceTempTableAsync(scConnection, stTransaction)

        Dim ccResult As Changes
        Try
            UploadMergeRecordsToTemp(atRecords, scConnection, stTransaction)

            Using scMerge As SqlCommand = CreateBulkMerge(blnInsert, blnUpdate, blnDelete, Nothing, scConnection, stTransaction)
                ccResult = Await ProcessMergeAsync(atRecords, scMerge, scConnection, stTransaction)
            End Using
        Finally
            ' The drop runs in Finally so that [#Source] is freed even when the upload or the
            ' merge throws.
            DropSourceTempTable(scConnection, stTransaction)
        End Try

        ' Reached only after a successful merge, at which point every record in the array is
        ' marked clean.
        For Each dbv As DbOrder In atRecords
            dbv.m_blnIsNew = False
            dbv.m_blnIsDirty = False
        Next

        Return ccResult
    End Function

    ''' <summary>
    ''' Same sequence as BulkDelete. Only table creation and the final DELETE are awaited.
    ''' </summary>
    Private Shared Async Function BulkDeleteAsync(ByVal atRecords() As DbOrder, ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As Task(Of Integer)
        Await CreateDeleteSourceTempTableAsync(scConnection, stTransaction)

        Try
            Dim dr As DataRow

            ' Upload delete list
            Using dt As DataTable = CreateBulkDeleteTable()
                For Each dbv As DbOrder In atRecords
                    dr = dt.NewRow()

                    dbv.SetRowDelete(dr)

                    dt.Rows.Add(dr)
                Next

                Using sbc As New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)
                    sbc.DestinationTableName = "#Source"

                    For Each dcColumn As DataColumn In dt.Columns
                        sbc.ColumnMappings.Add(New SqlBulkCopyColumnMapping(dcColumn.ColumnName, dcColumn.ColumnName))
                    Next

                    ' WriteToServer is the synchronous bulk copy, so the thread waits here until
                    ' all keys are staged.
                    sbc.WriteToServer(dt)
                End Using
            End Using

            ' Perform bulk delete
            Using scDelete As SqlCommand = CreateBulkDelete(scConnection, stTransaction)
                ' Returns the number of rows affected by the joined DELETE.
                Return Await scDelete.ExecuteNonQueryAsync()
            End Using
        Finally
            DropSourceTempTable(scConnection, stTransaction)
        End Try
    End Function

    ''' <summary>
    ''' Async twin of ProcessMerge, counting the output rows by action. The record array and the
    ''' index column are not read.
    ''' </summary>
    Private Shared Async Function ProcessMergeAsync(
            ByVal atRecords() As DbOrder,
            ByVal scMerge As SqlCommand,
            ByVal scConnection As SqlConnection,
            ByVal stTransaction As SqlTransaction
        ) As Task(Of Changes)
        Dim intInserts As Integer, intUpdates As Integer, intDeletes As Integer

        Using drReader As SqlDataReader = Await scMerge.ExecuteReaderAsync()
            Try
                Dim strAction As String
                While Await drReader.ReadAsync()
                    ' Same case handling as ProcessMerge. Unrecognized actions are ignored, so
                    ' Total counts only the insert, update and delete rows.
                    strAction = CStr(drReader(0)).ToLower()
                    If strAction = "insert" Then
                        intInserts += 1
                    ElseIf strAction = "update" Then
                        intUpdates += 1
                    ElseIf strAction = "delete" Then
                        intDeletes += 1
                    End If
                End While
            Finally
                drReader.Close()
            End Try
        End Using

        ' Return result
        Return New Changes(intInserts, intUpdates, intDeletes)
    End Function
#End Region

End Class
