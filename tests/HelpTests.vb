Imports System.IO

Public Class HelpTests
    <Fact>
    Public Sub CopyHelpCopiesIntoTheCurrentFolderAndReportsAMissingSource()
        Dim dir = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Dim oldDir = Environment.CurrentDirectory
        Directory.CreateDirectory(Path.Combine(dir, "cur"))
        Try
            Dim source = Path.Combine(dir, "new help.chm")
            File.WriteAllText(source, "help v2")
            Environment.CurrentDirectory = Path.Combine(dir, "cur")
            ' An older help file is already in the current folder, and the copy must overwrite it.
            File.WriteAllText("DraroVo.chm", "help v1")
            CommonRes.CopyHelp(source)
            Assert.Equal("help v2", File.ReadAllText(Path.Combine(dir, "cur", "DraroVo.chm")))

            ' A missing source is shown in the error box and not thrown.
            Dim text = ""
            ' The missing source is reported in a dialog rather than thrown, and the dialog's text
            ' is captured here for the checks below.
            Dialogs.Drive(Sub() CommonRes.CopyHelp(Path.Combine(dir, "none.chm")), Sub(box) text = Dialogs.MessageText(box))
            ' The message starts with the localized error text and names the missing file.
            Assert.StartsWith(CommonRes.CommonResManager.GetString("strError"), text)
            Assert.Contains("none.chm", text)
        Finally
            Environment.CurrentDirectory = oldDir
            Directory.Delete(dir, True)
            ErrHandlerTests.Clean()
        End Try
    End Sub
End Class
