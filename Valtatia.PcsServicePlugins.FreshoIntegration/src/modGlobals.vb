''' <summary>
''' Provides string helpers that cut a string to a maximum length, pass Nothing through, and join
''' path parts with forward slashes.
''' </summary>
Module modGlobals



    Public Function LimitString(strValue As String, intMaxLen As Integer) As String
        If strValue Is Nothing OrElse strValue.Length < intMaxLen Then Return strValue

        Return strValue.Substring(0, intMaxLen)
    End Function

    Public Function CombinePath(ParamArray astrElements As String()) As String
        Return String.Join("/", astrElements)
    End Function


End Module
