' Reads rows of the ReportDefinitionParam table from SQL Server into objects whose values cannot
' be changed from outside. Each public Load method builds a SELECT through CreateSelect, then
' passes it to LoadFromCommand, which keeps only the first row or returns Nothing, or to
' LoadFromCommandList, which keeps every row. Each row is turned into an object by the protected
' reader constructor, which reads columns by position using Ordinals. The synchronous and Async
' variants share CreateSelect and that constructor. The caller supplies an already open connection
' and may pass a transaction for the commands to enlist in.
Imports System.Data
Imports System.Data.SqlClient

Public Class DbPcsReportDefinitionParam

    ''' <summary>
    ''' Assigned to SqlCommand.CommandTimeout, which counts seconds, so every query built here may
    ''' run for up to 30000 seconds.
    ''' </summary>
    Public Const SQLTIMEOUT As Integer = 30000

#Region " Members "
    ''' <summary>
    ''' Only the constructors set these fields, and the properties expose them read-only, so an
    ''' instance keeps its loaded values for its whole life.
    ''' </summary>
    Private m_gReportDefinitionParamID As Guid
    Private m_gReportDefinitionID As Guid
    Private m_intReportDefinitionParamOrder As Integer
    Private m_strReportDefinitionParamName As String
    Private m_strReportDefinitionParamDataType As String
    Private m_strReportDefinitionParamLabel As String
    Private m_blnReportDefinitionParamRequired As Boolean
#End Region

#Region " Properties "
    Public ReadOnly Property ReportDefinitionParamID() As Guid
        Get
            Return m_gReportDefinitionParamID
        End Get
    End Property
    Public ReadOnly Property ReportDefinitionID() As Guid
        Get
            Return m_gReportDefinitionID
        End Get
    End Property
    Public ReadOnly Property ReportDefinitionParamOrder() As Integer
        Get
            Return m_intReportDefinitionParamOrder
        End Get
    End Property
    Public ReadOnly Property ReportDefinitionParamName() As String
        Get
            Return m_strReportDefinitionParamName
        End Get
    End Property
    Public ReadOnly Property ReportDefinitionParamDataType() As String
        Get
            Return m_strReportDefinitionParamDataType
        End Get
    End Property
    Public ReadOnly Property ReportDefinitionParamLabel() As String
        Get
            Return m_strReportDefinitionParamLabel
        End Get
    End Property
    Public ReadOnly Property ReportDefinitionParamRequired() As Boolean
        Get
            Return m_blnReportDefinitionParamRequired
        End Get
    End Property
#End Region

#Region " Constructors "
    ''' <summary>
    ''' Creates a new random ID. Every other field keeps its default: Guid.Empty, 0, Nothing or
    ''' False.
    ''' </summary>
    Public Sub New()
        m_gReportDefinitionParamID = Guid.NewGuid
    End Sub
    ''' <summary>
    ''' Reads the row the reader currently points at, so the caller must call Read or ReadAsync
    ''' first and get True. Columns are taken by position, so the SELECT in CreateSelect must list
    ''' them in Ordinals order. Each value is converted implicitly from Object, so every column is
    ''' expected to be non-NULL, because DBNull cannot convert to Guid, Integer, String or Boolean.
    ''' </summary>
    Protected Sub New(ByVal drReader As SqlDataReader)
        m_gReportDefinitionParamID = drReader.Item(Ordinals.ReportDefinitionParamID)
        m_gReportDefinitionID = drReader.Item(Ordinals.ReportDefinitionID)
        m_intReportDefinitionParamOrder = drReader.Item(Ordinals.ReportDefinitionParamOrder)
        m_strReportDefinitionParamName = drReader.Item(Ordinals.ReportDefinitionParamName)
        m_strReportDefinitionParamDataType = drReader.Item(Ordinals.ReportDefinitionParamDataType)
        m_strReportDefinitionParamLabel = drReader.Item(Ordinals.ReportDefinitionParamLabel)
        m_blnReportDefinitionParamRequired = drReader.Item(Ordinals.ReportDefinitionParamRequired)
    End Sub
#End Region

