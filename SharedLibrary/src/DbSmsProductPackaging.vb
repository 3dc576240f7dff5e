Imports System.Data.SqlClient

''' <summary>
''' One SMS ProductPackaging row.
''' </summary>
Public Class DbSmsProductPackaging

#Region " Constants "

	''' <summary>
	''' Set as CommandTimeout in CreateSelect. That value is in seconds, so a command may run 30000
	''' seconds.
	''' </summary>
	Public Const SQLTIMEOUT As Integer = 30000

#End Region

#Region " Class Member Declarations "

	''' <summary>
	''' The two columns CreateSelect selects. Because Ordinals maps by name, the order here has no
	''' effect on which field is filled.
	''' </summary>
	Public Shared ReadOnly EscapedSelectFields As String() = {"[ProductPackagingID]", "[ProductPackaging]"}
	Private m_intProductPackagingID As Integer
	Private m_strProductPackaging As String

#End Region

#Region " Class Properties "

	Public Property ProductPackagingID As Integer
		Get
			Return m_intProductPackagingID
		End Get
		Set(value As Integer)
			m_intProductPackagingID = value
		End Set
	End Property
	Public Property ProductPackaging As String
		Get
			Return m_strProductPackaging
		End Get
		Set(value As String)
			m_strProductPackaging = value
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
		' NULL is turned into Nothing, which for an Integer is 0. CInt converts the numeric column
		' value.
		If oOrdinals.FieldProductPackagingID > -1 Then m_intProductPackagingID = If(drReader.IsDBNull(oOrdinals.FieldProductPackagingID), Nothing, CInt(drReader(oOrdinals.FieldProductPackagingID)))
		' A NULL packaging text stays Nothing. Any other value passes through CStr.
		If oOrdinals.FieldProductPackaging > -1 Then m_strProductPackaging = If(drReader.IsDBNull(oOrdinals.FieldProductPackaging), Nothing, CStr(drReader(oOrdinals.FieldProductPackaging)))
	End Sub

	''' <summary>
	''' Caches column positions for one reader, so each row avoids a name search.
	''' </summary>
	Public NotInheritable Class Ordinals
		Public FieldProductPackagingID As Integer
		Public FieldProductPackaging As Integer
		''' <summary>
		''' strFieldPrefix supports aliased columns in joins. For example, "pp_" searches for
		''' "pp_productpackagingid". Nothing means plain names.
		''' </summary>
		Public Sub New(drReader As SqlDataReader, Optional strFieldPrefix As String = Nothing)
			Dim lstFields As New List(Of String)
			For intIndex As Integer = 0 To drReader.FieldCount - 1
				' Lowering the names makes the lookups ignore case. A prefix containing capitals
				' would not match, since the prefix is not lowered.
				lstFields.Add(drReader.GetName(intIndex).ToLower())
			Next
			FieldProductPackagingID = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "productpackagingid")
			' IndexOf compares whole strings, so "productpackaging" finds the text column and
			' never the "productpackagingid" column. It returns -1 if the text column is absent.
			FieldProductPackaging = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "productpackaging")
		End Sub
	End Class

#End Region

#Region " Static Loader Functions "

	Public Shared Async Function LoadAllAsync(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of List(Of DbSmsProductPackaging))
		' The query has no WHERE and no ORDER BY, so the whole table is returned in an unspecified
		' order.
		Using scCommand As SqlCommand = CreateSelect(Nothing, Nothing, Nothing, scConnection, stTransaction)
			Return Await LoadFromCommandListAsync(scCommand)
		End Using
	End Function

#End Region

#Region " SQL Commands "

	Protected Shared Async Function LoadFromCommandListAsync(scCommand As SqlCommand) As Task(Of List(Of DbSmsProductPackaging))
		Dim lstRecords As New List(Of DbSmsProductPackaging)
		' Requires an open connection. The Using disposes the reader before the list is returned,
		' and no rows means an empty list.
		Using drReader As SqlDataReader = Await scCommand.ExecuteReaderAsync()
			' Needs the reader for its column names, and is built before the loop so one instance
			' serves all rows.
			Dim oOrdinals As New Ordinals(drReader)
			Do While Await drReader.ReadAsync()
				lstRecords.Add(New DbSmsProductPackaging(drReader, oOrdinals))
			Loop
		End Using
		Return lstRecords
	End Function

	Protected Shared Function CreateParam(strName As String, sdtType As SqlDbType, objValue As Object) As SqlParameter
		' The explicit SqlDbType overrides any type that would otherwise be inferred from the
		' value.
		Return New SqlParameter(strName, sdtType) With {.Value = objValue}
	End Function

	''' <summary>
	''' Each where clause is parenthesised and joined with AND; values go in aspParams.
	''' </summary>
	Protected Shared Function CreateSelect(astrWhere As String(), aspParams As SqlParameter(), astrSort As String(), scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
		Dim strSQL As String = "SELECT " & String.Join(", ", EscapedSelectFields) & vbCrLf & "FROM [ProductPackaging]"
		If astrWhere IsNot Nothing AndAlso astrWhere.Length > 0 Then
			' Example: {"A = 1", "B = 2 OR C = 3"} becomes "WHERE (A = 1)" and then "AND (B = 2 OR
			' C = 3)", so each clause's OR stays inside its brackets.
			strSQL &= vbCrLf & "WHERE (" & String.Join(")" & vbCrLf & "AND (", astrWhere) & ")"
		End If
		If astrSort IsNot Nothing AndAlso astrSort.Length > 0 Then
			' Entries are written into ORDER BY as SQL text, along with any direction keyword they
			' carry.
			strSQL &= vbCrLf & "ORDER BY " & String.Join(", ", astrSort)
		End If
		' Ownership of the command passes to the caller, who must dispose it. Any transaction must
		' have been started on scConnection.
		Dim scCommand As New SqlCommand(strSQL, scConnection, stTransaction) With {.CommandTimeout = SQLTIMEOUT}
		' One SqlParameter may belong to only one command's collection, so callers create new ones
		' for each command.
		If aspParams IsNot Nothing AndAlso aspParams.Length > 0 Then scCommand.Parameters.AddRange(aspParams)
		Return scCommand
	End Function

#End Region

End Class
