Imports System.Data.SqlClient

''' <summary>
''' One row of the PCS [ProductBarcodes] table: an alternate barcode of a product.
''' </summary>
Public Class DbPcsProductBarcode : Implements ComponentModel.INotifyPropertyChanged

#Region " Constants "

    ''' <summary>
    ''' CommandTimeout is counted in seconds, so CreateSelect lets each query run for up to 30000
    ''' seconds, about 500 minutes, before the client gives up.
    ''' </summary>
    Public Const SQLTIMEOUT As Integer = 30000

    ''' <summary>
    ''' Bracketed column names in the order used by the reader constructor.
    ''' </summary>
    Public Shared ReadOnly EscapedSelectFields As String() = New String() {"[fldProductCode]", "[fldProductAltBarcodes]"}

#End Region

#Region " Class Member Declarations "

    Private m_strfldProductCode As String
    Private m_strfldProductAltBarcodes As String

#End Region

#Region " Class Properties "

    Public Property fldProductCode As String
        Get
            Return m_strfldProductCode
        End Get
        Set(value As String)
            ' Object.Equals counts two Nothing values as equal and compares strings by value, so
            ' assigning the same text again raises no PropertyChanged event.
            If (Not Object.Equals(m_strfldProductCode, value)) Then
                m_strfldProductCode = value
                RaisePropertyChanged("fldProductCode")
            End If
        End Set
    End Property

    Public Property fldProductAltBarcodes As String
        Get
            Return m_strfldProductAltBarcodes
        End Get
        Set(value As String)
            If (Not Object.Equals(m_strfldProductAltBarcodes, value)) Then
                m_strfldProductAltBarcodes = value
                RaisePropertyChanged("fldProductAltBarcodes")
            End If
        End Set
    End Property

#End Region

#Region " Class Events "

    ''' <summary>
    ''' Only the property setters raise this event. The reader constructors assign the fields
    ''' directly, so loading a row notifies no listener.
    ''' </summary>
    Public Event PropertyChanged As ComponentModel.PropertyChangedEventHandler Implements ComponentModel.INotifyPropertyChanged.PropertyChanged

#End Region

#Region " Class Methods "

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Reads columns by position in the order of EscapedSelectFields; a NULL column gives the
    ''' property type's default.
    ''' </summary>
    Protected Sub New(ByVal drReader As SqlDataReader)
        ' CStr(Nothing) stays Nothing, so a NULL code column leaves the field Nothing rather than
        ' an empty string.
        m_strfldProductCode = CStr(If(drReader.IsDBNull(0), Nothing, drReader(0)))
        m_strfldProductAltBarcodes = CStr(If(drReader.IsDBNull(1), Nothing, drReader(1)))
    End Sub

    ''' <summary>
    ''' Only columns found by Ordinals are read; a field whose ordinal is -1 keeps its default.
    ''' </summary>
    Public Sub New(ByVal drReader As SqlDataReader,
         ByVal oOrdinals As Ordinals)
        ' An ordinal of -1 means the reader has no such column, so the field is skipped instead of
        ' being read from an invalid index.
        If (oOrdinals.FieldfldProductCode > -1) Then
            m_strfldProductCode = CStr(If(drReader.IsDBNull(oOrdinals.FieldfldProductCode), Nothing, drReader(oOrdinals.FieldfldProductCode)))
        End If
        If (oOrdinals.FieldfldProductAltBarcodes > -1) Then
            m_strfldProductAltBarcodes = CStr(If(drReader.IsDBNull(oOrdinals.FieldfldProductAltBarcodes), Nothing, drReader(oOrdinals.FieldfldProductAltBarcodes)))
        End If

    End Sub

    Protected Sub RaisePropertyChanged(ByVal strPropertyName As String)

        RaiseEvent PropertyChanged(Me, New ComponentModel.PropertyChangedEventArgs(strPropertyName))

    End Sub

#End Region

#Region " Static Loader Functions "

    ''' <summary>
    ''' Builds a SELECT of every [ProductBarcodes] row with no filter or sort, so the rows come in
    ''' whatever order the server returns. The command is disposed once the list is built.
    ''' </summary>
    Public Shared Async Function LoadAllAsync(ByVal scConnection As SqlConnection,
         Optional ByVal stTransaction As SqlTransaction = Nothing) As Task(Of List(Of DbPcsProductBarcode))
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

    Protected Shared Async Function LoadFromCommandListAsync(ByVal scCommand As SqlCommand) As Task(Of List(Of DbPcsProductBarcode))
        Dim lstRecords As New List(Of DbPcsProductBarcode)
        ' The Protected reader constructor reads by position, so this only suits commands whose
        ' columns follow EscapedSelectFields, as CreateSelect produces.
        Using drReader As SqlDataReader = Await scCommand.ExecuteReaderAsync
            Try

                While Await drReader.ReadAsync
                    lstRecords.Add(New DbPcsProductBarcode(drReader))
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
        ' Example: where fragments {"[fldProductCode] = @Code", "[fldProductAltBarcodes] IS NOT
        ' NULL"} give "WHERE ([fldProductCode] = @Code)" and then "AND ([fldProductAltBarcodes] IS
        ' NOT NULL)" on the next line. The parentheses keep an OR inside one fragment from
        ' escaping the AND. Fragments and sort terms go into the text unchanged.
        Dim strSql As String = "SELECT " & String.Join(", ", EscapedSelectFields) &
                               vbCrLf & "FROM [ProductBarcodes]"

        If Not (astrWhere Is Nothing) AndAlso astrWhere.Length > 0 Then
            strSql += vbCrLf & "WHERE (" & String.Join(")" & vbCrLf & "AND (", astrWhere) & ")"
        End If

        If Not (astrSort Is Nothing) AndAlso astrSort.Length > 0 Then
            strSql += vbCrLf & "ORDER BY " & String.Join(", ", astrSort)
        End If

        Dim scCommand As New SqlCommand(strSql, scConnection, stTransaction) With {.CommandTimeout = SQLTIMEOUT}
        ' A null or empty array adds nothing, so every parameter named in a where fragment must be
        ' passed here.
        If Not (aspParams Is Nothing) AndAlso aspParams.Length > 0 Then
            scCommand.Parameters.AddRange(aspParams)
        End If

        Return scCommand
    End Function

#End Region

    ''' <summary>
    ''' Maps column names to reader positions for readers whose columns need not follow
    ''' EscapedSelectFields. Pass it to the public reader constructor.
    ''' </summary>
    Public NotInheritable Class Ordinals

        Public FieldfldProductCode As Integer
        Public FieldfldProductAltBarcodes As Integer
        Public Sub New(ByVal drReader As SqlDataReader,
             Optional ByVal strFieldPrefix As String = Nothing)
            Dim strFieldNames As List(Of String) = New List(Of String)
            For intField As Integer = 0 To drReader.FieldCount - 1
                ' Names are lowercased so that the lookup ignores case. IndexOf returns the first
                ' match, or -1 when no column has the name.
                strFieldNames.Add(drReader.GetName(intField).ToLower)
            Next

            ' The prefix is joined to a lowercase name without being lowercased itself, so it only
            ' matches when written in lowercase. Prefix "b_" finds a column named
            ' "B_fldProductCode", while "B_" finds nothing.
            Me.FieldfldProductCode = strFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldproductcode"))
            Me.FieldfldProductAltBarcodes = strFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldproductaltbarcodes"))
        End Sub

    End Class

End Class
