Imports System.ComponentModel
Imports System.Data.SqlClient

''' <summary>
''' One row of the SMS [OrdersDetails] table, in the form of the generated record classes, with the
''' members that the plug-ins call.
''' </summary>
Public Class DbSmsOrderDetail
    Implements INotifyPropertyChanged

#Region " Constants "

    ''' <summary>
    ''' Assigned to CommandTimeout on every command from CreateSelect. SqlCommand treats that
    ''' property as seconds.
    ''' </summary>
    Public Const SQLTIMEOUT As Integer = 30000

#End Region

#Region " Class Member Declarations "

    ''' <summary>
    ''' The Nullable fields stay Nothing when their column is NULL. ProductID, OrderItemWeightBased
    ''' and ItemUnitPrice are plain values, so a NULL loads as 0, False or 0D.
    ''' </summary>
    Private m_intOrderDetailsID As Integer?
    Private m_intProductID As Integer
    Private m_decOrderItemQuantity As Decimal?
    Private m_blnOrderItemWeightBased As Boolean
    Private m_decOrderItemWeight As Decimal?
    Private m_decItemUnitPrice As Decimal
    Private m_decOrderItemCost As Decimal?
    Private m_blnOrdersDetailProductTax As Boolean?
    Private m_intOrdersDetailCartonCount As Integer?
    Private m_strOrdersDetailMetaData As String

    ''' <summary>
    ''' Each column named here must also be looked up in Ordinals to reach a field. A column
    ''' selected but not mapped is read by the server and then ignored.
    ''' </summary>
    Public Shared ReadOnly EscapedSelectFields As String() = {"[OrderDetailsID]", "[ProductID]", "[OrderItemQuantity]", "[OrderItemWeightBased]", "[OrderItemWeight]", "[ItemUnitPrice]", "[OrderItemCost]", "[OrdersDetailProductTax]", "[OrdersDetailCartonCount]", "[OrdersDetailMetaData]"}

#End Region

