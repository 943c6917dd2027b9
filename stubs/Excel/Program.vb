' Stand-in for excel.exe: SpreadsheetML.ShowInExcel starts "excel.exe" with the workbook's file name.
' Shows the SpreadsheetML workbook as text: per worksheet a line [name], then one line per row with
' the cells tab-separated (a cell with a formula shows the formula). The text goes to standard output
' and, when the environment variable EXCEL_STUB_OUT names a file, is appended to that file too, so a
' test can read what was shown.
Imports System.IO
Imports System.Text
Imports System.Xml

Module Program
    Function Main(args As String()) As Integer
        Const ss As String = ExcelWorkbook.ss
        Dim doc As New XmlDocument
        Using stream = File.OpenRead(args(0))
            doc.Load(stream)
        End Using

        Dim text As New StringBuilder
        For Each sheet As XmlElement In doc.GetElementsByTagName("Worksheet", ss)
            text.AppendLine("[" & sheet.GetAttribute("Name", ss) & "]")
            Dim rows = ExcelWorksheet.ByIndex(New ExcelWorksheet(sheet).Table, "Row")
            For r = 1 To If(rows.Count = 0, 0, rows.Keys.Last())
                Dim cells = ExcelWorksheet.ByIndex(If(rows.ContainsKey(r), rows(r), Nothing), "Cell")
                Dim line As New List(Of String)
                For c = 1 To If(cells.Count = 0, 0, cells.Keys.Last())
                    Dim cell = If(cells.ContainsKey(c), cells(c), doc.CreateElement("Cell"))
                    Dim data = cell.GetElementsByTagName("Data", ss)
                    Dim formula = cell.GetAttribute("Formula", ss)
                    line.Add(If(formula <> "", formula, If(data.Count = 0, "", data(0).InnerText)))
                Next
                text.AppendLine(String.Join(vbTab, line))
            Next
        Next

        Console.Write(text)
        Dim outFile = Environment.GetEnvironmentVariable("EXCEL_STUB_OUT")
        If Not String.IsNullOrEmpty(outFile) Then File.AppendAllText(outFile, text.ToString())
        Return 0
    End Function
End Module
