Imports System.Data.Odbc

''' <summary>OdbcHelper and FoxProHelper through unixODBC and FreeTDS's driver, against the SQL Server stand-in.</summary>
Public Class OdbcHelperTests
    ''' <summary>A DSN-less ODBC string naming FreeTDS's registered driver, pointed at the stand-in's port.</summary>
    Private Shared Function OdbcString() As String
        ' Splitting on both comma and semicolon makes the second piece the text after the first
        ' comma, which is the port of a Server=host,port entry.
        Dim port = TestServer.ConnectionString("OdbcJobs").Split(","c, ";"c)(1)
        ' The doubled braces in the interpolated string give the literal {FreeTDS}.
        Return $"Driver={{FreeTDS}};Server=127.0.0.1;Port={port};Database=OdbcJobs;UID=tester;PWD=secret;TDS_Version=7.3"
    End Function

    ''' <summary>The same calls for either helper (late bound: FillDataSet is outside IDbHelper).</summary>
    Private Shared Sub Exercise(h As Object, table As String)
        ' Each call gets its own table name, so the several runs against the same server don't
        ' collide.
        h.ExecuteNonQuery($"CREATE TABLE {table} (ID int IDENTITY(1,1) PRIMARY KEY, Name nvarchar(40) NOT NULL, Qty int NULL)")
        ' ODBC binds ? markers by position, filled in order from the trailing arguments.
        Assert.Equal(1, h.ExecuteNonQuery($"INSERT INTO {table} (Name, Qty) VALUES (?, ?)", "a", 1))
        Dim cmd As IDbCommand = h.Connection.CreateCommand()
        cmd.CommandText = $"INSERT INTO {table} (Name, Qty) VALUES (?, ?)"
        ' The name "?" is only a placeholder because binding is by position; the size 40 matches
        ' the nvarchar(40) column.
        h.AddParameter(cmd, "?", DbType.String, 40, ParameterDirection.Input, "b")
        h.AddParameter(cmd, "?", DbType.Int32, 0, ParameterDirection.Input, 2)
        Assert.Equal(1, h.ExecuteNonQuery(cmd))
        ' 1 + 2 = 3.
        Assert.Equal(3, h.ExecuteScalar($"SELECT SUM(Qty) FROM {table} WHERE Name IN (?, ?)", "a", "b"))

        ' True asks for key information, so the primary key is set and Update can address rows by
        ' ID.
        Dim dt As DataTable = h.LoadDataTable($"SELECT ID, Name, Qty FROM {table}", True)
        Assert.Equal(2, dt.Rows.Count)
        Assert.Equal("ID", dt.PrimaryKey.Single().ColumnName)
        ' ID is left to the server; after Update this row carries the identity the server
        ' assigned.
        Dim added = dt.Rows.Add(Nothing, "c", 3)
        dt.Select("Name = 'a'")(0)("Qty") = 10
        dt.Select("Name = 'b'")(0).Delete()
        ' One Update sends the insert, the change of a to 10 and the delete of b, leaving a 10 + c
        ' 3 = 13.
        h.Update(dt)
        Dim newId = CInt(added("ID"))
        Assert.True(newId > 0)
        Assert.Equal("c", h.ExecuteScalar($"SELECT Name FROM {table} WHERE ID = ?", newId))
        Assert.Equal(13, h.ExecuteScalar($"SELECT SUM(Qty) FROM {table}"))

        Dim again As New DataTable
        ' Only a, with Qty 10, passes Qty > 5.
        h.FillDataTable(again, $"SELECT ID, Name, Qty FROM {table} WHERE Qty > ?", True, 5)
        again.Rows(0)("Qty") = 20
        Dim other = again.Rows.Add(Nothing, "d", 4)
        ' Only the two given rows are sent: the change to a and the new row d.
        h.Update(New DataRow() {again.Rows(0), other})
        Assert.True(CInt(other("ID")) > newId)
        Dim refreshed As New DataTable
        ' Without a query, the last query runs again with its parameter, so only a (20) comes back
        ' and d (4) is left out.
        h.FillDataTable(refreshed)
        Assert.Equal(20, refreshed.Rows.Cast(Of DataRow).Single()("Qty"))

        Dim ds As New DataSet
        h.FillDataSet(ds, $"SELECT ID, Name FROM {table} WHERE Qty = ?", True, 20)
        Assert.Equal("a", ds.Tables(0).Rows.Cast(Of DataRow).Single()("Name"))
        Dim schema As New DataTable
        h.FillSchema(schema, $"SELECT ID, Name, Qty FROM {table}")
        Assert.Equal(0, schema.Rows.Count)
        ' The schema-only fill returns no rows, and the identity column seeds at -1, below any ID
        ' the server assigns.
        Assert.Equal(-1L, schema.Columns("ID").AutoIncrementSeed)
        Assert.True(schema.Columns("ID").AutoIncrement)

        h.BeginTransaction()
        h.ExecuteNonQuery($"UPDATE {table} SET Qty = ? WHERE Name = ?", 7, "c")
        h.CommitTransaction()
        h.BeginTransaction()
        h.ExecuteNonQuery($"DELETE FROM {table}")
        h.RollbackTransaction()
        ' The commit kept c at 7 and the rollback undid the delete: 20 + 7 + 4 = 31.
        Assert.Equal(31, h.ExecuteScalar($"SELECT SUM(Qty) FROM {table}"))
    End Sub

    <Fact>
    Public Sub OdbcHelperFromStringAndConnection()
        ' The first helper is built from a connection string, the second on an existing
        ' OdbcConnection.
        Using h As New OdbcHelper(OdbcString())
            Exercise(h, "OdbcFromString")
        End Using
        Using conn As New OdbcConnection(OdbcString()), h As New OdbcHelper(conn)
            Exercise(h, "OdbcOnConnection")
        End Using
    End Sub

    <Fact>
    Public Sub FoxProHelperOnAnOdbcConnection()
        Using conn As New OdbcConnection(OdbcString())
            ' The global helper is disposed before a second helper is built on the same
            ' connection.
            FoxProHelper.InitGlobalFoxProHelper(conn)
            Exercise(FoxProHelper.GlobalFoxProHelper, "FoxProGlobal")
            FoxProHelper.DisposeGlobalOdbcHelper()
            Using h As New FoxProHelper(conn)
                Exercise(h, "FoxProOnConnection")
            End Using
        End Using
        Using h As New FoxProHelper(OdbcString())
            Exercise(h, "FoxProFromString")
        End Using
    End Sub

    ''' <summary>AddParameter sends 0 and DBNull as given; a save carries a varbinary column (both helpers).</summary>
    <Fact>
    Public Sub ZeroNullAndBinaryValuesReachTheServer()
        Using conn As New OdbcConnection(OdbcString())
            ' Both helpers share one connection, and the type name in the table name keeps their
            ' tables apart.
            For Each h As Object In {New OdbcHelper(conn), New FoxProHelper(conn)}
                Dim table = "OdbcBin" & h.GetType().Name
                h.ExecuteNonQuery($"CREATE TABLE {table} (ID int IDENTITY(1,1) PRIMARY KEY, Qty int NULL, Bin varbinary(50) NULL)")
                Dim cmd As IDbCommand = h.Connection.CreateCommand()
                cmd.CommandText = $"INSERT INTO {table} (Qty, Bin) VALUES (?, ?)"
                ' Zero and DBNull must reach the server as given, which the COUNT query below
                ' checks.
                h.AddParameter(cmd, "?", DbType.Int32, 0, ParameterDirection.Input, 0)
                h.AddParameter(cmd, "?", DbType.Binary, 0, ParameterDirection.Input, DBNull.Value)
                Assert.Equal(1, h.ExecuteNonQuery(cmd))
                Assert.Equal(1, h.ExecuteScalar($"SELECT COUNT(*) FROM {table} WHERE Qty = 0 AND Bin IS NULL"))
                Dim dt As DataTable = h.LoadDataTable($"SELECT ID, Qty, Bin FROM {table}", True)
                dt.Rows.Add(Nothing, 1, New Byte() {1, 2, 3})
                h.Update(dt)
                Assert.Equal(New Byte() {1, 2, 3}, h.ExecuteScalar($"SELECT Bin FROM {table} WHERE Qty = ?", 1))
                ' Each helper is disposed inside the loop, before the Using block disposes the
                ' shared connection.
                h.Dispose()
            Next
        End Using
    End Sub
End Class
