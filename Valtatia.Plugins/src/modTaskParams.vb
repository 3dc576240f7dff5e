' Reads named task parameters from a string dictionary and converts them to typed values. Each
' type has two overloads. Without a default, a missing key throws ApplicationException; with a
' default, a missing key returns that default. In both overloads, a present value that cannot be
' converted throws ApplicationException naming the parameter. Key lookups use the dictionary's own
' comparer, while Option Compare Text makes this module's string equality tests ignore case.
Option Compare Text

Module modTaskParams

    ''' <summary>
    ''' The value is returned unchanged, including empty text.
    ''' </summary>
    Public Function GetParamString(dicParameters As Dictionary(Of String, String), strParam As String) As String
        If dicParameters.ContainsKey(strParam) Then
            Return dicParameters(strParam)
        Else
            Throw New ApplicationException($"Required task parameter ""{strParam}"" was not supplied.")
        End If
    End Function

    ''' <summary>
    ''' A key that is present always takes precedence over strDefault, even when its value is empty.
    ''' </summary>
    Public Function GetParamString(dicParameters As Dictionary(Of String, String), strParam As String, strDefault As String) As String
        If dicParameters.ContainsKey(strParam) Then
            Return dicParameters(strParam)
        Else
            Return strDefault
        End If
    End Function

    ''' <summary>
    ''' A missing key and a malformed value raise different messages, so the two cases can be told
    ''' apart.
    ''' </summary>
    Public Function GetParamLong(dicParameters As Dictionary(Of String, String), strParam As String) As Long
        If dicParameters.ContainsKey(strParam) Then
            Dim lngParam As Long

            ' Long.TryParse uses the current culture and allows surrounding white space and a
            ' sign, so " -42 " gives -42, while text out of range fails.
            If Long.TryParse(dicParameters(strParam), lngParam) Then
                Return lngParam
            Else
                Throw New ApplicationException($"Task parameter ""{strParam}"" has an invalid value.")
            End If
        Else
            Throw New ApplicationException($"Required task parameter ""{strParam}"" was not supplied.")
        End If
    End Function

    ''' <summary>
    ''' Only a missing key falls back to lngDefault; a present but malformed value still throws
    ''' instead of using the default.
    ''' </summary>
    Public Function GetParamLong(dicParameters As Dictionary(Of String, String), strParam As String, lngDefault As Long) As Long
        If dicParameters.ContainsKey(strParam) Then
            Dim lngParam As Long

            If Long.TryParse(dicParameters(strParam), lngParam) Then
                Return lngParam
            Else
                Throw New ApplicationException($"Task parameter ""{strParam}"" has an invalid value.")
            End If
        Else
            Return lngDefault
        End If
    End Function

    Public Function GetParamInt(dicParameters As Dictionary(Of String, String), strParam As String) As Integer
        If dicParameters.ContainsKey(strParam) Then
            Dim intParam As Integer

            ' Values beyond the Integer range, such as 3000000000, fail to parse and are reported
            ' as invalid rather than wrapping around.
            If Integer.TryParse(dicParameters(strParam), intParam) Then
                Return intParam
            Else
                Throw New ApplicationException($"Task parameter ""{strParam}"" has an invalid value.")
            End If
        Else
            Throw New ApplicationException($"Required task parameter ""{strParam}"" was not supplied.")
        End If
    End Function

    Public Function GetParamInt(dicParameters As Dictionary(Of String, String), strParam As String, intDefault As Integer) As Integer
        If dicParameters.ContainsKey(strParam) Then
            Dim intParam As Integer

            If Integer.TryParse(dicParameters(strParam), intParam) Then
                Return intParam
            Else
                Throw New ApplicationException($"Task parameter ""{strParam}"" has an invalid value.")
            End If
        Else
            Return intDefault
        End If
    End Function

    Public Function GetParamShort(dicParameters As Dictionary(Of String, String), strParam As String) As Short
        If dicParameters.ContainsKey(strParam) Then
            Dim shtParam As Short

            ' Short accepts only -32768 to 32767, so 40000 is reported as an invalid value.
            If Short.TryParse(dicParameters(strParam), shtParam) Then
                Return shtParam
            Else
                Throw New ApplicationException($"Task parameter ""{strParam}"" has an invalid value.")
            End If
        Else
            Throw New ApplicationException($"Required task parameter ""{strParam}"" was not supplied.")
        End If
    End Function

    ''' <summary>
    ''' The default applies only to a missing key; a present 70000 still throws as invalid.
    ''' </summary>
    Public Function GetParamShort(dicParameters As Dictionary(Of String, String), strParam As String, shtDefault As Short) As Short
        If dicParameters.ContainsKey(strParam) Then
            Dim shtParam As Short

            If Short.TryParse(dicParameters(strParam), shtParam) Then
                Return shtParam
            Else
                Throw New ApplicationException($"Task parameter ""{strParam}"" has an invalid value.")
            End If
        Else
            Return shtDefault
        End If
    End Function

    Public Function GetParamDecimal(dicParameters As Dictionary(Of String, String), strParam As String) As Decimal
        If dicParameters.ContainsKey(strParam) Then
            Dim decParam As Decimal

            ' Decimal.TryParse reads with the current culture's decimal and group separators, so
            ' the same text can yield different values on machines with different regional
            ' settings.
            If Decimal.TryParse(dicParameters(strParam), decParam) Then
                Return decParam
            Else
                Throw New ApplicationException($"Task parameter ""{strParam}"" has an invalid value.")
            End If
        Else
            Throw New ApplicationException($"Required task parameter ""{strParam}"" was not supplied.")
        End If
    End Function

    Public Function GetParamDecimal(dicParameters As Dictionary(Of String, String), strParam As String, decDefault As Decimal) As Decimal
        If dicParameters.ContainsKey(strParam) Then
            Dim decParam As Decimal

            If Decimal.TryParse(dicParameters(strParam), decParam) Then
                Return decParam
            Else
                Throw New ApplicationException($"Task parameter ""{strParam}"" has an invalid value.")
            End If
        Else
            Return decDefault
        End If
    End Function

    Public Function GetParamBool(dicParameters As Dictionary(Of String, String), strParam As String) As Boolean

        If dicParameters.ContainsKey(strParam) Then
            ' ToLower together with the text comparison mode makes Yes, TRUE and yes equivalent.
            ' No trimming is done, so " yes" with a leading space is invalid.
            Dim strValue As String = dicParameters(strParam).ToLower()

            ' Only these five spellings mean True and the five below mean False; any other text,
            ' including empty, throws.
            If strValue = "y" OrElse strValue = "yes" OrElse strValue = "t" OrElse strValue = "true" OrElse strValue = "1" Then
                Return True
            ElseIf strValue = "n" OrElse strValue = "no" OrElse strValue = "f" OrElse strValue = "false" OrElse strValue = "0" Then
                Return False
            Else
                Throw New ApplicationException($"Task parameter ""{strParam}"" has an invalid value.")
            End If
        Else
            Throw New ApplicationException($"Required task parameter ""{strParam}"" was not supplied.")
        End If
    End Function

    Public Function GetParamBool(dicParameters As Dictionary(Of String, String), strParam As String, blnDefault As Boolean) As Boolean

        If dicParameters.ContainsKey(strParam) Then
            Dim strValue As String = dicParameters(strParam).ToLower()

            If strValue = "y" OrElse strValue = "yes" OrElse strValue = "t" OrElse strValue = "true" OrElse strValue = "1" Then
                Return True
            ElseIf strValue = "n" OrElse strValue = "no" OrElse strValue = "f" OrElse strValue = "false" OrElse strValue = "0" Then
                Return False
            Else
                Throw New ApplicationException($"Task parameter ""{strParam}"" has an invalid value.")
            End If
        Else
            Return blnDefault
        End If
    End Function

    Public Function GetParamEnum(Of T As Structure)(dicParameters As Dictionary(Of String, String), strParam As String) As T
        ' Starts from T's default value, which is zero for an enum; it is returned only after a
        ' successful parse.
        Dim enumParam As T = Activator.CreateInstance(Of T)

        If dicParameters.ContainsKey(strParam) Then
            ' This Enum.TryParse overload matches member names case-sensitively and also accepts
            ' numeric text, including numbers with no named member. T must be an enum type, or the
            ' call throws ArgumentException.
            If [Enum].TryParse(dicParameters(strParam), enumParam) Then
                Return enumParam
            Else
                Throw New ApplicationException($"Task parameter ""{strParam}"" has an invalid value.")
            End If
        Else
            Throw New ApplicationException($"Required task parameter ""{strParam}"" was not supplied.")
        End If
    End Function

    ''' <summary>
    ''' Parses the same way as the overload above; tDefault is used only when the key is missing.
    ''' </summary>
    Public Function GetParamEnum(Of T As Structure)(dicParameters As Dictionary(Of String, String), strParam As String, tDefault As T) As T
        Dim enumParam As T = Activator.CreateInstance(Of T)

        If dicParameters.ContainsKey(strParam) Then
            If [Enum].TryParse(dicParameters(strParam), enumParam) Then
                Return enumParam
            Else
                Throw New ApplicationException($"Task parameter ""{strParam}"" has an invalid value.")
            End If
        Else
            Return tDefault
        End If
    End Function

    Public Function GetParamListInt(dicParameters As Dictionary(Of String, String), strParam As String) As List(Of Integer)
        Dim lstParam As New List(Of Integer)

        If dicParameters.ContainsKey(strParam) Then

            Dim intParam As Integer

            ' Splits on commas and trims each piece, e.g. "3, 5,7" gives 3, 5 and 7 in that order,
            ' and duplicates are kept.
            For Each strValue In dicParameters(strParam).Split(","c)
                ' An empty piece, from an empty value or a trailing comma as in "1,2,", fails to
                ' parse and makes the whole parameter invalid.
                If Integer.TryParse(strValue.Trim, intParam) Then
                    lstParam.Add(intParam)
                Else
                    Throw New ApplicationException($"Task parameter ""{strParam}"" has an invalid value.")
                End If
            Next

            Return lstParam
        Else
            Throw New ApplicationException($"Required task parameter ""{strParam}"" was not supplied.")
        End If
    End Function

    Public Function GetParamListInt(dicParameters As Dictionary(Of String, String), strParam As String, lstDefault As List(Of Integer)) As List(Of Integer)
        ' A new list is built on each call, but lstDefault is returned as the same object the
        ' caller passed in.
        Dim lstParam As New List(Of Integer)

        ' Only a missing key yields lstDefault; a present but empty value still throws.
        If dicParameters.ContainsKey(strParam) Then

            Dim intParam As Integer

            For Each strValue In dicParameters(strParam).Split(","c)
                If Integer.TryParse(strValue.Trim, intParam) Then
                    lstParam.Add(intParam)
                Else
                    Throw New ApplicationException($"Task parameter ""{strParam}"" has an invalid value.")
                End If
            Next

            Return lstParam
        Else
            Return lstDefault
        End If
    End Function

End Module
