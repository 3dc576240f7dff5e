Imports System.ComponentModel
Imports System.Data.SqlClient

''' <summary>
''' One row of the SMS [CompanyProduct] table, in the form of the generated record classes, with the
''' members that the plug-ins call.
''' </summary>
Public Class DbSmsCompanyProduct
    Implements INotifyPropertyChanged

#Region " Constants "

    ''' <summary>
    ''' Applied as the CommandTimeout of every command that CreateSelect builds.
    ''' </summary>
    Public Const SQLTIMEOUT As Integer = 30000

#End Region

#Region " Class Member Declarations "

    Private m_intCompanyProductID As Integer
    Private m_intCompanyID As Integer
    Private m_intProductID As Integer

    ''' <summary>
    ''' Column list of the SELECT that CreateSelect writes. Ordinals finds columns by name, so
    ''' reordering this array does not change how rows are read.
    ''' </summary>
    Public Shared ReadOnly EscapedSelectFields As String() = {"[CompanyProductID]", "[CompanyID]", "[ProductID]"}

#End Region

#Region " Class Properties "

    Public Property CompanyProductID As Integer
        Get
            Return m_intCompanyProductID
        End Get
        Set(value As Integer)
            ' The backing field is overwritten and PropertyChanged raised only when the new value
            ' differs, so assigning the same value raises no event.
            If Not Object.Equals(m_intCompanyProductID, value) Then
                m_intCompanyProductID = value
                RaisePropertyChanged("CompanyProductID")
            End If
        End Set
    End Property

    Public Property CompanyID As Integer
        Get
            Return m_intCompanyID
        End Get
        Set(value As Integer)
            If Not Object.Equals(m_intCompanyID, value) Then
                m_intCompanyID = value
                RaisePropertyChanged("CompanyID")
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

#End Region

#Region " Class Events "

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

#End Region

#Region " Class Methods "

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Fills the backing fields directly, so loading raises no PropertyChanged. An ordinal of -1
    ''' means the column is absent from the result, and that field keeps its default of 0. A NULL
    ''' CompanyID or ProductID is stored as 0, while CompanyProductID is converted without a DBNull
    ''' check.
    ''' </summary>
    Public Sub New(drReader As SqlDataReader, oOrdinals As Ordinals)
        If oOrdinals.FieldCompanyProductID > -1 Then m_intCompanyProductID = CInt(drReader(oOrdinals.FieldCompanyProductID))
        If oOrdinals.FieldCompanyID > -1 Then m_intCompanyID = If(drReader.IsDBNull(oOrdinals.FieldCompanyID), 0, CInt(drReader(oOrdinals.FieldCompanyID)))
        If oOrdinals.FieldProductID > -1 Then m_intProductID = If(drReader.IsDBNull(oOrdinals.FieldProductID), 0, CInt(drReader(oOrdinals.FieldProductID)))
    End Sub

    Protected Sub RaisePropertyChanged(strPropertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(strPropertyName))
    End Sub

#End Region

#Region " Static Loader Functions "

    ''' <summary>
    ''' Selects the rows whose CompanyProductActive bit equals blnActive, with no ORDER BY, so row
    ''' order is whatever the server returns. The filter column is not among the selected fields.
    ''' The connection must already be open. stTransaction may be Nothing when no transaction is in
    ''' use.
    ''' </summary>
    Public Shared Async Function LoadAllActiveAsync(blnActive As Boolean, scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of List(Of DbSmsCompanyProduct))
        Using scCommand As SqlCommand = CreateSelect(New String() {"[CompanyProductActive] = @CompanyProductActive"}, New SqlParameter() {CreateParam("@CompanyProductActive", SqlDbType.Bit, blnActive)}, Nothing, scConnection, stTransaction)
            ' The command is disposed only after the awaited reader has been fully read into the
            ' list.
            Return Await LoadFromCommandListAsync(scCommand)
        End Using
    End Function

#End Region

#Region " Utility functions "

    ''' <summary>
    ''' Reads every row into a new list and returns an empty list when nothing matches. Ordinals is
    ''' built once per reader, and every row's constructor reuses it.
    ''' </summary>
    Protected Shared Async Function LoadFromCommandListAsync(scCommand As SqlCommand) As Task(Of List(Of DbSmsCompanyProduct))
        Dim lstRecords As New List(Of DbSmsCompanyProduct)
        Using drReader As SqlDataReader = Await scCommand.ExecuteReaderAsync()
            Dim oOrdinals As New Ordinals(drReader)
            Do While Await drReader.ReadAsync()
                lstRecords.Add(New DbSmsCompanyProduct(drReader, oOrdinals))
            Loop
        End Using
        Return lstRecords
    End Function

    Protected Shared Function CreateParam(strName As String, sdtType As SqlDbType, objValue As Object) As SqlParameter
        ' The value is attached as given. The caller chooses sdtType so that the value matches it.
        Return New SqlParameter(strName, sdtType) With {.Value = objValue}
    End Function

    Protected Shared Function CreateSelect(astrWhere As String(), aspParams As SqlParameter(), astrSort As String(), scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
        Dim strSQL As String = "SELECT " & String.Join(", ", EscapedSelectFields) & vbCrLf & "FROM [CompanyProduct]"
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
        Public FieldCompanyProductID As Integer
        Public FieldCompanyID As Integer
        Public FieldProductID As Integer

        ''' <summary>
        ''' Lowercases each column name and records the index of the first name matching each field.
        ''' The prefix is prepended unchanged, so only a lowercase prefix can match. IndexOf gives
        ''' -1 for a missing column, which the record constructor treats as absent.
        ''' </summary>
        Public Sub New(drReader As SqlDataReader, Optional strFieldPrefix As String = Nothing)
            Dim lstFields As New List(Of String)
            For intIndex As Integer = 0 To drReader.FieldCount - 1
                lstFields.Add(drReader.GetName(intIndex).ToLower())
            Next
            FieldCompanyProductID = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "companyproductid")
            FieldCompanyID = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "companyid")
            FieldProductID = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "productid")
        End Sub
    End Class

End Class
