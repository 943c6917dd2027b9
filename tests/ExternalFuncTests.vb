''' <summary>
''' Calls the af formula helpers one at a time under the Bulgarian culture, then afSum over a typed
''' data set. The field initializer captures the thread culture before the constructor switches it
''' to bg-BG, and Dispose, which xUnit calls after each test, restores it, so each test ends with
''' the culture it found.
''' </summary>
Public Class ExternalFuncTests
    Implements IDisposable
    ''' <summary>
    ''' Field initializers run before the constructor body, so this holds the culture from before
    ''' bg-BG was set.
    ''' </summary>
    Private ReadOnly oldCulture As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture

    Public Sub New()
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("bg-BG")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Threading.Thread.CurrentThread.CurrentCulture = oldCulture
    End Sub

    ' The functions are written for a Bulgarian machine (afStr and afFixed write a decimal comma).
    <Fact>
    Public Sub FormulaHelperFunctions()
        Assert.Equal("3,14", afStr(3.14159, 2))
        Assert.Equal("x", afStr("x"))
        Assert.Equal(2.6, afRound(2.567, 1))
        Assert.Equal(1230.0, afRound(1234, -1))
        Assert.Equal("a b", afTrim("  a   b "))
        Assert.Equal(2.5, afMin("x", 5, 2.5, 9))
        Assert.Null(afMin("x"))
        Assert.Equal("b", afChoose(1, "a", "b"))
        Assert.Equal("b", afCase(2, "z", 1, "a", 2, "b"))
        Assert.Equal("z", afCase(3, "z", 1, "a", 2))
        ' Half past two is 2 × 60 + 30 = 150 minutes.
        Assert.Equal(150L, afMinutes(New Date(1, 1, 1, 2, 30, 0)))
        ' The date 1900-01-01 plus one hour gives 1500, which is one day (1440) plus 60; the en-US
        ' run below expects the same number.
        Assert.Equal(1500L, afMinutes(New Date(1900, 1, 1), New Date(1, 1, 1, 1, 0, 0)))
        ' This switches to en-US only for the next check and then returns to bg-BG, because the
        ' asserts that follow expect decimal commas and Bulgarian names.
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("en-US")
        Assert.Equal(1500L, afMinutes(New Date(1900, 1, 1), New Date(1, 1, 1, 1, 0, 0)))
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("bg-BG")
        Assert.Equal(12.0, afVal("12abc"))
        Assert.Null(afVal(5))
        Assert.Equal(3.5, afValue("3.5"))
        ' For the same date 1900-01-01, afDateValue gives 1 and afDays gives 2.
        Assert.Equal(1L, afDateValue(New Date(1900, 1, 1)))
        Assert.Equal(2L, afDays(New Date(1900, 1, 1)))
        Assert.Equal(New Date(1899, 12, 30, 6, 0, 0), afTime2(6, 0, 0))
        Assert.Equal("2,50", afFixed(2.5, 2))
        Assert.Equal("2,35", afFixedA(2.345, 2))
        Assert.Equal("two", afGroup("  one  two three", 2))
        Assert.Equal("", afGroup("one", 3))
        Assert.Equal("ababab", afRepeat("ab", 3))
        ' afFind is case-insensitive and zero-based ("B" is found at 1) and returns -1 when
        ' nothing is found, while afMatch below returns 0.
        Assert.Equal(1, afFind("B", "abc"))
        Assert.Equal(-1, afFind("z", "abc"))
        ' afMatch counts positions from 1: starting at 4 in "abcabc" it finds the second "c" at 6.
        Assert.Equal(6, afMatch("abcabc", "C", 4))
        Assert.Equal(0, afMatch("abc", "z"))
        Assert.Equal(New Date(2024, 2, 1, 12, 0, 0), afAddDays(New Date(2024, 1, 31), 1.5))
        ' afInt takes -2.5 down to -3, while afAtmarkInt gives -2.
        Assert.Equal({2.0, -3.0, -2.0, 4.0}, {afABS(-2.0), afInt(-2.5), afAtmarkInt(-2.5), afSQRT(16)})
        Assert.Equal(2005, afYear(New Date(2005, 6, 7)))
        Assert.Equal(5.0, afYear2(New Date(2005, 1, 1)))
        ' afLeft with a negative count gives an empty string, and afMid's start is zero-based, so
        ' start 2 begins at "c"; without a length afMid runs to the end.
        Assert.Equal({"05", "ab", "", "bc", "ABC", "cde", "cdef"}, {afAtMarkYear(New Date(2005, 1, 1)), afLeft("abc", 2), afLeft("abc", -1), afRight("abc", 2), afUpper("abc"), afMid("abcdef", 2, 3), afMid("abcdef", 2)})
        Assert.Equal({5L, 0L}, {afLen("hello"), afLen(5)})
        ' The day and month names come out in Bulgarian because the culture is bg-BG.
        Assert.Equal({"понеделник", "март", "3"}, {afDayName(New Date(2024, 3, 4)), afMonthName(New Date(2024, 3, 4)), CStr(afMonth(New Date(2024, 3, 4)))})
        Assert.Equal(Today, afToday())

        Dim ds As New TelvaRaDataSet()
        Dim t = ds.Tables.Add("Doc")
        t.Columns.Add("A", GetType(Double))
        t.Columns.Add("B", GetType(Double))
        t.Rows.Add(1.5, 2)
        t.Rows.Add(10, 20)
        ' Given a table name, afSum adds the named columns of the first row only, 1.5 + 2 = 3.5;
        ' given a row, it adds that row, 10 + 20 = 30.
        Assert.Equal(3.5, afSum(ds, "Doc", "A", "B"))
        Assert.Equal(30.0, afSum(ds, t.Rows(1), "A", "B"))
    End Sub
End Class
