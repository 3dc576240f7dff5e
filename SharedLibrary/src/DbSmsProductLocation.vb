Imports System.Data.SqlClient

''' <summary>
''' One SMS ProductLocation row.
''' </summary>
Public Class DbSmsProductLocation

#Region " Constants "

	''' <summary>
	''' Assigned to CommandTimeout, which is measured in seconds, so commands built here allow 30000
	''' seconds.
	''' </summary>
	Public Const SQLTIMEOUT As Integer = 30000

#End Region

#Region " Class Member Declarations "

	''' <summary>
	''' Joined into the SELECT list by CreateSelect. Mapping back to fields goes through Ordinals by
	''' name, so the position of each entry does not matter.
	''' </summary>
	Public Shared ReadOnly EscapedSelectFields As String() = {"[ProductLocationID]", "[ProductLocationDescription]"}
	Private m_intProductLocationID As Integer
	Private m_strProductLocationDescription As String

#End Region

#Region " Class Properties "

	Public Property ProductLocationID As Integer
		Get
			Return m_intProductLocationID
		End Get
		Set(value As Integer)
			m_intProductLocationID = value
		End Set
	End Property
	Public Property ProductLocationDescription As String
		Get
			Return m_strProductLocationDescription
		End Get
		Set(value As String)
			m_strProductLocationDescription = value
		End Set
	End Property

#End Region

#Region " Class Methods "

	Public Sub New()
	End Sub

	''' <summary>
	''' Reads the columns that Ordinals found in the reader; a column it did not find (-1) keeps its default.
	''' </summary>
	Public Sub New(drReader As SqlDataReader, oOrdinals As Ordinals)
		' A NULL ID becomes Nothing, which is 0 for an Integer, so it cannot be told apart from an
		' ID of 0. CInt converts the numeric value.
		If oOrdinals.FieldProductLocationID > -1 Then m_intProductLocationID = If(drReader.IsDBNull(oOrdinals.FieldProductLocationID), Nothing, CInt(drReader(oOrdinals.FieldProductLocationID)))
		' A NULL description is stored as Nothing. Otherwise CStr converts the value.
		If oOrdinals.FieldProductLocationDescription > -1 Then m_strProductLocationDescription = If(drReader.IsDBNull(oOrdinals.FieldProductLocationDescription), Nothing, CStr(drReader(oOrdinals.FieldProductLocationDescription)))
	End Sub

	''' <summary>
	''' Computed once per reader, so building each row is a matter of reading by index.
	''' </summary>
	Public NotInheritable Class Ordinals
		Public FieldProductLocationID As Integer
		Public FieldProductLocationDescription As Integer
		''' <summary>
		''' A prefix lets the same lookup work on aliased columns. For example, "pl_" looks for
		''' "pl_productlocationid". Nothing means unprefixed names.
		''' </summary>
		Public Sub New(drReader As SqlDataReader, Optional strFieldPrefix As String = Nothing)
			Dim lstFields As New List(Of String)
			For intIndex As Integer = 0 To drReader.FieldCount - 1
				' Names are stored in lower case so the lookups below ignore case. The prefix is
				' not lowered, so it only matches in lower case.
				lstFields.Add(drReader.GetName(intIndex).ToLower())
			Next
			' IndexOf returns -1 when the column is not in the reader, which makes the row
			' constructor skip it. If a name repeats, the first occurrence wins.
			FieldProductLocationID = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "productlocationid")
			FieldProductLocationDescription = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "productlocationdescription")
		End Sub
	End Class

#End Region

#Region " Static Loader Functions "

	Public Shared Async Function LoadAllAsync(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of List(Of DbSmsProductLocation))
		' No filter, parameters or sort, so every row is returned in an order SQL Server does not
		' guarantee.
		Using scCommand As SqlCommand = CreateSelect(Nothing, Nothing, Nothing, scConnection, stTransaction)
			Return Await LoadFromCommandListAsync(scCommand)
		End Using
	End Function

#End Region

#Region " SQL Commands "

	Protected Shared Async Function LoadFromCommandListAsync(scCommand As SqlCommand) As Task(Of List(Of DbSmsProductLocation))
		Dim lstRecords As New List(Of DbSmsProductLocation)
		' The connection must be open first. The reader is disposed before returning, and an empty
		' table yields an empty list.
		Using drReader As SqlDataReader = Await scCommand.ExecuteReaderAsync()
			' Created after the reader opens, since names are only available then, and shared by
			' every row in the loop.
			Dim oOrdinals As New Ordinals(drReader)
			Do While Await drReader.ReadAsync()
				lstRecords.Add(New DbSmsProductLocation(drReader, oOrdinals))
			Loop
		End Using
		Return lstRecords
	End Function

	Protected Shared Function CreateParam(strName As String, sdtType As SqlDbType, objValue As Object) As SqlParameter
		' The parameter is typed by the sdtType argument, not by the .NET type of objValue.
		Return New SqlParameter(strName, sdtType) With {.Value = objValue}
	End Function

	''' <summary>
	''' Each where clause is parenthesised and joined with AND; values go in aspParams.
	''' </summary>
	Protected Shared Function CreateSelect(astrWhere As String(), aspParams As SqlParameter(), astrSort As String(), scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
		Dim strSQL As String = "SELECT " & String.Join(", ", EscapedSelectFields) & vbCrLf & "FROM [ProductLocation]"
		If astrWhere IsNot Nothing AndAlso astrWhere.Length > 0 Then
			' With two clauses, such as {"A = 1", "B = 2 OR C = 3"}, the result is "WHERE (A = 1)"
			' and then "AND (B = 2 OR C = 3)" on the next line, so an OR cannot escape its own
			' clause.
			strSQL &= vbCrLf & "WHERE (" & String.Join(")" & vbCrLf & "AND (", astrWhere) & ")"
		End If
		If astrSort IsNot Nothing AndAlso astrSort.Length > 0 Then
			' The sort items are SQL fragments written into the text, each carrying its own ASC or
			' DESC.
			strSQL &= vbCrLf & "ORDER BY " & String.Join(", ", astrSort)
		End If
		' The caller must dispose the returned command, as the loader does with Using. A
		' transaction given here has to belong to scConnection.
		Dim scCommand As New SqlCommand(strSQL, scConnection, stTransaction) With {.CommandTimeout = SQLTIMEOUT}
		' SqlParameter objects cannot be shared between commands' collections, so each command
		' gets fresh ones.
		If aspParams IsNot Nothing AndAlso aspParams.Length > 0 Then scCommand.Parameters.AddRange(aspParams)
		Return scCommand
	End Function

#End Region

End Class
