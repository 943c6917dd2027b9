Imports System.IO

''' <summary>
''' Records of the view Rec.RecOrder (tests/Views/Rec/RecOrder: RecOrderDataModel.xml and the
''' RecOrder.RecOrderCalcs class) loaded, edited and saved on the SQL Server stand-in.
''' </summary>
Public Class RecordEditingTests
    ''' <summary>The caller's common calculations: notes every call.</summary>
    Class CommonCalcs
        Implements CommonRes.ICalculations
        ''' <summary>
        ''' Every DoCalculation call appends "Table.Field" here, and the tests read the list to see
        ''' which fields were recalculated.
        ''' </summary>
        Public Calls As New List(Of String)
        Public Sub DoCalculation(ByRef ds As TelvaRaDataSet, FieldName As String, TableName As String, Optional ByRef dr As DataRow = Nothing) Implements CommonRes.ICalculations.DoCalculation
            Calls.Add(TableName & "." & FieldName)
        End Sub
        ''' <summary>
        ''' The other interface members do nothing, so only DoCalculation leaves a trace.
        ''' </summary>
        Public Sub CalculateIndependentFields(TableName As String, ByRef ds As TelvaRaDataSet, ByRef dr As DataRow) Implements CommonRes.ICalculations.CalculateIndependentFields
        End Sub
        Public Sub ReCalculateAll(TableName As String, ByRef ds As TelvaRaDataSet, Optional dr As DataRow = Nothing) Implements CommonRes.ICalculations.ReCalculateAll
        End Sub
        Public Sub CallDE(ByRef ds As TelvaRaDataSet, FieldName As String, TableName As String, Optional ByRef dr As DataRow = Nothing) Implements CommonRes.ICalculations.CallDE
        End Sub
    End Class

    ''' <summary>
    ''' The flag is shared, so only the first instance creates and seeds the tables. xUnit builds a
    ''' new instance for each test, and a second CREATE TABLE on the same name would fail.
    ''' </summary>
    Private Shared mReady As Boolean
    Private ReadOnly gh As MSSqlHelper = TestServer.InitGlobalHelpers()

    Public Sub New()
        If mReady Then Return
        mReady = True
        ' Seed data worked through later: order 1 has LineNo 2 (amount 5, ID 1) and LineNo 1
        ' (amount 20, ID 2), totalling 25. Order 2 has one line of 3, and order 3 has lines of 5
        ' and 20. Taxes 0.2 and 0.3 belong to line ID 2 and 0.05 to line ID 1. The counters start
        ' DocNo at 100 and LineNo at 10.
        For Each q In {"CREATE TABLE RecOrd (ID int IDENTITY(1,1) PRIMARY KEY, DocNo int NULL, CustID int NULL, Disc float NULL, Note varchar(50) NULL, Status varchar(10) NULL, AcmeCode varchar(10) NULL, OtherCode varchar(10) NULL)",
                "CREATE TABLE RecCust (CustID int PRIMARY KEY, CustName varchar(50) NULL)",
                "CREATE TABLE RecExt (ID int IDENTITY(1,1) PRIMARY KEY, OrdID int NULL, Memo varchar(50) NULL)",
                "CREATE TABLE RecLine (ID int IDENTITY(1,1) PRIMARY KEY, OrdID int NULL, LineNo int NULL, Qty float NULL, Price float NULL, Amount float NULL)",
                "CREATE TABLE RecTax (ID int IDENTITY(1,1) PRIMARY KEY, LineID int NULL, Rate float NULL)",
                "INSERT INTO RecCust VALUES (1, 'Alpha'), (2, 'Beta')",
                "INSERT INTO RecOrd (DocNo, CustID, Disc, Note) VALUES (1, 1, 0, 'first'), (2, 2, 0, 'second'), (3, 1, 0, 'third')",
                "INSERT INTO RecExt (OrdID, Memo) VALUES (1, 'memo1')",
                "INSERT INTO RecLine (OrdID, LineNo, Qty, Price, Amount) VALUES (1, 2, 1, 5, 5), (1, 1, 2, 10, 20), (2, 1, 3, 1, 3), (3, 1, 1, 5, 5), (3, 2, 2, 10, 20)",
                "INSERT INTO RecTax (LineID, Rate) VALUES (2, 0.2), (1, 0.05), (2, 0.3)",
                "INSERT INTO TableCounters VALUES ('RecOrd', 'DocNo', 100), ('RecLine', 'LineNo', 10)"}
            gh.ExecuteNonQuery(q)
        Next
        ' Company=Acme is what makes the model load AcmeCode but not OtherCode or RecOther, as the
        ' Init test checks.
        MSSqlHelper.UserDbGlobalMSSqlHelper.ExecuteNonQuery("INSERT INTO appmgr.tblPreferences (Name, Value) VALUES ('Company', 'Acme')")
        DataCache.GlobaDataCache.Clear()
        ' EmployeeID 7 is the value a save later writes into LastEditBy.
        CommonRes.CurrentUser = New CommonRes.TelvaRaUser With {.EmployeeID = 7}
    End Sub

    ''' <summary>
    ''' Builds a manager for view RecOrder of the given module on the shared connection, optionally
    ''' inside a transaction. If no calcs are passed, a fresh CommonCalcs records the calls.
    ''' </summary>
    Private Function NewManager(Optional moduleName As String = "Rec", Optional calcs As CommonRes.ICalculations = Nothing, Optional tx As SqlClient.SqlTransaction = Nothing) As TelvaRaDSManager
        Dim mgr As New TelvaRaDSManager(gh.Connection, tx)
        mgr.Init(moduleName, "RecOrder", If(calcs, New CommonCalcs))
        Return mgr
    End Function

    Private Function Calls(ds As TelvaRaDataSet) As List(Of String)
        ' ThisViewCalcs is read late-bound through CObj, so Calls resolves on the view's own
        ' class. That list is where events such as "inserted:RecExt" are expected.
        Return CObj(ds.ThisViewCalcs).Calls
    End Function

    Private Function Scalar(sql As String, ParamArray params() As Object) As Object
        ' The params array is passed on whole, so its items bind as @PARAM0, @PARAM1 and so on, in
        ' order.
        Return gh.ExecuteScalar(sql, params)
    End Function

    <Fact>
    Public Sub InitFindsTheViewThroughTheSettingsAndFiltersByCompany()
        Dim mgr = NewManager()
        Assert.Equal("RecOrd", mgr.MasterTable)
        Assert.Equal("RecOrder.RecOrderCalcs", mgr.DS.ThisViewCalcs.GetType().FullName)
        mgr.LoadRecord(1, True)
        Assert.True(mgr.DS.Tables("RecOrd").Columns.Contains("AcmeCode"))
        Assert.False(mgr.DS.Tables("RecOrd").Columns.Contains("OtherCode"))
        Assert.Null(mgr.DS.Tables("RecOther"))
        ' AltViewsPath, and the "<module>.<view>" setting.
        Dim alt = Path.Combine("AltViews", "RecAlt", "RecOrder")
        Dim view = Path.Combine(TestServer.RepoRoot, "tests", "Views", "Rec", "RecOrder")
        Directory.CreateDirectory(Path.Combine(alt, "bin"))
        ' Copying the compiled view and its model under AltViews\RecAlt lets module "RecAlt"
        ' resolve from the alternate path. "RecX" reaches the Rec view through a setting, and an
        ' unknown module throws a configuration error.
        File.Copy(Path.Combine(view, "bin", "RecOrder.dll"), Path.Combine(alt, "bin", "RecOrder.dll"), True)
        File.Copy(Path.Combine(view, "RecOrderDataModel.xml"), Path.Combine(alt, "RecOrderDataModel.xml"), True)
        Assert.StartsWith("AltViews", NewManager("RecAlt").FilePath)
        Assert.Equal("RecOrd", NewManager("RecX").MasterTable)
        Assert.Throws(Of System.Configuration.ConfigurationErrorsException)(Sub() NewManager("NoSuchModule"))
        ' The warehouse lock.
        MSSqlHelper.UserDbGlobalMSSqlHelper.ExecuteNonQuery("INSERT INTO appmgr.tblPreferences (Name, Value) VALUES ('WrhTempLocked', '1')")
        ' With WrhTempLocked=1, opening LotMaster fails with a "temporary locked" message.
        Dim ex = Assert.Throws(Of Exception)(Sub() Call New TelvaRaDSManager(gh.Connection, Nothing).Init("Rec", "LotMaster", Nothing))
        Assert.Contains("temporary locked", ex.Message)
    End Sub

    <Fact>
    Public Sub LoadRecordFillsMasterDetailsAndView()
        Dim mgr = NewManager()
        Dim ds = mgr.DS
        mgr.LoadRecord(1, True)
        Assert.Equal(1, ds.SafeGet("RecOrd", "DocNo"))
        Assert.Equal("Alpha", ds.SafeGet("RecCust", "CustName"))
        Assert.Equal("memo1", ds.SafeGet("RecExt", "Memo"))
        ' Lines come back ordered by LineNo, 1 then 2, although LineNo 2 was inserted first.
        Assert.Equal({1, 2}, ds.Tables("RecLine").Rows.Cast(Of DataRow).Select(Function(r) CInt(r("LineNo"))))
        ' The RelType 3 table keeps its Order (Rate DESC), neither the insert nor the line order.
        Assert.Equal({0.3, 0.2, 0.05}, ds.Tables("RecTax").Rows.Cast(Of DataRow).Select(Function(r) CDbl(r("Rate"))))
        Assert.Equal(2, ds.Tables("RecOld").Rows.Count)
        ' The total is 20 + 5 = 25 from the two lines of order 1, and Status gets its "new"
        ' default from the model.
        Assert.Equal(25.0, ds.SafeGet("VIEW", "Total"))
        Assert.Equal("new", ds.Tables("RecOrd").Columns("Status").DefaultValue)

        ' Without the second argument, the same data set is reloaded for order 2. RecExt keeps one
        ' row but is marked inactive, since order 2 has no RecExt row, and the total is 3.
        mgr.LoadRecord(2)
        Assert.Equal("Beta", ds.SafeGet("RecCust", "CustName"))
        Assert.Equal(1, ds.Tables("RecExt").Rows.Count)
        Assert.False(ds.Tables("RecExt").ExtendedProperties("Active"))
        Assert.Equal(0, ds.Tables("RecTax").Rows.Count)
        Assert.Equal(3.0, ds.SafeGet("VIEW", "Total"))

        ' Cancelling TableLoading for RecOld leaves that table empty while RecLine still loads.
        AddHandler mgr.TableLoading, Sub(s, e) e.Cancel = (e.TableName = "RecOld")
        mgr.LoadRecord(1)
        Assert.Equal(2, ds.Tables("RecLine").Rows.Count)
        Assert.Equal(0, ds.Tables("RecOld").Rows.Count)

        ' An unknown ID leaves the master and the detail tables empty.
        mgr.LoadRecord(999)
        Assert.Equal(0, ds.Tables("RecOrd").Rows.Count)
        Assert.Equal(0, ds.Tables("RecLine").Rows.Count)
        Assert.Equal(0, ds.Tables("RecTax").Rows.Count)

        ' The clone loads into its own data set, so the original stays empty.
        Dim clone = mgr.Clone()
        clone.LoadRecord(2)
        Assert.Equal(2, clone.DS.SafeGet("RecOrd", "DocNo"))
        Assert.Equal(0, ds.Tables("RecOrd").Rows.Count)

        Dim empty = NewManager()
        empty.LoadEmptyRecord()
        ' LoadEmptyRecord still builds typed columns and model defaults, with no row loaded.
        Assert.Equal(GetType(Double), empty.DS.Tables("RecLine").Columns("Amount").DataType)
        Assert.Equal("new", empty.DS.Tables("RecOrd").Columns("Status").DefaultValue)
    End Sub

    <Fact>
    Public Sub AddNewTakesCountersKeysAndDefaults()
        Dim mgr = NewManager()
        Dim ds = mgr.DS
        mgr.LoadRecord(1, True)
        ' The counter is read first so the new DocNo can be checked as one above it.
        Dim docNo = CInt(Scalar("SELECT intCurrentValue FROM TableCounters WHERE txtOwnerTable='RecOrd'"))
        mgr.AddNew(True)
        Dim master = ds.Tables("RecOrd").Rows(0)
        Assert.Equal(docNo + 1, master("DocNo"))
        Assert.Equal("new", master("Status"))
        ' A new master row gets a negative temporary ID, which is copied into the RecExt row added
        ' with it. RecCust turns inactive, and the lines are emptied.
        Assert.True(CInt(master("ID")) < 0)
        Assert.Equal(master("ID"), ds.SafeGet("RecExt", "OrdID"))
        Assert.False(ds.Tables("RecCust").ExtendedProperties("Active"))
        Assert.Equal(0, ds.Tables("RecLine").Rows.Count)
        Assert.Contains("inserted:RecExt", Calls(ds))
        Assert.Equal(TelvaRaDataSet.TelvaRaDataSetModes.DataSetModeInsert, ds.DataSetMode)

        ' A handler that sets Handled and supplies DocNo 555 replaces the database counter. The
        ' row gets 555, and TableCounters stays at docNo + 1.
        AddHandler mgr.CountersGetting, Sub(s, e)
                                            If e.TableName = "RecOrd" Then e.Counters.Add(New CommonRes.DBCounter With {.CounterName = "DocNo", .CounterVal = 555}, "DocNo")
                                            e.Handled = True
                                        End Sub
        mgr.AddNew(True, New Dictionary(Of String, Object) From {{"Note", "given"}})
        Assert.Equal(555, ds.SafeGet("RecOrd", "DocNo"))
        Assert.Equal("given", ds.SafeGet("RecOrd", "Note"))
        Assert.Equal(docNo + 1, CInt(Scalar("SELECT intCurrentValue FROM TableCounters WHERE txtOwnerTable='RecOrd'")))
    End Sub

    <Fact>
    Public Sub EditingRecalculatesAndReloads()
        ' Without common calculations a key change still reloads the details.
        Dim plain As New TelvaRaDSManager(gh.Connection, Nothing)
        plain.Init("Rec", "RecOrder", Nothing)
        plain.LoadRecord(1, True)
        ' Changing the key CustID to 2 reloads RecCust, giving Beta.
        plain.DS.Tables("RecOrd").Rows(0)("CustID") = 2
        Assert.Equal("Beta", plain.DS.SafeGet("RecCust", "CustName"))
        Dim common As New CommonCalcs
        Dim mgr = NewManager(calcs:=common)
        Dim ds = mgr.DS
        mgr.LoadRecord(1, True)
        ds.Tables("RecOrd").Rows(0)("CustID") = 2
        Assert.Equal("Beta", ds.SafeGet("RecCust", "CustName"))
        ' With CommonCalcs, the change reaches both the common calculations and the view's own
        ' class as RecCust.CustName.
        Assert.Contains("RecCust.CustName", common.Calls)
        Assert.Contains("RecCust.CustName", Calls(ds))

        ' A row add that fails leaves later edits calculating.
        Dim failCounters = True
        ' While failCounters is True, any row add throws during the counter lookup. The add below
        ' runs in a transaction that is rolled back.
        AddHandler mgr.CountersGetting, Sub(s, e)
                                            If failCounters Then Throw New InvalidOperationException("no counters")
                                        End Sub
        gh.BeginTransaction()
        Assert.ThrowsAny(Of Exception)(Sub() ds.Tables("RecTax").Rows.Add(ds.Tables("RecTax").NewRow()))
        gh.RollbackTransaction()
        failCounters = False
        ds.SafeSet(4, "RecLine", "Qty", 0)
        Assert.Equal(40.0, ds.SafeGet("RecLine", "Amount", 0))
        Assert.Equal(45.0, ds.SafeGet("VIEW", "Total"))
        ' Disc also has dependants in its own table, one of them through another computed field.
        ds.AddDependancy("RecOrd", "Note", "[RecOrd].[Disc]*2", False)
        ds.AddDependancy("RecOrd", "DocNo", "[RecOrd].[Disc]+1", False)
        ds.AddDependancy("RecOrd", "Status", "[RecOrd].[DocNo]*2", False)
        ds.SafeSet(50, "RecOrd", "Disc")
        ' Disc 50 gives Note 100 and DocNo 51, and Status is then computed from the new DocNo: 51
        ' × 2 = 102.
        Assert.Equal("100|51|102", ds.SafeGet("RecOrd", "Note") & "|" & ds.SafeGet("RecOrd", "DocNo") & "|" & ds.SafeGet("RecOrd", "Status"))
        ' The 50 discount also halves the line amounts, 40 to 20 and 5 to 2.5, for a total of
        ' 22.5.
        Assert.Equal(20.0, ds.SafeGet("RecLine", "Amount", 0))
        Assert.Equal(2.5, ds.SafeGet("RecLine", "Amount", 1))
        Assert.Equal(22.5, ds.SafeGet("VIEW", "Total"))

        ' SafeGetNewRow fills OrdID from the master and LineNo from the RecLine counter, which was
        ' seeded at 10.
        Dim line = ds.SafeGetNewRow("RecLine")
        Assert.Equal(1, line("OrdID"))
        Assert.True(CInt(line("LineNo")) > 10)
        ds.Tables("RecLine").Rows.Add(line)
        ' Deleting the 2.5 line and adding one with no amount leaves a total of 20. The delete is
        ' reported to the view class, and the mode becomes Update.
        ds.Tables("RecLine").Rows(1).Delete()
        Assert.Contains("deleted:RecLine", Calls(ds))
        Assert.Equal(20.0, ds.SafeGet("VIEW", "Total"))
        Assert.Equal(TelvaRaDataSet.TelvaRaDataSetModes.DataSetModeUpdate, ds.DataSetMode)
    End Sub

    <Fact>
    Public Sub SaveInsertsUpdatesAndDeletesInATransaction()
        ' Each Save uses the manager's Trans, so a fresh transaction is set before each later save
        ' once the previous one is committed.
        Dim mgr = NewManager(tx:=gh.BeginTransaction())
        Dim ds = mgr.DS
        mgr.LoadRecord(1, True)
        mgr.AddNew(True, New Dictionary(Of String, Object) From {{"Note", "saved"}, {"CustID", 1}})
        ds.SafeSet("ext", "RecExt", "Memo")
        For Each qty In {1, 2}
            Dim line = ds.SafeGetNewRow("RecLine")
            line("Qty") = qty
            ds.Tables("RecLine").Rows.Add(line)
        Next
        Dim tax = ds.Tables("RecTax").NewRow()
        ' The tax points at the new line's temporary ID. After the save, RecTax.LineID in the
        ' database equals the line's real ID, so the save carries new keys into child rows.
        tax("LineID") = ds.Tables("RecLine").Rows(0)("ID")
        tax("Rate") = 0.1
        ds.Tables("RecTax").Rows.Add(tax)
        mgr.Save()
        gh.CommitTransaction()
        Dim id = CInt(ds.SafeGet("RecOrd", "ID"))
        ' After the save, the master row holds its database identity, which is above the seeded
        ' IDs.
        Assert.True(id > 2)
        Assert.Equal(2, CInt(Scalar("SELECT COUNT(*) FROM RecLine WHERE OrdID=@PARAM0", id)))
        Assert.Equal("ext", Scalar("SELECT Memo FROM RecExt WHERE OrdID=@PARAM0", id))
        Assert.Equal(ds.Tables("RecLine").Rows(0)("ID"), Scalar("SELECT LineID FROM RecTax WHERE Rate=0.1"))

        mgr.LoadRecord(id)
        ds.SafeSet("edited", "RecOrd", "Note")
        ds.Tables("RecLine").Rows(1).Delete()
        mgr.Trans = gh.BeginTransaction()
        mgr.Save()
        gh.CommitTransaction()
        Assert.Equal("edited", Scalar("SELECT Note FROM RecOrd WHERE ID=@PARAM0", id))
        Assert.Equal(1, CInt(Scalar("SELECT COUNT(*) FROM RecLine WHERE OrdID=@PARAM0", id)))
        ' The log is written before the insert, so an added row is logged under its temporary key.
        Dim logged = "SELECT d.NewValue FROM LogChangesDetail d JOIN LogChanges l ON l.ID=d.LogChangesID WHERE l.TABLENAME='RecOrd' AND l.Operation=@PARAM0 AND d.FieldName='Note' AND d.NewValue=@PARAM1"
        ' "A" is the operation for the add and "E" for the edit.
        Assert.NotNull(Scalar(logged, "A", "saved"))
        Assert.NotNull(Scalar(logged, "E", "edited"))
        ' LastEditBy comes from CurrentUser.EmployeeID set in the constructor.
        Assert.Equal(7, CInt(Scalar("SELECT LastEditBy FROM RecOrd WHERE ID=@PARAM0", id)))
        ' A save with nothing edited logs no row.
        Dim logRows = CInt(Scalar("SELECT COUNT(*) FROM LogChanges"))
        mgr.LoadRecord(id)
        mgr.Trans = gh.BeginTransaction()
        mgr.Save()
        gh.CommitTransaction()
        Assert.Equal(logRows, CInt(Scalar("SELECT COUNT(*) FROM LogChanges")))
    End Sub

    <Fact>
    Public Sub ViewObjectReadsWritesAndSaves()
        ' vo is typed As Object, so Note, Total, RecCust and RecLine resolve late-bound to the
        ' fields and tables of the view.
        Dim vo As Object = New ViewObject("Rec", "RecOrder", New CommonCalcs)
        vo.LoadRecord(3, True)
        Assert.Equal("third", vo.Note)
        Assert.Equal(25.0, vo.Total)
        Assert.Equal("Alpha", vo.RecCust.CustName)
        Dim lines = vo.RecLine
        Dim qty As Double = 0
        For Each line In lines
            ' Order 3 has lines of quantity 1 and 2, so the sum is 3.
            qty += line.Qty
        Next
        Assert.Equal(3.0, qty)
        Assert.Equal("third", lines(0).RecOrd.Note)
        vo.Note = "vo edit"
        ' The added line, quantity 4 at price 1, is saved with amount 4, so calculations run on
        ' it. Deleting lines(0) leaves two lines for order 3.
        Dim added = lines.Add()
        added.Qty = 4.0
        added.Price = 1.0
        lines(0).Delete()
        vo.Save()
        Assert.Equal("vo edit", Scalar("SELECT Note FROM RecOrd WHERE ID=3"))
        Assert.Equal(2, CInt(Scalar("SELECT COUNT(*) FROM RecLine WHERE OrdID=3")))
        Assert.Equal(4.0, Scalar("SELECT Amount FROM RecLine WHERE OrdID=3 AND Qty=4"))
        vo.LoadRecord(2)
        Assert.Equal("second", vo.Note)
        ' A line's taxes are its own, not the first ones of the table.
        vo.LoadRecord(1)
        Dim lines1 = vo.RecLine
        ' lines1(1) is LineNo 2, line ID 1, whose only tax is 0.05.
        Assert.Equal(0.05, lines1(1).RecTax.Rate)

        vo.AddNew(True)
        vo.Note = "vo new"
        vo.Save()
        Assert.Equal(1, CInt(Scalar("SELECT COUNT(*) FROM RecOrd WHERE Note='vo new'")))

        ' A record added next to the loaded one is the one edited.
        vo.LoadRecord(1)
        vo.AddNew(False)
        vo.Note = "vo second new"
        ' The loaded row stays at index 0 and keeps "first".
        Assert.Equal("first", CType(vo, ViewObject).DataSet.Tables("RecOrd").Rows(0)("Note"))

        ' A model without a VIEW table.
        Dim noView As Object = New ViewObject("Rec", "RecOrder", New CommonCalcs)
        noView.LoadRecord(1, True)
        ' With VIEW removed, table members such as RecCust still resolve.
        CType(noView, ViewObject).DataSet.Tables.Remove("VIEW")
        Assert.Equal("Alpha", noView.RecCust.CustName)
    End Sub

    <Fact>
    Public Sub GetTableCountersForATableAndAnAlias()
        Dim mgr = NewManager()
        mgr.LoadRecord(1, True)
        Dim before = CLng(Scalar("SELECT intCurrentValue FROM TableCounters WHERE txtOwnerTable='RecLine'"))
        ' Each call takes the next value from TableCounters: before + 1 here, then before + 2
        ' through RecOld, which shares LineNo. RecCust has no counters, so its collection is
        ' empty.
        Dim counters = mgr.GetTableCounters(mgr.DS.Tables("RecLine"))
        Assert.Equal(before + 1, counters("LineNo").CounterVal)
        Assert.Equal(before + 2, mgr.GetTableCounters(mgr.DS.Tables("RecOld"))("LineNo").CounterVal)
        Assert.Equal(0, mgr.GetTableCounters(mgr.DS.Tables("RecCust")).Count)
    End Sub
End Class
