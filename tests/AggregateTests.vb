''' <summary>
''' Checks the CommonRes aggregate helpers on small tables: column aggregates through four
''' overloads, row aggregates over columns chosen by name prefix, and a binary search for the first
''' match in a sorted view. Each aggregate is named by a code string, and the part after a semicolon
''' names a weight or key column.
''' </summary>
Public Class AggregateTests
    Private Shared Function Sample() As DataTable
        Dim t As New DataTable("T")
        t.Columns.Add("Amount", GetType(Double))
        t.Columns.Add("Qty", GetType(Integer))
        t.Columns.Add("Name", GetType(String))
        t.Columns.Add("Key", GetType(String))
        t.Columns.Add("When", GetType(Date))
        t.Rows.Add(10.0, 1, "pear", "A", #1/5/2024#)
        t.Rows.Add(20.0, 3, "apple", "A", #1/2/2024#)
        t.Rows.Add(0.0, 2, "fig", "B", #1/9/2024#)
        t.Rows.Add(DBNull.Value, 4, "kiwi", "C", #1/1/2024#)
        t.Rows.Add(30.0, 0, "banana", "B", #1/3/2024#)
        Return t
    End Function

    <Fact>
    Public Sub ColumnAggregatesOverEachKindOfRowSet()
        Dim t = Sample()
        Dim view As New DataView(t)
        Dim rows = view.Cast(Of DataRowView).ToList()
        ' AVG is 60/4 with the null skipped, NZAVG is 60/3 without the zero, and DCOUNT counts all
        ' 5 rows. WAVG;Qty is (10·1 + 20·3 + 0·2 + 30·0) / (1+3+2+0) = 70/6. DSUM;Key adds the
        ' first Amount of each Key: A gives 10, B gives 0 and C is null, so the total is 10.
        Dim expected As New Dictionary(Of String, Double) From {
            {"FIRST", 10}, {"LAST", 30}, {"SUM", 60}, {"AVG", 15}, {"NZAVG", 20}, {"COUNT", 4}, {"DCOUNT", 5},
            {"NZCOUNT", 3}, {"WAVG;Qty", 70 / 6}, {"DSUM;Key", 10}, {"MIN", 0}, {"MAX", 30}}
        For Each pair In expected
            ' The list and array overloads return a plain value, while the DataView and DataTable
            ' ones return a nullable read through Value; all four must agree to nine decimals.
            Assert.Equal(pair.Value, CDbl(CommonRes.CalculateAggregate("Amount", pair.Key, rows)), 9)
            Assert.Equal(pair.Value, CommonRes.CalculateAggregate("Amount", pair.Key, rows.ToArray()), 9)
            Assert.Equal(pair.Value, CommonRes.CalculateAggregate("Amount", pair.Key, view).Value, 9)
            Assert.Equal(pair.Value, CommonRes.CalculateAggregate("Amount", pair.Key, t).Value, 9)
        Next
        Assert.Equal("apple", CommonRes.CalculateAggregate("Name", "MIN", rows))
        Assert.Equal("pear", CommonRes.CalculateAggregate("Name", "MAX", rows))
        Assert.Equal("banana", CommonRes.CalculateAggregate("Name", "LAST", rows))
        ' Through a DataView, a text column gives no value.
        Assert.Null(CommonRes.CalculateAggregate("Name", "MIN", view))
        Assert.Null(CommonRes.CalculateAggregate("Amount", "WAVG;Nope", rows))
    End Sub

    <Fact>
    Public Sub RowAggregatesOverMatchingColumns()
        Dim t As New DataTable()
        For Each c In {"M_1", "M_2", "M_3", "W"} : t.Columns.Add(c, GetType(Double)) : Next
        For Each c In {"S_1", "S_2", "S_3", "K"} : t.Columns.Add(c, GetType(String)) : Next
        Dim row = t.Rows.Add(4.0, 0.0, 8.0, 2.0, "pear", "apple", DBNull.Value, "k")
        ' The expected WAVG;W equals (4+0+8)·2 / (3·2) = 4. DSUM;K keeps only the first value, 4,
        ' because the row has one K.
        Dim expected As New Dictionary(Of String, Double) From {
            {"FIRST", 4}, {"LAST", 8}, {"SUM", 12}, {"AVG", 4}, {"NZAVG", 6}, {"COUNT", 3},
            {"NZCOUNT", 2}, {"WAVG;W", 4}, {"DSUM;K", 4}, {"MIN", 0}, {"MAX", 8}}
        For Each pair In expected
            Assert.Equal(pair.Value, CDbl(CommonRes.CalculateRowAggregate("M_", pair.Key, row)), 9)
        Next
        Assert.Equal("pear", CommonRes.CalculateRowAggregate("S_", "FIRST", row))
        Assert.Equal(2, CommonRes.CalculateRowAggregate("S_", "COUNT", row))
        Assert.Equal("apple", CommonRes.CalculateRowAggregate("S_", "MIN", row))
        Assert.Equal("pear", CommonRes.CalculateRowAggregate("S_", "MAX", row))
        ' With no Z_ column, the result is DBNull.Value.
        Assert.Equal(DBNull.Value, CommonRes.CalculateRowAggregate("Z_", "FIRST", row))
    End Sub

    <Fact>
    Public Sub BinarySearchFindsFirstMatchInSortedViews()
        Dim t = Sample()
        ' Sorted by Name, the order is apple, banana, fig, kiwi, pear. BAN finding banana at 1
        ' shows a case-insensitive prefix match.
        Dim byName As New DataView(t) With {.Sort = "Name"}
        Assert.Equal(1, CommonRes.FirstMatchBinarySearch("BAN", byName, "String", "Name"))
        Assert.Equal(3, CommonRes.FirstMatchBinarySearch("kiwi", byName, "String", "Name"))
        Assert.Equal(-1, CommonRes.FirstMatchBinarySearch("p(ear", byName, "String", "Name"))
        Assert.Equal(-1, CommonRes.FirstMatchBinarySearch("p[ear", byName, "String", "Name"))
        Dim byQtyDesc As New DataView(t) With {.Sort = "Qty DESC"}
        ' Sorted descending, Qty runs 4, 3, 2, 1, 0, so 3 is at index 1.
        Assert.Equal(1, CommonRes.FirstMatchBinarySearch(3, byQtyDesc, "Int32", "Qty"))
        Assert.Equal(-1, CommonRes.FirstMatchBinarySearch("x", byQtyDesc, "Int32", "Qty"))
        Dim byDate As New DataView(t) With {.Sort = "When"}
        Assert.Equal(2, CommonRes.FirstMatchBinarySearch("2024-01-03", byDate, "DateTime", "When"))
        Assert.Equal(4, CommonRes.FirstMatchBinarySearch(#1/9/2024#, byDate, "DateTime", "When"))
        Assert.Equal(-1, CommonRes.FirstMatchBinarySearch("no date", byDate, "DateTime", "When"))
        Dim repeated As New DataTable()
        repeated.Columns.Add("V", GetType(Integer))
        ' i \ 3 gives 0, 0, 1, 1, 1, 2, 2, 2, 3, 3, 3, and so on, so the first of the three equal
        ' 3s is at index 8.
        For i = 1 To 20 : repeated.Rows.Add(i \ 3) : Next
        Assert.Equal(8, CommonRes.FirstMatchBinarySearch(3, New DataView(repeated) With {.Sort = "V"}, "Int32", "V"))
    End Sub
End Class
