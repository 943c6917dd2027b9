' Stands in for SQL Server for tests/examples: one client connection (pre-login, login, batches, RPC, transactions).
Imports System.IO
Imports System.Net.Sockets

Friend Class Session
    Private ReadOnly Sock As Socket
    Private ReadOnly Ns As NetworkStream
    Private ReadOnly DataDir, Schema As String
    Private Eng As Engine
    Private PacketSize As Integer = 4096
    Private Version As Integer = &H74000004

    Sub New(s As Socket, dataDir As String, schema As String)
        Sock = s : Ns = New NetworkStream(s, True) : Me.DataDir = dataDir : Me.Schema = schema
    End Sub

    Sub Run()
        Try
            Do
                Dim type, status As Integer
                Dim msg = ReadMessage(type, status)
                If msg Is Nothing Then Exit Do
                Dim w As New TdsWriter With {.Version = Version}
                If (status And &H18) <> 0 AndAlso Eng IsNot Nothing Then Eng.Reset(w)
                Select Case type
                    Case &H12 : Send(PreLogin())
                    Case &H10 : If Not Login(msg, w) Then Send(w.Ms.ToArray()) : Exit Do
                    Case &H1 : Batch(msg, w)
                    Case &H3 : Rpc(msg, w)
                    Case &HE : TranRequest(msg, w)
                    Case &H6 : w.Done(&HFD, &H20, 0)
                    Case Else : Exit Do
                End Select
                If w.Ms.Length > 0 Then Send(w.Ms.ToArray())
            Loop
        Catch ex As IOException
        Catch ex As SocketException
        Catch ex As Exception
            Console.Error.WriteLine(ex)
        Finally
            Ns.Dispose()
            If Eng IsNot Nothing Then Eng.Db.Dispose()
        End Try
    End Sub

    Private Function ReadExact(n As Integer) As Byte()
        Dim b(n - 1) As Byte, got = 0
        While got < n
            Dim k = Ns.Read(b, got, n - got)
            If k <= 0 Then Return Nothing
            got += k
        End While
        Return b
    End Function

    Private Function ReadMessage(ByRef type As Integer, ByRef status As Integer) As Byte()
        Dim ms As New MemoryStream
        Do
            Dim h = ReadExact(8)
            If h Is Nothing Then Return Nothing
            If ms.Length = 0 Then type = h(0) : status = h(1)
            Dim len = (CInt(h(2)) << 8) Or h(3)
            Dim body = ReadExact(len - 8)
            If body Is Nothing Then Return Nothing
            ms.Write(body, 0, body.Length)
            If (h(1) And 1) <> 0 Then Return ms.ToArray()
        Loop
    End Function

    Private Sub Send(data As Byte())
        Dim pos = 0, id = 1
        Dim max = PacketSize - 8
        Do
            Dim n = Math.Min(max, data.Length - pos)
            Dim last = pos + n >= data.Length
            Dim p(n + 7) As Byte
            p(0) = 4 : p(1) = If(last, 1, 0) : p(2) = CByte((n + 8) >> 8) : p(3) = CByte((n + 8) And &HFF)
            ' The SPID field of every reply header is fixed at 51 in this stub, whereas SQL Server
            ' writes the process id of the session there.
            p(5) = 51 : p(6) = CByte(id And &HFF)
            Array.Copy(data, pos, p, 8, n)
            Ns.Write(p, 0, p.Length)
            pos += n : id += 1
            If last Then Exit Do
        Loop
    End Sub

    ''' <summary>Pre-login answer: version 13.0, encryption not supported, no MARS.</summary>
    Private Shared Function PreLogin() As Byte()
        Dim opts = {(0, New Byte() {13, 0, 15, &HA1, 0, 0}), (1, New Byte() {2}), (2, New Byte() {0}), (3, New Byte() {}), (4, New Byte() {0})}
        Dim ms As New MemoryStream
        Dim off = opts.Length * 5 + 1
        For Each o In opts
            ms.WriteByte(CByte(o.Item1)) : ms.WriteByte(CByte(off >> 8)) : ms.WriteByte(CByte(off And &HFF))
            ms.WriteByte(0) : ms.WriteByte(CByte(o.Item2.Length))
            off += o.Item2.Length
        Next
        ms.WriteByte(&HFF)
        For Each o In opts
            ms.Write(o.Item2, 0, o.Item2.Length)
        Next
        Return ms.ToArray()
    End Function

    ''' <summary>
    ''' User name, password and the other login fields are never read, so this stub accepts any
    ''' credentials; SQL Server checks them and refuses a bad login with error 18456.
    ''' </summary>
    Private Function Login(m As Byte(), w As TdsWriter) As Boolean
        Dim clientVer = BitConverter.ToInt32(m, 4)
        Version = If(clientVer >= &H74000000, &H74000004, If(clientVer >= &H730B0000, &H730B0003, If(clientVer >= &H730A0000, &H730A0003, If(clientVer >= &H72000000, &H72090002, &H71000001))))
        w.Version = Version
        Dim ps = BitConverter.ToInt32(m, 8)
        If ps >= 512 AndAlso ps <= 32767 Then PacketSize = ps
        Dim dbOff = BitConverter.ToUInt16(m, 68), dbLen = BitConverter.ToUInt16(m, 70)
        Dim db = Text.Encoding.Unicode.GetString(m, dbOff, dbLen * 2)
        Try
            Eng = New Engine(DataDir, db, Schema)
        Catch ex As Exception
            w.Message(True, 4060, 11, $"Cannot open database ""{db}"" requested by the login. {ex.Message}")
            w.Done(&HFD, 2, 0)
            Return False
        End Try
        w.EnvChange(1, Eng.DbName, "master")
        w.Message(False, 5701, 0, $"Changed database context to '{Eng.DbName}'.")
        w.EnvChangeBin(7, SqlType.Collation, {})
        w.EnvChange(2, "us_english", "")
        w.Token(&HAD, Sub(t)
                          t.U8(1)
                          t.U8(Version >> 24) : t.U8((Version >> 16) And &HFF) : t.U8((Version >> 8) And &HFF) : t.U8(Version And &HFF)
                          t.BStr("Microsoft SQL Server") : t.U8(13) : t.U8(0) : t.U8(15) : t.U8(&HA1)
                      End Sub)
        w.EnvChange(4, PacketSize.ToString(), PacketSize.ToString())
        w.Done(&HFD, 0, 0)
        Return True
    End Function

    Private Function Start(m As Byte()) As Integer
        Return If(Version >= &H72000000, BitConverter.ToInt32(m, 0), 0)
    End Function

    Private Sub Batch(m As Byte(), w As TdsWriter)
        Dim st = Start(m)
        Dim sql = Text.Encoding.Unicode.GetString(m, st, m.Length - st)
        If Environment.GetEnvironmentVariable("SQLSERVER_TRACE") <> "" Then Console.Error.WriteLine("BATCH: " & sql)
        Eng.Run(sql, New Scope, w, False)
        If Not w.LastDoneIs(&HFD) Then w.Done(&HFD, 0, 0)
    End Sub

    Shared ReadOnly ProcIds As String() = {"", "sp_cursor", "sp_cursoropen", "sp_cursorprepare", "sp_cursorexecute", "sp_cursorprepexec",
        "sp_cursorunprepare", "sp_cursorfetch", "sp_cursoroption", "sp_cursorclose", "sp_executesql", "sp_prepare", "sp_execute",
        "sp_prepexec", "sp_prepexecrpc", "sp_unprepare"}

    Private Sub Rpc(m As Byte(), w As TdsWriter)
        Dim r As New TdsReader(m, Start(m))
        While Not r.AtEnd
            Dim n = r.U16()
            Dim name = If(n = &HFFFF, ProcIds(r.U16()), r.Chars(n))
            r.U16()
            Dim args As New List(Of Arg)
            While Not r.AtEnd AndAlso r.B(r.P) <> &H80 AndAlso r.B(r.P) <> &HFF AndAlso r.B(r.P) <> &HFE
                Dim a As New Arg With {.Name = r.BStr()}
                a.IsOut = (r.U8() And 1) <> 0
                a.Type = SqlType.Read(r)
                a.Value = a.Type.ReadValue(r)
                args.Add(a)
            End While
            If Environment.GetEnvironmentVariable("SQLSERVER_TRACE") <> "" Then Console.Error.WriteLine("RPC: " & name & " " & String.Join(", ", args.Select(Function(x) x.Name & "=" & Convert.ToString(x.Value))))
            Try
                Dim status = Eng.CallProc(name, args, w, True)
                w.U8(&H79) : w.I32(status)
                For i = 0 To args.Count - 1
                    If Not args(i).IsOut Then Continue For
                    Dim t = Writable(args(i).Type)
                    w.U8(&HAC) : w.U16(i) : w.BStr(args(i).Name) : w.U8(1)
                    If w.Is72 Then w.I32(0) Else w.U16(0)
                    w.U16(1) : t.Write(w) : t.WriteValue(w, args(i).Value)
                Next
                w.Done(&HFE, 0, 0)
            Catch ex As Exception
                w.Message(True, If(TypeOf ex Is SqlError, DirectCast(ex, SqlError).Number, 50000), 16, ex.Message, name)
                w.Done(&HFE, 2, 0)
            End Try
            If Not r.AtEnd Then r.P += 1
        End While
    End Sub

    ''' <summary>The type an output parameter is sent back as.</summary>
    Private Shared Function Writable(t As SqlType) As SqlType
        Select Case t.Code
            Case &H30, &H34, &H38, &H7F, &H26 : Return New SqlType With {.Code = &H26, .Len = t.Len}
            Case &H32, &H68 : Return SqlType.FromDecl("bit")
            Case &H3B, &H3E, &H6D : Return New SqlType With {.Code = &H6D, .Len = t.Len}
            Case &H3C, &H7A, &H6E : Return SqlType.FromDecl("money")
            Case &H6A, &H6C : Return New SqlType With {.Code = &H6A, .Len = 17, .Prec = t.Prec, .Scale = t.Scale}
            ' Output parameters of date, time, datetime2 and datetimeoffset types come back as
            ' datetime, and unlisted types as nvarchar(max), in this stub, whereas SQL Server
            ' returns each output parameter in its own type.
            Case &H3A, &H3D, &H6F, &H28, &H2A, &H2B, &H29 : Return SqlType.FromDecl("datetime")
            Case &H24 : Return SqlType.FromDecl("uniqueidentifier")
            Case &HA5, &HAD, &H22, &H25, &H2D : Return SqlType.FromDecl("varbinary(max)")
        End Select
        Return SqlType.FromDecl("nvarchar(max)")
    End Function

    Private Sub TranRequest(m As Byte(), w As TdsWriter)
        Dim r As New TdsReader(m, Start(m))
        Dim req = r.U16()
        Dim ok = True
        ' Only begin (5), commit (7) and rollback (8) requests reach the engine here; any other
        ' request, such as a savepoint, just gets a DONE with nothing done, unlike SQL Server,
        ' which carries it out.
        Select Case req
            Case 5 : ok = Eng.Tran(5, w)
            Case 7, 8
                r.BStr()
                Dim again = Not r.AtEnd AndAlso r.U8() = 1
                ok = Eng.Tran(req, w)
                If ok AndAlso again Then ok = Eng.Tran(5, w)
        End Select
        If ok Then w.Done(&HFD, 0, 0)
    End Sub
End Class
