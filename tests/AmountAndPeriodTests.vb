''' <summary>
''' Checks amounts written out in Bulgarian words and dates turned into two-digit year-month
''' periods, both plain and with the shifted year. Also covers spans of years, months and days,
''' counted by calendar or in 30-day months, and differences between times of day.
''' </summary>
Public Class AmountAndPeriodTests
    <Fact>
    Public Sub AmountInBulgarianWords()
        Assert.Equal("нула лева и една стотинка", CommonRes.ConvertCurrencyToBulgarian(0.01))
        Assert.Equal("един лев и нула стотинки", CommonRes.ConvertCurrencyToBulgarian(1))
        Assert.Equal("сто и петнадесет лева и двадесет и две стотинки", CommonRes.ConvertCurrencyToBulgarian(115.22))
        ' Two is два before лева but две before стотинки and хиляди, so the word for the number
        ' follows the gender of its noun.
        Assert.Equal("две хиляди и два лева и две стотинки", CommonRes.ConvertCurrencyToBulgarian(2002.02))
        ' The amount 13.567 is rounded to 57 стотинки, not cut to 56.
        Assert.Equal("тринадесет лева и петдесет и седем стотинки", CommonRes.ConvertCurrencyToBulgarian(13.567))
        Assert.Equal("един милион двеста тридесет и четири хиляди петстотин шестдесет и седем лева и осемдесет и девет стотинки",
                     CommonRes.ConvertCurrencyToBulgarian(1234567.89))
    End Sub

    <Fact>
    Public Sub YearPeriodsForEveryMonth()
        For m = 1 To 12
            Dim yp = "24-" & m.ToString("00")
            Dim monthEnd = New Date(2024, m, Date.DaysInMonth(2024, m))
            Assert.Equal(yp, CommonRes.DateToYP2(monthEnd))
            Assert.Equal(monthEnd, CommonRes.YPToDate2(yp))
            ' The shifted year: period 24-01 is September 2023.
            Assert.Equal(yp, CommonRes.DateToYP(CommonRes.YPToDate(yp)))
            ' Going through the first of the next month keeps a month end. For example, 2/29/2024
            ' becomes 3/1, then 11/1/2023, then 10/31/2023, where AddMonths(-4) alone would give
            ' 10/29.
            Assert.Equal(monthEnd.AddDays(1).AddMonths(-4).AddDays(-1), CommonRes.YPToDate(yp))
            Assert.Equal(yp, CommonRes.PrevYP(CommonRes.NextYP(yp)))
        Next
        Assert.Equal("99-12", CommonRes.PrevYP("00-01"))
        Assert.Equal("00-01", CommonRes.NextYP("99-12"))
        Assert.Equal(Nothing, CommonRes.YPToDate2(""))
    End Sub

    <Fact>
    Public Sub DayCountsAndTimes()
        Assert.Equal("01 09 23", CommonRes.PeriodToYMDCalendar(#5/10/2019#, #3/5/2021#))
        ' A borrowed month shorter than the start day counts to its end, as AddMonths does.
        Assert.Equal("00 01 15", CommonRes.PeriodToYMDCalendar(#1/31/2020#, #3/15/2020#))
        ' In 2023, 1/31 plus one month is 2/28, and one more day reaches 3/1.
        Assert.Equal("00 01 01", CommonRes.PeriodToYMDCalendar(#1/31/2023#, #3/1/2023#))
        Assert.Equal("03 09 05", CommonRes.PeriodToYMDCalendar(#3/15/2020#, #12/20/2023#))
        Assert.Equal("", CommonRes.PeriodToYMDCalendar(Nothing, #1/1/2020#))
        ' 400 days are 360 + 30 + 10, counting 30-day months and 360-day years.
        Assert.Equal("01 01 10", CommonRes.DaysToYMD30(400))
        ' 20 + 15 days carry one month, and 11 + 2 + 1 months carry one year, giving 02 02 05.
        Assert.Equal("02 02 05", CommonRes.SumYMD("01 11 20", "00 02 15"))
        Assert.Equal("00 02 15", CommonRes.SumYMD(Nothing, "00 02 15"))
        ' Only the times of day count, so 23:00 to 01:30 crosses midnight and gives 2:30.
        Assert.Equal(New TimeSpan(2, 30, 0), CommonRes.TimeDiff(#1/1/2020 11:00:00 PM#, #1/5/2020 1:30:00 AM#))
        Assert.Equal(New TimeSpan(9, 15, 0), CommonRes.TimeDiff(#8:00:00 AM#, #5:15:00 PM#))
    End Sub
End Class
