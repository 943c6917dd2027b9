' Helpers that prepare values and SQL text for database calls and search sorted in-memory data.
' GetForParam and GetForParam2 turn empty values into DBNull for parameters. BuildWhereClause
' turns filter objects into a WHERE clause with numbered @PARAMn placeholders and fills a parallel
' parameter collection. FirstMatchBinarySearch locates a value in a sorted DataView, and
' GetTableCounter reads a counter from a stored procedure on a caller-supplied connection and
' transaction. Option Compare Text makes every string "=" and Select Case test in this file
' case-insensitive, and it makes an empty string equal Nothing, which several functions rely on.
Option Compare Text
Option Strict Off
Option Explicit On

Imports System.Data.SqlClient
Imports System.Text.RegularExpressions

Partial Public Module CommonRes


    'This function returns the datatype for a given value, 
    'formatted as an SqlType.
    Public Function GetForParam(ByVal v As Object) As Object
        Dim dt As DataTable
        ' Under Option Compare Text, an empty string equals Nothing, so "" is sent as DBNull just
        ' like a null reference.
        If v Is Nothing Then
            Return DBNull.Value
        ElseIf TypeOf v Is String Then
            If v = Nothing Then Return DBNull.Value
            Return v
        ElseIf TypeOf v Is DateTime Then
            ' A DateTime compared with Nothing is compared with the type's default value, so an
            ' unset date is sent as DBNull rather than as that default.
            If v = Nothing Then Return DBNull.Value
            Return v
        ElseIf TypeOf v Is StringAsVarChar Then
            If v.ToString = Nothing Then Return DBNull.Value

            Return v.ToString
        ElseIf TypeOf v Is JournalDetailAttributeCollection Then
            ' The collection becomes a two-column string table with one row per attribute, in
            ' collection order, so it can travel as a single table-shaped parameter value.
            dt = New DataTable
            dt.Columns.Add("AttrID", GetType(String))
            dt.Columns.Add("Value", GetType(String))
            For Each JDA As JournalDetailAttribute In CType(v, JournalDetailAttributeCollection)
                dt.Rows.Add(JDA.AttrID, JDA.Value)
            Next
            Return dt
        Else
            Return v
        End If
    End Function

    'This function returns the datatype for a given value, 
    'formatted as an SqlType.
    Public Function GetForParam2(ByVal v As Object) As Object
        If v Is Nothing Then
            Return DBNull.Value
        ElseIf TypeOf v Is String Then
            If v = Nothing Then Return DBNull.Value
            Return v
        ElseIf TypeOf v Is DateTime Then
            If v = Nothing Then Return DBNull.Value
            Return v

        ElseIf TypeOf v Is Integer Or TypeOf v Is Double Or TypeOf v Is Int64 Then
            ' Because Nothing compares as the type's default, a numeric zero is also sent as
            ' DBNull; for example, 0 or 0.0 yields DBNull while 5 is returned unchanged.
            If v = Nothing Then Return DBNull.Value
            Return v

        Else
            Return v
        End If
    End Function

    ''' <summary>
    ''' The view must already be sorted on SortColumn in the direction named by dw.Sort, which only
    ''' counts as descending when it ends in " DESC". For strings the result is the index of a row
    ''' that starts with s, ignoring case. For dates and numbers it is an exact match or the nearest
    ''' boundary index. It returns -1 for an empty key, an empty view, or a key that does not fit
    ''' strType.
    ''' </summary>
    Public Function FirstMatchBinarySearch(ByVal s As Object, ByVal dw As DataView, ByVal strType As String, ByVal SortColumn As Object) As Integer
        '1) 求出关键字s在内存排序数组dw的位置  idx1 
        '2)   do  while idx1-1 的值=s, 修改idx1  idx1=idx1-1
        '3)   idx1就是第一个符合条件的地址
        '初始化Dim
        Dim found, first, last, midpoint, compareFirst, compareMid, compareLast, SortOrder As Integer

        's =0一定在dw中没有找到
        If CStr(s) = "" Then Return -1

        '排序顺序
        SortOrder = 1

        '范围
        first = 0
        last = dw.Count - 1

        'If the array is empty, return -1
        If last < 0 Then Return -1

        'Get sort order
        If UCase(Right(dw.Sort, 5)) = " DESC" Then SortOrder = -1

        '比较first、last的结果compareFirst、compareLast

        Do
            ' Halves the current window; for example, first 0 and last 9 give midpoint 0 +
            ' Int(4.5) = 4.
            midpoint = first + Int((last - first) / 2)

            '找到一个比s小的

            Select Case strType
                Case "String"
                    ' Each comparison is negative, zero or positive as the row value is below,
                    ' equal to or above s; multiplying by SortOrder below makes the same tests
                    ' work for descending views.
                    compareFirst = String.Compare(GetStr(dw.Item(first).Row.Item(SortColumn)), s, True)
                    compareMid = String.Compare(GetStr(dw.Item(midpoint).Row.Item(SortColumn)), s, True)
                    compareLast = String.Compare(GetStr(dw.Item(last).Row.Item(SortColumn)), s, True)

                Case "DateTime"
                    'Add check to ensure search value is also of type date
                    If Not CommonRes.CheckForDate(s) Then Return -1
                    Try
                        compareFirst = Date.Compare(CommonRes.GetDate(dw.Item(first).Row.Item(SortColumn)), s)
                        compareMid = Date.Compare(CommonRes.GetDate(dw.Item(midpoint).Row.Item(SortColumn)), s)
                        compareLast = Date.Compare(CommonRes.GetDate(dw.Item(last).Row.Item(SortColumn)), s)
                    Catch
                        Return -1
                    End Try

                Case Else
                    'Check if numeric
                    If Not CommonRes.CheckForNum(s) Then Return -1

                    'Value One
                    If CommonRes.GetDbl(dw.Item(first).Row.Item(SortColumn)) > s Then
                        compareFirst = 1
                    Else
                        If CommonRes.GetDbl(dw.Item(first).Row.Item(SortColumn)) < s Then
                            compareFirst = -1
                        Else
                            compareFirst = 0
                        End If
                    End If


                    'Value Two
                    If CommonRes.GetDbl(dw.Item(midpoint).Row.Item(SortColumn)) > s Then
                        compareMid = 1
                    Else
                        If CommonRes.GetDbl(dw.Item(midpoint).Row.Item(SortColumn)) < s Then
                            compareMid = -1
                        Else
                            compareMid = 0
                        End If
                    End If


                    'Value Three
                    If CommonRes.GetDbl(dw.Item(last).Row.Item(SortColumn)) > s Then
                        compareLast = 1
                    Else
                        If CommonRes.GetDbl(dw.Item(last).Row.Item(SortColumn)) < s Then
                            compareLast = -1
                        Else
                            compareLast = 0
                        End If
                    End If
            End Select


            '3者，compareFirst，compareMid，compareLast，
            If (compareFirst * SortOrder <= 0) And (compareMid * SortOrder >= 0) Then
                '第一种情况，小于S值的只有第一个值
                last = midpoint

            ElseIf (compareMid * SortOrder <= 0) And (compareLast * SortOrder >= 0) Then
                '第二种情况，小于S值的只有第二个值
                first = midpoint

            ElseIf (compareFirst * SortOrder < 0) And (compareLast * SortOrder < 0) Then
                '第三种情况，3者都小于S值
                first = last

            ElseIf (compareFirst * SortOrder > 0) And (compareLast * SortOrder > 0) Then
                '第四种情况，3者都大于S值

                last = first

            End If

        Loop While (last - first) > 1

        'Perform exact match at last returned position
        If strType = "String" Then
            'Replace special characters for regpressions search
            s = Replace(s, "\", "\\")
            ' Regex metacharacters in s are escaped so that "^" & s below matches s literally as a
            ' prefix of the row value.
            s = Replace(s, "$", "\$")
            s = Replace(s, "+", "\+")
            s = Replace(s, "(", "\(")
            s = Replace(s, ")", "\)")
            s = Replace(s, "*", "\*")
            s = Replace(s, ".", "\.")
            s = Replace(s, "[", "\[")
            s = Replace(s, "?", "\?")
            s = Replace(s, "^", "\^")
            s = Replace(s, "|", "\|")
            s = Replace(s, "{", "\{")
        End If


        If strType = "String" Then
            ' Because first is tested before last, the lower index wins when both adjacent rows
            ' start with s; for example, s "AB" matches a row "abc".
            If Regex.IsMatch(GetStr(dw.Item(first).Row.Item(SortColumn)), "^" & s, RegexOptions.IgnoreCase) Then
                found = first
            Else
                If Regex.IsMatch(GetStr(dw.Item(last).Row.Item(SortColumn)), "^" & s, RegexOptions.IgnoreCase) Then
                    found = last
                Else
                    found = -1

                End If
            End If


        Else
            '子选场（当3者都大于S值，地址就是第一个值的地址）
            If compareFirst = 0 Then
                found = first
            Else
                If compareLast = 0 Then
                    found = last
                Else
                    '子选场，如果3者都大于S，找到第一个
                    If (compareFirst * SortOrder) = 1 And (compareLast * SortOrder) = 1 Then
                        found = first
                    Else
                        If (compareFirst * SortOrder) = -1 And (compareLast * SortOrder) = -1 Then
                            found = last
                        Else
                            '子选场，地址就是找的地址
                            found = midpoint

                        End If

                    End If

                End If

            End If

        End If

        Return found

    End Function

    ''' <summary>
    ''' Only the time of day is compared, so an end earlier than the start is treated as falling on
    ''' the next day; for example, 22:30 to 01:15 gives -21:15 + 24:00 = 02:45, and equal times give
    ''' zero.
    ''' </summary>
    Public Function TimeDiff(ByVal StartTime As DateTime, ByVal EndTime As DateTime) As TimeSpan
        Dim dtStart As DateTime
        Dim dtEnd As DateTime
        'Strip date portion of time
        dtStart = New DateTime(1, 1, 1, StartTime.Hour, StartTime.Minute, StartTime.Second, StartTime.Millisecond)
        dtEnd = New DateTime(1, 1, 1, EndTime.Hour, EndTime.Minute, EndTime.Second, EndTime.Millisecond)
        If dtStart <= dtEnd Then
            Return dtEnd.Subtract(dtStart)
        Else
            Return dtEnd.Subtract(dtStart).Add(New TimeSpan(24, 0, 0))
        End If
    End Function


    Public Function CompareOrdInsens(ByVal s1 As String, ByVal s2 As String) As Integer
        'Truth table for special case of Null to Null comparison
        If (s1 = Nothing = True) And (s2 = Nothing = True) Then Return 0
        If (s1 = Nothing = True) And (s2 = Nothing = False) Then Return -1
        If (s1 = Nothing = False) And (s2 = Nothing = True) Then Return 1

        Dim c1, c2 As Char
        Dim i, j, Comparison As Integer
        'en-US culture, s1 = s2 in ordinary terms
        Dim enUS As New System.Globalization.CultureInfo("en-US", False)

        ' When the en-US culture considers the strings equal ignoring case, the character walk is
        ' skipped entirely.
        If enUS.CompareInfo.Compare(s1, s2, System.Globalization.CompareOptions.IgnoreCase) = 0 Then
            Return 0

        Else
            For i = 0 To s1.Length - 1
                c1 = s1.Chars(i)
                c2 = s2.Chars(i)

                ' Letters and digits compare case-insensitively under en-US rules, while every
                ' other character compares by its ordinal code.
                If Char.IsLetterOrDigit(c1) And Char.IsLetterOrDigit(c2) Then
                    Comparison = enUS.CompareInfo.Compare(c1, c2, System.Globalization.CompareOptions.IgnoreCase)

                Else
                    Comparison = enUS.CompareInfo.Compare(c1, c2, System.Globalization.CompareOptions.Ordinal)

                End If

                If Comparison <> 0 Then
                    Return Comparison

                ElseIf (i = s2.Length - 1) And s1.Length > s2.Length Then
                    Return 1

                ElseIf (i = s1.Length - 1) And s1.Length < s2.Length Then
                    Return -1
                End If

            Next i

        End If

    End Function
    Public Function BuildWhereClause(ByVal colFilters As Collection, ByVal colParams As Collection) As String
        'Create the SQL Query based on the Filters and Parameters:
        Dim strWhere As String
        Dim sCombn As String
        Dim strCrit As String
        Dim qFilter As DFQFilter
        Dim lc As Integer
        Dim j As Integer
        Dim oFV As Object
        Dim iPCount As Integer = 0
        'Figure out if field name or query definition
        'Loop for each filter in collection
        strWhere = ""
        If Not colFilters Is Nothing Then

            For lc = 1 To colFilters.Count
                qFilter = colFilters.Item(lc)
                qFilter.Condition = Trim(qFilter.Condition)

                ' The first Select only checks that a filter is complete enough to use; Query_Def
                ' filters, unknown conditions, and filters missing a table, field, type or values
                ' are skipped without touching colParams.
                Select Case qFilter.Condition
                    Case "Query_Def"
                        'Query_Def
                        GoTo NextLC
                    Case "=", ">=", "<", "<=", ">", "List"
                        '=, >=, <=, List
                        If Not (Trim(qFilter.TableName) = "" Or Trim(qFilter.FieldName) = "" Or (qFilter.FieldValues.Count = 0) Or qFilter.FieldType = "") Then
                            Exit Select

                        End If
                        ' Jumping to NextLC skips just this filter.
                        GoTo NextLC

                    Case "Range"
                        'Range
                        If Not (Trim(qFilter.TableName) = "" Or Trim(qFilter.FieldName) = "" Or (qFilter.FieldValues.Count < 2) Or qFilter.FieldType = "") Then
                            Exit Select
                        End If
                        GoTo NextLC

                    Case Else
                        GoTo NextLC

                End Select

                Select Case qFilter.Condition
                    Case "="
                        '= condition
                        oFV = qFilter.FieldValues.Item(1)

                        If IsDBNull(oFV) Then
                            ' A DBNull equality becomes an IS NULL test and uses no parameter
                            ' number.
                            sCombn = qFilter.TableName & "." & QuoteFieldName(qFilter.FieldName) & " is null"
                        Else
                            iPCount = iPCount + 1
                            'Add Parameter
                            sCombn = qFilter.TableName & "." & QuoteFieldName(qFilter.FieldName) & "=@PARAM" & GetStr(iPCount)


                            colParams.Add(oFV)

                        End If

                    Case ">=", "<", "<=", ">"

                        oFV = qFilter.FieldValues.Item(1)

                        If IsDBNull(oFV) Then
                            ' A comparison against DBNull drops the whole filter, unlike "=",
                            ' which turns it into IS NULL.
                            GoTo NextLC

                        End If
                        iPCount = iPCount + 1
                        sCombn = qFilter.TableName & "." & QuoteFieldName(qFilter.FieldName) & qFilter.Condition & "@PARAM" & GetStr(iPCount)
                        colParams.Add(qFilter.FieldValues.Item(1))
                    Case "Range"
                        'BETWEEN value1 AND value2

                        If IsDBNull(qFilter.FieldValues.Item(1)) Or IsDBNull(qFilter.FieldValues.Item(2)) Then
                            GoTo NextLC
                        End If

                        ' Two numbers are reserved at once; if iPCount was 3, this produces
                        ' "BETWEEN @PARAM4 AND @PARAM5".
                        iPCount = iPCount + 2
                        sCombn = qFilter.TableName & "." & QuoteFieldName(qFilter.FieldName) & " BETWEEN " & "@PARAM" & GetStr(iPCount - 1) & " AND " & "@PARAM" & GetStr(iPCount)
                        colParams.Add(qFilter.FieldValues.Item(1))
                        colParams.Add(qFilter.FieldValues.Item(2))
                    Case "List"
                        'IN (value1, value2)
                        sCombn = qFilter.TableName & "." & QuoteFieldName(qFilter.FieldName) & " in ("
                        For j = 1 To qFilter.FieldValues.Count
                            oFV = qFilter.FieldValues.Item(j)
                            If IsDBNull(oFV) Then
                                GoTo NextLC
                            End If
                            iPCount = iPCount + 1
                            sCombn = sCombn & "@PARAM" & GetStr(iPCount) & ","
                            colParams.Add(oFV)

                        Next j
                        ' Overwrites the trailing comma, so two values give "in
                        ' (@PARAM1,@PARAM2)".
                        Mid$(sCombn, Len(sCombn)) = ")"

                End Select

                ' strCrit starts as Nothing, which concatenates as an empty string, so only
                ' criteria after the first are prefixed with " AND ".
                strWhere = strWhere & strCrit & sCombn

                strCrit = " AND "
