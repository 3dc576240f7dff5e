Option Compare Text

Imports System.ComponentModel
Imports System.Data.SqlClient
Imports System.Linq
Imports System.Runtime.CompilerServices

''' <summary>
''' Each instance holds one row of vw_Sales_Orders and tracks whether it is new or changed; that
''' state decides between insert, update or skip on save. The shared methods save or sync many rows
''' through the #Source temp table and one MERGE.
''' </summary>
Public Class DbVwSalesOrders : Implements INotifyPropertyChanged

#Region "Ordinals"

    '''--------------------------------------------------------------------
    ''' <summary>Ordinal values for each field in the SELECT list.</summary>
    ''' 
    ''' <remarks>Defined in SELECT list order, based on the order they
    ''' appear in <c>sp_help</c> (i.e. in table column definition order).</remarks>
    '''--------------------------------------------------------------------
    Protected NotInheritable Class Ordinals

        ''' <summary>
        ''' These positions are shared by the SELECT list in CreateSelect, the reader constructor
        ''' and the merge DataTable. Reordering one of them without the others puts values into the
        ''' wrong fields.
        ''' </summary>
        Public Const Sales_Order As Integer = 0
        Public Const Line_Number As Integer = 1
        Public Const Product As Integer = 2
        Public Const Order_Date As Integer = 3
        Public Const Actual_Delivery_Date As Integer = 4
        Public Const Deliver_Date As Integer = 5
        Public Const Ordered_Qty As Integer = 6
        Public Const Despatched_Qty As Integer = 7
        Public Const Status As Integer = 8
        Public Const Hold_Reason As Integer = 9
        Public Const Comments As Integer = 10

        Private Sub New()
        End Sub

    End Class

#End Region

