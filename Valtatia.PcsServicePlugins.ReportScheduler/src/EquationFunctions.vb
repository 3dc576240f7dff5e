' Supplies the functions that report-parameter formulas can call, by binding private methods to
' names in an EquationEvaluator's Functions collection. Each method has a matching private
' delegate type that fixes its argument and return types. The current time is fixed at
' construction, so NOW and UTCNOW give the same value for every formula evaluated with this
' evaluator. The remaining functions are thin wrappers over Int and Date members.
Imports PlantControlSystem.Service.DataContracts

Public Class EquationFunctions

#Region " Private Statements "

    ''' <summary>
    ''' Each delegate type mirrors the signature of one Func_ method below, and an instance of it is
    ''' what gets stored under the function's name.
    ''' </summary>
    Private Delegate Function DelFunc_Int(ByVal decValue As Decimal) As Decimal

    Private Delegate Function DelFunc_Now() As Date
    Private Delegate Function DelFunc_UtcNow() As Date
    Private Delegate Function DelFunc_MakeDate(ByVal intYear As Integer, ByVal intMonth As Integer, ByVal intDay As Integer) As Date
    Private Delegate Function DelFunc_TruncDate(ByVal dDate As Date) As Date
    Private Delegate Function DelFunc_AddSeconds(ByVal dDate As Date, ByVal decSeconds As Decimal) As Date
    Private Delegate Function DelFunc_AddMinutes(ByVal dDate As Date, ByVal decMinutes As Decimal) As Date
    Private Delegate Function DelFunc_AddHours(ByVal dDate As Date, ByVal decHours As Decimal) As Date
    Private Delegate Function DelFunc_AddDays(ByVal dDate As Date, ByVal decDays As Decimal) As Date
    Private Delegate Function DelFunc_AddMonths(ByVal dDate As Date, ByVal decMonths As Decimal) As Date
    Private Delegate Function DelFunc_AddYears(ByVal dDate As Date, ByVal decYears As Decimal) As Date
    Private Delegate Function DelFunc_Second(ByVal dDate As Date) As Integer
    Private Delegate Function DelFunc_Minute(ByVal dDate As Date) As Integer
    Private Delegate Function DelFunc_Hour(ByVal dDate As Date) As Integer
    Private Delegate Function DelFunc_Day(ByVal dDate As Date) As Integer
    Private Delegate Function DelFunc_Month(ByVal dDate As Date) As Integer
    Private Delegate Function DelFunc_Year(ByVal dDate As Date) As Integer

#End Region

#Region " Constructors "

    ''' <summary>
    ''' Registers each function under an upper-case name and records dNow. The delegates are bound
    ''' to this instance, so m_dNow, assigned after the Add calls, is already set by the time any
    ''' formula runs.
    ''' </summary>
    Public Sub New(ByVal eeEvaluator As Valtatia.FormulaEval.EquationEvaluator, ByVal dNow As Date)
        eeEvaluator.Functions.Add("INT", New DelFunc_Int(AddressOf Func_Int))

        eeEvaluator.Functions.Add("NOW", New DelFunc_Now(AddressOf Func_Now))
        eeEvaluator.Functions.Add("UTCNOW", New DelFunc_UtcNow(AddressOf Func_UtcNow))
        eeEvaluator.Functions.Add("MAKE_DATE", New DelFunc_MakeDate(AddressOf Func_MakeDate))
        eeEvaluator.Functions.Add("TRUNC_DATE", New DelFunc_TruncDate(AddressOf Func_TruncDate))
        eeEvaluator.Functions.Add("ADD_SECONDS", New DelFunc_AddSeconds(AddressOf Func_AddSeconds))
        eeEvaluator.Functions.Add("ADD_MINUTES", New DelFunc_AddMinutes(AddressOf Func_AddMinutes))
        eeEvaluator.Functions.Add("ADD_HOURS", New DelFunc_AddHours(AddressOf Func_AddHours))
        eeEvaluator.Functions.Add("ADD_DAYS", New DelFunc_AddDays(AddressOf Func_AddDays))
        eeEvaluator.Functions.Add("ADD_MONTHS", New DelFunc_AddMonths(AddressOf Func_AddMonths))
        eeEvaluator.Functions.Add("ADD_YEARS", New DelFunc_AddYears(AddressOf Func_AddYears))
        eeEvaluator.Functions.Add("SECOND", New DelFunc_Second(AddressOf Func_Second))
        eeEvaluator.Functions.Add("MINUTE", New DelFunc_Minute(AddressOf Func_Minute))
        eeEvaluator.Functions.Add("HOUR", New DelFunc_Hour(AddressOf Func_Hour))
        eeEvaluator.Functions.Add("DAY", New DelFunc_Day(AddressOf Func_Day))
        eeEvaluator.Functions.Add("MONTH", New DelFunc_Month(AddressOf Func_Month))
        eeEvaluator.Functions.Add("YEAR", New DelFunc_Year(AddressOf Func_Year))

        m_dNow = dNow
    End Sub

#End Region

#Region " Basic Maths Functions "

    ''' <summary>
    ''' VB Int rounds toward negative infinity, not toward zero: 2.7 gives 2 and -2.5 gives -3.
    ''' </summary>
    Private Function Func_Int(ByVal decValue As Decimal) As Decimal
        Return Int(decValue)
    End Function

