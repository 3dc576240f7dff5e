' Reads and converts task parameters from the string dictionary the scheduler passes in, and adds
' a few small parsing and string helpers. Each GetParam function comes in two overloads. One is
' for required parameters and throws ApplicationException with a not-supplied message when the key
' is absent. The other returns the given default instead. In both, a value that is present but
' cannot be converted throws ApplicationException with an invalid-value message, so a default
' never hides a bad value. Being a module, its members are called unqualified, as TaskData does.
Imports System.Collections.Generic

Module modGlobals
#Region " Public Statements "

    ' Section: Methods

    Public Function GetParamString(ByVal dicParameters As Dictionary(Of String, String), ByVal strParam As String) As String
        ' Key lookup follows the dictionary's own comparer, so the caller's dictionary decides
        ' whether Category and category match; the value comes back exactly as stored.
        If dicParameters.ContainsKey(strParam) Then
            Return dicParameters(strParam)
        Else
            Throw New ApplicationException(String.Format("Required task parameter ""{0}"" was not supplied.", strParam))
        End If
    End Function
    Public Function GetParamString(ByVal dicParameters As Dictionary(Of String, String), ByVal strParam As String, ByVal strDefault As String) As String
        If dicParameters.ContainsKey(strParam) Then
            Return dicParameters(strParam)
        Else
            Return strDefault
        End If
    End Function
    ''' <summary>
    ''' Long.TryParse uses the current culture with integer style: surrounding spaces and a leading
    ''' sign are accepted, but a decimal point or a value beyond the Long range fails, so 12.0
    ''' throws invalid-value.
    ''' </summary>
    Public Function GetParamLong(ByVal dicParameters As Dictionary(Of String, String), ByVal strParam As String) As Long
        If dicParameters.ContainsKey(strParam) Then
            Dim lngValue As Long
            If Long.TryParse(dicParameters(strParam), lngValue) Then
                Return lngValue
            Else
                Throw New ApplicationException(String.Format("Task parameter ""{0}"" has an invalid value.", strParam))
            End If
        Else
            Throw New ApplicationException(String.Format("Required task parameter ""{0}"" was not supplied.", strParam))
        End If
    End Function
    Public Function GetParamLong(ByVal dicParameters As Dictionary(Of String, String), ByVal strParam As String, ByVal lngDefault As Long) As Long
        If dicParameters.ContainsKey(strParam) Then
            Dim lngValue As Long
            If Long.TryParse(dicParameters(strParam), lngValue) Then
                Return lngValue
            Else
                Throw New ApplicationException(String.Format("Task parameter ""{0}"" has an invalid value.", strParam))
            End If
        Else
            Return lngDefault
        End If
    End Function
    ''' <summary>
    ''' Same rules as GetParamLong, but with the Integer range, so 3000000000 parses as a Long yet
    ''' throws here.
    ''' </summary>
    Public Function GetParamInt(ByVal dicParameters As Dictionary(Of String, String), ByVal strParam As String) As Integer
        If dicParameters.ContainsKey(strParam) Then
            Dim intValue As Integer
            If Integer.TryParse(dicParameters(strParam), intValue) Then
                Return intValue
            Else
                Throw New ApplicationException(String.Format("Task parameter ""{0}"" has an invalid value.", strParam))
            End If
        Else
            Throw New ApplicationException(String.Format("Required task parameter ""{0}"" was not supplied.", strParam))
        End If
    End Function
    Public Function GetParamInt(ByVal dicParameters As Dictionary(Of String, String), ByVal strParam As String, ByVal intDefault As Integer) As Integer
        If dicParameters.ContainsKey(strParam) Then
            Dim intValue As Integer
            If Integer.TryParse(dicParameters(strParam), intValue) Then
                Return intValue
            Else
                Throw New ApplicationException(String.Format("Task parameter ""{0}"" has an invalid value.", strParam))
            End If
        Else
            Return intDefault
        End If
    End Function
    ''' <summary>
    ''' The Short range is -32768 to 32767, so 40000 throws invalid-value.
    ''' </summary>
    Public Function GetParamShort(ByVal dicParameters As Dictionary(Of String, String), ByVal strParam As String) As Short
        If dicParameters.ContainsKey(strParam) Then
            Dim shtValue As Short
            If Short.TryParse(dicParameters(strParam), shtValue) Then
                Return shtValue
            Else
                Throw New ApplicationException(String.Format("Task parameter ""{0}"" has an invalid value.", strParam))
            End If
        Else
            Throw New ApplicationException(String.Format("Required task parameter ""{0}"" was not supplied.", strParam))
        End If
    End Function
    Public Function GetParamShort(ByVal dicParameters As Dictionary(Of String, String), ByVal strParam As String, ByVal shtDefault As Short) As Short
        If dicParameters.ContainsKey(strParam) Then
            Dim shtValue As Short
            If Short.TryParse(dicParameters(strParam), shtValue) Then
                Return shtValue
            Else
                Throw New ApplicationException(String.Format("Task parameter ""{0}"" has an invalid value.", strParam))
            End If
        Else
            Return shtDefault
        End If
    End Function
    ''' <summary>
    ''' Decimal.TryParse uses the current culture's separators, so whether 1,5 or 1.5 is accepted
    ''' depends on the machine's culture; thousands separators and surrounding spaces are allowed.
    ''' </summary>
    Public Function GetParamDecimal(ByVal dicParameters As Dictionary(Of String, String), ByVal strParam As String) As Decimal
        If dicParameters.ContainsKey(strParam) Then
            Dim decValue As Decimal
            If Decimal.TryParse(dicParameters(strParam), decValue) Then
                Return decValue
            Else
                Throw New ApplicationException(String.Format("Task parameter ""{0}"" has an invalid value.", strParam))
            End If
        Else
            Throw New ApplicationException(String.Format("Required task parameter ""{0}"" was not supplied.", strParam))
        End If
    End Function
    Public Function GetParamDecimal(ByVal dicParameters As Dictionary(Of String, String), ByVal strParam As String, ByVal decDefault As Decimal) As Decimal
        If dicParameters.ContainsKey(strParam) Then
            Dim decValue As Decimal
            If Decimal.TryParse(dicParameters(strParam), decValue) Then
                Return decValue
            Else
                Throw New ApplicationException(String.Format("Task parameter ""{0}"" has an invalid value.", strParam))
            End If
        Else
            Return decDefault
        End If
    End Function
    ''' <summary>
    ''' Case is folded with ToLower before matching, so Yes, TRUE and t are accepted. Tokens must
    ''' match whole, so a value with surrounding spaces, or one such as 2, throws invalid-value.
    ''' </summary>
    Public Function GetParamBool(ByVal dicParameters As Dictionary(Of String, String), ByVal strParam As String) As Boolean
        If dicParameters.ContainsKey(strParam) Then
            Select Case dicParameters(strParam).ToLower()
                Case "y", "yes", "t", "true", "1"
                    Return True
                Case "n", "no", "f", "false", "0"
                    Return False
                Case Else
                    Throw New ApplicationException(String.Format("Task parameter ""{0}"" has an invalid value.", strParam))
            End Select
        Else
            Throw New ApplicationException(String.Format("Required task parameter ""{0}"" was not supplied.", strParam))
        End If
    End Function
    ''' <summary>
    ''' The default applies only when the key is missing; a present but unrecognised value still
    ''' throws, which is how SkipEmptyReport behaves.
    ''' </summary>
    Public Function GetParamBool(ByVal dicParameters As Dictionary(Of String, String), ByVal strParam As String, ByVal blnDefault As Boolean) As Boolean
        If dicParameters.ContainsKey(strParam) Then
            Select Case dicParameters(strParam).ToLower()
                Case "y", "yes", "t", "true", "1"
                    Return True
                Case "n", "no", "f", "false", "0"
                    Return False
                Case Else
                    Throw New ApplicationException(String.Format("Task parameter ""{0}"" has an invalid value.", strParam))
            End Select
        Else
            Return blnDefault
        End If
    End Function
    ''' <summary>
    ''' The zero-valued instance from Activator only serves as the out target for Enum.TryParse.
    ''' This overload is case-sensitive, unlike ParseEnumNoDefault, and it also accepts numeric
    ''' strings, even ones matching no named member. If T is a structure but not an enum, TryParse
    ''' throws ArgumentException.
    ''' </summary>
    Public Function GetParamEnum(Of T As Structure)(ByVal dicParameters As Dictionary(Of String, String), ByVal strParam As String) As T
        Dim tValue As T = Activator.CreateInstance(Of T)()
        If dicParameters.ContainsKey(strParam) Then
            If [Enum].TryParse(dicParameters(strParam), tValue) Then
                Return tValue
            Else
                Throw New ApplicationException(String.Format("Task parameter ""{0}"" has an invalid value.", strParam))
            End If
        Else
            Throw New ApplicationException(String.Format("Required task parameter ""{0}"" was not supplied.", strParam))
        End If
    End Function
    Public Function GetParamEnum(Of T As Structure)(ByVal dicParameters As Dictionary(Of String, String), ByVal strParam As String, ByVal tDefault As T) As T
        Dim tValue As T = Activator.CreateInstance(Of T)()
        If dicParameters.ContainsKey(strParam) Then
            If [Enum].TryParse(dicParameters(strParam), tValue) Then
                Return tValue
            Else
                Throw New ApplicationException(String.Format("Task parameter ""{0}"" has an invalid value.", strParam))
            End If
        Else
            Return tDefault
        End If
    End Function
    ''' <summary>
    ''' Splits on commas without trimming or dropping empty items, so a,,b gives three items with an
    ''' empty middle one, and a, b keeps the leading space on b.
    ''' </summary>
    Public Function GetParamListString(ByVal dicParameters As Dictionary(Of String, String), ByVal strParam As String) As List(Of String)
        If dicParameters.ContainsKey(strParam) Then
            Return dicParameters(strParam).Split(","c).ToList()
        Else
            Throw New ApplicationException(String.Format("Required task parameter ""{0}"" was not supplied.", strParam))
        End If
    End Function
    Public Function GetParamListString(ByVal dicParameters As Dictionary(Of String, String), ByVal strParam As String, ByVal lstDefault As List(Of String)) As List(Of String)
        If dicParameters.ContainsKey(strParam) Then
            Return dicParameters(strParam).Split(","c).ToList()
        Else
            Return lstDefault
        End If
    End Function
    ''' <summary>
    ''' Each comma-separated piece is trimmed before parsing, so 1, 2,3 gives 1, 2 and 3; a single
    ''' bad piece throws for the whole parameter, and no partial list is returned.
    ''' </summary>
    Public Function GetParamListInt(ByVal dicParameters As Dictionary(Of String, String), ByVal strParam As String) As List(Of Integer)
        Dim lstResult As New List(Of Integer)()
        If dicParameters.ContainsKey(strParam) Then
            Dim intTemp As Integer
            For Each strTemp As String In dicParameters(strParam).Split(","c)
                If Integer.TryParse(strTemp.Trim(), intTemp) Then
                    lstResult.Add(intTemp)
                Else
                    Throw New ApplicationException(String.Format("Task parameter ""{0}"" has an invalid value.", strParam))
                End If
            Next strTemp
            Return lstResult
        Else
            Throw New ApplicationException(String.Format("Required task parameter ""{0}"" was not supplied.", strParam))
        End If
    End Function
    ''' <summary>
    ''' The default is returned only when the key is missing; otherwise a new list is built with the
    ''' same trimming and parsing rules.
    ''' </summary>
    Public Function GetParamListInt(ByVal dicParameters As Dictionary(Of String, String), ByVal strParam As String, ByVal lstDefault As List(Of Integer)) As List(Of Integer)
        Dim lstResult As New List(Of Integer)()
        If dicParameters.ContainsKey(strParam) Then
            Dim intTemp As Integer
            For Each strTemp As String In dicParameters(strParam).Split(","c)
                If Integer.TryParse(strTemp.Trim(), intTemp) Then
                    lstResult.Add(intTemp)
                Else
                    Throw New ApplicationException(String.Format("Task parameter ""{0}"" has an invalid value.", strParam))
                End If
            Next strTemp
            Return lstResult
        Else
            Return lstDefault
        End If
    End Function
    ''' <summary>
    ''' Parses case-insensitively into a temporary, so tValue keeps its earlier value on failure;
    ''' passing tValue straight to TryParse would overwrite it with zero.
    ''' </summary>
    Public Function ParseEnumNoDefault(Of T As Structure)(ByVal strValue As String, ByRef tValue As T) As Boolean
        Dim tTest As T = Activator.CreateInstance(Of T)()
        If [Enum].TryParse(strValue, True, tTest) Then
            tValue = tTest
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Same pattern for Integer: if the caller's variable held 5 and the text is abc, it still
    ''' holds 5 afterwards and False is returned.
    ''' </summary>
    Public Function ParseIntegerNoDefault(ByVal strValue As String, ByRef intValue As Integer) As Boolean
        Dim intTest As Integer
        If Integer.TryParse(strValue, intTest) Then
            intValue = intTest
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Same pattern for Short; text outside the Short range also returns False and leaves sntValue
    ''' unchanged.
    ''' </summary>
    Public Function ParseShortNoDefault(ByVal strValue As String, ByRef sntValue As Short) As Boolean
        Dim sntTest As Short
        If Short.TryParse(strValue, sntTest) Then
            sntValue = sntTest
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Nothing, and strings shorter than intMaxLen, come back as given; otherwise the first
    ''' intMaxLen characters are kept, so hello with 3 gives hel. intMaxLen must not be negative,
    ''' because Substring throws ArgumentOutOfRangeException then.
    ''' </summary>
    Public Function LimitString(ByVal strValue As String, ByVal intMaxLen As Integer) As String
        If strValue Is Nothing OrElse strValue.Length < intMaxLen Then
            Return strValue
        Else
            Return strValue.Substring(0, intMaxLen)
        End If
    End Function
    ''' <summary>
    ''' Joins the elements with a forward slash without removing existing separators, so a/ and b
    ''' give a//b; Nothing elements become empty segments.
    ''' </summary>
    Public Function CombinePath(ParamArray astrElements As String()) As String
        Return String.Join("/", astrElements)
    End Function

#End Region

End Module
