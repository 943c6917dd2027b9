Imports System.Drawing
Imports System.Windows.Forms

Public Class RegistryTests
    ''' <summary>
    ''' All test values go under this key, and the Finally block deletes the whole key.
    ''' </summary>
    Const Key As String = "JalvoLiaTests"

    <Fact>
    Public Sub RegistryHelpersReadWriteAndDeleteUnderTheRoot()
        Try
            ' The test starts from a missing key, so the defaults below come from absence.
            Assert.False(CommonRes.RegistryKeyExists(Key))
            ' No key: every reader gives its default.
            Assert.Equal("", CommonRes.GetValueFromRegistry(Key, "Qty"))
            Assert.Equal(7, CommonRes.RegistryInt(Key, "Qty", 7))
            Assert.True(CommonRes.RegistryBool(Key, "On", True))
            Assert.Equal(2.5, CommonRes.RegistryDbl(Key, "Rate", 2.5))
            Assert.Equal("def", CommonRes.RegistryStr(Key, "Name", "def"))

            ' " 42 " is read back as 42 and "no" as False. Rate is written with the culture's
            ' ToString, so RegistryDbl reads back 1.25.
            CommonRes.SaveValueInRegistry(Key, "Qty", " 42 ")
            CommonRes.SaveValueInRegistry(Key, "On", "no")
            CommonRes.SaveValueInRegistry(Key, "Rate", (1.25).ToString())
            CommonRes.SaveValueInRegistry(Key, "Name", "Sofia")
            ' Saving under Key\Sub creates the subkey as well.
            CommonRes.SaveValueInRegistry(Key & "\Sub", "x", "1")
            Assert.True(CommonRes.RegistryKeyExists(Key & "\Sub"))
            Assert.True(CommonRes.RegistryValueExists(Key, "Name"))
            Assert.False(CommonRes.RegistryValueExists(Key, "Other"))
            Assert.Equal("Sofia", CommonRes.GetValueFromRegistry(Key, "Name"))
            Assert.Equal(42, CommonRes.RegistryInt(Key, "Qty", 7))
            Assert.False(CommonRes.RegistryBool(Key, "On", True))
            Assert.Equal(1.25, CommonRes.RegistryDbl(Key, "Rate"))
            Assert.Equal("Sofia", CommonRes.RegistryStr(Key, "Name", "def"))

            ' Key present, value absent or not convertible: the default again.
            Assert.Equal(7, CommonRes.RegistryInt(Key, "Name", 7))
            Assert.True(CommonRes.RegistryBool(Key, "Name", True))
            Assert.Equal(3.0, CommonRes.RegistryDbl(Key, "Missing", 3))
            Assert.Equal("def", CommonRes.RegistryStr(Key, "Missing", "def"))

            CommonRes.DeleteRegistryValue(Key, "Name")
            Assert.False(CommonRes.RegistryValueExists(Key, "Name"))
            ' DeleteRegistryKey takes the parent key and then the subkey name, and the parent
            ' survives.
            CommonRes.DeleteRegistryKey(Key, "Sub")
            Assert.False(CommonRes.RegistryKeyExists(Key & "\Sub"))
            Assert.True(CommonRes.RegistryKeyExists(Key))
        Finally
            ' An empty parent deletes the test key itself from the root.
            CommonRes.DeleteRegistryKey("", Key)
        End Try
        Assert.False(CommonRes.RegistryKeyExists(Key))
    End Sub

    <Fact>
    Public Sub FormPositionAndSplittersComeBackFromTheRegistry()
        Const Name As String = "OrderRequirements.frmOrderRequirements"
        ' Whether the key existed beforehand is noted, so cleanup removes only a key this test
        ' created.
        Dim existed = CommonRes.RegistryKeyExists(Name)
        Try
            ' Both forms are built alike. pnlSO sits inside pnlMain's Panel2, and pnlMain sits
            ' inside a plain panel, so FindControl has to search nested levels.
            Dim make = Function()
                           Dim f As New Form With {.StartPosition = FormStartPosition.Manual, .Size = New Size(600, 400)}
                           Dim outer As New Panel With {.Name = "outer", .Dock = DockStyle.Fill}
                           Dim main As New SplitContainer With {.Name = "pnlMain", .Dock = DockStyle.Fill}
                           main.Panel2.Controls.Add(New SplitContainer With {.Name = "pnlSO", .Dock = DockStyle.Fill})
                           outer.Controls.Add(main)
                           f.Controls.Add(outer)
                           Return f
                       End Function
            Using f1 As Form = make(), f2 As Form = make()
                Assert.Equal("pnlMain", CommonRes.FindControl(f1, "pnlSO").Parent.Parent.Name)
                Assert.Null(CommonRes.FindControl(f1, "nothere"))
                f1.Location = New Point(33, 44)
                f1.Size = New Size(520, 380)
                DirectCast(CommonRes.FindControl(f1, "pnlMain"), SplitContainer).SplitterDistance = 140
                DirectCast(CommonRes.FindControl(f1, "pnlSO"), SplitContainer).SplitterDistance = 70
                ' SaveFormPos stores the location, size and both splitter distances of f1.
                ' LoadFormPos puts them on a fresh f2 in the Normal window state.
                CommonRes.SaveFormPos(f1, Name)

                CommonRes.LoadFormPos(f2, Name)
                Assert.Equal(New Point(33, 44), f2.Location)
                Assert.Equal(New Size(520, 380), f2.Size)
                Assert.Equal(FormWindowState.Normal, f2.WindowState)
                Assert.Equal(140, DirectCast(CommonRes.FindControl(f2, "pnlMain"), SplitContainer).SplitterDistance)
                Assert.Equal(70, DirectCast(CommonRes.FindControl(f2, "pnlSO"), SplitContainer).SplitterDistance)
            End Using
        Finally
            If Not existed Then CommonRes.DeleteRegistryKey("", Name)
        End Try
    End Sub
End Class
