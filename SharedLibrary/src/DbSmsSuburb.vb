Imports System.Data.SqlClient

''' <summary>
''' One SMS Suburb row.
''' </summary>
Public Class DbSmsSuburb

#Region " Constants "

	''' <summary>
	''' Becomes CommandTimeout in seconds inside CreateSelect, about 8.3 hours.
	''' </summary>
	Public Const SQLTIMEOUT As Integer = 30000

#End Region

#Region " Class Member Declarations "

	''' <summary>
	''' CreateSelect's SELECT list. Ordinals searches for these names lowercased without brackets,
	''' so a column added here also needs an Ordinals field and a read in the constructor.
	''' </summary>
	Public Shared ReadOnly EscapedSelectFields As String() = {"[SuburbID]", "[SuburbName]", "[SuburbPostcode]"}
	Private m_intSuburbID As Integer
	Private m_strSuburbName As String
	Private m_strSuburbPostcode As String

#End Region

#Region " Class Properties "

	Public Property SuburbID As Integer
		Get
			Return m_intSuburbID
		End Get
		Set(value As Integer)
			m_intSuburbID = value
		End Set
	End Property
	Public Property SuburbName As String
		Get
			Return m_strSuburbName
		End Get
		Set(value As String)
			m_strSuburbName = value
		End Set
	End Property
	Public Property SuburbPostcode As String
		Get
			Return m_strSuburbPostcode
		End Get
		Set(value As String)
			m_strSuburbPostcode = value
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
		' NULL maps to Nothing, which is 0 for the Integer ID.
		If oOrdinals.FieldSuburbID > -1 Then m_intSuburbID = If(drReader.IsDBNull(oOrdinals.FieldSuburbID), Nothing, CInt(drReader(oOrdinals.FieldSuburbID)))
		If oOrdinals.FieldSuburbName > -1 Then m_strSuburbName = If(drReader.IsDBNull(oOrdinals.FieldSuburbName), Nothing, CStr(drReader(oOrdinals.FieldSuburbName)))
		' The postcode is read as a string, and a NULL one stays Nothing.
		If oOrdinals.FieldSuburbPostcode > -1 Then m_strSuburbPostcode = If(drReader.IsDBNull(oOrdinals.FieldSuburbPostcode), Nothing, CStr(drReader(oOrdinals.FieldSuburbPostcode)))
	End Sub

	''' <summary>
	''' Caches each column's index once per reader so that rows are read positionally.
	''' </summary>
	Public NotInheritable Class Ordinals
		Public FieldSuburbID As Integer
		Public FieldSuburbName As Integer
		Public FieldSuburbPostcode As Integer
		''' <summary>
		''' Names are lowercased, but the prefix is used as passed. Prefix "sb_" matches
		''' "SB_SuburbName", while "SB_" does not.
		''' </summary>
		Public Sub New(drReader As SqlDataReader, Optional strFieldPrefix As String = Nothing)
			Dim lstFields As New List(Of String)
			For intIndex As Integer = 0 To drReader.FieldCount - 1
				lstFields.Add(drReader.GetName(intIndex).ToLower())
			Next
			' The first occurrence wins when names repeat, and -1 marks a missing column.
			FieldSuburbID = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "suburbid")
			FieldSuburbName = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "suburbname")
			FieldSuburbPostcode = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "suburbpostcode")
		End Sub
	End Class

#End Region

#Region " Static Loader Functions "

	''' <summary>
	''' Both conditions must hold because CreateSelect joins them with AND. Name and postcode each
	''' go in as an NVarChar parameter. No match returns Nothing. If several rows match, which one
	''' is returned depends on server order, since no sort is given.
	''' </summary>
	Public Shared Async Function LoadBySuburbPostcodeAsync(strSuburbName As String, strSuburbPostcode As String, scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of DbSmsSuburb)
		Using scCommand As SqlCommand = CreateSelect({"[SuburbName] = @SuburbName", "[SuburbPostcode] = @SuburbPostcode"}, {CreateParam("@SuburbName", SqlDbType.NVarChar, strSuburbName), CreateParam("@SuburbPostcode", SqlDbType.NVarChar, strSuburbPostcode)}, Nothing, scConnection, stTransaction)
			Return (Await LoadFromCommandListAsync(scCommand)).FirstOrDefault()
		End Using
	End Function

	''' <summary>
	''' All Suburb rows are returned, unfiltered and unsorted. The Using disposes the command after
	''' the await.
	''' </summary>
	Public Shared Async Function LoadAllAsync(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of List(Of DbSmsSuburb))
		Using scCommand As SqlCommand = CreateSelect(Nothing, Nothing, Nothing, scConnection, stTransaction)
			Return Await LoadFromCommandListAsync(scCommand)
		End Using
	End Function

#End Region

#Region " SQL Commands "

	Protected Shared Async Function LoadFromCommandListAsync(scCommand As SqlCommand) As Task(Of List(Of DbSmsSuburb))
		Dim lstRecords As New List(Of DbSmsSuburb)
		' Only the first result set is read, and an empty one yields an empty list.
		Using drReader As SqlDataReader = Await scCommand.ExecuteReaderAsync()
			' Ordinals is resolved before the first row, without a prefix, and shared by all rows.
			Dim oOrdinals As New Ordinals(drReader)
			Do While Await drReader.ReadAsync()
				lstRecords.Add(New DbSmsSuburb(drReader, oOrdinals))
			Loop
		End Using
		Return lstRecords
	End Function

	Protected Shared Function CreateParam(strName As String, sdtType As SqlDbType, objValue As Object) As SqlParameter
		' The value is kept as given; Nothing is not turned into DBNull.
		Return New SqlParameter(strName, sdtType) With {.Value = objValue}
	End Function

	''' <summary>
	''' Each where clause is parenthesised and joined with AND; values go in aspParams.
	''' </summary>
	Protected Shared Function CreateSelect(astrWhere As String(), aspParams As SqlParameter(), astrSort As String(), scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
		Dim strSQL As String = "SELECT " & String.Join(", ", EscapedSelectFields) & vbCrLf & "FROM [Suburb]"
		If astrWhere IsNot Nothing AndAlso astrWhere.Length > 0 Then
			' For example, {"[SuburbName] = @SuburbName", "[SuburbPostcode] = @SuburbPostcode"}
			' becomes WHERE ([SuburbName] = @SuburbName), a line break, then AND ([SuburbPostcode]
			' = @SuburbPostcode).
			strSQL &= vbCrLf & "WHERE (" & String.Join(")" & vbCrLf & "AND (", astrWhere) & ")"
		End If
		If astrSort IsNot Nothing AndAlso astrSort.Length > 0 Then
			' Sort expressions are inserted without change.
			strSQL &= vbCrLf & "ORDER BY " & String.Join(", ", astrSort)
		End If
		Dim scCommand As New SqlCommand(strSQL, scConnection, stTransaction) With {.CommandTimeout = SQLTIMEOUT}
		If aspParams IsNot Nothing AndAlso aspParams.Length > 0 Then scCommand.Parameters.AddRange(aspParams)
		Return scCommand
	End Function

#End Region

End Class
