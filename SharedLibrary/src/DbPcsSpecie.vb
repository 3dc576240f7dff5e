Imports System.Data.SqlClient

''' <summary>
''' One row of the PCS [Specie] table.
''' </summary>
Public Class DbPcsSpecie : Implements ComponentModel.INotifyPropertyChanged

#Region " Constants "

    ''' <summary>
    ''' CreateSelect stores this in CommandTimeout, measured in seconds, allowing 30000 seconds per
    ''' query.
    ''' </summary>
    Public Const SQLTIMEOUT As Integer = 30000

    ''' <summary>
    ''' Bracketed column names in the order used by the reader constructor.
    ''' </summary>
    Public Shared ReadOnly EscapedSelectFields As String() = New String() {"[fldSpecieCode]", "[fldSpecieDescription]"}

#End Region

#Region " Class Member Declarations "

    ''' <summary>
    ''' The reader constructors set this and the description directly, so loading raises no change
    ''' events.
    ''' </summary>
    Private m_shtfldSpecieCode As Short
    Private m_strfldSpecieDescription As String

#End Region

#Region " Class Properties "

    Public Property fldSpecieCode As Short
        Get
            Return m_shtfldSpecieCode
        End Get
        Set(value As Short)
            ' The Short values are boxed and compared by value, so an unchanged code raises no
            ' event.
            If (Not Object.Equals(m_shtfldSpecieCode, value)) Then
                m_shtfldSpecieCode = value
                RaisePropertyChanged("fldSpecieCode")
            End If
        End Set
    End Property

    Public Property fldSpecieDescription As String
        Get
            Return m_strfldSpecieDescription
        End Get
        Set(value As String)
            ' Strings compare by content, and Nothing differs from an empty string, so that switch
            ' still notifies.
            If (Not Object.Equals(m_strfldSpecieDescription, value)) Then
                m_strfldSpecieDescription = value
                RaisePropertyChanged("fldSpecieDescription")
            End If
        End Set
    End Property

#End Region

#Region " Class Events "

    Public Event PropertyChanged As ComponentModel.PropertyChangedEventHandler Implements ComponentModel.INotifyPropertyChanged.PropertyChanged

#End Region

#Region " Class Methods "

    ''' <summary>
    ''' The code stays 0 and the description Nothing until they are set.
    ''' </summary>
    Public Sub New()

    End Sub

    ''' <summary>
    ''' Reads columns by position in the order of EscapedSelectFields; a NULL column gives the
    ''' property type's default.
    ''' </summary>
    Protected Sub New(ByVal drReader As SqlDataReader)
        ' NULL becomes an Object Nothing, which CShort maps to 0 and CStr leaves as Nothing. A
        ' value outside -32768 to 32767 makes CShort throw OverflowException.
        m_shtfldSpecieCode = CShort(If(drReader.IsDBNull(0), Nothing, drReader(0)))
        m_strfldSpecieDescription = CStr(If(drReader.IsDBNull(1), Nothing, drReader(1)))
    End Sub

    ''' <summary>
    ''' Only columns found by Ordinals are read; a field whose ordinal is -1 keeps its default.
    ''' </summary>
    Public Sub New(ByVal drReader As SqlDataReader,
         ByVal oOrdinals As Ordinals)
        ' Only ordinals of 0 or more are read. A -1 from Ordinals keeps the default, the same
        ' value a NULL column would give.
        If (oOrdinals.FieldfldSpecieCode > -1) Then
            m_shtfldSpecieCode = CShort(If(drReader.IsDBNull(oOrdinals.FieldfldSpecieCode), Nothing, drReader(oOrdinals.FieldfldSpecieCode)))
        End If
        If (oOrdinals.FieldfldSpecieDescription > -1) Then
            m_strfldSpecieDescription = CStr(If(drReader.IsDBNull(oOrdinals.FieldfldSpecieDescription), Nothing, drReader(oOrdinals.FieldfldSpecieDescription)))
        End If

    End Sub

    Protected Sub RaisePropertyChanged(ByVal strPropertyName As String)

        ' The event is raised synchronously, so handlers finish before the setter returns.
        RaiseEvent PropertyChanged(Me, New ComponentModel.PropertyChangedEventArgs(strPropertyName))

    End Sub