#Region " Class Properties "

    ''' <summary>
    ''' Object.Equals treats two Nothing values as equal and a value against Nothing as different.
    ''' For example, setting 5 then Nothing raises PropertyChanged once, while Nothing then Nothing
    ''' raises nothing.
    ''' </summary>
    Public Property OrderDetailsID As Integer?
        Get
            Return m_intOrderDetailsID
        End Get
        Set(value As Integer?)
            If Not Object.Equals(m_intOrderDetailsID, value) Then
                m_intOrderDetailsID = value
                RaisePropertyChanged("OrderDetailsID")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Because NULL loads as 0, a ProductID of 0 cannot be told apart from a NULL column.
    ''' </summary>
    Public Property ProductID As Integer
        Get
            Return m_intProductID
        End Get
        Set(value As Integer)
            If Not Object.Equals(m_intProductID, value) Then
                m_intProductID = value
                RaisePropertyChanged("ProductID")
            End If
        End Set
    End Property

    Public Property OrderItemQuantity As Decimal?
        Get
            Return m_decOrderItemQuantity
        End Get
        Set(value As Decimal?)
            If Not Object.Equals(m_decOrderItemQuantity, value) Then
                m_decOrderItemQuantity = value
                RaisePropertyChanged("OrderItemQuantity")
            End If
        End Set
    End Property

    Public Property OrderItemWeightBased As Boolean
        Get
            Return m_blnOrderItemWeightBased
        End Get
        Set(value As Boolean)
            If Not Object.Equals(m_blnOrderItemWeightBased, value) Then
                m_blnOrderItemWeightBased = value
                RaisePropertyChanged("OrderItemWeightBased")
            End If
        End Set
    End Property

    Public Property OrderItemWeight As Decimal?
        Get
            Return m_decOrderItemWeight
        End Get
        Set(value As Decimal?)
            If Not Object.Equals(m_decOrderItemWeight, value) Then
                m_decOrderItemWeight = value
                RaisePropertyChanged("OrderItemWeight")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Non-nullable, so a NULL price loads as 0D, the same as a real zero price.
    ''' </summary>
    Public Property ItemUnitPrice As Decimal
        Get
            Return m_decItemUnitPrice
        End Get
        Set(value As Decimal)
            If Not Object.Equals(m_decItemUnitPrice, value) Then
                m_decItemUnitPrice = value
                RaisePropertyChanged("ItemUnitPrice")
            End If
        End Set
    End Property

    Public Property OrderItemCost As Decimal?
        Get
            Return m_decOrderItemCost
        End Get
        Set(value As Decimal?)
            If Not Object.Equals(m_decOrderItemCost, value) Then
                m_decOrderItemCost = value
                RaisePropertyChanged("OrderItemCost")
            End If
        End Set
    End Property

    Public Property OrdersDetailProductTax As Boolean?
        Get
            Return m_blnOrdersDetailProductTax
        End Get
        Set(value As Boolean?)
            If Not Object.Equals(m_blnOrdersDetailProductTax, value) Then
                m_blnOrdersDetailProductTax = value
                RaisePropertyChanged("OrdersDetailProductTax")
            End If
        End Set
    End Property

    Public Property OrdersDetailCartonCount As Integer?
        Get
            Return m_intOrdersDetailCartonCount
        End Get
        Set(value As Integer?)
            If Not Object.Equals(m_intOrdersDetailCartonCount, value) Then
                m_intOrdersDetailCartonCount = value
                RaisePropertyChanged("OrdersDetailCartonCount")
            End If
        End Set
    End Property

    Public Property OrdersDetailMetaData As String
        Get
            Return m_strOrdersDetailMetaData
        End Get
        Set(value As String)
            If Not Object.Equals(m_strOrdersDetailMetaData, value) Then
                m_strOrdersDetailMetaData = value
                RaisePropertyChanged("OrdersDetailMetaData")
            End If
        End Set
    End Property

#End Region

#Region " Class Events "

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

#End Region

#Region " Class Methods "

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Copies one row into the backing fields without going through the setters, so loading raises
    ''' no events. Any field whose ordinal is -1 keeps its default: Nothing for the Nullable fields,
    ''' 0 or False for the others.
    ''' </summary>
    Public Sub New(drReader As SqlDataReader, oOrdinals As Ordinals)
        ' IsDBNull is checked first because CInt of DBNull.Value throws. New Integer?() is the
        ' typed Nothing that keeps the If expression Nullable.
        If oOrdinals.FieldOrderDetailsID > -1 Then m_intOrderDetailsID = If(drReader.IsDBNull(oOrdinals.FieldOrderDetailsID), New Integer?(), CInt(drReader(oOrdinals.FieldOrderDetailsID)))
        ' A NULL loads as 0, not as Nothing.
        If oOrdinals.FieldProductID > -1 Then m_intProductID = If(drReader.IsDBNull(oOrdinals.FieldProductID), 0, CInt(drReader(oOrdinals.FieldProductID)))
        If oOrdinals.FieldOrderItemQuantity > -1 Then m_decOrderItemQuantity = If(drReader.IsDBNull(oOrdinals.FieldOrderItemQuantity), New Decimal?(), CDec(drReader(oOrdinals.FieldOrderItemQuantity)))
        ' A NULL loads as False, so "not weight based" and "unknown" look the same.
        If oOrdinals.FieldOrderItemWeightBased > -1 Then m_blnOrderItemWeightBased = If(drReader.IsDBNull(oOrdinals.FieldOrderItemWeightBased), False, CBool(drReader(oOrdinals.FieldOrderItemWeightBased)))
        If oOrdinals.FieldOrderItemWeight > -1 Then m_decOrderItemWeight = If(drReader.IsDBNull(oOrdinals.FieldOrderItemWeight), New Decimal?(), CDec(drReader(oOrdinals.FieldOrderItemWeight)))
        ' A NULL loads as 0D.
        If oOrdinals.FieldItemUnitPrice > -1 Then m_decItemUnitPrice = If(drReader.IsDBNull(oOrdinals.FieldItemUnitPrice), 0D, CDec(drReader(oOrdinals.FieldItemUnitPrice)))
        If oOrdinals.FieldOrderItemCost > -1 Then m_decOrderItemCost = If(drReader.IsDBNull(oOrdinals.FieldOrderItemCost), New Decimal?(), CDec(drReader(oOrdinals.FieldOrderItemCost)))
        If oOrdinals.FieldOrdersDetailProductTax > -1 Then m_blnOrdersDetailProductTax = If(drReader.IsDBNull(oOrdinals.FieldOrdersDetailProductTax), New Boolean?(), CBool(drReader(oOrdinals.FieldOrdersDetailProductTax)))
        If oOrdinals.FieldOrdersDetailCartonCount > -1 Then m_intOrdersDetailCartonCount = If(drReader.IsDBNull(oOrdinals.FieldOrdersDetailCartonCount), New Integer?(), CInt(drReader(oOrdinals.FieldOrdersDetailCartonCount)))
        ' A NULL loads as Nothing, not as an empty string.
        If oOrdinals.FieldOrdersDetailMetaData > -1 Then m_strOrdersDetailMetaData = If(drReader.IsDBNull(oOrdinals.FieldOrdersDetailMetaData), Nothing, CStr(drReader(oOrdinals.FieldOrdersDetailMetaData)))
    End Sub

    Protected Sub RaisePropertyChanged(strPropertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(strPropertyName))
    End Sub

