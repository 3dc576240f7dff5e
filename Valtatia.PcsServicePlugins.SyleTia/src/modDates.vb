''' <summary>
''' Moves a date forward or backward by a count of allowed weekdays, where the allowed days are set
''' as DayFlags bits. MoveDate first steps from the start date to the nearest allowed day in the
''' direction of travel. It then takes one allowed day per unit of the count, testing each day with
''' IsDayFlagged.
''' </summary>
Module modDates

    Function MoveDate(dStartDate As Date, intDaysToMove As Integer, dfValidDays As DayFlags) As Date

        Dim intDirection As Integer = Math.Sign(intDaysToMove)
        Dim dDate As Date = dStartDate

        ' With no flags set, no day would ever match and the loops below would never end; a zero
        ' count returns the start date even when that day is not allowed.
        If dfValidDays = 0 OrElse intDaysToMove = 0 Then Return dStartDate

        ' For example, with Monday to Friday flagged, a Saturday start and a count of 1, this loop
        ' reaches Monday and the For step then gives Tuesday.
        Do Until IsDayFlagged(dDate, dfValidDays)
            dDate = dDate.AddDays(intDirection)
        Loop

        For n As Integer = 0 To Math.Abs(intDaysToMove) - 1
            dDate = dDate.AddDays(intDirection)
            Do Until IsDayFlagged(dDate, dfValidDays)
                dDate = dDate.AddDays(intDirection)
            Loop
        Next

        Return dDate

    End Function

    Private Function IsDayFlagged(dDate As Date, dfDayFlags As DayFlags) As Boolean

        Dim blnValid As Boolean = True

        If (dDate.DayOfWeek = DayOfWeek.Sunday AndAlso dfDayFlags.HasFlag(DayFlags.Sunday)) _
            OrElse (dDate.DayOfWeek = DayOfWeek.Monday AndAlso dfDayFlags.HasFlag(DayFlags.Monday)) _
            OrElse (dDate.DayOfWeek = DayOfWeek.Tuesday AndAlso dfDayFlags.HasFlag(DayFlags.Tuesday)) _
            OrElse (dDate.DayOfWeek = DayOfWeek.Wednesday AndAlso dfDayFlags.HasFlag(DayFlags.Wednesday)) _
            OrElse (dDate.DayOfWeek = DayOfWeek.Thursday AndAlso dfDayFlags.HasFlag(DayFlags.Thursday)) _
            OrElse (dDate.DayOfWeek = DayOfWeek.Friday AndAlso dfDayFlags.HasFlag(DayFlags.Friday)) _
            OrElse (dDate.DayOfWeek = DayOfWeek.Saturday AndAlso dfDayFlags.HasFlag(DayFlags.Saturday)) Then
            blnValid = True
        Else
            blnValid = False
        End If

        Return blnValid

    End Function

    ''' <summary>
    ''' Each weekday has its own bit so days combine with Or, e.g. Monday through Friday gives 62.
    ''' </summary>
    <Flags()>
    Public Enum DayFlags

        Sunday = 1
        Monday = 2
        Tuesday = 4
        Wednesday = 8
        Thursday = 16
        Friday = 32
        Saturday = 64

    End Enum

End Module
