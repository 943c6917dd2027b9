Imports System.Configuration
Imports System.Data.SqlClient
Imports System.Reflection
Imports System.Security.Cryptography

''' <summary>
''' MSSqlHelper's queries, commands, saves, transactions, batches and cached queries, run on the SQL
''' Server stand-in through helpers built as a calling program builds them.
''' </summary>
Public Class SqlHelperTests
    ''' <summary>A fresh scratch table (its own name) with an identity key, in the global catalog.</summary>
    Private Shared Function Scratch(name As String) As MSSqlHelper
        Dim h = New MSSqlHelper(TestServer.ConnectionString())
        ' Each test passes its own table name, so the tables do not collide. IDENTITY(1,1) numbers
        ' the inserts 1, 2, 3 in order, which the save test relies on.
        h.ExecuteNonQuery($"CREATE TABLE {name} (ID int IDENTITY(1,1) PRIMARY KEY, Name nvarchar(50) NULL, Qty int NULL, Modified datetime NULL)")
        Return h
    End Function

    <Fact>
    Public Sub QueriesAndCommandsThroughEveryConstructor()
        Dim h = Scratch("SqlJobs20")
        ' The affected row count is returned; the values bind to @PARAM0 and @PARAM1 by position.
        Assert.Equal(1, h.ExecuteNonQuery("INSERT INTO SqlJobs20 (Name, Qty) VALUES (@PARAM0, @PARAM1)", "a", 5))
        h.ExecuteNonQuery("INSERT INTO SqlJobs20 (Name, Qty) VALUES (@PARAM0, @PARAM1)", "b", 7)
        ' Empty text goes as NULL.
        h.ExecuteNonQuery("INSERT INTO SqlJobs20 (Name, Qty) VALUES (@PARAM0, @PARAM1)", "", 9)
        Assert.Equal(7, h.ExecuteScalar("SELECT Qty FROM SqlJobs20 WHERE Name=@PARAM0", "b"))
        ' The empty Name was stored as NULL, so only IS NULL finds Qty 9.
        Assert.Equal(9, h.ExecuteScalar("SELECT Qty FROM SqlJobs20 WHERE Name IS NULL"))
        ' A TelvaRaSqlParameter named "nm" binds to @nm.
        Assert.Equal(5, h.ExecuteScalar("SELECT Qty FROM SqlJobs20 WHERE Name=@nm", New TelvaRaSqlParameter("nm", "a")))
        ' StringAsVarChar with length 3 cuts "abcdef" down to "abc".
        Assert.Equal("abc", h.ExecuteScalar("SELECT @PARAM0", New StringAsVarChar("abcdef", 3)))
        ' This command runs on the helper's connection. Qty<8 matches a (5) and b (7) but not the
        ' NULL-named row (9), so 2 rows become 6 and 8.
        Dim cmd As New SqlCommand("UPDATE SqlJobs20 SET Qty=Qty+1 WHERE Qty<@q", h.Connection)
        cmd.Parameters.AddWithValue("@q", 8)
        Assert.Equal(2, h.ExecuteNonQuery(cmd))
        ' A value of 0 stays 0 rather than becoming NULL.
        h.AddParameter(cmd, "@zero", SqlDbType.Int, 0, ParameterDirection.Input, 0)
        Assert.Equal(0, cmd.Parameters("@zero").Value)

        Dim dims As New JournalDetailAttributeCollection
        dims.AddNew("DEP", "Dept", "D1", "", "", False, 1)
        dims.AddNew("PRJ", "Project", "P7", "", "", False, 1)
        ' The collection goes in as a table-valued parameter, which is why the query selects FROM
        ' @PARAM0.
        Assert.Equal("P7", h.ExecuteScalar("SELECT Value FROM @PARAM0 WHERE AttrID=@PARAM1", dims, "PRJ"))

        ' After the update, Qty<9 matches a (6) and b (8); the NULL-named row holds 9.
        Dim dt = h.LoadDataTable("SELECT Name, Qty FROM SqlJobs20 WHERE Qty<@PARAM0 ORDER BY Qty", False, 9)
        Assert.Equal({"a", "b"}, dt.Rows.Cast(Of DataRow).Select(Function(r) r("Name")))
        Dim filled As New DataTable
        h.FillDataTable(filled, "SELECT * FROM SqlJobs20 WHERE Name=@PARAM0", True, "b")
        ' With True, the filled table also gets ID as its primary key; b now holds 8.
        Assert.Equal(8, filled.Rows(0)("Qty"))
        Assert.Equal("ID", filled.PrimaryKey.Single().ColumnName)
        ' The plain form re-runs the last select into the table.
        h.FillDataTable(filled)
        ' The re-run leaves one row, not two.
        Assert.Equal(1, filled.Rows.Count)
        Dim ds As New DataSet
        ' Qty=6 is row a after its +1.
        h.FillDataSet(ds, "SELECT Name FROM SqlJobs20 WHERE Qty=@PARAM0", False, 6)
        Assert.Equal("a", ds.Tables(0).Rows(0)(0))
        Dim shape As New DataTable
        h.FillSchema(shape, "SELECT * FROM SqlJobs20")
        ' The identity arrives with seed and step -1, so new rows get negative IDs that cannot
        ' clash with server IDs.
        Assert.Equal({True, -1L, -1L}, {shape.Columns("ID").AutoIncrement, shape.Columns("ID").AutoIncrementSeed, shape.Columns("ID").AutoIncrementStep})
        Assert.Equal(0, shape.Rows.Count)

        ' The other constructors and the global helpers reach the same catalog or their own.
        Dim b As New SqlConnectionStringBuilder(TestServer.ConnectionString())
        ' The server, catalog, user and password are given separately here.
        Using h2 As New MSSqlHelper(b.DataSource, b.InitialCatalog, b.UserID, b.Password)
            Assert.Equal(3, h2.ExecuteScalar("SELECT COUNT(*) FROM SqlJobs20"))
        End Using
        Using h3 As New MSSqlHelper(New SqlConnection(TestServer.ConnectionString()))
            Assert.Equal(3, h3.ExecuteScalar("SELECT COUNT(*) FROM SqlJobs20"))
        End Using
        TestServer.InitGlobalHelpers()
        Assert.Equal(3, MSSqlHelper.GlobalMSSqlHelper.ExecuteScalar("SELECT COUNT(*) FROM SqlJobs20"))
        ' The user-database helper points at another catalog, where SqlJobs20 does not exist.
        Assert.Equal(0, MSSqlHelper.UserDbGlobalMSSqlHelper.ExecuteScalar("SELECT COUNT(*) FROM INFORMATION_SCHEMA.TABLES WHERE TABLE_NAME='SqlJobs20'"))
    End Sub

    <Fact>
    Public Sub EncryptedPasswordFromStringAndFromConfiguration()
        Dim b As New SqlConnectionStringBuilder(TestServer.ConnectionString())
        ' The password is DPAPI-protected bytes written as hyphenated hex; the helper must recover
        ' "se-cret" from it.
        b.Password = BitConverter.ToString(ProtectedData.Protect(Text.Encoding.UTF8.GetBytes("se-cret"), Nothing, DataProtectionScope.LocalMachine))
        Using h As New MSSqlHelper(b.ConnectionString)
            ' The connection string carries the recovered password, and SELECT 1 shows that the
            ' login works.
            Assert.Equal("se-cret", New SqlConnectionStringBuilder(h.Connection.ConnectionString).Password)
            Assert.Equal(1, h.ExecuteScalar("SELECT 1"))
        End Using

        ' Mono reads the app config once; the test adds the host's connection setting there for the duration.
        Dim system = GetType(ConfigurationManager).GetField("configSystem", BindingFlags.NonPublic Or BindingFlags.Static).GetValue(Nothing)
        ' Reflection reaches the private configSystem and its Configuration to get the live
        ' AppSettings collection.
        Dim settings = CType(system.GetType().GetProperty("Configuration", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(system), Configuration).AppSettings.Settings
        ' CreateInstance reads its connection string from this key.
        settings.Add("Conn.ConnectionString", b.ConnectionString)
        Try
            Using h = MSSqlHelper.CreateInstance()
                Assert.Equal("se-cret", New SqlConnectionStringBuilder(h.Connection.ConnectionString).Password)
                Assert.Equal(1, h.ExecuteScalar("SELECT 1"))
            End Using
        Finally
            ' The key is removed in Finally so it cannot affect other tests.
            settings.Remove("Conn.ConnectionString")
        End Try
    End Sub

    <Fact>
    Public Sub UpdateSavesInsertsUpdatesAndDeletes()
        Dim h = Scratch("SqlJobs21")
        For Each n In {"keep", "edit", "drop"}
            h.ExecuteNonQuery("INSERT INTO SqlJobs21 (Name, Qty) VALUES (@PARAM0, 1)", n)
        Next
        Dim dt = h.LoadDataTable("SELECT * FROM SqlJobs21 ORDER BY ID", True)
        dt.TableName = "SqlJobs21"
        ' ID is left as Nothing, and the table assigns a negative temporary ID.
        Dim added = dt.Rows.Add(Nothing, "new", 2)
        Assert.True(added("ID") < 0)
        dt.Rows(1)("Qty") = 5
        dt.Rows(2).Delete()
        h.Update(dt)
        ' After the save, the row holds the server's identity, 4, following rows 1 to 3; the
        ' deleted row's 3 is not reused.
        Assert.Equal(4, added("ID"))
        ' keep is unchanged, edit now holds 5, drop is gone and new has been added.
        Assert.Equal("keep|1,edit|5,new|2", String.Join(",", h.LoadDataTable("SELECT Name, Qty FROM SqlJobs21 ORDER BY ID", False).Rows.Cast(Of DataRow).Select(Function(r) r(0) & "|" & r(1))))

        ' Only the rows handed over are saved.
        Dim other = dt.Rows.Add(Nothing, "other", 3)
        dt.Rows(0)("Qty") = 9
        ' Only "other" is saved, with ID 5. keep's pending Qty of 9 stays unsaved, so the server
        ' still reads 1.
        h.Update({other})
        Assert.Equal(5, other("ID"))
        Assert.Equal(1, h.ExecuteScalar("SELECT Qty FROM SqlJobs21 WHERE Name='keep'"))
    End Sub

    <Fact>
    Public Sub TransactionsAndBatches()
        Dim h = Scratch("SqlJobs22")
        h.BeginTransaction()
        h.ExecuteNonQuery("INSERT INTO SqlJobs22 (Name, Qty) VALUES (@PARAM0, 1)", "gone")
        ' A command inside the transaction sees its own uncommitted row.
        Assert.Equal(1, h.ExecuteScalar("SELECT COUNT(*) FROM SqlJobs22"))
        h.RollbackTransaction()
        Assert.Equal(0, h.ExecuteScalar("SELECT COUNT(*) FROM SqlJobs22"))
        h.BeginTransaction()
        h.ExecuteNonQuery("INSERT INTO SqlJobs22 (Name, Qty) VALUES (@PARAM0, 4)", "x")
        h.ExecuteNonQuery("INSERT INTO SqlJobs22 (Name, Qty) VALUES (@PARAM0, 6)", "y")
        h.CommitTransaction()
        Assert.Equal(2, h.ExecuteScalar("SELECT COUNT(*) FROM SqlJobs22"))

        h.BeginBatch()
        ' The second argument is a reference handed back with the result; the values after it are
        ' the parameters.
        h.AddBatchCommand("SELECT Qty FROM SqlJobs22 WHERE Name=@PARAM0", "first", "x")
        h.AddBatchCommand("SELECT Qty FROM SqlJobs22 WHERE Name=@PARAM0", "none", "nobody")
        h.AddBatchCommand("SELECT Qty * @PARAM1 FROM SqlJobs22 WHERE Name=@PARAM0", "third", "y", 10)
        Dim got As New List(Of String)
        ' The callback receives each reference with its scalar result. "none" finds no row and
        ' makes no call, leaving x's 4 and y's 6*10=60.
        h.ExecteBatch(Sub(ref, v) got.Add(ref & "=" & v))
        Assert.Equal({"first=4", "third=60"}, got)

        Dim rows As New DataTable
        rows.Columns.Add("Name") : rows.Columns.Add("Qty", GetType(Integer))
        For Each n In {"y", "x"}
            ' Here each reference is a new DataRow, and the form of ExecteBatch that takes a
            ' column name writes each result into that column of its row: 6 for y and 4 for x.
            h.AddBatchCommand("SELECT Qty FROM SqlJobs22 WHERE Name=@PARAM0", rows.Rows.Add(n), n)
        Next
        h.ExecteBatch("Qty")
        Assert.Equal({6, 4}, rows.Rows.Cast(Of DataRow).Select(Function(r) r("Qty")))
    End Sub

    <Fact>
    Public Sub CachedQueriesUntilTimeoutOrStale()
        Dim h = Scratch("SqlJobs23")
        TestServer.InitGlobalHelpers()
        h.ExecuteNonQuery("INSERT INTO SqlJobs23 (Name, Qty, Modified) VALUES ('a', 1, @PARAM0)", Date.Now.AddDays(-1))
        Const sql = "SELECT Qty FROM SqlJobs23 WHERE Name=@PARAM0"
        Dim qty = Function(dt As DataTable) dt.Rows(0)("Qty")
        ' The 1 is a lifetime: the result is kept for about a second.
        Assert.Equal(1, qty(h.LoadDataTableFromCache(sql, 1, "a")))
        h.ExecuteNonQuery("UPDATE SqlJobs23 SET Qty=2")
        ' It still reads 1 after the update because it is served from the cache.
        Assert.Equal(1, qty(h.LoadDataTableFromCache(sql, 1, "a")))
        ' 1.1 s outlasts the one-second lifetime, so the next call queries again and reads 2.
        Threading.Thread.Sleep(1100)
        Assert.Equal(2, qty(h.LoadDataTableFromCache(sql, 1, "a")))

        ' While this check returns 1, the cached table is kept; it returns 0 once some row's
        ' Modified is later than @PARAM0.
        Const valid = "SELECT CASE WHEN EXISTS (SELECT * FROM SqlJobs23 WHERE Modified > @PARAM0) THEN 0 ELSE 1 END"
        ' A different text from sql, so this entry starts uncached rather than reusing the timed
        ' one.
        Dim vsql = sql & " AND Qty>0"
        Assert.Equal(2, qty(h.LoadDataTableFromCache(vsql, valid, "a")))
        h.ExecuteNonQuery("UPDATE SqlJobs23 SET Qty=3")
        ' Qty changed but Modified did not, so the check keeps the cached 2.
        Assert.Equal(2, qty(h.LoadDataTableFromCache(vsql, valid, "a")))
        h.ExecuteNonQuery("UPDATE SqlJobs23 SET Qty=4, Modified=@PARAM0", Date.Now.AddSeconds(1))
        ' Modified set one second ahead makes the check return 0, so the entry is reloaded and
        ' reads 4.
        Assert.Equal(4, qty(h.LoadDataTableFromCache(vsql, valid, "a")))
    End Sub

    <Fact>
    Public Sub ErrorsReachTheCallerAndLeaveTheConnectionAsFound()
        Dim h = Scratch("SqlJobsErr")
        ' The SqlException from the server reaches the caller unwrapped.
        Dim ex = Assert.Throws(Of SqlException)(Function() h.ExecuteScalar("SELECT Nope FROM SqlJobsErr"))
        Assert.Contains("Nope", ex.Message)
        ' The helper opened the connection for the call and closes it again after the failure.
        Assert.Equal(ConnectionState.Closed, h.Connection.State)
        ' A failed batch is dropped, not run again with the next one.
        h.AddBatchCommand("SELECT Nope FROM SqlJobsErr", "bad")
        ' The callback never runs here; the lambda only returns.
        Assert.Throws(Of SqlException)(Sub() h.ExecteBatch(Sub(r, v) Return))
        Dim refs As New List(Of Object)
        h.AddBatchCommand("SELECT 1", "ok")
        h.ExecteBatch(Sub(r, v) refs.Add(r))
        ' Only "ok" comes back, so the failed "bad" command was not queued again.
        Assert.Equal({"ok"}, refs)
        ' Inside a transaction a failed command leaves it open; the rollback undoes what came before.
        h.BeginTransaction()
        h.ExecuteNonQuery("INSERT INTO SqlJobsErr (Name) VALUES ('t')")
        Assert.Throws(Of SqlException)(Function() h.ExecuteNonQuery("INSERT INTO Nowhere (x) VALUES (1)"))
        ' The connection stays open after the error, ready for the rollback.
        Assert.Equal(ConnectionState.Open, h.Connection.State)
        h.RollbackTransaction()
        Assert.Equal(ConnectionState.Closed, h.Connection.State)
        ' The "t" row inserted before the failure is gone as well.
        Assert.Equal(0, h.ExecuteScalar("SELECT COUNT(*) FROM SqlJobsErr"))
    End Sub
End Class
