''' <summary>
''' The rows issue 5's parameter, dimension, report and program tests read, inserted once per run
''' on the stand-in through the library's global helper. Every key starts with I5B (or 95…).
''' </summary>
Public Module Issue5Data
    Public PartnerID, WarehouseID, BankID, OrderID, GroupID, FolderID As Integer
    Private mSeeded As Boolean

    Private Function Insert(table As String, columns As String, ParamArray values() As Object) As Integer
        Dim names = String.Join(", ", values.Select(Function(v, i) "@PARAM" & i))
        Return GetInt(MSSqlHelper.GlobalMSSqlHelper.ExecuteScalar($"INSERT INTO {table} ({columns}) VALUES ({names}); SELECT SCOPE_IDENTITY()", values))
    End Function

    Public Function Seed() As MSSqlHelper
        Dim h = TestServer.InitGlobalHelpers()
        SyncLock GetType(Issue5Data)
            If mSeeded Then Return h
            mSeeded = True
            Const attrCols = "ID, Name, DataType, IsSystem, Mode, RowMember, BoundColumn, DisplayedFields, ColumnHeaders, DescField, DescField2"
            ' A lookup attribute (descriptions from a table row), a query attribute (Mode 2) and two component attributes.
            Insert("Attributes", attrCols, "I5B_DEP", "Department", "str", False, 1, "AttrValueSetValues", "Value", "Value,Description", "Code,Name", "Description", "DescriptionEng")
            Insert("Attributes", attrCols, "I5B_PRJ", "Partner", "int", True, 2, Nothing, Nothing, Nothing, Nothing,
                   "SELECT PartnerName FROM Partners WHERE PartnersID=@PARAM0", "SELECT CONCAT('P-', @PARAM0)")
            Insert("Attributes", "ID, Name, DataType", "I5B_LEN", "Length", "float")
            Insert("Attributes", "ID, Name, DataType", "I5B_COL", "Colour", "str")
            Insert("AttrValueSetValues", "AttrValueSetID, AttrID, Value, Description, DescriptionEng", 9501, "I5B_DEP", "I5B-10", "Sales", "Sales EN")
            Insert("AttrValueSetValues", "AttrValueSetID, AttrID, Value, Description, DescriptionEng", 9501, "I5B_DEP", "I5B-20", "Production", "Production EN")
            PartnerID = Insert("Partners", "PartnerName", "I5B Partner")
            WarehouseID = Insert("WarehouseMaster", "WarehouseName", "I5B Store")
            Insert("EmployeeMaster", "EmployeeNo, EmployeeName, EmployeeFullName", 95001, "Ivan", "Ivan Petrov")
            Insert("AccountMaster", "AccountKey, [Year], AccountDescription", "I5B-411", 2023, "Old customers")
            Insert("AccountMaster", "AccountKey, [Year], AccountDescription", "I5B-411", 2024, "Customers")
            BankID = Insert("BankAccounts", "BankName, IBAN, Currency", "I5B Bank", "BG80BNBG96611020345678", "BGN")
            OrderID = Insert("SalesOrderHeader", "PartnersID, OrderDate", PartnerID, New Date(2024, 3, 5))
            Insert("SalesOrderHeader", "PartnersID, OrderDate", PartnerID, New Date(2024, 3, 20))
            Insert("SalesOrderHeader", "PartnersID, OrderDate", PartnerID, New Date(2024, 4, 2))
            GroupID = Insert("EntityGroups", "Name, EntityGroupTypeID", "North", Insert("EntityGroupType", "Name", "I5B Regions"))
            FolderID = Insert("exact.ComponentFolder", "Name, ParentID", "Bolts", Insert("exact.ComponentFolder", "Name", "I5B Root"))
            For Each c In {({"I5B-C1", "Bolt M8", "3,5", "red"}), ({"I5B-C2", "Nut", "10", "blue"}), ({"I5B-C3", "Washer", "2", "red"})}
                Insert("exact.Component", "ID, Description, FolderID", c(0), c(1), FolderID)
                Insert("exact.ComponentAttr", "ComponentID, AttrID, Value", c(0), "I5B_LEN", c(2))
                Insert("exact.ComponentAttr", "ComponentID, AttrID, Value", c(0), "I5B_COL", c(3))
            Next
            Insert("AccGroupDetail", "AccGroupID, AttrID, Value, Weight", 9501, "I5B_DEP", "I5B-10", 0.25)
            Insert("AccGroupDetail", "AccGroupID, AttrID, Value, Weight", 9501, "I5B_DEP", "I5B-20", 0.75)
            Insert("AccGroupDetail", "AccGroupID, AttrID, Value", 9501, "I5B_PRJ", CStr(PartnerID))
            Insert("GLJournalDetailAttr", "GLJournalDetailID, AttrID, AttrValueSetID, Value, Weight", 95001, "I5B_DEP", 9501, "I5B-20", 1)
            Insert("GLJournalDetailAttr", "GLJournalDetailID, AttrID, Value, Weight", 95001, "I5B_PRJ", CStr(PartnerID), 0.5)
            Insert("tblSys_CheckQueries", "ReportName, CheckQuery, SuppressMsg, MaxRecords", "I5B-under", "SELECT COUNT(*) FROM SalesOrderHeader T WHERE T.OrderDate IS NOT NULL", True, 5)
            Insert("tblSys_CheckQueries", "ReportName, CheckQuery, SuppressMsg, MaxRecords", "I5B-over", "SELECT COUNT(*) FROM SalesOrderHeader T", False, 2)
            Insert("tblSys_CheckQueries", "ReportName, CheckQuery, SuppressMsg, MaxRecords", "I5B-date", "SELECT COUNT(*) FROM SalesOrderHeader T WHERE T.OrderDate >= '03/10/2024'", True, 5)
            h.ExecuteNonQuery("CREATE TABLE I5B_Status (Code varchar(10) NOT NULL, Title nvarchar(50) NULL)")
            Insert("I5B_Status", "Code, Title", "N", "New")
            Insert("I5B_Status", "Code, Title", "C", "Closed")
        End SyncLock
        Return h
    End Function