#End Region

#Region " Static Loader Functions "

    Public Shared Async Function LoadByOrderIDAsync(intOrderID As Integer, scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of List(Of DbSmsOrderDetail))
        ' Filters on the order number through an Int parameter and sorts by OrderDetailsID
        ' ascending. The returned list therefore follows detail ID order, for example IDs 12, 15,
        ' 20.
        Using scCommand As SqlCommand = CreateSelect(New String() {"[OrderID] = @OrderID"}, New SqlParameter() {CreateParam("@OrderID", SqlDbType.Int, intOrderID)}, New String() {"[OrderDetailsID]"}, scConnection, stTransaction)
            Return Await LoadFromCommandListAsync(scCommand)
        End Using
    End Function

#End Region

#Region " Utility functions "

    ''' <summary>
    ''' Maps the columns once, then reads every row. With no matches it returns an empty list, never
    ''' Nothing. Using closes the reader before the list is returned.
    ''' </summary>
    Protected Shared Async Function LoadFromCommandListAsync(scCommand As SqlCommand) As Task(Of List(Of DbSmsOrderDetail))
        Dim lstRecords As New List(Of DbSmsOrderDetail)
        Using drReader As SqlDataReader = Await scCommand.ExecuteReaderAsync()
            Dim oOrdinals As New Ordinals(drReader)
            Do While Await drReader.ReadAsync()
                lstRecords.Add(New DbSmsOrderDetail(drReader, oOrdinals))
            Loop
        End Using
        Return lstRecords
    End Function

    ''' <summary>
    ''' Sets only the name, type and value. Size, precision and direction keep the SqlParameter
    ''' defaults.
    ''' </summary>
    Protected Shared Function CreateParam(strName As String, sdtType As SqlDbType, objValue As Object) As SqlParameter
        Return New SqlParameter(strName, sdtType) With {.Value = objValue}
    End Function

    ''' <summary>
    ''' Emits SELECT &lt;EscapedSelectFields&gt; FROM [OrdersDetails], then "WHERE (a)" with each
    ''' further condition on its own "AND (b)" line. A sort list of {"[OrderDetailsID]"} appends
    ''' "ORDER BY [OrderDetailsID]". Where and sort strings are inserted as raw SQL text, so values
    ''' belong in aspParams, and a null or empty array leaves its clause out.
    ''' </summary>
    Protected Shared Function CreateSelect(astrWhere As String(), aspParams As SqlParameter(), astrSort As String(), scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
        Dim strSQL As String = "SELECT " & String.Join(", ", EscapedSelectFields) & vbCrLf & "FROM [OrdersDetails]"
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

#End Region

    Public NotInheritable Class Ordinals
        Public FieldOrderDetailsID As Integer
        Public FieldProductID As Integer
        Public FieldOrderItemQuantity As Integer
        Public FieldOrderItemWeightBased As Integer
        Public FieldOrderItemWeight As Integer
        Public FieldItemUnitPrice As Integer
        Public FieldOrderItemCost As Integer
        Public FieldOrdersDetailProductTax As Integer
        Public FieldOrdersDetailCartonCount As Integer
        Public FieldOrdersDetailMetaData As Integer

        ''' <summary>
        ''' Lowercases all reader column names and finds each target with IndexOf, which gives -1
        ''' for a missing column and the first position when a name repeats. The prefix is not
        ''' lowercased, so it must be passed in lower case to match.
        ''' </summary>
        Public Sub New(drReader As SqlDataReader, Optional strFieldPrefix As String = Nothing)
            Dim lstFields As New List(Of String)
            For intIndex As Integer = 0 To drReader.FieldCount - 1
                lstFields.Add(drReader.GetName(intIndex).ToLower())
            Next
            FieldOrderDetailsID = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "orderdetailsid")
            FieldProductID = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "productid")
            FieldOrderItemQuantity = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "orderitemquantity")
            FieldOrderItemWeightBased = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "orderitemweightbased")
            ' IndexOf compares whole strings, so "orderitemweight" never matches the
            ' "orderitemweightbased" column.
            FieldOrderItemWeight = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "orderitemweight")
            FieldItemUnitPrice = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "itemunitprice")
            FieldOrderItemCost = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "orderitemcost")
            FieldOrdersDetailProductTax = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "ordersdetailproducttax")
            FieldOrdersDetailCartonCount = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "ordersdetailcartoncount")
            FieldOrdersDetailMetaData = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "ordersdetailmetadata")
        End Sub
    End Class

End Class
