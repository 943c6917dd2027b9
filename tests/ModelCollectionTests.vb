''' <summary>
''' Wraps rows of a DataTable, a filtered row array and a single row as typed ModelCollection items.
''' It then checks count, indexing, CopyTo, Add and parent lookup by key, including date keys and a
''' null key. The nested Line type reads its quantity straight from the row it wraps.
''' </summary>
Public Class ModelCollectionTests
    Public Class Line
        Inherits ModelItem
        Public ReadOnly Property Qty As Integer
            Get
                Return DataRow("Qty")
            End Get
        End Property
    End Class

    <Fact>
    Public Sub WrapsTableRowsAndSingleRow()
        Dim ds As New DataSet
        Dim docs = ds.Tables.Add("Docs")
        docs.Columns.Add("Code", GetType(String))
        docs.Columns.Add("Title", GetType(String))
        ' The apostrophe in the key value tests parent lookup with a quote in the value.
        docs.Rows.Add("O'B", "Head")
        Dim lines = ds.Tables.Add("Lines")
        lines.Columns.Add("Qty", GetType(Integer))
        lines.Columns.Add("Doc", GetType(String))
        lines.Rows.Add(5, "O'B")
        lines.Rows.Add(7, "O'B")

        Dim all As New ModelCollection(Of Line)(lines)
        Dim added As New Line With {.DataRow = lines.NewRow()}
        added.DataRow("Qty") = 9
        ' Adding to the collection also puts the new row into the table, so its state is Added.
        all.Add(added)
        Assert.Equal(3, all.Count)
        ' The sum is 5 + 7 + 9 = 21.
        Assert.Equal(21, all.Sum(Function(l) l.Qty))
        Assert.Equal(2, all.IndexOf(added))
        Assert.Equal(DataRowState.Added, all(2).RowState)
        ' Finds the Docs row whose Code equals this line's Doc value, and reads its Title.
        Assert.Equal("Head", all(0).GetParent("Docs", "Code", "Doc").DataRow("Title"))
        Dim copy(3) As Line
        ' Copying starts at index 1, so slot 0 stays empty and the third item lands in slot 3.
        all.CopyTo(copy, 1)
        Assert.Null(copy(0))
        Assert.Equal(9, copy(3).Qty)

        ' Only rows with Qty above 5 are taken: 7 and the added 9.
        Dim big As New ModelCollection(Of Line)(lines.Select("Qty>5"))
        Assert.Equal({7, 9}, big.Select(Function(l) l.Qty).ToArray())
        Assert.Equal(-1, big.IndexOf(all(0)))
        big.Add(New Line With {.DataRow = lines.NewRow()})
        ' The table now holds the two original rows plus the two added through the collections.
        Assert.Equal(4, lines.Rows.Count)
        Assert.Equal(3, big.Count)

        Dim one As New ModelCollection(Of Line)(lines.Rows(0))
        Assert.Equal(1, one.Count)
        Assert.Equal(5, one.Single().Qty)
        ' Indexing past the end of a single-row collection gives an item with no row instead of
        ' throwing.
        Assert.Null(one(1).DataRow)
        ' Replacing an item throws ReadOnlyException, yet Add still works.
        Assert.Throws(Of ReadOnlyException)(Sub() one(0) = added)
        one.Add(New Line With {.DataRow = lines.NewRow()})
        Assert.Equal(2, one.Count)

        ' Date keys and rows without a key.
        Dim days = ds.Tables.Add("Days")
        days.Columns.Add("Day", GetType(Date))
        days.Columns.Add("Name", GetType(String))
        days.Rows.Add(#2/1/2024#, "Thursday")
        Dim visits = ds.Tables.Add("Visits")
        visits.Columns.Add("On", GetType(Date))
        Dim visit = New ModelItem(visits.Rows.Add(#2/1/2024#))
        Assert.Equal("Thursday", visit.GetParent("Days", "Day", "On").DataRow("Name"))
        ' A null key finds no parent, so the result is Nothing.
        Assert.Null(New ModelItem(visits.Rows.Add(DBNull.Value)).GetParent("Days", "Day", "On"))
    End Sub
End Class
