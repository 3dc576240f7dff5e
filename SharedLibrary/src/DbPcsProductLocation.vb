Imports System.Data.SqlClient

''' <summary>
''' One row of the PCS [ProductLocation] table.
''' </summary>
Public Class DbPcsProductLocation : Implements ComponentModel.INotifyPropertyChanged

#Region " Constants "

    ''' <summary>
    ''' CreateSelect assigns this to SqlCommand.CommandTimeout, which counts seconds, so every
    ''' command built here may run for up to 30000 seconds before it times out.
    ''' </summary>
    Public Const SQLTIMEOUT As Integer = 30000

    ''' <summary>
    ''' Bracketed column names in the order used by the reader constructor.
    ''' </summary>
    Public Shared ReadOnly EscapedSelectFields As String() = New String() {"[fldProductLocationID]", "[fldProductLocationDescription]"}

#End Region

#Region " Class Member Declarations "

    ''' <summary>
    ''' Only the reader constructors write this field directly, so loading a row raises no
    ''' PropertyChanged.
    ''' </summary>
    Private m_lngfldProductLocationID As Long
    Private m_strfldProductLocationDescription As String

#End Region

#Region " Class Properties "

    Public Property fldProductLocationID As Long
        Get
            Return m_lngfldProductLocationID
        End Get
        Set(value As Long)
            ' Object.Equals boxes both Longs and compares their values, so assigning the current
            ' value again raises no event.
            If (Not Object.Equals(m_lngfldProductLocationID, value)) Then
                m_lngfldProductLocationID = value
                RaisePropertyChanged("fldProductLocationID")
            End If
        End Set
    End Property

    Public Property fldProductLocationDescription As String
        Get
            Return m_strfldProductLocationDescription
        End Get
        Set(value As String)
            ' For strings, Object.Equals compares content, and Nothing equals only Nothing, so a
            ' change from Nothing to an empty string still raises PropertyChanged.
            If (Not Object.Equals(m_strfldProductLocationDescription, value)) Then
                m_strfldProductLocationDescription = value
                RaisePropertyChanged("fldProductLocationDescription")
            End If
        End Set
    End Property

#End Region

#Region " Class Events "

    Public Event PropertyChanged As ComponentModel.PropertyChangedEventHandler Implements ComponentModel.INotifyPropertyChanged.PropertyChanged

#End Region

#Region " Class Methods "

    ''' <summary>
    ''' The ID starts at 0 and the description at Nothing until a property is set.
    ''' </summary>
    Public Sub New()

    End Sub

    ''' <summary>
    ''' Reads columns by position in the order of EscapedSelectFields; a NULL column gives the
    ''' property type's default.
    ''' </summary>
    Protected Sub New(ByVal drReader As SqlDataReader)
        ' If(...) yields Object here, so a NULL column hands Nothing to CLng, which gives 0, while
        ' CStr of Nothing stays Nothing. The reader must sit on a row whose columns follow
        ' EscapedSelectFields, as the text built by CreateSelect does.
        m_lngfldProductLocationID = CLng(If(drReader.IsDBNull(0), Nothing, drReader(0)))
        m_strfldProductLocationDescription = CStr(If(drReader.IsDBNull(1), Nothing, drReader(1)))
    End Sub

    ''' <summary>
    ''' Only columns found by Ordinals are read; a field whose ordinal is -1 keeps its default.
    ''' </summary>
    Public Sub New(ByVal drReader As SqlDataReader,
         ByVal oOrdinals As Ordinals)
        ' An ordinal of -1 is what Ordinals stores for an absent column, so a result that holds
        ' only the description leaves the ID at 0.
        If (oOrdinals.FieldfldProductLocationID > -1) Then
            m_lngfldProductLocationID = CLng(If(drReader.IsDBNull(oOrdinals.FieldfldProductLocationID), Nothing, drReader(oOrdinals.FieldfldProductLocationID)))
        End If
        If (oOrdinals.FieldfldProductLocationDescription > -1) Then
            m_strfldProductLocationDescription = CStr(If(drReader.IsDBNull(oOrdinals.FieldfldProductLocationDescription), Nothing, drReader(oOrdinals.FieldfldProductLocationDescription)))
        End If

    End Sub

    Protected Sub RaisePropertyChanged(ByVal strPropertyName As String)

        RaiseEvent PropertyChanged(Me, New ComponentModel.PropertyChangedEventArgs(strPropertyName))

    End Sub

#End Region

#Region " Static Loader Functions "

    Public Shared Async Function LoadAllAsync(ByVal scConnection As SqlConnection,
         Optional ByVal stTransaction As SqlTransaction = Nothing) As Task(Of List(Of DbPcsProductLocation))
        ' With no where fragments, parameters or sort, the command selects both columns from every
        ' row, and rows come back in whatever order the server returns.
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

    Protected Shared Async Function LoadFromCommandListAsync(ByVal scCommand As SqlCommand) As Task(Of List(Of DbPcsProductLocation))
        Dim lstRecords As New List(Of DbPcsProductLocation)
        ' The connection must already be open. If reading fails partway, the exception propagates
        ' after the Finally and the Using release the reader, and no partial list is returned.
        Using drReader As SqlDataReader = Await scCommand.ExecuteReaderAsync
            Try

                While Await drReader.ReadAsync
                    lstRecords.Add(New DbPcsProductLocation(drReader))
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
        ' For example, one fragment "A = 1" and sort {"B"} give four lines: the SELECT with both
        ' bracketed columns, FROM [ProductLocation], WHERE (A = 1) and ORDER BY B.
        Dim strSql As String = "SELECT " & String.Join(", ", EscapedSelectFields) &
                               vbCrLf & "FROM [ProductLocation]"

        If Not (astrWhere Is Nothing) AndAlso astrWhere.Length > 0 Then
            strSql += vbCrLf & "WHERE (" & String.Join(")" & vbCrLf & "AND (", astrWhere) & ")"
        End If

        If Not (astrSort Is Nothing) AndAlso astrSort.Length > 0 Then
            ' Sort entries are inserted as given, without brackets or parentheses, so each must
            ' already be valid ORDER BY text.
            strSql += vbCrLf & "ORDER BY " & String.Join(", ", astrSort)
        End If

        Dim scCommand As New SqlCommand(strSql, scConnection, stTransaction) With {.CommandTimeout = SQLTIMEOUT}
        If Not (aspParams Is Nothing) AndAlso aspParams.Length > 0 Then
            scCommand.Parameters.AddRange(aspParams)
        End If

        Return scCommand
    End Function

#End Region

    ''' <summary>
    ''' Holds the position of each of this table's columns in an arbitrary reader, for the public
    ''' constructor when columns are missing or out of order.
    ''' </summary>
    Public NotInheritable Class Ordinals

        Public FieldfldProductLocationID As Integer
        Public FieldfldProductLocationDescription As Integer
        Public Sub New(ByVal drReader As SqlDataReader,
             Optional ByVal strFieldPrefix As String = Nothing)
            Dim strFieldNames As List(Of String) = New List(Of String)
            For intField As Integer = 0 To drReader.FieldCount - 1
                strFieldNames.Add(drReader.GetName(intField).ToLower)
            Next

            ' The names were lowered but the prefix is prepended unchanged, so only a lower-case
            ' prefix can match. For example, "loc_" finds a column named LOC_fldProductLocationID.
            ' If a name occurs twice, IndexOf takes the first; if it is absent, the result is -1.
            Me.FieldfldProductLocationID = strFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldproductlocationid"))
            Me.FieldfldProductLocationDescription = strFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldproductlocationdescription"))
        End Sub

    End Class

End Class
