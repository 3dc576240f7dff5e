Imports System.Data.SqlClient

''' <summary>
''' One SMS ProductException row: a company's own price of a product.
''' </summary>
Public Class DbSmsProductException

#Region " Constants "

	''' <summary>
	''' Used as CommandTimeout in CreateSelect, where the unit is seconds, giving 30000 seconds per
	''' command.
	''' </summary>
	Public Const SQLTIMEOUT As Integer = 30000

#End Region

#Region " Class Member Declarations "

	''' <summary>
	''' Joined into the SELECT list. Only these three columns are read, though LoadAllRelevantAsync
	''' filters and sorts on others that are never loaded into the object.
	''' </summary>
	Public Shared ReadOnly EscapedSelectFields As String() = {"[ProductID]", "[CompanyID]", "[ExceptionPrice]"}
	Private m_intProductID As Integer
	Private m_intCompanyID As Integer
	''' <summary>
	''' Nullable, so a NULL price stays distinct from a price of 0.
	''' </summary>
	Private m_decExceptionPrice As Decimal?

#End Region

#Region " Class Properties "

	Public Property ProductID As Integer
		Get
			Return m_intProductID
		End Get
		Set(value As Integer)
			m_intProductID = value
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
	Public Property ExceptionPrice As Decimal?
		Get
			Return m_decExceptionPrice
		End Get
		Set(value As Decimal?)
			m_decExceptionPrice = value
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
		' A NULL ProductID becomes 0, because Nothing is an Integer's default. CInt accepts any
		' numeric column type.
		If oOrdinals.FieldProductID > -1 Then m_intProductID = If(drReader.IsDBNull(oOrdinals.FieldProductID), Nothing, CInt(drReader(oOrdinals.FieldProductID)))
		' The same NULL-to-0 rule applies to CompanyID.
		If oOrdinals.FieldCompanyID > -1 Then m_intCompanyID = If(drReader.IsDBNull(oOrdinals.FieldCompanyID), Nothing, CInt(drReader(oOrdinals.FieldCompanyID)))
		' The CType to Decimal? is needed. Without it, If would type both branches as Decimal, and
		' a NULL price would turn into 0 instead of staying empty.
		If oOrdinals.FieldExceptionPrice > -1 Then m_decExceptionPrice = If(drReader.IsDBNull(oOrdinals.FieldExceptionPrice), CType(Nothing, Decimal?), CDec(drReader(oOrdinals.FieldExceptionPrice)))
	End Sub

	''' <summary>
	''' Column indexes found once per reader and shared by every row built from it.
	''' </summary>
	Public NotInheritable Class Ordinals
		Public FieldProductID As Integer
		Public FieldCompanyID As Integer
		Public FieldExceptionPrice As Integer
		''' <summary>
		''' An optional column-name prefix supports aliased joins. For example, "pe_" looks for
		''' "pe_productid". Nothing means bare names.
		''' </summary>
		Public Sub New(drReader As SqlDataReader, Optional strFieldPrefix As String = Nothing)
			Dim lstFields As New List(Of String)
			For intIndex As Integer = 0 To drReader.FieldCount - 1
				' Names are lowered so the matches ignore case. The prefix itself is not lowered,
				' so it must be passed in lower case to match.
				lstFields.Add(drReader.GetName(intIndex).ToLower())
			Next
			' IndexOf compares whole names, so "productid" does not match a column such as
			' "productidx". It returns -1 when the column is missing, and the first match when a
			' name repeats.
			FieldProductID = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "productid")
			FieldCompanyID = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "companyid")
			FieldExceptionPrice = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "exceptionprice")
		End Sub
	End Class

#End Region

#Region " Static Loader Functions "

	''' <summary>
	''' The active exceptions in force at dDate: undated ones, and dated ones whose dates cover dDate in whole days with both
	''' ends inclusive; for one product and/or one company, or all where the argument is Nothing. Dated ones come first,
	''' as they win over undated ones.
	''' </summary>
	Public Shared Async Function LoadAllRelevantAsync(intProductID As Integer?, intCompanyID As Integer?, dDate As Date, scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of List(Of DbSmsProductException))
		' Drops the time of day, so every comparison works in whole days.
		Dim dDay As Date = dDate.Date
		' CreateSelect puts each clause in its own brackets, which keeps this OR inside the second
		' clause so it cannot bypass the [ExceptionActive] check. Undated rows pass regardless of
		' their dates, while dated rows must overlap the day.
		Dim lstWhere As New List(Of String) From {"[ExceptionActive] = 1", "[ExceptionDateRequired] = 0 OR ([ExceptionDateRequired] = 1 AND [ExceptionStartDate] < @NextDate AND [ExceptionEndDate] >= @Date)"}
		' Example: a dDate at 14:30 on some day gives @Date as that day's midnight and @NextDate
		' as the next midnight. A row starting at 09:00 that day passes, since 09:00 is before
		' @NextDate, and a row ending at midnight that day passes, since it is not before @Date.
		Dim lstParams As New List(Of SqlParameter) From {CreateParam("@Date", SqlDbType.DateTime, dDay), CreateParam("@NextDate", SqlDbType.DateTime, dDay.AddDays(1))}
		' In a single-line If, every statement after Then that is joined by ":" belongs to the If.
		' The clause and its parameter are therefore added together or not at all.
		If intProductID.HasValue Then lstWhere.Add("[ProductID] = @ProductID") : lstParams.Add(CreateParam("@ProductID", SqlDbType.Int, intProductID.Value))
		If intCompanyID.HasValue Then lstWhere.Add("[CompanyID] = @CompanyID") : lstParams.Add(CreateParam("@CompanyID", SqlDbType.Int, intCompanyID.Value))
		' Sorting [ExceptionDateRequired] DESC puts the rows with 1 before those with 0. Order
		' within each group is not specified, since nothing else is sorted.
		Using scCommand As SqlCommand = CreateSelect(lstWhere.ToArray(), lstParams.ToArray(), {"[ExceptionDateRequired] DESC"}, scConnection, stTransaction)
			Return Await LoadFromCommandListAsync(scCommand)
		End Using
	End Function

