Imports Valtatia.FormulaEval
Imports Valtatia.PcsServicePlugins.ReportScheduler

Public Class ReportParameterFormulaTests

    Private Shared Function Evaluate(strFormula As String) As Object
        Dim eeEval As New EquationEvaluator()
        ' NOW() in these formulas returns this fixed time, 06:30 on the last day of March in a
        ' leap year, so the expected values never depend on the clock.
        Dim efFunctions As New EquationFunctions(eeEval, New Date(2024, 3, 31, 6, 30, 0))
        eeEval.Formula = strFormula
        Return eeEval.Evaluate()
    End Function

    <Fact>
    Public Sub DateFunctions_AreFixedToTheTriggerTime()
        Assert.Equal(New Date(2024, 3, 30), Evaluate("ADD_DAYS(TRUNC_DATE(NOW()), -1)"))
        ' A month back from the 31st is clamped to February's 29th, and the time of day is kept.
        Assert.Equal(New Date(2024, 2, 29, 6, 30, 0), Evaluate("ADD_MONTHS(NOW(), -1)"))
        Assert.Equal(New Date(2024, 4, 1), Evaluate("MAKE_DATE(YEAR(NOW()), MONTH(NOW()) + 1, 1)"))
    End Sub

    <Fact>
    Public Sub Int_FloorsTowardNegativeInfinity()
        ' -5 / 2 is -2.5, which floors to -3, where truncation would give -2.
        Assert.Equal(-3D, Evaluate("INT(-5 / 2)"))
        Assert.Equal(2D, Evaluate("INT(2.7)"))
    End Sub

    <Fact>
    Public Sub BadFormulas_Throw()
        Assert.Throws(Of ArgumentOutOfRangeException)(Function() Evaluate("MAKE_DATE(2023, 2, 29)"))
    End Sub

End Class
