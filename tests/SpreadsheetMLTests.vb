Imports System.Drawing
Imports System.Windows.Forms

Public Class SpreadsheetMLTests
    ''' <summary>
    ''' The SpreadsheetML namespace; both the elements and their ss: attributes are in it.
    ''' </summary>
    Private Shared ReadOnly ss As XNamespace = "urn:schemas-microsoft-com:office:spreadsheet"

    ''' <summary>Rows of the sheet, each as its StyleID and its cells as "data" or "=formula".</summary>
    Private Shared Function Rows(doc As System.Xml.XmlDocument) As List(Of String)
        ' The XmlDocument is re-read with LINQ to XML. A missing StyleID gives an empty string, so
        ' an unstyled row begins with "|", and a Formula attribute wins over the cell text.
        Return XDocument.Parse(doc.OuterXml).Descendants(ss + "Row").Select(
            Function(r) CStr(r.Attribute(ss + "StyleID")) & "|" & String.Join(";", r.Elements(ss + "Cell").Select(
                Function(c) If(c.Attribute(ss + "Formula") IsNot Nothing, CStr(c.Attribute(ss + "Formula")), c.Value)))).ToList()
    End Function

    <Fact>
    Public Sub MakeXmlFromDataTableWritesTitlesHeaderTypedCellsAndBarcodeColumn()
        Dim dt As New DataTable
        dt.Columns.Add("Item", GetType(String))
        dt.Columns.Add("Qty", GetType(Integer))
        dt.Columns.Add("Price", GetType(Double))
        dt.Columns.Add("Item_BarCode", GetType(String))
        dt.Rows.Add("Bolt", 12, 1234.5, "*B1*")
        ' The DBNull Qty must come out as an empty cell, as in "Nut;;0.25".
        dt.Rows.Add("Nut", DBNull.Value, 0.25, "*N1*")
        Dim doc = SpreadsheetML.MakeXML(dt, "ACME Ltd", "Stock", "May", SpreadsheetML.OrientationEnum.Landscape)

        ' The first two titles carry style 1, the third none; then comes one empty spacer row, the
        ' header with style 1, and the data rows.
        Assert.Equal({"1|ACME Ltd", "1|Stock", "|May", "|", "1|Item;Qty;Price;Item_BarCode",
                      "|Bolt;12;1234.5;*B1*", "|Nut;;0.25;*N1*"}, Rows(doc))
        Dim xdoc = XDocument.Parse(doc.OuterXml)
        Assert.Equal("Landscape", CStr(xdoc.Descendants().First(Function(e) e.Name.LocalName = "Layout").Attribute("Orientation")))
        ' Only the Item_BarCode column carries style BC.
        Assert.Equal({"", "", "", "BC"}, xdoc.Descendants(ss + "Column").Select(Function(c) CStr(c.Attribute(ss + "StyleID")) & "").ToArray())
        Dim cells = xdoc.Descendants(ss + "Row").Last().Elements(ss + "Cell").ToList()
        ' Cell data types follow the column types: String for the text columns, Number for the
        ' Integer and Double columns.
        Assert.Equal({"String", "Number", "Number", "String"}, cells.Select(Function(c) CStr(c.Element(ss + "Data").Attribute(ss + "Type"))).ToArray())
        ' The cell of the Double column carries style 2.
        Assert.Equal("2", CStr(cells(2).Attribute(ss + "StyleID")))
    End Sub

    <Fact>
    Public Sub MakeXmlFromGridSumsTaggedColumnAndKeepsBoldRows()
        ' AllowUserToAddRows False keeps the grid's blank new-entry row out of the output.
        Using dg As New DataGridView With {.AllowUserToAddRows = False}
            dg.Columns.Add("Item", "Item")
            dg.Columns.Add("Amount", "Amount")
            dg.Columns(1).ValueType = GetType(Double)
            ' A column tagged "sum" gets a formula in a closing totals row.
            dg.Columns(1).Tag = "sum"
            dg.Rows.Add("Bolt", 10.5)
            dg.Rows.Add("Nut", 2.0)
            dg.Rows.Add("Washer", 1.25)
            ' The bold row comes out with style 1, like the titles and header.
            dg.Rows(1).DefaultCellStyle.Font = New Font(dg.Font, FontStyle.Bold)
            ' An empty first title and Nothing for the third add no rows, leaving Sales, a spacer
            ' row and the header.
            Dim doc = SpreadsheetML.MakeXML(dg, "", "Sales", Nothing, SpreadsheetML.OrientationEnum.Portrait)

            ' The total uses relative R1C1 references from three rows up to one row up in the same
            ' column, covering Bolt to Washer; the total row has style 1 and an empty first cell.
            Assert.Equal({"1|Sales", "|", "1|Item;Amount", "|Bolt;10.5", "1|Nut;2", "|Washer;1.25", "1|;=SUM(R[-3]C:R[-1]C)"}, Rows(doc))
        End Using
        ' A sum in a column past Z.
        Using wide As New DataGridView With {.AllowUserToAddRows = False}
            For c = 1 To 27 : wide.Columns.Add("C" & c, "C" & c) : Next
            ' Column index 26 is the 27th column, past Z; the tag also matches in upper case.
            wide.Columns(26).Tag = "SUM"
            ' With one empty row, the range is R[-1]C to itself.
            wide.Rows.Add()
            Assert.EndsWith(";=SUM(R[-1]C:R[-1]C)", Rows(SpreadsheetML.MakeXML(wide, "", Nothing, Nothing, SpreadsheetML.OrientationEnum.Portrait)).Last())
        End Using
    End Sub
End Class
