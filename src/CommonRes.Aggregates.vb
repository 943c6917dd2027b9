' Joins list values into delimited text, orders values that may be DBNull or blank, compares byte
' arrays, builds identifiers from field names, and computes aggregates either down a set of
' DataRowViews or across matching columns of one DataRow. The DataView aggregate copies its rows
' into a list and hands them to the list overload, whose object result is then narrowed to a
' nullable Double. Both aggregate routines read an optional weight or key column from the text
' after a semicolon in the formula. Both pick numeric or text handling from the type of the first
' matched column. Option Compare Text makes plain string equality, Select Case on strings and
' late-bound comparisons case-insensitive.
Option Compare Text

Partial Public Module CommonRes
    ''' <summary>
    ''' Each item is written through GetStr, wrapped in quotes, and preceded by the separator except
    ''' the first. A one-character quotes value wraps both sides, a two-character one gives separate
    ''' left and right marks, and any other length adds none; for example items 1 and 2 with ", "
    ''' and "[]" give "[1], [2]".
    ''' </summary>
    Public Function Concatenate(ByVal list As IList, ByVal separator As String, ByVal quotes As String) As String
        ' Nothing or an empty list yields an empty string rather than a pair of bare quotes.
        If list Is Nothing OrElse list.Count = 0 Then
            Return String.Empty
        End If

        Dim sb As New System.Text.StringBuilder
        Dim sep As String = String.Empty
        Dim lQuotes, rQuotes As String
        lQuotes = String.Empty
        rQuotes = String.Empty
        If quotes.Length = 1 Then
            lQuotes = quotes
            rQuotes = quotes
        End If
        If quotes.Length = 2 Then
            lQuotes = quotes(0)
            rQuotes = quotes(1)
        End If

        For Each item As Object In list
            sb.Append(sep)
            sb.Append(lQuotes)
            sb.Append(GetStr(item))
            sb.Append(rQuotes)

            sep = separator
        Next

        Return sb.ToString
    End Function
    ''' <summary>
    ''' Gathers one field from every row not marked deleted, since reading a field of a deleted row
    ''' raises an exception, then joins the values through the list overload in table order.
    ''' </summary>
    Public Function Concatenate(ByVal dt As DataTable, ByVal [field] As String, ByVal separator As String, ByVal quotes As String) As String
        Dim list As New List(Of Object)
        For Each row As DataRow In dt.Rows
            If Not row.RowState = DataRowState.Deleted Then
                list.Add(row(field))
            End If
        Next
        Return Concatenate(list, separator, quotes)
    End Function
    Public Function SmartStringComp(ByVal x As Object, ByVal y As Object) As Integer
        ' DBNull sorts before any value and equals another DBNull; otherwise a case-insensitive
        ' string compare.
        If x Is DBNull.Value Then
            Return If(y Is DBNull.Value, 0, -1)
        End If
        If y Is DBNull.Value Then
            Return 1
        End If
        Return String.Compare(CType(x, String), CType(y, String), True)
    End Function
    ''' <summary>
    ''' Empty or DBNull values sort first; otherwise both are read with Val, which takes only the
    ''' leading number of the text, so "12abc" compares as 12. When both sides are empty, x is
    ''' tested first, so the result is -1 whichever way round they are passed.
    ''' </summary>
    Public Function SmartNumberComp(ByVal x As Object, ByVal y As Object) As Integer
        If (x.ToString() = "" Or x Is DBNull.Value) Then
            Return -1
        End If
        If (y.ToString() = "" Or y Is DBNull.Value) Then
            Return 1
        End If
        If Val(x) > Val(y) Then
            Return 1
        ElseIf Val(x) < Val(y) Then
            Return -1
        Else
            Return 0
        End If
    End Function
    ''' <summary>
    ''' Uses the same blank-first rule as the number compare, and two date texts are parsed and
    ''' compared chronologically. If either side is not a date, the function ends without a Return
    ''' and yields 0, the Integer default, so such pairs count as equal.
    ''' </summary>
    Public Function SmartDateComp(ByVal x As Object, ByVal y As Object) As Integer

        If (x.ToString() = "" Or x Is DBNull.Value) Then
            Return -1
        End If
        If (y.ToString() = "" Or y Is DBNull.Value) Then
            Return 1
        End If
        If ((IsDate(x)) And (IsDate(y))) Then
            Return Date.Compare(Date.Parse(CStr(x)), Date.Parse(CStr(y)))
        End If
    End Function
    ''' <summary>
    ''' Arrays of unequal length differ at once; otherwise bytes are compared in order and the first
    ''' mismatch returns False.
    ''' </summary>
    Public Function CompareHash(ByVal hash1() As Byte, ByVal hash2() As Byte) As Boolean
        If hash1.Length <> hash2.Length Then
            Return False
        End If
        For i As Integer = 0 To hash1.Length - 1
            If hash1(i) <> hash2(i) Then
                Return False
            End If
        Next
        Return True
    End Function

    Public Function CalculateAggregate(ByVal columnName As String, ByVal formula As String, ByVal dataView As DataView) As Double?
        ' The view is enumerated in its current sort and filter order, so FIRST and LAST follow
        ' the rows as the view shows them.
        Dim list As New List(Of DataRowView)
        For Each drv As DataRowView In dataView
            list.Add(drv)
        Next
        Dim result = CalculateAggregate(columnName, formula, list)
        ' A result that is no number, such as MIN over a text column, gives Nothing.
        Dim number As Double
        Return If(TryNumber(result, number), number, CType(Nothing, Double?))
    End Function

    ''' <summary>
    ''' Array form of the list overload; the array is copied to a list and the raw object result is
    ''' returned unchanged.
    ''' </summary>
    Public Function CalculateAggregate(ByVal columnName As String, ByVal formula As String, ByVal items() As DataRowView) As Object
        Return CalculateAggregate(columnName, formula, items.ToList)
    End Function

    ''' <summary>
    ''' Formula names are SUM, AVG, NZAVG, COUNT, DCOUNT, NZCOUNT, WAVG, DSUM, MIN, MAX, FIRST and
    ''' LAST, and any other name returns 0. A row whose table lacks the column is skipped, so it
    ''' adds nothing to any total or count.
    ''' </summary>
    Public Function CalculateAggregate(ByVal columnName As String, ByVal formula As String, ByVal items As List(Of DataRowView)) As Object
        Dim AggrSum As Double = 0
        Dim AggrSumWavg As Double = 0
        Dim WeightSum As Double = 0
        Dim WeightedFields As String = String.Empty
        Dim DSumValues As New Dictionary(Of String, Double)
        Dim DsumAdded As Double = 0
        Dim Row As DataRowView
        Dim RowCnt, RowNZCnt As Integer
        RowCnt = 0
        RowNZCnt = 0
        Dim AggrMin, AggrMax As Object

        ' "WAVG;Qty" splits into formula WAVG and weight or key column Qty. For a pivot column
        ' such as "_PivotColumn_Amount_3" the weight column becomes "_PivotColumn_Qty_3", reusing
        ' the suffix after the last underscore.
        If formula.Contains(";") Then
            WeightedFields = formula.Split(";")(1)
            formula = formula.Split(";")(0)
            If columnName.StartsWith("_Pivot") Then
                WeightedFields = "_PivotColumn_" & WeightedFields & "_" & columnName.Substring(columnName.LastIndexOf("_") + 1)
            End If
        End If

        Dim isNumeric As Boolean = False
        ' Nothing returns Nothing. An empty list leaves isNumeric False, so FIRST and LAST return
        ' Nothing, SUM and COUNT return 0, and MIN and MAX return an empty string.
        If items Is Nothing Then Return Nothing
        If items.Count > 0 Then
            ' The type test looks only at the first item's table; Single, Byte and any other type
            ' not listed fall into the text branch.
            isNumeric = (items(0).Row.Table.Columns.Contains(columnName)) AndAlso (items(0).Row.Table.Columns(columnName).DataType Is GetType(Double) OrElse items(0).Row.Table.Columns(columnName).DataType Is GetType(Long) OrElse items(0).Row.Table.Columns(columnName).DataType Is GetType(Decimal) OrElse items(0).Row.Table.Columns(columnName).DataType Is GetType(Short) OrElse items(0).Row.Table.Columns(columnName).DataType Is GetType(Long) OrElse items(0).Row.Table.Columns(columnName).DataType Is GetType(Integer))
        End If
        ' Under Option Compare Text this Select matches FIRST and LAST in any letter case; the
        ' inner Select upper-cases the formula to the same effect.
        Select Case formula
            Case "FIRST"
                If items.Count > 0 AndAlso items(0).Row.Table.Columns.Contains(columnName) Then
                    Return If(isNumeric, GetDbl(items(0)(columnName)), GetStr(items(0)(columnName)))
                Else
                    Return Nothing
                End If
            Case "LAST"
                If items.Count > 0 AndAlso items(0).Row.Table.Columns.Contains(columnName) Then
                    ' LAST reads the final item but checks for the column on the first item's
                    ' table.
                    Return If(isNumeric, GetDbl(items(items.Count - 1)(columnName)), GetStr(items(items.Count - 1)(columnName)))
                Else
                    Return Nothing
                End If
            Case Else
                Dim value As Double = 0
                If isNumeric Then
                    ' Numeric MIN and MAX start at the extremes, so a set with no usable number
                    ' returns Double.MaxValue for MIN and Double.MinValue for MAX.
                    AggrMin = Double.MaxValue
                    AggrMax = Double.MinValue
                Else
                    AggrMin = ""
                    AggrMax = ""
                End If
                For Each Row In items
                    If Row.Row.Table.Columns.Contains(columnName) Then
                        If Not Row(columnName) Is DBNull.Value Then
                            ' RowCnt counts every non-null cell, including ones whose number turns
                            ' out NaN or infinite and is then skipped below, and AVG divides by
                            ' this count.
                            RowCnt += 1
                            If isNumeric Then
                                value = GetDbl(Row.Item(columnName))
                                If Not Double.IsNaN(value) AndAlso Not Double.IsInfinity(value) Then
                                    AggrSum = AggrSum + value
                                    ' Values above 1e-9 in magnitude count as non-zero: values 0,
                                    ' 2 and 4 give SUM 6, AVG 2 and NZAVG 3.
                                    If Math.Abs(GetDbl(Row(columnName))) > 0.000000001 Then RowNZCnt += 1
                                    If Object.Equals(formula.ToUpper, "WAVG") AndAlso Not String.IsNullOrEmpty(WeightedFields) Then
                                        ' A weight column missing from the view's table stops the
                                        ' whole aggregate with Nothing. Values 10 and 20 with
                                        ' weights 1 and 3 give (10 + 60) / 4 = 17.5.
                                        If Not Row.DataView.Table.Columns.Contains(WeightedFields) Then Return Nothing
                                        AggrSumWavg += (GetDbl(Row(columnName))) * GetDbl(Row(WeightedFields))
                                        WeightSum += GetDbl(Row(WeightedFields))
                                    End If

                                    ' DSUM adds a value only for the first row holding each
                                    ' distinct key: keys A, A, B with values 5, 5, 7 give 12.
                                    If Object.Equals(formula.ToUpper, "DSUM") AndAlso Not String.IsNullOrEmpty(WeightedFields) AndAlso Not DSumValues.ContainsKey(Row(WeightedFields).ToString) Then
                                        DSumValues.Add(Row(WeightedFields).ToString, GetDbl(Row(columnName)))
                                        DsumAdded += GetDbl(Row(columnName))
                                    End If

                                    AggrMin = Math.Min(CType(AggrMin, Double), value)
                                    AggrMax = Math.Max(CType(AggrMax, Double), value)
                                End If
                            Else
                                ' In the text branch RowNZCnt counts values whose GetStr text is
                                ' not empty. MIN and MAX use String.Compare, which is
                                ' case-sensitive and culture-aware, and while MIN holds an empty
                                ' string any value met replaces it.
                                If Not GetStr(Row(columnName)) = Nothing Then
                                    RowNZCnt += 1
                                End If
                                If CStr(AggrMin) = "" OrElse String.Compare(CStr(AggrMin), GetStr(Row(columnName))) > 0 Then AggrMin = GetStr(Row(columnName))
                                If String.Compare(GetStr(Row(columnName)), CStr(AggrMax)) > 0 Then AggrMax = GetStr(Row(columnName))
                            End If
                        End If
                    End If
                Next
                Select Case formula.ToUpper
                    Case "SUM" : Return AggrSum
                    ' AVG and NZAVG return 0, not Nothing, when nothing was counted.
                    Case "AVG" : If RowCnt > 0 Then Return AggrSum / RowCnt Else Return 0
                    Case "NZAVG" : If RowNZCnt > 0 Then Return AggrSum / RowNZCnt Else Return 0
                    Case "COUNT" : Return RowCnt
                    ' DCOUNT counts distinct values over all items, with DBNull counted as one
                    ' value, regardless of the null and NaN filtering done in the loop.
                    Case "DCOUNT" : Return (From row1 In items Select (row1(columnName))).Distinct.Count
                    Case "NZCOUNT" : Return RowNZCnt
                    Case "WAVG" : If WeightSum > 0 Then Return (AggrSumWavg / WeightSum) Else Return 0
                    Case "DSUM" : Return DsumAdded
                    Case "MIN" : Return AggrMin
                    Case "MAX" : Return AggrMax
                    Case Else : Return 0
                End Select
        End Select
    End Function

    ''' <summary>
    ''' Aggregates across the columns of one row whose names contain the pattern, taken in table
    ''' column order; FIRST and LAST pick the first and last such column, and no match returns
    ''' DBNull.Value. Unlike the list version, AVG divides by RowTC and returns DBNull.Value when
    ''' that is zero, and DCOUNT throws.
    ''' </summary>
    Public Function CalculateRowAggregate(ByVal columnsNamePattern As String, ByVal formula As String, ByVal row As DataRow) As Object
        Dim AggrSum As Double = 0
        Dim AggrSumWavg As Double = 0
        Dim WeightSum As Double = 0
        Dim WeightedFields As String = String.Empty
        Dim WeightColumnName As String = String.Empty
        Dim DSumValues As New Dictionary(Of String, Double)
        Dim DsumAdded As Double = 0
        Dim ColumnsForAggregate As New List(Of String)
        For Each col As DataColumn In row.Table.Columns
            If col.ColumnName.Contains(columnsNamePattern) Then ColumnsForAggregate.Add(col.ColumnName)
        Next
        ' The weight name stays plain here; each pivot column gets its matching weight column
        ' inside the loop instead.
        If formula.Contains(";") Then
            WeightedFields = formula.Split(";")(1)
            formula = formula.Split(";")(0)
        End If

        Dim isNumeric As Boolean = False
        If ColumnsForAggregate.Count > 0 Then
            isNumeric = (row.Table.Columns(ColumnsForAggregate(0)).DataType Is GetType(Double) OrElse row.Table.Columns(ColumnsForAggregate(0)).DataType Is GetType(Long) OrElse row.Table.Columns(ColumnsForAggregate(0)).DataType Is GetType(Decimal) OrElse row.Table.Columns(ColumnsForAggregate(0)).DataType Is GetType(Short) OrElse row.Table.Columns(ColumnsForAggregate(0)).DataType Is GetType(Long) OrElse row.Table.Columns(ColumnsForAggregate(0)).DataType Is GetType(Integer))
        End If
        Select Case formula
            Case "FIRST"
                If ColumnsForAggregate.Count > 0 Then
                    Return If(isNumeric, GetDbl(row.Item(ColumnsForAggregate(0))), GetStr(row.Item(ColumnsForAggregate(0))))
                Else
                    Return DBNull.Value
                End If
            Case "LAST"
                If ColumnsForAggregate.Count > 0 Then
                    Return If(isNumeric, GetDbl(row.Item(ColumnsForAggregate(ColumnsForAggregate.Count - 1))), GetStr(row.Item(ColumnsForAggregate(ColumnsForAggregate.Count - 1))))
                Else
                    Return DBNull.Value
                End If
            Case Else
                Dim value As Double = 0
                Dim AggrMin, AggrMax As Object
                Dim RowCnt, RowNZCnt, RowTC As Integer
                RowCnt = 0
                RowNZCnt = 0
                RowTC = 0

                If isNumeric Then
                    AggrMin = Double.MaxValue
                    AggrMax = Double.MinValue
                Else
                    AggrMin = ""
                    AggrMax = ""
                End If
                For Each column As String In ColumnsForAggregate
                    ' Cells that are DBNull, or whose GetDbl value is NaN, are skipped before
                    ' RowCnt counts them.
                    If Not row.Item(column) Is DBNull.Value AndAlso Not Double.IsNaN(GetDbl(row.Item(column))) Then
                        RowCnt += 1
                        If isNumeric Then
                            value = GetDbl(row.Item(column))
                            If Not Double.IsNaN(value) AndAlso Not Double.IsInfinity(value) Then
                                AggrSum = AggrSum + value
                                If Math.Abs(GetDbl(row.Item(column))) > 0.000000001 Then RowNZCnt += 1

                                ' RowTC, the divisor for AVG, counts cells that are non-null and
                                ' not NaN.
                                If (Not row.IsNull(column)) AndAlso Not Double.IsNaN(row.Item(column)) Then
                                    RowTC += 1
                                End If

                                If Object.Equals(formula.ToUpper, "WAVG") AndAlso Not String.IsNullOrEmpty(WeightedFields) Then
                                    ' "_PivotColumn_Sales_2" with weight Qty reads its weights
                                    ' from "_PivotColumn_Qty_2"; all other columns use the plain
                                    ' weight column.
                                    If column.StartsWith("_PivotColumn_") Then
                                        WeightColumnName = "_PivotColumn_" & WeightedFields & "_" & column.Substring(column.LastIndexOf("_") + 1)
                                    Else
                                        WeightColumnName = WeightedFields
                                    End If
                                    AggrSumWavg += (GetDbl(row.Item(column))) * GetDbl(row.Item(WeightColumnName))
                                    WeightSum += GetDbl(row.Item(WeightColumnName))
                                End If
                                ' The key comes from the row, not the column, so it is the same
                                ' for every column, and only the first qualifying column's value
                                ' is added.
                                If Object.Equals(formula.ToUpper, "DSUM") AndAlso Not String.IsNullOrEmpty(WeightedFields) AndAlso Not DSumValues.ContainsKey(row(WeightedFields).ToString) Then
                                    DSumValues.Add(row(WeightedFields).ToString, GetDbl(row.Item(column)))
                                    DsumAdded += GetDbl(row.Item(column))

                                End If

                                AggrMin = Math.Min(CType(AggrMin, Double), value)
                                AggrMax = Math.Max(CType(AggrMax, Double), value)
                            End If
                        Else
                            If Not GetStr(row.Item(column)) = Nothing Then
                                RowNZCnt += 1
                            End If
                            If CStr(AggrMin) = "" OrElse String.Compare(CStr(AggrMin), GetStr(row.Item(column))) > 0 Then AggrMin = GetStr(row.Item(column))
                            If String.Compare(GetStr(row.Item(column)), CStr(AggrMax)) > 0 Then AggrMax = GetStr(row.Item(column))
                        End If
                    End If
                Next
                Select Case formula.ToUpper
                    Case "SUM" : Return AggrSum
                    Case "AVG" : If RowTC > 0 Then Return AggrSum / RowTC Else Return DBNull.Value
                    Case "NZAVG" : If RowNZCnt > 0 Then Return AggrSum / RowNZCnt Else Return 0
                    Case "COUNT" : Return RowCnt
                    Case "DCOUNT" : Throw New NotImplementedException("DCOUNT is not implemented for row aggregates")
                    Case "NZCOUNT" : Return RowNZCnt
                    Case "WAVG" : If WeightSum > 0 Then Return (AggrSumWavg / WeightSum) Else Return 0
                    Case "DSUM" : Return DsumAdded
                    Case "MIN" : Return AggrMin
                    Case "MAX" : Return AggrMax
                    Case Else : Return 0
                End Select

        End Select

    End Function

    ''' <summary>
    ''' Drops everything up to the first dot of the table name, then maps field characters: spaces
    ''' and hyphens become underscores, $ becomes S, # becomes N, % becomes P and * becomes A.
    ''' Slashes, backslashes, parentheses and question marks are removed. "dbo.Orders" with "Unit
    ''' Price ($)" gives "Orders_Unit_Price_S".
    ''' </summary>
    Public Function GetCalcFuncName(ByVal strDBName As String, ByVal strFieldName As String) As String
        Dim DotPos As Integer = InStr(strDBName, ".", CompareMethod.Text)
        If DotPos > 0 Then
            strDBName = Mid(strDBName, DotPos + 1)
        End If
        GetCalcFuncName = Replace(strFieldName, " ", "_", , , CompareMethod.Text)
        GetCalcFuncName = Replace(GetCalcFuncName, "$", "S", , , CompareMethod.Text)
        GetCalcFuncName = Replace(GetCalcFuncName, "#", "N", , , CompareMethod.Text)
        GetCalcFuncName = Replace(GetCalcFuncName, "-", "_", , , CompareMethod.Text)
        GetCalcFuncName = Replace(GetCalcFuncName, "/", "", , , CompareMethod.Text)
        GetCalcFuncName = Replace(GetCalcFuncName, "\", "", , , CompareMethod.Text)
        GetCalcFuncName = Replace(GetCalcFuncName, "(", "", , , CompareMethod.Text)
        GetCalcFuncName = Replace(GetCalcFuncName, ")", "", , , CompareMethod.Text)
        GetCalcFuncName = Replace(GetCalcFuncName, "%", "P", , , CompareMethod.Text)
        GetCalcFuncName = Replace(GetCalcFuncName, "?", "", , , CompareMethod.Text)
        GetCalcFuncName = Replace(GetCalcFuncName, "*", "A", , , CompareMethod.Text)
        GetCalcFuncName = strDBName + "_" + GetCalcFuncName
    End Function

    ''' <summary>
    ''' The late-bound = follows Option Compare Text, so "abc" matches "ABC"; the first equal
    ''' argument returns True.
    ''' </summary>
    Public Function InList(ByVal value As Object, ParamArray p() As Object) As Boolean
        For Each o As Object In p
            If o = value Then Return True
        Next
        Return False
    End Function
End Module
