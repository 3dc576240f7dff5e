Imports System.Data.SqlClient

''' <summary>
''' One row of the PCS [PalletLocation] table.
''' </summary>
Public Class DbPcsPalletLocation : Implements ComponentModel.INotifyPropertyChanged

#Region " Constants "

    ''' <summary>
    ''' CommandTimeout counts seconds, so this allows about eight hours and twenty minutes per
    ''' command.
    ''' </summary>
    Public Const SQLTIMEOUT As Integer = 30000

    ''' <summary>
    ''' Bracketed column names in the order used by the reader constructor.
    ''' </summary>
    Public Shared ReadOnly EscapedSelectFields As String() = New String() {"[fldPalletLocationID]", "[fldPalletLocationDescription]"}

#End Region

#Region " Class Member Declarations "

    ''' <summary>
    ''' A Long cannot be Nothing, so a NULL ID read from the table arrives as 0 and cannot be told
    ''' apart from a stored 0.
    ''' </summary>
    Private m_lngfldPalletLocationID As Long
    Private m_strfldPalletLocationDescription As String

#End Region

#Region " Class Properties "

    Public Property fldPalletLocationID As Long
        Get
            Return m_lngfldPalletLocationID
        End Get
        Set(value As Long)
            ' Object.Equals boxes both Longs and compares their values, so reassigning the current
            ' ID raises no PropertyChanged.
            If (Not Object.Equals(m_lngfldPalletLocationID, value)) Then
                m_lngfldPalletLocationID = value
                RaisePropertyChanged("fldPalletLocationID")
            End If
        End Set
    End Property

    Public Property fldPalletLocationDescription As String
        Get
            Return m_strfldPalletLocationDescription
        End Get
        Set(value As String)
            ' String comparison here is case-sensitive. Changing "dock" to "Dock" counts as a
            ' change and notifies listeners, while reassigning the same text does not.
            If (Not Object.Equals(m_strfldPalletLocationDescription, value)) Then
                m_strfldPalletLocationDescription = value
                RaisePropertyChanged("fldPalletLocationDescription")
            End If
        End Set
    End Property

#End Region

#Region " Class Events "

    Public Event PropertyChanged As ComponentModel.PropertyChangedEventHandler Implements ComponentModel.INotifyPropertyChanged.PropertyChanged

#End Region

#Region " Class Methods "

    ''' <summary>
    ''' Leaves the ID at 0 and the description Nothing.
    ''' </summary>
    Public Sub New()

    End Sub

    ''' <summary>
    ''' Reads columns by position in the order of EscapedSelectFields; a NULL column gives the
    ''' property type's default.
    ''' </summary>
    Protected Sub New(ByVal drReader As SqlDataReader)
        ' CLng(Nothing) evaluates to 0, which is how a NULL column becomes 0 here.
        m_lngfldPalletLocationID = CLng(If(drReader.IsDBNull(0), Nothing, drReader(0)))
        m_strfldPalletLocationDescription = CStr(If(drReader.IsDBNull(1), Nothing, drReader(1)))
    End Sub

    ''' <summary>
    ''' Only columns found by Ordinals are read; a field whose ordinal is -1 keeps its default.
    ''' </summary>
    Public Sub New(ByVal drReader As SqlDataReader,
         ByVal oOrdinals As Ordinals)
        ' A -1 ordinal skips the read, so the field keeps 0 or Nothing.
        If (oOrdinals.FieldfldPalletLocationID > -1) Then
            m_lngfldPalletLocationID = CLng(If(drReader.IsDBNull(oOrdinals.FieldfldPalletLocationID), Nothing, drReader(oOrdinals.FieldfldPalletLocationID)))
        End If
        If (oOrdinals.FieldfldPalletLocationDescription > -1) Then
            m_strfldPalletLocationDescription = CStr(If(drReader.IsDBNull(oOrdinals.FieldfldPalletLocationDescription), Nothing, drReader(oOrdinals.FieldfldPalletLocationDescription)))
        End If

    End Sub

    Protected Sub RaisePropertyChanged(ByVal strPropertyName As String)

        ' Handlers run synchronously before the calling setter returns.
        RaiseEvent PropertyChanged(Me, New ComponentModel.PropertyChangedEventArgs(strPropertyName))

    End Sub

#End Region