End Module

''' <summary>A lookup control as the host has it: UpdateSystemAttrLookup sets these late bound.</summary>
Public Class LookupProbe
    Public RowMember, DisplayedFields, BoundColumn, ColumnHeaders, ParentChildRelation, Filter As String
    Public Mode As Integer
End Class

Public Class DimensionDbTests
    Inherits InvariantCultureTest

    <Fact>
    Public Sub DimensionSetsAndAttributesFromTheDatabase()
        Issue5Data.Seed()
        Dim pid = CStr(Issue5Data.PartnerID)

        ' A dimension group: value-set descriptions, the raw value where there is none, no weight is full weight.
        Dim grp = JournalDetailAttributeCollection.FromDimensionGroup(9501)
        Assert.Equal($"Department=Sales[%25.0]; Department=Production[%75.0]; Partner={pid}", grp.Description)
        Assert.Equal({False, False, True}, grp.Select(Function(a) a.IsSystem).ToArray())

        ' An attribute key: a table-row attribute and a query attribute (Mode 2).
        Dim key = JournalDetailAttributeCollection.FromAttrKey($"I5B_DEP,I5B-20|I5B_PRJ,{pid}")
        Assert.Equal("Department=Production; Partner=I5B Partner", key.Description)
        Assert.Equal({"Production EN", "P-" & pid}, key.Select(Function(a) a.ValueDescriptionEng).ToArray())
        ' An attribute without a RowMember gets no description from the key before it.
        Assert.Equal("Department=Production; Length=3", JournalDetailAttributeCollection.FromAttrKey("I5B_DEP,I5B-20|I5B_LEN,3").Description)

        ' Bare dimensions get their names and descriptions through procAttrDescriptions.
        Dim bare As New JournalDetailAttributeCollection
        bare.AddDimension("I5B_DEP", "I5B-10")
        bare.AddDimension("I5B_PRJ", pid)
        bare.LoadDescriptionsFromDB()
        Assert.Equal($"Department=Sales; Partner={pid}", bare.Description)
        Assert.Equal("Sales EN", bare(0).ValueDescriptionEng)
        Assert.Equal({False, True}, bare.Select(Function(a) a.IsSystem).ToArray())

        Assert.Equal("Production", DimensionHelper.GetAttributeValues("I5B_DEP", "I5B-20").Rows(0)("Description"))
        Assert.Equal("Sales", DimensionHelper.GetAttributeSetValues(9501, "I5B-10").Rows(0)("Description"))
        Assert.Equal(0, DimensionHelper.GetAttributeSetValues(9502, "I5B-10").Rows.Count)
        Assert.Equal("Partner", DimensionHelper.GetAttribute("I5B_PRJ").Rows(0)("Name"))
        Assert.True(DimensionHelper.CheckSystemAttribute("I5B_PRJ"))
        Assert.False(DimensionHelper.CheckSystemAttribute("I5B_DEP"))
        Assert.False(DimensionHelper.CheckSystemAttribute("I5B_NONE"))

        Dim d1 As Object = "", d2 As Object = ""
        DimensionHelper.GetAttrDescriptions("I5B_PRJ", pid, d1, d2)
        Assert.Equal({"I5B Partner", "P-" & pid}, {d1, d2})
        DimensionHelper.GetAttrDescriptions("I5B_DEP", "I5B-10", d1, d2)
        Assert.Equal({"Sales", "Sales EN"}, {d1, d2})
        ' An attribute without a lookup leaves the outputs as they were.
        DimensionHelper.GetAttrDescriptions("I5B_LEN", "3", d1, d2)
        Assert.Equal({"Sales", "Sales EN"}, {d1, d2})

        Dim lc As New LookupProbe With {.Filter = "old"}
        DimensionHelper.UpdateSystemAttrLookup("I5B_DEP", lc)
        Assert.Equal("AttrValueSetValues|Value,Description|Value|Code,Name||1|", String.Join("|", lc.RowMember, lc.DisplayedFields, lc.BoundColumn, lc.ColumnHeaders, lc.ParentChildRelation, lc.Mode, lc.Filter))
        Dim untouched As New LookupProbe With {.Filter = "kept"}
        DimensionHelper.UpdateSystemAttrLookup("I5B_PRJ", untouched)
        Assert.Equal("kept", untouched.Filter)

        ' A journal line's dimension rows: helper columns hidden, descriptions writable.
        Dim rows = DimensionHelper.GetOrderDetailAttributes(95001)
        Assert.Equal("GLJournalDetailAttr", rows.TableName)
        Assert.Equal({"I5B_DEP", "I5B_PRJ"}, rows.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("AttrID"))).ToArray())
        Assert.Equal(MappingType.Hidden, rows.Columns("RowMember").ColumnMapping)
        Assert.False(rows.Columns("ValueDescription").ReadOnly)
        Assert.Equal($"Department=Production; Partner={pid}[%50.0]", JournalDetailAttributeCollection.FromDataTable(rows).Description)
    End Sub
End Class
