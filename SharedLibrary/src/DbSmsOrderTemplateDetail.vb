Imports System.ComponentModel
Imports System.Data.SqlClient

''' <summary>
''' One row of the SMS [OrderTemplatesDetails] table, in the form of the generated record classes, with the
''' members that the plug-ins call.
''' </summary>
Public Class DbSmsOrderTemplateDetail
    Implements INotifyPropertyChanged

#Region " Constants "

    ''' <summary>
    ''' Assigned to CommandTimeout on each command from CreateSelect. SqlCommand reads it in
    ''' seconds.
    ''' </summary>
    Public Const SQLTIMEOUT As Integer = 30000

#End Region

#Region " Class Member Declarations "

    Private m_intOrderTemplateID As Integer
    Private m_intProductID As Integer
    Private m_decOrderTemplatePrice As Decimal?

    ''' <summary>
    ''' Each name is resolved by Ordinals. If one is removed, its ordinal becomes -1 and the field
    ''' keeps its default.
    ''' </summary>
    Public Shared ReadOnly EscapedSelectFields As String() = {"[OrderTemplateID]", "[ProductID]", "[OrderTemplatePrice]"}

#End Region

#Region " Class Properties "

    ''' <summary>
    ''' The setter raises PropertyChanged only on an actual change, as judged by Object.Equals.
    ''' </summary>
    Public Property OrderTemplateID As Integer
        Get
            Return m_intOrderTemplateID
        End Get
        Set(value As Integer)
            If Not Object.Equals(m_intOrderTemplateID, value) Then
                m_intOrderTemplateID = value
                RaisePropertyChanged("OrderTemplateID")
            End If
        End Set
    End Property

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

    ''' <summary>
    ''' Nothing compared with Nothing counts as equal, so the event fires only when the price truly
    ''' changes, for example from 9.50 to Nothing.
    ''' </summary>
    Public Property OrderTemplatePrice As Decimal?
        Get
            Return m_decOrderTemplatePrice
        End Get
        Set(value As Decimal?)
            If Not Object.Equals(m_decOrderTemplatePrice, value) Then
                m_decOrderTemplatePrice = value
                RaisePropertyChanged("OrderTemplatePrice")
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
    ''' Fills the fields straight from the row, so no PropertyChanged is raised during loading. A
    ''' column with ordinal -1 is skipped.
    ''' </summary>
    Public Sub New(drReader As SqlDataReader, oOrdinals As Ordinals)
        ' A NULL template ID loads as 0, the same value as an unmapped column.
        If oOrdinals.FieldOrderTemplateID > -1 Then m_intOrderTemplateID = If(drReader.IsDBNull(oOrdinals.FieldOrderTemplateID), 0, CInt(drReader(oOrdinals.FieldOrderTemplateID)))
        ' A NULL product ID loads as 0.
        If oOrdinals.FieldProductID > -1 Then m_intProductID = If(drReader.IsDBNull(oOrdinals.FieldProductID), 0, CInt(drReader(oOrdinals.FieldProductID)))
        ' A NULL price stays Nothing, so callers can tell "no price" from a price of 0.
        If oOrdinals.FieldOrderTemplatePrice > -1 Then m_decOrderTemplatePrice = If(drReader.IsDBNull(oOrdinals.FieldOrderTemplatePrice), New Decimal?(), CDec(drReader(oOrdinals.FieldOrderTemplatePrice)))
    End Sub

    Protected Sub RaisePropertyChanged(strPropertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(strPropertyName))
    End Sub

#End Region

#Region " Static Loader Functions "

    ''' <summary>
    ''' No filter, sort or parameters are passed, so the command is just SELECT [OrderTemplateID],
    ''' [ProductID], [OrderTemplatePrice] FROM [OrderTemplatesDetails]. Every row of the table is
    ''' loaded into the list, in the server's order.
    ''' </summary>
    Public Shared Async Function LoadAllAsync(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of List(Of DbSmsOrderTemplateDetail))
        Using scCommand As SqlCommand = CreateSelect(Nothing, Nothing, Nothing, scConnection, stTransaction)
            Return Await LoadFromCommandListAsync(scCommand)
        End Using
    End Function

#End Region

#Region " Utility functions "

    ''' <summary>
    ''' Maps the columns once before reading, then adds one record per row. An empty table gives an
    ''' empty list, not Nothing.
    ''' </summary>
    Protected Shared Async Function LoadFromCommandListAsync(scCommand As SqlCommand) As Task(Of List(Of DbSmsOrderTemplateDetail))
        Dim lstRecords As New List(Of DbSmsOrderTemplateDetail)
        Using drReader As SqlDataReader = Await scCommand.ExecuteReaderAsync()
            Dim oOrdinals As New Ordinals(drReader)
            Do While Await drReader.ReadAsync()
                lstRecords.Add(New DbSmsOrderTemplateDetail(drReader, oOrdinals))
            Loop
        End Using
        Return lstRecords
    End Function

    ''' <summary>
    ''' Only the name, type and value are set. The other SqlParameter settings keep their defaults.
    ''' </summary>
    Protected Shared Function CreateParam(strName As String, sdtType As SqlDbType, objValue As Object) As SqlParameter
        Return New SqlParameter(strName, sdtType) With {.Value = objValue}
    End Function

    ''' <summary>
    ''' Called here with all three arrays as Nothing, so neither WHERE nor ORDER BY is added and no
    ''' parameters are attached. Non-empty arrays would add "WHERE (a)" plus "AND (b)" lines and
    ''' "ORDER BY x, y", with the strings inserted as raw SQL.
    ''' </summary>
    Protected Shared Function CreateSelect(astrWhere As String(), aspParams As SqlParameter(), astrSort As String(), scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
        Dim strSQL As String = "SELECT " & String.Join(", ", EscapedSelectFields) & vbCrLf & "FROM [OrderTemplatesDetails]"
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
        Public FieldOrderTemplateID As Integer
        Public FieldProductID As Integer
        Public FieldOrderTemplatePrice As Integer

        ''' <summary>
        ''' Each reader column name is lowercased, and IndexOf then finds the lowercase target,
        ''' returning -1 if it is absent. The optional prefix is not lowercased, so it matches only
        ''' in lower case.
        ''' </summary>
        Public Sub New(drReader As SqlDataReader, Optional strFieldPrefix As String = Nothing)
            Dim lstFields As New List(Of String)
            For intIndex As Integer = 0 To drReader.FieldCount - 1
                lstFields.Add(drReader.GetName(intIndex).ToLower())
            Next
            FieldOrderTemplateID = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "ordertemplateid")
            FieldProductID = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "productid")
            FieldOrderTemplatePrice = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "ordertemplateprice")
        End Sub
    End Class

End Class
