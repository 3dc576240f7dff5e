Imports System.ComponentModel
Imports System.Data.SqlClient

''' <summary>
''' One row of the SMS [OrdersDelivery] table, in the form of the generated record classes, with the
''' members that the plug-ins call.
''' </summary>
Public Class DbSmsOrderDelivery
    Implements INotifyPropertyChanged

#Region " Constants "

    ''' <summary>
    ''' Assigned to CommandTimeout on each command that CreateSelect builds. SqlCommand reads that
    ''' property as a count of seconds.
    ''' </summary>
    Public Const SQLTIMEOUT As Integer = 30000
    Public Shared ReadOnly FieldLength_OrderDeliveryEmail As Integer = 100

#End Region

#Region " Class Member Declarations "

    Private m_gOrderDeliveryID As Guid
    Private m_strOrderDeliveryExternalIdentifier As String

    ''' <summary>
    ''' CreateSelect joins these names into the SELECT list. A column that Ordinals looks up but
    ''' that is missing here gets ordinal -1, and the constructor then leaves its field at the
    ''' default.
    ''' </summary>
    Public Shared ReadOnly EscapedSelectFields As String() = {"[OrderDeliveryID]", "[OrderDeliveryExternalIdentifier]"}

#End Region

#Region " Class Properties "

    ''' <summary>
    ''' The setter raises PropertyChanged only when Object.Equals finds the new Guid different, so
    ''' assigning the same value again raises nothing.
    ''' </summary>
    Public Property OrderDeliveryID As Guid
        Get
            Return m_gOrderDeliveryID
        End Get
        Set(value As Guid)
            If Not Object.Equals(m_gOrderDeliveryID, value) Then
                m_gOrderDeliveryID = value
                RaisePropertyChanged("OrderDeliveryID")
            End If
        End Set
    End Property

    Public Property OrderDeliveryExternalIdentifier As String
        Get
            Return m_strOrderDeliveryExternalIdentifier
        End Get
        Set(value As String)
            If Not Object.Equals(m_strOrderDeliveryExternalIdentifier, value) Then
                m_strOrderDeliveryExternalIdentifier = value
                RaisePropertyChanged("OrderDeliveryExternalIdentifier")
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
    ''' Writes the backing fields directly, so building a record from a row raises no
    ''' PropertyChanged. A column whose ordinal is -1 is skipped and keeps its default value.
    ''' </summary>
    Public Sub New(drReader As SqlDataReader, oOrdinals As Ordinals)
        ' There is no DBNull check, so this column must hold a value. DirectCast of DBNull.Value
        ' to Guid throws InvalidCastException.
        If oOrdinals.FieldOrderDeliveryID > -1 Then m_gOrderDeliveryID = DirectCast(drReader(oOrdinals.FieldOrderDeliveryID), Guid)
        ' A NULL column loads as Nothing, not as an empty string.
        If oOrdinals.FieldOrderDeliveryExternalIdentifier > -1 Then m_strOrderDeliveryExternalIdentifier = If(drReader.IsDBNull(oOrdinals.FieldOrderDeliveryExternalIdentifier), Nothing, CStr(drReader(oOrdinals.FieldOrderDeliveryExternalIdentifier)))
    End Sub

    Protected Sub RaisePropertyChanged(strPropertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(strPropertyName))
    End Sub

#End Region

#Region " Static Loader Functions "

    ''' <summary>
    ''' Returns the delivery row for the order, or Nothing when no row has that OrderID. The order
    ''' number goes in as an Int parameter, not as SQL text, and Using disposes the command once the
    ''' load finishes.
    ''' </summary>
    Public Shared Async Function LoadByOrderIDAsync(intOrderID As Integer, scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of DbSmsOrderDelivery)
        Using scCommand As SqlCommand = CreateSelect(New String() {"[OrderID] = @OrderID"}, New SqlParameter() {CreateParam("@OrderID", SqlDbType.Int, intOrderID)}, Nothing, scConnection, stTransaction)
            Return Await LoadFromCommandAsync(scCommand)
        End Using
    End Function

#End Region

#Region " Utility functions "

    ''' <summary>
    ''' Ordinals is computed once from the reader schema before the first read. Only the first row
    ''' becomes a record. With no sort passed in, the row kept among several matches is whichever
    ''' the server returns first.
    ''' </summary>
    Protected Shared Async Function LoadFromCommandAsync(scCommand As SqlCommand) As Task(Of DbSmsOrderDelivery)
        Dim oRecord As DbSmsOrderDelivery = Nothing
        Using drReader As SqlDataReader = Await scCommand.ExecuteReaderAsync()
            Dim oOrdinals As New Ordinals(drReader)
            If Await drReader.ReadAsync() Then oRecord = New DbSmsOrderDelivery(drReader, oOrdinals)
        End Using
        Return oRecord
    End Function

    Protected Shared Function CreateParam(strName As String, sdtType As SqlDbType, objValue As Object) As SqlParameter
        Return New SqlParameter(strName, sdtType) With {.Value = objValue}
    End Function

    Protected Shared Function CreateSelect(astrWhere As String(), aspParams As SqlParameter(), astrSort As String(), scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
        Dim strSQL As String = "SELECT " & String.Join(", ", EscapedSelectFields) & vbCrLf & "FROM [OrdersDelivery]"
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
        Public FieldOrderDeliveryID As Integer
        Public FieldOrderDeliveryExternalIdentifier As Integer

        ''' <summary>
        ''' Lowercases every result column name, then finds each wanted lowercase name with IndexOf.
        ''' A missing column gives -1, and with duplicate names the first one wins. The prefix is
        ''' prepended unchanged, so it matches only when passed in lower case, and Nothing means no
        ''' prefix.
        ''' </summary>
        Public Sub New(drReader As SqlDataReader, Optional strFieldPrefix As String = Nothing)
            Dim lstFields As New List(Of String)
            For intIndex As Integer = 0 To drReader.FieldCount - 1
                lstFields.Add(drReader.GetName(intIndex).ToLower())
            Next
            FieldOrderDeliveryID = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "orderdeliveryid")
            FieldOrderDeliveryExternalIdentifier = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "orderdeliveryexternalidentifier")
        End Sub
    End Class

End Class
