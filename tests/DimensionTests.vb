''' <summary>
''' Checks dimension sets in memory, with no database: a set is built, carried through XML, JSON, a
''' DataTable, a dictionary and attribute-key strings, and read back; then values are edited, sets
''' merged, and weights summarized by amount. Each test builds its own collections, so the tests
''' share no state.
''' </summary>
Public Class DimensionTests
    Inherits InvariantCultureTest

    <Fact>
    Public Sub ReadsAndWritesDimensionSets()
        Dim c As New JournalDetailAttributeCollection
        c.AddDimension("DEP", "10")
        c.AddNew("PRJ", "Project", "Alpha", "Alpha project", "", False, 0.25)
        c.AddNew("PRJ", "Project", "Beta", "Beta project", "", False, 0.75)
        Dim back = JournalDetailAttributeCollection.FromXML(c.ToXML())
        ' AddDimension without a weight gives weight 1, and the XML round trip keeps order and
        ' weights.
        Assert.Equal({"DEP=10@1", "PRJ=Alpha@0.25", "PRJ=Beta@0.75"}, back.Select(Function(a) a.AttrID & "=" & a.Value & "@" & a.Weight).ToArray())
        Assert.True(back.Equals(c))
        ' Values joined with "/", each weight shown as a percent.
        Assert.Equal("10/Alpha[%25.0]/Beta[%75.0]", c.ShortDescription)
        Assert.Empty(JournalDetailAttributeCollection.FromXML(""))

        Dim json = JournalDetailAttributeCollection.FromJSON("[{""AttrID"":""prj"",""Value"":""alpha""},{""AttrID"":""DEP"",""Value"":""10"",""Weight"":0.5}]")
        Assert.Equal({1.0, 0.5}, json.Select(Function(a) a.Weight).ToArray())
        Assert.False(json.Equals(c))
        json.AddDimension("PRJ", "BETA")
        ' Equal after the addition although order, letter case and weights differ from c, so the
        ' comparison expected here looks only at the ID and value pairs.
        Assert.True(json.Equals(c))

        Dim dt As New DataTable
        For Each n In {"AttributeName", "AttrID", "AttrValueSetID", "GlJournalDetailID", "IsSystem", "Value", "ValueDescription", "ValueDescriptionEng", "Weight"}
            dt.Columns.Add(n)
        Next
        dt.Rows.Add("Department", "DEP", "3", "17", "0", "10", "Sales", "", "1")
        ' All cells are strings; the DBNull set ID must come back as Nothing.
        dt.Rows.Add("Project", "PRJ", DBNull.Value, "17", "1", "A very long project value", "", "", "0.4")
        Dim fromTable As JournalDetailAttributeCollection = JournalDetailAttributeCollection.FromDataTable(dt)
        Assert.Equal("Department=Sales; Project=A very long project value[%40.0]", fromTable.Description)
        Assert.Equal(3, fromTable(0).AttrValueSetID)
        Assert.Null(fromTable(1).AttrValueSetID)
        Assert.Equal("DEP=10|PRJ=A very long project value", String.Join("|", fromTable.ToDictionary().Select(Function(k) k.Key & "=" & k.Value)))
        fromTable(1).IsSystem = False
        ' Shortened only once IsSystem is False: the first 17 characters plus "…".
        Assert.Equal("10/A very long proje…[%40.0]", fromTable.ShortDescription)
    End Sub

    <Fact>
    Public Sub EditsMergesAndSummarizesDimensionSets()
        Dim s As New JournalDetailAttributeCollection
        s.AddNew("DEP", "Department", "10", "Sales", "", False, 1)
        s.AddNew("PRJ", "Project", "Alpha", "", "", False, 1)
        s.SetValue("DEP", "Department", "20", "Production", "", False, 1)
        ' An empty value removes PRJ; the unknown LOC is appended.
        s.SetValue("PRJ", "Project", "", "", "", False, 1)
        s.SetValue("LOC", "Location", "Sofia", "", "", False, 1)
        Assert.Equal("DEP=20|LOC=Sofia", String.Join("|", s.Select(Function(a) a.AttrID & "=" & a.Value)))
        ' True when every pair of the collection appears among the braces, extra pairs such as X
        ' ignored; False when LOC is missing or the collection is empty.
        Assert.True(s.CheckValues("{DEP,20}{LOC,Sofia}{X,1}"))
        Assert.False(s.CheckValues("{DEP,20}"))
        Assert.False(New JournalDetailAttributeCollection().CheckValues("{DEP,20}"))

        Dim m As New JournalDetailAttributeCollection
        m.AddNew("DEP", "Department", "30", "", "", False, 1)
        m.AddNew("NEW", "New", "x", "", "", False, 1)
        Dim merged = JournalDetailAttributeCollection.FromXML(s.ToXML())
        merged.MergeDimensions(m)
        ' Without the flag the merge appends, giving DEP twice; with True an existing DEP is kept
        ' and only NEW is added.
        Assert.Equal("DEP=20|LOC=Sofia|DEP=30|NEW=x", String.Join("|", merged.Select(Function(a) a.AttrID & "=" & a.Value)))
        s.MergeDimensions(m, True)
        Assert.Equal("DEP=20|LOC=Sofia|NEW=x", String.Join("|", s.Select(Function(a) a.AttrID & "=" & a.Value)))
        ' The duplicate DEP makes building the dictionary fail.
        Assert.Throws(Of ArgumentException)(Sub() merged.ToDictionary())

        Dim a1 As New JournalDetailAttributeCollection With {.Amount = 100}
        a1.AddNew("X", "", "1", "", "", False, 1)
        Dim b1 As New JournalDetailAttributeCollection With {.Amount = 300}
        b1.AddNew("X", "", "2", "", "", False, 0.5)
        Dim sum = JournalDetailAttributeCollection.SummarizeDimensions(New List(Of JournalDetailAttributeCollection) From {a1, b1})
        ' Total amount 400: X=1 weighs 1·100/400 = 0.25, X=2 weighs 0.5·300/400 = 0.375.
        Assert.Equal({"1@0.25", "2@0.375"}, sum.Select(Function(a) a.Value & "@" & a.Weight).ToArray())
        b1.Amount = -100
        ' Amounts 100 and -100 total 0, and the summary is empty.
        Assert.Empty(JournalDetailAttributeCollection.SummarizeDimensions(New List(Of JournalDetailAttributeCollection) From {a1, b1}))
    End Sub

    <Fact>
    Public Sub AttrKeyAndDictionaryRoundTrip()
        Dim d As New Dictionary(Of String, String) From {{"DEP", "10"}, {"PRJ", "A"}}
        Dim key = DimensionHelper.GetDimensionsAttrKey(d)
        Assert.Equal("DEP,10|PRJ,A", key)
        Assert.Equal(d, DimensionHelper.GetDimensionsDictionary(key))
        ' A piece without a comma is skipped, extra comma parts are dropped.
        Assert.Equal("DEP=10;PRJ=A;X=1", String.Join(";", DimensionHelper.GetDimensionsDictionary(key & "|junk|X,1,2").Select(Function(p) p.Key & "=" & p.Value)))
        Assert.Empty(DimensionHelper.GetDimensionsDictionary(Nothing))
        Assert.Equal("", DimensionHelper.GetDimensionsAttrKey(New Dictionary(Of String, String)))
    End Sub
End Class
