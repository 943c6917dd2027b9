''' <summary>
''' Builds a footer collection from XML and computes each footer over a three-row table. It then
''' checks the labels, formatted values and styles, and the XML written back and read in again. The
''' invariant culture of the base class fixes the comma and point in the expected strings.
''' </summary>
Public Class FooterTests
    Inherits InvariantCultureTest

    <Fact>
    Public Sub BuildsFootersFromXmlAndComputesThem()
        Dim footer = <Footer><Columns>
                                 <Column Label="Total" DataField="Amount" Aggregate="SUM" Style="BoldItalic" Format="N2" Color="Red"/>
                                 <Column Label="First" DataField="Amount"/>
                                 <Column Label="Average" DataField="Amount" Aggregate="AVG" Format="0.0"/>
                             </Columns></Footer>
        Dim fc As New FooterCollection(footer)
        Dim data As New DataTable
        data.Columns.Add("Amount", GetType(Double))
        data.Rows.Add(1000.5)
        data.Rows.Add(234)
        data.Rows.Add(11)
        For Each f In fc
            f.ComputeValue(data, New List(Of Parameter))
        Next
        fc.Add("Note", "abc", "")
        ' Push puts a footer at the front; the labels given to Push and Add come back trimmed and
        ' ending in a colon, while labels read from XML keep their text.
        fc.Push("Top ", 5, "0.00")
        ' SUM gives 1000.5 + 234 + 11 = 1245.5, shown as 1,245.50 by N2; a column without
        ' Aggregate shows the first row; AVG gives 1245.5 / 3 ≈ 415.17, shown as 415.2 by "0.0".
        Assert.Equal({"Top:=5.00", "Total=1,245.50", "First=1000.5", "Average=415.2", "Note:=abc"}, fc.Select(Function(f) f.Label & "=" & f.FormattedValue).ToArray())
        Assert.True(fc(1).IsBold AndAlso fc(1).IsItalic)
        Assert.False(fc(2).IsBold)
        ' Columns read from XML are written back with Type="string" added and Style moved to the
        ' end, and footers added in code get Style="Bold".
        Assert.Equal("<Footer><Columns><Column Label=""Top:"" Format=""0.00"" Style=""Bold"" />" &
                     "<Column Label=""Total"" DataField=""Amount"" Aggregate=""SUM"" Format=""N2"" Color=""Red"" Type=""string"" Style=""BoldItalic"" />" &
                     "<Column Label=""First"" DataField=""Amount"" Type=""string"" />" &
                     "<Column Label=""Average"" DataField=""Amount"" Aggregate=""AVG"" Format=""0.0"" Type=""string"" />" &
                     "<Column Label=""Note:"" Style=""Bold"" /></Columns></Footer>", fc.ToXml().ToString(SaveOptions.DisableFormatting))
        ' The written footer reads back with its labels and styles.
        Dim back As New FooterCollection(fc.ToXml())
        Assert.Equal({"Top:", "Total", "First", "Average", "Note:"}, back.Select(Function(f) f.Label).ToArray())
        Assert.True(back(1).IsBold AndAlso back(1).IsItalic AndAlso back(0).IsBold AndAlso Not back(2).IsBold)

        ' No rows: nothing to show.
        data.Rows.Clear()
        ' With no rows and a Nothing parameter list, the value is empty text rather than an error.
        fc(1).ComputeValue(data, Nothing)
        Assert.Equal("", fc(1).FormattedValue)
    End Sub
End Class
