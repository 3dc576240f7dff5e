Imports Valtatia.Plugins

''' <summary>The shared rules that the EDI B2B and standing order tasks rest on.</summary>
Public Class GeneralMethodsTests

    <Fact>
    Public Sub CheckDigitCalculation_GivesTheGs1CheckDigitOfSsccAndGtin14()
        ' GS1 weights alternate 3 and 1 starting from the rightmost digit. For 1931234500001 the
        ' weighted sum is 51, and adding 9 brings it to 60, a multiple of ten.
        Assert.Equal(9, clsGeneralMethods.CheckDigitCalculation("37610425002123456"))
        Assert.Equal(9, clsGeneralMethods.CheckDigitCalculation("1931234500001"))
    End Sub

    <Fact>
    Public Sub GetDateOfNextWeek_IsAlwaysInTheComingWeekNeverToday()
        Dim dtWednesday As New Date(2026, 12, 16, 8, 30, 0)
        ' The coming week runs from Monday to Sunday. From a Wednesday, Monday is 5 days on and
        ' Wednesday is 7. Sunday is 11 days on rather than the nearest Sunday 4 days away. The
        ' time of day is kept in each case.
        Assert.Equal(New Date(2026, 12, 21, 8, 30, 0), clsGeneralMethods.GetDateOfNextWeek(dtWednesday, DayOfWeek.Monday))
        Assert.Equal(New Date(2026, 12, 23, 8, 30, 0), clsGeneralMethods.GetDateOfNextWeek(dtWednesday, DayOfWeek.Wednesday))
        Assert.Equal(New Date(2026, 12, 27, 8, 30, 0), clsGeneralMethods.GetDateOfNextWeek(dtWednesday, DayOfWeek.Sunday))
    End Sub

    <Fact>
    Public Sub GetParamInt_TakesTheDefaultWhenAbsentAndRefusesAnInvalidValue()
        Dim dicParameters As New Dictionary(Of String, String) From {{"MaxBatchSize", "abc"}}
        Assert.Equal(1000, modTaskParams.GetParamInt(New Dictionary(Of String, String), "MaxBatchSize", 1000))
        ' A key that is present but not numeric throws, while a missing key gives the default of
        ' 1000.
        Assert.Throws(Of ApplicationException)(Function() modTaskParams.GetParamInt(dicParameters, "MaxBatchSize", 1000))
    End Sub

End Class
