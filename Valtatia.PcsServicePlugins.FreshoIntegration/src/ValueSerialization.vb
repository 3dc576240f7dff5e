' Converts values between .NET objects and their stored text, choosing the conversion from a
' target Type. ParseValue turns text into an object of that type, and SerializeValue turns an
' object back into text. Both handle enums, List(Of T), strings, numbers, Booleans, TimeSpan,
' Version, Date and Guid, plus the nullable forms, and throw for any other type. List text is
' split on commas, and each part goes back through ParseValue with the item type. TimeSpan and
' Date text is written by the private Serialize helpers in forms that the matching Parse helpers
' accept, so these values round-trip, TimeSpan only to the minute.
Imports System.Globalization

Friend Class ValueSerialization

    ''' <summary>
    ''' Returns a boxed value of tType. Nullable cases return Nothing for empty text, while the
    ''' plain numeric and Version cases let Parse throw on bad text. Numbers are parsed with the
    ''' current culture, the same culture SerializeValue uses when it calls ToString.
    ''' </summary>
    Public Shared Function ParseValue(tType As Type, strValue As String) As Object
        If tType.IsEnum Then
            ' Names match regardless of case, and Enum.Parse also accepts numeric text.
            Return [Enum].Parse(tType, strValue, True)

        ElseIf tType.IsGenericType AndAlso tType.GetGenericTypeDefinition() = GetType(List(Of )) Then
            Dim oListItemType As Type = tType.GenericTypeArguments(0)
            ' The list is built through Activator and filled through late-bound Add, so a List(Of
            ' T) works whenever T is one of the supported types.
            Dim oList As Object = Activator.CreateInstance(tType)
            ' Parts are not trimmed, so "A, B" passes " B" to the item parser; empty text gives
            ' an empty list.
            If Not String.IsNullOrEmpty(strValue) Then
                For Each oPart As String In strValue.Split(","c)
                    oList.Add(ParseValue(oListItemType, oPart))
                Next
            End If
            Return oList
        Else

            Select Case tType

                Case GetType(String)
                    Return strValue

                Case GetType(Boolean)
                    ' Any text outside the five true spellings, including "FALSE" or a typo, gives
                    ' False rather than an error.
                    Return {"TRUE", "YES", "Y", "T", "1"}.Contains(strValue.ToUpper)

                Case GetType(Boolean?)
                    If String.IsNullOrEmpty(strValue) Then Return Nothing
                    If {"TRUE", "YES", "Y", "T", "1"}.Contains(strValue.ToUpper) Then Return True
                    If {"FALSE", "NO", "N", "F", "0"}.Contains(strValue.ToUpper) Then Return False
                    ' Text in neither list, such as the "Null" that SerializeValue writes for a
                    ' missing Boolean?, gives Nothing.
                    Return Nothing

                Case GetType(Short)
                    Return Short.Parse(strValue)

                Case GetType(Short?)
                    If Not String.IsNullOrEmpty(strValue) Then
                        Return Short.Parse(strValue)
                    Else
                        Return Nothing
                    End If

                Case GetType(Integer)
                    Return Integer.Parse(strValue)

                Case GetType(Integer?)
                    If Not String.IsNullOrEmpty(strValue) Then
                        Return Integer.Parse(strValue)
                    Else
                        Return Nothing
                    End If

                Case GetType(Long)
                    Return Long.Parse(strValue)

                Case GetType(Long?)
                    If Not String.IsNullOrEmpty(strValue) Then
                        Return Long.Parse(strValue)
                    Else
                        Return Nothing
                    End If

                Case GetType(Decimal)
                    Return Decimal.Parse(strValue)

                Case GetType(Decimal?)
                    If Not String.IsNullOrEmpty(strValue) Then
                        Return Decimal.Parse(strValue)
                    Else
                        Return Nothing
                    End If

                Case GetType(Single)
                    Return Single.Parse(strValue)

                Case GetType(Single?)
                    If Not String.IsNullOrEmpty(strValue) Then
                        Return Single.Parse(strValue)
                    Else
                        Return Nothing
                    End If

                Case GetType(Double)
                    Return Double.Parse(strValue)

                Case GetType(Double?)
                    If Not String.IsNullOrEmpty(strValue) Then
                        Return Double.Parse(strValue)
                    Else
                        Return Nothing
                    End If

                Case GetType(TimeSpan)
                    ' Empty or unreadable text gives TimeSpan.Zero, because ParseTimeSpan's
                    ' Nothing becomes the default TimeSpan.
                    Return ParseTimeSpan(strValue)

                Case GetType(TimeSpan?)
                    Return ParseTimeSpanNullable(strValue)

                Case GetType(Version)
                    ' Version.Parse throws on empty or malformed text.
                    Return Version.Parse(strValue)

                Case GetType(Date)
                    ' Unreadable text becomes Date.MinValue rather than raising an error.
                    Return ParseDate(strValue)

                Case GetType(Date?)
                    Return ParseDateNullable(strValue)

                Case GetType(Guid)
                    Dim gValue As Guid
                    If Not String.IsNullOrEmpty(strValue) AndAlso Guid.TryParse(strValue, gValue) Then
                        Return gValue
                    Else
                        ' Returns a null Object here, not a boxed Guid.Empty.
                        Return Nothing
                    End If

                Case GetType(Guid?)
                    Dim gValue As Guid
                    If Not String.IsNullOrEmpty(strValue) AndAlso Guid.TryParse(strValue, gValue) Then
                        Return gValue
                    Else
                        Return Nothing
                    End If

                Case Else
                    ' Reached for any type not matched above, for example Byte or an array.
                    Throw New Exception("Tried to deserialize an unsupported configuration type.")
            End Select
        End If
    End Function

    ''' <summary>
    ''' Works like ParseTimeSpan, except that "0" and empty or unreadable text give Nothing instead
    ''' of zero.
    ''' </summary>
    Private Shared Function ParseTimeSpanNullable(strValue As String) As TimeSpan?
        Dim tsValue As TimeSpan
        ' TryParseExact is tried first for clock forms whose hours are 0 to 23. Text it rejects,
        ' such as "25:00" or "-01:30", falls through to TryParseTotalHours.
        If Not String.IsNullOrEmpty(strValue) AndAlso strValue <> "0" AndAlso (TimeSpan.TryParseExact(strValue, {"h\:mm", "hh\:mm", "hh\:mm\:ss"}, CultureInfo.InvariantCulture, tsValue) OrElse TryParseTotalHours(strValue, tsValue)) Then
            Return tsValue
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Empty or unreadable text returns Nothing, which becomes TimeSpan.Zero for this return type.
    ''' </summary>
    Private Shared Function ParseTimeSpan(strValue As String) As TimeSpan
        Dim tsValue As TimeSpan
        If Not String.IsNullOrEmpty(strValue) AndAlso (TimeSpan.TryParseExact(strValue, {"h\:mm", "hh\:mm", "hh\:mm\:ss"}, CultureInfo.InvariantCulture, tsValue) OrElse TryParseTotalHours(strValue, tsValue)) Then
            Return tsValue
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Needs exactly one colon, an optionally signed whole number of hours, and digits-only minutes
    ''' from 0 to 59. For "-1:30", lHours is -1 and iMinutes is 30, so FromMinutes(1*60+30) gives 90
    ''' minutes, which is then negated.
    ''' </summary>
    Private Shared Function TryParseTotalHours(strValue As String, ByRef tsValue As TimeSpan) As Boolean
        ' Reads the "[-]H:mm" form SerializeTimeSpan writes, where hours may exceed 23.
        Dim astrParts As String() = strValue.Split(":"c)
        Dim lHours As Long, iMinutes As Integer
        ' Hours are kept strictly inside the whole hours of TimeSpan.MaxValue, so that hours times
        ' 60 plus the minutes cannot leave the TimeSpan range.
        If astrParts.Length <> 2 OrElse Not Long.TryParse(astrParts(0), NumberStyles.AllowLeadingSign, CultureInfo.InvariantCulture, lHours) OrElse Not Integer.TryParse(astrParts(1), NumberStyles.None, CultureInfo.InvariantCulture, iMinutes) OrElse iMinutes > 59 OrElse lHours >= Int(TimeSpan.MaxValue.TotalHours) OrElse lHours <= -Int(TimeSpan.MaxValue.TotalHours) Then Return False
        tsValue = TimeSpan.FromMinutes(Math.Abs(lHours) * 60 + iMinutes)
        ' The sign is read from the text rather than from lHours, so "-0:45" still becomes minus
        ' 45 minutes.
        If astrParts(0).StartsWith("-") Then tsValue = tsValue.Negate()
        Return True
    End Function

    Private Shared Function ParseDate(strValue As String) As DateTime
        Dim dValue As Date
        ' A Nothing provider means the current culture, so "/" and ":" in these formats stand for
        ' its date and time separators, the same ones SerializeDate writes. AssumeLocal marks the
        ' result as local time, and a failed parse yields Date.MinValue.
        If Not String.IsNullOrEmpty(strValue) AndAlso Date.TryParseExact(strValue, {"yyyy/MM/dd HH:mm:ss", "yyyy/MM/dd", "yyyy/MM/dd HH:mm"}, Nothing, DateTimeStyles.AssumeLocal, dValue) Then
            Return dValue
        Else
            Return Nothing
        End If
    End Function

    Private Shared Function ParseDateNullable(strValue As String) As DateTime?
        Dim dValue As Date
        ' Uses the same formats as ParseDate, but empty or unreadable text gives Nothing.
        If Not String.IsNullOrEmpty(strValue) AndAlso Date.TryParseExact(strValue, {"yyyy/MM/dd HH:mm:ss", "yyyy/MM/dd", "yyyy/MM/dd HH:mm"}, Nothing, DateTimeStyles.AssumeLocal, dValue) Then
            Return dValue
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Acts as the inverse of ParseValue for each supported type. Plain values use ToString with
    ''' the current culture. Nullable types without a value write an empty string, which ParseValue
    ''' reads back as Nothing.
    ''' </summary>
    Public Shared Function SerializeValue(tType As Type, objValue As Object) As String
        If tType.IsEnum Then
            ' GetName writes the declared name, which ParseValue's case-insensitive Enum.Parse
            ' reads back.
            Return [Enum].GetName(tType, objValue)

        ElseIf tType.IsGenericType AndAlso tType.GetGenericTypeDefinition() = GetType(List(Of )) Then
            Dim lstParts As New List(Of String)
            ' Items are written with ToString and joined with commas, with no escaping. An item
            ' whose text contains a comma therefore reads back as several items.
            For Each objItem In objValue
                lstParts.Add(objItem.ToString)
            Next
            Return String.Join(",", lstParts)

        Else

            Select Case tType

                Case GetType(String)
                    Return CStr(objValue)

                Case GetType(Boolean)
                    Return objValue.ToString

                Case GetType(Boolean?)
                    ' A missing value is written as "Null", and ParseValue maps that back to
                    ' Nothing because it is in neither spelling list.
                    Return If(objValue?.ToString, "Null")

                Case GetType(Short)
                    Return objValue.ToString

                Case GetType(Short?)
                    If CType(objValue, Short?).HasValue Then
                        Return CType(objValue, Short?).Value.ToString
                    Else
                        Return String.Empty
                    End If

                Case GetType(Integer)
                    Return objValue.ToString

                Case GetType(Integer?)
                    If CType(objValue, Integer?).HasValue Then
                        Return CType(objValue, Integer?).Value.ToString
                    Else
                        Return String.Empty
                    End If

                Case GetType(Long)
                    Return objValue.ToString

                Case GetType(Long?)
                    If CType(objValue, Long?).HasValue Then
                        Return CType(objValue, Long?).Value.ToString
                    Else
                        Return String.Empty
                    End If

                Case GetType(Decimal)
                    Return objValue.ToString

                Case GetType(Decimal?)
                    If CType(objValue, Decimal?).HasValue Then
                        Return CType(objValue, Decimal?).Value.ToString
                    Else
                        Return String.Empty
                    End If

                Case GetType(Single)
                    Return objValue.ToString

                Case GetType(Single?)
                    If CType(objValue, Single?).HasValue Then
                        Return CType(objValue, Single?).Value.ToString
                    Else
                        Return String.Empty
                    End If

                Case GetType(Double)
                    Return objValue.ToString

                Case GetType(Double?)
                    If CType(objValue, Double?).HasValue Then
                        Return CType(objValue, Double?).Value.ToString
                    Else
                        Return String.Empty
                    End If

                Case GetType(List(Of String))
                    Return String.Join(",", CType(objValue, List(Of String)))

                Case GetType(TimeSpan)
                    ' SerializeTimeSpan drops the seconds, so 1:30:45 is stored as "01:30".
                    Return SerializeTimeSpan(objValue)

                Case GetType(TimeSpan?)
                    If CType(objValue, TimeSpan?).HasValue Then
                        Return SerializeTimeSpan(CType(objValue, TimeSpan?).Value)
                    Else
                        Return String.Empty
                    End If

                Case GetType(Version)
                    Return CType(objValue, Version).ToString

                Case GetType(Date)
                    Return SerializeDate(CDate(objValue))

                Case GetType(Date?)
                    If CType(objValue, Date?).HasValue Then
                        Return SerializeDate(CType(objValue, Date?).Value)
                    Else
                        Return String.Empty
                    End If

                Case GetType(Guid)
                    Return DirectCast(objValue, Guid).ToString

                Case GetType(Guid?)
                    If CType(objValue, Guid?).HasValue Then
                        ' A nullable Guid that has a value boxes as its underlying Guid, which is
                        ' why the direct cast to Guid works.
                        Return DirectCast(objValue, Guid).ToString
                    Else
                        Return String.Empty
                    End If

                Case Else
                    Throw New Exception("Tried to serialize an unsupported configuration type.")
            End Select
        End If
    End Function

    Private Shared Function SerializeTimeSpan(tsTime As TimeSpan) As String
        ' Hours are the whole total hours, not the 0 to 23 component, so 26 h 5 min gives "26:05".
        ' The sign is written separately from the Duration, so minus 90 minutes gives "-01:30".
        Return If(tsTime < TimeSpan.Zero, "-", "") & Int(tsTime.Duration().TotalHours).ToString("#00") & ":" & tsTime.Duration().Minutes.ToString("00")
    End Function

    Private Shared Function SerializeDate(dDate As Date) As String
        ' Always writes seconds, matching ParseDate's first format, and uses the same
        ' current-culture separators that ParseDate expects.
        Return dDate.ToString("yyyy/MM/dd HH:mm:ss")
    End Function

End Class
