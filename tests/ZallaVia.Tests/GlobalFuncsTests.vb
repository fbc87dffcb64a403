Imports System.Globalization
Imports Xunit

Public Class GlobalFuncsTests
    ''' <summary>
    ''' Expected strings use "." as the decimal point, and every "." is swapped for the regional
    ''' separator, so "1.5 h" is compared as "1,5 h" where the separator is a comma; no expected
    ''' string may use "." for anything else.
    ''' </summary>
    Private Shared Function Sep(s As String) As String
        Return s.Replace(".", RegionalSettings.g_decimalSeparator)
    End Function

    ' With 480 minutes a day and 2400 a week: weeks before days before hours, whole or half units only.
    <Theory>
    <InlineData(1, False, "1 m")>
    <InlineData(45, False, "45 m")>
    <InlineData(60, False, "1 h")>
    <InlineData(90, False, "1.5 h")>
    <InlineData(80, False, "1.33 h")>
    <InlineData(100, False, "1.67 h")>
    <InlineData(600, False, "10 h")>
    <InlineData(480, False, "1 d")>
    <InlineData(720, False, "1.5 d")>
    <InlineData(1200, False, "2.5 d")>
    <InlineData(2400, False, "1 w")>
    <InlineData(3600, False, "1.5 w")>
    <InlineData(4800, False, "2 w")>
    <InlineData(150, True, "3 h")>
    <InlineData(450, True, "1 d")>
    Public Sub DurationAsWorkingStringUsesWholeOrHalfUnits(minutes As Integer, roundHours As Boolean, expected As String)
        ' Day and week lengths are passed in. 600 minutes is 1.25 days, not a whole or half day,
        ' so it stays "10 h". With roundHours, 450 minutes (7.5 h) rounds to 480, which is shown
        ' as "1 d".
        Xunit.Assert.Equal(Sep(expected), GlobalFuncs.DurationAsWorkingString(minutes, roundHours, 480, 2400))
    End Sub

    <Theory>
    <InlineData(120, False, False, "2 h")>
    <InlineData(45, False, False, "45 m")>
    <InlineData(96, False, False, "1.6 h")>
    <InlineData(105, False, False, "1.75 h")>
    <InlineData(75, False, False, "1.25 h")>
    <InlineData(80, False, True, "80 m")>
    <InlineData(80, False, False, "1h 20m")>
    <InlineData(150, True, False, "3 h")>
    <InlineData(89, True, False, "1 h")>
    Public Sub StrHoursAndMinsShowsFractionsOrMinutes(minutes As Integer, roundHours As Boolean, allMinutes As Boolean, expected As String)
        ' 96 is exactly 1.6 h and 105 is 1.75 h, but 80 is 1.333 h, so it is shown as "1h 20m", or
        ' as "80 m" with allMinutes. With roundHours, 89 (1.48 h) gives 1 h and 150 (2.5 h) gives
        ' 3 h.
        Xunit.Assert.Equal(Sep(expected), GlobalFuncs.StrHoursAndMins(minutes, roundHours, allMinutes))
    End Sub

    <Fact>
    Public Sub StrHoursAndMinsRoundsTimeSpanHalvesToEven()
        ' 96.5 minutes become 96 (1h36), not 97 (1h37).
        Xunit.Assert.Equal(Sep("1.6 h"), GlobalFuncs.StrHoursAndMins(TimeSpan.FromMinutes(96.5), False, False))
    End Sub

    ' Minutes round half up to the step; seconds are kept; the hour and day may roll over.
    <Theory>
    <InlineData("2024-03-04T10:37:45", 15, "2024-03-04T10:30:45")>
    <InlineData("2024-03-04T10:53:00", 15, "2024-03-04T11:00:00")>
    <InlineData("2024-03-04T10:07:30", 15, "2024-03-04T10:00:30")>
    <InlineData("2024-03-04T10:45:00", 30, "2024-03-04T11:00:00")>
    <InlineData("2024-03-04T10:44:00", 30, "2024-03-04T10:30:00")>
    <InlineData("2024-03-04T23:50:00", 30, "2024-03-05T00:00:00")>
    <InlineData("2024-03-04T10:29:00", 60, "2024-03-04T10:00:00")>
    Public Sub RoundToNearestRoundsMinutes(given As String, minutes As Integer, expected As String)
        ' Invariant parsing reads the ISO strings the same way in any culture. For 10:37:45 on a
        ' 15-minute step, 37 is 7 from 30 and 8 from 45, so the result is 10:30:45.
        Dim d = Date.Parse(given, CultureInfo.InvariantCulture)
        Xunit.Assert.Equal(Date.Parse(expected, CultureInfo.InvariantCulture), GlobalFuncs.RoundToNearest(d, minutes))
    End Sub
End Class
