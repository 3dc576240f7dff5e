' Converts values to strings and back for a fixed set of types. SerializeValue writes enums by
' name, List(Of T) as comma-joined items, DateTime in round-trip "O" format, and anything else
' through ToString. ParseValue takes the target type and dispatches on it to the matching Parse
' call. Lists recurse in both directions, handling each element with the list's item type. A value
' written by SerializeValue reads back only when its type has a branch in ParseValue; any other
' type raises an exception.
Imports System.Collections
Imports System.Collections.Generic

Public Class Serialization

	''' <summary>
	''' Serialize a value into a string
	''' </summary>
	''' <param name="objValue">The value to serialize</param>
	''' <returns>A string to be used when deserializing the value</returns>
	Public Shared Function SerializeValue(objValue As Object) As String
		' Nothing and DBNull both serialize to Nothing. ParseValue then returns Nothing for a
		' String target and an empty value for the nullable targets.
		If objValue Is Nothing Then
			Return Nothing
		ElseIf TypeOf objValue Is DBNull Then
			Return Nothing
		Else
			Dim t As Type = objValue.GetType()

			If t.IsEnum Then
				' Enums are stored by name. Combined flags give a comma-separated list of
				' names, which Enum.Parse reads back.
				Return objValue.ToString()
			ElseIf t.IsGenericType AndAlso t.GetGenericTypeDefinition() = GetType(List(Of )) Then
				' Each item is serialized on its own, so a List(Of DayOfWeek) holding Monday and
				' Friday becomes "Monday,Friday". A Nothing item becomes an empty entry, because
				' String.Join writes null elements as empty text.
				Dim l As New List(Of String)
				For Each objItem As Object In DirectCast(objValue, IEnumerable)
					l.Add(SerializeValue(objItem))
				Next
				Return String.Join(",", l)
			ElseIf TypeOf objValue Is DateTime Then
				' The "O" format keeps full precision and the kind or offset, which DateTime.Parse
				' in ParseValue can read back.
				Return DirectCast(objValue, DateTime).ToString("O")
			Else
				Return objValue.ToString()
			End If
		End If
	End Function

	''' <summary>
	''' Deserializes a string into a value using the supplied type
	''' </summary>
	''' <param name="tType">The type to use to parse the value</param>
	''' <param name="strValue">The string value containing the serialized value</param>
	''' <returns>The deserialized object</returns>
	Public Shared Function ParseValue(tType As Type, strValue As String) As Object
		If tType.IsEnum Then
			' Names are matched ignoring case, and a comma-separated list of flag names is
			' combined into one value.
			Return System.Enum.Parse(tType, strValue, True)
		ElseIf tType.IsGenericType AndAlso tType.GetGenericTypeDefinition() = GetType(List(Of )) Then
			Dim tItemType As Type = tType.GenericTypeArguments(0)
			' The item type is known only at run time, so the list is built with its parameterless
			' constructor and filled through a late-bound Add.
			Dim objList As Object = Activator.CreateInstance(tType)

			'Create individual objects
			For Each strItem As String In strValue.Split(","c)
				' Splitting on commas mirrors SerializeValue. An empty input still yields one
				' empty item: with item type Integer? that gives a list holding one empty value,
				' while with Integer the parse throws.
				objList.Add(ParseValue(tItemType, strItem))
			Next

			Return objList
		ElseIf tType Is GetType(String) Then
			Return strValue
		ElseIf tType Is GetType(Byte) Then
			Return Byte.Parse(strValue)
		ElseIf tType Is GetType(Int16) Then
			Return Int16.Parse(strValue)
		ElseIf tType Is GetType(UInt16) Then
			Return UInt16.Parse(strValue)
		ElseIf tType Is GetType(Int32) Then
			Return Integer.Parse(strValue)
		ElseIf tType Is GetType(UInt32) Then
			Return UInteger.Parse(strValue)
		ElseIf tType Is GetType(Int64) Then
			Return Long.Parse(strValue)
		ElseIf tType Is GetType(UInt64) Then
			Return ULong.Parse(strValue)
		ElseIf tType Is GetType(Decimal) Then
			Return Decimal.Parse(strValue)
		ElseIf tType Is GetType(Single) Then
			Return Single.Parse(strValue)
		ElseIf tType Is GetType(Double) Then
			Return Double.Parse(strValue)
		ElseIf tType Is GetType(DateTime) Then
			Return DateTime.Parse(strValue)
		ElseIf tType Is GetType(TimeSpan) Then
			Return TimeSpan.Parse(strValue)
		ElseIf tType Is GetType(Boolean) Then
			' Only "t", "true", "yes" and "1", in any case, give True. Any other text, including
			' an empty string, gives False rather than an error.
			Return {"t", "true", "yes", "1"}.Contains(strValue.ToLower())
		ElseIf tType Is GetType(Guid) Then
			Return Guid.Parse(strValue)
		ElseIf tType Is GetType(Version) Then
			Return Version.Parse(strValue)
		ElseIf tType Is GetType(Byte?) Then
			' An empty string, Nothing or a lone "-" means no value. Any other text must parse as
			' the underlying type.
			If String.IsNullOrEmpty(strValue) OrElse strValue = "-" Then
				Return New Byte?()
			Else
				Return New Byte?(Byte.Parse(strValue))
			End If
		ElseIf tType Is GetType(Int16?) Then
			If String.IsNullOrEmpty(strValue) OrElse strValue = "-" Then
				Return New Int16?()
			Else
				Return New Int16?(Int16.Parse(strValue))
			End If
		ElseIf tType Is GetType(UInt16?) Then
			If String.IsNullOrEmpty(strValue) OrElse strValue = "-" Then
				Return New UInt16?()
			Else
				Return New UInt16?(UInt16.Parse(strValue))
			End If
		ElseIf tType Is GetType(Int32?) Then
			If String.IsNullOrEmpty(strValue) OrElse strValue = "-" Then
				Return New Integer?()
			Else
				Return New Integer?(Integer.Parse(strValue))
			End If
		ElseIf tType Is GetType(UInt32?) Then
			If String.IsNullOrEmpty(strValue) OrElse strValue = "-" Then
				Return New UInteger?()
			Else
				Return New UInteger?(UInteger.Parse(strValue))
			End If
		ElseIf tType Is GetType(Int64?) Then
			If String.IsNullOrEmpty(strValue) OrElse strValue = "-" Then
				Return New Long?()
			Else
				Return New Long?(Long.Parse(strValue))
			End If
		ElseIf tType Is GetType(UInt64?) Then
			If String.IsNullOrEmpty(strValue) OrElse strValue = "-" Then
				Return New ULong?()
			Else
				Return New ULong?(ULong.Parse(strValue))
			End If
		ElseIf tType Is GetType(Decimal?) Then
			If String.IsNullOrEmpty(strValue) OrElse strValue = "-" Then
				Return New Decimal?()
			Else
				Return New Decimal?(Decimal.Parse(strValue))
			End If
		ElseIf tType Is GetType(Single?) Then
			If String.IsNullOrEmpty(strValue) OrElse strValue = "-" Then
				Return New Single?()
			Else
				Return New Single?(Single.Parse(strValue))
			End If
		ElseIf tType Is GetType(Double?) Then
			If String.IsNullOrEmpty(strValue) OrElse strValue = "-" Then
				Return New Double?()
			Else
				Return New Double?(Double.Parse(strValue))
			End If
		ElseIf tType Is GetType(DateTime?) Then
			If String.IsNullOrEmpty(strValue) OrElse strValue = "-" Then
				Return New DateTime?()
			Else
				Return New DateTime?(DateTime.Parse(strValue))
			End If
		ElseIf tType Is GetType(TimeSpan?) Then
			If String.IsNullOrEmpty(strValue) OrElse strValue = "-" Then
				Return New TimeSpan?()
			Else
				Return New TimeSpan?(TimeSpan.Parse(strValue))
			End If
		ElseIf tType Is GetType(Boolean?) Then
			If String.IsNullOrEmpty(strValue) OrElse strValue = "-" Then
				Return New Boolean?()
			Else
				Return New Boolean?({"t", "true", "yes", "1"}.Contains(strValue.ToLower()))
			End If
		ElseIf tType Is GetType(Guid?) Then
			If String.IsNullOrEmpty(strValue) OrElse strValue = "-" Then
				Return New Guid?()
			Else
				Return New Guid?(Guid.Parse(strValue))
			End If
		Else
			' Types with no branch above, such as Char or a nullable enum, end here. A list with
			' an unsupported item type fails when its first item is parsed.
			Throw New Exception(String.Format("Unsupported data type ""{0}"" encountered when parsing value", tType.Name))
		End If
	End Function

End Class
