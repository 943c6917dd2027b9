' Shared helpers for the program: calendar and 30-day period arithmetic in "YY MM DD" strings,
' Bulgarian Cyrillic to Latin transliteration, substring counting, SMTP mail, a simple Excel
' export over OLE DB, help display, and audit logging into SQL Server tables. PeriodToYMDCalendar
' and DaysToYMD30 produce the "YY MM DD" text, and SumYMD reads it back by fixed character
' positions. Every logging routine goes through MSSqlHelper.GlobalMSSqlHelper with values bound in
' order to @PARAM0, @PARAM1 and so on, and ignores any exception, so a failed insert is not
' reported to the caller. LogChanges calls GetTablePK and GetRowDescription, which in turn calls
' GetTruncatedValue. Option Compare Text makes string comparisons in this module case-insensitive.
Option Compare Text

Imports System.Net.Mail
Imports System.IO
Imports System.Windows.Forms
Imports System.Data.OleDb
Imports System.ComponentModel
Imports System.Reflection
Imports Ionic.Zip
Imports Newtonsoft.Json

Partial Public Module CommonRes


    ''' <summary>
    ''' Връща стойността на брояч
    ''' </summary>
    ''' <param name="Value">Текущия номер</param>
    ''' <param name="strTable">Име на таблица</param>
    ''' <param name="CounterName">Име на брояч</param>
    ''' <param name="Conn">Connection</param>
    ''' <param name="Tran">Трансакция</param>
    ''' <remarks></remarks>
    Public Sub ReturnTableCounter(ByVal Value As Integer, _
    ByVal strTable As String, _
    ByVal CounterName As String, _
    ByVal Conn As Data.SqlClient.SqlConnection, _
    ByVal Tran As Data.SqlClient.SqlTransaction)

        ' Runs the ReturnTableCounters stored procedure, passing the table name as the counter
        ' owner, the counter name and the given value. It works inside the caller's connection and
        ' transaction, so the call is part of whatever the caller later commits or rolls back.
        Dim cm As New SqlClient.SqlCommand("ReturnTableCounters")
        Dim rowsAffected As Integer
        Dim ConnectionOpenedByMe As Boolean

        cm.CommandType = CommandType.StoredProcedure
        cm.Parameters.Add(New SqlClient.SqlParameter("RetVal", SqlDbType.Int, 4, ParameterDirection.ReturnValue, False, CType(0, Byte), CType(0, Byte), "", DataRowVersion.Current, Nothing))
        cm.Parameters.Add(New SqlClient.SqlParameter("@counterowner", SqlDbType.Char, 32))
        cm.Parameters.Add(New SqlClient.SqlParameter("@countername", SqlDbType.Char, 32))
        cm.Parameters.Add(New SqlClient.SqlParameter("@returnedvalue", SqlDbType.Int))
        cm.Parameters("@counterowner").Value = strTable
        cm.Parameters("@countername").Value = CounterName
        cm.Parameters("@returnedvalue").Value = Value
        cm.Connection = Conn
        cm.Transaction = Tran

        Try
            ' The connection is opened here only if it is closed, and the Finally block closes it
            ' only in that case. A connection the caller already had open stays open for its own
            ' transaction.
            If Conn.State = System.Data.ConnectionState.Closed Then
                Conn.Open()
                ConnectionOpenedByMe = True
            End If

            rowsAffected = cm.ExecuteNonQuery()

        Catch SqlExc As System.Data.SqlClient.SqlException
            ' A SqlException is shown in a message box and not rethrown, so the caller continues
            ' as if the call had succeeded. Other exception types are not caught here.
            MsgBox(SqlExc.Message, , "ReturnTableCounter")
        Finally
            If ConnectionOpenedByMe Then
                Conn.Close()
            End If
        End Try
    End Sub


    ''' <summary>
    ''' Изчислява разликата между 2 дати във формат ГГ ММ ДД - според календар
    ''' </summary>
    ''' <param name="BegDate"></param>
    ''' <param name="EndDate"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function PeriodToYMDCalendar(ByVal BegDate As Date, ByVal EndDate As Date) As String
        ' CDate(Nothing) is Date.MinValue, so an unset date at either end returns an empty string
        ' instead of a period.
        If BegDate = CDate(Nothing) Or EndDate = CDate(Nothing) Then
            Return ""
        End If

        Dim SDay As Integer
        Dim SMonth As Integer
        Dim SYear As Integer
        Dim anniversaryDate As Date

        Dim yy As Integer
        Dim mm As Integer
        Dim dd As Integer

        Dim EDay As Integer
        Dim EMonth As Integer
        Dim EYear As Integer

        Dim PrevMonth As Integer
        Dim PrevMonthYear As Integer

        SDay = BegDate.Day
        SMonth = BegDate.Month
        SYear = BegDate.Year

        EDay = EndDate.Day
        EMonth = EndDate.Month
        EYear = EndDate.Year

        ' BegDate's month and day are placed in EndDate's year to find when the last full year
        ' ends. In a year without February 29, a start on February 29 is counted from March 1.
        If SMonth = 2 And SDay = 29 Then
            If (Date.IsLeapYear(EYear)) Then
                anniversaryDate = New Date(EYear, SMonth, SDay) 'current leap year
            Else
                anniversaryDate = New Date(EYear, 3, 1) ' assuming we are calculating differnce in years in future. March 1 for leap to non-leap case
            End If
        Else
            anniversaryDate = New Date(EYear, SMonth, SDay)
        End If

        ' If EndDate falls before that anniversary, the last year is not complete and months wrap
        ' through 12. Example: 2019-05-20 to 2021-03-10 gives yy = 1, mm = 12 + (3 - 5) - 1 = 9,
        ' and dd = (28 - 20) + 10 = 18 using February 2021, so "01 09 18".
        If EndDate < anniversaryDate Then
            yy = EYear - SYear - 1

            If EDay < SDay Then
                mm = 12 + (EMonth - SMonth) - 1
                PrevMonth = EMonth - 1
                If PrevMonth = 0 Then
                    PrevMonth = 12
                    PrevMonthYear = EYear - 1
                Else
                    PrevMonthYear = EYear
                End If
                ' Days are borrowed from the month just before EndDate's month, with January
                ' rolling back to December of the previous year. A month shorter than BegDate's day
                ' is taken to its end: 2020-01-31 to 2020-03-15 gives dd = 0 + 15 = 15 and the
                ' result "00 01 15".
                dd = Math.Max(Date.DaysInMonth(PrevMonthYear, PrevMonth) - SDay, 0) + EDay
            Else
                mm = 12 + (EMonth - SMonth)
                dd = EDay - SDay
            End If
        Else
            ' The anniversary has been reached, so the month difference needs no wrap. A day
            ' borrow still takes one month and adds the days left in the previous month, as in the
            ' branch above.
            yy = EYear - SYear

            If EDay < SDay Then
                mm = EMonth - SMonth - 1
                PrevMonth = EMonth - 1
                If PrevMonth = 0 Then
                    PrevMonth = 12
                    PrevMonthYear = EYear - 1
                Else
                    PrevMonthYear = EYear
                End If
                dd = Math.Max(Date.DaysInMonth(PrevMonthYear, PrevMonth) - SDay, 0) + EDay
            Else
                mm = EMonth - SMonth
                dd = EDay - SDay
            End If
        End If

        ' Each part is padded to at least two digits. SumYMD reads the text at positions 0, 3 and
        ' 6, so it expects every part to stay below 100.
        Return yy.ToString("00") + " " + mm.ToString("00") + " " + dd.ToString("00")
    End Function

    ''' <summary>
    ''' Convert N days to [YY MM DD] using 30 after the Days.
    ''' </summary>
    ''' <param name="Days"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function DaysToYMD30(ByVal Days As Integer) As String
        Dim yy, mm, dd As Integer

        ' Uses 360-day years and 30-day months. Example: 400 days gives yy = 1, mm = 13, which Mod
        ' 12 is 1, and dd = 10, so "01 01 10", because 360 + 30 + 10 = 400.
        yy = Int(Days / 360)
        mm = Int(Days / 30)
        dd = Days Mod 30

        Return yy.ToString("00") + " " + (mm Mod 12).ToString("00") + " " + dd.ToString("00")


    End Function

    ''' <summary>
    ''' Суммира 2 дати във формат ГГ ММ ДД
    ''' </summary>
    ''' <param name="Period1"></param>
    ''' <param name="Period2"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function SumYMD(ByVal Period1 As String, ByVal Period2 As String) As String
        Dim yy1 As Integer
        Dim yy2 As Integer
        Dim mm1 As Integer
        Dim mm2 As Integer
        Dim dd1 As Integer
        Dim dd2 As Integer
        Dim yy As Integer
        Dim mm As Integer
        Dim dd As Integer

        ' Under VB string comparison an empty string equals Nothing, so an empty or Nothing period
        ' counts as zero. Any other value must have two digits at positions 0, 3 and 6, or the
        ' Substring or conversion throws.
        If Period1 <> Nothing Then
            yy1 = CType(Period1.Substring(0, 2), Integer)
            mm1 = CType(Period1.Substring(3, 2), Integer)
            dd1 = CType(Period1.Substring(6, 2), Integer)
        End If

        If Period2 <> Nothing Then
            yy2 = CType(Period2.Substring(0, 2), Integer)
            mm2 = CType(Period2.Substring(3, 2), Integer)
            dd2 = CType(Period2.Substring(6, 2), Integer)
        End If

        ' Days carry into months at 30 and months into years at 12, the same scale DaysToYMD30
        ' uses. Example: "01 11 20" + "00 02 15" gives 35 days, so dd = 5 with a carry of 1, then
        ' 14 months, so mm = 2 and yy = 2: "02 02 05".
        dd = (dd1 + dd2) Mod 30
        mm = (mm1 + mm2 + Int((dd1 + dd2) / 30)) Mod 12
        yy = yy1 + yy2 + Int((mm1 + mm2 + Int((dd1 + dd2) / 30)) / 12)

        Return yy.ToString("00") + " " + mm.ToString("00") + " " + dd.ToString("00")
    End Function


    Public Sub ThrowSqlError(ByVal Conn As Data.SqlClient.SqlConnection, ByVal Trans As Data.SqlClient.SqlTransaction)
        Dim cm As Data.SqlClient.SqlCommand

        ' Opens the connection if needed, without closing it, and runs a SELECT on a table named
        ' NonExistingTable inside the given transaction. Nothing is caught, so any SqlException
        ' the server raises goes straight to the caller.
        If Conn.State = System.Data.ConnectionState.Closed Then
            Conn.Open()
        End If

        cm = New Data.SqlClient.SqlCommand("select * from NonExistingTable", Conn, Trans)
        cm.ExecuteNonQuery()
    End Sub
    ''' <summary>
    ''' Изпраща съобщение на имейла на дадено лице
    ''' </summary>
    ''' <param name="RecipientMail">Имейла на получателя</param>
    ''' <param name="Subject">Заглавие</param>
    ''' <param name="Body">Текст</param>
    ''' <remarks></remarks>
    Public Sub SendSystemMail(ByVal RecipientMail As String, _
                              ByVal Subject As String, _
                              ByVal Body As String)

        Dim MailMsg As MailMessage
        Dim Recipients() As String
        Dim i As Integer
        Dim MailClient As SmtpClient

        ' A comma-separated list is split and each piece becomes one To address as written. A
        ' single address skips the split, and both branches set the same sender from
        ' GlobalSettings.
        If RecipientMail.Contains(",") Then
            MailMsg = New MailMessage
            MailMsg.From = New MailAddress(GetStr(GlobalSettings("SenderMail")), GetStr(GlobalSettings("SenderName")))

            Recipients = RecipientMail.Split(","c)
            For i = 0 To Recipients.Length - 1
                MailMsg.To.Add(New MailAddress(Recipients(i)))
            Next
        Else
            MailMsg = New MailMessage
            MailMsg.From = New MailAddress(GetStr(GlobalSettings("SenderMail")), GetStr(GlobalSettings("SenderName")))
            MailMsg.To.Add(New MailAddress(RecipientMail))
        End If

        MailMsg.Subject = Subject
        MailMsg.Body = Body

        ' The server and port come from GlobalSettings. The port goes through CType, so a missing
        ' or non-numeric value throws before anything is sent. SSL is turned on only when the SSL
        ' setting is true.
        MailClient = New SmtpClient(CStr(GlobalSettings("SysSMTPServer")), CType(GlobalSettings("Port"), Integer))
        If GetBool(GlobalSettings("SSL")) Then
            MailClient.EnableSsl = True
        End If

        ' Explicit credentials are used only when an Account is configured; otherwise the client
        ' keeps its default credential settings.
        If GetStr(GlobalSettings("Account")) <> Nothing Then
            MailClient.UseDefaultCredentials = False
            MailClient.Credentials = New System.Net.NetworkCredential(CStr(GlobalSettings("Account")), GetStr(GlobalSettings("Password")))
        End If

        MailClient.Send(MailMsg)
    End Sub

    Public Sub SendSystemMail2(ByVal RecipientMail As String, _
                                  ByVal Subject As String, _
                                  ByVal Body As String)

        Dim MailMsg As MailMessage
        Dim Recipients() As String
        Dim i As Integer
        Dim MailClient As SmtpClient

        ' Unlike SendSystemMail, every setting here comes from the current user's registry key
        ' RegistryPath & "Preferences", opened for writing. If that key is missing, regKey is
        ' Nothing and the next line throws.
        Dim regKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(RegistryPath & "Preferences", True)

        MailMsg = New MailMessage
        ' The Account value serves as both the sender address and the display name. Recipients are
        ' always split on commas, and a single address just gives one piece.
        MailMsg.From = New MailAddress(GetStr(regKey.GetValue("Account")), GetStr(regKey.GetValue("Account")))

        Recipients = RecipientMail.Split(","c)
        For i = 0 To Recipients.Length - 1
            MailMsg.To.Add(New MailAddress(Recipients(i)))
        Next

        MailMsg.Subject = Subject
        MailMsg.Body = Body


        MailClient = New SmtpClient(CStr(regKey.GetValue("SMTPServer")), CType(regKey.GetValue("Port"), Integer))
        If GetBool(regKey.GetValue("SSL")) Then
            MailClient.EnableSsl = True
        End If

        ' The ReqAuthentication registry value is compared to True through late binding, so the
        ' stored value must convert to Boolean. Only then are the Account and Password values sent
        ' as credentials.
        If regKey.GetValue("ReqAuthentication") = True Then
            MailClient.UseDefaultCredentials = False
            MailClient.Credentials = New System.Net.NetworkCredential(GetStr(regKey.GetValue("Account")), GetStr(regKey.GetValue("Password")))
        End If

        MailClient.Send(MailMsg)
    End Sub


    '''' <summary>
    '''' Прехвърля от BG на Latin
    '''' </summary>
    '''' <param name="str"></param>
    '''' <returns></returns>
    '''' <remarks></remarks>
    Public Function TranslateFromBGtoLatin(ByVal str As String) As String
        ' Builds the result one character at a time through BGtoLatinChar. Example: "Щука" becomes
        ' "Shtuka", because Щ maps to "Sht" and the other letters map one to one.
        TranslateFromBGtoLatin = ""

        For Each ch As Char In str.ToCharArray

            TranslateFromBGtoLatin &= BGtoLatinChar(ch)
        Next
    End Function

    '''' <summary>
    '''' Прехвърля 1 символ от BG на Latin
    '''' </summary>
    '''' <param name="ch"></param>
    '''' <returns></returns>
    '''' <remarks></remarks>
    Public Function BGtoLatinChar(ByVal ch As Char) As String

        ' A Cyrillic letter can map to more than one Latin letter (Ж to "Zh", Щ to "Sht"), so the
        ' result is a String, not a Char. Ъ maps to "A" and Ь to "Y". Any character without a
        ' case, such as digits, spaces or Latin letters, comes back unchanged.
        Select Case ch
            '==== Главни букви
            Case "А"c
                BGtoLatinChar = "A"
            Case "Б"c
                BGtoLatinChar = "B"
            Case "В"c
                BGtoLatinChar = "V"
            Case "Г"c
                BGtoLatinChar = "G"
            Case "Д"c
                BGtoLatinChar = "D"
            Case "Е"c
                BGtoLatinChar = "E"
            Case "Ж"c
                BGtoLatinChar = "Zh"
            Case "З"c
                BGtoLatinChar = "Z"
            Case "И"c
                BGtoLatinChar = "I"
            Case "Й"c
                BGtoLatinChar = "Y"
            Case "К"c
                BGtoLatinChar = "K"
            Case "Л"c
                BGtoLatinChar = "L"
            Case "М"c
                BGtoLatinChar = "M"
            Case "Н"c
                BGtoLatinChar = "N"
            Case "О"c
                BGtoLatinChar = "O"
            Case "П"c
                BGtoLatinChar = "P"
            Case "Р"c
                BGtoLatinChar = "R"
            Case "С"c
                BGtoLatinChar = "S"
            Case "Т"c
                BGtoLatinChar = "T"
            Case "У"c
                BGtoLatinChar = "U"
            Case "Ф"c
                BGtoLatinChar = "F"
            Case "Х"c
                BGtoLatinChar = "H"
            Case "Ц"c
                BGtoLatinChar = "Ts"
            Case "Ч"c
                BGtoLatinChar = "Ch"
            Case "Ш"c
                BGtoLatinChar = "Sh"
            Case "Щ"c
                BGtoLatinChar = "Sht"
            Case "Ъ"c
                BGtoLatinChar = "A"
            Case "Ь"c
                BGtoLatinChar = "Y"
            Case "Ю"c
                BGtoLatinChar = "Yu"
            Case "Я"c
                BGtoLatinChar = "Ya"
                '========= Малки Букви
            Case "а"c
                BGtoLatinChar = "a"
            Case "б"c
                BGtoLatinChar = "b"
            Case "в"c
                BGtoLatinChar = "v"
            Case "г"c
                BGtoLatinChar = "g"
            Case "д"c
                BGtoLatinChar = "d"
            Case "е"c
                BGtoLatinChar = "e"
            Case "ж"c
                BGtoLatinChar = "zh"
            Case "з"c
                BGtoLatinChar = "z"
            Case "и"c
                BGtoLatinChar = "i"
            Case "й"c
                BGtoLatinChar = "y"
            Case "к"c
                BGtoLatinChar = "k"
            Case "л"c
                BGtoLatinChar = "l"
            Case "м"c
                BGtoLatinChar = "m"
            Case "н"c
                BGtoLatinChar = "n"
            Case "о"c
                BGtoLatinChar = "o"
            Case "п"c
                BGtoLatinChar = "p"
            Case "р"c
                BGtoLatinChar = "r"
            Case "с"c
                BGtoLatinChar = "s"
            Case "т"c
                BGtoLatinChar = "t"
            Case "у"c
                BGtoLatinChar = "u"
            Case "ф"c
                BGtoLatinChar = "f"
            Case "х"c
                BGtoLatinChar = "h"
            Case "ц"c
                BGtoLatinChar = "ts"
            Case "ч"c
                BGtoLatinChar = "ch"
            Case "ш"c
                BGtoLatinChar = "sh"
            Case "щ"c
                BGtoLatinChar = "sht"
            Case "ъ"c
                BGtoLatinChar = "a"
            Case "ь"c
                BGtoLatinChar = "y"
            Case "ю"c
                BGtoLatinChar = "yu"
            Case "я"c
                BGtoLatinChar = "ya"
            Case Else
                BGtoLatinChar = ch
        End Select
    End Function

    '''' <summary>
    '''' Функция която намира броя на  "str" срещания  в "source"
    '''' </summary>
    '''' <param name="source">Сорса в който се търси</param>
    '''' <param name="str">Стринга който се търси</param>
    '''' <param name="startPos">Начална позиция от която започва търсенето</param>
    '''' <param name="endPos">Графа до която се търси</param>
    '''' <returns>Броят на намерените срв=ещания</returns>
    '''' <remarks>
    '''' </remarks>
    Public Function NumberOfOccurrence(ByVal source As String, _
                                       ByVal str As String, _
                                       ByVal startPos As Integer, _
                                       ByVal endPos As Integer) As Integer

        Dim count As Integer = 0
        Dim index As Integer
        Dim len As Integer

        ' Clamps the range into the string. endPos is inclusive, so len = endPos - startPos + 1 is
        ' the number of characters IndexOf searches.
        startPos = Math.Max(0, startPos)
        endPos = Math.Min(endPos, source.Length - 1)
        startPos = Math.Min(endPos, startPos)

        Do
            len = endPos - startPos + 1

            index = source.IndexOf(str, startPos, len)

            If index >= 0 Then
                count = count + 1

                ' The search resumes after the end of the match, so occurrences do not overlap.
                ' Example: "aa" in "aaaa" over 0..3 matches at 0 and 2, giving 2. After the second
                ' match, startPos = 4 and len = 0, so IndexOf returns -1 and the loop ends.
                startPos = index + str.Length
            End If

        Loop While index >= 0

        Return count
    End Function


    Public Sub ExportToExcelSimple(ByVal file As String, ByVal data As System.Data.DataTable)
        Dim sql As String
        Dim columnDefs As String = ""
        Dim placeholders As String = ""
        Dim separator As String = ""
        ' The file is opened as an Excel workbook through the ACE OLE DB provider, and the Using
        ' block disposes of the connection even when an insert fails.
        Using conn As New OleDbConnection("Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" + file + ";Extended Properties=Excel 8.0;")
            conn.Open()
            Try
                For Each dc As DataColumn In data.Columns
                    ' Each DataColumn becomes a bracketed column definition. Every type name
                    ' starting with "Int" (Int16, Int32, Int64) becomes INTEGER. Each column also
                    ' adds one positional "?" placeholder.
                    columnDefs = columnDefs + separator + "[" + dc.ColumnName + "] " + If(dc.DataType.Name.StartsWith("Int"), "INTEGER", dc.DataType.Name)
                    placeholders = placeholders + separator + "?"
                    separator = ","
                Next

                ' CREATE TABLE writes the column names as a header row of a sheet named Sheet1.
                ' Column types are .NET type names such as String or Double, and INTEGER for the
                ' integer types. This fails if the workbook already has that sheet.
                sql = "CREATE TABLE Sheet1 (" + columnDefs + ")"
                Using comm = conn.CreateCommand
                    comm.CommandText = sql
                    comm.ExecuteNonQuery()
                    sql = "INSERT INTO [Sheet1$] VALUES (" + placeholders + ")"
                    comm.CommandText = sql
                    For Each dr As DataRow In data.Rows
                        ' OLE DB binds "?" parameters by position, not by name. The list is
                        ' cleared and refilled for each row in column order so the values line up
                        ' with the placeholders.
                        comm.Parameters.Clear()
                        For Each dc As DataColumn In data.Columns
                            comm.Parameters.AddWithValue("", dr(dc))
                        Next

                        comm.ExecuteNonQuery()
                    Next
                End Using

                conn.Close()
            Catch ex As Exception
                Throw ex
            End Try
        End Using
    End Sub

    Public Sub ExportToExcelSimple(ByVal file As String, ByVal data As IBindingList)
    End Sub


    Public Sub ShowHelp(ByVal sender As Object, ByVal topicID As Object)
        Try
            ' The help file is looked for in the directory of the executing assembly's CodeBase.
            ' Any failure to find or open it is ignored.
            Dim appPath As String = System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().GetName().CodeBase)

            Help.ShowHelp(Nothing, Path.Combine(appPath, "DraroVo.chm"), HelpNavigator.TopicId, topicID)
        Catch ex As Exception
        End Try
    End Sub

    Public Sub CopyHelp(ByVal source As String)
        Try
            ' The target path is relative, so the file is copied into the process's current
            ' directory, overwriting any existing copy. Errors go to ErrHandler.ShowErr.
            File.Copy(source, "DraroVo.chm", True)
        Catch ex As Exception
            ErrHandler.ShowErr(ex, "")
        End Try
    End Sub

    Public Sub AddMailToLog(ByVal Sender As String, ByVal Receiver As String, ByVal About As String)
        Try
            Dim strSQL As String
            strSQL = "insert into LogMail (Sender, Receiver, Date, About) values(@PARAM0, @PARAM1, @PARAM2, @PARAM3)"

            ' The four values bind in order to @PARAM0 to @PARAM3. The Date column gets the value
            ' of GetServerDate, not the local clock.
            MSSqlHelper.GlobalMSSqlHelper.ExecuteNonQuery(strSQL, Sender, Receiver, GetServerDate, About)
        Catch ex As Exception
        End Try
    End Sub



    Public Sub LogChanges(ByVal ds As TelvaRaDataSet, ByVal tableName As String, ByVal viewName As String, ByVal source As String)
        Try
            Dim strSQL As String
            Dim newId As Long
            Dim action As String
            Dim pk As String
            Dim pkVal As Object
            Dim columnChanges As List(Of KeyValuePair(Of String, String))
            ' Each changed row gets one header row. SELECT @@IDENTITY returns that row's new key,
            ' and the LogChangesDetail rows are linked to it. currvalue and NEWVALUE are written
            ' as DBNull, and the column values go into the detail rows.
            strSQL = "insert into LogChanges(curruser, currvalue, NEWVALUE, TABLENAME, VIEWNAME, FIELDNAME, MasterPKValue, DATE, Operation, NOTE, datamodel) VALUES(@PARAM0, @PARAM1, @PARAM2, @PARAM3, @PARAM4, @PARAM5, @PARAM6, @PARAM7, @PARAM8, @PARAM9, @PARAM10);SELECT @@IDENTITY"

            ' Logging happens only when the DataTable has an extended property LogChanges set to
            ' True. Unchanged rows are skipped, so only pending adds, edits and deletes are
            ' logged.
            If ds.Tables(tableName).ExtendedProperties.ContainsKey("LogChanges") AndAlso ds.Tables(tableName).ExtendedProperties("LogChanges") = True Then
                For Each row As DataRow In ds.Tables(tableName).Rows
                    If row.RowState = DataRowState.Unchanged Then Continue For
                    newId = 0
                    ' The primary key column name is read from the database once for every changed
                    ' row. An empty result means no key value is logged and MasterPKValue stays
                    ' DBNull.
                    pk = GetTablePK(ds.Tables(tableName).TableName)
                    pkVal = DBNull.Value
                    If row.RowState = DataRowState.Added Then
                        If Not String.IsNullOrEmpty(pk) Then
                            pkVal = row(pk)
                        End If
                        action = "A"
                    End If
                    If row.RowState = DataRowState.Modified Then
                        If Not String.IsNullOrEmpty(pk) Then
                            pkVal = row(pk)
                        End If
                        action = "E"
                    End If
                    If row.RowState = DataRowState.Deleted Then
                        If Not String.IsNullOrEmpty(pk) Then
                            ' A deleted DataRow has no Current version, so its key must be read
                            ' from the Original version.
                            pkVal = row(pk, DataRowVersion.Original)
                        End If
                        action = "D"
                    End If
                    ' The whole loop sits in one Try, so an exception on one row stops the logging
                    ' of every row after it, and it is not reported.
                    newId = GetLong(MSSqlHelper.GlobalMSSqlHelper.ExecuteScalar(strSQL, CurrentUser.EmployeeID, DBNull.Value, DBNull.Value, ds.Tables(tableName).TableName, viewName, pk, pkVal, Date.Now, action, ds.ChangeDescription, source))
                    If newId > 0 Then
                        ' GetRowDescription adds entries only for "A" and "E", so a deleted row
                        ' gets a header but no detail rows.
                        columnChanges = GetRowDescription(row, action)
                        For Each item In columnChanges
                            MSSqlHelper.GlobalMSSqlHelper.ExecuteNonQuery("INSERT INTO LogChangesDetail VALUES(@PARAM0, @PARAM1, @PARAM2)", newId, item.Key, item.Value)
                        Next
                    End If

                Next
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Lists column name and value pairs for a logged row, using only columns whose own LogChanges
    ''' extended property is True. Names are cut to 50 characters and values formatted or cut to 100
    ''' by GetTruncatedValue.
    ''' </summary>
    Private Function GetRowDescription(ByVal dr As DataRow, ByVal operation As String) As List(Of KeyValuePair(Of String, String))
        Dim rv As New List(Of KeyValuePair(Of String, String))
        For Each c As DataColumn In dr.Table.Columns
            If c.ExtendedProperties.ContainsKey("LogChanges") AndAlso c.ExtendedProperties("LogChanges") = True Then
                If operation = "A" Then
                    ' For an added row, every flagged column with a non-null current value is
                    ' listed.
                    If dr.HasVersion(DataRowVersion.Current) AndAlso GetTruncatedValue(dr(c.ColumnName, DataRowVersion.Current), 100, c.DataType) IsNot DBNull.Value Then
                        rv.Add(New KeyValuePair(Of String, String)(GetStr(GetTruncatedValue(c.ColumnName, 50, GetType(String))), GetStr(GetTruncatedValue(dr(c.ColumnName, DataRowVersion.Current), 100, c.DataType))))
                    End If
                End If
                If operation = "E" Then
                    ' For an edited row, a column is listed only when its current and original
                    ' values differ as text, and only the new value is recorded.
                    If dr.HasVersion(DataRowVersion.Original) AndAlso GetStr(dr(c.ColumnName, DataRowVersion.Current)) <> GetStr(dr(c.ColumnName, DataRowVersion.Original)) Then
                        rv.Add(New KeyValuePair(Of String, String)(GetStr(GetTruncatedValue(c.ColumnName, 50, GetType(String))), GetStr(GetTruncatedValue(dr(c.ColumnName, DataRowVersion.Current), 100, c.DataType))))
                    End If
                End If
            End If
        Next
        Return rv
    End Function

    Private Function GetTruncatedValue(ByVal value As Object, ByVal len As Integer, ByVal dbType As Type) As Object
        ' Null and DBNull both become DBNull. Otherwise the value is turned into text: dates as
        ' yyyy-MM-dd, with the time dropped, and numbers with separators stripped. Only the final
        ' branch applies the len limit.
        If value Is Nothing OrElse value Is DBNull.Value Then
            Return DBNull.Value
        End If
        If dbType = GetType(DateTime) OrElse dbType = GetType(Date) Then
            Return String.Format("{0:yyyy-MM-dd}", value)
        ElseIf dbType = GetType(Double) OrElse dbType = GetType(Single) Then
            ' Floating-point text keeps a dot as the decimal mark: "1 234,5" becomes "1234.5". The
            ' integer branch strips commas, dots and spaces, so "1,234" becomes "1234". Decimal
            ' and other types fall to the truncating branch.
            Return GetStr(value).ToString().Replace(",", ".").Replace(" ", "")
        ElseIf dbType = GetType(Integer) OrElse dbType = GetType(Int64) Then
            Return GetStr(value).ToString().Replace(",", "").Replace(".", "").Replace(" ", "")
        Else
            Return GetStr(value).Substring(0, Math.Min(GetStr(value).Length, len))
        End If
    End Function

    Private Function GetTablePK(ByVal tableName As String) As String
        Dim strSQL As String
        ' Finds a primary key column of the named table through sys.indexes and sys.index_columns.
        ' The table is matched by name only, through OBJECT_NAME. With TOP 1, a composite key
        ' gives only one of its columns.
        strSQL = "SELECT TOP 1 COL_NAME(ic.OBJECT_ID,ic.column_id) AS ColumnName
FROM    sys.indexes AS i INNER JOIN 
        sys.index_columns AS ic ON  i.OBJECT_ID = ic.OBJECT_ID
                                AND i.index_id = ic.index_id
WHERE   i.is_primary_key = 1 AND OBJECT_NAME(ic.OBJECT_ID)=@PARAM0"
        Return GetStr(MSSqlHelper.GlobalMSSqlHelper.ExecuteScalar(strSQL, tableName))
    End Function

    Public Sub LogAccess(ByVal ActionType As String, ByVal ObjectID As String, Optional EmployeeID As Integer = 0)
        Try
            ' Without a logged-in user nothing is recorded. An EmployeeID of 0 means the current
            ' user's ID.
            If CurrentUser Is Nothing Then
                Exit Sub
            End If
            Dim strSQL As String
            Dim fields As String = "ActionTime,EmployeeID,ActionType,ObjectName"
            Dim params As String = "@PARAM0, @PARAM1, @PARAM2, @PARAM3"
            Dim paramValues As New List(Of Object)

            If EmployeeID = 0 Then
                EmployeeID = CurrentUser.EmployeeID
            End If
            paramValues.Add(GetServerDate)
            paramValues.Add(EmployeeID)
            paramValues.Add(ActionType)
            paramValues.Add(ObjectID)
            ' ColumnExists is checked each call for each optional column, so the insert matches
            ' tables both with and without the newer columns.
            If ColumnExists("LogAccess", "OSVersion") Then
                fields &= ", OSVersion"
                ' The parameter index is taken from paramValues.Count before the value is added, so names
                ' and positions stay aligned. With OSVersion and ComputerName present they become
                ' @PARAM4 and @PARAM5. Optional columns are written only if the table has them.
                params &= ", @PARAM" & paramValues.Count
                paramValues.Add(Environment.OSVersion.VersionString)
            End If
            If ColumnExists("LogAccess", "ComputerName") Then
                fields &= ", ComputerName"
                params &= ", @PARAM" & paramValues.Count
                paramValues.Add(My.Computer.Name)
            End If
            If ColumnExists("LogAccess", "MainResolution") Then
                fields &= ", MainResolution"
                params &= ", @PARAM" & paramValues.Count
                ' The resolution is that of the primary screen only, written as width x height,
                ' for example "1920x1080".
                paramValues.Add(String.Format("{0}x{1}", Screen.PrimaryScreen.Bounds.Width, Screen.PrimaryScreen.Bounds.Height))
            End If

            strSQL = String.Format("insert into LogAccess ({0}) values({1})", fields, params)

            MSSqlHelper.GlobalMSSqlHelper.ExecuteNonQuery(strSQL, paramValues.ToArray)
        Catch ex As Exception
        End Try
    End Sub


    Public Sub LogUsers(ByVal UserName As String, ByVal GroupName As String, ByVal ChangeType As String, ByVal CurrentStatus As String)
        Try
            Dim strSQL As String
            strSQL = "insert into LogUsers (UserName,GroupName,ChangeType,ChangedBy,ChangedOn,CurrentStatus) 
                values(@PARAM0,@PARAM1,@PARAM2,@PARAM3,@PARAM4,@PARAM5)"
            ' ChangedBy is the current user's name. If CurrentUser is Nothing, the resulting
            ' exception is swallowed and nothing is logged.
            MSSqlHelper.GlobalMSSqlHelper.ExecuteNonQuery(strSQL, UserName, GroupName, ChangeType, CurrentUser.UserName, _
            GetServerDate, CurrentStatus)
        Catch ex As Exception
        End Try
    End Sub

    Public Sub LogActions(ByVal ActionType As String, ByVal ObjectName As String, ByVal ObjectID As String, ByVal UNP As String)
        Try
            Dim strSQL As String
            strSQL = "insert into LogActions (ActionTime,EmployeeID,ActionType,ObjectName,ObjectID,UNP) values(@PARAM0,@PARAM1,@PARAM2,@PARAM3,@PARAM4,@PARAM5)"
            ' The values bind in order to @PARAM0 to @PARAM5, with ActionTime from GetServerDate
            ' and the employee from CurrentUser.
            MSSqlHelper.GlobalMSSqlHelper.ExecuteNonQuery(strSQL, GetServerDate, CurrentUser.EmployeeID, ActionType, ObjectName, ObjectID, UNP)
        Catch ex As Exception
        End Try
    End Sub

    Public Function CalculateAggregate(ByVal columnName As String, ByVal formula As String, ByVal data As DataTable) As Double?
        Dim rows As New List(Of DataRowView)
        ' Goes through DefaultView, so only rows that pass the view's current filter are included,
        ' in its sort order. The list is passed to the other CalculateAggregate overload, and its
        ' result is converted with GetDbl.
        For Each item As DataRowView In data.DefaultView
            rows.Add(item)
        Next
        Return GetDbl(CalculateAggregate(columnName, formula, rows))
    End Function

End Module
