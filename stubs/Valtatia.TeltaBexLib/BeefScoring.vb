' Part of the stand-in for the maker's Valtatia.TeltaBexLib: the carcase fat measures the kill import derives
' from TeltaBex's body data.
Public Class BeefScoring

    ''' <summary>
    ''' The P8 fat depth (mm) of the carcase: the two sides' depths averaged by side weight, or plainly when a
    ''' weight is missing; one side alone when the other has no depth; Nothing when neither has one.
    ''' </summary>
    Public Shared Function CalculateCombinedFatDepthFromSides(decLeftP8Fat As Decimal?, decLeftWeight As Decimal?, decRightP8Fat As Decimal?, decRightWeight As Decimal?) As Decimal?
        If decLeftP8Fat Is Nothing Then Return decRightP8Fat
        If decRightP8Fat Is Nothing Then Return decLeftP8Fat
        If decLeftWeight.GetValueOrDefault > 0 AndAlso decRightWeight.GetValueOrDefault > 0 Then
            Return (decLeftP8Fat.Value * decLeftWeight.Value + decRightP8Fat.Value * decRightWeight.Value) / (decLeftWeight.Value + decRightWeight.Value)
        End If
        Return (decLeftP8Fat.Value + decRightP8Fat.Value) / 2
    End Function

    ''' <summary>The fat score 1 to 6 of a P8 fat depth in mm: up to 2, 5, 12, 22 and 32 mm, then above.</summary>
    Public Shared Function GetFatScoreFromFatDepth(decFatDepth As Decimal?) As Decimal?
        If decFatDepth Is Nothing Then Return Nothing
        Dim adecUpperLimits As Decimal() = {2, 5, 12, 22, 32}
        For n As Integer = 0 To adecUpperLimits.Length - 1
            If decFatDepth.Value <= adecUpperLimits(n) Then Return n + 1
        Next
        Return 6
    End Function

End Class
