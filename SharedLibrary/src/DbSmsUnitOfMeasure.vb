Imports System.Data.SqlClient

''' <summary>
''' One SMS UnitOfMeasure row.
''' </summary>
Public Class DbSmsUnitOfMeasure

#Region " Constants "

	''' <summary>
	''' CreateSelect sets this as CommandTimeout, measured in seconds, roughly 8.3 hours.
	''' </summary>
	Public Const SQLTIMEOUT As Integer = 30000

#End Region

#Region " Class Member Declarations "

	''' <summary>
	''' SELECT list for CreateSelect. Ordinals matches these names lowercased and unbracketed, so a
	''' new column needs matching changes in Ordinals and the constructor.
	''' </summary>
	Public Shared ReadOnly EscapedSelectFields As String() = {"[UnitOfMeasureID]", "[UnitOfMeasureCode]"}
	Private m_intUnitOfMeasureID As Integer
	Private m_strUnitOfMeasureCode As String

#End Region

#Region " Class Properties "

	Public Property UnitOfMeasureID As Integer
		Get
			Return m_intUnitOfMeasureID
		End Get
		Set(value As Integer)
			m_intUnitOfMeasureID = value
		End Set
	End Property
	Public Property UnitOfMeasureCode As String
		Get
			Return m_strUnitOfMeasureCode
		End Get
		Set(value As String)
			m_strUnitOfMeasureCode = value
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
		' A NULL ID becomes 0 through Nothing.
		If oOrdinals.FieldUnitOfMeasureID > -1 Then m_intUnitOfMeasureID = If(drReader.IsDBNull(oOrdinals.FieldUnitOfMeasureID), Nothing, CInt(drReader(oOrdinals.FieldUnitOfMeasureID)))
		' A NULL code stays Nothing.
		If oOrdinals.FieldUnitOfMeasureCode > -1 Then m_strUnitOfMeasureCode = If(drReader.IsDBNull(oOrdinals.FieldUnitOfMeasureCode), Nothing, CStr(drReader(oOrdinals.FieldUnitOfMeasureCode)))
	End Sub

	''' <summary>
	''' Positions are found once per reader and reused for each row.
	''' </summary>
	Public NotInheritable Class Ordinals
		Public FieldUnitOfMeasureID As Integer
		Public FieldUnitOfMeasureCode As Integer
		''' <summary>
		''' Only the column names are lowercased, so the prefix must already be lower case. Prefix
		''' "u_" finds "U_UnitOfMeasureCode".
		''' </summary>
		Public Sub New(drReader As SqlDataReader, Optional strFieldPrefix As String = Nothing)
			Dim lstFields As New List(Of String)
			For intIndex As Integer = 0 To drReader.FieldCount - 1
				lstFields.Add(drReader.GetName(intIndex).ToLower())
			Next
			' With duplicate names the leftmost match is used. An absent name gives -1.
			FieldUnitOfMeasureID = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "unitofmeasureid")
			FieldUnitOfMeasureCode = lstFields.IndexOf(If(strFieldPrefix, String.Empty) & "unitofmeasurecode")
		End Sub
	End Class

#End Region

#Region " Static Loader Functions "

	''' <summary>
	''' Filters on UnitOfMeasureActive, a column that is not in the SELECT list. Passing True
	''' returns active units, False returns inactive ones, and there is no option for both. Row
	''' order is left to the server because no sort is given.
	''' </summary>
	Public Shared Async Function LoadAllActiveAsync(blnActive As Boolean, scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of List(Of DbSmsUnitOfMeasure))
		Using scCommand As SqlCommand = CreateSelect({"[UnitOfMeasureActive] = @UnitOfMeasureActive"}, {CreateParam("@UnitOfMeasureActive", SqlDbType.Bit, blnActive)}, Nothing, scConnection, stTransaction)
			Return Await LoadFromCommandListAsync(scCommand)
		End Using
	End Function

#End Region

#Region " SQL Commands "

	Protected Shared Async Function LoadFromCommandListAsync(scCommand As SqlCommand) As Task(Of List(Of DbSmsUnitOfMeasure))
		Dim lstRecords As New List(Of DbSmsUnitOfMeasure)
		' Only the first result set is read. No matches gives an empty list.
		Using drReader As SqlDataReader = Await scCommand.ExecuteReaderAsync()
			' Column indexes are resolved before any row is read, without a prefix.
			Dim oOrdinals As New Ordinals(drReader)
			Do While Await drReader.ReadAsync()
				lstRecords.Add(New DbSmsUnitOfMeasure(drReader, oOrdinals))
			Loop
		End Using
		Return lstRecords
	End Function

	Protected Shared Function CreateParam(strName As String, sdtType As SqlDbType, objValue As Object) As SqlParameter
		' The value is passed through unchanged; Nothing is not converted to DBNull.
		Return New SqlParameter(strName, sdtType) With {.Value = objValue}
	End Function

	''' <summary>
	''' Each where clause is parenthesised and joined with AND; values go in aspParams.
	''' </summary>
	Protected Shared Function CreateSelect(astrWhere As String(), aspParams As SqlParameter(), astrSort As String(), scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
		Dim strSQL As String = "SELECT " & String.Join(", ", EscapedSelectFields) & vbCrLf & "FROM [UnitOfMeasure]"
		If astrWhere IsNot Nothing AndAlso astrWhere.Length > 0 Then
			' A single clause gives WHERE ([UnitOfMeasureActive] = @UnitOfMeasureActive). Further
			' clauses are appended as AND (...) on new lines.
			strSQL &= vbCrLf & "WHERE (" & String.Join(")" & vbCrLf & "AND (", astrWhere) & ")"
		End If
		If astrSort IsNot Nothing AndAlso astrSort.Length > 0 Then
			' Sort text is concatenated verbatim.
			strSQL &= vbCrLf & "ORDER BY " & String.Join(", ", astrSort)
		End If
		Dim scCommand As New SqlCommand(strSQL, scConnection, stTransaction) With {.CommandTimeout = SQLTIMEOUT}
		If aspParams IsNot Nothing AndAlso aspParams.Length > 0 Then scCommand.Parameters.AddRange(aspParams)
		Return scCommand
	End Function

#End Region

End Class
