' Loads rows of the ReportDefinition table into immutable objects. Each shared loader builds a
' SELECT with CreateSelect, adding parameterised WHERE conditions where it needs them, and passes
' the command to a single-row or list reader helper, sync or async. Those helpers create one
' instance per row through the protected reader constructor. That constructor reads columns by
' position, so the select list in CreateSelect and the Ordinals constants must stay in the same
' order. Loaders dispose the commands they create, but the caller owns the connection and optional
' transaction, and nothing here opens the connection.
Imports System.Data.SqlClient

Public Class DbPcsReportDefinition

    ''' <summary>
    ''' Every command built by CreateSelect gets this value as its CommandTimeout.
    ''' </summary>
    Public Const SQLTIMEOUT As Integer = 30000

#Region "Private member variables for each field"
    ''' <summary>
    ''' No property has a setter, so these fields are fixed once a constructor has run.
    ''' </summary>
    Private m_gReportDefinitionID As Guid
    Private m_strReportDefinitionDatabase As String
    Private m_strReportDefinitionCategory As String
    Private m_strReportDefinitionName As String
    Private m_strReportDefinitionSql As String
    Private m_strReportDefinitionReport As String
    Private m_blnReportDefinitionActive As Boolean
#End Region

#Region "Public read-only properties for each field"
    Public ReadOnly Property ReportDefinitionID() As Guid
        Get
            Return m_gReportDefinitionID
        End Get
    End Property

    Public ReadOnly Property ReportDefinitionDatabase() As String
        Get
            Return m_strReportDefinitionDatabase
        End Get
    End Property

    Public ReadOnly Property ReportDefinitionCategory() As String
        Get
            Return m_strReportDefinitionCategory
        End Get
    End Property

    Public ReadOnly Property ReportDefinitionName() As String
        Get
            Return m_strReportDefinitionName
        End Get
    End Property

    Public ReadOnly Property ReportDefinitionSql() As String
        Get
            Return m_strReportDefinitionSql
        End Get
    End Property

    Public ReadOnly Property ReportDefinitionReport() As String
        Get
            Return m_strReportDefinitionReport
        End Get
    End Property

    Public ReadOnly Property ReportDefinitionActive() As Boolean
        Get
            Return m_blnReportDefinitionActive
        End Get
    End Property
#End Region

#Region "Constructors"
    ''' <summary>
    ''' All other fields keep their defaults: Nothing for the strings and False for Active. Nothing
    ''' in this class writes the object to the database.
    ''' </summary>
    Public Sub New()
        ' Assign the Unique ID on creating a new one
        m_gReportDefinitionID = Guid.NewGuid()
    End Sub

    ' Create an instance from a SqlDataReader
    Protected Sub New(ByVal drReader As SqlDataReader)
        ' Columns are read by position through Ordinals, not by name. A NULL column arrives as
        ' DBNull, and CType then throws InvalidCastException, so every column of a loaded row must
        ' be non-NULL.
        m_gReportDefinitionID = CType(drReader(Ordinals.ReportDefinitionID), Guid)
        m_strReportDefinitionDatabase = CType(drReader(Ordinals.ReportDefinitionDatabase), String)
        m_strReportDefinitionCategory = CType(drReader(Ordinals.ReportDefinitionCategory), String)
        m_strReportDefinitionName = CType(drReader(Ordinals.ReportDefinitionName), String)
        m_strReportDefinitionSql = CType(drReader(Ordinals.ReportDefinitionSql), String)
        m_strReportDefinitionReport = CType(drReader(Ordinals.ReportDefinitionReport), String)
        m_blnReportDefinitionActive = CType(drReader(Ordinals.ReportDefinitionActive), Boolean)
    End Sub
#End Region

