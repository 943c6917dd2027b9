Imports JalvoLia.XML

' User preferences (and the "!" XML attributes that read them), the current client,
' formula constants, against the SQL Server stand-in.
Public Class PreferencesTests
    Private Shared Sub AddSetting(name As String, value As Object)
        TestServer.InitGlobalHelpers()
        MSSqlHelper.UserDbGlobalMSSqlHelper.ExecuteNonQuery("INSERT INTO appmgr.tblPreferences (Name, Value) VALUES (@PARAM0, @PARAM1)", name, value)
    End Sub

    <Fact>
    Public Sub SettingsComeFromTheUserDatabase()
        AddSetting("p5.Flag", "true")
        AddSetting("p5.City", "Sofia")
        ' The rate is stored with a comma as the decimal separator and the day as an ISO text, yet
        ' the typed readers below return 2.5 and a Date.
        AddSetting("p5.Rate", "2,5")
        AddSetting("p5.Count", "7")
        AddSetting("p5.Day", "2024-03-15")
        ' p5.Null holds a database NULL, and p5.Twice gets two rows under one name, so both cases
        ' can be checked below.
        AddSetting("p5.Null", DBNull.Value)
        AddSetting("p5.Twice", "a")
        AddSetting("p5.Twice", "b")
        Assert.True(SettingBool("p5.Flag"))
        Assert.Equal("Sofia", SettingStr("p5.City"))
        Assert.Equal(2.5, SettingDbl("p5.Rate"))
        Assert.Equal(7, SettingInt("p5.Count"))
        Assert.Equal(#3/15/2024#, SettingDate("p5.Day"))
        ' A missing name or a NULL value gives the default.
        Assert.Equal("none", SettingStr("p5.Missing", "none"))
        Assert.Equal(3, SettingInt("p5.Missing", 3))
        Assert.True(SettingBool("p5.Null", True))
        Assert.Equal(1.5, SettingDbl("p5.Missing", 1.5))
        Assert.Equal(#1/2/2020#, SettingDate("p5.Missing", #1/2/2020#))
        Assert.Null(SettingObject("p5.Missing"))
        ' A name with more than one row raises an error instead of picking either value. The
        ' message names the setting and the table.
        Dim ex = Assert.Throws(Of Exception)(Function() SettingStr("p5.Twice"))
        Assert.Equal("Повече от една настройка p5.Twice в tblPreferences", ex.Message)

        ' An attribute value starting with "!" is taken as a preference name, and each typed
        ' getter converts that setting's value to its type. Gone points at a missing setting, so
        ' GetString falls back to the given default.
        Dim el = XElement.Parse("<C Title=""!p5.City"" Width=""!p5.Rate"" Rows=""!p5.Count"" Bold=""!p5.Flag"" From=""!p5.Day"" Gone=""!p5.Missing""/>")
        Assert.Equal("Sofia", el.GetString("Title"))
        Assert.Equal("dflt", el.GetString("Gone", "dflt"))
        Assert.Equal(2.5, el.GetDouble("Width"))
        Assert.Equal(7, el.GetInt("Rows"))
        Assert.True(el.GetBool("Bold"))
        Assert.Equal(#3/15/2024#, el.GetDate("From"))
        ' The Set* forms fill an XmlAttributeValue that keeps both the raw attribute text, with
        ' its "!" (Formula), and the resolved setting (Value). rows is declared As Object, so its
        ' Value is read late-bound.
        Dim title As XmlAttributeValue(Of String) = Nothing, rows As Object = Nothing
        el.SetString("Title", title)
        el.SetInt("Rows", rows)
        Assert.Equal("!p5.City", title.Formula)
        Assert.Equal("Sofia", title.Value)
        Assert.Equal(7, rows.Value)
    End Sub

    <Fact>
    Public Sub CurrentClientFromClientOrCompanySetting()
        ' Settings are cached by name: each step starts from a fresh cache, as a newly started
        ' program does. Another test's Company row is set aside meanwhile, and the rows are put back
        ' as they were, since other tests read Company too.
        Try
            ' The Company row already present is renamed so that the Lorrobex row added next is
            ' the only Company row. The Finally block renames it back.
            MSSqlHelper.UserDbGlobalMSSqlHelper.ExecuteNonQuery("UPDATE appmgr.tblPreferences SET Name='Company.saved' WHERE Name='Company'")
            AddSetting("Company", "Lorrobex")
            ' Clearing the cache and resetting CurrentClient together make the next CurrentClient
            ' read go back to the preferences table.
            DataCache.GlobaDataCache.Clear()
            CurrentClient = Nothing
            Assert.Equal(TelvaRaClients.Lorrobex, CurrentClient.Client)
            ' Once a Client row exists, it wins over Company: Sped is reported although Company
            ' still says Lorrobex.
            AddSetting("Client", "Sped")
            DataCache.GlobaDataCache.Clear()
            CurrentClient = Nothing
            Assert.Equal(TelvaRaClients.Sped, CurrentClient.Client)
        Finally
            ' CONCAT(Name, '=', Value) matches exactly the two rows this test added, so no other
            ' Company or Client row is deleted.
            MSSqlHelper.UserDbGlobalMSSqlHelper.ExecuteNonQuery("DELETE FROM appmgr.tblPreferences WHERE CONCAT(Name, '=', Value) IN ('Company=Lorrobex', 'Client=Sped')")
            MSSqlHelper.UserDbGlobalMSSqlHelper.ExecuteNonQuery("UPDATE appmgr.tblPreferences SET Name='Company' WHERE Name='Company.saved'")
            DataCache.GlobaDataCache.Clear()
            CurrentClient = Nothing
        End Try
    End Sub

    <Fact>
    Public Sub FormulaConstants()
        ' Formula constants are kept in the FormulaConst table of the helper returned here, not in
        ' tblPreferences.
        Dim db = TestServer.InitGlobalHelpers()
        For Each c In {({"p5.Vat", "20,5"}), ({"p5.Days", "30"}), ({"p5.Unit", "kg"}), ({"p5.On", "1"})}
            db.ExecuteNonQuery("INSERT INTO FormulaConst (Name, Value) VALUES (@PARAM0, @PARAM1)", c(0), c(1))
        Next
        Assert.Equal(20.5, ConstDbl("p5.Vat"))
        ' The same "20,5" text reads as Double 20.5 and as Decimal 20.5D, and "1" reads as True.
        Assert.Equal(20.5D, ConstDecimal("p5.Vat"))
        Assert.Equal(30, ConstInt("p5.Days"))
        Assert.Equal("kg", ConstStr("p5.Unit"))
        Assert.True(ConstBool("p5.On"))
        ' With a future date or with Nothing, ConstDblToDate gives the current value.
        Assert.Equal(20.5, ConstDblToDate("p5.Vat", Date.Now.AddDays(1)))
        Assert.Equal(20.5, ConstDblToDate("p5.Vat", Nothing))
        ' An unknown name gives the default.
        Assert.Equal(9, ConstDbl("p5.None", 9))
        Assert.Equal(4, ConstInt("p5.None", 4))
        ' The default is passed as the Double 8.5 but comes back as the Decimal 8.5D.
        Assert.Equal(8.5D, ConstDecimal("p5.None", 8.5))
        Assert.Equal(7, ConstDblToDate("p5.None", Date.Now, 7))
        ' As of a time (system time is UTC): the value then, and the default before the row existed.
        Dim beforeRow = Date.UtcNow
        ' The 50 ms sleeps keep each captured time clearly before or after the insert and the
        ' update.
        Threading.Thread.Sleep(50)
        db.ExecuteNonQuery("INSERT INTO FormulaConst (Name, Value) VALUES (@PARAM0, @PARAM1)", "p5.Rate", "0.2")
        Threading.Thread.Sleep(50)
        Dim beforeUpdate = Date.UtcNow
        Threading.Thread.Sleep(50)
        db.ExecuteNonQuery("UPDATE FormulaConst SET Value=@PARAM1 WHERE Name=@PARAM0", "p5.Rate", "0.25")
        ' beforeUpdate falls after the insert and before the update, so the value then was 0.2. A
        ' time one second ahead sees 0.25. beforeRow predates the row, so the default 3 comes
        ' back.
        Assert.Equal(0.2, ConstDblToDate("p5.Rate", beforeUpdate))
        Assert.Equal(0.25, ConstDblToDate("p5.Rate", Date.UtcNow.AddSeconds(1)))
        Assert.Equal(3, ConstDblToDate("p5.Rate", beforeRow, 3))
    End Sub
End Class
