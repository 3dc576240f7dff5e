' Splits a template into literal text and {name} tags once, at construction. Each ResolveTags call
' then fills the tags it can, either from the instance's own dictionary entries or from public
' properties of a data source, following dotted names through nested properties. A filled tag
' loses its name, so later calls with other sources or prefixes skip it. Unresolved tags keep
' their raw {name} text in Result.
Imports System.Collections.Generic
Imports System.Reflection
Imports System.Text.RegularExpressions

''' <summary>
''' A string containing tags that can be resolved to values
''' </summary>
Public Class TaggedString
	Inherits Dictionary(Of String, String)

	Private m_strResult As String = String.Empty

	''' <summary>
	''' Braces around anything other than letters, digits, underscores and dots, such as spaces,
	''' stay literal text.
	''' </summary>
	Private Shared ReadOnly ms_rTagExtract As Regex = New Regex("{([a-zA-Z0-9_.]+)}")

	Public ReadOnly Property Segments As List(Of Segment)
	Public ReadOnly Property Result As String
		Get
			Return m_strResult
		End Get
	End Property

	Public Sub New(strTaggedString As String)
		_Segments = ParseTaggedString(strTaggedString)
	End Sub

	Public Function ResolveTags(Optional objDataSource As Object = Nothing, Optional strPrefix As String = Nothing) As String
		For Each segIterator As Segment In Segments
			Dim tagSegIterator As TaggedString.TagSegment

			If TypeOf segIterator Is TaggedString.TagSegment Then
				tagSegIterator = TryCast(segIterator, TaggedString.TagSegment)
				If tagSegIterator IsNot Nothing AndAlso Not String.IsNullOrEmpty(tagSegIterator.TagName) Then
					TryResolveTag(objDataSource, strPrefix, tagSegIterator.TagName, tagSegIterator)
				End If
			End If
		Next

		m_strResult = String.Join(String.Empty, Segments.Select(Function(s) s.Content))

		Return m_strResult
	End Function

	Private Shared Function ParseTaggedString(strTaggedString As String) As List(Of Segment)
		Dim listSegments As New List(Of TaggedString.Segment)
		Dim intCurrentPos As Integer

		' Example: "Hi {User.Name}!" gives the text "Hi ", a tag named User.Name with content
		' "{User.Name}", and the text "!". Adjacent tags get no empty text segment between them.
		For Each rMatch As Match In ms_rTagExtract.Matches(strTaggedString)
			If rMatch.Groups(0).Index > intCurrentPos Then
				listSegments.Add(New TaggedString.StringSegment(strTaggedString.Substring(intCurrentPos, rMatch.Index - intCurrentPos)))
				intCurrentPos = rMatch.Index
			End If

			listSegments.Add(New TaggedString.TagSegment(rMatch.Groups(1).Value, rMatch.Groups(0).Value))
			intCurrentPos = rMatch.Index + rMatch.Length
		Next

		If intCurrentPos < strTaggedString.Length Then
			listSegments.Add(New TaggedString.StringSegment(strTaggedString.Substring(intCurrentPos)))
		End If
		Return listSegments
	End Function

	Private Sub TryResolveTag(objDataSource As Object, strPrefix As String, strTagName As String, tsTag As TaggedString.TagSegment)
		If Not String.IsNullOrEmpty(strPrefix) Then
			' A prefix keeps only tags that start with it and a dot, ignoring case, and removes
			' it. For example, prefix "Order" turns "Order.Customer.Name" into "Customer.Name" and
			' skips "User.Name".
			If Not strTagName.StartsWith(strPrefix & ".", StringComparison.OrdinalIgnoreCase) Then
				Exit Sub
			End If

			strTagName = strTagName.Substring(strPrefix.Length + 1)
		End If

		' The first part names a property whose value becomes the source for the rest of the name,
		' so "Customer.Name" reads Customer, then Name. A missing property leaves the tag
		' unresolved.
		If strTagName.Contains(".") Then
			Dim strParentTag As String = strTagName.Split("."c)(0)
			strTagName = strTagName.Substring(strParentTag.Length + 1)
			Dim oPropInfo As PropertyInfo = objDataSource?.[GetType]().GetProperty(strParentTag)

			If oPropInfo IsNot Nothing Then
				TryResolveTag(oPropInfo.GetValue(objDataSource), Nothing, strTagName, tsTag)
			End If
		Else
			' The dictionary is keyed by the segment's full tag name and is checked only at the
			' final, dotless part. Its entries win over a property with the same name.
			If ContainsKey(tsTag.TagName) Then
				tsTag.Content = Me(tsTag.TagName)
				tsTag.TagName = Nothing
			Else
				Dim oPropInfo As PropertyInfo = objDataSource?.[GetType]().GetProperty(strTagName)

				If oPropInfo IsNot Nothing Then
					' A property that holds Nothing fills the tag with empty text.
					tsTag.Content = If(oPropInfo.GetValue(objDataSource)?.ToString(), String.Empty)
					tsTag.TagName = Nothing
				End If
			End If
		End If
	End Sub

	Public Overrides Function ToString() As String
		Return m_strResult
	End Function
	''' <summary>
	''' A segment of a tagged string, either plain text or a tag.
	''' </summary>
	Public MustInherit Class Segment
		Public MustOverride Property Content As String
	End Class

	<DebuggerDisplay("Text:{Content}")>
	Public Class StringSegment
		Inherits Segment

		Public Sub New(strString As String)
			Content = strString
		End Sub

		Public Overrides Property Content As String

	End Class

	<DebuggerDisplay("Tag:{Content}")>
	Public Class TagSegment
		Inherits Segment

		''' <summary>
		''' Name of the field accessed thru Reflection explicit in the tag.
		''' </summary>
		Public Property TagName As String
		Public Overrides Property Content As String

		Public Sub New(strTagName As String, strContent As String)
			TagName = strTagName
			Content = strContent
		End Sub
	End Class

End Class
