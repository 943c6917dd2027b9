''' <summary>
''' The rows the parameter, dimension, report and program tests read, inserted once per run
''' on the stand-in through the library's global helper. Every key starts with TST (or 95…).
''' </summary>
Public Module SeededData
    ''' <summary>
    ''' Identity values filled by Seed; they stay 0 until Seed has run.
    ''' </summary>
    Public PartnerID, WarehouseID, BankID, OrderID, GroupID, FolderID As Integer
    ''' <summary>
    ''' Shared by all callers in the process, so the rows are inserted only once per run.
    ''' </summary>
    Private mSeeded As Boolean

    Private Function Insert(table As String, columns As String, ParamArray values() As Object) As Integer
        ' One placeholder per value by position, e.g. three values give "@PARAM0, @PARAM1,
        ' @PARAM2", matching the order of the column list.
        Dim names = String.Join(", ", values.Select(Function(v, i) "@PARAM" & i))
        ' SCOPE_IDENTITY returns the identity generated by this insert; callers ignore the result
        ' for tables whose key is given explicitly.
        Return GetInt(MSSqlHelper.GlobalMSSqlHelper.ExecuteScalar($"INSERT INTO {table} ({columns}) VALUES ({names}); SELECT SCOPE_IDENTITY()", values))
    End Function

    Public Function Seed() As MSSqlHelper
        ' The helpers are initialized on every call, even after seeding, so each caller gets the
        ' helper back.
        Dim h = TestServer.InitGlobalHelpers()
        ' Locking on the module's type keeps two test classes running in parallel from both seeing
        ' mSeeded False and seeding twice.
        SyncLock GetType(SeededData)
            If mSeeded Then Return h
            mSeeded = True
            ' The columns shared by the two fully described attributes below.
            Const attrCols = "ID, Name, DataType, IsSystem, Mode, RowMember, BoundColumn, DisplayedFields, ColumnHeaders, DescField, DescField2"
            ' A lookup attribute (descriptions from a table row), a query attribute (Mode 2) and two component attributes.
            Insert("Attributes", attrCols, "TST_DEP", "Department", "str", False, 1, "AttrValueSetValues", "Value", "Value,Description", "Code,Name", "Description", "DescriptionEng")
            ' Nothing leaves the lookup columns empty; in Mode 2 the description fields hold
            ' queries that take the value as @PARAM0.
            Insert("Attributes", attrCols, "TST_PRJ", "Partner", "int", True, 2, Nothing, Nothing, Nothing, Nothing,
                   "SELECT PartnerName FROM Partners WHERE PartnersID=@PARAM0", "SELECT CONCAT('P-', @PARAM0)")
            Insert("Attributes", "ID, Name, DataType", "TST_LEN", "Length", "float")
            Insert("Attributes", "ID, Name, DataType", "TST_COL", "Colour", "str")
            ' Two values of TST_DEP in the same value set, each with a local and an English
            ' description.
            Insert("AttrValueSetValues", "AttrValueSetID, AttrID, Value, Description, DescriptionEng", 9501, "TST_DEP", "TST-10", "Sales", "Sales EN")
            Insert("AttrValueSetValues", "AttrValueSetID, AttrID, Value, Description, DescriptionEng", 9501, "TST_DEP", "TST-20", "Production", "Production EN")
            PartnerID = Insert("Partners", "PartnerName", "TST Partner")
            WarehouseID = Insert("WarehouseMaster", "WarehouseName", "TST Store")
            Insert("EmployeeMaster", "EmployeeNo, EmployeeName, EmployeeFullName", 95001, "Ivan", "Ivan Petrov")
            ' The same account key in two years, so lookups must choose by year.
            Insert("AccountMaster", "AccountKey, [Year], AccountDescription", "TST-411", 2023, "Old customers")
            Insert("AccountMaster", "AccountKey, [Year], AccountDescription", "TST-411", 2024, "Customers")
            BankID = Insert("BankAccounts", "BankName, IBAN, Currency", "TST Bank", "BG80BNBG96611020345678", "BGN")
            OrderID = Insert("SalesOrderHeader", "PartnersID, OrderDate", PartnerID, New Date(2024, 3, 5))
            Insert("SalesOrderHeader", "PartnersID, OrderDate", PartnerID, New Date(2024, 3, 20))
            Insert("SalesOrderHeader", "PartnersID, OrderDate", PartnerID, New Date(2024, 4, 2))
            ' The inner Insert runs first and its new identity becomes the group's type.
            GroupID = Insert("EntityGroups", "Name, EntityGroupTypeID", "North", Insert("EntityGroupType", "Name", "TST Regions"))
            ' Same nesting: the root folder is inserted first and "Bolts" is created under it.
            FolderID = Insert("exact.ComponentFolder", "Name, ParentID", "Bolts", Insert("exact.ComponentFolder", "Name", "TST Root"))
            ' Each array holds component ID, description, length and colour; each component gets
            ' one attribute row for length and one for colour.
            For Each c In {({"TST-C1", "Bolt M8", "3,5", "red"}), ({"TST-C2", "Nut", "10", "blue"}), ({"TST-C3", "Washer", "2", "red"})}
                Insert("exact.Component", "ID, Description, FolderID", c(0), c(1), FolderID)
                Insert("exact.ComponentAttr", "ComponentID, AttrID, Value", c(0), "TST_LEN", c(2))
                Insert("exact.ComponentAttr", "ComponentID, AttrID, Value", c(0), "TST_COL", c(3))
            Next
            ' The group's rows: two weighted TST_DEP values, 0.25 and 0.75, and a TST_PRJ row
            ' holding the partner ID as text, with no weight.
            Insert("AccGroupDetail", "AccGroupID, AttrID, Value, Weight", 9501, "TST_DEP", "TST-10", 0.25)
            Insert("AccGroupDetail", "AccGroupID, AttrID, Value, Weight", 9501, "TST_DEP", "TST-20", 0.75)
            Insert("AccGroupDetail", "AccGroupID, AttrID, Value", 9501, "TST_PRJ", CStr(PartnerID))
            Insert("GLJournalDetailAttr", "GLJournalDetailID, AttrID, AttrValueSetID, Value, Weight", 95001, "TST_DEP", 9501, "TST-20", 1)
            Insert("GLJournalDetailAttr", "GLJournalDetailID, AttrID, Value, Weight", 95001, "TST_PRJ", CStr(PartnerID), 0.5)
            ' Check queries with their record limits; TST-over counts every order, at least the
            ' three seeded ones, against a limit of 2.
            Insert("tblSys_CheckQueries", "ReportName, CheckQuery, SuppressMsg, MaxRecords", "TST-under", "SELECT COUNT(*) FROM SalesOrderHeader T WHERE T.OrderDate IS NOT NULL", True, 5)
            Insert("tblSys_CheckQueries", "ReportName, CheckQuery, SuppressMsg, MaxRecords", "TST-over", "SELECT COUNT(*) FROM SalesOrderHeader T", False, 2)
            Insert("tblSys_CheckQueries", "ReportName, CheckQuery, SuppressMsg, MaxRecords", "TST-date", "SELECT COUNT(*) FROM SalesOrderHeader T WHERE T.OrderDate >= '03/10/2024'", True, 5)
            ' Plain DDL, run only on the first Seed call in the process.
            h.ExecuteNonQuery("CREATE TABLE TST_Status (Code varchar(10) NOT NULL, Title nvarchar(50) NULL)")
            Insert("TST_Status", "Code, Title", "N", "New")
            Insert("TST_Status", "Code, Title", "C", "Closed")
        End SyncLock
        Return h
    End Function
