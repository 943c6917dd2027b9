Imports System.Data.SqlClient

Public Class SqlTextTests
    ''' <summary>
    ''' The filter is on table alias T, with field type Int32; the values become FieldValues in the
    ''' order given.
    ''' </summary>
    Private Shared Function Filter(condition As String, field As String, ParamArray values() As Object) As CommonRes.DFQFilter
        Dim f As New CommonRes.DFQFilter With {.Condition = condition, .TableName = "T", .FieldName = field, .FieldType = "Int32"}
        For Each v In values : f.FieldValues.Add(v) : Next
        Return f
    End Function

    <Fact>
    Public Sub FormulaBecomesSqlCondition()
        ' Here & becomes AND, | OR and ~ NOT, each padded with spaces. in() becomes IN with
        ' single-quoted literals, starts() becomes LIKE with %, and attrexists() becomes EXISTS on
        ' exact.ComponentAttr.
        Assert.Equal("c.Type IN ('A', 'B')  AND  c.Code LIKE 'AB%'  OR   NOT EXISTS (SELECT 1 FROM exact.ComponentAttr WHERE ComponentID=c.ID AND AttrID='COLOR')",
                     CommonRes.FormulaToSQL("in(c.Type, ""A"", ""B"") & starts(c.Code, ""AB"") | ~attrexists(""COLOR"")"))
        ' Commas inside quotes and nested calls stay inside their argument; starts on a column appends %.
        Assert.Equal("c.Name LIKE 'x, y%'  AND  c.X IN (max(1,2), 3)  AND  c.Code LIKE c.Prefix + '%'",
                     CommonRes.FormulaToSQL("starts(c.Name, ""x, y"") & in(c.X, max(1,2), 3) & starts(c.Code, c.Prefix)"))
        ' An attribute ID with a hyphen; the attribute's type is looked up in the database.
        TestServer.InitGlobalHelpers()
        ' With no such attribute in the database, the value is compared as it is, without the
        ' ParseFloat wrap that a number attribute gets.
        Assert.Equal("(SELECT TOP 1 Value FROM exact.ComponentAttr WHERE ComponentID=c.ID AND AttrID='NO-SUCH') > 2",
                     CommonRes.FormulaToSQL("attrvalue(""NO-SUCH"") > 2"))
    End Sub

    <Fact>
    Public Sub CrystalFormulaAndExtraJoins()
        ' {Orders.Date} becomes Orders.[Date], and "in [a to b]" becomes >= and <=. Dates are
        ' written month/day/year with the digits as given, strings are single-quoted, and the
        ' outer "and" is kept.
        Assert.Equal("(Orders.[Date] >=  '01/05/2024' and Orders.[Date] <= '02/15/2024' ) and Orders.[Cust] = 'AB'",
                     CommonRes.CrystalToSQL("({Orders.Date} in [date(2024,01,05) to date(2024,02,15)]) and {Orders.Cust} = ""AB"""))
        ' Unpadded arguments in date(2024,1,5) give '1/5/2024'.
        Assert.Equal("Orders.[Date] = '1/5/2024'", CommonRes.CrystalToSQL("{Orders.Date} = date(2024,1,5)"))
        Dim joinB = "SELECT * FROM A LEFT JOIN B ON A.x=B.x"
        ' ExtraSQL returns what the second text adds beyond the first, without the joining space.
        Assert.Equal("LEFT JOIN C ON C.y=A.y", CommonRes.ExtraSQL(joinB, joinB & " LEFT JOIN C ON C.y=A.y"))
        Assert.Equal("", CommonRes.ExtraSQL(joinB, joinB))
    End Sub

    <Fact>
    Public Sub WhereClauseTakesEachConditionAsParameters()
        Dim filters As New Collection, params As New Collection
        ' O'Neil goes as a parameter, so its quote needs no escaping.
        filters.Add(Filter("=", "Name", "O'Neil"))
        ' DBNull gives "is null" and takes no parameter, so the numbering continues at @PARAM2.
        filters.Add(Filter("=", "Note", DBNull.Value))
        filters.Add(Filter(">=", "Qty", 5))
        filters.Add(Filter("<=", "Qty", 50))
        filters.Add(Filter("Range", "Day", #1/1/2024#, #1/31/2024#))
        ' List gives one parameter per value; the ']' in the field name is doubled inside its
        ' brackets.
        filters.Add(Filter("List", "Grp]x", 1, 2, 3))
        Assert.Equal("T.[Name]=@PARAM1 AND T.[Note] is null AND T.[Qty]>=@PARAM2 AND T.[Qty]<=@PARAM3 AND T.[Day] BETWEEN @PARAM4 AND @PARAM5 AND T.[Grp]]x] in (@PARAM6,@PARAM7,@PARAM8)",
                     CommonRes.BuildWhereClause(filters, params))
        ' params receives eight values in clause order, without the DBNull.
        Assert.Equal(New Object() {"O'Neil", 5, 50, #1/1/2024#, #1/31/2024#, 1, 2, 3}, params.Cast(Of Object).ToArray())
        ' A range with one value gives no clause at all, and a query definition none either; the
        ' other filters stay.
        Dim bad As New Collection
        bad.Add(Filter("Range", "Day", 1))
        ' A Range with a single value gives an empty string.
        Assert.Equal("", CommonRes.BuildWhereClause(bad, New Collection))
        bad.Add(Filter("<=", "Qty", 5))
        bad.Add(Filter("Query_Def", "Qty"))
        bad.Add(Filter(">=", "Qty", 1))
        ' Query_Def adds nothing, and the numbering restarts at @PARAM1 for a new collection.
        Assert.Equal("T.[Qty]<=@PARAM1 AND T.[Qty]>=@PARAM2", CommonRes.BuildWhereClause(bad, New Collection))
    End Sub

    <Fact>
    Public Sub ValuesAndTypesForSql()
        ' Each ' is doubled and the whole value is quoted: it's 'x' becomes 'it''s ''x'''.
        Assert.Equal("'it''s ''x'''", CommonRes.ValidValue("it's 'x'", "String"))
        Assert.Equal("42", CommonRes.ValidValue(42, "Int32"))
        ' Boolean gives Nothing.
        Assert.Null(CommonRes.ValidValue(1, "Boolean"))
        Assert.Equal("'plain'", CommonRes.GetValidString("plain"))
        Assert.Equal(SqlDbType.BigInt, CommonRes.SystemToSQLType("Int64"))
        Assert.Equal(SqlDbType.Float, CommonRes.SystemToSQLType("Single"))
        Assert.Equal(SqlDbType.DateTime, CommonRes.SystemToSQLType("Date"))
        Assert.Equal(SqlDbType.VarChar, CommonRes.SystemToSQLType("Guid"))
        ' Empty text and the empty date go as NULL; GetForParam2 also sends a zero number as NULL.
        Assert.Equal(DBNull.Value, CommonRes.GetForParam(""))
        Assert.Equal(DBNull.Value, CommonRes.GetForParam(Date.MinValue))
        ' GetForParam passes a zero number unchanged.
        Assert.Equal(0, CommonRes.GetForParam(0))
        ' StringAsVarChar unwraps to its text.
        Assert.Equal("v", CommonRes.GetForParam(New StringAsVarChar("v")))
        Assert.Equal(DBNull.Value, CommonRes.GetForParam2(0.0))
        Assert.Equal(5, CommonRes.GetForParam2(5))
        ' The collection becomes a DataTable with the columns AttrID and Value, the shape the
        ' table-valued parameter query uses.
        Dim tvp = CType(CommonRes.GetForParam(New JournalDetailAttributeCollection()), DataTable)
        Assert.Equal("AttrID,Value", String.Join(",", tvp.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName)))
    End Sub

    <Fact>
    Public Sub AdapterGetsUpdateAndInsertCommands()
        Dim table As New DataTable("Items")
        table.Columns.Add("ID", GetType(Integer))
        table.Columns.Add("Name", GetType(String))
        Dim adapter As New SqlDataAdapter()
        ' An unopened connection is enough, since only the commands are built.
        Dim conn As New SqlConnection()
        CommonRes.SetUpdateCommands(adapter, table, "ID", conn, Nothing)
        ' Every column, ID included, is set by position, while the WHERE clause uses a separate
        ' @ORIGINAL_KEY.
        Assert.Equal("UPDATE Items SET [ID]=@PARAM0,[Name]=@PARAM1 WHERE [ID]=@ORIGINAL_KEY", adapter.UpdateCommand.CommandText)
        Dim key = adapter.UpdateCommand.Parameters("@ORIGINAL_KEY")
        ' @ORIGINAL_KEY reads the row's original version, so a changed ID still updates the record
        ' it came from.
        Assert.Equal(DataRowVersion.Original, key.SourceVersion)
        Assert.Equal(SqlDbType.Int, key.SqlDbType)
        Assert.Equal("INSERT INTO Items([ID],[Name]) VALUES (@PARAM0,@PARAM1)", adapter.InsertCommand.CommandText)
        ' Insert parameters map to the table's columns through SourceColumn.
        Assert.Equal("Name", adapter.InsertCommand.Parameters("@PARAM1").SourceColumn)
        ' Both commands use the connection passed in.
        Assert.Same(conn, adapter.InsertCommand.Connection)
    End Sub
End Class
