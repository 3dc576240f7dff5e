' Stand-in for Valtatia.FormulaEval.EquationEvaluator (maker's library, not available). It evaluates
' Formula: decimal numbers, "strings" ("" for a quote), + - * /, unary minus, brackets and calls of
' the functions the caller registers in Functions, e.g. ADD_DAYS(TRUNC_DATE(NOW()), -1).
Imports System.Globalization
Imports System.Reflection

Public Class EquationEvaluator

    Public ReadOnly Property Functions As New Dictionary(Of String, [Delegate])(StringComparer.OrdinalIgnoreCase)

    Public Property Formula As String

    Private m_strText As String
    Private m_intPos As Integer

    Public Function Evaluate() As Object
        m_strText = If(Formula, String.Empty)
        m_intPos = 0
        Dim objResult = ParseSum()
        SkipSpaces()
        If m_intPos < m_strText.Length Then Throw Fail("Unexpected text")
        Return objResult
    End Function

    Private Function ParseSum() As Object
        Dim objValue = ParseProduct()
        Do
            If Accept("+"c) Then
                objValue = objValue + ParseProduct()
            ElseIf Accept("-"c) Then
                objValue = objValue - ParseProduct()
            Else
                Return objValue
            End If
        Loop
    End Function

    Private Function ParseProduct() As Object
        Dim objValue = ParseValue()
        Do
            If Accept("*"c) Then
                objValue = objValue * ParseValue()
            ElseIf Accept("/"c) Then
                objValue = objValue / ParseValue()
            Else
                Return objValue
            End If
        Loop
    End Function

    Private Function ParseValue() As Object
        If Accept("-"c) Then Return -ParseValue()
        If Accept("("c) Then
            Dim objValue = ParseSum()
            Expect(")"c)
            Return objValue
        End If
        If Accept(""""c) Then Return ParseString()

        Dim intStart = m_intPos
        While m_intPos < m_strText.Length AndAlso (Char.IsLetterOrDigit(m_strText(m_intPos)) OrElse "_.".Contains(m_strText(m_intPos)))
            m_intPos += 1
        End While
        Dim strToken = m_strText.Substring(intStart, m_intPos - intStart)
        If strToken.Length = 0 Then Throw Fail("Value expected")
        If Char.IsDigit(strToken(0)) OrElse strToken(0) = "."c Then
            Return Decimal.Parse(strToken, NumberStyles.AllowDecimalPoint, CultureInfo.InvariantCulture)
        End If
        Return CallFunction(strToken)
    End Function

    Private Function ParseString() As String
        Dim sbValue As New Text.StringBuilder
        Do
            If m_intPos >= m_strText.Length Then Throw Fail("Unterminated string")
            Dim chrNext = m_strText(m_intPos)
            m_intPos += 1
            If chrNext = """"c Then
                If m_intPos >= m_strText.Length OrElse m_strText(m_intPos) <> """"c Then Return sbValue.ToString()
                m_intPos += 1
            End If
            sbValue.Append(chrNext)
        Loop
    End Function

    ''' <summary>
    ''' Arguments are converted to the types of the registered delegate's parameters.
    ''' </summary>
    Private Function CallFunction(strName As String) As Object
        Dim delFunction As [Delegate] = Nothing
        If Not Functions.TryGetValue(strName, delFunction) Then Throw Fail($"Unknown function ""{strName}""")
        Expect("("c)
        Dim lstArgs As New List(Of Object)
        If Not Accept(")"c) Then
            Do
                lstArgs.Add(ParseSum())
            Loop While Accept(","c)
            Expect(")"c)
        End If
        Dim apiParams = delFunction.Method.GetParameters()
        If apiParams.Length <> lstArgs.Count Then Throw Fail($"{strName} takes {apiParams.Length} argument(s)")
        For intIndex = 0 To lstArgs.Count - 1
            lstArgs(intIndex) = Convert.ChangeType(lstArgs(intIndex), apiParams(intIndex).ParameterType, CultureInfo.InvariantCulture)
        Next
        Try
            Return delFunction.DynamicInvoke(lstArgs.ToArray())
        Catch ex As TargetInvocationException
            Throw ex.InnerException
        End Try
    End Function

    Private Sub SkipSpaces()
        While m_intPos < m_strText.Length AndAlso Char.IsWhiteSpace(m_strText(m_intPos))
            m_intPos += 1
        End While
    End Sub

    Private Function Accept(chrExpected As Char) As Boolean
        SkipSpaces()
        If m_intPos < m_strText.Length AndAlso m_strText(m_intPos) = chrExpected Then
            m_intPos += 1
            Return True
        End If
        Return False
    End Function

    Private Sub Expect(chrExpected As Char)
        If Not Accept(chrExpected) Then Throw Fail($"""{chrExpected}"" expected")
    End Sub

    Private Function Fail(strMessage As String) As FormatException
        Return New FormatException($"{strMessage} at position {m_intPos + 1} of formula ""{m_strText}"".")
    End Function

End Class
