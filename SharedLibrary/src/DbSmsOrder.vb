Imports System.ComponentModel
Imports System.Data.SqlClient

''' <summary>
''' One row of the SMS [Orders] table, in the form of the generated record classes, with the
''' members that the plug-ins call.
''' </summary>
Public Class DbSmsOrder
    Implements INotifyPropertyChanged

#Region " Constants "

    Public Const SQLTIMEOUT As Integer = 30000

#End Region

#Region " Class Member Declarations "

    Private m_intOrderID As Integer
    Private m_intCompanyID As Integer?
    Private m_strExternalOrderID As String
    Private m_dOrderCheckoutDate As Date
    Private m_blnOrderUploaded As Boolean?
    Private m_strOrderAccountID As String
    Private m_strOrderPurchaseOrderNo As String
    Private m_blnOrderIsSync As Boolean?

    ''' <summary>
    ''' Only the parameterless constructor sets this flag. SaveAsync then inserts instead of
    ''' updating.
    ''' </summary>
    Private m_blnIsNew As Boolean
    ''' <summary>
    ''' Every setter except OrderID sets this flag when its value changes. SaveAsync runs an UPDATE
    ''' only while it is set, so loaded records with no changes cost no database call.
    ''' </summary>
    Private m_blnIsDirty As Boolean

    ''' <summary>
    ''' Columns read by every loader. Ordinals, the reader constructor, SetParamsInsert and
    ''' SetParamsUpdate all follow this set of columns, so adding one means editing all of them.
    ''' </summary>
    Public Shared ReadOnly EscapedSelectFields As String() = {"[OrderID]", "[CompanyID]", "[ExternalOrderID]", "[OrderCheckoutDate]", "[OrderUploaded]", "[OrderAccountID]", "[OrderPurchaseOrderNo]", "[OrderIsSync]"}

#End Region

