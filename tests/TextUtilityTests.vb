''' <summary>
''' Checks CommonRes's text helpers, comparers and salting against fixed inputs, one expected result
''' per assertion. The tests need no database or shared state and can run in any order. The expected
''' values pin down edge cases: null and DBNull inputs, deleted rows, mixed case, and numbers or
''' dates held in text.
''' </summary>
Public Class TextUtilityTests
    <Fact>
    Public Sub TransliteratesCountsAndJoins()
        Assert.Equal("Zhalt Shtarkel, Yuliya i Tsonev - 5 br.", CommonRes.TranslateFromBGtoLatin("Жълт Щъркел, Юлия и Цонев - 5 бр."))
        Assert.Equal("x", CommonRes.BGtoLatinChar("x"c))
        Assert.Equal(3, CommonRes.NumberOfOccurrence("abcabcab", "ab", 0, 100))
        ' Between index 1 and 5 only the "ab" at index 3 counts; the ones at 0 and 6 are outside.
        Assert.Equal(1, CommonRes.NumberOfOccurrence("abcabcab", "ab", 1, 5))
        ' Expects 2, not the 3 overlapping positions.
        Assert.Equal(2, CommonRes.NumberOfOccurrence("aaaa", "aa", 0, 3))
        Assert.Equal("a-b-c.txt", CommonRes.SafeFileName("a/b" & Chr(0) & "c.txt"))
        Assert.Equal("'1', 'b', ''", CommonRes.Concatenate(New List(Of Object) From {1, "b", DBNull.Value}, ", ", "'"))
        Dim table As New DataTable()
        table.Columns.Add("N", GetType(String))
        For Each s In {"a", "b", "c"} : table.Rows.Add(s) : Next
        table.AcceptChanges()
        ' Deleting after AcceptChanges leaves row "b" in the table as Deleted, and Concatenate
        ' must skip it.
        table.Rows(1).Delete()
        Assert.Equal("[a];[c]", CommonRes.Concatenate(table, "N", ";", "[]"))
        Assert.True(CommonRes.InList("ABC", "x", "abc"))
        Assert.False(CommonRes.InList(3, 1, 2))
        Assert.Equal("Orders_Unit_Price_S_N1_abAP", CommonRes.GetCalcFuncName("dbo.Orders", "Unit Price ($) #1-a/b*%?"))
    End Sub

    <Fact>
    Public Sub ComparersOrderValues()
        Assert.Equal(0, CommonRes.CompareOrdInsens("abc", "ABC"))
        Assert.True(CommonRes.CompareOrdInsens("ab", "abc") < 0)
        Assert.True(CommonRes.CompareOrdInsens("abd", "abc") > 0)
        Assert.Equal(-1, CommonRes.CompareOrdInsens(Nothing, "a"))
        ' Case-insensitive: ordinal compare would give 1, since 'a' is 97 and 'B' is 66.
        Assert.Equal(-1, CommonRes.SmartStringComp("a", "B"))
        Assert.Equal(-1, CommonRes.SmartStringComp(DBNull.Value, "a"))
        ' Compared as numbers, 12 > 9 gives 1; as text "1" < "9" would give -1.
        Assert.Equal(1, CommonRes.SmartNumberComp("12 kg", "9"))
        Assert.Equal(1, CommonRes.SmartNumberComp(5, DBNull.Value))
        Assert.Equal(1, CommonRes.SmartDateComp("2024-01-02", "2024-01-01"))
        Assert.Equal(-1, CommonRes.SmartDateComp(#1/1/2024#, #2/1/2024#))
        Assert.True(CommonRes.CompareHash({1, 2, 3}, {1, 2, 3}))
        Assert.False(CommonRes.CompareHash({1, 2, 3}, {1, 2, 4}))
        Assert.False(CommonRes.CompareHash({1, 2}, {1, 2, 3}))
    End Sub

    <Fact>
    Public Sub SaltShiftsTheTextBetweenRandomLetters()
        Dim salted = CommonRes.Salt("secret")
        Assert.Equal(12, salted.Length)
        For i = 0 To 5
            ' Each even position is a letter between 'A' and 'y'; each odd one is the source
            ' character shifted by 26, so 's' (115) becomes 141.
            Assert.InRange(salted(i * 2), "A"c, "y"c)
            Assert.Equal(AscW("secret"(i)) + 26, AscW(salted(i * 2 + 1)))
        Next
    End Sub
End Class
