' Rights and roles, attribute value lists and document statuses, against the SQL Server stand-in.
Public Class RightsAndStatusTests
    ''' <summary>
    ''' Besides returning Db, this sets the global helpers that the tested functions use.
    ''' </summary>
    Private Shared ReadOnly Db As MSSqlHelper = TestServer.InitGlobalHelpers()
    ''' <summary>
    ''' xUnit builds a new instance for each test, so this shared flag stops the seed rows from
    ''' being inserted twice.
    ''' </summary>
    Private Shared mSeeded As Boolean

    ' Employee 5001 holds P5SALES (with a note); P5BOSS exists, held by 5002 only. Module 5001 grants
    ' P5SALES Allow 6 / Deny 2 and P5BOSS Allow 8.
    Private Shared Function Role(code As String, employee As Integer, notes As String) As Integer
        Db.ExecuteNonQuery("INSERT INTO EmployeeRole (Code, Name) VALUES (@PARAM0, @PARAM0)", code)
        ' Assigning to Role sets the function's result: the new role's ID read back by its code,
        ' which the member insert then uses.
        Role = GetInt(Db.ExecuteScalar("SELECT ID FROM EmployeeRole WHERE Code=@PARAM0", code))
        Db.ExecuteNonQuery("INSERT INTO EmployeeRoleMember (EmployeeRoleID, EmployeeID, Notes) VALUES (@PARAM0, @PARAM1, @PARAM2)", Role, employee, notes)
    End Function

    Public Sub New()
        ' The user is set before the seeding check, so each test starts as employee 5001 in group
        ' Admin, even after another test has changed the group.
        CurrentUser = New TelvaRaUser With {.EmployeeID = 5001, .UserName = "ivan", .UserGroupName = "Admin"}
        If mSeeded Then Return
        mSeeded = True
        Dim sales = Role("P5SALES", 5001, "north"), boss = Role("P5BOSS", 5002, "")
        Db.ExecuteNonQuery("INSERT INTO SystemModule (ID, Name) VALUES (5001, 'P5 module')")
        Db.ExecuteNonQuery("INSERT INTO EmployeeRoleItemAccess (EmployeeRoleID, SystemItemID, Allow, [Deny]) VALUES (@PARAM0, 5001, 6, 2)", sales)
        Db.ExecuteNonQuery("INSERT INTO EmployeeRoleItemAccess (EmployeeRoleID, SystemItemID, Allow, [Deny]) VALUES (@PARAM0, 5001, 8, 0)", boss)
        ' Each array is Value, Serial, Obsolete. The Serials order New (1), Approved (2), Done
        ' (3); Old has Obsolete 1.
        For Each v In {({"Approved", 2, 0}), ({"New", 1, 0}), ({"Done", 3, 0}), ({"Old", 0, 1})}
            Db.ExecuteNonQuery("INSERT INTO AttrValueSetValues (AttrID, Value, Description, DescriptionEng, Disabled, Obsolete, Serial) VALUES ('P5STATUS', @PARAM0, @PARAM0, @PARAM0, 0, @PARAM2, @PARAM1)", v(0), v(1), v(2))
        Next
    End Sub

    <Fact>
    Public Sub RightsAndRolesOfTheCurrentUser()
        ' Allow 6 And Not Deny 2 = 4: "A"; the role the user lacks adds nothing.
        Assert.Equal("A", GetUserModuleRights(5001))
        ' A module with no access rows gives "N".
        Assert.Equal("N", GetUserModuleRights(5999))
        Dim other As New TelvaRaUser With {.EmployeeID = 5002, .UserGroupName = "users"}
        ' The two-argument form checks the employee given: 5001 holds P5SALES and 5002 does not.
        Assert.True(other.IsInRole("P5SALES", 5001))
        Assert.False(other.IsInRole("P5SALES", 5002))
        ' The short form checks the current user, not the instance.
        Assert.True(other.IsInRole("P5SALES"))
        ' The current user, 5001, does not hold P5BOSS.
        Assert.False(other.IsInRole("P5BOSS"))
        ' An unknown role gives the default.
        Assert.True(other.IsInRole("P5NONE", 5001, True))
        Assert.False(other.IsInRole("P5NONE"))
        ' RoleNotes returns the current user's membership notes. P5BOSS is held only by 5002, so
        ' that call returns none.
        Assert.Equal({"north"}, CurrentUser.RoleNotes("P5SALES"))
        Assert.Empty(CurrentUser.RoleNotes("P5BOSS"))
        ' RoleExists asks only whether the role is defined, not whether the user holds it.
        Assert.True(CurrentUser.RoleExists("P5BOSS"))
        Assert.False(CurrentUser.RoleExists("P5NONE"))
        ' The instance's group is "users", yet this returns True, and it turns False only when
        ' CurrentUser's group changes, so IsAdmin follows CurrentUser.
        Assert.True(other.IsAdmin())
        CurrentUser.UserGroupName = "users"
        Assert.False(CurrentUser.IsAdmin())
    End Sub

    <Fact>
    Public Sub StatusesAndTheirRules()
        ' Obsolete values are left out; the rest come in Serial order.
        Assert.Equal({"New", "Approved", "Done"}, GetInternalAttributeValues("P5STATUS").Rows.Cast(Of DataRow).Select(Function(r) r("Value")))
        ' SecurityStatus loads the same non-obsolete values, in Serial order.
        Dim status As New SecurityStatus("P5STATUS")
        Assert.Equal({"New", "Approved", "Done"}, status.Statuses)
        status.CurrentStatus = "New"
        status.CurrentStatus = "Approved"
        ' After setting New and then Approved, OriginalStatus reads New.
        Assert.Equal("New", status.OriginalStatus)
        ' With no rules, every transition is allowed.
        Assert.True(status.CheckRules("Approved", "Done"))
        status.Rules.Add(New SecurityStatusRule("New", "Approved", "P5SALES", ""))
        status.Rules.Add(New SecurityStatusRule("Approved", "Done", "P5BOSS", ""))
        status.Rules.Add(New SecurityStatusRule("Done", "New", "", ""))
        Assert.True(status.CheckRules("New", "Approved"))
        ' The transition from Approved to Done needs P5BOSS, which the current user lacks.
        Assert.False(status.CheckRules("Approved", "Done"))
        ' A rule with an empty role lets any user make that transition.
        Assert.True(status.CheckRules("Done", "New"))
        ' Once rules exist, a transition that no rule names is refused.
        Assert.False(status.CheckRules("New", "Done"))
    End Sub
End Class
