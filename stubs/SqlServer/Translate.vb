' Stands in for SQL Server for tests/examples: splits T-SQL into tokens and rewrites it for SQLite.
Imports System.Text

''' <summary>One T-SQL token. K: w word, q [quoted] name, s 'string', n number, v @variable, g @@global, o operator.</summary>
Friend Class Tok
    Public K As Char, S As String, Pos As Integer, Src As String
    Function [Is](ParamArray words() As String) As Boolean
        If K <> "w"c Then Return False
        For Each x In words
            If String.Equals(S, x, StringComparison.OrdinalIgnoreCase) Then Return True
        Next
        Return False
    End Function
    Function Op(o As String) As Boolean
        Return K = "o"c AndAlso S = o
    End Function
    ReadOnly Property IsName As Boolean
        Get
            Return K = "w"c OrElse K = "q"c
        End Get
    End Property
    Overrides Function ToString() As String
        Select Case K
            Case "q"c : Return """" & S.Replace("""", """""") & """"
            Case "s"c : Return "'" & S.Replace("'", "''") & "'"
        End Select
        Return S
    End Function
End Class

Friend Module Translate
    Function Tokens(src As String) As List(Of Tok)
        Dim r As New List(Of Tok), i = 0, n = src.Length
        While i < n
            Dim c = src(i), st = i
            If Char.IsWhiteSpace(c) Then
                i += 1 : Continue While
            ElseIf c = "-"c AndAlso i + 1 < n AndAlso src(i + 1) = "-"c Then
                While i < n AndAlso src(i) <> vbLf : i += 1 : End While
                Continue While
            ElseIf c = "/"c AndAlso i + 1 < n AndAlso src(i + 1) = "*"c Then
                Dim e = src.IndexOf("*/", i + 2)
                i = If(e < 0, n, e + 2) : Continue While
            End If
            Dim t As New Tok With {.Pos = st, .Src = src}
            If c = "'"c OrElse ((c = "N"c OrElse c = "n"c) AndAlso i + 1 < n AndAlso src(i + 1) = "'"c) Then
                If c <> "'"c Then i += 1
                Dim sb As New StringBuilder : i += 1
                While i < n
                    If src(i) = "'"c Then
                        If i + 1 < n AndAlso src(i + 1) = "'"c Then sb.Append("'"c) : i += 2 : Continue While
                        Exit While
                    End If
                    sb.Append(src(i)) : i += 1
                End While
                i += 1 : t.K = "s"c : t.S = sb.ToString()
            ElseIf c = "["c OrElse c = """"c Then
                Dim close = If(c = "["c, "]"c, """"c)
                Dim sb As New StringBuilder : i += 1
                While i < n
                    If src(i) = close Then
                        If i + 1 < n AndAlso src(i + 1) = close Then sb.Append(close) : i += 2 : Continue While
                        Exit While
                    End If
                    sb.Append(src(i)) : i += 1
                End While
                i += 1 : t.K = "q"c : t.S = sb.ToString()
            ElseIf Char.IsDigit(c) OrElse (c = "."c AndAlso i + 1 < n AndAlso Char.IsDigit(src(i + 1))) Then
                While i < n AndAlso (Char.IsLetterOrDigit(src(i)) OrElse src(i) = "."c OrElse
                        ((src(i) = "-"c OrElse src(i) = "+"c) AndAlso (src(i - 1) = "e"c OrElse src(i - 1) = "E"c) AndAlso Not src.Substring(st, i - st).StartsWith("0x")))
                    i += 1
                End While
                t.K = "n"c : t.S = src.Substring(st, i - st)
            ElseIf Char.IsLetter(c) OrElse c = "_"c OrElse c = "@"c OrElse c = "#"c Then
                i += 1
                While i < n AndAlso (Char.IsLetterOrDigit(src(i)) OrElse src(i) = "_"c OrElse src(i) = "@"c OrElse src(i) = "#"c OrElse src(i) = "$"c)
                    i += 1
                End While
                t.S = src.Substring(st, i - st)
                t.K = If(t.S.StartsWith("@@"), "g"c, If(c = "@"c, "v"c, "w"c))
            Else
                Dim two = If(i + 1 < n, src.Substring(i, 2), "")
                If two = "<>" OrElse two = "<=" OrElse two = ">=" OrElse two = "!=" OrElse two = "||" Then
                    t.S = two : i += 2
                Else
                    t.S = c : i += 1
                End If
                t.K = "o"c
            End If
            r.Add(t)
        End While
        Return r
    End Function

    Function Kw(s As String) As Tok
        Return New Tok With {.K = "w"c, .S = s}
    End Function
    Function Sym(s As String) As Tok
        Return New Tok With {.K = "o"c, .S = s}
    End Function

    Function Emit(t As List(Of Tok)) As String
        Return String.Join(" ", t.Select(Function(x) x.ToString()))
    End Function

    ''' <summary>Index of the token closing the parenthesis opened at i.</summary>
    Function Close(t As List(Of Tok), i As Integer) As Integer
        Dim d = 0
        For j = i To t.Count - 1
            If t(j).Op("(") Then d += 1
            If t(j).Op(")") Then d -= 1 : If d = 0 Then Return j
        Next
        Return t.Count - 1
    End Function

    ''' <summary>Splits the arguments of the call whose "(" is at i.</summary>
    Function Args(t As List(Of Tok), i As Integer) As List(Of List(Of Tok))
        Dim r As New List(Of List(Of Tok)), cur As New List(Of Tok), d = 0
        For j = i + 1 To Close(t, i) - 1
            If t(j).Op("(") Then d += 1
            If t(j).Op(")") Then d -= 1
            If d = 0 AndAlso t(j).Op(",") Then r.Add(cur) : cur = New List(Of Tok) : Continue For
            cur.Add(t(j))
        Next
        If cur.Count > 0 OrElse r.Count > 0 Then r.Add(cur)
        Return r
    End Function

    ''' <summary>SQLite form of a T-SQL type in CAST/CONVERT.</summary>
    Function LiteType(name As String) As String
        Select Case name.ToLowerInvariant()
            Case "int", "bigint", "smallint", "tinyint", "bit", "integer" : Return "INTEGER"
            Case "float", "real", "decimal", "numeric", "money", "smallmoney" : Return "REAL"
            Case "varbinary", "binary", "image" : Return "BLOB"
        End Select
        Return "TEXT"
    End Function

    Function IsDateType(name As String) As Boolean
        Return name.StartsWith("date", StringComparison.OrdinalIgnoreCase) OrElse name.Equals("smalldatetime", StringComparison.OrdinalIgnoreCase)
    End Function

    ReadOnly SchemaNames As String() = {"exact", "appmgr", "dbo"}

    ''' <summary>Rewrites a T-SQL statement for SQLite. Inline table functions come from tvf (name → params, body).</summary>
    Function ToSqlite(src As List(Of Tok), tvf As Func(Of String, Tuple(Of List(Of String), List(Of Tok))), Optional temporal As Func(Of String, String()) = Nothing) As List(Of Tok)
        Dim t As New List(Of Tok)(src)
        Dim i = 0
        While i < t.Count
            Dim k = t(i)
            Dim nx = If(i + 1 < t.Count, t(i + 1), New Tok With {.K = "o"c, .S = ""})
            ' schema prefixes and catalog views
            If k.IsName AndAlso nx.Op(".") AndAlso i + 2 < t.Count AndAlso t(i + 2).IsName Then
                ' The listed schema prefixes are simply dropped, so same-named tables in different
                ' schemas cannot be told apart here, unlike in SQL Server.
                If SchemaNames.Contains(k.S, StringComparer.OrdinalIgnoreCase) AndAlso Not (i > 0 AndAlso t(i - 1).Op(".")) Then
                    t.RemoveRange(i, 2) : Continue While
                ElseIf k.S.Equals("sys", StringComparison.OrdinalIgnoreCase) OrElse k.S.Equals("INFORMATION_SCHEMA", StringComparison.OrdinalIgnoreCase) Then
                    t(i) = Kw(k.S.ToLowerInvariant() & "_" & t(i + 2).S.ToLowerInvariant()) : t.RemoveRange(i + 1, 2) : Continue While
                End If
            End If
            If k.K = "w"c AndAlso nx.Op("(") Then
                Dim e = Close(t, i + 1)
                Dim a = Args(t, i + 1)
                Dim repl As List(Of Tok) = Nothing
                Select Case k.S.ToUpperInvariant()
                    Case "ISNULL" : t(i) = Kw("IFNULL")
                    ' GETUTCDATE becomes the same call as GETDATE here, though SQL Server returns
                    ' UTC for the one and local server time for the other.
                    Case "GETDATE", "SYSDATETIME", "GETUTCDATE" : t(i) = Kw("__now")
                    Case "LEN" : repl = Tokens("length(rtrim(") : repl.AddRange(a(0)) : repl.AddRange(Tokens("))"))
                    Case "SUBSTRING" : t(i) = Kw("substr")
                    Case "NEWID" : t(i) = Kw("__newid")
                    Case "SCOPE_IDENTITY" : t(i) = Kw("last_insert_rowid")
                    Case "CHARINDEX"
                        ' The optional third CHARINDEX argument, the start position, is dropped,
                        ' so the search always starts at the first character, unlike SQL Server.
                        repl = Tokens("instr(") : repl.AddRange(a(1)) : repl.Add(Sym(",")) : repl.AddRange(a(0)) : repl.Add(Sym(")"))
                    Case "CONVERT", "TRY_CONVERT"
                        ' The CONVERT style argument is ignored, and TRY_CONVERT and TRY_CAST
                        ' become plain CAST, so a failed conversion gives what SQLite's CAST gives
                        ' instead of NULL as in SQL Server.
                        repl = Tokens("CAST(") : repl.AddRange(a(1)) : repl.Add(Kw("AS")) : repl.AddRange(a(0)) : repl.Add(Sym(")"))
                    Case "TRY_CAST" : t(i) = Kw("CAST")
                    Case "CAST"
                        Dim asAt = -1, d = 0
                        For j = i + 2 To e - 1
                            If t(j).Op("(") Then d += 1
                            If t(j).Op(")") Then d -= 1
                            If d = 0 AndAlso t(j).Is("AS") Then asAt = j
                        Next
                        If asAt > 0 Then
                            Dim typ = t(asAt + 1).S
                            Dim inner = t.GetRange(i + 2, asAt - i - 2)
                            If IsDateType(typ) Then
                                repl = Tokens("__dt(") : repl.AddRange(inner) : repl.Add(Sym(",")) : repl.Add(New Tok With {.K = "s"c, .S = typ}) : repl.Add(Sym(")"))
                            Else
                                repl = New List(Of Tok) From {Kw("CAST"), Sym("(")}
                                ' Non-date targets lose their length, precision and scale, so
                                ' decimal(10,2) becomes plain REAL, while SQL Server rounds to the
                                ' declared scale.
                                repl.AddRange(inner) : repl.Add(Kw("AS")) : repl.Add(Kw(LiteType(typ))) : repl.Add(Sym(")"))
                            End If
                        End If
                    Case "COL_NAME"
                        repl = Tokens("(SELECT p.name FROM sqlite_master m JOIN pragma_table_info(m.name) p WHERE m.rowid=(")
                        repl.AddRange(a(0)) : repl.AddRange(Tokens(") AND p.cid+1=(")) : repl.AddRange(a(1)) : repl.AddRange(Tokens("))"))
                    Case "OBJECT_NAME"
                        repl = Tokens("(SELECT name FROM sqlite_master WHERE rowid=(") : repl.AddRange(a(0)) : repl.AddRange(Tokens("))"))
                    Case "OBJECT_ID"
                        repl = Tokens("(SELECT rowid FROM sqlite_master WHERE name=__noschema(") : repl.AddRange(a(0)) : repl.AddRange(Tokens(") COLLATE NOCASE)"))
                    Case "TYPE_ID"
                        repl = Tokens("(SELECT rowid FROM __types WHERE name=__noschema(") : repl.AddRange(a(0)) : repl.AddRange(Tokens("))"))
                    Case "DB_NAME" : repl = New List(Of Tok) From {Kw("__db"), Sym("("), Sym(")")}
                    Case Else
                        Dim f = If(tvf Is Nothing, Nothing, tvf(k.S))
                        If f IsNot Nothing Then
                            ' inline table-valued function: its body with the arguments in place of the parameters
                            Dim body = ToSqlite(f.Item2, tvf)
                            repl = New List(Of Tok) From {Sym("(")}
                            For Each b In body
                                Dim pi = If(b.K = "v"c, f.Item1.FindIndex(Function(p) p.Equals(b.S, StringComparison.OrdinalIgnoreCase)), -1)
                                If pi >= 0 AndAlso pi < a.Count Then
                                    repl.Add(Sym("(")) : repl.AddRange(ToSqlite(a(pi), tvf)) : repl.Add(Sym(")"))
                                Else
                                    repl.Add(b)
                                End If
                            Next
                            repl.Add(Sym(")"))
                        End If
                End Select
                If repl IsNot Nothing Then
                    t.RemoveRange(i, e - i + 1) : t.InsertRange(i, repl)
                    If k.Is("CAST") Then i += 2
                    Continue While
                End If
            End If
            If k.K = "g"c Then
                Select Case k.S.ToUpperInvariant()
                    Case "@@IDENTITY" : t.RemoveAt(i) : t.InsertRange(i, Tokens("last_insert_rowid()")) : Continue While
                    Case "@@ROWCOUNT" : t.RemoveAt(i) : t.InsertRange(i, Tokens("__rowcount()")) : Continue While
                    Case "@@TRANCOUNT" : t.RemoveAt(i) : t.InsertRange(i, Tokens("__trancount()")) : Continue While
                    ' @@SPID is always 51, and @@ERROR and @@FETCH_STATUS always 0, here, whereas
                    ' SQL Server reports the session id, the last error number and the last fetch
                    ' result.
                    Case "@@SPID" : t(i) = New Tok With {.K = "n"c, .S = "51"}
                    Case "@@VERSION" : t(i) = New Tok With {.K = "s"c, .S = "Microsoft SQL Server stand-in on SQLite"}
                    Case "@@ERROR", "@@FETCH_STATUS" : t(i) = New Tok With {.K = "n"c, .S = "0"}
                End Select
            End If
            If k.Is("TOP") AndAlso i > 0 AndAlso (t(i - 1).Is("SELECT", "DISTINCT")) Then
                ' SELECT TOP n ... → SELECT ... LIMIT n at the end of this query level
                Dim cnt As List(Of Tok)
                Dim afterTop As Integer
                If nx.Op("(") Then
                    Dim e = Close(t, i + 1)
                    cnt = t.GetRange(i + 1, e - i) : afterTop = e + 1
                Else
                    cnt = New List(Of Tok) From {nx} : afterTop = i + 2
                End If
                Dim pct = afterTop < t.Count AndAlso t(afterTop).Is("PERCENT")
                t.RemoveRange(i, afterTop - i + If(pct, 1, 0))
                Dim d = 0, j = i
                While j < t.Count
                    If t(j).Op("(") Then d += 1
                    If t(j).Op(")") Then d -= 1 : If d < 0 Then Exit While
                    If d = 0 AndAlso (t(j).Op(";") OrElse t(j).Is("UNION", "EXCEPT", "INTERSECT")) Then Exit While
                    j += 1
                End While
                ' With PERCENT the limit is dropped entirely, so every row comes back instead of
                ' that share of rows as in SQL Server.
                If Not pct Then t.InsertRange(j, {Kw("LIMIT")}.Concat(cnt))
                Continue While
            End If
            If k.Is("FOR") AndAlso nx.Is("SYSTEM_TIME") Then
                ' temporal tables: AS OF t reads the rows valid at t from a system-versioned table and its
                ' history together; the other forms read the current rows
                Dim j = i + 2
                Dim v = If(temporal IsNot Nothing AndAlso i > 0 AndAlso j < t.Count AndAlso t(j).Is("AS"), temporal(t(i - 1).S), Nothing)
                If j < t.Count AndAlso t(j).Is("AS") Then j += 2
                If j < t.Count AndAlso t(j).Is("ALL") Then j -= 1
                Dim at = j
                If j < t.Count AndAlso t(j).K = "w"c AndAlso j + 1 < t.Count AndAlso t(j + 1).Op("(") Then j = Close(t, j + 1)
                Dim time = t.GetRange(at, Math.Min(j + 1, t.Count) - at)
                t.RemoveRange(i, Math.Min(j + 1, t.Count) - i)
                If v Is Nothing Then Continue While
                Dim name = t(i - 1).S, repl = Tokens("(")
                For Each tbl In {name, v(0)}
                    If repl.Count > 1 Then repl.AddRange(Tokens("UNION ALL"))
                    repl.AddRange(Tokens($"SELECT * FROM [{tbl}] WHERE [{v(1)}] <= __dt(")) : repl.AddRange(time)
                    repl.AddRange(Tokens($", 'datetime2') AND [{v(2)}] > __dt(")) : repl.AddRange(time) : repl.AddRange(Tokens(", 'datetime2')"))
                Next
                repl.Add(Sym(")"))
                If Not (i < t.Count AndAlso (t(i).Is("AS") OrElse (t(i).IsName AndAlso Not t(i).Is("WHERE", "JOIN", "INNER", "LEFT", "RIGHT", "FULL", "CROSS", "ON", "ORDER", "GROUP", "HAVING", "UNION", "EXCEPT", "INTERSECT", "OPTION")))) Then
                    repl.AddRange(Tokens($"AS [{name}]"))
                End If
                t.RemoveAt(i - 1) : t.InsertRange(i - 1, repl) : i -= 1
                Continue While
            End If
            ' Table hints in this list are removed and have no effect here, unlike SQL Server,
            ' which honours them.
            If k.Is("WITH") AndAlso nx.Op("(") AndAlso i + 2 < t.Count AndAlso t(i + 2).Is("NOLOCK", "READUNCOMMITTED", "ROWLOCK", "UPDLOCK", "HOLDLOCK", "NOEXPAND", "READPAST", "TABLOCK") Then
                t.RemoveRange(i, Close(t, i + 1) - i + 1) : Continue While
            End If
            ' Any collation named after COLLATE is replaced by TSQL, so the requested collation is
            ' not applied as SQL Server would.
            If k.Is("COLLATE") AndAlso i + 1 < t.Count Then t(i + 1) = Kw("TSQL")
            If k.Is("OUTPUT") AndAlso nx.Is("INSERTED", "DELETED") Then
                ' OUTPUT INSERTED.* → RETURNING * at the end of the statement
                Dim j = i + 1, cols As New List(Of Tok)
                While j < t.Count AndAlso Not t(j).Is("VALUES", "SELECT", "FROM", "WHERE", "DEFAULT") AndAlso Not t(j).Op(";")
                    If Not (t(j).Is("INSERTED", "DELETED") AndAlso j + 1 < t.Count AndAlso t(j + 1).Op(".")) AndAlso Not (t(j).Op(".") AndAlso t(j - 1).Is("INSERTED", "DELETED")) Then cols.Add(t(j))
                    j += 1
                End While
                t.RemoveRange(i, j - i)
                Dim e = i
                While e < t.Count AndAlso Not t(e).Op(";") : e += 1 : End While
                t.Insert(e, Kw("RETURNING")) : t.InsertRange(e + 1, cols)
                Continue While
            End If
            ' + turns into concatenation only next to a string literal, so two string columns stay
            ' joined by +, which SQLite treats as numeric addition, while SQL Server concatenates
            ' them.
            If k.Op("+") AndAlso ((i > 0 AndAlso t(i - 1).K = "s"c) OrElse nx.K = "s"c) Then t(i) = Sym("||")
            i += 1
        End While
        Return t
    End Function
End Module