#Region "Changes"

    '''--------------------------------------------------------------------
    ''' <summary>
    ''' Record containing the counts of rows inserted, updated and deleted.
    ''' </summary>
    '''--------------------------------------------------------------------
    Public Structure Changes

        Public Total As Integer
        Public Inserted As Integer
        Public Updated As Integer
        Public Deleted As Integer

        ''' <summary>
        ''' Total is computed only here, so assigning the public count fields afterwards does not
        ''' change it. For example, New Changes(3, 2, 1) gives Total 6.
        ''' </summary>
        Public Sub New(intInserted As Integer, intUpdated As Integer, intDeleted As Integer)
            Total = intInserted + intUpdated + intDeleted
            Inserted = intInserted
            Updated = intUpdated
            Deleted = intDeleted
        End Sub

    End Structure

#End Region

#Region "Fields"

    ''' <summary>
    ''' The reader constructor writes these fields directly, which bypasses the dirty flag and
    ''' change events.
    ''' </summary>
    Private m_strSales_Order As String
    Private m_decLine_Number As Decimal?
    Private m_strProduct As String
    Private m_dOrder_Date As Date?
    Private m_dActual_Delivery_Date As Date?
    Private m_dDeliver_Date As Date?
    Private m_decOrdered_Qty As Decimal?
    Private m_decDespatched_Qty As Decimal?
    Private m_strStatus As String
    Private m_strHold_Reason As String
    Private m_strComments As String

#End Region

#Region "Properties"

    ''' <summary>
    ''' Every setter compares with Object.Equals, so assigning an equal value does not mark the
    ''' record dirty or raise PropertyChanged. Nothing compared with Nothing also counts as equal.
    ''' String comparison is ordinal and case-sensitive, so changing only letter case marks the
    ''' record dirty. Decimal comparison is by value, so 1.0 and 1.00 count as equal.
    ''' </summary>
    Public Property Sales_Order As String
        Get
            Return m_strSales_Order
        End Get
        Set(value As String)
            If Not Equals(m_strSales_Order, value) Then
                m_strSales_Order = value
                ' The field and the dirty flag are both updated before the event is raised, so
                ' handlers already see the new value.
                m_blnIsDirty = True
                RaisePropertyChanged("Sales_Order")
            End If
        End Set
    End Property

    Public Property Line_Number As Decimal?
        Get
            Return m_decLine_Number
        End Get
        Set(value As Decimal?)
            If Not Equals(m_decLine_Number, value) Then
                m_decLine_Number = value
                m_blnIsDirty = True
                RaisePropertyChanged("Line_Number")
            End If
        End Set
    End Property

    Public Property Product As String
        Get
            Return m_strProduct
        End Get
        Set(value As String)
            If Not Equals(m_strProduct, value) Then
                m_strProduct = value
                m_blnIsDirty = True
                RaisePropertyChanged("Product")
            End If
        End Set
    End Property

    Public Property Order_Date As Date?
        Get
            Return m_dOrder_Date
        End Get
        Set(value As Date?)
            If Not Equals(m_dOrder_Date, value) Then
                m_dOrder_Date = value
                m_blnIsDirty = True
                RaisePropertyChanged("Order_Date")
            End If
        End Set
    End Property

    Public Property Actual_Delivery_Date As Date?
        Get
            Return m_dActual_Delivery_Date
        End Get
        Set(value As Date?)
            If Not Equals(m_dActual_Delivery_Date, value) Then
                m_dActual_Delivery_Date = value
                m_blnIsDirty = True
                RaisePropertyChanged("Actual_Delivery_Date")
            End If
        End Set
    End Property

    Public Property Deliver_Date As Date?
        Get
            Return m_dDeliver_Date
        End Get
        Set(value As Date?)
            If Not Equals(m_dDeliver_Date, value) Then
                m_dDeliver_Date = value
                m_blnIsDirty = True
                RaisePropertyChanged("Deliver_Date")
            End If
        End Set
    End Property

    Public Property Ordered_Qty As Decimal?
        Get
            Return m_decOrdered_Qty
        End Get
        Set(value As Decimal?)
            If Not Equals(m_decOrdered_Qty, value) Then
                m_decOrdered_Qty = value
                m_blnIsDirty = True
                RaisePropertyChanged("Ordered_Qty")
            End If
        End Set
    End Property

    Public Property Despatched_Qty As Decimal?
        Get
            Return m_decDespatched_Qty
        End Get
        Set(value As Decimal?)
            If Not Equals(m_decDespatched_Qty, value) Then
                m_decDespatched_Qty = value
                m_blnIsDirty = True
                RaisePropertyChanged("Despatched_Qty")
            End If
        End Set
    End Property

    Public Property Status As String
        Get
            Return m_strStatus
        End Get
        Set(value As String)
            If Not Equals(m_strStatus, value) Then
                m_strStatus = value
                m_blnIsDirty = True
                RaisePropertyChanged("Status")
            End If
        End Set
    End Property

    Public Property Hold_Reason As String
        Get
            Return m_strHold_Reason
        End Get
        Set(value As String)
            If Not Equals(m_strHold_Reason, value) Then
                m_strHold_Reason = value
                m_blnIsDirty = True
                RaisePropertyChanged("Hold_Reason")
            End If
        End Set
    End Property

    Public Property Comments As String
        Get
            Return m_strComments
        End Get
        Set(value As String)
            If Not Equals(m_strComments, value) Then
                m_strComments = value
                m_blnIsDirty = True
                RaisePropertyChanged("Comments")
            End If
        End Set
    End Property

#End Region

#Region "AutoGenerated"

    '''--------------------------------------------------------------------
    ''' <summary>
    ''' Raised when a property on this object has been changed.
    ''' </summary>
    '''--------------------------------------------------------------------
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    '''--------------------------------------------------------------------
    ''' <summary>
    ''' Raises a <see cref="PropertyChanged"/> event for the property
    ''' specified.
    ''' </summary>
    ''' 
    ''' <param name="strPropertyName">Name of the property that changed.</param>
    '''--------------------------------------------------------------------
    Protected Sub RaisePropertyChanged(strPropertyName As String)

        ' The event is raised with this object as sender, and handlers run before the setter
        ' returns.
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(strPropertyName))

    End Sub

    '''--------------------------------------------------------------------
    ''' <summary>
    ''' Specifies whether the record must be inserted or updated.
    ''' </summary>
    '''--------------------------------------------------------------------
    Private m_blnIsNew As Boolean

    '''--------------------------------------------------------------------
    ''' <summary>
    ''' Indicates whether a property has changed.
    ''' </summary>
    '''--------------------------------------------------------------------
    Private m_blnIsDirty As Boolean

    ''' <summary>
    ''' A new object starts with every value Nothing and is inserted by its first Save.
    ''' </summary>
    Public Sub New()
        m_blnIsNew = True
    End Sub

    ''' <summary>
    ''' Fields are assigned directly, so loading raises no PropertyChanged and leaves the record
    ''' clean and not new; a later Save therefore issues an update only after a change. Columns are
    ''' read by position and must arrive in Ordinals order.
    ''' </summary>
    Protected Sub New(drReader As SqlDataReader)

        ' Populate the values from the data reader.
        m_strSales_Order = If(drReader.IsDBNull(Ordinals.Sales_Order), Nothing, CType(drReader(Ordinals.Sales_Order), System.String))
        m_decLine_Number = If(drReader.IsDBNull(Ordinals.Line_Number), CType(Nothing, System.Decimal?), CType(drReader(Ordinals.Line_Number), System.Decimal))
        m_strProduct = If(drReader.IsDBNull(Ordinals.Product), Nothing, CType(drReader(Ordinals.Product), System.String))
        m_dOrder_Date = If(drReader.IsDBNull(Ordinals.Order_Date), CType(Nothing, Date?), CType(drReader(Ordinals.Order_Date), Date))
        m_dActual_Delivery_Date = If(drReader.IsDBNull(Ordinals.Actual_Delivery_Date), CType(Nothing, Date?), CType(drReader(Ordinals.Actual_Delivery_Date), Date))
        m_dDeliver_Date = If(drReader.IsDBNull(Ordinals.Deliver_Date), CType(Nothing, Date?), CType(drReader(Ordinals.Deliver_Date), Date))
        m_decOrdered_Qty = If(drReader.IsDBNull(Ordinals.Ordered_Qty), CType(Nothing, System.Decimal?), CType(drReader(Ordinals.Ordered_Qty), System.Decimal))
        m_decDespatched_Qty = If(drReader.IsDBNull(Ordinals.Despatched_Qty), CType(Nothing, System.Decimal?), CType(drReader(Ordinals.Despatched_Qty), System.Decimal))
        m_strStatus = If(drReader.IsDBNull(Ordinals.Status), Nothing, CType(drReader(Ordinals.Status), System.String))
        m_strHold_Reason = If(drReader.IsDBNull(Ordinals.Hold_Reason), Nothing, CType(drReader(Ordinals.Hold_Reason), System.String))
        m_strComments = If(drReader.IsDBNull(Ordinals.Comments), Nothing, CType(drReader(Ordinals.Comments), System.String))

    End Sub

    '''--------------------------------------------------------------------
    ''' <summary>
    ''' Sets the parameters for an insert command, from the values in this
    ''' object instance.
    ''' </summary>
    ''' 
    ''' <param name="scCommand">SQL command to set parameters for.</param>
    '''--------------------------------------------------------------------
    Protected Sub SetParamsInsert(scCommand As SqlCommand)

        ' Parameters are addressed by position, in the order CreateInsert adds them. A Nothing
        ' string or an empty nullable is sent as DBNull.Value, and an empty string is sent as an
        ' empty string, not as NULL.
        scCommand.Parameters(0).Value = If(m_strSales_Order, DBNull.Value)
        scCommand.Parameters(1).Value = If(m_decLine_Number.HasValue, m_decLine_Number.GetValueOrDefault(), DBNull.Value)
        scCommand.Parameters(2).Value = If(m_strProduct, DBNull.Value)
        scCommand.Parameters(3).Value = If(m_dOrder_Date.HasValue, m_dOrder_Date.GetValueOrDefault(), DBNull.Value)
        scCommand.Parameters(4).Value = If(m_dActual_Delivery_Date.HasValue, m_dActual_Delivery_Date.GetValueOrDefault(), DBNull.Value)
        scCommand.Parameters(5).Value = If(m_dDeliver_Date.HasValue, m_dDeliver_Date.GetValueOrDefault(), DBNull.Value)
        scCommand.Parameters(6).Value = If(m_decOrdered_Qty.HasValue, m_decOrdered_Qty.GetValueOrDefault(), DBNull.Value)
        scCommand.Parameters(7).Value = If(m_decDespatched_Qty.HasValue, m_decDespatched_Qty.GetValueOrDefault(), DBNull.Value)
        scCommand.Parameters(8).Value = If(m_strStatus, DBNull.Value)
        scCommand.Parameters(9).Value = If(m_strHold_Reason, DBNull.Value)
        scCommand.Parameters(10).Value = If(m_strComments, DBNull.Value)
    End Sub

    '''--------------------------------------------------------------------
    ''' <summary>
    ''' Sets the parameters for an update command, from the values in this
    ''' object instance.
    ''' </summary>
    ''' 
    ''' <param name="scCommand">SQL command to set parameters for.</param>
    '''--------------------------------------------------------------------
    Protected Sub SetParamsUpdate(scCommand As SqlCommand)

        ' Positions follow the order CreateUpdate adds its parameters.
        scCommand.Parameters(0).Value = If(m_strSales_Order, DBNull.Value)
        scCommand.Parameters(1).Value = If(m_decLine_Number.HasValue, m_decLine_Number.GetValueOrDefault(), DBNull.Value)
        scCommand.Parameters(2).Value = If(m_strProduct, DBNull.Value)
        scCommand.Parameters(3).Value = If(m_dOrder_Date.HasValue, m_dOrder_Date.GetValueOrDefault(), DBNull.Value)
        scCommand.Parameters(4).Value = If(m_dActual_Delivery_Date.HasValue, m_dActual_Delivery_Date.GetValueOrDefault(), DBNull.Value)
        scCommand.Parameters(5).Value = If(m_dDeliver_Date.HasValue, m_dDeliver_Date.GetValueOrDefault(), DBNull.Value)
        scCommand.Parameters(6).Value = If(m_decOrdered_Qty.HasValue, m_decOrdered_Qty.GetValueOrDefault(), DBNull.Value)
        scCommand.Parameters(7).Value = If(m_decDespatched_Qty.HasValue, m_decDespatched_Qty.GetValueOrDefault(), DBNull.Value)
        scCommand.Parameters(8).Value = If(m_strStatus, DBNull.Value)
        scCommand.Parameters(9).Value = If(m_strHold_Reason, DBNull.Value)
        scCommand.Parameters(10).Value = If(m_strComments, DBNull.Value)
    End Sub

    '''--------------------------------------------------------------------
    ''' <summary>
    ''' Sets the parameters for a delete command, from the values in this
    ''' object instance.
    ''' </summary>
    ''' 
    ''' <param name="scCommand">SQL command to set parameters for.</param>
    '''--------------------------------------------------------------------
    Protected Sub SetParamsDelete(scCommand As SqlCommand)

    End Sub

    '''--------------------------------------------------------------------
    ''' <summary>
    ''' Sets the values in a DataRow from the ones in this object instance.
    ''' </summary>
    ''' 
    ''' <param name="drRow">Row to set values in.</param>
    '''--------------------------------------------------------------------
    Protected Sub SetRowMerge(drRow As DataRow)

        ' Missing values are written as DBNull.Value, which the bulk copy sends as NULL. The
        ' Ordinals indices double as column positions in the table from CreateBulkMergeTable.
        drRow(Ordinals.Sales_Order) = If(m_strSales_Order, DBNull.Value)
        drRow(Ordinals.Line_Number) = If(m_decLine_Number.HasValue, m_decLine_Number.GetValueOrDefault(), DBNull.Value)
        drRow(Ordinals.Product) = If(m_strProduct, DBNull.Value)
        drRow(Ordinals.Order_Date) = If(m_dOrder_Date.HasValue, m_dOrder_Date.GetValueOrDefault(), DBNull.Value)
        drRow(Ordinals.Actual_Delivery_Date) = If(m_dActual_Delivery_Date.HasValue, m_dActual_Delivery_Date.GetValueOrDefault(), DBNull.Value)
        drRow(Ordinals.Deliver_Date) = If(m_dDeliver_Date.HasValue, m_dDeliver_Date.GetValueOrDefault(), DBNull.Value)
        drRow(Ordinals.Ordered_Qty) = If(m_decOrdered_Qty.HasValue, m_decOrdered_Qty.GetValueOrDefault(), DBNull.Value)
        drRow(Ordinals.Despatched_Qty) = If(m_decDespatched_Qty.HasValue, m_decDespatched_Qty.GetValueOrDefault(), DBNull.Value)
        drRow(Ordinals.Status) = If(m_strStatus, DBNull.Value)
        drRow(Ordinals.Hold_Reason) = If(m_strHold_Reason, DBNull.Value)
        drRow(Ordinals.Comments) = If(m_strComments, DBNull.Value)
    End Sub

    '''--------------------------------------------------------------------
    ''' <summary>
    ''' Sets the values in a DataRow from the ones in this object instance.
    ''' </summary>
    ''' 
    ''' <param name="drRow">Row to set values in.</param>
    '''--------------------------------------------------------------------
    Protected Sub SetRowDelete(drRow As DataRow)

    End Sub

    '''--------------------------------------------------------------------
    ''' <summary>
    ''' Loads all objects.
    ''' </summary>
    ''' 
    ''' <param name="scConnection">SQL connection.</param>
    ''' <param name="stTransaction">SQL transaction (optional).</param>
    ''' <returns>List of objects.</returns>
    '''--------------------------------------------------------------------
    Public Shared Function LoadAll(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As List(Of DbVwSalesOrders)

        ' With no WHERE and no ORDER BY the whole view is read, and SQL Server then guarantees no
        ' row order.
        Using scCommand As SqlCommand = CreateSelect(Nothing, Nothing, Nothing, scConnection, stTransaction)
            Return LoadFromCommandList(scCommand)
        End Using

    End Function

    '''--------------------------------------------------------------------
    ''' <summary>
    ''' Saves the record to the database.
    ''' </summary>
    ''' 
    ''' <param name="scConnection">SQL connection.</param>
    ''' <param name="stTransaction">SQL transaction (optional).</param>
    '''--------------------------------------------------------------------
    Public Sub Save(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing)

        ' A new record is inserted even if no property was changed. A loaded, unchanged record
        ' causes no round trip.
        If m_blnIsNew Then

            Using scCommand As SqlCommand = CreateInsert(scConnection, stTransaction)

                SetParamsInsert(scCommand)
                scCommand.ExecuteNonQuery()

                ' The flags are cleared only after the command returns without error. If it
                ' throws, the record stays new or dirty, so it can be saved again.
                m_blnIsNew = False
                m_blnIsDirty = False

            End Using

        ElseIf m_blnIsDirty Then

            Using scCommand As SqlCommand = CreateUpdate(scConnection, stTransaction)

                SetParamsUpdate(scCommand)
                scCommand.ExecuteNonQuery()

                m_blnIsNew = False
                m_blnIsDirty = False

            End Using

        End If

    End Sub

    '''--------------------------------------------------------------------
    ''' <summary>
    ''' Deletes the record from the database.
    ''' </summary>
    ''' 
    ''' <param name="scConnection">SQL connection.</param>
    ''' <param name="stTransaction">SQL transaction (optional).</param>
    '''--------------------------------------------------------------------
    Public Sub Delete(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing)

        ' A record that was never stored has nothing to delete, so the server is not contacted.
        If m_blnIsNew Then
            Exit Sub
        End If

        Using scCommand As SqlCommand = CreateDelete(scConnection, stTransaction)

            SetParamsDelete(scCommand)
            scCommand.ExecuteNonQuery()

        End Using

    End Sub

    '''--------------------------------------------------------------------
    ''' <summary>
    ''' Saves the objects to the database.
    ''' </summary>
    ''' 
    ''' <param name="lstRecords">List of objects to save.</param>
    ''' <param name="scConnection">SQL connection.</param>
    ''' <param name="stTransaction">SQL transaction (optional).</param>
    '''--------------------------------------------------------------------
    Public Shared Function Save(lstRecords As List(Of DbVwSalesOrders), scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Changes

        ' The records are collected in their original order, and that order sets their upload
        ' order.
        Dim lnkRecords As New LinkedList(Of DbVwSalesOrders)

        For Each objRecord As DbVwSalesOrders In lstRecords
            ' Clean records already loaded from the database are skipped. An empty selection still
            ' creates, merges and drops #Source.
            If objRecord.m_blnIsNew OrElse objRecord.m_blnIsDirty Then
                lnkRecords.AddLast(objRecord)
            End If
        Next

        ' Only new or changed records are uploaded, so deletion must stay off here. With deletion
        ' on, every clean row left out of #Source would be treated as missing.
        Return BulkMerge(lnkRecords.ToArray(), True, True, False, scConnection, stTransaction)

    End Function

    '''--------------------------------------------------------------------
    ''' <summary>
    ''' Synchronises the database table with the objects specified. Objects
    ''' not passed in but present in the the database will be deleted.
    ''' </summary>
    ''' 
    ''' <param name="lstRecords">List of objects to save.</param>
    ''' <param name="scConnection">SQL connection.</param>
    ''' <param name="stTransaction">SQL transaction (optional).</param>
    '''--------------------------------------------------------------------
    Public Shared Function Sync(lstRecords As List(Of DbVwSalesOrders), scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Changes

        ' Every record is uploaded, clean ones included. With deletion on, any target row that has
        ' no match in #Source falls under WHEN NOT MATCHED BY SOURCE.
        Return BulkMerge(lstRecords.ToArray(), True, True, True, scConnection, stTransaction)

    End Function

    '''--------------------------------------------------------------------
    ''' <summary>
    ''' Deletes the objects from the database.
    ''' </summary>
    ''' 
    ''' <param name="lstRecords">List of objects to delete.</param>
    ''' <param name="scConnection">SQL connection.</param>
    ''' <param name="stTransaction">SQL transaction (optional).</param>
    '''--------------------------------------------------------------------
    Public Shared Function Delete(lstRecords As List(Of DbVwSalesOrders), scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Integer

        Return BulkDelete(lstRecords.ToArray(), scConnection, stTransaction)

    End Function

    '''--------------------------------------------------------------------
    ''' <summary>
    ''' Merges records into the database.
    ''' </summary>
    ''' 
    ''' <param name="atRecords">Source records.</param>
    ''' <param name="blnInsert">Whether to insert new records.</param>
    ''' <param name="blnUpdate">Whether to update existing records.</param>
    ''' <param name="blnDelete">Whether to delete missing records.</param>
    ''' <param name="scConnection">SQL connection.</param>
    ''' <param name="stTransaction">SQL transaction.</param>
    '''--------------------------------------------------------------------
    Private Shared Function BulkMerge(atRecords() As DbVwSalesOrders, _
                                      blnInsert As Boolean, _
                                      blnUpdate As Boolean, _
                                      blnDelete As Boolean, _
                                      scConnection As SqlConnection, _
                                      stTransaction As SqlTransaction) As Changes

        ' The table is created before the Try, so the Finally drop runs only once the table
        ' exists. Every bulk operation here uses the name #Source, so only one can run on a
        ' connection at a time. A second one started while #Source exists fails at CREATE TABLE.
        CreateMergeSourceTempTable(scConnection, stTransaction)

        Dim chMerge As Changes

        ' If anything in here throws, the Finally still drops the temp table before the exception
        ' leaves this method.
        Try

            UploadMergeRecordsToTemp(atRecords, scConnection, stTransaction)

            Using scBulkMerge As SqlCommand = CreateBulkMerge(blnInsert, blnUpdate, blnDelete, Nothing, scConnection, stTransaction)

                chMerge = ProcessMerge(atRecords, scBulkMerge, scConnection, stTransaction)

            End Using

        Finally

            ' The drop runs on success and on failure. A #Source left on the connection would make
            ' the next CREATE TABLE [#Source] fail.
            DropSourceTempTable(scConnection, stTransaction)

        End Try

        ' This loop is reached only if the upload and the merge both succeeded. After an exception
        ' the flags keep their values, so the same records are picked up again by a later Save.
        ' For Sync, every record passed in, including unchanged ones, ends up clean.
        For Each objRecord As DbVwSalesOrders In atRecords
            objRecord.m_blnIsNew = False
            objRecord.m_blnIsDirty = False
        Next

        Return chMerge

    End Function

    '''--------------------------------------------------------------------
    ''' <summary>
    ''' Deletes records from the database.
    ''' </summary>
    ''' 
    ''' <param name="atRecords">Records to delete.</param>
    ''' <param name="scConnection">SQL connection.</param>
    ''' <param name="stTransaction">SQL transaction.</param>
    '''--------------------------------------------------------------------
    Private Shared Function BulkDelete(atRecords() As DbVwSalesOrders, _
                                       scConnection As SqlConnection, _
                                       stTransaction As SqlTransaction) As Integer

        CreateDeleteSourceTempTable(scConnection, stTransaction)

        ' The Try starts only after the table exists, so the Finally drop never targets a table
        ' that was not created.
        Try

            Using dtRecords As DataTable = CreateBulkDeleteTable()

                For Each objRecord As DbVwSalesOrders In atRecords
                    Dim drRow As DataRow = dtRecords.NewRow()
                    objRecord.SetRowDelete(drRow)
                    dtRecords.Rows.Add(drRow)
                Next

                Using sbcMerge As New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)

                    sbcMerge.DestinationTableName = "#Source"

                    For Each dcColumn As DataColumn In dtRecords.Columns
                        sbcMerge.ColumnMappings.Add(New SqlBulkCopyColumnMapping(dcColumn.ColumnName, dcColumn.ColumnName))
                    Next

                    sbcMerge.WriteToServer(dtRecords)

                End Using

            End Using

            Using scCommand As SqlCommand = CreateBulkDelete(scConnection, stTransaction)

                ' The result is the number of rows the server reports as affected.
                Return scCommand.ExecuteNonQuery()

            End Using

        Finally

            DropSourceTempTable(scConnection, stTransaction)

        End Try

    End Function

    '''--------------------------------------------------------------------
    ''' <summary>
    ''' Executes a merge command and returns the changes.
    ''' </summary>
    ''' 
    ''' <param name="atRecords">Records to merge.</param>
    ''' <param name="scMerge">Merge command.</param>
    ''' <param name="scConnection">SQL connection.</param>
    ''' <param name="stTransaction">SQL transaction.</param>
    ''' <returns>Changes.</returns>
    '''--------------------------------------------------------------------
    Private Shared Function ProcessMerge(atRecords() As DbVwSalesOrders, scMerge As SqlCommand, scConnection As SqlConnection, stTransaction As SqlTransaction) As Changes

        ' Each counter starts at zero and is incremented once per output row.
        Dim intInserted As Integer
        Dim intUpdated As Integer
        Dim intDeleted As Integer

        Using drChanges As SqlDataReader = scMerge.ExecuteReader()

            Try

                While drChanges.Read()

                    ' $action yields upper-case names, and lower-casing makes the match
                    ' independent of case. Any other value is ignored.
                    Select Case CType(drChanges(0), System.String).ToLower()

                        Case "insert"
                            intInserted += 1

                        Case "update"
                            intUpdated += 1

                        Case "delete"
                            intDeleted += 1

                    End Select

                End While

            Finally

                drChanges.Close()

            End Try

        End Using

        ' Total is the sum of the three counts. For example, 4 inserts and 1 update give Total 5.
        Return New Changes(intInserted, intUpdated, intDeleted)

    End Function

    '''--------------------------------------------------------------------
    ''' <summary>
    ''' Uploads records to be merged to the temp table.
    ''' </summary>
    ''' 
    ''' <param name="atRecords">Records to upload.</param>
    ''' <param name="scConnection">SQL connection.</param>
    ''' <param name="stTransaction">SQL transaction.</param>
    '''--------------------------------------------------------------------
    Private Shared Sub UploadMergeRecordsToTemp(atRecords() As DbVwSalesOrders, scConnection As SqlConnection, stTransaction As SqlTransaction)

        ' One DataRow is added per record, in array order, so the n-th record receives
        ' __RecordIndex__ n-1.
        Using dtRecords As DataTable = CreateBulkMergeTable()

            For Each objRecord As DbVwSalesOrders In atRecords
                Dim drRow As DataRow = dtRecords.NewRow()
                objRecord.SetRowMerge(drRow)
                dtRecords.Rows.Add(drRow)
            Next

            ' The same connection and transaction as the merge are used, so the bulk copy writes
            ' into this session's #Source. When a transaction is open on the connection, it must
            ' also be passed here.
            Using sbcMerge As New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)

                sbcMerge.DestinationTableName = "#Source"

                ' Columns are mapped by name because #Source has an extra identity column that the
                ' DataTable lacks. Mapping by position would shift values by one column. With the
                ' default options the server generates the identity values.
                For Each dcColumn As DataColumn In dtRecords.Columns
                    sbcMerge.ColumnMappings.Add(New SqlBulkCopyColumnMapping(dcColumn.ColumnName, dcColumn.ColumnName))
                Next

                sbcMerge.WriteToServer(dtRecords)

            End Using

        End Using

    End Sub

    '''--------------------------------------------------------------------
    ''' <summary>
    ''' Creates the temporary table that records to be merged will be uploaded
    ''' to for merging.
    ''' </summary>
    ''' 
    ''' <param name="scConnection">SQL connection.</param>
    ''' <param name="stTransaction">SQL transaction (optional).</param>
    '''--------------------------------------------------------------------
    Protected Shared Sub CreateMergeSourceTempTable(scConnection As SqlConnection, stTransaction As SqlTransaction)

        ' #Source is a session temp table, so it is visible only on this connection, and every
        ' later step must use the same open connection. [__RecordIndex__] is not in the upload
        ' DataTable, so the server numbers rows itself from 0 upward; uploading three records
        ' gives 0, 1 and 2. DECIMAL(29,9) keeps at most 20 digits before the decimal point and 9
        ' after it. DATE columns keep no time of day.
        Using scCommand As SqlCommand = SqlCommandFactory.Create("CREATE TABLE [#Source] ([Sales Order] VARCHAR(MAX), [Line Number] DECIMAL(29,9), [Product] VARCHAR(MAX), [Order Date] DATE, [Actual Delivery Date] DATE, [Deliver Date] DATE, [Ordered Qty] DECIMAL(29,9), [Despatched Qty] DECIMAL(29,9), [Status] VARCHAR(MAX), [Hold Reason] VARCHAR(MAX), [Comments] VARCHAR(MAX), [__RecordIndex__] BIGINT IDENTITY(0, 1))", scConnection, stTransaction)

            scCommand.ExecuteNonQuery()

        End Using

    End Sub

    '''--------------------------------------------------------------------
    ''' <summary>
    ''' Creates the temporary table that records to be merged will be uploaded
    ''' to for deleting.
    ''' </summary>
    ''' 
    ''' <param name="scConnection">SQL connection.</param>
    ''' <param name="stTransaction">SQL transaction (optional).</param>
    '''--------------------------------------------------------------------
    Protected Shared Sub CreateDeleteSourceTempTable(scConnection As SqlConnection, stTransaction As SqlTransaction)

        Using scCommand As SqlCommand = SqlCommandFactory.Create("CREATE TABLE [#Source] ()", scConnection, stTransaction)

            scCommand.ExecuteNonQuery()

        End Using

    End Sub

    '''--------------------------------------------------------------------
    ''' <summary>
    ''' Drops the source temporary table.
    ''' </summary>
    ''' 
    ''' <param name="scConnection">SQL connection.</param>
    ''' <param name="stTransaction">SQL transaction (optional).</param>
    '''--------------------------------------------------------------------
    Protected Shared Sub DropSourceTempTable(scConnection As SqlConnection, stTransaction As SqlTransaction)

        ' The drop has no existence check, so it fails if #Source is absent.
        Using scCommand As SqlCommand = SqlCommandFactory.Create("DROP TABLE [#Source]", scConnection, stTransaction)

            scCommand.ExecuteNonQuery()

        End Using

    End Sub

    '''--------------------------------------------------------------------
    ''' <summary>
    ''' Creates a DataTable appropriate for loading records into for the
    ''' purposes of merge.
    ''' </summary>
    ''' 
    ''' <returns>DataTable to load.</returns>
    '''--------------------------------------------------------------------
    Private Shared Function CreateBulkMergeTable() As DataTable

        ' The column names must match the #Source column names exactly, because the bulk copy maps
        ' them by name. The column order must follow Ordinals, because SetRowMerge writes by
        ' index.
        Dim dtTable As New DataTable("vw_Sales_Orders")

        dtTable.Columns.Add("Sales Order", GetType(System.String))
        dtTable.Columns.Add("Line Number", GetType(System.Decimal))
        dtTable.Columns.Add("Product", GetType(System.String))
        dtTable.Columns.Add("Order Date", GetType(Date))
        dtTable.Columns.Add("Actual Delivery Date", GetType(Date))
        dtTable.Columns.Add("Deliver Date", GetType(Date))
        dtTable.Columns.Add("Ordered Qty", GetType(System.Decimal))
        dtTable.Columns.Add("Despatched Qty", GetType(System.Decimal))
        dtTable.Columns.Add("Status", GetType(System.String))
        dtTable.Columns.Add("Hold Reason", GetType(System.String))
        dtTable.Columns.Add("Comments", GetType(System.String))

        Return dtTable

    End Function

    '''--------------------------------------------------------------------
    ''' <summary>
    ''' Creates a DataTable appropriate for loading records into for the
    ''' purposes of deletion.
    ''' </summary>
    ''' 
    ''' <returns>DataTable to load.</returns>
    '''--------------------------------------------------------------------
    Private Shared Function CreateBulkDeleteTable() As DataTable

        Return New DataTable("vw_Sales_Orders")

    End Function

    '''--------------------------------------------------------------------
    ''' <summary>
    ''' Reads zero or one records from a command into objects.
    ''' </summary>
    ''' 
    ''' <param name="scCommand">Command to load from.</param>
    ''' <returns>Object or Nothing.</returns>
    '''--------------------------------------------------------------------
    Protected Shared Function LoadFromCommand(scCommand As SqlCommand) As DbVwSalesOrders

        ' With no rows the result stays Nothing.
        Dim objRecord As DbVwSalesOrders = Nothing

        Using drReader As SqlDataReader = scCommand.ExecuteReader()

            Try

                ' Only the first row is read; any further rows are discarded when the reader
                ' closes.
                If drReader.Read() Then
                    objRecord = New DbVwSalesOrders(drReader)
                End If

            Finally

                drReader.Close()

            End Try

        End Using

        Return objRecord

    End Function

    '''--------------------------------------------------------------------
    ''' <summary>
    ''' Reads zero or more records from a command into objects.
    ''' </summary>
    ''' 
    ''' <param name="scCommand">Command to load from.</param>
    ''' <returns>List of objects.</returns>
    '''--------------------------------------------------------------------
    Protected Shared Function LoadFromCommandList(scCommand As SqlCommand) As List(Of DbVwSalesOrders)

        ' An empty result gives an empty list, never Nothing.
        Dim lstRecords As New List(Of DbVwSalesOrders)

        Using drReader As SqlDataReader = scCommand.ExecuteReader()

            Try

                While drReader.Read()
                    lstRecords.Add(New DbVwSalesOrders(drReader))
                End While

            Finally

                drReader.Close()

            End Try

        End Using

        Return lstRecords

    End Function

    '''--------------------------------------------------------------------
    ''' <summary>
    ''' Creates a new SqlParameter with the name, type and value specified.
    ''' </summary>
    ''' 
    ''' <param name="strName">Parameter name.</param>
    ''' <param name="sdtType">Parameter type.</param>
    ''' <param name="objValue">Parameter value.</param>
    ''' <returns>Created SqlParameter.</returns>
    '''--------------------------------------------------------------------
    Protected Shared Function CreateParam(strName As String, sdtType As SqlDbType, objValue As Object) As SqlParameter

        ' The type is set explicitly rather than inferred from the value. For NULL, pass
        ' DBNull.Value: a parameter whose Value is Nothing is treated as not supplied.
        Return New SqlParameter(strName, sdtType) With {
            .Value = objValue
        }

    End Function

    '''--------------------------------------------------------------------
    ''' <summary>
    ''' Creates a command for selecting records.
    ''' </summary>
    ''' 
    ''' <param name="astrWhere">Clauses for the WHERE statement (optional).</param>
    ''' <param name="aspParams">Parameters for the WHERE clause (optional).</param>
    ''' <param name="astrSort">Clauses for the ORDER BY statement (optional).</param>
    ''' <param name="scConnection">SQL connection.</param>
    ''' <param name="stTransaction">SQL transaction (optional).</param>
    ''' <returns>Created SqlCommand.</returns>
    '''--------------------------------------------------------------------
    Protected Shared Function CreateSelect(astrWhere() As String, aspParams() As SqlParameter, astrSort() As String, scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand

        Dim strSQL As String = "SELECT [Sales Order], [Line Number], [Product], [Order Date], [Actual Delivery Date], [Deliver Date], [Ordered Qty], [Despatched Qty], [Status], [Hold Reason], [Comments]" & vbNewLine & _
                               "FROM [vw_Sales_Orders]"

        ' Each clause is wrapped in its own parentheses before joining with AND, so an OR inside
        ' one clause stays inside it. For example, {"A = 1", "B = 2 OR C = 3"} gives WHERE (A = 1)
        ' AND (B = 2 OR C = 3). Clauses are inserted as SQL text, so values belong in aspParams.
        ' An empty array is treated the same as Nothing.
        If (astrWhere IsNot Nothing) AndAlso (astrWhere.Length > 0) Then
            strSQL &= vbNewLine & "WHERE (" & String.Join(")" & vbNewLine & "AND (", astrWhere) & ")"
        End If

        ' Sort clauses are inserted as written and joined with commas.
        If (astrSort IsNot Nothing) AndAlso (astrSort.Length > 0) Then
            strSQL &= vbNewLine & "ORDER BY " & String.Join(", ", astrSort)
        End If

        Dim scCommand As SqlCommand = SqlCommandFactory.Create(strSQL, scConnection, stTransaction)

        If (aspParams IsNot Nothing) AndAlso (aspParams.Length > 0) Then
            scCommand.Parameters.AddRange(aspParams)
        End If

        ' The command is returned undisposed, and the caller owns it.
        Return scCommand

    End Function

    '''--------------------------------------------------------------------
    ''' <summary>
    ''' Creates the command for inserting a record.
    ''' </summary>
    ''' 
    ''' <param name="scConnection">Connection to associate with the command.</param>
    ''' <param name="stTransaction">Transaction to associate with the command.</param>
    ''' <returns>Created SqlCommand.</returns>
    '''--------------------------------------------------------------------
    Private Shared Function CreateInsert(scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand

        ' Create the command object.
        Dim scCommand As SqlCommand = SqlCommandFactory.Create("INSERT INTO [vw_Sales_Orders] ([Sales Order], [Line Number], [Product], [Order Date], [Actual Delivery Date], [Deliver Date], [Ordered Qty], [Despatched Qty], [Status], [Hold Reason], [Comments])" & vbNewLine & _
                                                               "VALUES (@Sales_Order, @Line_Number, @Product, @Order_Date, @Actual_Delivery_Date, @Deliver_Date, @Ordered_Qty, @Despatched_Qty, @Status, @Hold_Reason, @Comments)", scConnection, stTransaction)

        ' Add the parameters.
        scCommand.Parameters.Add("@Sales_Order", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@Line_Number", SqlDbType.Decimal)
        scCommand.Parameters.Add("@Product", SqlDbType.Char)
        scCommand.Parameters.Add("@Order_Date", SqlDbType.Date)
        scCommand.Parameters.Add("@Actual_Delivery_Date", SqlDbType.Date)
        scCommand.Parameters.Add("@Deliver_Date", SqlDbType.Date)
        scCommand.Parameters.Add("@Ordered_Qty", SqlDbType.Decimal)
        scCommand.Parameters.Add("@Despatched_Qty", SqlDbType.Decimal)
        scCommand.Parameters.Add("@Status", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@Hold_Reason", SqlDbType.[Char])
        scCommand.Parameters.Add("@Comments", SqlDbType.[Char])
        ' Values are left unset here; SetParamsInsert fills them by position before execution.
        Return scCommand

    End Function

    '''--------------------------------------------------------------------
    ''' <summary>
    ''' Creates the command for updating a record.
    ''' </summary>
    ''' 
    ''' <param name="scConnection">Connection to associate with the command.</param>
    ''' <param name="stTransaction">Transaction to associate with the command.</param>
    ''' <returns>Created SqlCommand.</returns>
    '''--------------------------------------------------------------------
    Private Shared Function CreateUpdate(scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand

        ' Create the command object.
        Dim scCommand As SqlCommand = SqlCommandFactory.Create("UPDATE [vw_Sales_Orders]" & vbNewLine & _
                                                               "SET [Sales Order] = @Sales Order, [Line Number] = @Line Number, [Product] = @Product, [Order Date] = @Order Date, [Actual Delivery Date] = @Actual Delivery Date, [Deliver Date] = @Deliver Date, [Ordered Qty] = @Ordered Qty, [Despatched Qty] = @Despatched Qty, [Status] = @Status, [Hold Reason] = @Hold Reason, [Comments] = @Comments" & vbNewLine & _
                                                               "WHERE ", scConnection, stTransaction)

        ' Add the parameters.
        scCommand.Parameters.Add("@Sales Order", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@Line Number", SqlDbType.Decimal)
        scCommand.Parameters.Add("@Product", SqlDbType.Char)
        scCommand.Parameters.Add("@Order Date", SqlDbType.Date)
        scCommand.Parameters.Add("@Actual Delivery Date", SqlDbType.Date)
        scCommand.Parameters.Add("@Deliver Date", SqlDbType.Date)
        scCommand.Parameters.Add("@Ordered Qty", SqlDbType.Decimal)
        scCommand.Parameters.Add("@Despatched Qty", SqlDbType.Decimal)
        scCommand.Parameters.Add("@Status", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@Hold Reason", SqlDbType.[Char])
        scCommand.Parameters.Add("@Comments", SqlDbType.[Char])
        ' Values are left unset here; SetParamsUpdate fills them by position before execution.
        Return scCommand

    End Function

    '''--------------------------------------------------------------------
    ''' <summary>
    ''' Creates the command for deleting a record.
    ''' </summary>
    ''' 
    ''' <param name="scConnection">Connection to associate with the command.</param>
    ''' <param name="stTransaction">Transaction to associate with the command.</param>
    ''' <returns>Created SqlCommand.</returns>
    '''--------------------------------------------------------------------
    Private Shared Function CreateDelete(scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand

        ' Create the command object.
        Return SqlCommandFactory.Create("DELETE FROM [vw_Sales_Orders]" & vbNewLine & _
                                        "WHERE ", scConnection, stTransaction)

    End Function

    '''--------------------------------------------------------------------
    ''' <summary>
    ''' Creates the command for bulk merging ther records from the source 
    ''' table into the destination table.
    ''' </summary>
    ''' 
    ''' <param name="blnInsert">Whether to insert new records.</param>
    ''' <param name="blnUpdate">Whether to update existing records.</param>
    ''' <param name="blnDelete">Whether to delete missing records.</param>
    ''' <param name="astrPartitionFields">Partitioning fields (optional).</param>
    ''' <param name="scConnection">Connection to associate with the command.</param>
    ''' <param name="stTransaction">Transaction to associate with the command.</param>
    ''' <returns>Created SqlCommand.</returns>
    '''--------------------------------------------------------------------
    Private Shared Function CreateBulkMerge(blnInsert As Boolean, blnUpdate As Boolean, blnDelete As Boolean, astrPartitionFields() As String, scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand

        ' The output rows go into a table variable first and are returned by a separate SELECT
        ' once the MERGE has finished.
        Dim strSQL As String = "DECLARE @Output TABLE([__Action__] NVARCHAR(10), [__RecordIndex__] BIGINT);" & vbNewLine &
                               "MERGE INTO [vw_Sales_Orders] AS d" & vbNewLine &
                               "USING [#Source] AS s" & vbNewLine &
                               "ON ()" & vbNewLine

        If (astrPartitionFields IsNot Nothing) AndAlso (astrPartitionFields.Length > 0) Then
            ' Each partition field adds an equality to the match condition, so a source row
            ' matches only a target row in the same partition. Each name is wrapped in brackets as
            ' it stands and must be a column present in both the view and #Source. No call shown
            ' here passes partition fields.
            strSQL &= "AND (" & String.Join(") AND (", astrPartitionFields.Select(Function(strField) "d.[" & strField & "] = s.[" & strField & "]").ToArray()) & ")" & vbNewLine
        End If

        ' Source rows without a match are inserted with all eleven columns.
        If blnInsert Then
            strSQL &= "WHEN NOT MATCHED BY TARGET" & vbNewLine
            strSQL &= "    THEN INSERT ([Sales Order], [Line Number], [Product], [Order Date], [Actual Delivery Date], [Deliver Date], [Ordered Qty], [Despatched Qty], [Status], [Hold Reason], [Comments])" & vbNewLine
            strSQL &= "    VALUES (s.[Sales Order], s.[Line Number], s.[Product], s.[Order Date], s.[Actual Delivery Date], s.[Deliver Date], s.[Ordered Qty], s.[Despatched Qty], s.[Status], s.[Hold Reason], s.[Comments])" & vbNewLine
        End If

        ' With deletion on, target rows with no matching source row are deleted. Without
        ' partitions this covers the whole view.
        If blnDelete Then

            If (astrPartitionFields IsNot Nothing) AndAlso (astrPartitionFields.Length > 0) Then
                ' With partitions, only target rows whose partition columns equal the @<field>
                ' parameters are deleted when missing from the source. This function adds no
                ' parameters, so the caller must add one named @<field> for every partition field.
                strSQL &= "WHEN NOT MATCHED BY SOURCE AND (" & String.Join(") AND (", astrPartitionFields.Select(Function(strField) "d.[" & strField & "] = @" & strField).ToArray()) & ")" & vbNewLine
            Else
                strSQL &= "WHEN NOT MATCHED BY SOURCE" & vbNewLine
            End If

            strSQL &= "    THEN DELETE" & vbNewLine

        End If

        If blnUpdate Then
            ' An update runs only when at least one column differs, so matched rows that are
            ' already equal produce no UPDATE and no OUTPUT row, and are not counted as updated.
            ' Each column test treats two NULLs as equal and NULL against a value as different.
            ' For example, Status NULL on both sides counts as equal, while 'Open' against NULL
            ' counts as changed. String columns are compared under COLLATE DATABASE_DEFAULT
            ' because #Source takes the tempdb default collation, and comparing columns with
            ' different collations raises a collation conflict. As a result, letter case matters
            ' only if the database default collation is case-sensitive.
            strSQL &= "WHEN MATCHED AND ((NOT ((d.[Sales Order] IS NOT NULL AND s.[Sales Order] IS NOT NULL AND d.[Sales Order] COLLATE DATABASE_DEFAULT = s.[Sales Order] COLLATE DATABASE_DEFAULT) OR (d.[Sales Order] IS NULL AND s.[Sales Order] IS NULL))) OR (NOT ((d.[Line Number] IS NOT NULL AND s.[Line Number] IS NOT NULL AND d.[Line Number] = s.[Line Number]) OR (d.[Line Number] IS NULL AND s.[Line Number] IS NULL))) OR (NOT ((d.[Product] IS NOT NULL AND s.[Product] IS NOT NULL AND d.[Product] COLLATE DATABASE_DEFAULT = s.[Product] COLLATE DATABASE_DEFAULT) OR (d.[Product] IS NULL AND s.[Product] IS NULL))) OR (NOT ((d.[Order Date] IS NOT NULL AND s.[Order Date] IS NOT NULL AND d.[Order Date] = s.[Order Date]) OR (d.[Order Date] IS NULL AND s.[Order Date] IS NULL))) OR (NOT ((d.[Actual Delivery Date] IS NOT NULL AND s.[Actual Delivery Date] IS NOT NULL AND d.[Actual Delivery Date] = s.[Actual Delivery Date]) OR (d.[Actual Delivery Date] IS NULL AND s.[Actual Delivery Date] IS NULL))) OR (NOT ((d.[Deliver Date] IS NOT NULL AND s.[Deliver Date] IS NOT NULL AND d.[Deliver Date] = s.[Deliver Date]) OR (d.[Deliver Date] IS NULL AND s.[Deliver Date] IS NULL))) OR (NOT ((d.[Ordered Qty] IS NOT NULL AND s.[Ordered Qty] IS NOT NULL AND d.[Ordered Qty] = s.[Ordered Qty]) OR (d.[Ordered Qty] IS NULL AND s.[Ordered Qty] IS NULL))) OR (NOT ((d.[Despatched Qty] IS NOT NULL AND s.[Despatched Qty] IS NOT NULL AND d.[Despatched Qty] = s.[Despatched Qty]) OR (d.[Despatched Qty] IS NULL AND s.[Despatched Qty] IS NULL))) OR (NOT ((d.[Status] IS NOT NULL AND s.[Status] IS NOT NULL AND d.[Status] COLLATE DATABASE_DEFAULT = s.[Status] COLLATE DATABASE_DEFAULT) OR (d.[Status] IS NULL AND s.[Status] IS NULL))) OR (NOT ((d.[Hold Reason] IS NOT NULL AND s.[Hold Reason] IS NOT NULL AND d.[Hold Reason] COLLATE DATABASE_DEFAULT = s.[Hold Reason] COLLATE DATABASE_DEFAULT) OR (d.[Hold Reason] IS NULL AND s.[Hold Reason] IS NULL))) OR (NOT ((d.[Comments] IS NOT NULL AND s.[Comments] IS NOT NULL AND d.[Comments] COLLATE DATABASE_DEFAULT = s.[Comments] COLLATE DATABASE_DEFAULT) OR (d.[Comments] IS NULL AND s.[Comments] IS NULL))))" & vbNewLine
            ' The update assigns every column, including the columns used for matching.
            strSQL &= "    THEN UPDATE SET d.[Sales Order] = s.[Sales Order], d.[Line Number] = s.[Line Number], d.[Product] = s.[Product], d.[Order Date] = s.[Order Date], d.[Actual Delivery Date] = s.[Actual Delivery Date], d.[Deliver Date] = s.[Deliver Date], d.[Ordered Qty] = s.[Ordered Qty], d.[Despatched Qty] = s.[Despatched Qty], d.[Status] = s.[Status], d.[Hold Reason] = s.[Hold Reason], d.[Comments] = s.[Comments]" & vbNewLine
        End If

        ' Each affected row writes its action and the record index of its source row into @Output.
        ' A deleted row has no source row, so its index is NULL; only the action column is read
        ' afterwards. The semicolon is required because a MERGE statement must be terminated by
        ' one.
        strSQL &= "OUTPUT $action, s.[__RecordIndex__] INTO @Output;" & vbNewLine
        ' The batch returns one row per inserted, updated or deleted target row, with the action
        ' in column 0. ProcessMerge counts these rows.
        strSQL &= "SELECT * FROM @Output"

        ' The command is returned undisposed; BulkMerge disposes it through its Using block.
        Return SqlCommandFactory.Create(strSQL, scConnection, stTransaction)

    End Function

    '''--------------------------------------------------------------------
    ''' <summary>
    ''' Creates the command for bulk deleting ther records from the source 
    ''' table from the destination table.
    ''' </summary>
    ''' 
    ''' <param name="scConnection">Connection to associate with the command.</param>
    ''' <param name="stTransaction">Transaction to associate with the command.</param>
    ''' <returns>Created SqlCommand.</returns>
    '''--------------------------------------------------------------------
    Private Shared Function CreateBulkDelete(scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand

        Dim strSQL As String = "DELETE d" & vbNewLine &
                               "FROM [vw_Sales_Orders] d" & vbNewLine &
                               "INNER JOIN [#Source] s ON "

        Return SqlCommandFactory.Create(strSQL, scConnection, stTransaction)

    End Function

#End Region

#Region "AutoGenerated Async"

    '''--------------------------------------------------------------------
    ''' <summary>
    ''' Loads all objects asynchronously.
    ''' </summary>
    ''' 
    ''' <param name="scConnection">SQL connection.</param>
    ''' <param name="stTransaction">SQL transaction (optional).</param>
    ''' <returns>List of objects.</returns>
    '''--------------------------------------------------------------------
    Public Shared Async Function LoadAllAsync(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of List(Of DbVwSalesOrders))

        Using scCommand As SqlCommand = CreateSelect(Nothing, Nothing, Nothing, scConnection, stTransaction)
            Return Await LoadFromCommandListAsync(scCommand)
        End Using

    End Function

    '''--------------------------------------------------------------------
    ''' <summary>
    ''' Saves the record to the database asynchronously.
    ''' </summary>
    ''' 
    ''' <param name="scConnection">SQL connection.</param>
    ''' <param name="stTransaction">SQL transaction (optional).</param>
    '''--------------------------------------------------------------------
    Public Async Function SaveAsync(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task

        ' Same rules as Save: new means insert, dirty means update, and otherwise nothing is sent.
        If m_blnIsNew Then

            Using scCommand As SqlCommand = CreateInsert(scConnection, stTransaction)

                SetParamsInsert(scCommand)
                Await scCommand.ExecuteNonQueryAsync()

                ' The flags are cleared only after the awaited command completes without error.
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

    '''--------------------------------------------------------------------
    ''' <summary>
    ''' Deletes the record from the database asynchronously.
    ''' </summary>
    ''' 
    ''' <param name="scConnection">SQL connection.</param>
    ''' <param name="stTransaction">SQL transaction (optional).</param>
    '''--------------------------------------------------------------------
    Public Async Function DeleteAsync(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task

        ' A record that was never stored has nothing to delete, so the server is not contacted.
        If m_blnIsNew Then
            Exit Function
        End If

        Using scCommand As SqlCommand = CreateDelete(scConnection, stTransaction)

            SetParamsDelete(scCommand)
            Await scCommand.ExecuteNonQueryAsync()

        End Using

    End Function

    '''--------------------------------------------------------------------
    ''' <summary>
    ''' Saves the objects to the database asynchronously.
    ''' </summary>
    ''' 
    ''' <param name="lstRecords">List of objects to save.</param>
    ''' <param name="scConnection">SQL connection.</param>
    ''' <param name="stTransaction">SQL transaction (optional).</param>
    '''--------------------------------------------------------------------
    Public Shared Async Function SaveAsync(lstRecords As List(Of DbVwSalesOrders), scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of Changes)

        Dim lnkRecords As New LinkedList(Of DbVwSalesOrders)

        For Each objRecord As DbVwSalesOrders In lstRecords
            ' Only new or changed records are uploaded, so deletion stays off in the merge below.
            If objRecord.m_blnIsNew OrElse objRecord.m_blnIsDirty Then
                lnkRecords.AddLast(objRecord)
            End If
        Next

        Return Await BulkMergeAsync(lnkRecords.ToArray(), True, True, False, scConnection, stTransaction)

    End Function

    '''--------------------------------------------------------------------
    ''' <summary>
    ''' Synchronises the database table with the objects specified
    ''' asynchronously. Objects not passed in but present in the database
    ''' will be deleted.
    ''' </summary>
    ''' 
    ''' <param name="lstRecords">List of objects to save.</param>
    ''' <param name="scConnection">SQL connection.</param>
    ''' <param name="stTransaction">SQL transaction (optional).</param>
    '''--------------------------------------------------------------------
    Public Shared Async Function SyncAsync(lstRecords As List(Of DbVwSalesOrders), scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of Changes)

        ' Every record is uploaded, because any target row missing from #Source is deleted.
        Return Await BulkMergeAsync(lstRecords.ToArray(), True, True, True, scConnection, stTransaction)

    End Function

    '''--------------------------------------------------------------------
    ''' <summary>
    ''' Deletes the objects from the database asynchronously.
    ''' </summary>
    ''' 
    ''' <param name="lstRecords">List of objects to delete.</param>
    ''' <param name="scConnection">SQL connection.</param>
    ''' <param name="stTransaction">SQL transaction (optional).</param>
    '''--------------------------------------------------------------------
    Public Shared Async Function DeleteAsync(lstRecords As List(Of DbVwSalesOrders), scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of Integer)

        Return Await BulkDeleteAsync(lstRecords.ToArray(), scConnection, stTransaction)

    End Function

    '''--------------------------------------------------------------------
    ''' <summary>
    ''' Merges records into the database asynchronously.
    ''' </summary>
    ''' 
    ''' <param name="atRecords">Source records.</param>
    ''' <param name="blnInsert">Whether to insert new records.</param>
    ''' <param name="blnUpdate">Whether to update existing records.</param>
    ''' <param name="blnDelete">Whether to delete missing records.</param>
    ''' <param name="scConnection">SQL connection.</param>
    ''' <param name="stTransaction">SQL transaction.</param>
    '''--------------------------------------------------------------------
    Private Shared Async Function BulkMergeAsync(atRecords() As DbVwSalesOrders, _
                                                 blnInsert As Boolean, _
                                                 blnUpdate As Boolean, _
                                                 blnDelete As Boolean, _
                                                 scConnection As SqlConnection, _
                                                 stTransaction As SqlTransaction) As Task(Of Changes)

        ' Created before the Try, so the drop in Finally runs only once the table exists.
        Await CreateMergeSourceTempTableAsync(scConnection, stTransaction)

        Dim chMerge As Changes

        Try

            ' This upload is the synchronous one, so the bulk copy blocks the calling thread until
            ' it finishes.
            UploadMergeRecordsToTemp(atRecords, scConnection, stTransaction)

            Using scBulkMerge As SqlCommand = CreateBulkMerge(blnInsert, blnUpdate, blnDelete, Nothing, scConnection, stTransaction)

                chMerge = Await ProcessMergeAsync(atRecords, scBulkMerge, scConnection, stTransaction)

            End Using

        Finally

            ' Visual Basic does not allow Await inside a Finally block, so the temp table is
            ' dropped synchronously here.
            DropSourceTempTable(scConnection, stTransaction)

        End Try

        ' Reached only after a successful merge; after a failure the flags keep their values.
        For Each objRecord As DbVwSalesOrders In atRecords
            objRecord.m_blnIsNew = False
            objRecord.m_blnIsDirty = False
        Next

        Return chMerge

    End Function

    '''--------------------------------------------------------------------
    ''' <summary>
    ''' Deletes records from the database asynchronously.
    ''' </summary>
    ''' 
    ''' <param name="atRecords">Records to delete.</param>
    ''' <param name="scConnection">SQL connection.</param>
    ''' <param name="stTransaction">SQL transaction.</param>
    '''--------------------------------------------------------------------
    Private Shared Async Function BulkDeleteAsync(atRecords() As DbVwSalesOrders, _
                                                  scConnection As SqlConnection, _
                                                  stTransaction As SqlTransaction) As Task(Of Integer)

        Await CreateDeleteSourceTempTableAsync(scConnection, stTransaction)

        Try

            Using dtRecords As DataTable = CreateBulkDeleteTable()

                For Each objRecord As DbVwSalesOrders In atRecords
                    Dim drRow As DataRow = dtRecords.NewRow()
                    objRecord.SetRowDelete(drRow)
                    dtRecords.Rows.Add(drRow)
                Next

                Using sbcMerge As New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)

                    sbcMerge.DestinationTableName = "#Source"

                    For Each dcColumn As DataColumn In dtRecords.Columns
                        sbcMerge.ColumnMappings.Add(New SqlBulkCopyColumnMapping(dcColumn.ColumnName, dcColumn.ColumnName))
                    Next

                    sbcMerge.WriteToServer(dtRecords)

                End Using

            End Using

            Using scCommand As SqlCommand = CreateBulkDelete(scConnection, stTransaction)

                Return Await scCommand.ExecuteNonQueryAsync()

            End Using

        Finally

            ' Await is not allowed inside a Finally block, so the drop runs synchronously.
            DropSourceTempTable(scConnection, stTransaction)

        End Try

    End Function

    '''--------------------------------------------------------------------
    ''' <summary>
    ''' Executes a merge command asynchronously and returns the changes.
    ''' </summary>
    ''' 
    ''' <param name="atRecords">Records to merge.</param>
    ''' <param name="scMerge">Merge command.</param>
    ''' <param name="scConnection">SQL connection.</param>
    ''' <param name="stTransaction">SQL transaction.</param>
    ''' <returns>Changes.</returns>
    '''--------------------------------------------------------------------
    Private Shared Async Function ProcessMergeAsync(atRecords() As DbVwSalesOrders, scMerge As SqlCommand, scConnection As SqlConnection, stTransaction As SqlTransaction) As Task(Of Changes)

        Dim intInserted As Integer
        Dim intUpdated As Integer
        Dim intDeleted As Integer

        ' Same counting as ProcessMerge: one output row per affected target row.
        Using drChanges As SqlDataReader = Await scMerge.ExecuteReaderAsync()

            Try

                While Await drChanges.ReadAsync()

                    Select Case CType(drChanges(0), System.String).ToLower()

                        Case "insert"
                            intInserted += 1

                        Case "update"
                            intUpdated += 1

                        Case "delete"
                            intDeleted += 1

                    End Select

                End While

            Finally

                drChanges.Close()

            End Try

        End Using

        Return New Changes(intInserted, intUpdated, intDeleted)

    End Function

    '''--------------------------------------------------------------------
    ''' <summary>
    ''' Creates the temporary table that records to be merged will be uploaded
    ''' to for merging, asynchronously.
    ''' </summary>
    ''' 
    ''' <param name="scConnection">SQL connection.</param>
    ''' <param name="stTransaction">SQL transaction.</param>
    '''--------------------------------------------------------------------
    Protected Shared Async Function CreateMergeSourceTempTableAsync(scConnection As SqlConnection, stTransaction As SqlTransaction) As Task

        Using scCommand As SqlCommand = SqlCommandFactory.Create("CREATE TABLE [#Source] ([Sales Order] VARCHAR(MAX), [Line Number] DECIMAL(29,9), [Product] VARCHAR(MAX), [Order Date] DATE, [Actual Delivery Date] DATE, [Deliver Date] DATE, [Ordered Qty] DECIMAL(29,9), [Despatched Qty] DECIMAL(29,9), [Status] VARCHAR(MAX), [Hold Reason] VARCHAR(MAX), [Comments] VARCHAR(MAX), [__RecordIndex__] BIGINT IDENTITY(0, 1))", scConnection, stTransaction)

            Await scCommand.ExecuteNonQueryAsync()

        End Using

    End Function

    '''--------------------------------------------------------------------
    ''' <summary>
    ''' Creates the temporary table that records to be merged will be uploaded
    ''' to for deleting, asynchronously.
    ''' </summary>
    ''' 
    ''' <param name="scConnection">SQL connection.</param>
    ''' <param name="stTransaction">SQL transaction.</param>
    '''--------------------------------------------------------------------
    Protected Shared Async Function CreateDeleteSourceTempTableAsync(scConnection As SqlConnection, stTransaction As SqlTransaction) As Task

        Using scCommand As SqlCommand = SqlCommandFactory.Create("CREATE TABLE [#Source] ()", scConnection, stTransaction)

            Await scCommand.ExecuteNonQueryAsync()

        End Using

    End Function

    '''--------------------------------------------------------------------
    ''' <summary>
    ''' Drops the source temporary table asynchronously.
    ''' </summary>
    ''' 
    ''' <param name="scConnection">SQL connection.</param>
    ''' <param name="stTransaction">SQL transaction.</param>
    '''--------------------------------------------------------------------
    Protected Shared Async Function DropSourceTempTableAsync(scConnection As SqlConnection, stTransaction As SqlTransaction) As Task

        Using scCommand As SqlCommand = SqlCommandFactory.Create("DROP TABLE [#Source]", scConnection, stTransaction)

            Await scCommand.ExecuteNonQueryAsync()

        End Using

    End Function

    '''--------------------------------------------------------------------
    ''' <summary>
    ''' Reads zero or one records from a command into objects asynchronously.
    ''' </summary>
    ''' 
    ''' <param name="scCommand">Command to load from.</param>
    ''' <returns>Object or Nothing.</returns>
    '''--------------------------------------------------------------------
    Protected Shared Async Function LoadFromCommandAsync(scCommand As SqlCommand) As Task(Of DbVwSalesOrders)

        Dim objRecord As DbVwSalesOrders = Nothing

        Using drReader As SqlDataReader = Await scCommand.ExecuteReaderAsync()

            Try

                ' Only the first row is read; with no rows the result is Nothing.
                If Await drReader.ReadAsync() Then
                    objRecord = New DbVwSalesOrders(drReader)
                End If

            Finally

                drReader.Close()

            End Try

        End Using

        Return objRecord

    End Function

    '''--------------------------------------------------------------------
    ''' <summary>
    ''' Reads zero or more records from a command into objects asynchronously.
    ''' </summary>
    ''' 
    ''' <param name="scCommand">Command to load from.</param>
    ''' <returns>List of objects.</returns>
    '''--------------------------------------------------------------------
    Protected Shared Async Function LoadFromCommandListAsync(scCommand As SqlCommand) As Task(Of List(Of DbVwSalesOrders))

        Dim lstRecords As New List(Of DbVwSalesOrders)

        Using drReader As SqlDataReader = Await scCommand.ExecuteReaderAsync()

            Try

                ' An empty result gives an empty list, never Nothing.
                While Await drReader.ReadAsync()
                    lstRecords.Add(New DbVwSalesOrders(drReader))
                End While

            Finally

                drReader.Close()

            End Try

        End Using

        Return lstRecords

    End Function

#End Region

End Class
