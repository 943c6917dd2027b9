' Stands in for SQL Server for tests/examples: runs T-SQL batches, procedures and functions on SQLite.
Imports System.Data
Imports System.IO
Imports System.Text.RegularExpressions
Imports Microsoft.Data.Sqlite

''' <summary>An error that reaches the client as an ERROR token.</summary>
Friend Class SqlError
    Inherits Exception
    Public Number As Integer
    Sub New(msg As String, Optional number As Integer = 50000)
        MyBase.New(msg) : Me.Number = number
    End Sub
End Class

''' <summary>Variables of one batch, procedure or function call.</summary>
Friend Class Scope
    Public Vars As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
    Public Types As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Public Returned As Boolean, RetVal As Object
    Sub SetVar(name As String, value As Object, Optional decl As String = Nothing)
        Vars(name) = value
        If decl IsNot Nothing Then Types(name) = decl
    End Sub
End Class

''' <summary>A parsed statement: a block, IF, WHILE or a simple statement.</summary>
Friend Class Node
    Public Kind As String, Toks As List(Of Tok)
    Public Body As New List(Of Node)
End Class

''' <summary>A declared parameter of a procedure or function.</summary>
Friend Class Param
    Public Name As String, Type As String, Dflt As List(Of Tok), IsOut As Boolean
End Class

