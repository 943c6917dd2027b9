Imports System.IO

''' <summary>
''' ShowInExcel and FillExcelFile against the Excel stand-ins in stubs/Excel (excel.exe and the
''' Excel.Application class), which the test project's reference copies next to this assembly.
''' </summary>
Public Class ExcelStandInTests
    ''' <summary>
    ''' The SpreadsheetML element namespace; rows and cells are looked up by qualified name, so an
    ''' unqualified "Row" would match nothing in the saved workbook.
    ''' </summary>
    Private Shared ReadOnly ss As XNamespace = "urn:schemas-microsoft-com:office:spreadsheet"

    ''' <summary>
    ''' The fixture has a header and two data rows, and both tests expect exactly these values back,
    ''' so changing a value here means changing the expected strings below.
    ''' </summary>
    Private Shared Function Table() As DataTable
        Dim dt As New DataTable
        dt.Columns.Add("Item", GetType(String))
        dt.Columns.Add("Qty", GetType(Integer))
        dt.Rows.Add("Bolt", 12)
        dt.Rows.Add("Nut", 3)
        Return dt
    End Function

    <Fact>
    Public Sub ShowInExcelSavesTheWorkbookAndStartsExcel()
        Dim dir = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(dir)
        Dim oldDir = Environment.CurrentDirectory
        Try
            Environment.SetEnvironmentVariable("EXCEL_STUB_OUT", Path.Combine(dir, "shown.txt"))
            ' Mono starts a managed excel.exe by its bare name from the current folder.
            Environment.CurrentDirectory = AppDomain.CurrentDomain.BaseDirectory
            SpreadsheetML.ShowInExcel(Table(), Path.Combine(dir, "stock list.xml"), "", "Stock", Nothing, SpreadsheetML.OrientationEnum.Portrait)
            Assert.True(File.Exists(Path.Combine(dir, "stock list.xml")))
            Dim shown = ""
            ' Excel runs as a separate process, so its output appears later; this polls up to 150
            ' times at 100 ms, about 15 seconds, and stops once the last data row "Nut" has
            ' arrived.
            For i = 1 To 150
                If File.Exists(Path.Combine(dir, "shown.txt")) Then shown = File.ReadAllText(Path.Combine(dir, "shown.txt"))
                If shown.Contains("Nut") Then Exit For
                Threading.Thread.Sleep(100)
            Next
            ' The expected text is the sheet name, the title "Stock", a blank line, then the
            ' header and both rows joined by tabs; CRLF is turned into LF so either line ending
            ' compares equal.
            Assert.Equal(String.Join(vbLf, "[Sheet1]", "Stock", "", "Item" & vbTab & "Qty", "Bolt" & vbTab & "12", "Nut" & vbTab & "3", ""),
                         shown.Replace(vbCrLf, vbLf))
        Finally
            ' Undoing the variable, the folder and the directory in Finally keeps a failed
            ' assertion from leaking into other tests.
            Environment.SetEnvironmentVariable("EXCEL_STUB_OUT", Nothing)
            Environment.CurrentDirectory = oldDir
            Directory.Delete(dir, True)
        End Try
    End Sub

    <Fact>
    Public Sub FillExcelFileWritesCellsOfTheActiveSheetAndRestoresTheCulture()
        Dim file = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName() & ".xml")
        Dim oldCulture = Threading.Thread.CurrentThread.CurrentCulture
        Try
            SpreadsheetML.MakeXML(Table(), "", Nothing, Nothing, SpreadsheetML.OrientationEnum.Portrait).Save(file)
            ' The culture is switched only after saving, so the check that follows shows that
            ' FillExcelFile itself puts the caller's culture back.
            Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("bg-BG")
            ' Addresses refer to the active sheet: B3 overwrites the quantity 3 of Nut with 40,
            ' and row 4 is a new row.
            SpreadsheetML.FillExcelFile(file, New Dictionary(Of String, Object) From {{"B3", 40}, {"A4", "Total"}, {"B4", 52.5}})
            Assert.Equal("bg-BG", Threading.Thread.CurrentThread.CurrentCulture.Name)

            Dim rows = XDocument.Load(file).Descendants(ss + "Row").Select(
                Function(r) String.Join(";", r.Elements(ss + "Cell").Select(Function(c) c.Value))).ToArray()
            ' The value 52.5 comes out with a decimal point even though bg-BG writes a comma.
            Assert.Equal({"Item;Qty", "Bolt;12", "Nut;40", "Total;52.5"}, rows)
            ' A missing workbook is thrown to the caller.
            Assert.ThrowsAny(Of Exception)(Sub() SpreadsheetML.FillExcelFile(file & ".none", New Dictionary(Of String, Object)))
            ' The culture is put back on the failing path as well.
            Assert.Equal("bg-BG", Threading.Thread.CurrentThread.CurrentCulture.Name)
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = oldCulture
            IO.File.Delete(file)
        End Try
    End Sub
End Class
