' Reads typed task parameters out of a string dictionary, and also holds small helpers for
' collections, coalescing, embedded resources and barcodes. Each parameter type has up to three
' forms: a required form that throws ApplicationException when the key is absent, a default form
' that returns the supplied default, and a Null form that returns Nothing. In every form, a value
' that is present but fails to parse throws ApplicationException, except in GetParamBoolNull,
' which returns Nothing. TryParse is called without a format provider, so numbers are read using
' the current culture.
Option Strict On
Option Explicit On
Option Infer On

Imports System.IO
Imports System.Reflection

Module modGlobals

#Region "Task Parameter Conversions"

    ''' <summary>
    ''' Returns the stored text unchanged, including an empty string. Throws ApplicationException
    ''' naming the parameter when the key is absent.
    ''' </summary>
    Public Function GetParamString(ByVal dicParameters As Dictionary(Of String, String), _
                                   ByVal strParam As String) As String

        If dicParameters.ContainsKey(strParam) Then
            Return dicParameters(strParam)
        Else
            Throw New ApplicationException(String.Format( _
                                             "Required task parameter ""{0}"" was not supplied.", _
                                             strParam))
        End If

    End Function

    ''' <summary>
    ''' The default is used only when the key is absent. A key that is present with an empty value
    ''' returns the empty string.
    ''' </summary>
    Public Function GetParamString(ByVal dicParameters As Dictionary(Of String, String), _
                                   ByVal strParam As String, _
                                   ByVal strDefault As String) As String

        If dicParameters.ContainsKey(strParam) Then
            Return dicParameters(strParam)
        Else
            Return strDefault
        End If

    End Function

    Public Function GetParamLong(ByVal dicParameters As Dictionary(Of String, String), _
                                 ByVal strParam As String) As Long

        If dicParameters.ContainsKey(strParam) Then
            Dim lngTmp As Long
            ' Long.TryParse allows surrounding whitespace and a leading sign but no thousands
            ' separators or decimals, so "1,000" and "2.5" both throw. Values outside the Int64
            ' range also fail.
            If Long.TryParse(dicParameters(strParam), lngTmp) Then
                Return lngTmp
            Else
                Throw New ApplicationException(String.Format( _
                                                "Task parameter ""{0}"" has an invalid value.", _
                                                strParam))
            End If
        Else
            Throw New ApplicationException(String.Format( _
                                            "Required task parameter ""{0}"" was not supplied.", _
                                            strParam))
        End If

    End Function

    Public Function GetParamLong(ByVal dicParameters As Dictionary(Of String, String), _
                                 ByVal strParam As String, _
                                 ByVal lngDefault As Long) As Long

        ' The default covers only a missing key. A present value that cannot be parsed still
        ' throws rather than falling back to the default.
        If dicParameters.ContainsKey(strParam) Then
            Dim lngTmp As Long
            If Long.TryParse(dicParameters(strParam), lngTmp) Then
                Return lngTmp
            Else
                Throw New ApplicationException(String.Format( _
                                                "Task parameter ""{0}"" has an invalid value.", _
                                                strParam))
            End If
        Else
            Return lngDefault
        End If

    End Function

    Public Function GetParamLongNull(ByVal dicParameters As Dictionary(Of String, String), _
                                     ByVal strParam As String) As Long?

        ' An empty value counts as absent here, so "" gives Nothing while "abc" throws.
        If dicParameters.ContainsKey(strParam) AndAlso (Not String.IsNullOrEmpty(dicParameters(strParam))) Then
            Dim lngTmp As Long
            If Long.TryParse(dicParameters(strParam), lngTmp) Then
                Return lngTmp
            Else
                Throw New ApplicationException(String.Format( _
                                                "Task parameter ""{0}"" has an invalid value.", _
                                                strParam))
            End If
        Else
            Return Nothing
        End If

    End Function

    Public Function GetParamInt(ByVal dicParameters As Dictionary(Of String, String), _
                                ByVal strParam As String) As Integer

        If dicParameters.ContainsKey(strParam) Then
            Dim intTmp As Integer
            ' Integer.TryParse fails beyond the Int32 range, so "3000000000" throws here even
            ' though GetParamLong would accept it.
            If Integer.TryParse(dicParameters(strParam), intTmp) Then
                Return intTmp
            Else
                Throw New ApplicationException(String.Format( _
                                                "Task parameter ""{0}"" has an invalid value.", _
                                                strParam))
            End If
        Else
            Throw New ApplicationException(String.Format( _
                                            "Required task parameter ""{0}"" was not supplied.", _
                                            strParam))
        End If

    End Function

    Public Function GetParamInt(ByVal dicParameters As Dictionary(Of String, String), _
                                ByVal strParam As String, _
                                ByVal intDefault As Integer) As Integer

        If dicParameters.ContainsKey(strParam) Then
            Dim intTmp As Integer
            If Integer.TryParse(dicParameters(strParam), intTmp) Then
                Return intTmp
            Else
                Throw New ApplicationException(String.Format( _
                                                "Task parameter ""{0}"" has an invalid value.", _
                                                strParam))
            End If
        Else
            Return intDefault
        End If

    End Function

    Public Function GetParamIntNull(ByVal dicParameters As Dictionary(Of String, String), _
                                    ByVal strParam As String) As Integer?

        ' As with GetParamLongNull, an empty value returns Nothing, and only non-empty text that
        ' fails to parse throws.
        If dicParameters.ContainsKey(strParam) AndAlso (Not String.IsNullOrEmpty(dicParameters(strParam))) Then
            Dim intTmp As Integer
            If Integer.TryParse(dicParameters(strParam), intTmp) Then
                Return intTmp
            Else
                Throw New ApplicationException(String.Format( _
                                                "Task parameter ""{0}"" has an invalid value.", _
                                                strParam))
            End If
        Else
            Return Nothing
        End If

    End Function

    Public Function GetParamShort(ByVal dicParameters As Dictionary(Of String, String), _
                                  ByVal strParam As String) As Short

        If dicParameters.ContainsKey(strParam) Then
            Dim shtTmp As Short
            ' Short covers -32768 to 32767, so "40000" throws.
            If Short.TryParse(dicParameters(strParam), shtTmp) Then
                Return shtTmp
            Else
                Throw New ApplicationException(String.Format( _
                                                "Task parameter ""{0}"" has an invalid value.", _
                                                strParam))
            End If
        Else
            Throw New ApplicationException(String.Format( _
                                            "Required task parameter ""{0}"" was not supplied.", _
                                            strParam))
        End If

    End Function

    Public Function GetParamShort(ByVal dicParameters As Dictionary(Of String, String), _
                                  ByVal strParam As String, _
                                  ByVal shtDefault As Short) As Short

        If dicParameters.ContainsKey(strParam) Then
            Dim shtTmp As Short
            If Short.TryParse(dicParameters(strParam), shtTmp) Then
                Return shtTmp
            Else
                Throw New ApplicationException(String.Format( _
                                                "Task parameter ""{0}"" has an invalid value.", _
                                                strParam))
            End If
        Else
            Return shtDefault
        End If

    End Function

    Public Function GetParamShortNull(ByVal dicParameters As Dictionary(Of String, String), _
                                      ByVal strParam As String) As Short?

        If dicParameters.ContainsKey(strParam) AndAlso (Not String.IsNullOrEmpty(dicParameters(strParam))) Then
            Dim shtTmp As Short
            If Short.TryParse(dicParameters(strParam), shtTmp) Then
                Return shtTmp
            Else
                Throw New ApplicationException(String.Format( _
                                                "Task parameter ""{0}"" has an invalid value.", _
                                                strParam))
            End If
        Else
            Return Nothing
        End If

    End Function

    Public Function GetParamBool(ByVal dicParameters As Dictionary(Of String, String), _
                                 ByVal strParam As String) As Boolean

        If dicParameters.ContainsKey(strParam) Then
            ' Matching ignores case because of ToLower. The true tokens are y, yes, t, true and 1;
            ' the false tokens are n, no, f, false and 0 (CStr(0) gives "0"). Anything else,
            ' including an empty string, throws.
            Select Case dicParameters(strParam).ToLower
                Case "y", "yes", "t", "true", "1"
                    Return True
                Case "n", "no", "f", "false", CStr(0)
                    Return False
                Case Else
                    Throw New ApplicationException(String.Format( _
                                                    "Task parameter ""{0}"" has an invalid value.", _
                                                    strParam))
            End Select
        Else
            Throw New ApplicationException(String.Format( _
                                            "Required task parameter ""{0}"" was not supplied.", _
                                            strParam))
        End If

    End Function

    Public Function GetParamBool(ByVal dicParameters As Dictionary(Of String, String), _
                                 ByVal strParam As String, _
                                 ByVal blnDefault As Boolean) As Boolean

        If dicParameters.ContainsKey(strParam) Then
            Select Case dicParameters(strParam).ToLower
                Case "y", "yes", "t", "true", "1"
                    Return True
                Case "n", "no", "f", "false", CStr(0)
                    Return False
                Case Else
                    Throw New ApplicationException(String.Format( _
                                                    "Task parameter ""{0}"" has an invalid value.", _
                                                    strParam))
            End Select
        Else
            Return blnDefault
        End If

    End Function

    ''' <summary>
    ''' A missing key returns Nothing, the same as in the other Null helpers.
    ''' </summary>
    Public Function GetParamBoolNull(ByVal dicParameters As Dictionary(Of String, String), _
                                     ByVal strParam As String) As Boolean?

        If dicParameters.ContainsKey(strParam) Then
            ' Unlike the other Null helpers, a present but unrecognised value such as "maybe" or
            ' "" returns Nothing instead of throwing.
            Select Case dicParameters(strParam).ToLower
                Case "y", "yes", "t", "true", "1"
                    Return True
                Case "n", "no", "f", "false", CStr(0)
                    Return False
                Case Else
                    Return Nothing
            End Select
        Else
            Return Nothing
        End If

    End Function

    Public Function GetParamEnum(Of T As {Structure})(ByVal dicParameters As Dictionary(Of String, String), _
                                                       ByVal strParam As String) As T

        ' tTmp starts at the default value of T and is overwritten only when Enum.TryParse
        ' succeeds. Enum.TryParse is case-sensitive, accepts numeric text even for values with no
        ' defined member, and throws ArgumentException if T is not an enum type.
        Dim tTmp As New T()
        If dicParameters.ContainsKey(strParam) Then
            If [Enum].TryParse(dicParameters(strParam), tTmp) Then
                Return tTmp
            Else
                Throw New ApplicationException(String.Format( _
                                                "Task parameter ""{0}"" has an invalid value.", _
                                                strParam))
            End If
        Else
            Throw New ApplicationException(String.Format( _
                                            "Required task parameter ""{0}"" was not supplied.", _
                                            strParam))
        End If

    End Function

    Public Function GetParamEnum(Of T As {Structure})(ByVal dicParameters As Dictionary(Of String, String), _
                                                       ByVal strParam As String, _
                                                       ByVal tDefault As T) As T

        ' The default is returned only for a missing key. A present name that does not match a
        ' member throws.
        Dim tTmp As New T()
        If dicParameters.ContainsKey(strParam) Then
            If [Enum].TryParse(dicParameters(strParam), tTmp) Then
                Return tTmp
            Else
                Throw New ApplicationException(String.Format( _
                                                "Task parameter ""{0}"" has an invalid value.", _
                                                strParam))
            End If
        Else
            Return tDefault
        End If

    End Function

    Public Function GetParamEnumNull(Of T As {Structure})(ByVal dicParameters As Dictionary(Of String, String), _
                                                           ByVal strParam As String) As T?

        Dim tTmp As New T()
        ' There is no empty-string check here, so a present but empty value fails Enum.TryParse
        ' and throws instead of returning Nothing.
        If dicParameters.ContainsKey(strParam) Then
            If [Enum].TryParse(dicParameters(strParam), tTmp) Then
                Return tTmp
            Else
                Throw New ApplicationException(String.Format( _
                                                "Task parameter ""{0}"" has an invalid value.", _
                                                strParam))
            End If
        Else
            Return Nothing
        End If

    End Function

    Public Function GetParamDecimal(ByVal dicParameters As Dictionary(Of String, String), _
                                    ByVal strParam As String) As Decimal

        If dicParameters.ContainsKey(strParam) Then
            Dim decTmp As Decimal
            ' Decimal.TryParse uses NumberStyles.Number with the current culture, so group and
            ' decimal separators follow that culture. For example, "1,234.50" parses to 1234.5
            ' under a culture that groups with commas and uses a dot for decimals.
            If Decimal.TryParse(dicParameters(strParam), decTmp) Then
                Return decTmp
            Else
                Throw New ApplicationException(String.Format( _
                                                "Task parameter ""{0}"" has an invalid value.", _
                                                strParam))
            End If
        Else
            Throw New ApplicationException(String.Format( _
                                            "Required task parameter ""{0}"" was not supplied.", _
                                            strParam))
        End If

    End Function

    Public Function GetParamDecimal(ByVal dicParameters As Dictionary(Of String, String), _
                                    ByVal strParam As String, _
                                    ByVal decDefault As Decimal) As Decimal

        If dicParameters.ContainsKey(strParam) Then
            Dim decTmp As Decimal
            If Decimal.TryParse(dicParameters(strParam), decTmp) Then
                Return decTmp
            Else
                Throw New ApplicationException(String.Format( _
                                                "Task parameter ""{0}"" has an invalid value.", _
                                                strParam))
            End If
        Else
            Return decDefault
        End If

    End Function

    Public Function GetParamDecimalNull(ByVal dicParameters As Dictionary(Of String, String), _
                                        ByVal strParam As String) As Decimal?

        ' An empty value counts as absent and gives Nothing, matching the other numeric Null
        ' helpers.
        If dicParameters.ContainsKey(strParam) AndAlso (Not String.IsNullOrEmpty(dicParameters(strParam))) Then
            Dim decTmp As Decimal
            If Decimal.TryParse(dicParameters(strParam), decTmp) Then
                Return decTmp
            Else
                Throw New ApplicationException(String.Format( _
                                                "Task parameter ""{0}"" has an invalid value.", _
                                                strParam))
            End If
        Else
            Return Nothing
        End If

    End Function

#End Region

#Region "Struct Collection Helpers"

    ''' <summary>
    ''' Any is checked first because Min on an empty sequence of a non-nullable type throws
    ''' InvalidOperationException. The sequence is enumerated twice, once for each call.
    ''' </summary>
    Public Function MinOrNull(Of T As {Structure})(ByVal sequence As IEnumerable(Of T)) As T?
        If sequence.Any Then
            Return sequence.Min
        Else
            Return Nothing
        End If
    End Function

    Public Sub Remove(Of T)(ByVal list As List(Of T), _
                                   ByVal predicate As Predicate(Of T))
        ' The index advances only when nothing was removed, because RemoveAt shifts later items
        ' down by one. Example: [1,2,2,3] with an even-number predicate removes at index 1 twice,
        ' leaving [1,3].
        Dim intIndex As System.Int32 = 0
        While intIndex < list.Count
            If predicate(list(intIndex)) Then
                list.RemoveAt(intIndex)
            Else
                intIndex += 1
            End If
        End While
    End Sub

    ''' <summary>
    ''' List.Remove deletes only the first equal item, so each entry in items removes at most one
    ''' element. The result counts the removals that actually happened; for example, removing
    ''' [2,2,5] from [1,2,2] returns 2.
    ''' </summary>
    Public Function RemoveItems(Of T)(ByVal list As List(Of T), _
                                      ByVal items As IEnumerable(Of T)) As Integer
        Dim intRem As System.Int32 = 0
        For Each item As T In items
            If list.Remove(item) Then intRem += 1
        Next
        Return intRem
    End Function


