' Builds Excel XML Spreadsheet workbooks from a DataGridView or a DataTable, opens them in Excel,
' and fills cells of an existing workbook through Excel automation. Each MakeXML overload loads
' the fixed baseXML template and sets the page orientation. It then appends columns, heading rows,
' a header row and one row per data row through AddColumn, AddRow and AddCell, in that order. Rows
' and cells refer to the template's style IDs: 1 for bold, 2 for the #,##0.00 number format and BC
' for barcode columns. ShowInExcel saves the result to a file and starts excel.exe on it.
Option Compare Text

Imports System.Xml
Imports System.Windows.Forms
Public Class SpreadsheetML
    ''' <summary>
    ''' Every element is created in this namespace with the ss prefix, and the Table element is
    ''' looked up by it.
    ''' </summary>
    Const uri As String = "urn:schemas-microsoft-com:office:spreadsheet"
    Const pref As String = "ss"

    ''' <summary>
    ''' The style IDs defined here are the only ones AddRow and AddCell reference; MakeXML fills the
    ''' empty Table.
    ''' </summary>
    Const baseXML = "<?xml version=""1.0""?>" _
                    & "<ss:Workbook xmlns:ss=""urn:schemas-microsoft-com:office:spreadsheet"" xmlns:x=""urn:schemas-microsoft-com:office:excel"">" _
                    & "  <ss:Styles>" _
                    & "    <ss:Style ss:ID=""1"">" _
                    & "      <ss:Font ss:Bold=""1""/>" _
                    & "    </ss:Style>" _
                    & "    <ss:Style ss:ID=""2"">" _
                    & "      <ss:NumberFormat ss:Format=""#,##0.00""/>" _
                    & "    </ss:Style>" _
                    & "    <ss:Style ss:ID=""BC"">" _
                    & "      <ss:Font ss:FontName=""IDAutomationHC39M"" ss:Size=""8"" />" _
                    & "    </ss:Style>" _
                    & "  </ss:Styles>" _
                    & "  <ss:Worksheet ss:Name=""Sheet1"">" _
                    & "    <WorksheetOptions xmlns=""urn:schemas-microsoft-com:office:excel"">" _
                    & "       <PageSetup>" _
                    & "           <Layout Orientation=""Portrait""/>" _
                    & "        </PageSetup>" _
                    & "    </WorksheetOptions>" _
                    & "    <ss:Table>" _
                    & "    </ss:Table>" _
                    & "  </ss:Worksheet>" _
                    & "</ss:Workbook>"

    Enum OrientationEnum
        Portrait
        Landscape
    End Enum

    ''' <summary>
    ''' Shared by all AddCell calls, so Double values always use "." as the decimal separator
    ''' whatever the thread culture; for example, 1234.5 is written as 1234.5, not 1234,5.
    ''' </summary>
    Private Shared formatProvider As New Globalization.NumberFormatInfo

    Shared Sub New()
        formatProvider.NumberDecimalSeparator = "."
        formatProvider.PercentDecimalSeparator = "."
        formatProvider.CurrencyDecimalSeparator = "."
    End Sub
    Public Shared Sub ShowInExcel(dg As DataGridView, company As String, title As String, subTitle As String, pageOrientation As OrientationEnum)
        ' The temp folder under the startup path must already exist, since XmlDocument.Save does
        ' not create it; the random name keeps repeated exports from overwriting each other.
        Dim filename = Application.StartupPath & "\temp\" & IO.Path.GetRandomFileName & ".xml"
        MakeXML(dg, company, title, subTitle, pageOrientation).Save(filename)
        ' The path is wrapped in quotes so a startup path containing spaces reaches Excel as one
        ' argument.
        Process.Start("excel.exe", """" & filename & """")
    End Sub
    Public Shared Sub ShowInExcel(dt As DataTable, fileName As String, company As String, title As String, subTitle As String, pageOrientation As OrientationEnum)
        ' Under VB string comparison Nothing equals "", so a Nothing fileName also gets a temp
        ' name.
        If fileName = "" Then
            fileName = Application.StartupPath & "\temp\" & IO.Path.GetRandomFileName & ".xml"
        End If
        MakeXML(dt, company, title, subTitle, pageOrientation).Save(fileName)
        Process.Start("excel.exe", """" & fileName & """")

    End Sub
    Public Shared Function MakeXML(dg As DataGridView, company As String, title As String, subTitle As String, pageOrientation As OrientationEnum) As XmlDocument
        Dim doc As New XmlDocument
        doc.LoadXml(baseXML)
        Dim table = DirectCast(doc.GetElementsByTagName("Table", uri)(0), XmlElement)
        Dim row As XmlElement, i As Integer, c As Integer, rowStyle As Integer
        'Setting page orientation
        row = DirectCast(doc.GetElementsByTagName("Layout")(0), XmlElement)
        If pageOrientation = OrientationEnum.Portrait Then
            row.Attributes("Orientation").Value = "Portrait"
        ElseIf pageOrientation = OrientationEnum.Landscape Then
            row.Attributes("Orientation").Value = "Landscape"
        End If
        'Columns
        For Each col As DataGridViewColumn In dg.Columns
            AddColumn(doc, table, col.Width)
        Next

        'Company, Title and Subtitles
        If Not String.IsNullOrWhiteSpace(company) Then
            ' i counts heading rows and c later counts data rows from the same start, so only the
            ' difference c - i is used.
            i += 1
            row = AddRow(doc, table, 1)
            AddCell(doc, row, company, GetType(String))
        End If
        If Not title Is Nothing Then
            i += 1
            row = AddRow(doc, table, 1)
            AddCell(doc, row, title, GetType(String))
            ' The subtitle row is not counted in i, which only serves as the baseline for c.
            If Not subTitle Is Nothing Then
                row = AddRow(doc, table)
                AddCell(doc, row, subTitle, GetType(String))
            End If
            i += 1
            ' This blank row separates the headings from the column header.
            AddRow(doc, table)
        End If

        'Colums Header
        i += 1
        row = AddRow(doc, table, 1)
        For Each col As DataGridViewColumn In dg.Columns
            AddCell(doc, row, col.HeaderText, GetType(String))
        Next
        'Rows
        c = i
        For Each r As DataGridViewRow In dg.Rows
            rowStyle = 0
            ' A row is bold (style 1) only when its own DefaultCellStyle has a bold font; other
            ' grid styles are not consulted.
            If Not r.DefaultCellStyle Is Nothing _
                            AndAlso Not r.DefaultCellStyle.Font Is Nothing Then
                rowStyle = IIf(r.DefaultCellStyle.Font.Bold, 1, 0)

            End If
            c += 1
            row = AddRow(doc, table, rowStyle)
            For Each cl As DataGridViewCell In r.Cells
                ' Combo box cells export their displayed text rather than the underlying value.
                If cl.EditType Is GetType(DataGridViewComboBoxEditingControl) Then
                    AddCell(doc, row, cl.FormattedValue, cl.FormattedValueType)
                Else
                    AddCell(doc, row, cl.Value, cl.ValueType)
                End If
            Next
        Next
        'Total Row
        row = AddRow(doc, table, 1)
        For Each col As DataGridViewColumn In dg.Columns
            ' Only columns whose Tag is "SUM" get a formula; the others get an empty string cell
            ' so the row stays aligned with the columns.
            If col.Tag = "SUM" Then
                ' c - i is the number of data rows, so with 5 data rows the formula is
                ' =SUM(R[-5]C:R[-1]C), summing the 5 cells directly above in the same column;
                ' Excel computes the cell from this formula when it opens the file.
                AddCell(doc, row, 0, GetType(Double), String.Format("=SUM(R[-{0}]C:R[-1]C)", c - i))
            Else
                AddCell(doc, row, String.Empty, GetType(String))
            End If
        Next
        Return doc
    End Function

    Public Shared Function MakeXML(dt As DataTable, company As String, title As String, subTitle As String, pageOrientation As OrientationEnum) As XmlDocument
        Dim doc As New XmlDocument
        doc.LoadXml(baseXML)
        Dim table = DirectCast(doc.GetElementsByTagName("Table", uri)(0), XmlElement)
        Dim row As XmlElement
        'Setting page orientation
        row = DirectCast(doc.GetElementsByTagName("Layout")(0), XmlElement)
        If pageOrientation = OrientationEnum.Portrait Then
            row.Attributes("Orientation").Value = "Portrait"
        ElseIf pageOrientation = OrientationEnum.Landscape Then
            row.Attributes("Orientation").Value = "Landscape"
        End If
        Dim rowStyle, i, c As Integer

        ' Every column gets width 100; a name ending in _BarCode also gets the BC style, so its
        ' cells use the barcode font.
        For Each col As DataColumn In dt.Columns
            If col.ColumnName.EndsWith("_BarCode") Then
                AddColumn(doc, table, 100, True)
            Else
                AddColumn(doc, table, 100)
            End If
        Next

        'Company, Title and Subtitles
        If Not String.IsNullOrWhiteSpace(company) Then
            i += 1
            row = AddRow(doc, table, 1)
            AddCell(doc, row, company, GetType(String))
            ' With a title, the subtitle and the blank row follow the title instead.
            If Not subTitle Is Nothing AndAlso title Is Nothing Then
                row = AddRow(doc, table)
                AddCell(doc, row, subTitle, GetType(String))
            End If
            i += 1
            If title Is Nothing Then AddRow(doc, table)
        End If
        If Not title Is Nothing Then
            i += 1
            row = AddRow(doc, table, 1)
            AddCell(doc, row, title, GetType(String))
            If Not subTitle Is Nothing Then
                row = AddRow(doc, table)
                AddCell(doc, row, subTitle, GetType(String))
            End If
            i += 1
            AddRow(doc, table)
        End If

        'Colums Header
        i += 1
        row = AddRow(doc, table, 1)
        For Each col As DataColumn In dt.Columns
            AddCell(doc, row, col.ColumnName, GetType(String))
        Next
        'Rows
        c = i
        For Each r As DataRow In dt.Rows
            rowStyle = 0
            c += 1
            ' DataTable rows are never bold, because rowStyle stays 0.
            row = AddRow(doc, table, rowStyle)
            For Each col As DataColumn In dt.Columns
                ' Each cell is typed by the column's DataType, so AddCell writes Number only for
                ' Int32 and Double columns; a Decimal column, for example, is written as String.
                AddCell(doc, row, r.Item(col.ColumnName), col.DataType)
            Next
        Next


        ' Unlike the grid overload, this one adds no total row.
        Return doc
    End Function
    Public Shared Sub FillExcelFile(file As String, dic As Dictionary(Of String, Object))
        ' The caller's culture is captured here so that Finally can restore it even when opening
        ' or writing fails.
        Dim currentCulture As Globalization.CultureInfo = System.Threading.Thread.CurrentThread.CurrentCulture
        Dim oXL, oWb As Object
        Try
            ' The late-bound Excel calls below run under en-US while the workbook is filled.
            System.Threading.Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo("en-US")
            ' start excel and get application object 
            oXL = CreateObject("Excel.Application")
            ' get a workbook 
            oWb = oXL.Workbooks.Open(file)

            For Each kp As KeyValuePair(Of String, Object) In dic

                ' Each key is a range address on the workbook's active sheet, such as "B3", and
                ' its value is written there as given.
                oWb.ActiveSheet.Range(kp.Key).Value = kp.Value

            Next
            oWb.Save()

        Catch ex As Exception
            Throw ex
        Finally
            ' oWb and oXL stay Nothing if creating Excel or opening the file failed, so each
            ' cleanup step runs only for what was actually obtained.
            If oWb IsNot Nothing Then oWb.Close()

            If oXL IsNot Nothing Then
                oXL.Quit()
            End If
            ' NOTE: This next step. Do not skip it. 
            ' it's poor practice to not release com objects from .net 
            oWb = Nothing
            oXL = Nothing
            System.Threading.Thread.CurrentThread.CurrentCulture = currentCulture
        End Try

    End Sub
    ''' <summary>
    ''' Appends one ss:Column with the given width; passing barCode adds StyleID BC so the whole
    ''' column uses the barcode font.
    ''' </summary>
    Private Shared Function AddColumn(doc As XmlDocument, table As XmlElement, width As Integer, Optional barCode As Boolean = False) As XmlElement
        Dim column As XmlElement
        Dim attr As XmlAttribute
        column = doc.CreateElement(pref, "Column", uri)
        attr = doc.CreateAttribute(pref, "Width", uri)
        attr.Value = width.ToString
        column.Attributes.Append(attr)
        If barCode = True Then
            attr = doc.CreateAttribute(pref, "StyleID", uri)
            attr.Value = "BC"
            column.Attributes.Append(attr)
        End If
        table.AppendChild(column)
        Return column
    End Function
    Private Shared Function AddRow(doc As XmlDocument, table As XmlElement, Optional style As Integer = 0) As XmlElement
        Dim row As XmlElement
        Dim attr As XmlAttribute
        row = doc.CreateElement(pref, "Row", uri)
        ' Style 0 adds no StyleID attribute, so the row keeps the default style; 1 makes it bold
        ' through the template.
        If style > 0 Then
            attr = doc.CreateAttribute(pref, "StyleID", uri)
            attr.Value = style.ToString
            row.Attributes.Append(attr)
        End If
        table.AppendChild(row)
        Return row
    End Function

    Private Shared Function AddCell(doc As XmlDocument, row As XmlElement, value As Object, valueType As Type, Optional formula As String = "") As XmlElement
        Dim cell As XmlElement
        Dim dataElement As XmlElement
        Dim styleAttr As XmlAttribute
        Dim typeAttr As XmlAttribute
        Dim formulaAttr As XmlAttribute

        cell = doc.CreateElement(pref, "Cell", uri)
        dataElement = doc.CreateElement(pref, "Data", uri)
        typeAttr = doc.CreateAttribute(pref, "Type", uri)
        ' The Formula attribute is created for every cell but attached only when a formula is
        ' given.
        formulaAttr = doc.CreateAttribute(pref, "Formula", uri)

        ' The type is matched by its full name; DateTime values become text in the current
        ' culture's short date format, so Excel receives them as strings, not dates.
        If valueType.ToString = "System.DateTime" Then
            typeAttr.Value = "String"
            ' Nothing or DBNull leaves the Data element empty but still typed.
            If Not value Is Nothing And value IsNot DBNull.Value Then
                dataElement.InnerText = CDate(value).ToString("d")
            End If
        ElseIf valueType.ToString = "System.Int32" Then
            typeAttr.Value = "Number"
            If Not value Is Nothing And value IsNot DBNull.Value Then
                dataElement.InnerText = value.ToString()
            End If
        ElseIf valueType.ToString = "System.Double" Then
            typeAttr.Value = "Number"
            styleAttr = doc.CreateAttribute(pref, "StyleID", uri)
            ' Double cells always get style 2, the #,##0.00 format, including the SUM total cells.
            styleAttr.Value = 2
            cell.Attributes.Append(styleAttr)
            If Not value Is Nothing And value IsNot DBNull.Value Then
                dataElement.InnerText = System.Convert.ToString(value, formatProvider)
            End If
        Else
            typeAttr.Value = "String"
            If Not value Is Nothing And value IsNot DBNull.Value Then
                dataElement.InnerText = value.ToString()
            End If
        End If
        dataElement.Attributes.Append(typeAttr)
        If Not String.IsNullOrEmpty(formula) Then
            formulaAttr.Value = formula
            cell.Attributes.Append(formulaAttr)
        End If
        cell.AppendChild(dataElement)
        row.AppendChild(cell)
        Return cell
    End Function


End Class
