' Stand-in for Excel's automation object (ProgId "Excel.Application"), with only the members
' SpreadsheetML.FillExcelFile calls: Workbooks.Open, ActiveSheet.Range(address).Value, Save, Close
' and Quit. It works on "XML Spreadsheet 2003" (SpreadsheetML) files: the XML is read, cells are set
' and the XML is written back. Mono's CreateObject finds the class by its ProgId in any .dll/.exe in
' the program's folder or in the folder of the assembly that calls CreateObject.
Imports System.Globalization
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Xml

<ProgId("Excel.Application")>
Public Class ExcelApplication
    Public ReadOnly Property Workbooks As New ExcelWorkbooks

    ''' <summary>
    ''' Closes the workbooks still open, without saving them.
    ''' </summary>
    Public Sub Quit()
        Workbooks.Items.Clear()
    End Sub
End Class

Public Class ExcelWorkbooks
    Friend ReadOnly Items As New List(Of ExcelWorkbook)

    Public Function Open(fileName As String) As ExcelWorkbook
        Dim workbook As New ExcelWorkbook(Me, Path.GetFullPath(fileName))
        Items.Add(workbook)
        Return workbook
    End Function
End Class

Public Class ExcelWorkbook
    Friend Const ss As String = "urn:schemas-microsoft-com:office:spreadsheet"
    Private ReadOnly owner As ExcelWorkbooks
    Private ReadOnly fileName As String
    Friend ReadOnly Document As New XmlDocument

    Friend Sub New(owner As ExcelWorkbooks, fileName As String)
        Me.owner = owner
        Me.fileName = fileName
        Using stream = File.OpenRead(fileName)
            Document.Load(stream)
        End Using
    End Sub

    ''' <summary>
    ''' The sheet x:ExcelWorkbook/x:ActiveSheet names (0-based), else the first one.
    ''' </summary>
    Public ReadOnly Property ActiveSheet As ExcelWorksheet
        Get
            Dim active = Document.GetElementsByTagName("ActiveSheet", "urn:schemas-microsoft-com:office:excel")
            Dim index = If(active.Count = 0, 0, CInt(active(0).InnerText))
            Return New ExcelWorksheet(CType(Document.GetElementsByTagName("Worksheet", ss)(index), XmlElement))
        End Get
    End Property

    Public Sub Save()
        Using stream = File.Create(fileName)
            Document.Save(stream)
        End Using
    End Sub

    ''' <summary>
    ''' Changes not saved are dropped.
    ''' </summary>
    Public Sub Close()
        owner.Items.Remove(Me)
    End Sub
End Class

Public Class ExcelWorksheet
    Const ss As String = ExcelWorkbook.ss
    Friend ReadOnly Table As XmlElement

    Friend Sub New(sheet As XmlElement)
        Table = CType(sheet.GetElementsByTagName("Table", ss)(0), XmlElement)
    End Sub

    ''' <summary>
    ''' One cell in A1 style ("B3", "$B$3").
    ''' </summary>
    Public Function Range(address As String) As ExcelRange
        Dim a = address.Replace("$", "").ToUpperInvariant()
        Dim column = 0, i = 0
        While i < a.Length AndAlso Char.IsLetter(a(i))
            column = column * 26 + AscW(a(i)) - AscW("A"c) + 1
            i += 1
        End While
        Return New ExcelRange(Me, CInt(a.Substring(i)), column)
    End Function

    ''' <summary>
    ''' Rows of a table or cells of a row by their 1-based index: ss:Index sets it, otherwise it
    ''' follows the one before.
    ''' </summary>
    Friend Shared Function ByIndex(parent As XmlElement, name As String) As SortedDictionary(Of Integer, XmlElement)
        Dim result As New SortedDictionary(Of Integer, XmlElement)
        Dim index = 0
        If parent Is Nothing Then Return result
        For Each child In parent.ChildNodes.OfType(Of XmlElement)()
            If child.LocalName = name AndAlso child.NamespaceURI = ss Then
                Dim explicit = child.GetAttribute("Index", ss)
                index = If(explicit = "", index + 1, CInt(explicit))
                result(index) = child
            End If
        Next
        Return result
    End Function

    ''' <summary>
    ''' The row or cell at index; a missing one is added in order (with ss:Index) when create is set.
    ''' </summary>
    Friend Shared Function Find(parent As XmlElement, name As String, index As Integer, create As Boolean) As XmlElement
        Dim items = ByIndex(parent, name)
        If items.ContainsKey(index) Then Return items(index)
        If Not create OrElse parent Is Nothing Then Return Nothing
        Dim item = parent.OwnerDocument.CreateElement("ss", name, ss)
        item.SetAttribute("Index", ss, index.ToString())
        Dim nextItem = items.Where(Function(p) p.Key > index).Select(Function(p) p.Value).FirstOrDefault()
        If nextItem Is Nothing Then parent.AppendChild(item) Else parent.InsertBefore(item, nextItem)
        Return item
    End Function
End Class

Public Class ExcelRange
    Const ss As String = ExcelWorkbook.ss
    Private ReadOnly sheet As ExcelWorksheet
    Private ReadOnly row, column As Integer

    Friend Sub New(sheet As ExcelWorksheet, row As Integer, column As Integer)
        Me.sheet = sheet
        Me.row = row
        Me.column = column
    End Sub

    ''' <summary>
    ''' Number cells read as Double, DateTime as Date, Boolean as Boolean, others as String; an
    ''' empty cell as Nothing. Setting a value replaces the cell's data and drops its formula.
    ''' </summary>
    Public Property Value As Object
        Get
            Dim cell = ExcelWorksheet.Find(ExcelWorksheet.Find(sheet.Table, "Row", row, False), "Cell", column, False)
            Dim data = If(cell Is Nothing, Nothing, CType(cell.GetElementsByTagName("Data", ss)(0), XmlElement))
            If data Is Nothing Then Return Nothing
            Select Case data.GetAttribute("Type", ss)
                Case "Number" : Return Double.Parse(data.InnerText, CultureInfo.InvariantCulture)
                Case "DateTime" : Return Date.Parse(data.InnerText, CultureInfo.InvariantCulture)
                Case "Boolean" : Return data.InnerText = "1"
                Case Else : Return data.InnerText
            End Select
        End Get
        Set(value As Object)
            Dim cell = ExcelWorksheet.Find(ExcelWorksheet.Find(sheet.Table, "Row", row, True), "Cell", column, True)
            Expand("ExpandedRowCount", row)
            Expand("ExpandedColumnCount", column)
            cell.RemoveAttribute("Formula", ss)
            For Each old In cell.GetElementsByTagName("Data", ss).OfType(Of XmlElement)().ToList()
                cell.RemoveChild(old)
            Next
            If value Is Nothing OrElse value Is DBNull.Value Then Return

            Dim type As String, text As String
            Select Case System.Type.GetTypeCode(value.GetType())
                Case TypeCode.SByte To TypeCode.Decimal
                    type = "Number" : text = Convert.ToString(value, CultureInfo.InvariantCulture)
                Case TypeCode.DateTime
                    type = "DateTime" : text = CDate(value).ToString("yyyy-MM-ddTHH:mm:ss.fff", CultureInfo.InvariantCulture)
                Case TypeCode.Boolean
                    type = "Boolean" : text = If(CBool(value), "1", "0")
                Case Else
                    type = "String" : text = value.ToString()
            End Select
            Dim data = cell.OwnerDocument.CreateElement("ss", "Data", ss)
            data.SetAttribute("Type", ss, type)
            data.InnerText = text
            cell.PrependChild(data)
        End Set
    End Property

    ''' <summary>
    ''' A table that states its size (as Excel's own files do) must still cover every cell.
    ''' </summary>
    Private Sub Expand(name As String, count As Integer)
        Dim current = sheet.Table.GetAttribute(name, ss)
        If current <> "" AndAlso CInt(current) < count Then sheet.Table.SetAttribute(name, ss, count.ToString())
    End Sub
End Class