#Region " Class Properties "

    ''' <summary>
    ''' Unlike the other setters, this one does not mark the record dirty. Changing only OrderID on
    ''' a loaded record is therefore not written by SaveAsync. SaveAsync uses this setter to store
    ''' the key produced by an insert.
    ''' </summary>
    Public Property OrderID As Integer
        Get
            Return m_intOrderID
        End Get
        Set(value As Integer)
            If Not Object.Equals(m_intOrderID, value) Then
                m_intOrderID = value
                RaisePropertyChanged("OrderID")
            End If
        End Set
    End Property

    Public Property CompanyID As Integer?
        Get
            Return m_intCompanyID
        End Get
        Set(value As Integer?)
            ' Object.Equals treats two Nothing values as equal. Assigning Nothing to a field that
            ' is already null neither marks the record dirty nor raises an event.
            If Not Object.Equals(m_intCompanyID, value) Then
                m_intCompanyID = value
                m_blnIsDirty = True
                RaisePropertyChanged("CompanyID")
            End If
        End Set
    End Property

    Public Property ExternalOrderID As String
        Get
            Return m_strExternalOrderID
        End Get
        Set(value As String)
            ' String comparison here is ordinal and case-sensitive, so changing "ab" to "AB"
            ' counts as a change and marks the record dirty.
            If Not Object.Equals(m_strExternalOrderID, value) Then
                m_strExternalOrderID = value
                m_blnIsDirty = True
                RaisePropertyChanged("ExternalOrderID")
            End If
        End Set
    End Property

    Public Property OrderCheckoutDate As Date
        Get
            Return m_dOrderCheckoutDate
        End Get
        Set(value As Date)
            If Not Object.Equals(m_dOrderCheckoutDate, value) Then
                m_dOrderCheckoutDate = value
                m_blnIsDirty = True
                RaisePropertyChanged("OrderCheckoutDate")
            End If
        End Set
    End Property

    Public Property OrderUploaded As Boolean?
        Get
            Return m_blnOrderUploaded
        End Get
        Set(value As Boolean?)
            If Not Object.Equals(m_blnOrderUploaded, value) Then
                m_blnOrderUploaded = value
                m_blnIsDirty = True
                RaisePropertyChanged("OrderUploaded")
            End If
        End Set
    End Property

    Public Property OrderAccountID As String
        Get
            Return m_strOrderAccountID
        End Get
        Set(value As String)
            If Not Object.Equals(m_strOrderAccountID, value) Then
                m_strOrderAccountID = value
                m_blnIsDirty = True
                RaisePropertyChanged("OrderAccountID")
            End If
        End Set
    End Property

    Public Property OrderPurchaseOrderNo As String
        Get
            Return m_strOrderPurchaseOrderNo
        End Get
        Set(value As String)
            If Not Object.Equals(m_strOrderPurchaseOrderNo, value) Then
                m_strOrderPurchaseOrderNo = value
                m_blnIsDirty = True
                RaisePropertyChanged("OrderPurchaseOrderNo")
            End If
        End Set
    End Property

    Public Property OrderIsSync As Boolean?
        Get
            Return m_blnOrderIsSync
        End Get
        Set(value As Boolean?)
            If Not Object.Equals(m_blnOrderIsSync, value) Then
                m_blnOrderIsSync = value
                m_blnIsDirty = True
                RaisePropertyChanged("OrderIsSync")
            End If
        End Set
    End Property

#End Region

#Region " Class Events "

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

#End Region

#Region " Class Methods "

    Public Sub New()
        ' A record made this way has no OrderID yet. Its first SaveAsync inserts it and fills the
        ' OrderID from the database.
        m_blnIsNew = True
    End Sub

    ''' <summary>
    ''' Records built from a reader start with neither flag set, so SaveAsync does nothing until a
    ''' setter changes a value. Columns that Ordinals did not find keep their default values.
    ''' </summary>
    Public Sub New(drReader As SqlDataReader, oOrdinals As Ordinals)
        If oOrdinals.FieldOrderID > -1 Then m_intOrderID = CInt(drReader(oOrdinals.FieldOrderID))
        If oOrdinals.FieldCompanyID > -1 Then m_intCompanyID = If(drReader.IsDBNull(oOrdinals.FieldCompanyID), New Integer?(), CInt(drReader(oOrdinals.FieldCompanyID)))
        If oOrdinals.FieldExternalOrderID > -1 Then m_strExternalOrderID = If(drReader.IsDBNull(oOrdinals.FieldExternalOrderID), Nothing, CStr(drReader(oOrdinals.FieldExternalOrderID)))
        ' Date is not nullable, so a NULL checkout date becomes the default Date value
        ' (Date.MinValue) rather than Nothing. SetParamsInsert and SetParamsUpdate later send that
        ' value as it stands.
        If oOrdinals.FieldOrderCheckoutDate > -1 Then m_dOrderCheckoutDate = If(drReader.IsDBNull(oOrdinals.FieldOrderCheckoutDate), Nothing, CDate(drReader(oOrdinals.FieldOrderCheckoutDate)))
        If oOrdinals.FieldOrderUploaded > -1 Then m_blnOrderUploaded = If(drReader.IsDBNull(oOrdinals.FieldOrderUploaded), New Boolean?(), CBool(drReader(oOrdinals.FieldOrderUploaded)))
        If oOrdinals.FieldOrderAccountID > -1 Then m_strOrderAccountID = If(drReader.IsDBNull(oOrdinals.FieldOrderAccountID), Nothing, CStr(drReader(oOrdinals.FieldOrderAccountID)))
        If oOrdinals.FieldOrderPurchaseOrderNo > -1 Then m_strOrderPurchaseOrderNo = If(drReader.IsDBNull(oOrdinals.FieldOrderPurchaseOrderNo), Nothing, CStr(drReader(oOrdinals.FieldOrderPurchaseOrderNo)))
        If oOrdinals.FieldOrderIsSync > -1 Then m_blnOrderIsSync = If(drReader.IsDBNull(oOrdinals.FieldOrderIsSync), New Boolean?(), CBool(drReader(oOrdinals.FieldOrderIsSync)))
    End Sub

    Protected Sub RaisePropertyChanged(strPropertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(strPropertyName))
    End Sub

    Protected Sub SetParamsInsert(scCommand As SqlCommand)
        ' Indices follow the order in which CreateInsert adds its parameters, starting with
        ' @CompanyID at 0. Casting DBNull.Value to Object lets If return either the value or
        ' DBNull, so a Nothing field is stored as SQL NULL.
        scCommand.Parameters(0).Value = If(m_intCompanyID, DirectCast(DBNull.Value, Object))
        scCommand.Parameters(1).Value = If(m_strExternalOrderID, DirectCast(DBNull.Value, Object))
        scCommand.Parameters(2).Value = m_dOrderCheckoutDate
        scCommand.Parameters(3).Value = If(m_blnOrderUploaded, DirectCast(DBNull.Value, Object))
        scCommand.Parameters(4).Value = If(m_strOrderAccountID, DirectCast(DBNull.Value, Object))
        scCommand.Parameters(5).Value = If(m_strOrderPurchaseOrderNo, DirectCast(DBNull.Value, Object))
        scCommand.Parameters(6).Value = If(m_blnOrderIsSync, DirectCast(DBNull.Value, Object))
    End Sub

    Protected Sub SetParamsUpdate(scCommand As SqlCommand)
        ' CreateUpdate adds @OrderID first, so each remaining value sits one index higher than in
        ' SetParamsInsert. The order of the Add calls and these indices must change together.
        scCommand.Parameters(0).Value = m_intOrderID
        scCommand.Parameters(1).Value = If(m_intCompanyID, DirectCast(DBNull.Value, Object))
        scCommand.Parameters(2).Value = If(m_strExternalOrderID, DirectCast(DBNull.Value, Object))
        scCommand.Parameters(3).Value = m_dOrderCheckoutDate
        scCommand.Parameters(4).Value = If(m_blnOrderUploaded, DirectCast(DBNull.Value, Object))
        scCommand.Parameters(5).Value = If(m_strOrderAccountID, DirectCast(DBNull.Value, Object))
        scCommand.Parameters(6).Value = If(m_strOrderPurchaseOrderNo, DirectCast(DBNull.Value, Object))
        scCommand.Parameters(7).Value = If(m_blnOrderIsSync, DirectCast(DBNull.Value, Object))
    End Sub

#End Region

#Region " Static Loader Functions "

    ''' <summary>
    ''' Checked-out orders of the given source that are not uploaded yet, from the given lower limits on
    ''' (a limit of Nothing is no limit), oldest first.
    ''' </summary>
    Public Shared Async Function LoadAllReadyToInvoiceAsync(strOrderSource As String, intMinOrderID As Integer?, dMinOrderedDate As Date?, dMinCheckoutDate As Date?, scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of List(Of DbSmsOrder))
        ' CreateSelect wraps each entry in parentheses. The third entry therefore stays whole:
        ' (... IS NULL OR [OrderUploaded] = 0) is ANDed as one condition, and the OR cannot loosen
        ' the source and checkout filters.
        Dim lstWhere As New List(Of String) From {"[OrderSource] = @OrderSource", "[OrderCheckoutDate] IS NOT NULL", "[OrderUploaded] IS NULL OR [OrderUploaded] = 0"}
        Dim lstParams As New List(Of SqlParameter) From {CreateParam("@OrderSource", SqlDbType.NVarChar, strOrderSource)}
        ' Each limit adds its condition and its parameter together, so the two lists stay matched.
        ' For example, intMinOrderID = 500 with both dates Nothing gives four conditions, and the
        ' comparison is inclusive, so order 500 itself is returned.
        If intMinOrderID.HasValue Then
            lstWhere.Add("[OrderID] >= @MinOrderID")
            lstParams.Add(CreateParam("@MinOrderID", SqlDbType.Int, intMinOrderID.Value))
        End If
        If dMinOrderedDate.HasValue Then
            lstWhere.Add("[OrderedDate] >= @MinOrderedDate")
            lstParams.Add(CreateParam("@MinOrderedDate", SqlDbType.DateTime, dMinOrderedDate.Value))
        End If
        If dMinCheckoutDate.HasValue Then
            lstWhere.Add("[OrderCheckoutDate] >= @MinCheckoutDate")
            lstParams.Add(CreateParam("@MinCheckoutDate", SqlDbType.DateTime, dMinCheckoutDate.Value))
        End If
        ' Sorting by [OrderID] is what the summary calls oldest first. The filters use
        ' [OrderSource] and [OrderedDate], which are not among the selected columns and so never
        ' reach the record.
        Using scCommand As SqlCommand = CreateSelect(lstWhere.ToArray(), lstParams.ToArray(), New String() {"[OrderID]"}, scConnection, stTransaction)
            Return Await LoadFromCommandListAsync(scCommand)
        End Using
    End Function

    ''' <summary>
    ''' Returns every order with this created source, possibly an empty list. Without an ORDER BY,
    ''' the rows come in whatever order the server returns them.
    ''' </summary>
    Public Shared Async Function LoadByOrderCreatedSourceAsync(strOrderCreatedSource As String, scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of List(Of DbSmsOrder))
        Using scCommand As SqlCommand = CreateSelect(New String() {"[OrderCreatedSource] = @OrderCreatedSource"}, New SqlParameter() {CreateParam("@OrderCreatedSource", SqlDbType.NVarChar, strOrderCreatedSource)}, Nothing, scConnection, stTransaction)
            Return Await LoadFromCommandListAsync(scCommand)
        End Using
    End Function

    Public Shared Async Function LoadByExternalOrderIDAsync(strExternalOrderID As String, strOrderCreatedSource As String, scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of DbSmsOrder)
        ' Both the external ID and the created source must match. Only the first matching row is
        ' mapped, and Nothing is returned when none match.
        Using scCommand As SqlCommand = CreateSelect(New String() {"[ExternalOrderID] = @ExternalOrderID", "[OrderCreatedSource] = @OrderCreatedSource"}, New SqlParameter() {CreateParam("@ExternalOrderID", SqlDbType.NVarChar, strExternalOrderID), CreateParam("@OrderCreatedSource", SqlDbType.NVarChar, strOrderCreatedSource)}, Nothing, scConnection, stTransaction)
            Return Await LoadFromCommandAsync(scCommand)
        End Using
    End Function

    ''' <summary>The orders of the freight company with this description that are not synchronised yet.</summary>
    Public Shared Async Function LoadByFreightCompanyAsync(strFreightCompanyDescription As String, scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of List(Of DbSmsOrder))
        ' The subquery matches freight companies by description. If several share the description,
        ' orders of all of them are returned. The IS NULL OR = 0 test is kept whole by
        ' CreateSelect's parentheses.
        Using scCommand As SqlCommand = CreateSelect(New String() {"[FreightCompanyID] IN (SELECT [FreightCompanyID] FROM [FreightCompany] WHERE [FreightCompanyDescription] = @FreightCompanyDescription)", "[OrderIsSync] IS NULL OR [OrderIsSync] = 0"}, New SqlParameter() {CreateParam("@FreightCompanyDescription", SqlDbType.NVarChar, strFreightCompanyDescription)}, Nothing, scConnection, stTransaction)
            Return Await LoadFromCommandListAsync(scCommand)
        End Using
    End Function