#Region " Load "
    ''' <summary>
    ''' With no WHERE and no ORDER BY, this returns the whole table in whatever order the server
    ''' produces.
    ''' </summary>
    Public Shared Function LoadAll(ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As List(Of DbPcsReportDefinitionParam)
        Using scComm As SqlCommand = CreateSelect(Nothing, Nothing, Nothing, scConnection, stTransaction)
            Return LoadFromCommandList(scComm)
        End Using
    End Function
    ''' <summary>
    ''' Returns Nothing when no row has this ID. If several rows matched, only the first one read
    ''' would be kept.
    ''' </summary>
    Public Shared Function LoadByID(ByVal gReportDefinitionParamID As Guid, ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As DbPcsReportDefinitionParam
        Using scComm As SqlCommand = CreateSelect(New String() {"[ReportDefinitionParamID] = @ReportDefinitionParamID"}, _
                New SqlParameter() {CreateParam("@ReportDefinitionParamID", SqlDbType.UniqueIdentifier, gReportDefinitionParamID)}, _
                Nothing, scConnection, stTransaction)
            Return LoadFromCommand(scComm)
        End Using
    End Function
    Protected Shared Function LoadFromCommand(ByVal scCommand As SqlCommand) As DbPcsReportDefinitionParam
        ' The function name serves as the result variable, so the function returns Nothing unless
        ' a row is read.
        LoadFromCommand = Nothing
        Using drReader As SqlDataReader = scCommand.ExecuteReader
            Try
                If drReader.Read Then
                    LoadFromCommand = New DbPcsReportDefinitionParam(drReader)
                End If
            Finally
                drReader.Close()
            End Try
        End Using
    End Function
    Protected Shared Function LoadFromCommandList(ByVal scCommand As SqlCommand) As List(Of DbPcsReportDefinitionParam)
        ' The list is created before reading, so a query with no rows gives an empty list rather
        ' than Nothing.
        LoadFromCommandList = New List(Of DbPcsReportDefinitionParam)
        Using drReader As SqlDataReader = scCommand.ExecuteReader
            Try
                While drReader.Read
                    LoadFromCommandList.Add(New DbPcsReportDefinitionParam(drReader))
                End While
            Finally
                drReader.Close()
            End Try
        End Using
    End Function

    Protected Shared Function CreateParam(ByVal strName As String, ByVal sdtType As System.Data.SqlDbType, ByVal objValue As Object) As SqlParameter
        Return New SqlParameter(strName, sdtType) With {.Value = objValue}
    End Function
    ''' <summary>
    ''' Each where string is wrapped in parentheses and the strings are joined with AND. For
    ''' example, {"A = 1", "B = 2"} gives "WHERE (A = 1)" then a new line with "AND (B = 2)". Sort
    ''' entries are joined with commas, so {"X", "Y DESC"} gives "ORDER BY X, Y DESC". A Nothing or
    ''' empty array leaves its clause out. The strings are pasted into the SQL verbatim, so values
    ''' should go through aspParams.
    ''' </summary>
    Protected Shared Function CreateSelect(ByVal astrWhere As String(), ByVal aspParams As SqlParameter(), ByVal astrSort As String(), ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As SqlCommand
        ' The order of columns here fixes the positions 0 to 6 that Ordinals and the reader
        ' constructor rely on.
        Dim strSQL As String = "SELECT [ReportDefinitionParamID], [ReportDefinitionID], [ReportDefinitionParamOrder], [ReportDefinitionParamName], " & _
                "[ReportDefinitionParamDataType], [ReportDefinitionParamLabel], [ReportDefinitionParamRequired]" & vbCrLf & _
                "FROM [ReportDefinitionParam]"
        If astrWhere IsNot Nothing AndAlso astrWhere.Length > 0 Then
            strSQL &= vbCrLf & "WHERE (" & String.Join(")" & vbCrLf & "AND (", astrWhere) & ")"
        End If
        If astrSort IsNot Nothing AndAlso astrSort.Length > 0 Then
            strSQL &= vbCrLf & "ORDER BY " & String.Join(", ", astrSort)
        End If
        CreateSelect = New SqlCommand(strSQL, scConnection, stTransaction)
        CreateSelect.CommandTimeout = SQLTIMEOUT
        ' Parameter names in aspParams must match the placeholders used in astrWhere, such as
        ' @ReportDefinitionID.
        If (aspParams IsNot Nothing) AndAlso (aspParams.Length > 0) Then
            CreateSelect.Parameters.AddRange(aspParams)
        End If
    End Function
    ''' <summary>
    ''' Returns every parameter row of one report definition, or an empty list. No ORDER BY is
    ''' passed, so rows are not sorted by ReportDefinitionParamOrder, and a caller that needs that
    ''' order must sort the result itself.
    ''' </summary>
    Public Shared Function LoadByReportDefinitionID(gReportDefinitionID As Guid, scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As List(Of DbPcsReportDefinitionParam)
        Using cmdSelect As SqlCommand = CreateSelect(New String() {"[ReportDefinitionID] = @ReportDefinitionID"}, _
                                                     New SqlParameter() {CreateParam("@ReportDefinitionID", SqlDbType.UniqueIdentifier, gReportDefinitionID)}, _
                                                     Nothing, scConnection, stTransaction)
            ' load and return result
            Return LoadFromCommandList(cmdSelect)
        End Using
    End Function

#End Region

#Region " Ordinals "
    ' column ordinals
    Protected NotInheritable Class Ordinals
        ''' <summary>
        ''' Zero-based column positions in the SELECT built by CreateSelect. Any change here or in
        ''' that column list must be made in both places.
        ''' </summary>
        Public Const ReportDefinitionParamID As Integer = 0
        Public Const ReportDefinitionID As Integer = 1
        Public Const ReportDefinitionParamOrder As Integer = 2
        Public Const ReportDefinitionParamName As Integer = 3
        Public Const ReportDefinitionParamDataType As Integer = 4
        Public Const ReportDefinitionParamLabel As Integer = 5
        Public Const ReportDefinitionParamRequired As Integer = 6

        Private Sub New()
            ' prevent instantiation
        End Sub

    End Class
#End Region

#Region " Async Methods "
    ''' <summary>
    ''' Same query as LoadAll. The reader is opened and advanced asynchronously.
    ''' </summary>
    Public Shared Async Function LoadAllAsync(ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Task(Of List(Of DbPcsReportDefinitionParam))
        Using scComm As SqlCommand = CreateSelect(Nothing, Nothing, Nothing, scConnection, stTransaction)
            Return Await LoadFromCommandListAsync(scComm)
        End Using
    End Function

    ''' <summary>
    ''' Same filter as LoadByID, and it likewise gives Nothing when no row matches.
    ''' </summary>
    Public Shared Async Function LoadByIDAsync(ByVal gReportDefinitionParamID As Guid, ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Task(Of DbPcsReportDefinitionParam)
        Using scComm As SqlCommand = CreateSelect(New String() {"[ReportDefinitionParamID] = @ReportDefinitionParamID"},
            New SqlParameter() {CreateParam("@ReportDefinitionParamID", SqlDbType.UniqueIdentifier, gReportDefinitionParamID)},
            Nothing, scConnection, stTransaction)
            Return Await LoadFromCommandAsync(scComm)
        End Using
    End Function

    Protected Shared Async Function LoadFromCommandAsync(ByVal scCommand As SqlCommand) As Task(Of DbPcsReportDefinitionParam)
        ' Local variable holding the result, which stays Nothing when ReadAsync returns False on
        ' the first call.
        Dim LoadFromCommand As DbPcsReportDefinitionParam = Nothing
        Using drReader As SqlDataReader = Await scCommand.ExecuteReaderAsync()
            Try
                If Await drReader.ReadAsync() Then
                    ' ReadAsync has already moved to the row, so the constructor reads its values
                    ' synchronously.
                    LoadFromCommand = New DbPcsReportDefinitionParam(drReader)
                End If
            Finally
                drReader.Close()
            End Try
        End Using
        Return LoadFromCommand
    End Function

    Protected Shared Async Function LoadFromCommandListAsync(ByVal scCommand As SqlCommand) As Task(Of List(Of DbPcsReportDefinitionParam))
        ' Starts empty, so a query with no rows completes with an empty list rather than Nothing.
        Dim loadFromCommandList As New List(Of DbPcsReportDefinitionParam)
        Using drReader As SqlDataReader = Await scCommand.ExecuteReaderAsync()
            Try
                While Await drReader.ReadAsync()
                    loadFromCommandList.Add(New DbPcsReportDefinitionParam(drReader))
                End While
            Finally
                drReader.Close
            End Try
        End Using
        Return loadFromCommandList
    End Function
#End Region
End Class
