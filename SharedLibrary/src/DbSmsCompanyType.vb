Imports System.ComponentModel
Imports System.Data.SqlClient

''' <summary>
''' One row of the SMS [CompanyType] table, in the form of the generated record classes, with the
''' members that the plug-ins call.
''' </summary>
Public Class DbSmsCompanyType
    Implements INotifyPropertyChanged

#Region " Constants "

    Public Const SQLTIMEOUT As Integer = 30000

#End Region

#Region " Class Member Declarations "

    Private m_intCompanyTypeID As Integer

    ''' <summary>
    ''' CreateSelect puts exactly these columns after SELECT. The Ordinals class and the reader
    ''' constructor look up the same columns, so a column added here needs a matching Ordinals
    ''' field, lookup and constructor read.
    ''' </summary>
    Public Shared ReadOnly EscapedSelectFields As String() = {"[CompanyTypeID]"}

#End Region

#Region " Class Properties "

    Public Property CompanyTypeID As Integer
        Get
            Return m_intCompanyTypeID
        End Get
        Set(value As Integer)
            ' Object.Equals boxes both integers and compares their values. Assigning the value
            ' already held therefore raises no PropertyChanged.
            If Not Object.Equals(m_intCompanyTypeID, value) Then
                m_intCompanyTypeID = value
                RaisePropertyChanged("CompanyTypeID")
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
    ''' The field is filled only when Ordinals found the column. An index of -1 means the column is
    ''' absent from the result, and the ID then stays 0.
    ''' </summary>
    Public Sub New(drReader As SqlDataReader, oOrdinals As Ordinals)
        If oOrdinals.FieldCompanyTypeID > -1 Then m_intCompanyTypeID = CInt(drReader(oOrdinals.FieldCompanyTypeID))
    End Sub

    Protected Sub RaisePropertyChanged(strPropertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(strPropertyName))
    End Sub

#End Region

#Region " Static Loader Functions "

    ''' <summary>
    ''' Returns the record for the first row whose [CompanyTypeDesc] equals the given text, or
    ''' Nothing when no row matches. The text travels as an NVarChar parameter rather than being
    ''' joined into the SQL.
    ''' </summary>
    Public Shared Async Function LoadByCompanyTypeDescAsync(strCompanyTypeDesc As String, scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of DbSmsCompanyType)
        Using scCommand As SqlCommand = CreateSelect(New String() {"[CompanyTypeDesc] = @CompanyTypeDesc"}, New SqlParameter() {CreateParam("@CompanyTypeDesc", SqlDbType.NVarChar, strCompanyTypeDesc)}, Nothing, scConnection, stTransaction)
            Return Await LoadFromCommandAsync(scCommand)
        End Using
    End Function

#End Region

#Region " Utility functions "

    ''' <summary>
    ''' Ordinals are worked out once from the reader's columns before any row is read. Only the
    ''' first row is mapped, so further rows are ignored, and an empty result gives Nothing.
    ''' </summary>
    Protected Shared Async Function LoadFromCommandAsync(scCommand As SqlCommand) As Task(Of DbSmsCompanyType)
        Dim oRecord As DbSmsCompanyType = Nothing
        Using drReader As SqlDataReader = Await scCommand.ExecuteReaderAsync()
            Dim oOrdinals As New Ordinals(drReader)
            If Await drReader.ReadAsync() Then oRecord = New DbSmsCompanyType(drReader, oOrdinals)
        End Using
        Return oRecord
    End Function

    Protected Shared Function CreateParam(strName As String, sdtType As SqlDbType, objValue As Object) As SqlParameter
        Return New SqlParameter(strName, sdtType) With {.Value = objValue}
    End Function

    Protected Shared Function CreateSelect(astrWhere As String(), aspParams As SqlParameter(), astrSort As String(), scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
        Dim strSQL As String = "SELECT " & String.Join(", ", EscapedSelectFields) & vbCrLf & "FROM [CompanyType]"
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
    ''' Holds the reader position of each known column, so rows are read by index instead of by
    ''' name.
    ''' </summary>
    Public NotInheritable Class Ordinals
        Public FieldCompanyTypeID As Integer

        Public Sub New(drReader As SqlDataReader, Optional strFieldPrefix As String = Nothing)
            Dim lstFields As New List(Of String)
            For intIndex As Integer = 0 To drReader.FieldCount - 1
                lstFields.Add(drReader.GetName(intIndex).ToLower())
            Next
            ' Reader names are lowercased before the search, and the prefix is put in front of the
            ' lowercase column name. A prefix of "ct_" looks for "ct_companytypeid", so the prefix
            ' must itself be lowercase to match. IndexOf gives -1 when nothing matches.
            FieldCompanyTypeID = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "companytypeid")
        End Sub
    End Class

End Class