#End Region

#Region " Static Loader Functions "

    Public Shared Async Function LoadAllAsync(ByVal scConnection As SqlConnection,
         Optional ByVal stTransaction As SqlTransaction = Nothing) As Task(Of List(Of DbPcsSpecie))
        ' With no filter, parameters or sort, every row of [Specie] comes back in server order.
        Using scCommand As SqlCommand = CreateSelect(Nothing,
                 Nothing,
                 Nothing,
                 scConnection,
                 stTransaction)
            Return Await LoadFromCommandListAsync(scCommand)
        End Using
    End Function

#End Region

#Region " Command Builders "

    Protected Shared Async Function LoadFromCommandListAsync(ByVal scCommand As SqlCommand) As Task(Of List(Of DbPcsSpecie))
        Dim lstRecords As New List(Of DbPcsSpecie)
        ' The connection must be open. On a read error, the reader is still released by the
        ' Finally and the Using, and no list is returned.
        Using drReader As SqlDataReader = Await scCommand.ExecuteReaderAsync
            Try

                While Await drReader.ReadAsync
                    ' The positional constructor depends on the command selecting
                    ' EscapedSelectFields in order, as CreateSelect does.
                    lstRecords.Add(New DbPcsSpecie(drReader))
                End While

            Finally
                drReader.Close()
            End Try
        End Using

        Return lstRecords
    End Function

    ''' <summary>
    ''' Each where fragment is wrapped in parentheses and joined with AND; values belong in
    ''' aspParams.
    ''' </summary>
    Protected Shared Function CreateSelect(ByVal astrWhere() As String,
         ByVal aspParams() As SqlParameter,
         ByVal astrSort() As String,
         ByVal scConnection As SqlConnection,
         ByVal stTransaction As SqlTransaction) As SqlCommand
        ' Example: fragments {"A = 1", "B = 2"} add WHERE (A = 1) and AND (B = 2) on separate
        ' lines, and a sort of {"C DESC"} appends ORDER BY C DESC.
        Dim strSql As String = "SELECT " & String.Join(", ", EscapedSelectFields) &
                               vbCrLf & "FROM [Specie]"

        If Not (astrWhere Is Nothing) AndAlso astrWhere.Length > 0 Then
            strSql += vbCrLf & "WHERE (" & String.Join(")" & vbCrLf & "AND (", astrWhere) & ")"
        End If

        If Not (astrSort Is Nothing) AndAlso astrSort.Length > 0 Then
            strSql += vbCrLf & "ORDER BY " & String.Join(", ", astrSort)
        End If

        Dim scCommand As New SqlCommand(strSql, scConnection, stTransaction) With {.CommandTimeout = SQLTIMEOUT}
        If Not (aspParams Is Nothing) AndAlso aspParams.Length > 0 Then
            ' An SqlParameter already owned by another command makes AddRange throw.
            scCommand.Parameters.AddRange(aspParams)
        End If

        Return scCommand
    End Function

#End Region

    ''' <summary>
    ''' Finds this table's columns by name in any reader so the public constructor can read them.
    ''' </summary>
    Public NotInheritable Class Ordinals

        Public FieldfldSpecieCode As Integer
        Public FieldfldSpecieDescription As Integer
        Public Sub New(ByVal drReader As SqlDataReader,
             Optional ByVal strFieldPrefix As String = Nothing)
            Dim strFieldNames As List(Of String) = New List(Of String)
            For intField As Integer = 0 To drReader.FieldCount - 1
                strFieldNames.Add(drReader.GetName(intField).ToLower)
            Next

            ' Names were lowered but the prefix was not, so "sp_" matches SP_fldSpecieCode while
            ' "SP_" gives -1. A missing name gives -1, and a duplicated one resolves to its first
            ' position.
            Me.FieldfldSpecieCode = strFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldspeciecode"))
            Me.FieldfldSpecieDescription = strFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldspeciedescription"))
        End Sub

    End Class

End Class
