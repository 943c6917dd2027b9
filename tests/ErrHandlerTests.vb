Imports System.IO
Imports System.Windows.Forms

''' <summary>
''' Opens a modal dialog by calling show; a timer ticking inside the dialog's loop hands the dialog
''' once to act, then closes it if it is still open. Returns True when it had to close it that way.
''' </summary>
Friend Module Dialogs
    Function Drive(show As Action, act As Action(Of Form)) As Boolean
        Dim seen As Form = Nothing, forced = False
        ' A Windows Forms timer ticks on the UI thread's message loop, which the modal dialog
        ' keeps pumping while show is blocked.
        Using t As New Timer With {.Interval = 150}
            AddHandler t.Tick, Sub()
                                   If seen Is Nothing Then
                                       If Application.OpenForms.Count = 0 Then Return
                                       ' The first tick that finds a form takes the newest one as
                                       ' the dialog and hands it to act exactly once.
                                       seen = Application.OpenForms(Application.OpenForms.Count - 1)
                                       act(seen)
                                   ElseIf seen.Visible Then
                                       forced = True
                                       seen.Close()
                                   End If
                               End Sub
            t.Start()
            show()
            ' Stopped as soon as show returns, so no tick can reach forms opened later.
            t.Stop()
        End Using
        ' Fails the test if no form ever appeared while show ran.
        Assert.NotNull(seen)
        Return forced
    End Function

    ''' <summary>The text a MessageBox shows (Mono keeps it in a private field of its form).</summary>
    Function MessageText(box As Form) As String
        Dim field = box.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
        Return CStr(field.GetValue(box))
    End Function
End Module

Public Class ErrHandlerTests
    ''' <summary>
    ''' The log and its backup sit next to the application; Clean removes both, and File.Delete does
    ''' not throw when a file is absent.
    ''' </summary>
    Private Shared ReadOnly logFile As String = Path.Combine(Application.StartupPath, "err.log")
    Private Shared ReadOnly bakFile As String = Path.Combine(Application.StartupPath, "err.bak")

    Friend Shared Sub Clean()
        File.Delete(logFile)
        File.Delete(bakFile)
    End Sub

    <Fact>
    Public Sub ShowErrShowsTheBoxAndLogsNextToTheApplication()
        Clean()
        Try
            Dim ex As Exception
            Try
                ' Thrown and caught so the exception has a stack trace and an inner exception.
                Throw New InvalidOperationException("disk full", New IOException("inner cause"))
            Catch e As Exception
                ex = e
            End Try
            Dim caption = "", text = ""
            Dialogs.Drive(Sub() ErrHandler.ShowErr(ex), Sub(box)
                                                            caption = box.Text
                                                            text = Dialogs.MessageText(box)
                                                        End Sub)
            Assert.Equal("DraroVo", caption)
            ' The message is the strError resource text followed by the exception's message.
            Assert.Equal(CommonRes.CommonResManager.GetString("strError") & "disk full", text)
            Dim log = File.ReadAllText(logFile)
            Assert.Contains("<Error Timestamp=""", log)
            Assert.Contains("System.InvalidOperationException" & Environment.NewLine & "disk full", log)
            ' Both the outer and the inner exception are written, each as type name, newline,
            ' message.
            Assert.Contains("System.IO.IOException" & Environment.NewLine & "inner cause", log)
            Assert.Contains("</Error>", log)

            ' A given message replaces the resource text; log:=False writes nothing.
            Dialogs.Drive(Sub() ErrHandler.ShowErr(New Exception("x"), "Custom text", False), Sub(box) text = Dialogs.MessageText(box))
            Assert.Equal("Custom text", text)
            ' An unchanged log shows log:=False wrote nothing.
            Assert.Equal(log, File.ReadAllText(logFile))
        Finally
            Clean()
        End Try
    End Sub

    <Fact>
    Public Sub LogMsgWritesOnlyWithDebugSettingAndLogRotatesPastOneMegabyte()
        ' The global user and connection are saved so the Finally can restore them for other
        ' tests.
        Dim oldUser = CommonRes.CurrentUser, oldConn = CommonRes.DataConnection
        ' The shared constructor; invoking it reruns ErrHandler's start-up code.
        Dim init = GetType(ErrHandler).TypeInitializer
        Clean()
        Try
            CommonRes.CurrentUser = New CommonRes.TelvaRaUser With {.UserName = "ivan"}
            ' Never opened here: the test only expects the catalog name, Stock, to show up in the
            ' log's DB attribute.
            CommonRes.DataConnection = New SqlClient.SqlConnection("Data Source=tcp:127.0.0.1,1;Initial Catalog=Stock")
            ' The setting is read when the class starts; rerunning its start-up code reads it again.
            init.Invoke(Nothing, Nothing)
            ErrHandler.LogMsg("not written", "t0")
            Assert.False(File.Exists(logFile))

            CommonRes.GlobalSettings.Add(True, "log_debug_info")
            init.Invoke(Nothing, Nothing)
            ErrHandler.LogMsg("stock recount", "T1")
            ErrHandler.LogErr(New ArgumentException("bad qty"))
            Dim log = File.ReadAllText(logFile)
            ' A 17-digit timestamp, the user, the database and the tag, with the message inside
            ' the element.
            Assert.Matches("<Msg Timestamp=""\d{17}"" AppUser=""ivan"" .* DB=""Stock"" Tag=""T1"" >\s+stock recount\s+</Msg>", log)
            Assert.Contains("AppUser=""ivan""", log.Substring(log.IndexOf("<Error")))
            Assert.Contains("bad qty", log)

            ' Past 1 MB the log becomes err.bak at start-up, replacing an older backup.
            File.WriteAllText(bakFile, "old backup")
            ' One megabyte of filler pushes the log past the size checked at start-up.
            File.AppendAllText(logFile, New String("x"c, 1024 * 1024))
            Dim big = New FileInfo(logFile).Length
            init.Invoke(Nothing, Nothing)
            Assert.False(File.Exists(logFile))
            ' The backup has the log's exact length, so the log was moved over the old backup, not
            ' merged with it.
            Assert.Equal(big, New FileInfo(bakFile).Length)
            ErrHandler.LogMsg("fresh", "T2")
            Assert.Contains("fresh", File.ReadAllText(logFile))
        Finally
            ' Removing the setting and rerunning start-up returns ErrHandler to not writing
            ' messages for later tests.
            If CommonRes.GlobalSettings.Contains("log_debug_info") Then CommonRes.GlobalSettings.Remove("log_debug_info")
            GetType(ErrHandler).TypeInitializer.Invoke(Nothing, Nothing)
            CommonRes.CurrentUser = oldUser
            CommonRes.DataConnection = oldConn
            Clean()
        End Try
    End Sub

    <Fact>
    Public Sub FrmMessageShowsTheTextAndItsButtonClosesIt()
        Dim shown = ""
        Dim forced = Dialogs.Drive(Sub() frmMessage.ShowError("Record locked by another user"),
                                   Sub(dlg)
                                       ' Find with True also searches child controls; the first
                                       ' match is taken.
                                       shown = dlg.Controls.Find("txtMessage", True)(0).Text
                                       DirectCast(dlg.Controls.Find("btnOK", True)(0), Button).PerformClick()
                                   End Sub)
        Assert.Equal("Record locked by another user", shown)
        ' False means the OK button closed the dialog before the timer had to.
        Assert.False(forced, "the OK button left the dialog open")
    End Sub
End Class
