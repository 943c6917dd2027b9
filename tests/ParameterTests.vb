''' <summary>
''' Reads Parameter definitions from XML, checks type, prompt, value, lookup mode and drop-down
''' items, then compares a round trip through ToXml. It also checks the two values of a period
''' parameter and the order of its change events. The empty first drop-down item is generated, not
''' written back, so reading the XML again still yields three items.
''' </summary>
Public Class ParameterTests
    <Fact>
    Public Sub ReadsParameterXmlAndWritesItBack()
        Dim xml = <Parameter Name="Mode" Prompt="Mode" Type="int" Value="2" LookupMode="TreeView" ReadOnly="true" Filter="Active=1">
                      <DropDownItem ID="1" Name="One"/>
                      <DropDownItem ID="2" Name="Two"/>
                  </Parameter>
        Dim p As New Parameter(Of Integer)(xml)
        Assert.Equal(GetType(Integer), p.Type)
        ' The DropDownItem children make this a drop-down prompt even though the type is int.
        Assert.Equal(PromptType.DropDown, p.PromptType)
        Assert.Equal(2, p.Value)
        ' The TreeView lookup mode is read as 1.
        Assert.Equal(1, p.LookupMode)
        Assert.True(p.ReadOnly.Value)
        Assert.Equal("Active=1", p.Filter)
        ' An empty "no value" entry is put first, generated and not written back.
        Assert.Equal(New String() {"", "1:One", "2:Two"}, p.DropDownItems.Select(Function(i) If(i.ID Is Nothing, "", i.ID & ":" & i.Name)).ToArray())
        Dim back As New Parameter(Of Integer)(p.ToXml())
        ' Comparing the XML of both sides checks that the round trip keeps everything.
        Assert.Equal(p.ToXml().ToString(), back.ToXml().ToString())
        Assert.Equal(2, back.Value)
        Assert.Equal(3, back.DropDownItems.Count)

        ' A date Value is read as the date written in it, also after a round trip through ToXml, and
        ' an unknown lookup mode falls back to table (0).
        Dim d As New Parameter(Of Date)(<Parameter Name="From" Type="date" Value="2024-01-02" LookupMode="tree"/>)
        Assert.Equal(PromptType.DatePicker, d.PromptType)
        Assert.Equal(New Date(2024, 1, 2), d.Value)
        Assert.Equal(0, d.LookupMode)
        Assert.Equal(New Date(2024, 1, 2), New Parameter(Of Date)(d.ToXml()).Value)

        ' The Type attribute decides the .NET type and prompt; period gives Period, not Date, even
        ' in a Parameter(Of Date).
        Dim types As Parameter() = {New Parameter(Of Double)(<Parameter Type="double"/>), New Parameter(Of String)(<Parameter Type="string"/>),
            New Parameter(Of Date)(<Parameter Type="period"/>), New Parameter(Of JournalDetailAttributeCollection)(<Parameter Type="dimensions"/>)}
        Assert.Equal(New Type() {GetType(Double), GetType(String), GetType(Period), GetType(JournalDetailAttributeCollection)}, types.Select(Function(t) t.Type).ToArray())
        Assert.Equal(New PromptType() {PromptType.TextBox, PromptType.TextBox, PromptType.Period, PromptType.Dimensions}, types.Select(Function(t) t.PromptType).ToArray())
    End Sub

    <Fact>
    Public Sub PeriodBuiltInCodeRaisesChangesAndHoldsItsDates()
        Dim p As New Parameter(Of Date)("Period", PromptType.Period, "Per") With {.Type = GetType(Period)}
        Dim seen As New List(Of String)
        ' The handler receives the new value and the old one; the old one is Date's default,
        ' 0001-01-01, since nothing was set before.
        AddHandler p.ParameterValueChanged, Sub(s, n, o) seen.Add(CDate(n).ToString("yyyy-MM-dd") & "<" & CDate(o).ToString("yyyy-MM-dd"))
        AddHandler p.ValueChanged, Sub(s, e) seen.Add("changed " & s.ToString())
        Assert.False(p.HasValue)
        ' SetValue accepts a date written as a string.
        p.SetValue("2024-01-01")
        p.SetValue2(New Date(2024, 1, 31))
        Assert.Equal(New Date(2024, 1, 1), p.GetValue())
        Assert.Equal(New Date(2024, 1, 31), p.GetValue2())
        Assert.True(p.HasValue AndAlso p.HasValue2)
        ' Each set raises ParameterValueChanged and then ValueChanged, first for the start date
        ' and then for the end date.
        Assert.Equal({"2024-01-01<0001-01-01", "changed Per", "2024-01-31<0001-01-01", "changed Per"}, seen.ToArray())
        ' A value set after its wrapper was dropped gets a new one.
        p.ComplexValue = Nothing
        p.ComplexValue2 = Nothing
        ' With both wrappers cleared, assigning Value and Value2 has to create new ones.
        p.Value = New Date(2024, 2, 1)
        p.Value2 = New Date(2024, 2, 29)
        Assert.Equal(New Date(2024, 2, 29), p.GetValue2())

        Dim txt As New Parameter(Of String)()
        ' An empty string counts as no value, and GetValue returns Nothing.
        txt.Value = ""
        Assert.False(txt.HasValue)
        Assert.Null(txt.GetValue())
        txt.Value = "x"
        Assert.True(txt.HasValue)
    End Sub
End Class
