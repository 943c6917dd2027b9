Imports System.Data.SqlClient

' Table counters and database logging, against the SQL Server stand-in.
Public Class CounterAndLogTests
    <Fact>
    Public Sub CountersAreHandedOutAndGivenBack()
        TestServer.InitGlobalHelpers().ExecuteNonQuery("INSERT INTO TableCounters (txtOwnerTable, txtCounterName, intCurrentValue) VALUES ('P5Orders', 'No', 10)")
        Using conn = TestServer.OpenConnection()
            ' Each call raises the counter by one and returns the new value, so the seeded 10
            ' gives 11, then 12.
            Assert.Equal(11, GetTableCounter("P5Orders", conn, Nothing))
            Assert.Equal(12, GetTableCounter("P5Orders", conn, Nothing))
            ' The last number given back steps the counter back; an older one is handed out first.
            ReturnTableCounter(12, "P5Orders", "No", conn, Nothing)
            ' Returning 12 stepped the counter back to 11, so 12 is handed out again.
            Assert.Equal(12, GetTableCounter("P5Orders", conn, Nothing))
            Dim tran = conn.BeginTransaction()
            ReturnTableCounter(5, "P5Orders", "No", conn, tran)
            ' Inside the transaction, the returned 5 is reused before any new number is made.
            Assert.Equal(5, GetTableCounter("P5Orders", conn, tran))
            tran.Commit()
            ' After the commit, the counter stands at 12 and 5 is used up, so the next number is
            ' 13.
            Assert.Equal(13, GetTableCounter("P5Orders", conn, Nothing))
        End Using
    End Sub

    <Fact>
    Public Sub LogsGoToTheirTables()
        Dim db = TestServer.InitGlobalHelpers()
        ' CurrentUser supplies the EmployeeID and the ChangedBy name that the log calls below
        ' write.
        CurrentUser = New TelvaRaUser With {.EmployeeID = 5001, .UserName = "ivan"}
        Dim before = GetServerDate()
        ' The server clock is expected to be within a minute of the local one.
        Assert.True(Math.Abs((before - Date.Now).TotalMinutes) < 1)
        LogAccess("Open", "P5View")
        LogUsers("p5user", "sales", "Add", "Active")
        LogActions("Print", "P5Doc", "42", "123456789")
        AddMailToLog("a@p5.test", "b@p5.test", "p5 subject")
        Dim access = db.LoadDataTable("SELECT * FROM LogAccess WHERE ObjectName='P5View'", False).Rows(0)
        Assert.Equal(5001, access("EmployeeID"))
        Assert.Equal("Open", access("ActionType"))
        Assert.Equal(Environment.OSVersion.VersionString, access("OSVersion"))
        Assert.Equal(Environment.MachineName, access("ComputerName"))
        ' The screen size is stored as width x height, both in digits.
        Assert.Matches("^\d+x\d+$", access("MainResolution"))
        ' One second of slack is allowed against the time GetServerDate returned.
        Assert.True(CDate(access("ActionTime")) >= before.AddSeconds(-1))
        Dim usr = db.LoadDataTable("SELECT * FROM LogUsers WHERE UserName='p5user'", False).Rows(0)
        Assert.Equal({"sales", "Add", "ivan", "Active"}, {usr("GroupName"), usr("ChangeType"), usr("ChangedBy"), usr("CurrentStatus")})
        Dim act = db.LoadDataTable("SELECT * FROM LogActions WHERE ObjectName='P5Doc'", False).Rows(0)
        Assert.Equal({5001, "Print", "42", "123456789"}, {act("EmployeeID"), act("ActionType"), act("ObjectID"), act("UNP")})
        Dim mail = db.LoadDataTable("SELECT * FROM LogMail WHERE About='p5 subject'", False).Rows(0)
        Assert.Equal({"a@p5.test", "b@p5.test"}, {mail("Sender"), mail("Receiver")})
        ' The mail log call fills the Date column by itself.
        Assert.False(mail.IsNull("Date"))
    End Sub

    <Fact>
    Public Sub ThrowSqlErrorRaisesInsideTheTransaction()
        Using conn = TestServer.OpenConnection()
            Dim tran = conn.BeginTransaction()
            ' The error comes out as a SqlException, and the transaction can still be rolled back
            ' afterwards.
            Assert.Throws(Of SqlException)(Sub() ThrowSqlError(conn, tran))
            tran.Rollback()
        End Using
    End Sub
End Class