#Region " Static Loader Functions "

    ''' <summary>
    ''' The active pallet location with this description, or Nothing when none has it. If several
    ''' rows match, only the first returned is loaded.
    ''' </summary>
    Public Shared Async Function LoadByDescriptionActiveAsync(ByVal strfldPalletLocationDescription As String,
         ByVal scConnection As SqlConnection,
         Optional ByVal stTransaction As SqlTransaction = Nothing) As Task(Of DbPcsPalletLocation)
        ' The fragments become WHERE ([fldPalletLocationDescription] =
        ' @fldPalletLocationDescription) AND ([fldPalletLocationActive] = 1). Only the description
        ' travels as a parameter; the active test is fixed text. The active column is filtered on
        ' but is not among EscapedSelectFields, so the returned record carries no active flag.
        Using scCommand As SqlCommand = CreateSelect(New String() {"[fldPalletLocationDescription] = @fldPalletLocationDescription", "[fldPalletLocationActive] = 1"},
                 New SqlParameter() {CreateParam("@fldPalletLocationDescription", SqlDbType.NVarChar, strfldPalletLocationDescription)},
                 Nothing,
                 scConnection,
                 stTransaction)
            ' No sort is passed, so when several active rows share the description, which one
            ' comes first is left to the server.
            Return Await LoadFromCommandAsync(scCommand)
        End Using
    End Function

#End Region

#Region " Command Builders "

    Protected Shared Async Function LoadFromCommandAsync(ByVal scCommand As SqlCommand) As Task(Of DbPcsPalletLocation)
        Dim oRecord As DbPcsPalletLocation = Nothing
        Using drReader As SqlDataReader = Await scCommand.ExecuteReaderAsync
            Try

                ' A single ReadAsync call is made, so further rows stay unread and are discarded
                ' when the reader closes. With no row at all, oRecord stays Nothing.
                If Await drReader.ReadAsync Then
                    oRecord = New DbPcsPalletLocation(drReader)
                End If

            Finally
                drReader.Close()
            End Try
        End Using

        Return oRecord
    End Function

    Protected Shared Function CreateParam(ByVal strName As String,
         ByVal sdtType As SqlDbType,
         ByVal objValue As Object) As SqlParameter
        ' If(objValue, DBNull.Value) replaces only Nothing; any other value, an empty string
        ' included, is sent as given.
        Return New SqlParameter(strName, sdtType) With {.Value = If(objValue, DBNull.Value)}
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
        Dim strSql As String = "SELECT " & String.Join(", ", EscapedSelectFields) &
                               vbCrLf & "FROM [PalletLocation]"

        If Not (astrWhere Is Nothing) AndAlso astrWhere.Length > 0 Then
            ' A single fragment gives one WHERE (...) line with no AND; an empty or Nothing array
            ' adds no WHERE at all, so every row is selected.
            strSql += vbCrLf & "WHERE (" & String.Join(")" & vbCrLf & "AND (", astrWhere) & ")"
        End If

        If Not (astrSort Is Nothing) AndAlso astrSort.Length > 0 Then
            strSql += vbCrLf & "ORDER BY " & String.Join(", ", astrSort)
        End If

        Dim scCommand As New SqlCommand(strSql, scConnection, stTransaction) With {.CommandTimeout = SQLTIMEOUT}
        ' Parameters are attached as given and bound by name to the @ markers in the fragments.
        If Not (aspParams Is Nothing) AndAlso aspParams.Length > 0 Then
            scCommand.Parameters.AddRange(aspParams)
        End If

        Return scCommand
    End Function

#End Region

    Public NotInheritable Class Ordinals

        Public FieldfldPalletLocationID As Integer
        Public FieldfldPalletLocationDescription As Integer
        Public Sub New(ByVal drReader As SqlDataReader,
             Optional ByVal strFieldPrefix As String = Nothing)
            Dim strFieldNames As List(Of String) = New List(Of String)
            For intField As Integer = 0 To drReader.FieldCount - 1
                ' Lowering every name lets the lookup below find a column however the query cased
                ' it.
                strFieldNames.Add(drReader.GetName(intField).ToLower)
            Next

            ' This gives the first matching position or -1; with prefix "pl_" the lookup searches
            ' for "pl_fldpalletlocationid". The prefix itself is not lowered, so it has to be
            ' passed in lower case to match.
            Me.FieldfldPalletLocationID = strFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldpalletlocationid"))
            Me.FieldfldPalletLocationDescription = strFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldpalletlocationdescription"))
        End Sub

    End Class

End Class
