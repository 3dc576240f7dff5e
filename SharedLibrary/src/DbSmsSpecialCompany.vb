Imports System.Data.SqlClient

''' <summary>
''' One SMS SpecialsCompany row: a company that a special is for.
''' </summary>
Public Class DbSmsSpecialCompany

#Region " Constants "

	''' <summary>
	''' CreateSelect assigns this to CommandTimeout, which SqlCommand reads as seconds, so a query
	''' may run about 8.3 hours before it times out.
	''' </summary>
	Public Const SQLTIMEOUT As Integer = 30000

#End Region

#Region " Class Member Declarations "

	''' <summary>
	''' CreateSelect uses these names as the SELECT list, and Ordinals looks up the same names
	''' lowercased and without brackets. A column added here also needs a field in Ordinals and a
	''' read in the row constructor.
	''' </summary>
	Public Shared ReadOnly EscapedSelectFields As String() = {"[SpecialID]", "[CompanyID]"}
	Private m_intSpecialID As Integer
	Private m_intCompanyID As Integer

#End Region

#Region " Class Properties "

	Public Property SpecialID As Integer
		Get
			Return m_intSpecialID
		End Get
		Set(value As Integer)
			m_intSpecialID = value
		End Set
	End Property
	Public Property CompanyID As Integer
		Get
			Return m_intCompanyID
		End Get
		Set(value As Integer)
			m_intCompanyID = value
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
		' A NULL column becomes Nothing, which is 0 for an Integer, so a NULL reads back the same
		' as a stored zero.
		If oOrdinals.FieldSpecialID > -1 Then m_intSpecialID = If(drReader.IsDBNull(oOrdinals.FieldSpecialID), Nothing, CInt(drReader(oOrdinals.FieldSpecialID)))
		If oOrdinals.FieldCompanyID > -1 Then m_intCompanyID = If(drReader.IsDBNull(oOrdinals.FieldCompanyID), Nothing, CInt(drReader(oOrdinals.FieldCompanyID)))
	End Sub

	''' <summary>
	''' Built once per result set so that each row is read by position, with no name lookup per row.
	''' </summary>
	Public NotInheritable Class Ordinals
		Public FieldSpecialID As Integer
		Public FieldCompanyID As Integer
		''' <summary>
		''' Column names are lowercased but strFieldPrefix is not, so a prefix only matches when
		''' given in lower case. For example, prefix "sc_" finds a column named "SC_CompanyID".
		''' </summary>
		Public Sub New(drReader As SqlDataReader, Optional strFieldPrefix As String = Nothing)
			Dim lstFields As New List(Of String)
			For intIndex As Integer = 0 To drReader.FieldCount - 1
				lstFields.Add(drReader.GetName(intIndex).ToLower())
			Next
			' IndexOf returns the first match, so if column names repeat the leftmost one wins. It
			' returns -1 when the name is absent.
			FieldSpecialID = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "specialid")
			FieldCompanyID = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "companyid")
		End Sub
	End Class

#End Region

#Region " Static Loader Functions "

	''' <summary>
	''' With no WHERE and no ORDER BY, every SpecialsCompany row comes back in whatever order the
	''' server yields. The Using disposes the command only after the awaited load has finished.
	''' </summary>
	Public Shared Async Function LoadAllAsync(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of List(Of DbSmsSpecialCompany))
		Using scCommand As SqlCommand = CreateSelect(Nothing, Nothing, Nothing, scConnection, stTransaction)
			Return Await LoadFromCommandListAsync(scCommand)
		End Using
	End Function

#End Region

#Region " SQL Commands "

	Protected Shared Async Function LoadFromCommandListAsync(scCommand As SqlCommand) As Task(Of List(Of DbSmsSpecialCompany))
		Dim lstRecords As New List(Of DbSmsSpecialCompany)
		' Only the first result set is read. An empty result gives an empty list, not Nothing.
		Using drReader As SqlDataReader = Await scCommand.ExecuteReaderAsync()
			' Ordinals reads the reader's schema before the first ReadAsync, with no prefix, and
			' is reused for every row.
			Dim oOrdinals As New Ordinals(drReader)
			Do While Await drReader.ReadAsync()
				lstRecords.Add(New DbSmsSpecialCompany(drReader, oOrdinals))
			Loop
		End Using
		Return lstRecords
	End Function

	Protected Shared Function CreateParam(strName As String, sdtType As SqlDbType, objValue As Object) As SqlParameter
		' The value is stored exactly as given; this code does not turn Nothing into DBNull.
		Return New SqlParameter(strName, sdtType) With {.Value = objValue}
	End Function

	''' <summary>
	''' Each where clause is parenthesised and joined with AND; values go in aspParams.
	''' </summary>
	Protected Shared Function CreateSelect(astrWhere As String(), aspParams As SqlParameter(), astrSort As String(), scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
		Dim strSQL As String = "SELECT " & String.Join(", ", EscapedSelectFields) & vbCrLf & "FROM [SpecialsCompany]"
		If astrWhere IsNot Nothing AndAlso astrWhere.Length > 0 Then
			' For example, {"A = @a", "B = @b"} becomes WHERE (A = @a), a line break, then AND (B
			' = @b). The parentheses stop an OR inside one clause from binding to its neighbour.
			strSQL &= vbCrLf & "WHERE (" & String.Join(")" & vbCrLf & "AND (", astrWhere) & ")"
		End If
		If astrSort IsNot Nothing AndAlso astrSort.Length > 0 Then
			' Sort terms are inserted verbatim, like where clauses, so only fixed column text
			' belongs here.
			strSQL &= vbCrLf & "ORDER BY " & String.Join(", ", astrSort)
		End If
		Dim scCommand As New SqlCommand(strSQL, scConnection, stTransaction) With {.CommandTimeout = SQLTIMEOUT}
		If aspParams IsNot Nothing AndAlso aspParams.Length > 0 Then scCommand.Parameters.AddRange(aspParams)
		Return scCommand
	End Function

#End Region

End Class