#End Region

#Region " SQL Commands "

	Protected Shared Async Function LoadFromCommandListAsync(scCommand As SqlCommand) As Task(Of List(Of DbSmsProductException))
		Dim lstRecords As New List(Of DbSmsProductException)
		' The connection must be open. The Using closes the reader before returning, and no
		' matching rows gives an empty list.
		Using drReader As SqlDataReader = Await scCommand.ExecuteReaderAsync()
			' Built once the reader has its columns, and before the loop, so every row reuses one
			' name lookup.
			Dim oOrdinals As New Ordinals(drReader)
			Do While Await drReader.ReadAsync()
				lstRecords.Add(New DbSmsProductException(drReader, oOrdinals))
			Loop
		End Using
		Return lstRecords
	End Function

	Protected Shared Function CreateParam(strName As String, sdtType As SqlDbType, objValue As Object) As SqlParameter
		' The named SqlDbType is applied as given. The DateTime parameters in LoadAllRelevantAsync
		' rely on this.
		Return New SqlParameter(strName, sdtType) With {.Value = objValue}
	End Function

	''' <summary>
	''' Each where clause is parenthesised and joined with AND; values go in aspParams.
	''' </summary>
	Protected Shared Function CreateSelect(astrWhere As String(), aspParams As SqlParameter(), astrSort As String(), scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
		Dim strSQL As String = "SELECT " & String.Join(", ", EscapedSelectFields) & vbCrLf & "FROM [ProductException]"
		If astrWhere IsNot Nothing AndAlso astrWhere.Length > 0 Then
			' For the clauses from LoadAllRelevantAsync this produces "WHERE ([ExceptionActive] =
			' 1)", then "AND ([ExceptionDateRequired] = 0 OR (...))", then one AND line for each
			' optional filter.
			strSQL &= vbCrLf & "WHERE (" & String.Join(")" & vbCrLf & "AND (", astrWhere) & ")"
		End If
		If astrSort IsNot Nothing AndAlso astrSort.Length > 0 Then
			' Sort items go in as SQL text, so they carry their own direction, such as DESC.
			strSQL &= vbCrLf & "ORDER BY " & String.Join(", ", astrSort)
		End If
		' The caller disposes the returned command, as LoadAllRelevantAsync does with Using. A
		' transaction passed in must be one opened on scConnection.
		Dim scCommand As New SqlCommand(strSQL, scConnection, stTransaction) With {.CommandTimeout = SQLTIMEOUT}
		' Each SqlParameter can sit in only one command's collection. LoadAllRelevantAsync creates
		' new ones on every call for that reason.
		If aspParams IsNot Nothing AndAlso aspParams.Length > 0 Then scCommand.Parameters.AddRange(aspParams)
		Return scCommand
	End Function

#End Region

End Class
