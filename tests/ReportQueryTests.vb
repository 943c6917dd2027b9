Imports System.Data.SqlClient

Public Class ReportQueryTests
    <Fact>
    Public Sub FormulaWithAttrValueSelectsComponents()
        Dim h = SeededData.Seed()
        ' A number attribute is compared through exact.ParseFloat ("3,5" is 3.5), a text one as it is.
        Dim where = FormulaToSQL("attrvalue(""TST_LEN"")>2.5 & attrvalue(""TST_COL"")=""red""")
        ' The translator pads its operators with two spaces, so the actual text is compared after
        ' each double space becomes one; a number attribute is wrapped in exact.ParseFloat and a
        ' text attribute is compared directly.
        Assert.Equal("exact.ParseFloat((SELECT TOP 1 Value FROM exact.ComponentAttr WHERE ComponentID=c.ID AND AttrID='TST_LEN'))>2.5 AND " &
                     "(SELECT TOP 1 Value FROM exact.ComponentAttr WHERE ComponentID=c.ID AND AttrID='TST_COL')='red'", where.Replace("  ", " "))
        ' The LIKE 'TST-%' filter limits the query to the seeded components, so other rows in the
        ' shared catalog cannot change the result.
        Dim found = h.LoadDataTable($"SELECT c.ID FROM exact.Component c WHERE c.ID LIKE 'TST-%' AND {where} ORDER BY c.ID", False)
        Assert.Equal({"TST-C1"}, found.Rows.Cast(Of DataRow).Select(Function(r) CStr(r(0))).ToArray())
        ' Here '|' becomes OR and '~' becomes NOT. The condition is length at least 10 or colour
        ' not red, which only TST-C2 meets.
        found = h.LoadDataTable($"SELECT c.ID FROM exact.Component c WHERE c.ID LIKE 'TST-%' AND {FormulaToSQL("attrvalue(""TST_LEN"")>=10 | ~attrvalue(""TST_COL"")=""red""")} ORDER BY c.ID", False)
        Assert.Equal({"TST-C2"}, found.Rows.Cast(Of DataRow).Select(Function(r) CStr(r(0))).ToArray())
    End Sub

    <Fact>
    Public Sub ReportCheckQueryCountsAgainstMaxRecords()
        ' Seed is called for its rows; the helper it returns is not needed here.
        SeededData.Seed()
        ' A Crystal-style range with the seeded partner at both ends, so only that partner's
        ' orders are counted. The doubled braces in the interpolated string give literal braces.
        Dim range = $"({{T.PartnersID}} in [{SeededData.PartnerID} to {SeededData.PartnerID}])"
        ' The caller owns this connection; the last assertion checks that four ReportCheckQuery
        ' calls leave it closed.
        Using conn As New SqlConnection(TestServer.ConnectionString())
            ' ReportCheckQuery sets this flag on each call: True after the count within the limit
            ' and False after the -2 result.
            Dim suppress As Boolean
            ' The TST-none code gives -1, a result distinct from both a row count and the
            ' over-limit -2.
            Assert.Equal(-1, ReportCheckQuery("TST-none", range, suppress, conn))
            ' The stored query has a WHERE, so the formula is joined with AND; 3 orders are within 5.
            Assert.Equal(3, ReportCheckQuery("TST-under", range, suppress, conn))
            Assert.True(suppress)
            ' Without WHERE the formula comes after one; 3 orders are over 2.
            Assert.Equal(-2, ReportCheckQuery("TST-over", range, suppress, conn))
            Assert.False(suppress)
            ' A date literal in the stored query, month/day/year as SQL Server's default language reads
            ' it: 2 of the 3 orders are from 10 March 2024 on.
            Assert.Equal(2, ReportCheckQuery("TST-date", range, suppress, conn))
            Assert.Equal(ConnectionState.Closed, conn.State)
        End Using
    End Sub

    <Fact>
    Public Sub FileLookUpAndSqlFuncOnTheCallersConnection()
        SeededData.Seed()
        ' afFileLookUp fills this ByRef target with the requested column's value.
        Dim name As String = Nothing
        Assert.True(afFileLookUp("Partners", name, "PartnerName", "PartnersID", SeededData.PartnerID))
        Assert.Equal("TST Partner", name)
        Dim orderDate As Date
        ' The target's type decides what comes back: here a Date read from OrderDate.
        Assert.True(afFileLookUp("SalesOrderHeader", orderDate, "OrderDate", "SalesOrderHeaderID", SeededData.OrderID))
        Assert.Equal(New Date(2024, 3, 5), orderDate)
        Dim row As Object = Nothing
        ' With two comma-separated columns, the Object target receives a row indexed by column
        ' name.
        Assert.True(afFileLookUp("BankAccounts", row, "BankName,Currency", "BankAccountID", SeededData.BankID))
        Assert.Equal("TST Bank/BGN", row("BankName") & "/" & row("Currency"))
        ' For an ID no partner has, the lookup returns False and resets the string to empty, so
        ' the earlier "TST Partner" does not survive.
        Assert.False(afFileLookUp("Partners", name, "PartnerName", "PartnersID", 95999999))
        Assert.Equal("", name)

        ' ExternalFunc.Conn is shared state. It is saved here and restored in Finally, so other
        ' code sees its old value.
        Dim oldConn = ExternalFunc.Conn
        Try
            ExternalFunc.Conn = New SqlConnection(TestServer.ConnectionString())
            ' The parameters travel in a VB Collection and are matched by name against @id in the
            ' text.
            Dim args As New Collection From {New SqlParameter("@id", SeededData.PartnerID)}
            Assert.Equal("TST Partner", ExecuteSqlFunc("SELECT PartnerName FROM Partners WHERE PartnersID=@id", args))
            ' With no transaction set, ExecuteSqlFunc hands the connection back closed.
            Assert.Equal(ConnectionState.Closed, ExternalFunc.Conn.State)
            ' Inside the caller's transaction: the write is seen by the next call and rolled back with it.
            ExternalFunc.Conn.Open()
            ' While CurrentTransaction is set, the calls run on the open connection inside that
            ' transaction.
            ExternalFunc.CurrentTransaction = ExternalFunc.Conn.BeginTransaction()
            ExecuteSqlFunc("UPDATE Partners SET PartnerName='TST Renamed' WHERE PartnersID=@id", New Collection From {New SqlParameter("@id", SeededData.PartnerID)})
            Assert.Equal("TST Renamed", ExecuteSqlFunc("SELECT PartnerName FROM Partners WHERE PartnersID=@id", New Collection From {New SqlParameter("@id", SeededData.PartnerID)}))
            ' The connection stays open here, unlike the closed state after the first call.
            Assert.Equal(ConnectionState.Open, ExternalFunc.Conn.State)
            ExternalFunc.CurrentTransaction.Rollback()
            ' This is cleared so the next call runs outside the finished transaction, where the
            ' rollback has restored the original name.
            ExternalFunc.CurrentTransaction = Nothing
            Assert.Equal("TST Partner", ExecuteSqlFunc("SELECT PartnerName FROM Partners WHERE PartnersID=@id", New Collection From {New SqlParameter("@id", SeededData.PartnerID)}))
        Finally
            ' This is repeated in Finally so that a failed assertion in the middle of the
            ' transaction still leaves none behind before the old connection is restored.
            ExternalFunc.CurrentTransaction = Nothing
            ExternalFunc.Conn.Close()
            ExternalFunc.Conn = oldConn
        End Try
    End Sub
End Class
