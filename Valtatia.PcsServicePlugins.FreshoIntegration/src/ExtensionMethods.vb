''' <summary>
''' String helpers for case-insensitive comparison, ASCII-folded comparison and length truncation;
''' the ASCII comparisons fold both sides through ToAscii first.
''' </summary>
Module ExtensionMethods
    Public Function ToAscii(str As String) As String
        ' Encoding.ASCII replaces each non-ASCII character with "?", so "é" becomes "?".
        Return System.Text.Encoding.ASCII.GetString(System.Text.Encoding.ASCII.GetBytes(str))
    End Function

    Public Function CIEquals(str1 As String, str2 As String) As Boolean
        Return String.Equals(str1, str2, StringComparison.InvariantCultureIgnoreCase)
    End Function

    Public Function AsciiEquals(str1 As String, str2 As String) As Boolean
        ' Because of that folding, "café" and "cafè" compare equal here.
        Return String.Equals(ToAscii(str1), ToAscii(str2))
    End Function

    Public Function CIAsciiEquals(str1 As String, str2 As String) As Boolean
        Return String.Equals(ToAscii(str1), ToAscii(str2), StringComparison.InvariantCultureIgnoreCase)
    End Function

    Public Function Limit(str As String, maxLength As Integer) As String
        ' A shorter string comes back whole; "abcdef" with maxLength 3 gives "abc".
        Return str.Substring(0, Math.Min(str.Length, maxLength))
    End Function
End Module
