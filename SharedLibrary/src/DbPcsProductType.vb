Imports System.Data.SqlClient

''' <summary>
''' One row of the PCS [ProductType] table.
''' </summary>
Public Class DbPcsProductType : Implements ComponentModel.INotifyPropertyChanged

#Region " Constants "

    ''' <summary>
    ''' This is used as CommandTimeout, which is in seconds, so each query built below may take up
    ''' to 30000 seconds.
    ''' </summary>
    Public Const SQLTIMEOUT As Integer = 30000

    ''' <summary>
    ''' Bracketed column names in the order used by the reader constructor.
    ''' </summary>
    Public Shared ReadOnly EscapedSelectFields As String() = New String() {"[fldProductTypeID]", "[fldProductTypeDescription]"}

#End Region

#Region " Class Member Declarations "

    ''' <summary>
    ''' The reader constructors assign this and the description directly, so no PropertyChanged is
    ''' raised while loading.
    ''' </summary>
    Private m_intfldProductTypeID As Integer
    Private m_strfldProductTypeDescription As String

#End Region

#Region " Class Properties "

    Public Property fldProductTypeID As Integer
        Get
            Return m_intfldProductTypeID
        End Get
        Set(value As Integer)
            ' The Integers are boxed and compared by value, so re-assigning the same ID leaves
            ' listeners silent.
            If (Not Object.Equals(m_intfldProductTypeID, value)) Then
                m_intfldProductTypeID = value
                RaisePropertyChanged("fldProductTypeID")
            End If
        End Set
    End Property

    Public Property fldProductTypeDescription As String
        Get
            Return m_strfldProductTypeDescription
        End Get
        Set(value As String)
            ' Nothing equals only Nothing here, so setting an empty description over Nothing
            ' counts as a change and notifies.
            If (Not Object.Equals(m_strfldProductTypeDescription, value)) Then
                m_strfldProductTypeDescription = value
                RaisePropertyChanged("fldProductTypeDescription")
            End If
        End Set
    End Property

#End Region

#Region " Class Events "

    Public Event PropertyChanged As ComponentModel.PropertyChangedEventHandler Implements ComponentModel.INotifyPropertyChanged.PropertyChanged

#End Region

#Region " Class Methods "

    ''' <summary>
    ''' The ID starts at 0 and the description at Nothing.
    ''' </summary>
    Public Sub New()

    End Sub

    ''' <summary>
    ''' Reads columns by position in the order of EscapedSelectFields; a NULL column gives the
    ''' property type's default.
    ''' </summary>
    Protected Sub New(ByVal drReader As SqlDataReader)
        ' A NULL column passes an Object Nothing, which CInt turns into 0 and CStr keeps as
        ' Nothing. A stored value outside the Integer range makes CInt throw OverflowException.
        m_intfldProductTypeID = CInt(If(drReader.IsDBNull(0), Nothing, drReader(0)))
        m_strfldProductTypeDescription = CStr(If(drReader.IsDBNull(1), Nothing, drReader(1)))
    End Sub

    ''' <summary>
    ''' Only columns found by Ordinals are read; a field whose ordinal is -1 keeps its default.
    ''' </summary>
    Public Sub New(ByVal drReader As SqlDataReader,
         ByVal oOrdinals As Ordinals)
        ' A column that Ordinals did not find has ordinal -1 and is skipped, so it keeps its
        ' default; a present column with NULL gets the same default.
        If (oOrdinals.FieldfldProductTypeID > -1) Then
            m_intfldProductTypeID = CInt(If(drReader.IsDBNull(oOrdinals.FieldfldProductTypeID), Nothing, drReader(oOrdinals.FieldfldProductTypeID)))
        End If
        If (oOrdinals.FieldfldProductTypeDescription > -1) Then
            m_strfldProductTypeDescription = CStr(If(drReader.IsDBNull(oOrdinals.FieldfldProductTypeDescription), Nothing, drReader(oOrdinals.FieldfldProductTypeDescription)))
        End If

    End Sub

    Protected Sub RaisePropertyChanged(ByVal strPropertyName As String)

        ' Listeners run inline on the caller's thread.
        RaiseEvent PropertyChanged(Me, New ComponentModel.PropertyChangedEventArgs(strPropertyName))

    End Sub

#End Region

#Region " Static Loader Functions "

    Public Shared Async Function LoadAllAsync(ByVal scConnection As SqlConnection,
         Optional ByVal stTransaction As SqlTransaction = Nothing) As Task(Of List(Of DbPcsProductType))
        ' Passing Nothing for the fragments, parameters and sort reads every row of [ProductType]
        ' in the server's order.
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

    Protected Shared Async Function LoadFromCommandListAsync(ByVal scCommand As SqlCommand) As Task(Of List(Of DbPcsProductType))
        Dim lstRecords As New List(Of DbPcsProductType)
        ' The connection has to be open already. An exception while reading leaves through the
        ' Finally and the Using, both of which release the reader, and discards the rows read so
        ' far.
        Using drReader As SqlDataReader = Await scCommand.ExecuteReaderAsync
            Try

                While Await drReader.ReadAsync
                    ' Columns are read by position, which works only because CreateSelect lists
                    ' EscapedSelectFields in order.
                    lstRecords.Add(New DbPcsProductType(drReader))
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
        ' Example: a single fragment "P = @P" and no sort give the SELECT line, FROM [ProductType]
        ' and WHERE (P = @P), each on its own line. The fragment's value must come in aspParams.
        Dim strSql As String = "SELECT " & String.Join(", ", EscapedSelectFields) &
                               vbCrLf & "FROM [ProductType]"

        If Not (astrWhere Is Nothing) AndAlso astrWhere.Length > 0 Then
            strSql += vbCrLf & "WHERE (" & String.Join(")" & vbCrLf & "AND (", astrWhere) & ")"
        End If

        If Not (astrSort Is Nothing) AndAlso astrSort.Length > 0 Then
            ' Sort entries are joined raw with commas, so direction keywords go inside each entry.
            strSql += vbCrLf & "ORDER BY " & String.Join(", ", astrSort)
        End If

        Dim scCommand As New SqlCommand(strSql, scConnection, stTransaction) With {.CommandTimeout = SQLTIMEOUT}
        If Not (aspParams Is Nothing) AndAlso aspParams.Length > 0 Then
            ' An SqlParameter can belong to only one command, so reusing one from another command
            ' throws here.
            scCommand.Parameters.AddRange(aspParams)
        End If

        Return scCommand
    End Function

#End Region

    ''' <summary>
    ''' Records where this table's columns sit in a reader of any shape, for the public constructor.
    ''' </summary>
    Public NotInheritable Class Ordinals

        Public FieldfldProductTypeID As Integer
        Public FieldfldProductTypeDescription As Integer
        Public Sub New(ByVal drReader As SqlDataReader,
             Optional ByVal strFieldPrefix As String = Nothing)
            Dim strFieldNames As List(Of String) = New List(Of String)
            For intField As Integer = 0 To drReader.FieldCount - 1
                ' The reader's names are lowered so their case does not matter.
                strFieldNames.Add(drReader.GetName(intField).ToLower)
            Next

            ' The prefix is prepended after lowering but is not lowered itself, so "pt_" matches
            ' PT_fldProductTypeID while "PT_" yields -1. When a column is absent, IndexOf gives
            ' -1; when it is duplicated, the first match is used.
            Me.FieldfldProductTypeID = strFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldproducttypeid"))
            Me.FieldfldProductTypeDescription = strFieldNames.IndexOf((If(strFieldPrefix, String.Empty) & "fldproducttypedescription"))
        End Sub

    End Class

End Class
