' Schema checks and audit stamps, against the SQL Server stand-in.
Public Class SchemaAuditTests
    <Fact>
    Public Sub SchemaChecksAndAuditStamps()
        ' This also sets the global helpers before the unqualified schema calls below.
        Dim db = TestServer.InitGlobalHelpers()
        db.ExecuteNonQuery("CREATE TABLE P5Audit (ID int NOT NULL PRIMARY KEY, Name nvarchar(50) NULL)")
        db.ExecuteNonQuery("INSERT INTO P5Audit (ID, Name) VALUES (1, 'a')")
        ' Row 2 is never stamped, so it shows that only the key passed gets audit values.
        db.ExecuteNonQuery("INSERT INTO P5Audit (ID, Name) VALUES (2, 'b')")
        Assert.True(TableExists("P5Audit"))
        Assert.False(TableExists("P5Nope"))
        Assert.True(ColumnExists("P5Audit", "Name"))
        Assert.False(ColumnExists("P5Audit", "Qty"))
        Assert.True(ProcedureExists("MaintainTableCounters"))
        ' ProcedureExists matches procedures only; a table's name gives False.
        Assert.False(ProcedureExists("P5Audit"))
        CreateColumn("P5Audit", "Qty", "INT")
        Assert.True(ColumnExists("P5Audit", "Qty"))

        ' The first stamp adds the four audit columns; a later one by another user changes only LastEdit*.
        CurrentUser = New TelvaRaUser With {.EmployeeID = 5001}
        UpdateTableLocalLog("P5Audit", "ID", 1)
        For Each col In {"CreatedBy", "CreatedOn", "LastEditBy", "LastEditOn"}
            Assert.True(ColumnExists("P5Audit", col), col)
        Next
        CurrentUser = New TelvaRaUser With {.EmployeeID = 5002}
        ' The second stamp, by 5002, must keep CreatedBy at 5001.
        UpdateTableLocalLog("P5Audit", "ID", 1)
        Dim row = db.LoadDataTable("SELECT * FROM P5Audit WHERE ID=1", False).Rows(0)
        Assert.Equal(5001, row("CreatedBy"))
        Assert.Equal(5002, row("LastEditBy"))
        ' CreatedOn is compared as a date with today; LastEditOn must be within a minute of the
        ' server clock.
        Assert.Equal(Date.Today, CDate(row("CreatedOn")))
        Assert.True(Math.Abs((CDate(row("LastEditOn")) - GetServerDate()).TotalMinutes) < 1)
        Assert.True(db.LoadDataTable("SELECT * FROM P5Audit WHERE ID=2", False).Rows(0).IsNull("CreatedBy"))
    End Sub
End Class