End Module

''' <summary>A lookup control as the host has it: UpdateSystemAttrLookup sets these late bound.</summary>
Public Class LookupProbe
    ''' <summary>
    ''' Public fields with host-style names, so the late-bound assignments in UpdateSystemAttrLookup
    ''' find them by name.
    ''' </summary>
    Public RowMember, DisplayedFields, BoundColumn, ColumnHeaders, ParentChildRelation, Filter As String
    Public Mode As Integer
End Class

Public Class DimensionDbTests
    Inherits InvariantCultureTest

    <Fact>
    Public Sub DimensionSetsAndAttributesFromTheDatabase()
        SeededData.Seed()
        Dim pid = CStr(SeededData.PartnerID)

        ' A dimension group: value-set descriptions, the raw value where there is none, no weight is full weight.
        Dim grp = JournalDetailAttributeCollection.FromDimensionGroup(9501)
        ' Weights show as percent with one decimal, 0.25 as [%25.0]; the partner row has no weight
        ' and no value-set description, so it shows the raw ID and no bracket.
        Assert.Equal($"Department=Sales[%25.0]; Department=Production[%75.0]; Partner={pid}", grp.Description)
        ' IsSystem follows the Attributes row: only TST_PRJ was seeded as a system attribute.
        Assert.Equal({False, False, True}, grp.Select(Function(a) a.IsSystem).ToArray())

        ' An attribute key: a table-row attribute and a query attribute (Mode 2).
        Dim key = JournalDetailAttributeCollection.FromAttrKey($"TST_DEP,TST-20|TST_PRJ,{pid}")
        Assert.Equal("Department=Production; Partner=TST Partner", key.Description)
        ' The table-row attribute takes DescriptionEng; the query attribute runs its second query,
        ' giving "P-" and the partner ID.
        Assert.Equal({"Production EN", "P-" & pid}, key.Select(Function(a) a.ValueDescriptionEng).ToArray())
        ' An attribute without a RowMember gets no description from the key before it.
        Assert.Equal("Department=Production; Length=3", JournalDetailAttributeCollection.FromAttrKey("TST_DEP,TST-20|TST_LEN,3").Description)

        ' Bare dimensions get their names and descriptions through procAttrDescriptions.
        Dim bare As New JournalDetailAttributeCollection
        bare.AddDimension("TST_DEP", "TST-10")
        bare.AddDimension("TST_PRJ", pid)
        bare.LoadDescriptionsFromDB()
        Assert.Equal($"Department=Sales; Partner={pid}", bare.Description)
        Assert.Equal("Sales EN", bare(0).ValueDescriptionEng)
        Assert.Equal({False, True}, bare.Select(Function(a) a.IsSystem).ToArray())

        Assert.Equal("Production", DimensionHelper.GetAttributeValues("TST_DEP", "TST-20").Rows(0)("Description"))
        Assert.Equal("Sales", DimensionHelper.GetAttributeSetValues(9501, "TST-10").Rows(0)("Description"))
        ' Another set ID has no such value, so an empty table comes back rather than an exception.
        Assert.Equal(0, DimensionHelper.GetAttributeSetValues(9502, "TST-10").Rows.Count)
        Assert.Equal("Partner", DimensionHelper.GetAttribute("TST_PRJ").Rows(0)("Name"))
        Assert.True(DimensionHelper.CheckSystemAttribute("TST_PRJ"))
        Assert.False(DimensionHelper.CheckSystemAttribute("TST_DEP"))
        ' An unknown attribute answers False rather than throwing.
        Assert.False(DimensionHelper.CheckSystemAttribute("TST_NONE"))

        ' Object variables because the descriptions come back through ByRef parameters.
        Dim d1 As Object = "", d2 As Object = ""
        DimensionHelper.GetAttrDescriptions("TST_PRJ", pid, d1, d2)
        Assert.Equal({"TST Partner", "P-" & pid}, {d1, d2})
        DimensionHelper.GetAttrDescriptions("TST_DEP", "TST-10", d1, d2)
        Assert.Equal({"Sales", "Sales EN"}, {d1, d2})
        ' An attribute without a lookup leaves the outputs as they were.
        DimensionHelper.GetAttrDescriptions("TST_LEN", "3", d1, d2)
        Assert.Equal({"Sales", "Sales EN"}, {d1, d2})

        Dim lc As New LookupProbe With {.Filter = "old"}
        DimensionHelper.UpdateSystemAttrLookup("TST_DEP", lc)
        ' The fields joined in order: the seeded lookup columns, an empty relation, Mode 1, and
        ' Filter cleared from "old" to empty.
        Assert.Equal("AttrValueSetValues|Value,Description|Value|Code,Name||1|", String.Join("|", lc.RowMember, lc.DisplayedFields, lc.BoundColumn, lc.ColumnHeaders, lc.ParentChildRelation, lc.Mode, lc.Filter))
        Dim untouched As New LookupProbe With {.Filter = "kept"}
        DimensionHelper.UpdateSystemAttrLookup("TST_PRJ", untouched)
        ' A Mode 2 attribute leaves the control alone, so its filter survives.
        Assert.Equal("kept", untouched.Filter)

        ' A journal line's dimension rows: helper columns hidden, descriptions writable.
        Dim rows = DimensionHelper.GetOrderDetailAttributes(95001)
        Assert.Equal("GLJournalDetailAttr", rows.TableName)
        Assert.Equal({"TST_DEP", "TST_PRJ"}, rows.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("AttrID"))).ToArray())
        Assert.Equal(MappingType.Hidden, rows.Columns("RowMember").ColumnMapping)
        Assert.False(rows.Columns("ValueDescription").ReadOnly)
        ' The same rows read back into a collection give the partner's journal weight of 0.5 as
        ' [%50.0].
        Assert.Equal($"Department=Production; Partner={pid}[%50.0]", JournalDetailAttributeCollection.FromDataTable(rows).Description)
    End Sub
End Class
