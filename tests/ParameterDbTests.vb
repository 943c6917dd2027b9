''' <summary>
''' Checks Parameter against seeded database rows: drop-down items from an attribute, a table or a
''' query, and the formatted text of periods and dimensions. It also covers lookups picked by
''' parameter name and footer Compute queries fed with report parameters. Each test calls
''' SeededData.Seed first, and the IDs it supplies go into the expected strings.
''' </summary>
Public Class ParameterDbTests
    ''' <summary>
    ''' Shows each drop-down item as ID:Name, so the empty first item appears as ":".
    ''' </summary>
    Private Shared Function Items(p As Parameter) As String()
        Return p.DropDownItems.Select(Function(i) i.ID & ":" & i.Name).ToArray()
    End Function

    <Fact>
    Public Sub FormattedValueOfDropDownsPeriodsDimensionsAndLookups()
        SeededData.Seed()
        ' The partner ID is read only after seeding because the database assigns it.
        Dim pid = SeededData.PartnerID

        ' Drop-downs filled from an attribute's values, a table (first two columns) and a query, each after an empty item.
        Dim byAttr As New Parameter(Of String)(<Parameter Name="Dep" Type="string" Attribute="TST_DEP" Value="TST-20"/>)
        ' The items are the attribute's code:name pairs, and the formatted value is the name of
        ' the chosen code.
        Assert.Equal({":", "TST-10:Sales", "TST-20:Production"}, Items(byAttr))
        Assert.Equal("Production", byAttr.FormattedValue)
        ' From a table, the first column gives the ID and the second the name.
        Dim byTable As New Parameter(Of String)(<Parameter Name="St" Type="string" DropDownItemsTable="TST_Status" Value="C"/>)
        Assert.Equal({":", "N:New", "C:Closed"}, Items(byTable))
        Assert.Equal("Closed", byTable.FormattedValue)
        Dim byQuery As New Parameter(Of Integer)(<Parameter Name="P" Type="int" Value=<%= pid %>
                                                     DropDownItemsQuery="SELECT PartnersID, PartnerName FROM Partners WHERE PartnerName LIKE 'TST%'"/>)
        Assert.Equal({":", $"{pid}:TST Partner"}, Items(byQuery))
        Assert.Equal("TST Partner", byQuery.FormattedValue)
        Assert.Equal(PromptType.DropDown, byQuery.PromptType)

        Dim per As New Parameter(Of Date)(<Parameter Name="Per" Type="period"/>)
        per.SetValue(New Date(2024, 3, 1))
        per.SetValue2(New Date(2024, 3, 31))
        ' A period shows both dates in the current culture's short date format, joined by " - ".
        Assert.Equal(String.Format("{0:d} - {1:d}", New Date(2024, 3, 1), New Date(2024, 3, 31)), per.FormattedValue)

        Dim dims As New Parameter(Of JournalDetailAttributeCollection)(<Parameter Name="Dims" Type="dimensions"/>)
        ' Without a value, dimensions show as empty text.
        Assert.Equal("", dims.FormattedValue)
        ' The attribute and value pair shows as the attribute's name and the value's name.
        dims.Value = JournalDetailAttributeCollection.FromAttrKey("TST_DEP,TST-10")
        Assert.Equal("Department=Sales", dims.FormattedValue)

        ' Lookups chosen by the parameter's name (any case); an ID with no row shows itself.
        Dim cases = {("PartnerID", CObj(pid), $"TST Partner ({pid})", "ShowPartner"),
                     ("warehouseid", SeededData.WarehouseID, $"TST Store ({SeededData.WarehouseID})", "ShowWarehouse"),
                     ("EmployeeNo", 95001, "Ivan", "ShowEmployee"),
                     ("EmployeeNoFull", "95001", "Ivan Petrov (95001)", "ShowEmployee"),
                     ("AccountKey", "TST-411", "TST-411 - Customers", Nothing),
                     ("BankAccountIDFull", SeededData.BankID, $"{SeededData.BankID}. TST Bank (BGN), IBAN: BG80BNBG96611020345678", "ShowBankAccount"),
                     ("SalesOrderHeaderID", SeededData.OrderID, $"{SeededData.OrderID} - TST Partner - {New Date(2024, 3, 5):d}", "ShowSalesOrder"),
                     ("EntityGroupID", SeededData.GroupID, "TST Regions - North", "ShowEntityGroup"),
                     ("CompFolderID", SeededData.FolderID, "TST Root\Bolts", Nothing),
                     ("ComponentID", "tst-c1", "TST-C1 - Bolt M8", "ShowEntity"),
                     ("TST_DEP", "TST-10", "Sales", Nothing),
                     ("PartnerID", 95999999, "95999999", "ShowPartner")}
        ' Each tuple holds the parameter name, the value, the expected text and the expected
        ' Command, where Nothing means no command; the last case has no matching partner, so its
        ' ID shows itself.
        For Each c In cases
            ' Every case uses the same text-box prompt, so only the name in Item1 decides the
            ' lookup.
            Dim p As New Parameter(Of Object)("Prompt", PromptType.TextBox, c.Item1) With {.Value = c.Item2}
            ' The name is part of both strings so that a failure shows which case broke.
            Assert.Equal(c.Item1 & "=" & c.Item3 & "/" & c.Item4, c.Item1 & "=" & p.FormattedValue & "/" & p.Command)
        Next
    End Sub

    <Fact>
    Public Sub FooterComputeQueryTakesTheReportParameters()
        Dim h = SeededData.Seed()
        ' The parameters are numbered in list order: the period gives @PARAM0 and @PARAM1 for its
        ' two dates, the partner @PARAM2, and the dimensions table @PARAM3.
        Dim footer As New FooterCollection(
            <Footer><Columns>
                        <Column Label="Orders" Compute="SELECT COUNT(*) FROM SalesOrderHeader WHERE OrderDate BETWEEN @PARAM0 AND @PARAM1 AND PartnersID=@PARAM2"/>
                        <Column Label="Lines" Compute="SELECT COUNT(*) FROM GLJournalDetailAttr a JOIN @PARAM3 d ON d.AttrID=a.AttrID AND d.Value=a.Value"/>
                    </Columns></Footer>)
        Dim per As New Parameter(Of Date)(<Parameter Name="Per" Type="period"/>)
        per.SetValue(New Date(2024, 3, 1))
        per.SetValue2(New Date(2024, 3, 31))
        Dim partner As New Parameter(Of Integer)(<Parameter Name="PartnerID" Type="int" Value=<%= SeededData.PartnerID %>/>)
        ' A dimensions parameter goes as a table (exact.DimensionsTableType).
        Dim dims As New Parameter(Of JournalDetailAttributeCollection)(<Parameter Name="Dims" Type="dimensions"/>)
        dims.Value = JournalDetailAttributeCollection.FromAttrKey("TST_DEP,TST-20")
        Dim params As New List(Of Parameter) From {per, partner, dims}
        For Each f In footer
            ' No data table is passed, so the Compute columns depend only on the parameters.
            f.ComputeValue(Nothing, params)
        Next
        Assert.Equal({"2", "1"}, footer.Select(Function(f) f.FormattedValue).ToArray())
        ' Extending the period to the end of April counts one more seeded order, 3 in all.
        per.SetValue2(New Date(2024, 4, 30))
        footer(0).ComputeValue(Nothing, params)
        Assert.Equal("3", footer(0).FormattedValue)

        ' Orders written with literal dates compare as dates: the period's first day (ISO) and last day
        ' (month/day/year) are in it, the day before it is not.
        partner.Value = GetInt(h.ExecuteScalar("INSERT INTO Partners (PartnerName) VALUES ('TST Literal'); SELECT SCOPE_IDENTITY()"))
        ' The new partner keeps these three orders apart from the seeded ones, and the dates are
        ' written as literals.
        h.ExecuteNonQuery("INSERT INTO SalesOrderHeader (PartnersID, OrderDate) VALUES (@PARAM0, '2024-03-01'), (@PARAM0, '03/31/2024'), (@PARAM0, '2024-02-29')", partner.Value)
        per.SetValue2(New Date(2024, 3, 31))
        footer(0).ComputeValue(Nothing, params)
        ' Only 2024-03-01 and 03/31/2024 fall within March; 2024-02-29 is outside, hence 2.
        Assert.Equal("2", footer(0).FormattedValue)
    End Sub
End Class