#Region "Public methods: LoadAll, LoadByID"

    Public Shared Function LoadAll(ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As List(Of DbPcsReportDefinition)
        ' With Nothing for the conditions, parameters and sort, the query has no WHERE or ORDER
        ' BY. The list therefore holds every row, in whatever order the server returns them.
        Using scTemp As SqlCommand = CreateSelect(Nothing, Nothing, Nothing, scConnection, stTransaction)
            Return LoadFromCommandList(scTemp)
        End Using
    End Function
    Public Shared Function LoadByID(ByVal gReportDefinitionID As Guid, ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As DbPcsReportDefinition
        ' The ID is bound as a UniqueIdentifier parameter, not pasted into the SQL text. If no row
        ' matches, LoadFromCommand returns Nothing.
        Using scTemp As SqlCommand = CreateSelect(New String() {"[ReportDefinitionID] = @ReportDefinitionID"}, New SqlParameter() {CreateParam("@ReportDefinitionID", SqlDbType.UniqueIdentifier, gReportDefinitionID)}, Nothing, scConnection, stTransaction)
            Return LoadFromCommand(scTemp)
        End Using
    End Function
#End Region

#Region "Protected methods: LoadFromCommand, LoadFromCommandList, CreateSelect, CreateParam..."

    ' Execute the command and create an object
    Protected Shared Function LoadFromCommand(ByVal scCommand As SqlCommand) As DbPcsReportDefinition
        Dim vpcsReportDefinition As DbPcsReportDefinition = Nothing

        Using drReader As SqlDataReader = scCommand.ExecuteReader()
            Try
                ' Only the first row is materialised, and any further rows are ignored. If the
                ' reader has no rows, the Nothing set above is returned.
                If drReader.Read() Then
                    vpcsReportDefinition = New DbPcsReportDefinition(drReader)
                End If
            Finally
                drReader.Close()
            End Try
        End Using

        Return vpcsReportDefinition
    End Function

    ' Execute the command and create a list of objects
    Protected Shared Function LoadFromCommandList(ByVal scCommand As SqlCommand) As List(Of DbPcsReportDefinition)
        Dim vpcsReportDefinition_list As New List(Of DbPcsReportDefinition)

        Using drReader As SqlDataReader = scCommand.ExecuteReader()
            Try
                ' If the query returns no rows, the result is an empty list rather than Nothing.
                While drReader.Read()
                    vpcsReportDefinition_list.Add(New DbPcsReportDefinition(drReader))
                End While
            Finally
                drReader.Close()
            End Try
        End Using

        Return vpcsReportDefinition_list
    End Function

    ' Create a parameter for the command
    Protected Shared Function CreateParam(ByVal strName As String, ByVal sdtType As SqlDbType, ByVal objValue As Object) As SqlParameter
        ' Create a new parameter
        Dim spReturnValue As SqlParameter = New SqlParameter(strName, sdtType)

        ' Set the value
        spReturnValue.Value = objValue

        ' return the parameter
        Return spReturnValue
    End Function

    ' Create select command
    Protected Shared Function CreateSelect(ByVal astrWhere As String(), ByVal aspParams As SqlParameter(), ByVal astrSort As String(), ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As SqlCommand
        ' Create the command text
        Dim cmdText As String = "SELECT [ReportDefinitionID], [ReportDefinitionDatabase], [ReportDefinitionCategory], [ReportDefinitionName], [ReportDefinitionSql], [ReportDefinitionReport], [ReportDefinitionActive]" & vbCrLf & _
        "FROM [ReportDefinition]"

        ' Add where clauses if any
        If (Not astrWhere Is Nothing) AndAlso astrWhere.Length > 0 Then
            ' Each condition is wrapped in its own parentheses so that an OR inside one cannot
            ' widen the others. For example, {"A = @A", "B = @B"} gives "WHERE (A = @A)" and then
            ' "AND (B = @B)" on the next line. Conditions are inserted as raw SQL, so values must
            ' travel through aspParams.
            cmdText &= vbCrLf & "WHERE " & "(" & String.Join(")" & vbCrLf & "AND (", astrWhere) & ")"
        End If

        ' Add sorts if any
        If (Not astrSort Is Nothing) AndAlso astrSort.Length > 0 Then
            ' Sort terms are joined with commas in the order given. For example,
            ' {"[ReportDefinitionName]", "[ReportDefinitionCategory] DESC"} gives "ORDER BY
            ' [ReportDefinitionName], [ReportDefinitionCategory] DESC".
            cmdText &= vbCrLf & "ORDER BY " & String.Join(", ", astrSort)
        End If

        ' Now create the command
        Dim cmdReturnValue As SqlCommand = New SqlCommand(cmdText, scConnection, stTransaction)
        cmdReturnValue.CommandTimeout = SQLTIMEOUT

        ' Add any parameters
        If (Not aspParams Is Nothing) AndAlso aspParams.Length > 0 Then
            ' Parameter names must match the placeholders used in astrWhere. An SqlParameter
            ' cannot be added to a second command's collection, so callers build fresh parameters
            ' for each command, as every loader here does.
            cmdReturnValue.Parameters.AddRange(aspParams)
        End If

        Return cmdReturnValue
    End Function

#End Region

#Region "Custom methods: LoadByName"
    Public Shared Function LoadByName(ByVal strReportDefinitionCategory As String, ByVal strReportDefinitionName As String, ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As DbPcsReportDefinition
        ' Both conditions must hold. The values are bound as NVarChar parameters. If several rows
        ' share the same category and name, only the first one the server returns is loaded.
        Using scTemp As SqlCommand = CreateSelect(New String() {"[ReportDefinitionCategory] = @ReportDefinitionCategory", "[ReportDefinitionName] = @ReportDefinitionName"}, New SqlParameter() {CreateParam("@ReportDefinitionCategory", SqlDbType.NVarChar, strReportDefinitionCategory), CreateParam("@ReportDefinitionName", SqlDbType.NVarChar, strReportDefinitionName)}, Nothing, scConnection, stTransaction)
            Return LoadFromCommand(scTemp)
        End Using
    End Function
#End Region

#Region "State Enumerations"

    ''' <summary>
    ''' Each constant is a column's position in the select list built by CreateSelect (ID at 0
    ''' through Active at 6). Adding, removing or reordering a column means changing both places
    ''' together. The private constructor stops anyone creating an instance of this holder.
    ''' </summary>
    Protected NotInheritable Class Ordinals
        Public Const ReportDefinitionID As Integer = 0
        Public Const ReportDefinitionDatabase As Integer = 1
        Public Const ReportDefinitionCategory As Integer = 2
        Public Const ReportDefinitionName As Integer = 3
        Public Const ReportDefinitionSql As Integer = 4
        Public Const ReportDefinitionReport As Integer = 5
        Public Const ReportDefinitionActive As Integer = 6

        Private Sub New()
        End Sub
    End Class
#End Region

#Region "CustomAsync methods: LoadAllAsync, LoadByIDAsync"
    ''' <summary>
    ''' Runs the same unfiltered query as LoadAll but awaits the reader. The Using block disposes
    ''' the command only after the awaited list has been built.
    ''' </summary>
    Public Shared Async Function LoadAllAsync(ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Task(Of List(Of DbPcsReportDefinition))
        Using scTemp As SqlCommand = CreateSelect(Nothing, Nothing, Nothing, scConnection, stTransaction)
            Return Await LoadFromCommandListAsync(scTemp)
        End Using
    End Function

    Public Shared Async Function LoadByIDAsync(ByVal gReportDefinitionID As Guid, ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Task(Of DbPcsReportDefinition)
        ' Builds the same condition and UniqueIdentifier parameter as LoadByID. The awaited result
        ' is Nothing when no row has that ID.
        Using scTemp As SqlCommand = CreateSelect(New String() {"[ReportDefinitionID] = @ReportDefinitionID"}, New SqlParameter() {CreateParam("@ReportDefinitionID", SqlDbType.UniqueIdentifier, gReportDefinitionID)}, Nothing, scConnection, stTransaction)
            Return Await LoadFromCommandAsync(scTemp)
        End Using
    End Function

#End Region

#Region "Asynchronous Support"
    ' Execute the command and create an object
    Protected Shared Async Function LoadFromCommandAsync(ByVal scCommand As SqlCommand) As Task(Of DbPcsReportDefinition)
        Dim vpcsReportDefinition As DbPcsReportDefinition = Nothing

        ' Execute the command
        Using drReader As SqlDataReader = Await scCommand.ExecuteReaderAsync()
            Try
                ' Read the first one
                If Await drReader.ReadAsync() Then
                    ' Once ReadAsync has returned True, the row is already available, so the
                    ' synchronous reader constructor can read its columns. Any rows after the
                    ' first are ignored.
                    vpcsReportDefinition = New DbPcsReportDefinition(drReader)
                End If
            Finally
                ' Cleanup
                drReader.Close()
            End Try
        End Using

        Return vpcsReportDefinition
    End Function

    ' Execute the command and create a list of objects
    Protected Shared Async Function LoadFromCommandListAsync(ByVal scCommand As SqlCommand) As Task(Of List(Of DbPcsReportDefinition))
        ' Create the list
        Dim vpcsReportDefinition_list As New List(Of DbPcsReportDefinition)

        ' Execute the command
        Using drReader As SqlDataReader = Await scCommand.ExecuteReaderAsync()
            Try
                ' Read all records until the end, creating a new object for each row
                While Await drReader.ReadAsync()
                    ' Each row read becomes one new instance, in the order the reader returns
                    ' them.
                    vpcsReportDefinition_list.Add(New DbPcsReportDefinition(drReader))
                End While
            Finally
                ' Cleanup
                drReader.Close()
            End Try
        End Using

        ' When the query returns nothing, the result is an empty list, matching
        ' LoadFromCommandList.
        Return vpcsReportDefinition_list
    End Function
#End Region

End Class
