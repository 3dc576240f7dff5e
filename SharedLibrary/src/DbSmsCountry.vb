Imports System.ComponentModel
Imports System.Data.SqlClient

''' <summary>
''' One row of the SMS [Country] table, in the form of the generated record classes, with the
''' members that the plug-ins call.
''' </summary>
Public Class DbSmsCountry
    Implements INotifyPropertyChanged

#Region " Constants "

    Public Const SQLTIMEOUT As Integer = 30000

#End Region

#Region " Class Member Declarations "

    Private m_gCountryID As Guid

    ''' <summary>
    ''' Column list used by CreateSelect. It must stay in step with the Ordinals fields and the
    ''' reader constructor, which read the same columns by position.
    ''' </summary>
    Public Shared ReadOnly EscapedSelectFields As String() = {"[CountryID]"}

#End Region

#Region " Class Properties "

    Public Property CountryID As Guid
        Get
            Return m_gCountryID
        End Get
        Set(value As Guid)
            ' Guid is a value type, so Object.Equals compares the boxed values. Setting the same
            ' Guid again neither stores it nor raises PropertyChanged.
            If Not Object.Equals(m_gCountryID, value) Then
                m_gCountryID = value
                RaisePropertyChanged("CountryID")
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

    Public Sub New(drReader As SqlDataReader, oOrdinals As Ordinals)
        ' DirectCast needs the column value to already be a boxed Guid; any other type throws
        ' InvalidCastException. When Ordinals reports -1 for a missing column, the ID keeps the
        ' default empty Guid.
        If oOrdinals.FieldCountryID > -1 Then m_gCountryID = DirectCast(drReader(oOrdinals.FieldCountryID), Guid)
    End Sub

    Protected Sub RaisePropertyChanged(strPropertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(strPropertyName))
    End Sub

#End Region

#Region " Static Loader Functions "

    ''' <summary>
    ''' Looks up the first [Country] row with this exact [CountryName], passed as an NVarChar
    ''' parameter. Returns Nothing when there is no such row.
    ''' </summary>
    Public Shared Async Function LoadByNameAsync(strCountryName As String, scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of DbSmsCountry)
        Using scCommand As SqlCommand = CreateSelect(New String() {"[CountryName] = @CountryName"}, New SqlParameter() {CreateParam("@CountryName", SqlDbType.NVarChar, strCountryName)}, Nothing, scConnection, stTransaction)
            Return Await LoadFromCommandAsync(scCommand)
        End Using
    End Function

#End Region

#Region " Utility functions "

    ''' <summary>
    ''' The reader is closed by the Using block before the record is returned. Rows after the first
    ''' are never read, and no row at all yields Nothing.
    ''' </summary>
    Protected Shared Async Function LoadFromCommandAsync(scCommand As SqlCommand) As Task(Of DbSmsCountry)
        Dim oRecord As DbSmsCountry = Nothing
        Using drReader As SqlDataReader = Await scCommand.ExecuteReaderAsync()
            Dim oOrdinals As New Ordinals(drReader)
            If Await drReader.ReadAsync() Then oRecord = New DbSmsCountry(drReader, oOrdinals)
        End Using
        Return oRecord
    End Function

    Protected Shared Function CreateParam(strName As String, sdtType As SqlDbType, objValue As Object) As SqlParameter
        Return New SqlParameter(strName, sdtType) With {.Value = objValue}
    End Function

    ''' <summary>
    ''' Builds SELECT [CountryID] FROM [Country] and adds WHERE and ORDER BY only for non-empty
    ''' arrays. Each condition sits in its own parentheses joined by AND, so a condition containing
    ''' OR keeps its meaning. Disposing the command falls to the caller.
    ''' </summary>
    Protected Shared Function CreateSelect(astrWhere As String(), aspParams As SqlParameter(), astrSort As String(), scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
        Dim strSQL As String = "SELECT " & String.Join(", ", EscapedSelectFields) & vbCrLf & "FROM [Country]"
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

    ''' <summary>
    ''' Column positions found once per reader and shared by every row built from it.
    ''' </summary>
    Public NotInheritable Class Ordinals
        Public FieldCountryID As Integer

        Public Sub New(drReader As SqlDataReader, Optional strFieldPrefix As String = Nothing)
            Dim lstFields As New List(Of String)
            For intIndex As Integer = 0 To drReader.FieldCount - 1
                lstFields.Add(drReader.GetName(intIndex).ToLower())
            Next
            ' Searches the lowercased column names for the prefix followed by "countryid". The
            ' prefix is not lowercased here, so a mixed-case prefix never matches. A missing
            ' column gives -1.
            FieldCountryID = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "countryid")
        End Sub
    End Class

End Class