''' <summary>An argument of a procedure call.</summary>
Friend Class Arg
    Public Name As String, Value As Object, IsOut As Boolean, Type As SqlType
End Class

Friend Class Engine
    Public Db As SqliteConnection
    Public DbName As String
    Public FmtOnly, Browse, NoCount, ImplicitTx As Boolean
    Public TranCount As Integer
    Public TranId As Long
    Public LastCount As Long
    Private ReadOnly prepared As New Dictionary(Of Integer, Tuple(Of String, String))
    Private Shared ReadOnly InitLock As New Object

    ''' <summary>Opens (and on first use creates from the schema script) the database of a catalog.</summary>
    Sub New(dir As String, name As String, schemaFile As String)
        DbName = If(name = "", "master", name)
        Dim file = Path.Combine(dir, DbName & ".db")
        SyncLock InitLock
            Dim isNew = Not IO.File.Exists(file)
            Db = New SqliteConnection("Data Source=" & file & ";Pooling=False")
            Db.Open()
            Lite("PRAGMA journal_mode=WAL; PRAGMA busy_timeout=30000;" &
                 "CREATE TABLE IF NOT EXISTS __routines(name TEXT PRIMARY KEY COLLATE NOCASE, kind TEXT, params TEXT, body TEXT);" &
                 "CREATE TABLE IF NOT EXISTS __types(name TEXT PRIMARY KEY COLLATE NOCASE, cols TEXT);" &
                 "CREATE TABLE IF NOT EXISTS __temporal(name TEXT PRIMARY KEY COLLATE NOCASE, history TEXT, vfrom TEXT, vto TEXT)")
            Setup()
            If isNew AndAlso schemaFile <> "" Then
                For Each batch In Regex.Split(IO.File.ReadAllText(schemaFile), "^\s*GO\s*$", RegexOptions.Multiline Or RegexOptions.IgnoreCase)
                    Dim w As New TdsWriter
                    If Not Run(batch, New Scope, w, False) Then
                        Db.Close() : IO.File.Delete(file)
                        Throw New SqlError("Schema script failed: " & LastError)
                    End If
                Next
            End If
        End SyncLock
    End Sub

    Private Sub Lite(sql As String)
        Using c = Db.CreateCommand()
            c.CommandText = sql : c.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>Catalog views and helper functions of this connection.</summary>
    Private Sub Setup()
        Const user = "m.type IN ('table','view') AND m.name NOT LIKE 'sqlite%' AND m.name NOT LIKE '\_\_%' ESCAPE '\'"
        Lite("CREATE TEMP VIEW information_schema_tables AS SELECT '" & DbName & "' AS TABLE_CATALOG, 'dbo' AS TABLE_SCHEMA, m.name AS TABLE_NAME, CASE m.type WHEN 'view' THEN 'VIEW' ELSE 'BASE TABLE' END AS TABLE_TYPE FROM sqlite_master m WHERE " & user & ";" &
             "CREATE TEMP VIEW information_schema_columns AS SELECT '" & DbName & "' AS TABLE_CATALOG, 'dbo' AS TABLE_SCHEMA, m.name AS TABLE_NAME, p.name AS COLUMN_NAME, p.cid+1 AS ORDINAL_POSITION, p.dflt_value AS COLUMN_DEFAULT, CASE WHEN p.""notnull"" OR p.pk THEN 'NO' ELSE 'YES' END AS IS_NULLABLE, lower(CASE WHEN instr(p.type,'(')>0 THEN substr(p.type,1,instr(p.type,'(')-1) WHEN p.type='INTEGER' THEN 'int' ELSE p.type END) AS DATA_TYPE FROM sqlite_master m JOIN pragma_table_info(m.name) p WHERE " & user & ";" &
             "CREATE TEMP VIEW information_schema_routines AS SELECT '" & DbName & "' AS ROUTINE_CATALOG, 'dbo' AS ROUTINE_SCHEMA, name AS ROUTINE_NAME, CASE kind WHEN 'P' THEN 'PROCEDURE' ELSE 'FUNCTION' END AS ROUTINE_TYPE FROM __routines;" &
             "CREATE TEMP VIEW sys_objects AS SELECT m.rowid AS object_id, m.name AS name, CASE m.type WHEN 'view' THEN 'V' ELSE 'U' END AS type FROM sqlite_master m WHERE " & user & ";" &
             "CREATE TEMP VIEW sys_tables AS SELECT object_id, name FROM sys_objects WHERE type='U';" &
             "CREATE TEMP VIEW sys_columns AS SELECT m.rowid AS object_id, p.cid+1 AS column_id, p.name AS name FROM sqlite_master m JOIN pragma_table_info(m.name) p WHERE " & user & ";" &
             "CREATE TEMP VIEW sys_indexes AS SELECT m.rowid AS object_id, 1 AS index_id, 'PK_' || m.name AS name, 1 AS is_primary_key, 1 AS is_unique FROM sqlite_master m WHERE " & user & " AND EXISTS(SELECT 1 FROM pragma_table_info(m.name) p WHERE p.pk>0);" &
             "CREATE TEMP VIEW sys_index_columns AS SELECT m.rowid AS object_id, 1 AS index_id, p.cid+1 AS column_id, p.pk AS key_ordinal FROM sqlite_master m JOIN pragma_table_info(m.name) p WHERE " & user & " AND p.pk>0")
        ' Strings compare case-insensitively with trailing spaces ignored, but in ordinal
        ' code-point order, so sorting can differ from SQL Server's default collations, whose
        ' order follows language rules rather than code points.
        Db.CreateCollation("TSQL", Function(a, b) String.Compare(a.TrimEnd(), b.TrimEnd(), StringComparison.OrdinalIgnoreCase))
        ' date columns compare as dates, whichever form (parameter, ISO or m/d/y literal) a value came in
        Db.CreateCollation("TSQLDATE", Function(a, b)
                                           Dim x, y As Date
                                           Return If(IsDate(a, x) AndAlso IsDate(b, y), x.CompareTo(y), String.CompareOrdinal(a, b))
                                       End Function)
        Db.CreateFunction(Of Object)("__now", Function() Stamp(Date.Now))
        Db.CreateFunction(Of Object)("__sysnow", Function() Stamp(Date.UtcNow))
        Db.CreateFunction(Of Object)("__newid", Function() Guid.NewGuid().ToString().ToUpperInvariant())
        Db.CreateFunction(Of Object)("__db", Function() DbName)
        Db.CreateFunction(Of Object)("__rowcount", Function() LastCount)
        Db.CreateFunction(Of Object)("__trancount", Function() CLng(TranCount))
        Db.CreateFunction(Of Object, Object)("__noschema", Function(s) If(s Is Nothing, Nothing, CStr(s).Split("."c).Last().Trim("["c, "]"c)))
        Db.CreateFunction(Of Object, String, Object)("__dt", Function(v, t) DateOf(v, t))
        For Each r In Query("SELECT name FROM __routines WHERE kind='FN'")
            RegisterFunction(CStr(r(0)))
        Next
    End Sub

    Shared Function Stamp(d As Date) As String
        Return d.ToString("yyyy-MM-dd HH:mm:ss.fff", Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>A date in text as SQL Server's default language (us_english) reads it: ISO, or month/day/year.</summary>
    Private Shared Function IsDate(s As String, Optional ByRef d As Date = Nothing) As Boolean
        Return Date.TryParse(s, Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, d)
    End Function

    Private Shared Function DateOf(v As Object, t As String) As Object
        If v Is Nothing OrElse TypeOf v Is DBNull Then Return Nothing
        Dim d As Date
        If TypeOf v Is String Then
            If Not IsDate(CStr(v), d) Then
                Throw New SqlError("Conversion failed when converting date and/or time from character string.", 241)
            End If
        Else
            d = SqlType.ToDate(v)
        End If
        If t.Equals("date", StringComparison.OrdinalIgnoreCase) Then d = d.Date
        Return Stamp(d)
    End Function

    ''' <summary>A .NET value as SQLite stores it.</summary>
    Shared Function ToLite(v As Object) As Object
        If v Is Nothing OrElse TypeOf v Is DBNull Then Return DBNull.Value
        If TypeOf v Is Boolean Then Return If(CBool(v), 1L, 0L)
        If TypeOf v Is Date Then Return Stamp(v)
        If TypeOf v Is DateTimeOffset Then Return Stamp(DirectCast(v, DateTimeOffset).DateTime)
        ' Decimal and Single values are stored as doubles, so a decimal with more than about 15
        ' significant digits loses precision here, while SQL Server keeps decimal values exact up
        ' to 38 digits.
        If TypeOf v Is Decimal OrElse TypeOf v Is Single Then Return CDbl(v)
        If TypeOf v Is Guid Then Return v.ToString().ToUpperInvariant()
        If TypeOf v Is Integer OrElse TypeOf v Is Short OrElse TypeOf v Is Byte Then Return CLng(v)
        If TypeOf v Is TimeSpan Then Return v.ToString()
        Return v
    End Function

    Function Query(sql As String, ParamArray ps() As Object) As List(Of Object())
        Dim rows As New List(Of Object())
        Using c = Db.CreateCommand()
            c.CommandText = sql
            For i = 0 To ps.Length - 1
                c.Parameters.AddWithValue("@p" & i, ToLite(ps(i)))
            Next
            Using r = c.ExecuteReader()
                While r.Read()
                    Dim row(r.FieldCount - 1) As Object
                    r.GetValues(row)
                    rows.Add(row)
                End While
            End Using
        End Using
        Return rows
    End Function

    Public LastError As String

    ''' <summary>Runs a batch; results, messages and DONE tokens go to w. False when it stopped on an error.</summary>
    Function Run(sql As String, scope As Scope, w As TdsWriter, inProc As Boolean) As Boolean
        Try
            Body(sql, scope, w, inProc)
            Return True
        Catch ex As Exception
            Dim msg = ex.Message, num = If(TypeOf ex Is SqlError, DirectCast(ex, SqlError).Number, 50000)
            Dim m = Regex.Match(msg, "no such (table|column|function): ([\w.""]+)")
            If m.Success Then
                Select Case m.Groups(1).Value
                    Case "table" : msg = $"Invalid object name '{m.Groups(2).Value}'." : num = 208
                    Case "column" : msg = $"Invalid column name '{m.Groups(2).Value.Split("."c).Last()}'." : num = 207
                    Case Else : msg = $"'{m.Groups(2).Value}' is not a recognized built-in function name." : num = 195
                End Select
            ElseIf TypeOf ex Is SqliteException Then
                msg = Regex.Replace(msg, "^SQLite Error \d+: '(.*)'\.$", "$1", RegexOptions.Singleline)
                ' Any UNIQUE failure is reported as error 2627 with a PRIMARY KEY message, even
                ' when it comes from a UNIQUE constraint; SQL Server also uses 2627 for both, but
                ' its message names the kind of constraint and the duplicate key value.
                If msg.Contains("UNIQUE constraint") Then num = 2627 : msg = "Violation of PRIMARY KEY constraint. Cannot insert duplicate key. " & msg
            End If
            LastError = msg
            w.Message(True, num, 16, msg)
            w.Done(If(inProc, &HFF, &HFD), 2, 0)
            Return False
        End Try
    End Function

    Private Sub Body(sql As String, scope As Scope, w As TdsWriter, Optional inProc As Boolean = True)
        Dim t = Tokens(sql), i = 0
        While i < t.Count AndAlso Not scope.Returned
            If t(i).Op(";") Then i += 1 Else Exec(Parse(t, i), scope, w, inProc)
        End While
    End Sub

    Shared ReadOnly Starts As String() = {"SELECT", "INSERT", "UPDATE", "DELETE", "SET", "DECLARE", "EXEC", "EXECUTE", "IF", "WHILE", "BEGIN",
        "RETURN", "PRINT", "RAISERROR", "THROW", "CREATE", "ALTER", "DROP", "COMMIT", "ROLLBACK", "TRUNCATE", "USE", "SAVE", "BREAK", "CONTINUE"}

    Private Shared Function IsStart(t As List(Of Tok), i As Integer) As Boolean
        If t(i).Is("WITH") Then Return i + 2 < t.Count AndAlso t(i + 1).IsName AndAlso t(i + 2).Is("AS")
        Return t(i).K = "w"c AndAlso Starts.Contains(t(i).S, StringComparer.OrdinalIgnoreCase) AndAlso Not (i > 0 AndAlso t(i - 1).Op("."))
    End Function

    ''' <summary>Parses the statement at i (a block, IF, WHILE or a simple statement).</summary>
    Function Parse(t As List(Of Tok), ByRef i As Integer) As Node
        Dim k = t(i), nx = If(i + 1 < t.Count, t(i + 1), Nothing)
        If k.Is("BEGIN") AndAlso Not (nx IsNot Nothing AndAlso nx.Is("TRAN", "TRANSACTION", "DISTRIBUTED")) Then
            Dim n As New Node With {.Kind = "block"}
            i += 1
            ' TRY and CATCH are parsed as plain blocks that run one after the other. An error
            ' inside BEGIN TRY is not caught and ends the batch, and the CATCH block runs whenever
            ' the TRY block finishes; SQL Server runs CATCH only when TRY raises an error.
            If i < t.Count AndAlso t(i).Is("TRY", "CATCH") Then i += 1
            While i < t.Count AndAlso Not t(i).Is("END")
                If t(i).Op(";") Then i += 1 Else n.Body.Add(Parse(t, i))
            End While
            i += 1
            If i < t.Count AndAlso t(i).Is("TRY", "CATCH") Then i += 1
            Return n
        End If
        If k.Is("IF", "WHILE") Then
            Dim n As New Node With {.Kind = k.S.ToLowerInvariant()}
            i += 1
            Dim st = i, d = 0
            While i < t.Count
                If t(i).Op("(") Then d += 1
                If t(i).Op(")") Then d -= 1
                If d = 0 AndAlso i > st AndAlso IsStart(t, i) Then Exit While
                i += 1
            End While
            n.Toks = t.GetRange(st, i - st)
            n.Body.Add(Parse(t, i))
            While i < t.Count AndAlso t(i).Op(";") : i += 1 : End While
            If n.Kind = "if" AndAlso i < t.Count AndAlso t(i).Is("ELSE") Then i += 1 : n.Body.Add(Parse(t, i))
            Return n
        End If
        Dim s = i
        i = EndOf(t, i)
        Return New Node With {.Kind = "stmt", .Toks = t.GetRange(s, i - s)}
    End Function

    ''' <summary>End of the simple statement starting at i.</summary>
    Private Shared Function EndOf(t As List(Of Tok), i As Integer) As Integer
        Dim first = t(i)
        If first.Is("CREATE", "ALTER") AndAlso i + 1 < t.Count Then
            Dim j = i + 1
            If t(j).Is("OR") Then j += 2
            If j < t.Count AndAlso t(j).Is("PROC", "PROCEDURE", "FUNCTION", "TRIGGER", "VIEW") Then Return t.Count
        End If
        Dim d = 0, cases = 0, seenSel = False, seenSet = False
        For j = i + 1 To t.Count - 1
            Dim k = t(j)
            If k.Op("(") Then d += 1
            If k.Op(")") Then d -= 1
            If d > 0 Then Continue For
            If k.Is("CASE") Then cases += 1
            If k.Is("END") Then
                If cases = 0 Then Return j
                cases -= 1 : Continue For
            End If
            If cases > 0 Then Continue For
            If k.Op(";") OrElse k.Is("ELSE") Then Return j
            If Not IsStart(t, j) Then
                If k.Is("VALUES") Then seenSel = True
                Continue For
            End If
            Dim prev = t(j - 1)
            If k.Is("SELECT") AndAlso (prev.Is("UNION", "ALL", "EXCEPT", "INTERSECT") OrElse (first.Is("INSERT", "WITH") AndAlso Not seenSel)) Then seenSel = True : Continue For
            If k.Is("SET") AndAlso first.Is("UPDATE") AndAlso Not seenSet Then seenSet = True : Continue For
            If k.Is("DROP", "SET") AndAlso first.Is("ALTER") Then Continue For
            If k.Is("UPDATE", "DELETE") AndAlso prev.Is("ON", "FOR") Then Continue For
            If k.Is("INSERT", "UPDATE", "DELETE") AndAlso first.Is("WITH") Then Continue For
            Return j
        Next
        Return t.Count
    End Function

    Sub Exec(n As Node, scope As Scope, w As TdsWriter, inProc As Boolean)
        Select Case n.Kind
            Case "block"
                For Each c In n.Body
                    If scope.Returned Then Return
                    Exec(c, scope, w, inProc)
                Next
            Case "if"
                If Truth(n.Toks, scope) Then
                    Exec(n.Body(0), scope, w, inProc)
                ElseIf n.Body.Count > 1 Then
                    Exec(n.Body(1), scope, w, inProc)
                End If
            Case "while"
                Dim guard = 0
                While Not scope.Returned AndAlso Truth(n.Toks, scope)
                    Exec(n.Body(0), scope, w, inProc)
                    guard += 1
                    ' A WHILE loop stops with an error after 100000 iterations; SQL Server sets no
                    ' such limit.
                    If guard > 100000 Then Throw New SqlError("WHILE loop ran too long")
                End While
            Case Else
                Simple(n.Toks, scope, w, inProc)
        End Select
    End Sub

    Private Function Truth(cond As List(Of Tok), scope As Scope) As Boolean
        Dim t = New List(Of Tok) From {Kw("CASE"), Kw("WHEN")}
        t.AddRange(cond) : t.AddRange({Kw("THEN"), New Tok With {.K = "n"c, .S = "1"}, Kw("ELSE"), New Tok With {.K = "n"c, .S = "0"}, Kw("END")})
        Return CLng(Eval(t, scope)) = 1
    End Function

    ''' <summary>Value of a T-SQL expression.</summary>
    Function Eval(expr As List(Of Tok), scope As Scope) As Object
        Dim t As New List(Of Tok) From {Kw("SELECT")}
        t.AddRange(expr)
        Dim rs = Sql(t, scope)
        Dim v = If(rs Is Nothing OrElse rs.Rows.Count = 0, Nothing, rs.Rows(0)(0))
        Return If(TypeOf v Is DBNull, Nothing, v)
    End Function

    Private Shared Function SplitTop(t As List(Of Tok), from As Integer, upto As Integer) As List(Of List(Of Tok))
        Dim r As New List(Of List(Of Tok)), cur As New List(Of Tok), d = 0
        For j = from To upto - 1
            If t(j).Op("(") Then d += 1
            If t(j).Op(")") Then d -= 1
            If d = 0 AndAlso t(j).Op(",") Then r.Add(cur) : cur = New List(Of Tok) : Continue For
            cur.Add(t(j))
        Next
        If cur.Count > 0 Then r.Add(cur)
        Return r
    End Function

    Private Shared Function TypeText(t As List(Of Tok), ByRef i As Integer) As String
        Dim s = t(i).S
        i += 1
        If i < t.Count AndAlso t(i).Op(".") Then s &= "." & t(i + 1).S : i += 2
        If i < t.Count AndAlso t(i).Op("(") Then
            Dim e = Close(t, i)
            s &= "(" & String.Join("", t.GetRange(i + 1, e - i - 1).Select(Function(x) x.S)) & ")"
            i = e + 1
        End If
        Return s
    End Function

    ''' <summary>Parameter declarations "@a int = 1 OUTPUT, @b varchar(10)".</summary>
    Shared Function Params(t As List(Of Tok)) As List(Of Param)
        Dim r As New List(Of Param)
        For Each p In SplitTop(t, 0, t.Count)
            If p.Count < 2 OrElse p(0).K <> "v"c Then Continue For
            Dim i = 1
            If p(i).Is("AS") Then i += 1
            Dim q As New Param With {.Name = p(0).S, .Type = TypeText(p, i)}
            If i < p.Count AndAlso p(i).Op("=") Then
                Dim e = i + 1
                While e < p.Count AndAlso Not p(e).Is("OUTPUT", "OUT", "READONLY") : e += 1 : End While
                q.Dflt = p.GetRange(i + 1, e - i - 1) : i = e
            End If
            q.IsOut = i < p.Count AndAlso p(i).Is("OUTPUT", "OUT")
            r.Add(q)
        Next
        Return r
    End Function

    Private Sub BeginTran(w As TdsWriter)
        If TranCount = 0 Then
            Lite("BEGIN")
            TranId += 1
            w.EnvChangeBin(8, BitConverter.GetBytes(TranId), {})
        End If
        TranCount += 1
    End Sub

    Sub EndTran(w As TdsWriter, commit As Boolean)
        If TranCount = 0 Then Throw New SqlError($"The {If(commit, "COMMIT", "ROLLBACK")} TRANSACTION request has no corresponding BEGIN TRANSACTION.", If(commit, 3902, 3903))
        TranCount = If(commit, TranCount - 1, 0)
        If TranCount = 0 Then
            Lite(If(commit, "COMMIT", "ROLLBACK"))
            w.EnvChangeBin(If(commit, 9, 10), {}, BitConverter.GetBytes(TranId))
        End If
    End Sub

    ''' <summary>A pooled connection taken again: open transaction rolled back, SET options back to defaults.</summary>
    Sub Reset(w As TdsWriter)
        If TranCount > 0 Then TranCount = 1 : EndTran(w, False)
        FmtOnly = False : Browse = False : NoCount = False : ImplicitTx = False
    End Sub

    Function Tran(kind As Integer, w As TdsWriter) As Boolean
        Try
            If kind = 5 Then BeginTran(w) Else EndTran(w, kind = 7)
            Return True
        Catch ex As Exception
            w.Message(True, If(TypeOf ex Is SqlError, DirectCast(ex, SqlError).Number, 50000), 16, ex.Message)
            w.Done(&HFD, 2, 0)
            Return False
        End Try
    End Function

    Private Sub Simple(t As List(Of Tok), scope As Scope, w As TdsWriter, inProc As Boolean)
        Dim k = t(0), nx = If(t.Count > 1, t(1), New Tok With {.K = "o"c, .S = ""})
        Dim doneTok = If(inProc, &HFF, &HFD)
        If k.Is("SET") Then
            If nx.K = "v"c Then
                Dim op = t(2).S
                Dim expr = t.GetRange(3, t.Count - 3)
                If op <> "=" Then
                    expr = t.GetRange(4, t.Count - 4)
                    expr.InsertRange(0, {nx, Sym(op), Sym("(")}) : expr.Add(Sym(")"))
                End If
                scope.SetVar(nx.S, Eval(expr, scope))
                Return
            End If
            Dim onOff = t.Last().Is("ON")
            For Each o In t.Skip(1)
                Select Case o.S.ToUpperInvariant()
                    Case "FMTONLY" : FmtOnly = onOff
                    Case "NO_BROWSETABLE" : Browse = onOff
                    Case "NOCOUNT" : NoCount = onOff
                    Case "IMPLICIT_TRANSACTIONS" : ImplicitTx = onOff
                End Select
            Next
            Return
        End If
        If k.Is("DECLARE") Then
            For Each d In SplitTop(t, 1, t.Count)
                Dim i = 1
                If d(i).Is("AS") Then i += 1
                Dim typ = TypeText(d, i)
                Dim v As Object = Nothing
                If i < d.Count AndAlso d(i).Op("=") Then v = Eval(d.GetRange(i + 1, d.Count - i - 1), scope)
                scope.SetVar(d(0).S, v, typ)
            Next
            Return
        End If
        If k.Is("BEGIN") Then BeginTran(w) : Return
        If k.Is("COMMIT", "ROLLBACK") Then
            If nx.Is("WORK", "TRAN", "TRANSACTION") OrElse nx.S = "" OrElse nx.Op(";") Then EndTran(w, k.Is("COMMIT"))
            Return
        End If
        ' SAVE TRANSACTION, USE, BREAK and CONTINUE are accepted and do nothing. No savepoint is
        ' made and the database does not change. BREAK neither leaves the loop nor skips the rest
        ' of its body, so the loop runs on to its condition, unlike SQL Server.
        If k.Is("SAVE", "USE", "BREAK", "CONTINUE") Then Return
        If k.Is("RETURN") Then
            scope.RetVal = If(t.Count > 1, Eval(t.GetRange(1, t.Count - 1), scope), Nothing)
            scope.Returned = True
            Return
        End If
        If k.Is("PRINT") Then w.Message(False, 0, 0, Convert.ToString(Eval(t.GetRange(1, t.Count - 1), scope))) : Return
        If k.Is("RAISERROR", "THROW") Then
            Dim a = If(nx.Op("("), Args(t, 1), SplitTop(t, 1, t.Count))
            Dim msgArg = a(If(k.Is("THROW"), 1, 0))
            ' RAISERROR and THROW both raise error 50000 at severity 16, with the message argument
            ' evaluated as an expression. The number passed to THROW is not used, and RAISERROR's
            ' severity and format arguments are ignored. So a RAISERROR with severity 10 or lower,
            ' which is only informational in SQL Server, stops the batch here.
            Throw New SqlError(Convert.ToString(Eval(msgArg, scope)))
        End If
        If k.Is("EXEC", "EXECUTE") Then ExecProc(t, scope, w, inProc) : Return
        If k.Is("CREATE", "ALTER", "DROP", "TRUNCATE") AndAlso Ddl(t, w) Then Return
        If ImplicitTx AndAlso TranCount = 0 AndAlso k.Is("SELECT", "INSERT", "UPDATE", "DELETE", "WITH") Then BeginTran(w)
        ' SELECT @a = expr, ... assigns the last row's values
        If k.Is("SELECT") AndAlso nx.K = "v"c AndAlso t.Count > 2 AndAlso t(2).Op("=") Then
            Dim items = SplitTop(t, 1, t.Count)
            Dim last = items.Last()
            Dim tail As New List(Of Tok)
            Dim fromAt = last.FindIndex(Function(x) x.Is("FROM", "WHERE", "ORDER"))
            If fromAt >= 0 Then tail = last.GetRange(fromAt, last.Count - fromAt) : items(items.Count - 1) = last.GetRange(0, fromAt)
            Dim q As New List(Of Tok) From {Kw("SELECT")}
            For Each it In items
                If q.Count > 1 Then q.Add(Sym(","))
                q.AddRange(it.Skip(2))
            Next
            q.AddRange(tail)
            Dim rs = Sql(q, scope)
            If rs IsNot Nothing AndAlso rs.Rows.Count > 0 Then
                For c = 0 To items.Count - 1
                    scope.SetVar(items(c)(0).S, rs.Rows.Last()(c))
                Next
            End If
            Return
        End If
        If FmtOnly AndAlso Not k.Is("SELECT", "WITH") Then Return
        Dim r = Sql(t, scope)
        If r Is Nothing Then Return
        If r.Names IsNot Nothing Then Send(r, w)
        LastCount = r.Count
        Dim cmd = If(k.Is("INSERT"), &HC3, If(k.Is("UPDATE"), &HC5, If(k.Is("DELETE"), &HC4, &HC1)))
        w.Done(doneTok, If(NoCount OrElse (r.Names Is Nothing AndAlso cmd = &HC1), 0, &H10), r.Count, cmd)
    End Sub

    ''' <summary>Runs one statement on SQLite; Nothing when it is not for SQLite.</summary>
    Function Sql(t As List(Of Tok), scope As Scope) As Result
        Dim hints = TypeHints(t, scope)
        Dim lt = ToSqlite(t, AddressOf InlineFunction, AddressOf Versioning)
        Dim bound As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Using c = Db.CreateCommand()
            For i = 0 To lt.Count - 1
                If lt(i).K <> "v"c Then Continue For
                Dim name = lt(i).S
                If FmtOnly AndAlso Not scope.Vars.ContainsKey(name) Then scope.SetVar(name, Nothing)
                If Not scope.Vars.ContainsKey(name) Then Throw New SqlError($"Must declare the scalar variable ""{name}"".", 137)
                Dim v = scope.Vars(name)
                If TypeOf v Is TvpValue Then
                    lt(i) = New Tok With {.K = "q"c, .S = "__tvp_" & name.Substring(1)}
                    Materialise(lt(i).S, DirectCast(v, TvpValue))
                ElseIf bound.Add(name) Then
                    c.Parameters.AddWithValue(name, ToLite(v))
                End If
            Next
            c.CommandText = Emit(lt)
            Using rd = c.ExecuteReader()
                Dim res As New Result
                If rd.FieldCount = 0 Then res.Count = Math.Max(0, rd.RecordsAffected) : Return res
                res.Read(rd, Me, hints)
                Return res
            End Using
        End Using
    End Function

    ''' <summary>Declared types of SELECT items that SQLite cannot tell (CAST, CONVERT, GETDATE, identities, variables).</summary>
    Private Shared Function TypeHints(t As List(Of Tok), scope As Scope) As Dictionary(Of Integer, String)
        Dim h As New Dictionary(Of Integer, String)
        If Not t(0).Is("SELECT") Then Return h
        Dim i = 1
        If i < t.Count AndAlso t(i).Is("DISTINCT") Then i += 1
        If i < t.Count AndAlso t(i).Is("TOP") Then i += If(t(i + 1).Op("("), Close(t, i + 1) - i + 1, 2)
        Dim e = i, d = 0
        While e < t.Count AndAlso Not (d = 0 AndAlso (t(e).Is("FROM", "WHERE", "INTO", "ORDER", "GROUP", "UNION") OrElse t(e).Op(";")))
            If t(e).Op("(") Then d += 1
            If t(e).Op(")") Then d -= 1
            e += 1
        End While
        Dim items = SplitTop(t, i, e)
        For n = 0 To items.Count - 1
            Dim it = items(n)
            If it.Any(Function(x) x.Op("*")) AndAlso it.Count <= 3 Then Return New Dictionary(Of Integer, String)
            Dim f = it(0)
            If f.Is("CAST", "TRY_CAST") AndAlso it.Count > 1 Then
                Dim c = Close(it, 1), j = c - 1
                While j > 1 AndAlso Not it(j).Is("AS") : j -= 1 : End While
                If j > 1 Then j += 1 : h(n) = TypeText(it, j)
            ElseIf f.Is("CONVERT", "TRY_CONVERT") AndAlso it.Count > 2 Then
                Dim j = 2 : h(n) = TypeText(it, j)
            ElseIf f.Is("GETDATE", "SYSDATETIME", "GETUTCDATE") Then
                h(n) = "datetime"
            ElseIf f.Is("SCOPE_IDENTITY") OrElse (f.K = "g"c AndAlso f.S.Equals("@@IDENTITY", StringComparison.OrdinalIgnoreCase)) Then
                h(n) = "numeric(38,0)"
            ElseIf f.K = "v"c AndAlso scope.Types.ContainsKey(f.S) AndAlso Not scope.Types(f.S).StartsWith("sql_variant", StringComparison.OrdinalIgnoreCase) Then
                h(n) = scope.Types(f.S)
            End If
        Next
        Return h
    End Function

    Private Sub Materialise(name As String, v As TvpValue)
        Dim cols As String = Nothing
        Dim typ = If(v.Type.TypeName, "").Split("."c).Last()
        For Each r In Query("SELECT cols FROM __types WHERE name=@p0", typ)
            cols = CStr(r(0))
        Next
        If cols Is Nothing Then cols = String.Join(",", v.Type.Cols.Select(Function(c, i) $"c{i + 1} {c.Decl()}"))
        Dim def = Tokens("CREATE TABLE x (" & cols & ")")
        Lite($"DROP TABLE IF EXISTS temp.""{name}""; CREATE TEMP TABLE ""{name}"" {Emit(TableDef(def, 3))}")
        Dim n = v.Type.Cols.Count
        Using c = Db.CreateCommand()
            c.CommandText = $"INSERT INTO temp.""{name}"" VALUES (" & String.Join(",", Enumerable.Range(0, n).Select(Function(i) "@p" & i)) & ")"
            For Each row In v.Rows
                c.Parameters.Clear()
                For i = 0 To n - 1
                    c.Parameters.AddWithValue("@p" & i, ToLite(row(i)))
                Next
                c.ExecuteNonQuery()
            Next
        End Using
    End Sub

    ''' <summary>Column list of CREATE TABLE (from the "(" at index st) in SQLite form.</summary>
    Private Function TableDef(t As List(Of Tok), st As Integer) As List(Of Tok)
        Dim e = Close(t, st)
        Dim defs = SplitTop(t, st + 1, e)
        Dim ident As String = Nothing
        Dim outp As New List(Of Tok) From {Sym("(")}
        For Each d In defs
            Dim di = d
            If d(0).Is("CONSTRAINT") Then di = d.Skip(2).ToList()
            If di(0).Is("PERIOD", "INDEX") Then Continue For
            If di(0).Is("PRIMARY", "UNIQUE", "FOREIGN", "CHECK") Then
                Dim colsAt = di.FindIndex(Function(x) x.Op("("))
                If di(0).Is("PRIMARY") AndAlso ident IsNot Nothing Then
                    If di.Skip(colsAt).Any(Function(x) x.S.Equals(ident, StringComparison.OrdinalIgnoreCase)) Then Continue For
                    di = New List(Of Tok)({Kw("UNIQUE")}.Concat(di.Skip(colsAt)))
                End If
                If outp.Count > 1 Then outp.Add(Sym(","))
                outp.AddRange(ToSqlite(di.Where(Function(x) Not x.Is("CLUSTERED", "NONCLUSTERED", "ASC", "DESC")).ToList(), Nothing))
                Continue For
            End If
            Dim i = 1
            Dim typ = TypeText(di, i).Replace("(max)", "(-1)").Replace("(MAX)", "(-1)")
            Dim rest = di.GetRange(i, di.Count - i)
            Dim col As New List(Of Tok) From {New Tok With {.K = "q"c, .S = di(0).S}}
            Dim idAt = rest.FindIndex(Function(x) x.Is("IDENTITY"))
            If idAt >= 0 Then
                ident = di(0).S
                ' An IDENTITY column becomes an autoincrementing SQLite primary key. Its seed and
                ' increment are not used, so values start at 1 and step by 1, and the column
                ' becomes the table's key. SQL Server honours IDENTITY(seed, increment) and does
                ' not make the column a key.
                col.AddRange(Tokens("INTEGER PRIMARY KEY AUTOINCREMENT"))
            Else
                col.AddRange(Tokens(typ.Split("."c).Last()))
                Dim j = 0
                While j < rest.Count
                    Dim x = rest(j)
                    If x.Is("GENERATED") Then
                        While j < rest.Count AndAlso Not rest(j).Is("START", "END") : j += 1 : End While
                        ' system time (UTC) from the row's insert or last update, until the end of time
                        col.AddRange(Tokens(If(j < rest.Count AndAlso rest(j).Is("START"), "DEFAULT (__sysnow())", "DEFAULT '" & EndOfTime & "'")))
                        j += 1
                        If j < rest.Count AndAlso rest(j).Is("HIDDEN") Then j += 1
                        While j < rest.Count AndAlso rest(j).Is("NOT", "NULL") : j += 1 : End While
                        Continue While
                    End If
                    If Not x.Is("CLUSTERED", "NONCLUSTERED", "ROWGUIDCOL", "SPARSE") Then col.Add(x)
                    j += 1
                End While
                Dim lt = LiteType(typ.Split("("c)(0))
                If lt = "TEXT" AndAlso Not IsDateType(typ) AndAlso Not typ.StartsWith("uniqueidentifier", StringComparison.OrdinalIgnoreCase) AndAlso Not rest.Any(Function(x) x.Is("COLLATE")) Then col.AddRange(Tokens("COLLATE TSQL"))
                col = ToSqlite(col, Nothing)
                If IsDateType(typ) Then col.AddRange(Tokens("COLLATE TSQLDATE"))
            End If
            If outp.Count > 1 Then outp.Add(Sym(","))
            outp.AddRange(col)
        Next
        outp.Add(Sym(")"))
        Return outp
    End Function

    Private Function Ddl(t As List(Of Tok), w As TdsWriter) As Boolean
        Dim i = 1
        If t(i).Is("OR") Then i += 2
        ' TRUNCATE TABLE runs as DELETE FROM, which leaves an identity column's AUTOINCREMENT
        ' counter where it was; SQL Server's TRUNCATE TABLE resets the identity to its seed.
        If t(0).Is("TRUNCATE") Then Lite("DELETE FROM " & ToSqlite(t.Skip(2).ToList(), Nothing)(0).ToString()) : Return True
        Dim what = t(i).S.ToUpperInvariant()
        i += 1
        If t(0).Is("DROP") AndAlso t(i).Is("IF") Then i += 2
        If i + 2 < t.Count AndAlso t(i + 1).Op(".") Then i += 2
        Dim name = t(i).S
        i += 1
        If t(0).Is("DROP") Then
            If what = "PROC" OrElse what = "PROCEDURE" OrElse what = "FUNCTION" Then Lite($"DELETE FROM __routines WHERE name='{name.Replace("'", "''")}'") : Return True
            If what = "TYPE" Then Lite($"DELETE FROM __types WHERE name='{name.Replace("'", "''")}'") : Return True
            Return False
        End If
        Select Case what
            ' CREATE SCHEMA is accepted and creates nothing. Schema prefixes are dropped elsewhere
            ' too (routine lookup keeps only the last name part), so every object shares one
            ' namespace reported as dbo.
            Case "SCHEMA" : Return True
            Case "TABLE"
                If t(0).Is("ALTER") Then
                    ' An ALTER TABLE other than ADD, or an ADD of a constraint or period, is
                    ' accepted without changing the table, where SQL Server would apply it.
                    If Not t(i).Is("ADD") Then Return True
                    If i + 1 < t.Count AndAlso t(i + 1).Is("CONSTRAINT", "PRIMARY", "FOREIGN", "UNIQUE", "CHECK", "PERIOD") Then Return True
                    For Each c In SplitTop(t, i + 1, t.Count)
                        Dim def As New List(Of Tok) From {Sym("(")}
                        def.AddRange(c) : def.Add(Sym(")"))
                        Dim d = TableDef(def, 0)
                        Lite($"ALTER TABLE ""{name}"" ADD COLUMN " & Emit(d.GetRange(1, d.Count - 2)))
                    Next
                    Return True
                End If
                Lite($"CREATE TABLE ""{name}"" " & Emit(TableDef(t, i)))
                Dim hAt = t.FindIndex(Function(x) x.Is("HISTORY_TABLE")), pAt = t.FindIndex(Function(x) x.Is("PERIOD"))
                If hAt > 0 AndAlso pAt > 0 Then Versioned(name, t(If(t(hAt + 3).Op("."), hAt + 4, hAt + 2)).S, t(pAt + 4).S, t(pAt + 6).S)
                Return True
            Case "TYPE"
                Dim st = t.FindIndex(Function(x) x.Op("("))
                Dim src = t(st).Src
                Lite("INSERT OR REPLACE INTO __types VALUES ('" & name.Replace("'", "''") & "','" & src.Substring(t(st).Pos + 1, t(Close(t, st)).Pos - t(st).Pos - 1).Replace("'", "''") & "')")
                Return True
            Case "PROC", "PROCEDURE", "FUNCTION"
                Dim asAt = i, d = 0
                While asAt < t.Count AndAlso Not (d = 0 AndAlso t(asAt).Is("AS") AndAlso (what <> "FUNCTION" OrElse t.Take(asAt).Any(Function(x) x.Is("RETURNS"))))
                    If t(asAt).Op("(") Then d += 1
                    If t(asAt).Op(")") Then d -= 1
                    asAt += 1
                End While
                Dim head = t.GetRange(i, asAt - i)
                Dim retAt = head.FindIndex(Function(x) x.Is("RETURNS"))
                Dim kind = "P"
                If what = "FUNCTION" Then kind = If(retAt + 1 < head.Count AndAlso head(retAt + 1).Is("TABLE"), "IF", "FN") : head = head.GetRange(0, retAt)
                If head.Count > 0 AndAlso head(0).Op("(") Then head = head.GetRange(1, Close(head, 0) - 1)
                Dim pText = If(head.Count = 0, "", t(0).Src.Substring(head(0).Pos, head.Last().Pos + head.Last().S.Length - head(0).Pos + If(head.Last().K = "q"c OrElse head.Last().K = "s"c, 2, 0)))
                Dim body = t(0).Src.Substring(t(asAt + 1).Pos)
                Query("INSERT OR REPLACE INTO __routines VALUES (@p0,@p1,@p2,@p3)", name, kind, pText, body)
                If kind = "FN" Then RegisterFunction(name)
                Return True
            Case "VIEW"
                Dim asAt = t.FindIndex(Function(x) x.Is("AS"))
                Lite($"DROP VIEW IF EXISTS ""{name}""; CREATE VIEW ""{name}"" AS " & Emit(ToSqlite(t.Skip(asAt + 1).ToList(), AddressOf InlineFunction)))
                Return True
            Case "UNIQUE", "CLUSTERED", "NONCLUSTERED", "INDEX"
                Dim q = ToSqlite(t.Where(Function(x) Not x.Is("CLUSTERED", "NONCLUSTERED")).ToList(), Nothing)
                Dim inc = q.FindIndex(Function(x) x.Is("INCLUDE", "WITH"))
                ' Included columns and index options after INCLUDE or WITH are dropped, so the
                ' index keeps only its key columns, unlike SQL Server, which stores included
                ' columns at the index's leaf level.
                If inc > 0 Then q = q.GetRange(0, inc)
                Lite(Emit(q))
                Return True
        End Select
        ' Any other ALTER statement not handled above reports success without doing anything; DROP
        ' of other objects falls through to SQLite instead.
        Return t(0).Is("ALTER")
    End Function

    Const EndOfTime = "9999-12-31 23:59:59.999"

    ''' <summary>
    ''' A system-versioned table: its history table (the same columns) and the triggers that move each
    ''' updated or deleted row there, closed at the system time when the new row starts.
    ''' </summary>
    Private Sub Versioned(name As String, hist As String, vf As String, vt As String)
        Dim cols = Query("SELECT name, type FROM pragma_table_info(@p0)", name).Select(Function(c) (Name:=$"""{c(0)}""", Type:=CStr(c(1)), IsEnd:=vt.Equals(CStr(c(0)), StringComparison.OrdinalIgnoreCase))).ToList()
        Dim list = String.Join(",", cols.Select(Function(c) c.Name))
        Dim old = Function(closedAt As String) String.Join(",", cols.Select(Function(c) If(c.IsEnd, closedAt, "OLD." & c.Name)))
        Lite($"CREATE TABLE IF NOT EXISTS ""{hist}"" (" & String.Join(",", cols.Select(Function(c) c.Name & " " & c.Type)) & ");" &
             $"CREATE TRIGGER ""__{name}_update"" AFTER UPDATE ON ""{name}"" BEGIN UPDATE ""{name}"" SET ""{vf}""=__sysnow() WHERE rowid=NEW.rowid;" &
             $" INSERT INTO ""{hist}"" ({list}) VALUES ({old($"(SELECT ""{vf}"" FROM ""{name}"" WHERE rowid=NEW.rowid)")}); END;" &
             $"CREATE TRIGGER ""__{name}_delete"" AFTER DELETE ON ""{name}"" BEGIN INSERT INTO ""{hist}"" ({list}) VALUES ({old("__sysnow()")}); END")
        Query("INSERT OR REPLACE INTO __temporal VALUES (@p0, @p1, @p2, @p3)", name, hist, vf, vt)
    End Sub

    ''' <summary>History table and period columns of a system-versioned table; Nothing for another table.</summary>
    Private Function Versioning(name As String) As String()
        Return Query("SELECT history, vfrom, vto FROM __temporal WHERE name=@p0", name).Select(Function(r) r.Select(Function(x) CStr(x)).ToArray()).FirstOrDefault()
    End Function

    Private Function Routine(name As String) As Object()
        Dim key = name.Split("."c).Last()
        Dim r = Query("SELECT kind, params, body FROM __routines WHERE name=@p0", key)
        Return If(r.Count = 0, Nothing, r(0))
    End Function

    Private Function InlineFunction(name As String) As Tuple(Of List(Of String), List(Of Tok))
        Dim r = Routine(name)
        If r Is Nothing OrElse CStr(r(0)) <> "IF" Then Return Nothing
        Dim body = Tokens(CStr(r(2)))
        If body(0).Is("RETURN") Then body.RemoveAt(0)
        If body(0).Op("(") AndAlso Close(body, 0) = body.Count - 1 Then body = body.GetRange(1, body.Count - 2)
        Return Tuple.Create(Params(Tokens(CStr(r(1)))).Select(Function(p) p.Name).ToList(), body)
    End Function

    Private Sub RegisterFunction(name As String)
        Db.CreateFunction(Of Object)(name, New Func(Of Object(), Object)(Function(a) CallFunction(name, a)), False)
    End Sub

    ''' <summary>A scalar user function: its body run with the arguments as parameters.</summary>
    Private Function CallFunction(name As String, a As Object()) As Object
        Dim r = Routine(name)
        Dim ps = Params(Tokens(CStr(r(1))))
        Dim s As New Scope
        For i = 0 To ps.Count - 1
            s.SetVar(ps(i).Name, If(i < a.Length, a(i), Nothing), ps(i).Type)
        Next
        Body(CStr(r(2)), s, New TdsWriter)
        Return ToLite(s.RetVal)
    End Function

    ''' <summary>EXEC [@rc =] name args (or EXEC ('sql')).</summary>
    Private Sub ExecProc(t As List(Of Tok), scope As Scope, w As TdsWriter, inProc As Boolean)
        Dim i = 1
        Dim rcVar As String = Nothing
        If t(i).K = "v"c AndAlso t(i + 1).Op("=") Then rcVar = t(i).S : i += 2
        If t(i).Op("(") OrElse t(i).K = "s"c OrElse t(i).K = "v"c Then
            Run(CStr(Eval(t.GetRange(i, t.Count - i), scope)), scope, w, inProc) : Return
        End If
        Dim name = t(i).S
        While i + 2 < t.Count AndAlso t(i + 1).Op(".") : i += 2 : name = t(i).S : End While
        i += 1
        Dim args As New List(Of Arg)
        For Each a In SplitTop(t, i, t.Count)
            Dim arg As New Arg With {.Name = ""}
            Dim j = 0
            If a.Count > 2 AndAlso a(0).K = "v"c AndAlso a(1).Op("=") Then arg.Name = a(0).S : j = 2
            Dim e = a.Count
            If a.Last().Is("OUTPUT", "OUT") Then arg.IsOut = True : e -= 1
            Dim expr = a.GetRange(j, e - j)
            arg.Value = If(expr.Count = 1 AndAlso expr(0).Is("DEFAULT"), DBNull.Value, If(expr.Count = 1 AndAlso expr(0).K = "v"c AndAlso scope.Vars.ContainsKey(expr(0).S), scope.Vars(expr(0).S), Eval(expr, scope)))
            If arg.IsOut Then arg.Type = New SqlType With {.Name = expr(0).S}
            args.Add(arg)
        Next
        Dim status = CallProc(name, args, w, True)
        If rcVar IsNot Nothing Then scope.SetVar(rcVar, status)
        For Each a In args.Where(Function(x) x.IsOut)
            scope.SetVar(a.Type.Name, a.Value)
        Next
    End Sub

    ''' <summary>Runs a procedure (user or built-in); results go to w; output arguments get their values. Returns the status.</summary>
    Function CallProc(name As String, args As List(Of Arg), w As TdsWriter, inProc As Boolean) As Integer
        ' SET options made inside a procedure or sp_executesql end with it
        Dim saved = (FmtOnly, Browse, NoCount)
        Try
            Return CallProc2(name, args, w, inProc)
        Finally
            FmtOnly = saved.Item1 : Browse = saved.Item2 : NoCount = saved.Item3
        End Try
    End Function

    Private Function CallProc2(name As String, args As List(Of Arg), w As TdsWriter, inProc As Boolean) As Integer
        Dim key = name.Split("."c).Last().ToLowerInvariant()
        Dim s As New Scope
        Select Case key
            Case "sp_executesql", "sp_prepexec", "sp_prepare", "sp_execute"
                Dim stmt As String = Nothing, decl = ""
                Dim rest As List(Of Arg)
                If key = "sp_executesql" Then
                    stmt = CStr(args(0).Value)
                    If args.Count > 1 Then decl = If(CStr(args(1).Value), "")
                    rest = args.Skip(2).ToList()
                ElseIf key = "sp_execute" Then
                    Dim p = prepared(CInt(args(0).Value))
                    decl = p.Item1 : stmt = p.Item2 : rest = args.Skip(1).ToList()
                Else
                    decl = If(CStr(args(1).Value), "") : stmt = CStr(args(2).Value)
                    Dim h = prepared.Count + 1
                    prepared(h) = Tuple.Create(decl, stmt)
                    args(0).Value = h
                    rest = args.Skip(If(key = "sp_prepare", 4, 3)).ToList()
                End If
                Dim ps = Params(Tokens(decl))
                For n = 0 To rest.Count - 1
                    Dim nm = If(rest(n).Name <> "", rest(n).Name, If(n < ps.Count, ps(n).Name, "@P" & (n + 1)))
                    Dim p = ps.FirstOrDefault(Function(x) x.Name.Equals(nm, StringComparison.OrdinalIgnoreCase))
                    s.SetVar(nm, rest(n).Value, p?.Type)
                Next
                If key <> "sp_prepare" Then
                    Run(stmt, s, w, inProc)
                Else
                    ' the statement's columns, without rows, as SQL Server describes a prepared statement
                    FmtOnly = True
                    Run(stmt, s, w, inProc)
                End If
                For Each a In rest.Where(Function(x) x.IsOut)
                    If s.Vars.ContainsKey(a.Name) Then a.Value = s.Vars(a.Name)
                Next
                Return 0
            Case "sp_unprepare" : prepared.Remove(CInt(args(0).Value)) : Return 0
            Case "sp_pkeys", "sp_special_columns"
                Return Catalog(key, args, w)
        End Select
        Dim r = Routine(name)
        If r Is Nothing OrElse CStr(r(0)) <> "P" Then Throw New SqlError($"Could not find stored procedure '{name}'.", 2812)
        Dim procParams = Params(Tokens(CStr(r(1))))
        For n = 0 To procParams.Count - 1
            Dim p = procParams(n)
            Dim a = args.FirstOrDefault(Function(x) x.Name.Equals(p.Name, StringComparison.OrdinalIgnoreCase))
            If a Is Nothing AndAlso n < args.Count AndAlso args(n).Name = "" Then a = args(n)
            If a IsNot Nothing Then
                s.SetVar(p.Name, a.Value, p.Type)
            ElseIf p.Dflt IsNot Nothing Then
                s.SetVar(p.Name, Eval(p.Dflt, s), p.Type)
            ElseIf p.IsOut Then
                s.SetVar(p.Name, Nothing, p.Type)
            Else
                Throw New SqlError($"Procedure or function '{name}' expects parameter '{p.Name}', which was not supplied.", 201)
            End If
        Next
        Body(CStr(r(2)), s, w)
        For n = 0 To args.Count - 1
            If Not args(n).IsOut Then Continue For
            Dim nm = If(args(n).Name <> "", args(n).Name, If(n < procParams.Count, procParams(n).Name, ""))
            If s.Vars.ContainsKey(nm) Then args(n).Value = s.Vars(nm)
        Next
        Return If(s.RetVal Is Nothing, 0, CInt(s.RetVal))
    End Function

    ''' <summary>The catalog procedures ODBC drivers call for primary keys, indexes and columns.</summary>
    Private Function Catalog(key As String, args As List(Of Arg), w As TdsWriter) As Integer
        Dim arg = Function(nm As String, pos As Integer) As String
                      Dim a = args.FirstOrDefault(Function(x) x.Name.Equals(nm, StringComparison.OrdinalIgnoreCase))
                      If a Is Nothing AndAlso pos < args.Count AndAlso args(pos).Name = "" Then a = args(pos)
                      Return If(a Is Nothing OrElse a.Value Is Nothing OrElse TypeOf a.Value Is DBNull, Nothing, CStr(a.Value))
                  End Function
        Dim tbl = If(arg("@table_name", 0), "%")
        Dim sel As String
        Dim pre = $"'{DbName}' AS TABLE_QUALIFIER, 'dbo' AS TABLE_OWNER, m.name AS TABLE_NAME"
        Const src = " FROM sqlite_master m JOIN pragma_table_info(m.name) p WHERE m.type IN ('table','view') AND m.name LIKE @p0 "
        Select Case key
            Case "sp_pkeys"
                sel = $"SELECT {pre}, p.name AS COLUMN_NAME, p.pk AS KEY_SEQ, 'PK_' || m.name AS PK_NAME{src} AND p.pk>0 ORDER BY m.name, p.pk"
            Case Else
                ' sp_special_columns reports each primary key column as an int (DATA_TYPE 4,
                ' precision 10, length 4) whatever its declared type, and both catalog procedures
                ' read only the table name argument. SQL Server describes the row identifier with
                ' the column's real type and honours the owner, qualifier and scope arguments.
                sel = $"SELECT 2 AS SCOPE, p.name AS COLUMN_NAME, 4 AS DATA_TYPE, p.type AS TYPE_NAME, 10 AS PRECISION, 4 AS LENGTH, 0 AS SCALE, 1 AS PSEUDO_COLUMN{src} AND p.pk>0"
        End Select
        Using c = Db.CreateCommand()
            c.CommandText = sel
            c.Parameters.AddWithValue("@p0", tbl.Split("."c).Last().Trim("["c, "]"c))
            Using rd = c.ExecuteReader()
                Dim res As New Result
                res.Read(rd, Me, New Dictionary(Of Integer, String))
                Send(res, w)
                w.Done(&HFF, &H10, res.Count)
            End Using
        End Using
        Return 0
    End Function

    ''' <summary>COLMETADATA, (TABNAME, COLINFO in browse mode) and the rows.</summary>
    Sub Send(r As Result, w As TdsWriter)
        Dim n = r.Names.Count
        w.U8(&H81) : w.U16(n)
        For i = 0 To n - 1
            If w.Is72 Then w.I32(0) Else w.U16(0)
            Dim flags = If(r.Nullable(i), 1, 0) Or If(r.BaseTable(i) IsNot Nothing AndAlso Not r.Ident(i), 8, 0) Or If(r.Ident(i), &H10, 0)
            If r.Key(i) AndAlso Browse Then flags = flags Or &H4000
            w.U16(flags)
            r.Types(i).Write(w)
            w.BStr(r.Names(i))
        Next
        If Browse Then
            Dim tables = r.BaseTable.Where(Function(x) x IsNot Nothing).Distinct(StringComparer.OrdinalIgnoreCase).ToList()
            w.Token(&HA4, Sub(x)
                              For Each tn In tables
                                  If x.Version >= &H71000001 Then x.U8(1)
                                  x.UsStr(tn)
                              Next
                          End Sub)
            w.Token(&HA5, Sub(x)
                              For i = 0 To n - 1
                                  Dim tableNo = If(r.BaseTable(i) Is Nothing, 0, tables.FindIndex(Function(y) y.Equals(r.BaseTable(i), StringComparison.OrdinalIgnoreCase)) + 1)
                                  Dim diff = tableNo > 0 AndAlso r.BaseCol(i) IsNot Nothing AndAlso Not r.BaseCol(i).Equals(r.Names(i))
                                  x.U8(i + 1) : x.U8(tableNo) : x.U8(If(tableNo = 0, 4, 0) Or If(r.Key(i), 8, 0) Or If(diff, &H20, 0))
                                  If diff Then x.BStr(r.BaseCol(i))
                              Next
                          End Sub)
        End If
        If FmtOnly Then Return
        For Each row In r.Rows
            w.U8(&HD1)
            For i = 0 To n - 1
                r.Types(i).WriteValue(w, row(i))
            Next
        Next
    End Sub
End Class

''' <summary>The columns and rows of one SQLite result.</summary>
Friend Class Result
    Public Names As List(Of String), Types As New List(Of SqlType)
    Public Rows As New List(Of Object())
    Public BaseTable, BaseCol As String()
    Public Key, Ident, Nullable As Boolean()
    Public Count As Long

    Sub Read(rd As SqliteDataReader, e As Engine, hints As Dictionary(Of Integer, String))
        Dim n = rd.FieldCount
        ' SQLite names an expression without alias by its text; SQL Server leaves it unnamed
        Names = Enumerable.Range(0, n).Select(Function(i) rd.GetName(i)).Select(Function(x) If(x = "" OrElse "@'0123456789".Contains(x(0)) OrElse (x.Contains(" ") AndAlso x.IndexOfAny("(+-*/|".ToCharArray()) >= 0), "", x)).ToList()
        ReDim BaseTable(n - 1), BaseCol(n - 1), Key(n - 1), Ident(n - 1), Nullable(n - 1)
        Dim decl(n - 1) As String
        Dim schema As DataTable = Nothing
        Try
            schema = rd.GetSchemaTable()
        Catch
        End Try
        Dim info As New Dictionary(Of String, Dictionary(Of String, Object()))(StringComparer.OrdinalIgnoreCase)
        For i = 0 To n - 1
            Nullable(i) = True
            If schema Is Nothing Then Continue For
            Dim bt = TryCast(schema.Rows(i)("BaseTableName"), String), bc = TryCast(schema.Rows(i)("BaseColumnName"), String)
            If String.IsNullOrEmpty(bt) OrElse String.IsNullOrEmpty(bc) OrElse bt.StartsWith("__") Then Continue For
            If Not info.ContainsKey(bt) Then
                ' declared type, NOT NULL, key and identity of every column of the base table
                Dim createSql = e.Query("SELECT sql FROM sqlite_master WHERE name=@p0", bt).Select(Function(x) Convert.ToString(x(0))).FirstOrDefault()
                Dim d As New Dictionary(Of String, Object())(StringComparer.OrdinalIgnoreCase)
                For Each c In e.Query("SELECT name, type, ""notnull"", pk FROM pragma_table_info(@p0)", bt)
                    d(CStr(c(0))) = {c(1), CLng(c(2)) <> 0, CLng(c(3)) > 0, CLng(c(3)) > 0 AndAlso If(createSql, "").Contains("AUTOINCREMENT")}
                Next
                info(bt) = d
            End If
            If Not info(bt).ContainsKey(bc) Then Continue For
            Dim ci = info(bt)(bc)
            BaseTable(i) = bt : BaseCol(i) = bc
            decl(i) = CStr(ci(0)) : Key(i) = CBool(ci(2)) : Ident(i) = CBool(ci(3))
            Nullable(i) = Not (CBool(ci(1)) OrElse Key(i))
        Next
        While rd.Read()
            Dim row(n - 1) As Object
            rd.GetValues(row)
            Rows.Add(row)
        End While
        Count = Rows.Count
        For i = 0 To n - 1
            Dim t As SqlType = Nothing
            If hints.ContainsKey(i) Then t = SqlType.FromDecl(hints(i))
            If t Is Nothing AndAlso decl(i) IsNot Nothing Then t = SqlType.FromDecl(If(decl(i) = "INTEGER", "int", decl(i).Replace("(-1)", "(max)")))
            If t Is Nothing Then t = Infer(i)
            ' SQLite does not enforce declared lengths, so a stored string can be longer than its
            ' column's nvarchar length; the column is then described as nvarchar(max). SQL Server
            ' refuses such a value on insert with a truncation error.
            If t.Code = &HE7 AndAlso t.Len <> &HFFFF AndAlso Rows.Any(Function(r) TypeOf r(i) Is String AndAlso CStr(r(i)).Length * 2 > t.Len) Then t.Len = &HFFFF
            If Rows.Any(Function(r) r(i) Is Nothing OrElse TypeOf r(i) Is DBNull) Then Nullable(i) = True
            t.Fixed = Not Nullable(i) AndAlso t.FixedCode() <> 0
            Types.Add(t)
        Next
    End Sub

    Private Function Infer(i As Integer) As SqlType
        Dim vals = Rows.Select(Function(r) r(i)).Where(Function(v) v IsNot Nothing AndAlso Not TypeOf v Is DBNull).ToList()
        ' Without a declared type or hint, a column's type is guessed from the values returned.
        ' For example, all-integer values within Int32 range give int and otherwise bigint, and a
        ' column with no non-null values becomes nvarchar(4000). SQL Server describes a column by
        ' the expression's own type, whatever the rows hold.
        If vals.Count = 0 Then Return SqlType.FromDecl("nvarchar(4000)")
        If vals.All(Function(v) TypeOf v Is Long) Then Return SqlType.FromDecl(If(vals.All(Function(v) CLng(v) >= Integer.MinValue AndAlso CLng(v) <= Integer.MaxValue), "int", "bigint"))
        If vals.All(Function(v) TypeOf v Is Long OrElse TypeOf v Is Double) Then Return SqlType.FromDecl("float")
        If vals.All(Function(v) TypeOf v Is Byte()) Then Return SqlType.FromDecl("varbinary(max)")
        Dim d As Date
        If vals.All(Function(v) TypeOf v Is String AndAlso CStr(v).Length >= 10 AndAlso CStr(v)(4) = "-"c AndAlso Date.TryParse(CStr(v), Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, d)) Then Return SqlType.FromDecl("datetime")
        Return SqlType.FromDecl("nvarchar(4000)")
    End Function
End Class
