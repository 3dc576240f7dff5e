Imports System.ComponentModel
Imports System.Data.SqlClient

''' <summary>
''' One row of the SMS [OrdersLocation] table, in the form of the generated record classes, with the
''' members that the plug-ins call.
''' </summary>
Public Class DbSmsOrdersLocation
    Implements INotifyPropertyChanged

#Region " Constants "

    ''' <summary>
    ''' Assigned to CommandTimeout on each command from CreateSelect. SqlCommand reads it as
    ''' seconds.
    ''' </summary>
    Public Const SQLTIMEOUT As Integer = 30000

#End Region

#Region " Class Member Declarations "

    Private m_intOrdersLocationID As Integer
    Private m_strOrdersLocationDescription As String

    ''' <summary>
    ''' These names are resolved by Ordinals. A column left out gets ordinal -1 and its field stays
    ''' at the default.
    ''' </summary>
    Public Shared ReadOnly EscapedSelectFields As String() = {"[OrdersLocationID]", "[OrdersLocationDescription]"}

#End Region

#Region " Class Properties "

    ''' <summary>
    ''' The setter raises PropertyChanged only when Object.Equals finds the value changed.
    ''' </summary>
    Public Property OrdersLocationID As Integer
        Get
            Return m_intOrdersLocationID
        End Get
        Set(value As Integer)
            If Not Object.Equals(m_intOrdersLocationID, value) Then
                m_intOrdersLocationID = value
                RaisePropertyChanged("OrdersLocationID")
            End If
        End Set
    End Property

    Public Property OrdersLocationDescription As String
        Get
            Return m_strOrdersLocationDescription
        End Get
        Set(value As String)
            If Not Object.Equals(m_strOrdersLocationDescription, value) Then
                m_strOrdersLocationDescription = value
                RaisePropertyChanged("OrdersLocationDescription")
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
    ''' Writes the fields directly, so loading raises no events. A column with ordinal -1 is
    ''' skipped.
    ''' </summary>
    Public Sub New(drReader As SqlDataReader, oOrdinals As Ordinals)
        ' There is no DBNull check, so the column must hold a value. CInt of DBNull.Value throws
        ' InvalidCastException.
        If oOrdinals.FieldOrdersLocationID > -1 Then m_intOrdersLocationID = CInt(drReader(oOrdinals.FieldOrdersLocationID))
        ' A NULL description loads as Nothing.
        If oOrdinals.FieldOrdersLocationDescription > -1 Then m_strOrdersLocationDescription = If(drReader.IsDBNull(oOrdinals.FieldOrdersLocationDescription), Nothing, CStr(drReader(oOrdinals.FieldOrdersLocationDescription)))
    End Sub

    Protected Sub RaisePropertyChanged(strPropertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(strPropertyName))
    End Sub

#End Region

#Region " Static Loader Functions "

    ''' <summary>
    ''' Always passes True for OrdersLocationActive, so only active locations are returned, with no
    ''' sort and in the server's order.
    ''' </summary>
    Public Shared Async Function LoadAllActiveAsync(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of List(Of DbSmsOrdersLocation))
        Using scCommand As SqlCommand = CreateSelect(New String() {"[OrdersLocationActive] = @OrdersLocationActive"}, New SqlParameter() {CreateParam("@OrdersLocationActive", SqlDbType.Bit, True)}, Nothing, scConnection, stTransaction)
            Return Await LoadFromCommandListAsync(scCommand)
        End Using
    End Function

    Public Shared Async Function LoadByDescriptionActiveAsync(strDescription As String, scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of DbSmsOrdersLocation)
        Using scCommand As SqlCommand = CreateSelect(New String() {"[OrdersLocationDescription] = @OrdersLocationDescription", "[OrdersLocationActive] = @OrdersLocationActive"}, New SqlParameter() {CreateParam("@OrdersLocationDescription", SqlDbType.NVarChar, strDescription), CreateParam("@OrdersLocationActive", SqlDbType.Bit, True)}, Nothing, scConnection, stTransaction)
            Return Await LoadFromCommandAsync(scCommand)
        End Using
    End Function

#End Region

#Region " Utility functions "

    ''' <summary>
    ''' Maps the columns once and reads at most one row. Any later matching rows are left unread
    ''' when the Using closes the reader.
    ''' </summary>
    Protected Shared Async Function LoadFromCommandAsync(scCommand As SqlCommand) As Task(Of DbSmsOrdersLocation)
        Dim oRecord As DbSmsOrdersLocation = Nothing
        Using drReader As SqlDataReader = Await scCommand.ExecuteReaderAsync()
            Dim oOrdinals As New Ordinals(drReader)
            If Await drReader.ReadAsync() Then oRecord = New DbSmsOrdersLocation(drReader, oOrdinals)
        End Using
        Return oRecord
    End Function

    ''' <summary>
    ''' Reads every row into the list and returns an empty list, never Nothing, when no row matches.
    ''' </summary>
    Protected Shared Async Function LoadFromCommandListAsync(scCommand As SqlCommand) As Task(Of List(Of DbSmsOrdersLocation))
        Dim lstRecords As New List(Of DbSmsOrdersLocation)
        Using drReader As SqlDataReader = Await scCommand.ExecuteReaderAsync()
            Dim oOrdinals As New Ordinals(drReader)
            Do While Await drReader.ReadAsync()
                lstRecords.Add(New DbSmsOrdersLocation(drReader, oOrdinals))
            Loop
        End Using
        Return lstRecords
    End Function

    Protected Shared Function CreateParam(strName As String, sdtType As SqlDbType, objValue As Object) As SqlParameter
        Return New SqlParameter(strName, sdtType) With {.Value = objValue}
    End Function

    ''' <summary>
    ''' Produces SELECT [OrdersLocationID], [OrdersLocationDescription] FROM [OrdersLocation], then
    ''' one "WHERE (a)" line and one "AND (b)" line per further condition, plus an optional ORDER
    ''' BY. The strings are inserted as raw SQL, so values belong in aspParams, and the caller
    ''' disposes the returned command.
    ''' </summary>
    Protected Shared Function CreateSelect(astrWhere As String(), aspParams As SqlParameter(), astrSort As String(), scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
        Dim strSQL As String = "SELECT " & String.Join(", ", EscapedSelectFields) & vbCrLf & "FROM [OrdersLocation]"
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
        Public FieldOrdersLocationID As Integer
        Public FieldOrdersLocationDescription As Integer

        ''' <summary>
        ''' Lowercases the reader column names and finds each target with IndexOf, giving -1 for a
        ''' missing column and the first position for a repeated name. The prefix is used as given,
        ''' so it must be lower case to match.
        ''' </summary>
        Public Sub New(drReader As SqlDataReader, Optional strFieldPrefix As String = Nothing)
            Dim lstFields As New List(Of String)
            For intIndex As Integer = 0 To drReader.FieldCount - 1
                lstFields.Add(drReader.GetName(intIndex).ToLower())
            Next
            FieldOrdersLocationID = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "orderslocationid")
            FieldOrdersLocationDescription = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "orderslocationdescription")
        End Sub
    End Class

End Class