#End Region

    ''' <summary>
    ''' Returns the first argument that has a value, or Nothing when every argument is Nothing or no
    ''' arguments are given.
    ''' </summary>
    Public Function Coalesce(ByVal ParamArray adecValues() As Decimal?) As Decimal?

        For Each decVal In adecValues
            If decVal.HasValue Then Return decVal
        Next
        Return Nothing

    End Function

    ''' <summary>
    ''' Skips both empty and Nothing strings. When nothing qualifies the result is String.Empty, so
    ''' this overload never returns Nothing.
    ''' </summary>
    Public Function Coalesce(ByVal ParamArray astrValues() As String) As String

        For Each strVal In astrValues
            If (Not String.IsNullOrEmpty(strVal)) Then Return strVal
        Next
        Return String.Empty

    End Function

    Public Function GetAssemblyResourceAsString( _
            ByVal resourceName As String) As String

        ' The resource name is prefixed with the namespace of modGlobals, so "Query.sql" under
        ' namespace N is looked up as "N.Query.sql". Manifest resource names are case-sensitive,
        ' and a missing resource returns Nothing.
        Dim asm As Assembly = GetType(modGlobals).Assembly
        Dim resTitle As String = String.Format("{0}.{1}", _
                                    GetType(modGlobals).Namespace, _
                                    resourceName)
        Using s As Stream = asm.GetManifestResourceStream(resTitle)
            If s IsNot Nothing Then
                Using sr As New StreamReader(s)
                    Return sr.ReadToEnd
                End Using
            Else
                Return Nothing
            End If
        End Using

    End Function

    ''' <summary>
    ''' The length check runs on the Long's decimal text, so leading zeros are already lost and a
    ''' negative value counts its minus sign. Example: 12345678901 (11 digits) becomes
    ''' "012345678901" and 1234567890128 (13 digits) becomes "123456789012". Other lengths, such as
    ''' 12, pass through unchanged.
    ''' </summary>
    Public Function ProcessBarcodeToString(ByVal lngBarcode As Long) As String

        'Convert the barcode to a string.
        Dim strBarcode As String = lngBarcode.ToString

        'Take specific actions with a barcode if it is a known length.
        Select Case strBarcode.Length
            Case 6, 11 'Pad the barcode with a leading zero to make it EAN-13/UPC-A.
                strBarcode = "0" & strBarcode
            Case 8, 13 'Strip the last character off of the barcode for EAN-8/13 check-digit.
                strBarcode = strBarcode.Substring(0, strBarcode.Length - 1)
        End Select


        Return strBarcode

    End Function

    ''' <summary>
    ''' Only ASCII 0 to 9 count, so other Unicode digits return False. An empty string returns True
    ''' because the loop never runs.
    ''' </summary>
    Public Function AreAllCharsDigits(ByVal value As String) As Boolean
        For Each c As Char In value
            If c < "0"c OrElse c > "9"c Then Return False
        Next
        Return True
    End Function

End Module
