' Maps rows of the Processor table onto read-only objects and builds and runs the SQL commands
' that fetch them: a count, all rows, one row by ID and one row by code, each with an Async twin.
' Every public loader first asks CreateCount or CreateSelect for a command bound to the caller's
' connection and optional transaction, then hands it to a LoadFrom helper that executes it and
' turns rows into objects; the Using block disposes the command afterwards. Objects are filled
' either by column position, which depends on the exact column order CreateSelect emits, or
' through an Ordinals instance that finds each column by name in readers of any shape.
Imports System.Data.SqlClient

Public Class DbPcsProcessor

#Region " Generated Code "
#Region " Table/Fields: Processor "

	''' <summary>
	''' Assigned to SqlCommand.CommandTimeout, which is measured in seconds, so 30000 allows each
	''' command to run for about eight hours and twenty minutes before it times out.
	''' </summary>
	Public Const SQLTIMEOUT As Integer = 30000

	''' <summary>
	''' Bracket-quoted column names in the same order as the SELECT list that CreateSelect builds,
	''' so index i here names the column read by drReader(i) in the positional constructor.
	''' </summary>
	Public Shared ReadOnly EscapedSelectFields() As String = _
	{ _
		"[fldProcessorID]", _
		"[fldProcessorCode]", _
		"[fldProcessorName]", _
		"[fldProcessorAddress]", _
		"[fldProcessorCity]", _
		"[fldProcessorState]", _
		"[fldProcessorPostcode]", _
		"[fldProcessorTel]", _
		"[fldProcessorFax]", _
		"[fldProcessorEmail]", _
		"[fldProcessorWeb]", _
		"[fldProcessorABN]", _
		"[fldProcessorESTNo]", _
		"[fldProcessorESTNo2]", _
		"[fldProcessorContact1]", _
		"[fldProcessorContact2]", _
		"[fldProcessorActive]" _
	}

	''' <summary>
	''' Maximum lengths aligned by index with EscapedSelectFields; Nothing marks a column with no
	''' length recorded here, for example index 0 for the ID and index 16 for the Active flag.
	''' </summary>
	Public Shared ReadOnly FieldLengths() As Integer? = _
	{ _
		Nothing, _
		5, _
		50, _
		50, _
		50, _
		50, _
		50, _
		50, _
		50, _
		Nothing, _
		50, _
		50, _
		50, _
		50, _
		50, _
		50, _
		Nothing _
	}

	''' <summary>
	''' Aligned by index with EscapedSelectFields like FieldLengths; every entry is Nothing, so no
	''' column has a precision recorded.
	''' </summary>
	Public Shared ReadOnly FieldPrecisions() As Integer? = _
	{ _
		Nothing, _
		Nothing, _
		Nothing, _
		Nothing, _
		Nothing, _
		Nothing, _
		Nothing, _
		Nothing, _
		Nothing, _
		Nothing, _
		Nothing, _
		Nothing, _
		Nothing, _
		Nothing, _
		Nothing, _
		Nothing, _
		Nothing _
	}

	''' <summary>
	''' Per-column copies of the non-Nothing FieldLengths entries, for callers that want a named
	''' constant instead of an index into the array.
	''' </summary>
	Public Shared ReadOnly FieldLength_fldProcessorCode As Integer = 5
	Public Shared ReadOnly FieldLength_fldProcessorName As Integer = 50
	Public Shared ReadOnly FieldLength_fldProcessorAddress As Integer = 50
	Public Shared ReadOnly FieldLength_fldProcessorCity As Integer = 50
	Public Shared ReadOnly FieldLength_fldProcessorState As Integer = 50
	Public Shared ReadOnly FieldLength_fldProcessorPostcode As Integer = 50
	Public Shared ReadOnly FieldLength_fldProcessorTel As Integer = 50
	Public Shared ReadOnly FieldLength_fldProcessorFax As Integer = 50
	Public Shared ReadOnly FieldLength_fldProcessorWeb As Integer = 50
	Public Shared ReadOnly FieldLength_fldProcessorABN As Integer = 50
	Public Shared ReadOnly FieldLength_fldProcessorESTNo As Integer = 50
	Public Shared ReadOnly FieldLength_fldProcessorESTNo2 As Integer = 50
	Public Shared ReadOnly FieldLength_fldProcessorContact1 As Integer = 50
	Public Shared ReadOnly FieldLength_fldProcessorContact2 As Integer = 50

	''' <summary>
	''' Backing fields are assigned only inside the constructors and exposed through ReadOnly
	''' properties, so an instance's values cannot change after it is built; the parameterless
	''' constructor leaves them at 0, Nothing and False.
	''' </summary>
	Private m_lngfldProcessorID As Long
	Private m_strfldProcessorCode As String
	Private m_strfldProcessorName As String
	Private m_strfldProcessorAddress As String
	Private m_strfldProcessorCity As String
	Private m_strfldProcessorState As String
	Private m_strfldProcessorPostcode As String
	Private m_strfldProcessorTel As String
	Private m_strfldProcessorFax As String
	Private m_strfldProcessorEmail As String
	Private m_strfldProcessorWeb As String
	Private m_strfldProcessorABN As String
	Private m_strfldProcessorESTNo As String
	Private m_strfldProcessorESTNo2 As String
	Private m_strfldProcessorContact1 As String
	Private m_strfldProcessorContact2 As String
	Private m_blnfldProcessorActive As Boolean

	Public ReadOnly Property fldProcessorID() As Long
		Get
			Return m_lngfldProcessorID
		End Get
	End Property

	Public ReadOnly Property fldProcessorCode() As String
		Get
			Return m_strfldProcessorCode
		End Get
	End Property

	Public ReadOnly Property fldProcessorName() As String
		Get
			Return m_strfldProcessorName
		End Get
	End Property

	Public ReadOnly Property fldProcessorAddress() As String
		Get
			Return m_strfldProcessorAddress
		End Get
	End Property

	Public ReadOnly Property fldProcessorCity() As String
		Get
			Return m_strfldProcessorCity
		End Get
	End Property

	Public ReadOnly Property fldProcessorState() As String
		Get
			Return m_strfldProcessorState
		End Get
	End Property

	Public ReadOnly Property fldProcessorPostcode() As String
		Get
			Return m_strfldProcessorPostcode
		End Get
	End Property

	Public ReadOnly Property fldProcessorTel() As String
		Get
			Return m_strfldProcessorTel
		End Get
	End Property

	Public ReadOnly Property fldProcessorFax() As String
		Get
			Return m_strfldProcessorFax
		End Get
	End Property

	Public ReadOnly Property fldProcessorEmail() As String
		Get
			Return m_strfldProcessorEmail
		End Get
	End Property

	Public ReadOnly Property fldProcessorWeb() As String
		Get
			Return m_strfldProcessorWeb
		End Get
	End Property

	Public ReadOnly Property fldProcessorABN() As String
		Get
			Return m_strfldProcessorABN
		End Get
	End Property

	Public ReadOnly Property fldProcessorESTNo() As String
		Get
			Return m_strfldProcessorESTNo
		End Get
	End Property

	Public ReadOnly Property fldProcessorESTNo2() As String
		Get
			Return m_strfldProcessorESTNo2
		End Get
	End Property

	Public ReadOnly Property fldProcessorContact1() As String
		Get
			Return m_strfldProcessorContact1
		End Get
	End Property

	Public ReadOnly Property fldProcessorContact2() As String
		Get
			Return m_strfldProcessorContact2
		End Get
	End Property

	Public ReadOnly Property fldProcessorActive() As Boolean
		Get
			Return m_blnfldProcessorActive
		End Get
	End Property

	' Constructors

	Public Sub New()
	End Sub

	''' <summary>
	''' Reads all 17 columns purely by position, so it is correct only for readers whose columns
	''' come in the order written by CreateSelect; any other order would put values in the wrong
	''' fields or fail the implicit conversions from Object.
	''' </summary>
	Protected Sub New(drReader As SqlDataReader)

		' New from data reader

		m_lngfldProcessorID = drReader(0)
		m_strfldProcessorCode = drReader(1)
		m_strfldProcessorName = drReader(2)
		m_strfldProcessorAddress = drReader(3)
		m_strfldProcessorCity = drReader(4)
		m_strfldProcessorState = drReader(5)
		m_strfldProcessorPostcode = drReader(6)
		m_strfldProcessorTel = drReader(7)
		m_strfldProcessorFax = drReader(8)
		m_strfldProcessorEmail = drReader(9)
		m_strfldProcessorWeb = drReader(10)
		m_strfldProcessorABN = drReader(11)
		m_strfldProcessorESTNo = drReader(12)
		m_strfldProcessorESTNo2 = drReader(13)
		m_strfldProcessorContact1 = drReader(14)
		m_strfldProcessorContact2 = drReader(15)
		m_blnfldProcessorActive = drReader(16)

	End Sub

	''' <summary>
	''' Fills only the fields whose ordinal is above -1, i.e. whose column Ordinals found in the
	''' reader; for a reader containing just fldProcessorID and fldProcessorName, those ordinals are
	''' 0 and 1 and every other field keeps its default of Nothing, 0 or False.
	''' </summary>
	Public Sub New(drReader As SqlDataReader, oOrdinals As Ordinals)

		' New from data reader with known ordinals

		If oOrdinals.FieldfldProcessorID > -1 Then
			m_lngfldProcessorID = drReader(oOrdinals.FieldfldProcessorID)
		End If
		If oOrdinals.FieldfldProcessorCode > -1 Then
			m_strfldProcessorCode = drReader(oOrdinals.FieldfldProcessorCode)
		End If
		If oOrdinals.FieldfldProcessorName > -1 Then
			m_strfldProcessorName = drReader(oOrdinals.FieldfldProcessorName)
		End If
		If oOrdinals.FieldfldProcessorAddress > -1 Then
			m_strfldProcessorAddress = drReader(oOrdinals.FieldfldProcessorAddress)
		End If
		If oOrdinals.FieldfldProcessorCity > -1 Then
			m_strfldProcessorCity = drReader(oOrdinals.FieldfldProcessorCity)
		End If
		If oOrdinals.FieldfldProcessorState > -1 Then
			m_strfldProcessorState = drReader(oOrdinals.FieldfldProcessorState)
		End If
		If oOrdinals.FieldfldProcessorPostcode > -1 Then
			m_strfldProcessorPostcode = drReader(oOrdinals.FieldfldProcessorPostcode)
		End If
		If oOrdinals.FieldfldProcessorTel > -1 Then
			m_strfldProcessorTel = drReader(oOrdinals.FieldfldProcessorTel)
		End If
		If oOrdinals.FieldfldProcessorFax > -1 Then
			m_strfldProcessorFax = drReader(oOrdinals.FieldfldProcessorFax)
		End If
		If oOrdinals.FieldfldProcessorEmail > -1 Then
			m_strfldProcessorEmail = drReader(oOrdinals.FieldfldProcessorEmail)
		End If
		If oOrdinals.FieldfldProcessorWeb > -1 Then
			m_strfldProcessorWeb = drReader(oOrdinals.FieldfldProcessorWeb)
		End If
		If oOrdinals.FieldfldProcessorABN > -1 Then
			m_strfldProcessorABN = drReader(oOrdinals.FieldfldProcessorABN)
		End If
		If oOrdinals.FieldfldProcessorESTNo > -1 Then
			m_strfldProcessorESTNo = drReader(oOrdinals.FieldfldProcessorESTNo)
		End If
		If oOrdinals.FieldfldProcessorESTNo2 > -1 Then
			m_strfldProcessorESTNo2 = drReader(oOrdinals.FieldfldProcessorESTNo2)
		End If
		If oOrdinals.FieldfldProcessorContact1 > -1 Then
			m_strfldProcessorContact1 = drReader(oOrdinals.FieldfldProcessorContact1)
		End If
		If oOrdinals.FieldfldProcessorContact2 > -1 Then
			m_strfldProcessorContact2 = drReader(oOrdinals.FieldfldProcessorContact2)
		End If
		If oOrdinals.FieldfldProcessorActive > -1 Then
			m_blnfldProcessorActive = drReader(oOrdinals.FieldfldProcessorActive)
		End If

	End Sub

	' Public interface
	Public Shared Function GetCount(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Integer

		' No WHERE clauses or parameters are passed, so this counts every row; the Object from
		' ExecuteScalar is converted implicitly to Integer on return.
		Using scCommand As SqlCommand = CreateCount(Nothing, Nothing, scConnection, stTransaction)
			Return LoadFromScalar(scCommand)
		End Using

	End Function

	Public Shared Function LoadAll(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As List(Of DbPcsProcessor)

		' With no filter, sort or limit this returns every row, in whatever order the server
		' produces.
		Using scCommand As SqlCommand = CreateSelect(Nothing, Nothing, Nothing, scConnection, stTransaction)
			Return LoadFromCommandList(scCommand)
		End Using

	End Function

	Public Shared Function LoadByID(lngfldProcessorID As Long, scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As DbPcsProcessor

		' The ID is sent as a BigInt parameter rather than pasted into the SQL text; the result is
		' the first matching row, or Nothing when no row matches.
		Using scCommand As SqlCommand = CreateSelect(New String() _
			{ _
				"[fldProcessorID] = @fldProcessorID" _
			}, New SqlParameter() _
			{ _
				CreateParam("@fldProcessorID", SqlDbType.BigInt, lngfldProcessorID) _
			}, Nothing, scConnection, stTransaction)
			Return LoadFromCommand(scCommand)
		End Using

	End Function

	' Private/Protected interface
	Protected Shared Function LoadFromScalar(scCommand As System.Data.SqlClient.SqlCommand) As Object

		' Returns the first column of the first row as Object, leaving the conversion to the
		' caller.
		Return scCommand.ExecuteScalar()

	End Function

	Protected Shared Function LoadFromCommand(scCommand As System.Data.SqlClient.SqlCommand) As DbPcsProcessor

		Dim oDbPcsProcessor As DbPcsProcessor
		' Only the first row is read even if the query returns more; a query with no rows yields
		' Nothing, so callers must check for it.
		Using drReader As SqlDataReader = scCommand.ExecuteReader()
			Try
				If drReader.Read() Then
					oDbPcsProcessor = New DbPcsProcessor(drReader)
				Else
					oDbPcsProcessor = Nothing
				End If
			Finally
				' Closing in Finally releases the reader even when the constructor throws on a
				' row; the surrounding Using then disposes it, and the command itself is disposed
				' by the caller's Using.
				drReader.Close()
			End Try
		End Using
		Return oDbPcsProcessor

	End Function

	Protected Shared Function LoadFromCommandList(scCommand As System.Data.SqlClient.SqlCommand) As List(Of DbPcsProcessor)

		' The list is created before the query runs, so a query with no rows returns an empty list
		' rather than Nothing.
		Dim oDbPcsProcessors As New List(Of DbPcsProcessor)
		Using drReader As SqlDataReader = scCommand.ExecuteReader()
			Try
				While drReader.Read()
					oDbPcsProcessors.Add(New DbPcsProcessor(drReader))
				End While
			Finally
				drReader.Close()
			End Try
		End Using
		Return oDbPcsProcessors

	End Function

	''' <summary>
	''' Sets the SQL type explicitly but no size, so for variable-length types the provider works
	''' out the size from the value.
	''' </summary>
	Protected Shared Function CreateParam(strName As String, sdtType As System.Data.SqlDbType, objValue As Object) As System.Data.SqlClient.SqlParameter

		Dim oParam As New System.Data.SqlClient.SqlParameter(strName, sdtType)
		oParam.Value = objValue
		Return oParam

	End Function

	Protected Shared Function CreateCount(astrWhere() As String, aspParams() As System.Data.SqlClient.SqlParameter, scConnection As SqlConnection, stTransaction As SqlTransaction) As System.Data.SqlClient.SqlCommand

		' Each WHERE entry is wrapped in parentheses and joined with AND, so {"a = @a", "b = @b"}
		' becomes WHERE (a = @a) AND (b = @b) with a line break before each AND; the entries go
		' into the SQL verbatim, with values supplied separately through aspParams.
		Dim strSQL As String = "SELECT COUNT(*)" & vbCrLf & "FROM [Processor]"
		If astrWhere IsNot Nothing AndAlso astrWhere.Length > 0 Then
			strSQL &= vbCrLf & "WHERE (" & String.Join(")" & vbCrLf & "AND (", astrWhere) & ")"
		End If

		Dim scCommand As SqlCommand = New SqlCommand(strSQL, scConnection, stTransaction)
		scCommand.CommandTimeout = SQLTIMEOUT
		' Parameter names must match the placeholders used in astrWhere; SqlParameter objects
		' added here belong to this command's collection and cannot be added to another command's
		' collection as well.
		If aspParams IsNot Nothing AndAlso aspParams.Length > 0 Then
			scCommand.Parameters.AddRange(aspParams)
		End If
		Return scCommand

	End Function

	Protected Shared Function CreateSelect(astrWhere() As String, aspParams() As System.Data.SqlClient.SqlParameter, astrSort() As String, scConnection As SqlConnection, stTransaction As SqlTransaction) As System.Data.SqlClient.SqlCommand

		' Passes -1 as the limit, which the other overload treats as no limit.
		Return CreateSelect(astrWhere, aspParams, astrSort, -1, scConnection, stTransaction)

	End Function

	Protected Shared Function CreateSelect(astrWhere() As String, aspParams() As System.Data.SqlClient.SqlParameter, astrSort() As String, intLimit As Integer, scConnection As SqlConnection, stTransaction As SqlTransaction) As System.Data.SqlClient.SqlCommand

		Dim strSQL As String
		' A negative limit gives a plain SELECT, while any zero or positive value adds TOP;
		' intLimit 5 produces SELECT TOP (5), and intLimit 0 produces TOP (0), which returns no
		' rows.
		If intLimit < 0 Then
			strSQL = "SELECT "
		Else
			strSQL = "SELECT TOP (" & intLimit & ") "
		End If

		' This column order is what the positional constructor relies on (ID at 0 through Active
		' at 16), so adding, removing or reordering columns here must be matched there and in
		' EscapedSelectFields.
		strSQL &= "[fldProcessorID], [fldProcessorCode], [fldProcessorName], [fldProcessorAddress], [fldProcessorCity], [fldProcessorState], [fldProcessorPostcode], [fldProcessorTel], [fldProcessorFax], [fldProcessorEmail], [fldProcessorWeb], [fldProcessorABN], [fldProcessorESTNo], [fldProcessorESTNo2], [fldProcessorContact1], [fldProcessorContact2], [fldProcessorActive]" & vbCrLf & "FROM [Processor]"
		If astrWhere IsNot Nothing AndAlso astrWhere.Length > 0 Then
			strSQL &= vbCrLf & "WHERE (" & String.Join(")" & vbCrLf & "AND (", astrWhere) & ")"
		End If
		' Sort entries are joined with commas and inserted verbatim, so each may carry its own
		' direction, e.g. {"[fldProcessorName] DESC", "[fldProcessorID]"}.
		If astrSort IsNot Nothing AndAlso astrSort.Length > 0 Then
			strSQL &= vbCrLf & "ORDER BY " & String.Join(", ", astrSort)
		End If

		Dim scCommand As SqlCommand = New SqlCommand(strSQL, scConnection, stTransaction)
		scCommand.CommandTimeout = SQLTIMEOUT
		If aspParams IsNot Nothing AndAlso aspParams.Length > 0 Then
			scCommand.Parameters.AddRange(aspParams)
		End If
		Return scCommand

	End Function

	Protected Shared Function EscapeSqlName(strName As String) As String
		' Doubles any closing bracket before wrapping the name in brackets, so a]b becomes [a]]b]
		' and the name stays a single bracketed identifier.
		Return "[" & strName.Replace("]", "]]") & "]"
	End Function

	Public Shared Function LoadByCode(strfldProcessorCode As String, scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As DbPcsProcessor

		' The code is sent as an NVarChar parameter; if several rows share a code, only the first
		' row read is returned, and with no ORDER BY which one that is depends on the server.
		Using scCommand As SqlCommand = CreateSelect(New String() _
			{ _
				"[fldProcessorCode] = @fldProcessorCode" _
			}, New SqlParameter() _
			{ _
				CreateParam("@fldProcessorCode", SqlDbType.NVarChar, strfldProcessorCode) _
			}, Nothing, scConnection, stTransaction)
			Return LoadFromCommand(scCommand)
		End Using

	End Function


	''' <summary>
	''' Holds the reader column position of each Processor field, or -1 where the field is absent,
	''' for use with the constructor that takes an Ordinals argument; build it once per reader,
	''' since column positions are the same for every row.
	''' </summary>
	Public NotInheritable Class Ordinals

		Public FieldfldProcessorID As Integer
		Public FieldfldProcessorCode As Integer
		Public FieldfldProcessorName As Integer
		Public FieldfldProcessorAddress As Integer
		Public FieldfldProcessorCity As Integer
		Public FieldfldProcessorState As Integer
		Public FieldfldProcessorPostcode As Integer
		Public FieldfldProcessorTel As Integer
		Public FieldfldProcessorFax As Integer
		Public FieldfldProcessorEmail As Integer
		Public FieldfldProcessorWeb As Integer
		Public FieldfldProcessorABN As Integer
		Public FieldfldProcessorESTNo As Integer
		Public FieldfldProcessorESTNo2 As Integer
		Public FieldfldProcessorContact1 As Integer
		Public FieldfldProcessorContact2 As Integer
		Public FieldfldProcessorActive As Integer

		Public Sub New(drReader As SqlDataReader, Optional strFieldPrefix As String = Nothing)

			' Column names are lowercased once so that they can be compared against the lowercase
			' names below, making the match case-insensitive on the reader side.
			Dim lstFields As New List(Of String)
			For intIndex As Integer = 0 To drReader.FieldCount - 1
				lstFields.Add(drReader.GetName(intIndex).ToLower)
			Next

			' A Nothing prefix is treated as empty; the prefix is prepended without lowercasing,
			' so only a lowercase prefix such as p_ can match a column named P_fldProcessorID.
			' IndexOf returns the first matching position, so if a name appears twice the earlier
			' column wins, and a missing name gives -1.
			FieldfldProcessorID = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "fldprocessorid")
			FieldfldProcessorCode = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "fldprocessorcode")
			FieldfldProcessorName = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "fldprocessorname")
			FieldfldProcessorAddress = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "fldprocessoraddress")
			FieldfldProcessorCity = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "fldprocessorcity")
			FieldfldProcessorState = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "fldprocessorstate")
			FieldfldProcessorPostcode = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "fldprocessorpostcode")
			FieldfldProcessorTel = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "fldprocessortel")
			FieldfldProcessorFax = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "fldprocessorfax")
			FieldfldProcessorEmail = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "fldprocessoremail")
			FieldfldProcessorWeb = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "fldprocessorweb")
			FieldfldProcessorABN = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "fldprocessorabn")
			FieldfldProcessorESTNo = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "fldprocessorestno")
			FieldfldProcessorESTNo2 = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "fldprocessorestno2")
			FieldfldProcessorContact1 = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "fldprocessorcontact1")
			FieldfldProcessorContact2 = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "fldprocessorcontact2")
			FieldfldProcessorActive = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "fldprocessoractive")

		End Sub

	End Class

	Public Shared Async Function GetCountAsync(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of Integer)

		Using scCommand As SqlCommand = CreateCount(Nothing, Nothing, scConnection, stTransaction)
			' Same query as GetCount; the awaited Object is converted implicitly to Integer for
			' the returned task.
			Return Await LoadFromScalarAsync(scCommand)
		End Using

	End Function

	Public Shared Async Function LoadAllAsync(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of List(Of DbPcsProcessor))

		Using scCommand As SqlCommand = CreateSelect(Nothing, Nothing, Nothing, scConnection, stTransaction)
			' Asynchronous counterpart of LoadAll; the command stays undisposed until the awaited
			' load completes, because Using ends only after the Await.
			Return Await LoadFromCommandListAsync(scCommand)
		End Using

	End Function

	Public Shared Async Function LoadByIDAsync(lngfldProcessorID As Long, scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of DbPcsProcessor)

		' Asynchronous counterpart of LoadByID, built from the same parameterised select.
		Using scCommand As SqlCommand = CreateSelect(New String() _
			{ _
				"[fldProcessorID] = @fldProcessorID" _
			}, New SqlParameter() _
			{ _
				CreateParam("@fldProcessorID", SqlDbType.BigInt, lngfldProcessorID) _
			}, Nothing, scConnection, stTransaction)
			Return Await LoadFromCommandAsync(scCommand)
		End Using

	End Function

	Protected Shared Async Function LoadFromScalarAsync(scCommand As System.Data.SqlClient.SqlCommand) As Task(Of Object)

		' No cancellation token is passed, so the query can only end by completing, failing or
		' timing out.
		Return Await scCommand.ExecuteScalarAsync()

	End Function

	Protected Shared Async Function LoadFromCommandAsync(scCommand As System.Data.SqlClient.SqlCommand) As Task(Of DbPcsProcessor)

		Dim oDbPcsProcessor As DbPcsProcessor
		' Opening the reader and advancing rows are awaited, but the constructor still reads the
		' current row's values synchronously by position.
		Using drReader As SqlDataReader = Await scCommand.ExecuteReaderAsync()
			Try
				' As in LoadFromCommand, only the first row is used, and an empty result gives
				' Nothing.
				If Await drReader.ReadAsync() Then
					oDbPcsProcessor = New DbPcsProcessor(drReader)
				Else
					oDbPcsProcessor = Nothing
				End If
			Finally
				drReader.Close()
			End Try
		End Using
		Return oDbPcsProcessor

	End Function

	Protected Shared Async Function LoadFromCommandListAsync(scCommand As System.Data.SqlClient.SqlCommand) As Task(Of List(Of DbPcsProcessor))

		Dim oDbPcsProcessors As New List(Of DbPcsProcessor)
		' Mirrors LoadFromCommandList: every row is read through the positional constructor and an
		' empty result gives an empty list.
		Using drReader As SqlDataReader = Await scCommand.ExecuteReaderAsync()
			Try
				While Await drReader.ReadAsync()
					oDbPcsProcessors.Add(New DbPcsProcessor(drReader))
				End While
			Finally
				drReader.Close()
			End Try
		End Using
		Return oDbPcsProcessors

	End Function

	Public Shared Async Function LoadByCodeAsync(strfldProcessorCode As String, scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of DbPcsProcessor)

		' Asynchronous counterpart of LoadByCode, with the same first-row-only result when codes
		' repeat.
		Using scCommand As SqlCommand = CreateSelect(New String() _
			{ _
				"[fldProcessorCode] = @fldProcessorCode" _
			}, New SqlParameter() _
			{ _
				CreateParam("@fldProcessorCode", SqlDbType.NVarChar, strfldProcessorCode) _
			}, Nothing, scConnection, stTransaction)
			Return Await LoadFromCommandAsync(scCommand)
		End Using

	End Function

#End Region
#End Region

End Class
