' Maps rows of the ProductUnitOfMeasure table to read-only objects, and builds and runs the SELECT
' and COUNT commands that fetch them. Each public loader, sync or async, first builds a SqlCommand
' through CreateCount or CreateSelect and then hands it to a LoadFrom helper, which executes it
' and builds one instance per row with the positional reader constructor. That constructor depends
' on the exact column order CreateSelect writes, so the column list and the indexes 0 to 6 must
' stay in step. The Ordinals helper instead finds columns by name, for readers with another column
' order or prefixed names. The caller supplies the connection and optional transaction; no method
' here opens or closes the connection.
Option Explicit On
Option Strict On

Imports System
Imports System.Data
Imports System.Data.SqlClient

Imports System.Collections.Generic
Imports System.Linq

'*******************************************************************************
' Class: DbSmsProductUnitOfMeasure
'*******************************************************************************
Public Class DbSmsProductUnitOfMeasure

    '===========================================================================
    ' Class Constants:
    '	SQLTIMEOUT -- The timeout used for all SQL commands
    '===========================================================================
    Public Const SQLTIMEOUT As Integer = 30 * 1000

    '===========================================================================
    ' Class Property Metadata:
    '	EscapedSelectFields -- The SELECT clause column names (escaped)
    '	FieldLengths -- The string representation length of each field type
    '	FieldPrecisions -- The decimal containing fields' precision values
    '===========================================================================
    Public Shared ReadOnly EscapedSelectFields As String() = New String(0 To 6) {
        "[ProductUnitOfMeasureID]",
        "[ProductID]",
        "[UnitOfMeasureID]",
        "[ProductUnitOfMeasureMultiplier]",
        "[ProductUomMin]",
        "[ProductUomMax]",
        "[ProductUomStep]"
    }
    ''' <summary>
    ''' Indexed in parallel with EscapedSelectFields, so entry 3 belongs to the fourth select
    ''' column; only the four decimal columns carry a value and the key and integer columns hold
    ''' Nothing.
    ''' </summary>
    Public Shared ReadOnly FieldLengths As Integer?() = New Integer?(0 To 6) {
        Nothing,
        Nothing,
        Nothing,
        9, ' [ProductUnitOfMeasureMultiplier]
        9, ' [ProductUomMin]
        9, ' [ProductUomMax]
        9 ' [ProductUomStep]
    }
    ''' <summary>
    ''' Same indexing as FieldLengths; the precisions of 4 and 3 here must agree with the named
    ''' FieldPrecision_ values below, since nothing ties the two together.
    ''' </summary>
    Public Shared ReadOnly FieldPrecisions As Integer?() = New Integer?(0 To 6) {
        Nothing,
        Nothing,
        Nothing,
        4, ' [ProductUnitOfMeasureMultiplier]
        3, ' [ProductUomMin]
        3, ' [ProductUomMax]
        3 ' [ProductUomStep]
    }
    ''' <summary>
    ''' These named values repeat entries 3 to 6 of the arrays above; a change to a column's length
    ''' or precision has to be made in both places.
    ''' </summary>
    Public Shared ReadOnly FieldLength_ProductUnitOfMeasureMultiplier As Integer = 9
    Public Shared ReadOnly FieldPrecision_ProductUnitOfMeasureMultiplier As Integer = 4
    Public Shared ReadOnly FieldLength_ProductUomMin As Integer = 9
    Public Shared ReadOnly FieldPrecision_ProductUomMin As Integer = 3
    Public Shared ReadOnly FieldLength_ProductUomMax As Integer = 9
    Public Shared ReadOnly FieldPrecision_ProductUomMax As Integer = 3
    Public Shared ReadOnly FieldLength_ProductUomStep As Integer = 9
    Public Shared ReadOnly FieldPrecision_ProductUomStep As Integer = 3

    '===========================================================================
    ' Instance Field Members
    '===========================================================================
    Private m_gProductUnitOfMeasureID As System.Guid
    ''' <summary>
    ''' Stays 0 when an Ordinals mapping lacks this column, since Integer has no null state.
    ''' </summary>
    Private m_intProductID As Integer
    Private m_intUnitOfMeasureID As Integer
    ''' <summary>
    ''' Non-nullable, so the reader constructors expect a non-NULL value here; CDec on DBNull would
    ''' throw InvalidCastException.
    ''' </summary>
    Private m_decProductUnitOfMeasureMultiplier As Decimal
    ''' <summary>
    ''' Min, max and step are nullable because both reader constructors turn a database NULL into
    ''' Nothing rather than 0.
    ''' </summary>
    Private m_decProductUomMin As Decimal?
    Private m_decProductUomMax As Decimal?
    Private m_decProductUomStep As Decimal?

    '===========================================================================
    ' Instance Property Accessor Members
    '===========================================================================
    Public ReadOnly Property ProductUnitOfMeasureID As System.Guid
        Get
            Return m_gProductUnitOfMeasureID
        End Get
    End Property
    Public ReadOnly Property ProductID As Integer
        Get
            Return m_intProductID
        End Get
    End Property
    Public ReadOnly Property UnitOfMeasureID As Integer
        Get
            Return m_intUnitOfMeasureID
        End Get
    End Property
    Public ReadOnly Property ProductUnitOfMeasureMultiplier As Decimal
        Get
            Return m_decProductUnitOfMeasureMultiplier
        End Get
    End Property
    Public ReadOnly Property ProductUomMin As Decimal?
        Get
            Return m_decProductUomMin
        End Get
    End Property
    Public ReadOnly Property ProductUomMax As Decimal?
        Get
            Return m_decProductUomMax
        End Get
    End Property
    Public ReadOnly Property ProductUomStep As Decimal?
        Get
            Return m_decProductUomStep
        End Get
    End Property

    '===========================================================================
    '									Constructors
    '===========================================================================

    Public Sub New()
        ' Only the key is set here; the other fields keep their defaults (0 and Nothing), and with
        ' read-only properties nothing shown here changes them later.
        m_gProductUnitOfMeasureID = System.Guid.NewGuid()
    End Sub

    ''' <summary>
    ''' Reads columns strictly by position 0 to 6, in the order CreateSelect emits them; a SELECT
    ''' with any other column order would put values into the wrong fields or fail a cast.
    ''' </summary>
    Protected Sub New(ByVal drReader As SqlDataReader)
        ' DirectCast requires the value to already be a boxed Guid, so a NULL or
        ' non-uniqueidentifier column fails here.
        m_gProductUnitOfMeasureID = DirectCast(drReader(0), System.Guid)
        m_intProductID = CInt(drReader(1))
        m_intUnitOfMeasureID = CInt(drReader(2))
        m_decProductUnitOfMeasureMultiplier = CDec(drReader(3))
        ' The inner CType to Decimal? makes the If operator produce a Decimal?, so the Nothing
        ' branch stays null; without it the result would be Decimal and a NULL would become 0.
        ' Example: NULL gives Nothing, 2.500 gives 2.500.
        m_decProductUomMin = CType((If(drReader.IsDBNull(4), Nothing, CType(CDec(drReader(4)), Decimal?))), Decimal?)
        m_decProductUomMax = CType((If(drReader.IsDBNull(5), Nothing, CType(CDec(drReader(5)), Decimal?))), Decimal?)
        m_decProductUomStep = CType((If(drReader.IsDBNull(6), Nothing, CType(CDec(drReader(6)), Decimal?))), Decimal?)
    End Sub

    ''' <summary>
    ''' Each field is only assigned when its ordinal is 0 or more; a column that Ordinals could not
    ''' find (-1) leaves the field at its default, including Guid.Empty for the key. Example:
    ''' columns "p_productid" and "p_productuommin" with prefix "p_" give ordinals 0 and 1, so only
    ''' ProductID and ProductUomMin are filled.
    ''' </summary>
    Public Sub New(ByVal drReader As SqlDataReader, ByVal oOrdinals As Ordinals)
        If oOrdinals.FieldProductUnitOfMeasureID > -1 Then
            m_gProductUnitOfMeasureID = DirectCast(drReader(oOrdinals.FieldProductUnitOfMeasureID), System.Guid)
        End If
        If oOrdinals.FieldProductID > -1 Then
            m_intProductID = CInt(drReader(oOrdinals.FieldProductID))
        End If
        If oOrdinals.FieldUnitOfMeasureID > -1 Then
            m_intUnitOfMeasureID = CInt(drReader(oOrdinals.FieldUnitOfMeasureID))
        End If
        If oOrdinals.FieldProductUnitOfMeasureMultiplier > -1 Then
            m_decProductUnitOfMeasureMultiplier = CDec(drReader(oOrdinals.FieldProductUnitOfMeasureMultiplier))
        End If
        If oOrdinals.FieldProductUomMin > -1 Then
            ' Same null-preserving pattern as the positional constructor, but reading at the
            ' mapped ordinal.
            m_decProductUomMin = CType((If(drReader.IsDBNull(oOrdinals.FieldProductUomMin), Nothing, CType(CDec(drReader(oOrdinals.FieldProductUomMin)), Decimal?))), Decimal?)
        End If
        If oOrdinals.FieldProductUomMax > -1 Then
            m_decProductUomMax = CType((If(drReader.IsDBNull(oOrdinals.FieldProductUomMax), Nothing, CType(CDec(drReader(oOrdinals.FieldProductUomMax)), Decimal?))), Decimal?)
        End If
        If oOrdinals.FieldProductUomStep > -1 Then
            m_decProductUomStep = CType((If(drReader.IsDBNull(oOrdinals.FieldProductUomStep), Nothing, CType(CDec(drReader(oOrdinals.FieldProductUomStep)), Decimal?))), Decimal?)
        End If
    End Sub

    '===========================================================================
    ' Public Class Method Members
    '	GetCount -- gets the number of records in the table
    '	LoadAll -- loads a collection of all records
    '	LoadByID -- loads one record by key field
    '===========================================================================
    Public Shared Function GetCount(ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As Integer
        ' No WHERE conditions and no parameters are passed, so the count covers every row of the
        ' table.
        Using scmCmd As SqlCommand = DbSmsProductUnitOfMeasure.CreateCount(Nothing, Nothing, scConnection, stTransaction)
            ' COUNT(*) returns an int from SQL Server, so CInt only unboxes it.
            GetCount = CInt(DbSmsProductUnitOfMeasure.LoadFromScalar(scmCmd))
        End Using
    End Function

    Public Shared Function LoadAll(ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) _
        As List(Of DbSmsProductUnitOfMeasure)

        ' With no conditions, no sort and the default limit, all rows come back in whatever order
        ' the server chooses.
        Using scmCmd As SqlCommand = DbSmsProductUnitOfMeasure.CreateSelect(Nothing, Nothing, Nothing, scConnection, stTransaction)
            LoadAll = DbSmsProductUnitOfMeasure.LoadFromCommandList(scmCmd)
        End Using
    End Function

    Public Shared Function LoadByID(ByVal gProductUnitOfMeasureID As System.Guid, ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) _
        As DbSmsProductUnitOfMeasure

        ' The single condition gets wrapped in parentheses by CreateSelect, and the key travels as
        ' a parameter rather than being written into the SQL text.
        Using scmCmd As SqlCommand = DbSmsProductUnitOfMeasure.CreateSelect( _
            New String() {"[ProductUnitOfMeasureID] = @ProductUnitOfMeasureID"}, _
            New SqlParameter() _
            { _
                DbSmsProductUnitOfMeasure.CreateParam("@ProductUnitOfMeasureID", SqlDbType.UniqueIdentifier, gProductUnitOfMeasureID)
            }, _
            Nothing, _
            scConnection, _
            stTransaction _
        )
            ' Yields Nothing when no row has this key; only the first row is read if several
            ' match.
            LoadByID = DbSmsProductUnitOfMeasure.LoadFromCommand(scmCmd)
        End Using
    End Function

    '===========================================================================
    ' Protected Class Method Members
    '	LoadFromScalar -- runs a scalar SQL command and returns the results
    '	LoadFromCommand -- runs a SQL command and returns one object
    '	LoadFromCommandList -- runs a SQL command and returns a collection of objects 
    '===========================================================================
    Protected Shared Function LoadFromScalar(ByVal scCommand As SqlCommand) As Object
        ' Returns the first column of the first row, or Nothing when the result set is empty.
        Return scCommand.ExecuteScalar()
    End Function

    Protected Shared Function LoadFromCommand(ByVal scCommand As SqlCommand) As DbSmsProductUnitOfMeasure
        ' Preset so that a query returning no rows yields Nothing.
        LoadFromCommand = Nothing
        Using drReader As SqlDataReader = scCommand.ExecuteReader()
            Try
                If drReader.Read() Then
                    ' Uses the positional constructor, so the command must select the columns in
                    ' CreateSelect's order.
                    LoadFromCommand = New DbSmsProductUnitOfMeasure(drReader)
                End If
            Finally
                ' The reader is closed before returning so the connection can run the next
                ' command; an open reader blocks other commands on the same connection unless
                ' multiple active result sets are enabled.
                drReader.Close()
            End Try
        End Using
    End Function

    Protected Shared Function LoadFromCommandList(ByVal scCommand As SqlCommand) As List(Of DbSmsProductUnitOfMeasure)
        ' Created before execution, so an empty result gives an empty list, never Nothing.
        LoadFromCommandList = New List(Of DbSmsProductUnitOfMeasure)()
        Using drReader As SqlDataReader = scCommand.ExecuteReader()
            Try
                While drReader.Read()
                    LoadFromCommandList.Add(New DbSmsProductUnitOfMeasure(drReader))
                End While
            Finally
                drReader.Close()
            End Try
        End Using
    End Function

    '===========================================================================
    ' Protected Class Method Members
    '	CreateParam -- creates a command parameter
    '	CreateCount -- creates a command to get the number of records in the table
    '	CreateSelect -- creates a command to select multiple records
    '	EscapeSqlName -- escapes a SQL object name
    '===========================================================================
    Protected Shared Function CreateParam(ByVal strName As String, ByVal sdtType As SqlDbType, ByVal objValue As Object) As SqlParameter
        ' ANSI text types are switched to their Unicode counterparts; every other type passes
        ' through unchanged. Example: VarChar becomes NVarChar, while UniqueIdentifier stays as
        ' is.
        Select Case sdtType
            Case SqlDbType.Char
                sdtType = SqlDbType.NChar
            Case SqlDbType.VarChar
                sdtType = SqlDbType.NVarChar
            Case SqlDbType.Text
                sdtType = SqlDbType.NText
        End Select

        ' The value is stored as given; the parameter's size, precision and scale are left for
        ' SqlClient to infer.
        Return New SqlParameter(strName, sdtType) With {.Value = objValue}
    End Function

    Protected Shared Function CreateCount _
    ( _
        ByVal astrWhere As String(), _
        ByVal aspParams As SqlParameter(), _
        ByVal scConnection As SqlConnection, _
        ByVal stTransaction As SqlTransaction _
    ) _
    As SqlCommand
        Dim strmCommandText = _
            "SELECT COUNT(*)" & vbCrLf & _
            "FROM [ProductUnitOfMeasure]"
        'additional where
        If Not astrWhere Is Nothing AndAlso astrWhere.Length > 0 Then
            ' Each condition is wrapped and they are joined with AND. Example: {"A = @a", "B > 1"}
            ' becomes WHERE (A = @a) then a new line AND (B > 1); the parentheses keep an OR
            ' inside one condition from spanning the others. Conditions are inserted as raw SQL
            ' text, so values belong in aspParams.
            strmCommandText &= vbCrLf & "WHERE (" & String.Join(")" & vbCrLf & "AND (", astrWhere) & ")"
        End If

        CreateCount = New SqlCommand(strmCommandText, scConnection, stTransaction)
        ' Every command built here gets the same SQLTIMEOUT value.
        CreateCount.CommandTimeout = SQLTIMEOUT
        ' Parameters are only added when some are given; a SqlParameter can sit in only one
        ' parameter collection at a time, so each command needs its own parameter objects, as
        ' LoadByID builds them.
        If Not aspParams Is Nothing AndAlso aspParams.Length > 0 Then
            CreateCount.Parameters.AddRange(aspParams)
        End If
    End Function

    Protected Shared Function CreateSelect _
    ( _
        ByVal astrWhere As String(), _
        ByVal aspParams As SqlParameter(), _
        ByVal astrSort As String(), _
        ByVal scConnection As SqlConnection, _
        ByVal stTransaction As SqlTransaction _
    ) _
    As SqlCommand
        ' A limit of -1 means no TOP clause.
        CreateSelect = DbSmsProductUnitOfMeasure.CreateSelect(astrWhere, aspParams, astrSort, -1, scConnection, stTransaction)
    End Function

    Protected Shared Function CreateSelect _
    ( _
        ByVal astrWhere As String(), _
        ByVal aspParams As SqlParameter(), _
        ByVal astrSort As String(), _
        ByVal intLimit As Integer, _
        ByVal scConnection As SqlConnection, _
        ByVal stTransaction As SqlTransaction _
    ) _
    As SqlCommand
        '-----------------------------------------------------------------------
        ' create the command object
        '-----------------------------------------------------------------------
        Dim strmCommandText As String
        ' Any negative limit selects all rows; 0 gives TOP (0) and so no rows; 5 gives "SELECT TOP
        ' (5) ".
        If intLimit < 0 Then
            strmCommandText = "SELECT "
        Else
            strmCommandText = "SELECT TOP (" & CStr(intLimit) & ") "
        End If
        ' This column order is what the positional constructor reads as indexes 0 to 6, and it
        ' matches EscapedSelectFields; a change here has to be made there too.
        strmCommandText &= _
            "[ProductUnitOfMeasureID], [ProductID], [UnitOfMeasureID], [ProductUnitOfMeasureMultiplier], [ProductUomMin], [ProductUomMax], [ProductUomStep]" & vbCrLf & _
            "FROM [ProductUnitOfMeasure]"
        'additional where
        If Not astrWhere Is Nothing AndAlso astrWhere.Length > 0 Then
            ' Same AND-joining of parenthesized conditions as in CreateCount.
            strmCommandText &= vbCrLf & "WHERE (" & String.Join(")" & vbCrLf & "AND (", astrWhere) & ")"
        End If
        'order by
        If Not astrSort Is Nothing AndAlso astrSort.Length > 0 Then
            ' Sort items are joined as raw SQL. Example: {"[ProductID]", "[ProductUomMin] DESC"}
            ' becomes ORDER BY [ProductID], [ProductUomMin] DESC.
            strmCommandText &= vbCrLf & "ORDER BY " & String.Join(", ", astrSort)
        End If

        ' VB names are case-insensitive, so createSelect here is the function's own return
        ' variable.
        createSelect = New SqlCommand(strmCommandText, scConnection, stTransaction)
        createSelect.CommandTimeout = SQLTIMEOUT
        If Not aspParams Is Nothing AndAlso aspParams.Length > 0 Then
            createSelect.Parameters.AddRange(aspParams)
        End If
    End Function

    Protected Shared Function EscapeSqlName(ByVal strName As String) As String
        ' Closing brackets are doubled, then the name is bracketed. Example: a]b becomes [a]]b]. A
        ' null name throws on Replace.
        EscapeSqlName = "[" & strName.Replace("]", "]]") & "]"
    End Function

    '===========================================================================
    ' Helper Class
    '	Ordinals -- contains column ordinals for SqlDataReader (used for optimization)
    '===========================================================================
    Public NotInheritable Class Ordinals
        ''' <summary>
        ''' Each field holds a zero-based column index in the reader, or -1 when the column is
        ''' absent.
        ''' </summary>
        Public FieldProductUnitOfMeasureID As Integer
        Public FieldProductID As Integer
        Public FieldUnitOfMeasureID As Integer
        Public FieldProductUnitOfMeasureMultiplier As Integer
        Public FieldProductUomMin As Integer
        Public FieldProductUomMax As Integer
        Public FieldProductUomStep As Integer

        Public Sub New(ByVal drReader As SqlDataReader, Optional ByVal strFieldPrefix As String = Nothing)
            'fetch all of the field names
            Dim astrFields As New List(Of String)
            ' Names are lowercased so the lookups below match regardless of the column's case; the
            ' prefix is not lowercased, so it must be passed in lower case to match. With
            ' duplicate names, IndexOf takes the first.
            For intPtr As Integer = 0 To drReader.FieldCount - 1
                astrFields.Add(drReader.GetName(intPtr).ToLower())
            Next intPtr

            'load the ordinals for every field
            Me.FieldProductUnitOfMeasureID = astrFields.IndexOf(If(strFieldPrefix, String.Empty) & "productunitofmeasureid")
            Me.FieldProductID = astrFields.IndexOf(If(strFieldPrefix, String.Empty) & "productid")
            Me.FieldUnitOfMeasureID = astrFields.IndexOf(If(strFieldPrefix, String.Empty) & "unitofmeasureid")
            Me.FieldProductUnitOfMeasureMultiplier = astrFields.IndexOf(If(strFieldPrefix, String.Empty) & "productunitofmeasuremultiplier")
            Me.FieldProductUomMin = astrFields.IndexOf(If(strFieldPrefix, String.Empty) & "productuommin")
            Me.FieldProductUomMax = astrFields.IndexOf(If(strFieldPrefix, String.Empty) & "productuommax")
            Me.FieldProductUomStep = astrFields.IndexOf(If(strFieldPrefix, String.Empty) & "productuomstep")
        End Sub
    End Class
    '===========================================================================
    ' Public Class Method Members
    '	GetCountAsync -- wraps GetCount to run in a task
    '	LoadAllAsync -- wraps LoadAll to run in a task
    '	LoadByIDAsync -- wraps LoadByID to run in a task
    '===========================================================================
    Public Shared Async Function GetCountAsync(ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) As System.Threading.Tasks.Task(Of Integer)
        ' Because the Return awaits inside the Using block, the command is disposed only after the
        ' scalar query finishes.
        Using scmCmd As SqlCommand = DbSmsProductUnitOfMeasure.CreateCount(Nothing, Nothing, scConnection, stTransaction)
            ' The awaited scalar is unboxed to Integer as in GetCount.
            Return CInt(Await DbSmsProductUnitOfMeasure.LoadFromScalarAsync(scmCmd))
        End Using
    End Function

    Public Shared Async Function LoadAllAsync(ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) _
        As System.Threading.Tasks.Task(Of List(Of DbSmsProductUnitOfMeasure))

        ' Same all-rows, unordered select as LoadAll, run without blocking the calling thread.
        Using scmCmd As SqlCommand = DbSmsProductUnitOfMeasure.CreateSelect(Nothing, Nothing, Nothing, scConnection, stTransaction)
            Return Await DbSmsProductUnitOfMeasure.LoadFromCommandListAsync(scmCmd)
        End Using
    End Function

    Public Shared Async Function LoadByIDAsync(ByVal gProductUnitOfMeasureID As System.Guid, ByVal scConnection As SqlConnection, Optional ByVal stTransaction As SqlTransaction = Nothing) _
        As System.Threading.Tasks.Task(Of DbSmsProductUnitOfMeasure)

        ' Same single-key query as LoadByID, with a fresh parameter object for this command.
        Using scmCmd As SqlCommand = DbSmsProductUnitOfMeasure.CreateSelect( _
            New String() {"[ProductUnitOfMeasureID] = @ProductUnitOfMeasureID"}, _
            New SqlParameter() _
            { _
                DbSmsProductUnitOfMeasure.CreateParam("@ProductUnitOfMeasureID", SqlDbType.UniqueIdentifier, gProductUnitOfMeasureID)
            }, _
            Nothing, _
            scConnection, _
            stTransaction _
        )
            ' Completes with Nothing when no row matches.
            Return Await DbSmsProductUnitOfMeasure.LoadFromCommandAsync(scmCmd)
        End Using
    End Function

    '===========================================================================
    ' Protected Class Method Members
    '	LoadFromScalarAsync -- runs a scalar SQL command and returns the results
    '	LoadFromCommandAsync -- runs a SQL command and returns one object
    '	LoadFromCommandListAsync -- runs a SQL command and returns a collection of objects 
    '===========================================================================
    Protected Shared Async Function LoadFromScalarAsync(ByVal scCommand As SqlCommand) As System.Threading.Tasks.Task(Of Object)
        ' Awaits the same first-column, first-row result as LoadFromScalar.
        Return Await scCommand.ExecuteScalarAsync()
    End Function

    Protected Shared Async Function LoadFromCommandAsync(ByVal scCommand As SqlCommand) As System.Threading.Tasks.Task(Of DbSmsProductUnitOfMeasure)
        ' Starts as Nothing so an empty result completes with Nothing.
        Dim oResult As DbSmsProductUnitOfMeasure = Nothing
        Using drReader As SqlDataReader = Await scCommand.ExecuteReaderAsync()
            Try
                ' Only the first row is read; further matching rows are ignored.
                If Await drReader.ReadAsync() Then
                    oResult = New DbSmsProductUnitOfMeasure(drReader)
                End If
            Finally
                ' Closing here frees the connection for the next command before the task
                ' completes.
                drReader.Close()
            End Try
        End Using
        Return oResult
    End Function

    Protected Shared Async Function LoadFromCommandListAsync(ByVal scCommand As SqlCommand) As System.Threading.Tasks.Task(Of List(Of DbSmsProductUnitOfMeasure))
        ' Built before execution so an empty result completes with an empty list.
        Dim lstResult As New List(Of DbSmsProductUnitOfMeasure)()
        Using drReader As SqlDataReader = Await scCommand.ExecuteReaderAsync()
            Try
                While Await drReader.ReadAsync()
                    ' Each row goes through the positional constructor, so the command must use
                    ' CreateSelect's column order.
                    lstResult.Add(New DbSmsProductUnitOfMeasure(drReader))
                End While
            Finally
                drReader.Close()
            End Try
        End Using
        Return lstResult
    End Function

End Class