NextLC:
            Next lc

        End If
        Return strWhere

    End Function

    Private Function QuoteFieldName(ByVal strName As String) As String
        ' The field name is bracketed with any "]" doubled, so "a]b" becomes "[a]]b]"; the table
        ' name is inserted as given by the callers above.
        Return "[" & strName.Replace("]", "]]") & "]"
    End Function

    ''' <summary>
    ''' Produces SQL literal text: strings and dates are quoted through GetValidString, numeric
    ''' types pass through as text, and any other type name returns Nothing.
    ''' </summary>
    Public Function ValidValue(ByVal vValue As Object, ByVal dfType As String) As String

        Select Case dfType

            Case "String"
                ValidValue = GetValidString(CStr(vValue))
            Case "Int32", "Int64", "Integer", "Double"
                ValidValue = vValue
            Case "DateTime"
                ValidValue = GetValidString(CStr(vValue))
        End Select


    End Function

    Public Function GetValidString(ByVal strArg As String) As String
        Dim intPos As Integer
        'Get embedded apostrophes
        intPos = InStr(strArg, "'")

        'If found check for others
        Do While intPos > 0
            ' Doubles the apostrophe found, then resumes the search two characters further on so
            ' the pair just made is not found again; for example, O'Brien becomes 'O''Brien'.
            strArg = Mid(strArg, 1, intPos) & "'" & Mid(strArg, intPos + 1)
            intPos = InStr(intPos + 2, strArg, "'")
        Loop
        Return "'" & strArg & "'"
    End Function

    Public Function GetTableCounter(ByVal strTable As String, ByVal Conn As SqlConnection, ByVal Tran As SqlTransaction) As Integer
        ' The stored procedure is given the table name as @ownertable and is expected to return a
        ' row with an intCurrentValue column.
        Dim cmdCounter As New SqlCommand("MaintainTableCounters")

        Dim Retvalue As Object
        Dim rdrCounter As SqlDataReader
        Dim ConnectionOpenedByMe As Boolean


        With cmdCounter
            .CommandType = CommandType.StoredProcedure
            .Parameters.Add(New SqlParameter("RetVal", SqlDbType.Int, 4, ParameterDirection.ReturnValue, False, CType(0, Byte), CType(0, Byte), "", DataRowVersion.Current, Nothing))
            .Parameters.Add(New SqlParameter("@ownertable", SqlDbType.Char, 32))
            .Parameters("@ownertable").Value = strTable
            .Connection = Conn
            ' Binding the caller's transaction lets the counter read take part in the caller's
            ' unit of work on the same connection.
            .Transaction = Tran
        End With

        Try
            'Open connection if not open
            If Conn.State = ConnectionState.Closed Then
                Conn.Open()
                ConnectionOpenedByMe = True
            End If


            rdrCounter = cmdCounter.ExecuteReader
            rdrCounter.Read()
            ' Only the first row is read; its intCurrentValue is converted by GetInt before the
            ' reader is closed so the connection is free for further commands.
            Retvalue = CommonRes.GetInt(rdrCounter("intCurrentValue"))
            rdrCounter.Close()

        Catch se As SqlException
            Throw se
        Finally

            If ConnectionOpenedByMe Then
                Conn.Close()
            End If
        End Try
        Return Retvalue
    End Function


End Module
