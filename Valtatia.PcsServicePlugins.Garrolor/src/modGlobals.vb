''' <summary>
''' Reads typed task parameters from a string-to-string dictionary. Each GetParam type comes in two
''' overloads. The one without a default throws ApplicationException when the key is missing, and
''' the one with a default returns that default instead. In both, a key that is present but whose
''' text does not parse throws ApplicationException with an "invalid value" message, so a default
''' never covers a bad value. The Parse...NoDefault helpers never throw on bad text: they return
''' False and leave the ByRef target untouched.
''' </summary>
Module modGlobals

    Public Function GetParamString(ByVal dicParameters As Generic.Dictionary(Of String, String), ByVal strParam As String) As String
        ' Key matching follows the comparer the caller built the dictionary with, so a
        ' case-insensitive dictionary makes parameter names case-insensitive.
        If dicParameters.ContainsKey(strParam) Then
            ' The stored text is returned as is, including an empty string; only a missing key is
            ' an error.
            Return dicParameters.Item(strParam)
        Else
            Throw New ApplicationException(
                String.Format("Required task parameter ""{0}"" was not supplied.", strParam))
        End If
    End Function

    Public Function GetParamString(ByVal dicParameters As Generic.Dictionary(Of String, String),
                                   ByVal strParam As String, ByVal strDefault As String) As String
        ' A present key wins even when its value is empty, so strDefault applies only to absent
        ' keys.
        If dicParameters.ContainsKey(strParam) Then
            Return dicParameters.Item(strParam)
        Else
            Return strDefault
        End If
    End Function

    Public Function GetParamLong(ByVal dicParameters As Generic.Dictionary(Of String, String), ByVal strParam As String) As Long

        If dicParameters.ContainsKey(strParam) Then
            Dim lng As Long

            ' Long.TryParse uses the current culture with integer style, so "12", " 12 " and "-5"
            ' parse, while "12.0", "1,000" or a value beyond Long's range fails and throws.
            If Long.TryParse(dicParameters.Item(strParam), lng) Then
                Return lng
            Else
                Throw New ApplicationException(
                    String.Format("Task parameter ""{0}"" has an invalid value.", strParam))
            End If
        Else
            Throw New ApplicationException(
                String.Format("Required task parameter ""{0}"" was not supplied.", strParam))
        End If
    End Function

    Public Function GetParamLong(ByVal dicParameters As Generic.Dictionary(Of String, String),
                                       ByVal strParam As String, ByVal lngDefault As Long) As Long
        If dicParameters.ContainsKey(strParam) Then
            Dim lng As Long

            If Long.TryParse(dicParameters.Item(strParam), lng) Then
                Return lng
            Else
                ' Unlike the string overload, a present but unparsable value still throws rather
                ' than falling back to lngDefault.
                Throw New ApplicationException(
                      String.Format("Task parameter ""{0}"" has an invalid value.", strParam))
            End If
        Else
            Return lngDefault
        End If
    End Function

    Public Function GetParamInt(ByVal dicParameters As Generic.Dictionary(Of String, String), ByVal strParam As String) As Integer
        If dicParameters.ContainsKey(strParam) Then
            Dim int As Integer

            ' Integer range is narrower than Long: "2147483648" fails here and throws, though
            ' GetParamLong would accept it.
            If Integer.TryParse(dicParameters.Item(strParam), int) Then
                Return int
            Else
                Throw New ApplicationException(
                      String.Format("Task parameter ""{0}"" has an invalid value.", strParam))
            End If
        Else
            Throw New ApplicationException(
                  String.Format("Required task parameter ""{0}"" was not supplied.", strParam))
        End If
    End Function

    Public Function GetParamInt(ByVal dicParameters As Generic.Dictionary(Of String, String),
                                ByVal strParam As String, ByVal intDefault As Integer) As Integer
        If dicParameters.ContainsKey(strParam) Then
            Dim int As Integer

            If Integer.TryParse(dicParameters.Item(strParam), int) Then
                Return int
            Else
                Throw New ApplicationException(
                      String.Format("Task parameter ""{0}"" has an invalid value.", strParam))
            End If
        Else
            Return intDefault
        End If
    End Function

    Public Function GetParamShort(ByVal dicParameters As Generic.Dictionary(Of String, String), ByVal strParam As String) As Short
        If dicParameters.ContainsKey(strParam) Then
            Dim shtParam As Short

            ' Short holds only -32768 to 32767, so for example "40000" fails and throws the
            ' invalid-value error.
            If Short.TryParse(dicParameters.Item(strParam), shtParam) Then
                Return shtParam
            Else
                Throw New ApplicationException(
                      String.Format("Task parameter ""{0}"" has an invalid value.", strParam))
            End If
        Else
            Throw New ApplicationException(
                  String.Format("Required task parameter ""{0}"" was not supplied.", strParam))
        End If
    End Function

    Public Function GetParamShort(ByVal dicParameters As Generic.Dictionary(Of String, String),
                                       ByVal strParam As String, ByVal shtDefault As Short) As Short
        If dicParameters.ContainsKey(strParam) Then
            Dim shtParam As Short

            ' Int16.TryParse is the same method as Short.TryParse, so this overload accepts
            ' exactly the text the required version accepts.
            If Int16.TryParse(dicParameters.Item(strParam), shtParam) Then
                Return shtParam
            Else
                Throw New ApplicationException(
                      String.Format("Task parameter ""{0}"" has an invalid value.", strParam))
            End If
        Else
            Return shtDefault
        End If
    End Function

    Public Function GetParamDecimal(ByVal dicParameters As Generic.Dictionary(Of String, String),
                                    ByVal strParam As String) As Decimal
        If dicParameters.ContainsKey(strParam) Then
            Dim dec As Decimal

            ' Decimal.TryParse follows the current culture's separators, so under a culture with
            ' "." as the decimal mark, "1,5" reads "," as a group separator and gives 15, not 1.5.
            If Decimal.TryParse(dicParameters.Item(strParam), dec) Then
                Return dec
            Else
                Throw New ApplicationException(
                      String.Format("Task parameter ""{0}"" has an invalid value.", strParam))
            End If
        Else
            Throw New ApplicationException(
                  String.Format("Required task parameter ""{0}"" was not supplied.", strParam))
        End If
    End Function

    Public Function GetParamDecimal(ByVal dicParameters As Generic.Dictionary(Of String, String),
                                    ByVal strParam As String, ByVal decDefault As Decimal) As Decimal
        If dicParameters.ContainsKey(strParam) Then
            Dim dec As Decimal

            If Decimal.TryParse(dicParameters.Item(strParam), dec) Then
                Return dec
            Else
                Throw New ApplicationException(
                      String.Format("Task parameter ""{0}"" has an invalid value.", strParam))
            End If
        Else
            Return decDefault
        End If
    End Function

    Public Function GetParamBool(ByVal dicParameters As Generic.Dictionary(Of String, String),
                                 ByVal strParam As String) As Boolean
        If dicParameters.ContainsKey(strParam) Then
            ' ToLower makes matching case-insensitive, so "YES" and "True" both match, but
            ' surrounding spaces are not trimmed, so " yes" throws. The stored value must not be
            ' Nothing, since ToLower is called on it.
            Dim strLowerValue As String = dicParameters.Item(strParam).ToLower

            If strLowerValue = "y" OrElse
               strLowerValue = "yes" OrElse
               strLowerValue = "t" OrElse
               strLowerValue = "true" OrElse
               strLowerValue = "1" Then
                Return True
            ElseIf strLowerValue = "n" OrElse
               strLowerValue = "no" OrElse
               strLowerValue = "f" OrElse
               strLowerValue = "false" OrElse
               strLowerValue = "0" Then

                Return False
            Else
                ' Text outside both word sets, such as "2" or an empty string, is rejected rather
                ' than read as False.
                Throw New ApplicationException(
                    String.Format("Task parameter ""{0}"" has an invalid value.", strParam))
            End If
        Else
            Throw New ApplicationException(
                  String.Format("Required task parameter ""{0}"" was not supplied.", strParam))
        End If
    End Function

    Public Function GetParamBool(ByVal dicParameters As Generic.Dictionary(Of String, String),
                                 ByVal strParam As String, ByVal blnDefault As Boolean) As Boolean
        If dicParameters.ContainsKey(strParam) Then
            ' The word sets are the same as in the required overload; text outside them throws
            ' instead of yielding blnDefault.
            Dim strLowerValue As String = dicParameters.Item(strParam).ToLower

            If strLowerValue = "y" OrElse
               strLowerValue = "yes" OrElse
               strLowerValue = "t" OrElse
               strLowerValue = "true" OrElse
               strLowerValue = "1" Then
                Return True
            ElseIf strLowerValue = "n" OrElse
               strLowerValue = "no" OrElse
               strLowerValue = "f" OrElse
               strLowerValue = "false" OrElse
               strLowerValue = "0" Then

                Return False
            Else
                Throw New ApplicationException(
                    String.Format("Task parameter ""{0}"" has an invalid value.", strParam))
            End If
        Else
            Return blnDefault
        End If
    End Function

    Public Function GetParamEnum(Of T As Structure)(ByVal dicParameters As Generic.Dictionary(Of String, String), ByVal strParam As String) As T
        ' The zero value of T is only a starting value, and TryParse overwrites enumOut with the
        ' parsed member on success.
        Dim enumOut As T = Activator.CreateInstance(Of T)()

        If dicParameters.ContainsKey(strParam) Then
            ' This TryParse overload is case-sensitive, unlike ParseEnumNoDefault, so "red" does
            ' not match a member named Red. A numeric string parses even when no member has that
            ' value, so "99" yields T with value 99. T must be an enum type, or TryParse throws
            ' ArgumentException rather than the ApplicationException used here.
            If [Enum].TryParse(dicParameters.Item(strParam), enumOut) Then
                Return enumOut
            Else
                Throw New ApplicationException(
                    String.Format("Task parameter ""{0}"" has an invalid value.", strParam))
            End If
        Else
            Throw New ApplicationException(
                  String.Format("Required task parameter ""{0}"" was not supplied.", strParam))
        End If
    End Function

    Public Function GetParamEnum(Of T As Structure)(ByVal dicParameters As Generic.Dictionary(Of String, String),
                                 ByVal strParam As String, ByVal tDefault As T) As T
        Dim enumOut As T = Activator.CreateInstance(Of T)()

        If dicParameters.ContainsKey(strParam) Then
            ' Matching is case-sensitive here too, and an unknown name throws instead of returning
            ' tDefault.
            If [Enum].TryParse(dicParameters.Item(strParam), enumOut) Then
                Return enumOut
            Else
                Throw New ApplicationException(
                    String.Format("Task parameter ""{0}"" has an invalid value.", strParam))
            End If
        Else
            Return tDefault
        End If
    End Function

    Public Function GetParamListInt(ByVal dicParameters As Generic.Dictionary(Of String, String),
                                    ByVal strParam As String) As List(Of Integer)
        ' A new list is built on every call, and values keep the order and duplicates they were
        ' written with.
        Dim lstInts As New List(Of Integer)

        If dicParameters.ContainsKey(strParam) Then
            Dim i As Integer
            ' Only commas split the value, and each piece is trimmed before parsing, so "1, 2 ,3"
            ' gives 1, 2, 3. An empty value or a trailing comma produces an empty piece that fails
            ' to parse, so both "" and "1,2," throw.
            Dim strInts() As String = dicParameters.Item(strParam).Split(New Char() {","c})

            For Each strInt As String In strInts

                If Integer.TryParse(strInt.Trim(), i) Then
                    lstInts.Add(i)
                Else
                    Throw New ApplicationException(
                        String.Format("Task parameter ""{0}"" has an invalid value.", strParam))
                End If
            Next

            Return lstInts
        Else
            Throw New ApplicationException(
                String.Format("Required task parameter ""{0}"" was not supplied.", strParam))
        End If
    End Function

    Public Function GetParamListInt(ByVal dicParameters As Generic.Dictionary(Of String, String),
                                    ByVal strParam As String,
                                    ByVal lstDefault As List(Of Integer)) As List(Of Integer)
        Dim lstInts As New List(Of Integer)

        If dicParameters.ContainsKey(strParam) Then
            Dim i As Integer
            Dim strInts() As String = dicParameters.Item(strParam).Split(New Char() {","c})

            For Each strInt As String In strInts

                ' The split and trim rules are the same as in the required overload, and any bad
                ' piece throws even though a default was supplied.
                If Integer.TryParse(strInt.Trim(), i) Then
                    lstInts.Add(i)
                Else
                    Throw New ApplicationException(
                        String.Format("Task parameter ""{0}"" has an invalid value.", strParam))
                End If
            Next

            Return lstInts
        Else
            ' The caller's lstDefault object itself is returned, not a copy, so changing the
            ' returned list also changes the default list.
            Return lstDefault
        End If
    End Function

    Public Function ParseEnumNoDefault(Of T As Structure)(ByVal strValue As String, ByRef tValue As T) As Boolean
        Dim enumOut As T = Activator.CreateInstance(Of T)()

        ' Passing True makes name matching case-insensitive, so "red" matches Red. Numeric strings
        ' also parse here.
        If [Enum].TryParse(Of T)(strValue, True, enumOut) Then
            ' tValue is written only on success, so the caller's existing value survives a failed
            ' parse.
            tValue = enumOut
            Return True
        Else
            Return False
        End If
    End Function

    Public Function ParseIntegerNoDefault(ByVal strValue As String, ByRef intValue As Integer) As Boolean
        Dim i As Integer

        ' On failure intValue keeps what it held before: with intValue = 7 and "abc", the call
        ' returns False and intValue is still 7.
        If Integer.TryParse(strValue, i) Then
            intValue = i
            Return True
        Else
            Return False
        End If
    End Function

    Public Function ParseShortNoDefault(ByVal strValue As String, ByRef sntValue As Short) As Boolean
        Dim i As Short

        ' The pattern is the same for Short: "40000" is out of range, so the call returns False
        ' and leaves sntValue unchanged.
        If Short.TryParse(strValue, i) Then
            sntValue = i
            Return True
        Else
            Return False
        End If
    End Function

End Module
