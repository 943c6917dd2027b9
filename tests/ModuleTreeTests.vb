' The module tree read from APPMGR in the user database, renumbered and saved back.
Public Class ModuleTreeTests
    Private Shared Function Captions(items As IEnumerable(Of Object)) As String
        Return String.Join("|", items.Select(Function(i) i.ToString()))
    End Function

    <Fact>
    Public Sub ModuleTreeIsReadRenumberedAndSaved()
        TestServer.InitGlobalHelpers()
        Dim udb = MSSqlHelper.UserDbGlobalMSSqlHelper
        ' Two top modules, a child module of Sales (GRP_SEQ = its SEQ_Num) and one item of each kind.
        For Each r In {({"0", "S", Nothing, 1, "Sales"}), ({"0", "A", Nothing, 2, "Accounting"}), ({"1", "SO", 1, 10, "Orders"}),
                ({"R", "S", Nothing, 2, "Report B"}), ({"R", "S", Nothing, 1, "Report A"}), ({"C", "S", Nothing, 3, "Program"}),
                ({"E", "S", Nothing, 4, "View"}), ({"P", "S", Nothing, 5, "Posting"})}
            udb.ExecuteNonQuery("INSERT INTO APPMGR ([FUNCTION], [MODULE], GRP_SEQ, SEQ_Num, Caption) VALUES (@PARAM0, @PARAM1, @PARAM2, @PARAM3, @PARAM4)", r)
        Next
        ' Without Serial the order is SEQ_Num.
        Dim config As New SystemConfiguration()
        Dim sales = config.SystemModules(0)
        Assert.Equal("+Sales|Accounting", Captions(config.SystemModules))
        Assert.Equal("Orders", Captions(sales.Modules))
        Assert.Equal("Report A|Report B", Captions(sales.Reports))
        Assert.Equal("Program|View|Posting", Captions(sales.Programs) & "|" & Captions(sales.Views) & "|" & Captions(sales.Postings))

        ' The order the user gives is numbered into Serial, saved, and read back in that order.
        config.SystemModules.Reverse()
        sales.Reports.Reverse()
        config.PrepareUpdate()
        udb.Update(config.APPMGR)
        config = New SystemConfiguration()
        Assert.True(config.HasSerial)
        Assert.Equal("Accounting|+Sales", Captions(config.SystemModules))
        Assert.Equal("Report B|Report A", Captions(config.SystemModules(1).Reports))
    End Sub
End Class
