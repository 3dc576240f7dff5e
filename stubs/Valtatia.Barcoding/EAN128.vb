' Stand-in for Valtatia.Barcoding.Parsing.EAN128 of the maker's Valtatia.Barcoding library:
' splits a GS1-128 barcode into its application identifiers, written as "(01)…(21)…" or as the
' plain digits a scanner gives, with FNC1 (character 29) ending the variable-length fields.
Namespace Parsing

    ''' <summary>
    ''' Splits a GS1-128 text into a dictionary from application identifier to value, which every
    ''' property reads. A leading "(" selects bracketed parsing, where each value runs to the next
    ''' "("; otherwise AIAt takes a 2-4 digit identifier by its first two digits, and the value runs
    ''' to the length FixedLengths gives those digits, or else to the next FNC1 or the end. A
    ''' repeated identifier keeps its last value. Parse errors throw FormatException, which the
    ''' constructor swallows unless blnThrowOnError. Weights divide by ten to the identifier's
    ''' fourth digit: "3102" with "012345" gives 123.45.
    ''' </summary>
    Public Class EAN128

        ' AI prefix -> total length of AI and data when fixed, or -(AI length) when variable.
        Private Shared ReadOnly FixedLengths As New Dictionary(Of String, Integer) From {
            {"00", 20}, {"01", 16}, {"02", 16}, {"11", 8}, {"12", 8}, {"13", 8}, {"15", 8}, {"16", 8}, {"17", 8}, {"20", 4},
            {"31", 10}, {"32", 10}, {"33", 10}, {"34", 10}, {"35", 10}, {"36", 10}, {"41", 16}}

        Private ReadOnly m_dicValues As New Dictionary(Of String, String)

        ''' <param name="blnThrowOnError">When True, a barcode that can't be split throws; else the parts read so far are kept.</param>
        Public Sub New(strBarcode As String, blnThrowOnError As Boolean)
            Try
                If strBarcode.StartsWith("(") Then ParseBracketed(strBarcode) Else ParsePlain(strBarcode)
            Catch ex As Exception When Not blnThrowOnError
            End Try
        End Sub

        Private Sub ParseBracketed(strBarcode As String)
            Dim intPos As Integer = 0
            While intPos < strBarcode.Length
                If strBarcode(intPos) <> "("c Then Throw New FormatException($"Expected ""("" at position {intPos} of ""{strBarcode}"".")
                Dim intClose As Integer = strBarcode.IndexOf(")"c, intPos)
                If intClose < 0 Then Throw New FormatException($"Unclosed application identifier in ""{strBarcode}"".")
                Dim intNext As Integer = strBarcode.IndexOf("("c, intClose)
                If intNext < 0 Then intNext = strBarcode.Length
                m_dicValues(strBarcode.Substring(intPos + 1, intClose - intPos - 1)) = strBarcode.Substring(intClose + 1, intNext - intClose - 1)
                intPos = intNext
            End While
        End Sub

        Private Sub ParsePlain(strBarcode As String)
            Dim intPos As Integer = 0
            strBarcode = strBarcode.TrimStart(ChrW(29))
            While intPos < strBarcode.Length
                Dim strAI As String = AIAt(strBarcode, intPos)
                Dim intLength As Integer = 0
                Dim intStart As Integer = intPos + strAI.Length
                Dim intEnd As Integer
                If FixedLengths.TryGetValue(strBarcode.Substring(intPos, 2), intLength) Then
                    intEnd = intPos + intLength
                    If intEnd > strBarcode.Length Then Throw New FormatException($"Application identifier {strAI} in ""{strBarcode}"" is too short.")
                Else
                    intEnd = strBarcode.IndexOf(ChrW(29), intStart)
                    If intEnd < 0 Then intEnd = strBarcode.Length
                End If
                m_dicValues(strAI) = strBarcode.Substring(intStart, intEnd - intStart)
                intPos = intEnd
                If intPos < strBarcode.Length AndAlso strBarcode(intPos) = ChrW(29) Then intPos += 1
            End While
        End Sub

        ''' <summary>The application identifier at intPos: 2 digits, 3 for 240-259 and 400-427, 4 for 31xx-36xx, 70xx, 80xx.</summary>
        Private Shared Function AIAt(strBarcode As String, intPos As Integer) As String
            If intPos + 2 > strBarcode.Length OrElse Not IsNumeric(strBarcode.Substring(intPos, 2)) Then Throw New FormatException($"No application identifier at position {intPos} of ""{strBarcode}"".")
            Dim strTwo As String = strBarcode.Substring(intPos, 2)
            Dim intLength As Integer
            Select Case strTwo
                Case "23", "24", "25", "40", "41", "42" : intLength = 3
                Case "31", "32", "33", "34", "35", "36", "39", "70", "80", "81", "82" : intLength = 4
                Case Else : intLength = 2
            End Select
            If intPos + intLength > strBarcode.Length Then Throw New FormatException($"Truncated application identifier in ""{strBarcode}"".")
            Return strBarcode.Substring(intPos, intLength)
        End Function

        ''' <summary>The value of an application identifier, or Nothing.</summary>
        Public Function GetValue(strAI As String) As String
            Dim strValue As String = Nothing
            m_dicValues.TryGetValue(strAI, strValue)
            Return strValue
        End Function

        ''' <summary>A measure in AI family strPrefix (e.g. "310" net kg): the fourth AI digit places the decimal point.</summary>
        Private Function FindMeasure(strPrefix As String) As Decimal?
            For Each kv In m_dicValues
                If kv.Key.Length = 4 AndAlso kv.Key.StartsWith(strPrefix) Then
                    Return CDec(kv.Value) / CDec(10 ^ CInt(kv.Key.Substring(3, 1)))
                End If
            Next
            Return Nothing
        End Function

        Public ReadOnly Property HasGTIN As Boolean
            Get
                Return GTIN IsNot Nothing
            End Get
        End Property

        Public ReadOnly Property GTIN As String
            Get
                Return GetValue("01")
            End Get
        End Property

        Public ReadOnly Property HasSerialNo As Boolean
            Get
                Return SerialNo IsNot Nothing
            End Get
        End Property

        Public ReadOnly Property SerialNo As String
            Get
                Return GetValue("21")
            End Get
        End Property

        Public ReadOnly Property ValueSerialNo As String
            Get
                Return SerialNo
            End Get
        End Property

        ''' <summary>A count of items (AI 30) is present.</summary>
        Public ReadOnly Property HasQuantity As Boolean
            Get
                Return GetValue("30") IsNot Nothing
            End Get
        End Property

        Public ReadOnly Property ValueQuantity As Decimal
            Get
                Return CDec(GetValue("30"))
            End Get
        End Property

        Public ReadOnly Property HasNetWeight As Boolean
            Get
                Return FindMeasure("310").HasValue
            End Get
        End Property

        ''' <summary>Net weight in kilograms (AI 310n).</summary>
        Public ReadOnly Property ValueNetWeight As Decimal
            Get
                Return FindMeasure("310").GetValueOrDefault
            End Get
        End Property

    End Class

End Namespace