#End Region

#Region " Save "

    ''' <summary>
    ''' New records are inserted, and loaded records with changes are updated; otherwise no command
    ''' runs. If a command throws, the flag-clearing lines are skipped, so a later call tries the
    ''' same save again.
    ''' </summary>
    Public Async Function SaveAsync(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task
        If m_blnIsNew Then
            Using scCommand As SqlCommand = CreateInsert(scConnection, stTransaction)
                SetParamsInsert(scCommand)
                Using drReader As SqlDataReader = Await scCommand.ExecuteReaderAsync()
                    ' The first column of the returned row is the OrderID captured by the OUTPUT
                    ' clause. It goes through the property, so PropertyChanged fires for it;
                    ' without a returned row, OrderID stays 0.
                    If Await drReader.ReadAsync() Then OrderID = drReader(0)
                End Using
            End Using
        ElseIf m_blnIsDirty Then
            Using scCommand As SqlCommand = CreateUpdate(scConnection, stTransaction)
                SetParamsUpdate(scCommand)
                Await scCommand.ExecuteNonQueryAsync()
            End Using
        End If
        ' Once saved, the record counts as stored and unchanged. A second call with no edits in
        ' between sends nothing.
        m_blnIsNew = False
        m_blnIsDirty = False
    End Function

#End Region

#Region " Utility functions "

    ''' <summary>
    ''' Ordinals are read from the result before the first row. Only that row is mapped, and no row
    ''' yields Nothing.
    ''' </summary>
    Protected Shared Async Function LoadFromCommandAsync(scCommand As SqlCommand) As Task(Of DbSmsOrder)
        Dim oRecord As DbSmsOrder = Nothing
        Using drReader As SqlDataReader = Await scCommand.ExecuteReaderAsync()
            Dim oOrdinals As New Ordinals(drReader)
            If Await drReader.ReadAsync() Then oRecord = New DbSmsOrder(drReader, oOrdinals)
        End Using
        Return oRecord
    End Function

    ''' <summary>
    ''' Ordinals are computed once and reused for every row. An empty result gives an empty list,
    ''' never Nothing.
    ''' </summary>
    Protected Shared Async Function LoadFromCommandListAsync(scCommand As SqlCommand) As Task(Of List(Of DbSmsOrder))
        Dim lstRecords As New List(Of DbSmsOrder)
        Using drReader As SqlDataReader = Await scCommand.ExecuteReaderAsync()
            Dim oOrdinals As New Ordinals(drReader)
            Do While Await drReader.ReadAsync()
                lstRecords.Add(New DbSmsOrder(drReader, oOrdinals))
            Loop
        End Using
        Return lstRecords
    End Function

    Protected Shared Function CreateParam(strName As String, sdtType As SqlDbType, objValue As Object) As SqlParameter
        Return New SqlParameter(strName, sdtType) With {.Value = objValue}
    End Function

    ''' <summary>
    ''' Builds the SELECT over [Orders] from the given fragments. For example, two conditions become
    ''' WHERE (A), then AND (B) on the next line, and a sort array becomes ORDER BY with commas.
    ''' Nothing or empty arrays skip that part, and the caller disposes the command.
    ''' </summary>
    Protected Shared Function CreateSelect(astrWhere As String(), aspParams As SqlParameter(), astrSort As String(), scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
        Dim strSQL As String = "SELECT " & String.Join(", ", EscapedSelectFields) & vbCrLf & "FROM [Orders]"
        If astrWhere IsNot Nothing AndAlso astrWhere.Length > 0 Then
            strSQL &= vbCrLf & "WHERE (" & String.Join(")" & vbCrLf & "AND (", astrWhere) & ")"
        End If
        If astrSort IsNot Nothing AndAlso astrSort.Length > 0 Then
            strSQL &= vbCrLf & "ORDER BY " & String.Join(", ", astrSort)
        End If
        Dim scCommand As New SqlCommand(strSQL, scConnection, stTransaction) With {.CommandTimeout = SQLTIMEOUT}
        If aspParams IsNot Nothing AndAlso aspParams.Length > 0 Then
            scCommand.Parameters.AddRange(aspParams)
        End If
        Return scCommand
    End Function

    Protected Shared Function CreateInsert(scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
        ' [OrderID] is left out of the column list because the server produces it. OUTPUT ... INTO
        ' @Output captures it, and the final SELECT returns it as a one-row result that SaveAsync
        ' reads.
        Dim strSQL As String = "DECLARE @Output TABLE([OrderID] INT);" & vbCrLf & "INSERT INTO [Orders] ([CompanyID], [ExternalOrderID], [OrderCheckoutDate], [OrderUploaded], [OrderAccountID], [OrderPurchaseOrderNo], [OrderIsSync])" & vbCrLf & "OUTPUT INSERTED.[OrderID] INTO @Output" & vbCrLf & "VALUES (@CompanyID, @ExternalOrderID, @OrderCheckoutDate, @OrderUploaded, @OrderAccountID, @OrderPurchaseOrderNo, @OrderIsSync);" & vbCrLf & "SELECT * FROM @Output"
        Dim scCommand As New SqlCommand(strSQL, scConnection, stTransaction) With {.CommandTimeout = SQLTIMEOUT}
        ' Parameters are added without values, and their order fixes the indices that
        ' SetParamsInsert fills. Reordering one without the other sends values into the wrong
        ' columns.
        With scCommand.Parameters
            .Add("@CompanyID", SqlDbType.Int)
            .Add("@ExternalOrderID", SqlDbType.NVarChar)
            .Add("@OrderCheckoutDate", SqlDbType.DateTime)
            .Add("@OrderUploaded", SqlDbType.Bit)
            .Add("@OrderAccountID", SqlDbType.NVarChar)
            .Add("@OrderPurchaseOrderNo", SqlDbType.NVarChar)
            .Add("@OrderIsSync", SqlDbType.Bit)
        End With
        Return scCommand
    End Function

    Protected Shared Function CreateUpdate(scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
        ' Every stored column is written back, whatever setter changed. The single row is picked
        ' by [OrderID], so a record loaded without that column updates whichever row has ID 0.
        Dim strSQL As String = "UPDATE [Orders]" & vbCrLf & "SET [CompanyID] = @CompanyID, [ExternalOrderID] = @ExternalOrderID, [OrderCheckoutDate] = @OrderCheckoutDate, [OrderUploaded] = @OrderUploaded, [OrderAccountID] = @OrderAccountID, [OrderPurchaseOrderNo] = @OrderPurchaseOrderNo, [OrderIsSync] = @OrderIsSync" & vbCrLf & "WHERE ([OrderID] = @OrderID)"
        Dim scCommand As New SqlCommand(strSQL, scConnection, stTransaction) With {.CommandTimeout = SQLTIMEOUT}
        ' @OrderID must stay first, because SetParamsUpdate writes the key to index 0 and the
        ' other values to indices 1 to 7.
        With scCommand.Parameters
            .Add("@OrderID", SqlDbType.Int)
            .Add("@CompanyID", SqlDbType.Int)
            .Add("@ExternalOrderID", SqlDbType.NVarChar)
            .Add("@OrderCheckoutDate", SqlDbType.DateTime)
            .Add("@OrderUploaded", SqlDbType.Bit)
            .Add("@OrderAccountID", SqlDbType.NVarChar)
            .Add("@OrderPurchaseOrderNo", SqlDbType.NVarChar)
            .Add("@OrderIsSync", SqlDbType.Bit)
        End With
        Return scCommand
    End Function

#End Region

    ''' <summary>
    ''' Each field holds the reader position of one selected column, or -1 when the result lacks
    ''' that column. The reader constructor skips any column marked -1.
    ''' </summary>
    Public NotInheritable Class Ordinals
        Public FieldOrderID As Integer
        Public FieldCompanyID As Integer
        Public FieldExternalOrderID As Integer
        Public FieldOrderCheckoutDate As Integer
        Public FieldOrderUploaded As Integer
        Public FieldOrderAccountID As Integer
        Public FieldOrderPurchaseOrderNo As Integer
        Public FieldOrderIsSync As Integer

        Public Sub New(drReader As SqlDataReader, Optional strFieldPrefix As String = Nothing)
            Dim lstFields As New List(Of String)
            For intIndex As Integer = 0 To drReader.FieldCount - 1
                lstFields.Add(drReader.GetName(intIndex).ToLower())
            Next
            ' The names searched are lowercase column names with the optional prefix in front. A
            ' prefix of "o_" looks for "o_orderid". Reader names are lowercased first, but the
            ' prefix is not, so it must be given in lowercase.
            FieldOrderID = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "orderid")
            FieldCompanyID = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "companyid")
            FieldExternalOrderID = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "externalorderid")
            FieldOrderCheckoutDate = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "ordercheckoutdate")
            FieldOrderUploaded = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "orderuploaded")
            FieldOrderAccountID = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "orderaccountid")
            FieldOrderPurchaseOrderNo = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "orderpurchaseorderno")
            FieldOrderIsSync = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "orderissync")
        End Sub
    End Class

End Class