#End Region

#Region " Date and Time Functions "

    ''' <summary>
    ''' Taken from the constructor argument so that every NOW in every formula agrees.
    ''' </summary>
    Private ReadOnly m_dNow As Date
    Private Function Func_Now() As Date
        Return m_dNow
    End Function
    ''' <summary>
    ''' ToUniversalTime leaves a Utc-kind value unchanged and treats a Local or Unspecified value as
    ''' local time, converting it by the machine's time-zone offset.
    ''' </summary>
    Private Function Func_UtcNow() As Date
        Return m_dNow.ToUniversalTime()
    End Function
    ''' <summary>
    ''' The Date constructor throws ArgumentOutOfRangeException for an impossible date, such as
    ''' month 13 or 30 February.
    ''' </summary>
    Private Function Func_MakeDate(ByVal intYear As Integer, ByVal intMonth As Integer, ByVal intDay As Integer) As Date
        Return New Date(intYear, intMonth, intDay)
    End Function
    ''' <summary>
    ''' Keeps the day and sets the time to midnight, so 14:35 becomes 00:00 on the same day.
    ''' </summary>
    Private Function Func_TruncDate(ByVal dDate As Date) As Date
        Return dDate.Date
    End Function
    ''' <summary>
    ''' AddSeconds, AddMinutes, AddHours and AddDays take Double, so the Decimal amount keeps its
    ''' fraction; a negative amount moves the date backwards.
    ''' </summary>
    Private Function Func_AddSeconds(ByVal dDate As Date, _
                                   ByVal decSeconds As Decimal) As Date
        Return dDate.AddSeconds(decSeconds)
    End Function
    Private Function Func_AddMinutes(ByVal dDate As Date, _
                                   ByVal decMinutes As Decimal) As Date
        Return dDate.AddMinutes(decMinutes)
    End Function
    Private Function Func_AddHours(ByVal dDate As Date, _
                                   ByVal decHours As Decimal) As Date
        Return dDate.AddHours(decHours)
    End Function
    ''' <summary>
    ''' A fractional day is kept, so 0.5 adds 12 hours.
    ''' </summary>
    Private Function Func_AddDays(ByVal dDate As Date, _
                               ByVal decDays As Decimal) As Date
        Return dDate.AddDays(decDays)
    End Function
    ''' <summary>
    ''' AddMonths takes an Integer, so the Decimal is rounded to the nearest integer with halves
    ''' going to even: 1.5 adds 2 months, and 2.5 also adds 2. A day past the end of the target
    ''' month is clamped, so 31 January plus 1 month gives the last day of February.
    ''' </summary>
    Private Function Func_AddMonths(ByVal dDate As Date, _
                                    ByVal decMonths As Decimal) As Date
        Return dDate.AddMonths(decMonths)
    End Function
    ''' <summary>
    ''' The same Integer rounding applies here; 29 February plus 1 year gives 28 February.
    ''' </summary>
    Private Function Func_AddYears(ByVal dDate As Date, _
                                   ByVal decYears As Decimal) As Date
        Return dDate.AddYears(decYears)
    End Function
    ''' <summary>
    ''' The component readers return Integer parts of the Date: SECOND and MINUTE are 0-59, HOUR is
    ''' 0-23, DAY is 1-31 and MONTH is 1-12.
    ''' </summary>
    Private Function Func_Second(ByVal dDate As Date) As Integer
        Return dDate.Second
    End Function
    Private Function Func_Minute(ByVal dDate As Date) As Integer
        Return dDate.Minute
    End Function
    Private Function Func_Hour(ByVal dDate As Date) As Integer
        Return dDate.Hour
    End Function
    Private Function Func_Day(ByVal dDate As Date) As Integer
        Return dDate.Day
    End Function
    Private Function Func_Month(ByVal dDate As Date) As Integer
        Return dDate.Month
    End Function
    Private Function Func_Year(ByVal dDate As Date) As Integer
        Return dDate.Year
    End Function

#End Region

End Class
