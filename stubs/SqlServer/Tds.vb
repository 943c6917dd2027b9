' Stands in for SQL Server for tests/examples: the TDS 7.x wire format (packets, tokens, data types).
Imports System.IO
Imports System.Numerics
Imports System.Text

''' <summary>Reads the payload of one TDS message.</summary>
Friend Class TdsReader
    Public B As Byte(), P As Integer
    Sub New(b As Byte(), Optional p As Integer = 0)
        Me.B = b : Me.P = p
    End Sub
    Function U8() As Integer
        P += 1 : Return B(P - 1)
    End Function
    Function U16() As Integer
        P += 2 : Return BitConverter.ToUInt16(B, P - 2)
    End Function
    Function I32() As Integer
        P += 4 : Return BitConverter.ToInt32(B, P - 4)
    End Function
    Function I64() As Long
        P += 8 : Return BitConverter.ToInt64(B, P - 8)
    End Function
    Function Bytes(n As Integer) As Byte()
        Dim r(n - 1) As Byte
        Array.Copy(B, P, r, 0, n) : P += n : Return r
    End Function
    Function Chars(n As Integer) As String
        Dim s = Encoding.Unicode.GetString(B, P, n * 2) : P += n * 2 : Return s
    End Function
    Function BStr() As String
        Return Chars(U8())
    End Function
    Function UsStr() As String
        Return Chars(U16())
    End Function
    ReadOnly Property AtEnd As Boolean
        Get
            Return P >= B.Length
        End Get
    End Property
End Class

''' <summary>Builds the tokens of one reply.</summary>
Friend Class TdsWriter
    Public Ms As New MemoryStream
    Private ReadOnly W As BinaryWriter
    Public Version As Integer = &H74000004
    Private lastDone As Long = -1
    Sub New()
        W = New BinaryWriter(Ms)
    End Sub
    ReadOnly Property Is72 As Boolean
        Get
            Return Version >= &H72000000
        End Get
    End Property
    Sub U8(v As Integer)
        W.Write(CByte(v And &HFF))
    End Sub
    Sub U16(v As Integer)
        W.Write(CUShort(v And &HFFFF))
    End Sub
    Sub I32(v As Integer)
        W.Write(v)
    End Sub
    Sub I64(v As Long)
        W.Write(v)
    End Sub
    Sub Bytes(b As Byte())
        W.Write(b)
    End Sub
    Sub BStr(s As String)
        U8(s.Length) : W.Write(Encoding.Unicode.GetBytes(s))
    End Sub
    Sub UsStr(s As String)
        U16(s.Length) : W.Write(Encoding.Unicode.GetBytes(s))
    End Sub
    ''' <summary>A token with a 2-byte length in front of its body.</summary>
    Sub Token(type As Integer, body As Action(Of TdsWriter))
        Dim t As New TdsWriter With {.Version = Version}
        body(t)
        U8(type) : U16(CInt(t.Ms.Length)) : Bytes(t.Ms.ToArray())
    End Sub
    Sub EnvChange(type As Integer, newVal As String, oldVal As String)
        Token(&HE3, Sub(t)
                        t.U8(type) : t.BStr(newVal) : t.BStr(oldVal)
                    End Sub)
    End Sub
    Sub EnvChangeBin(type As Integer, newVal As Byte(), oldVal As Byte())
        Token(&HE3, Sub(t)
                        t.U8(type) : t.U8(newVal.Length) : t.Bytes(newVal) : t.U8(oldVal.Length) : t.Bytes(oldVal)
                    End Sub)
    End Sub
    Sub Message(isError As Boolean, number As Integer, cls As Integer, text As String, Optional proc As String = "")
        Token(If(isError, &HAA, &HAB), Sub(t)
                                           ' The server name is fixed as SqlServer, and state and
                                           ' line number are always 1 in this stub, unlike SQL
                                           ' Server, which sends its instance name and the line of
                                           ' the failing statement.
                                           t.I32(number) : t.U8(1) : t.U8(cls) : t.UsStr(text) : t.BStr("SqlServer") : t.BStr(proc)
                                           If Is72 Then t.I32(1) Else t.U16(1)
                                       End Sub)
    End Sub
    ''' <summary>DONE (&HFD), DONEPROC (&HFE) or DONEINPROC (&HFF); the one before it gets the MORE bit.</summary>
    Sub Done(token As Integer, status As Integer, count As Long, Optional cmd As Integer = &HC1)
        If lastDone >= 0 Then
            Dim b = Ms.GetBuffer()
            b(CInt(lastDone) + 1) = CByte(b(CInt(lastDone) + 1) Or 1)
        End If
        lastDone = Ms.Position
        U8(token) : U16(status) : U16(cmd)
        If Is72 Then I64(count) Else I32(CInt(count))
    End Sub
    Function LastDoneIs(token As Integer) As Boolean
        Return lastDone >= 0 AndAlso lastDone = Ms.Length - If(Is72, 13, 9) AndAlso Ms.GetBuffer()(CInt(lastDone)) = token
    End Function
End Class

''' <summary>A column or parameter type as it travels on the wire.</summary>
Friend Class SqlType
    Public Code As Integer       ' TDS type byte
    Public Len As Integer        ' fixed length, or maximum length in bytes (&HFFFF = max)
    Public Prec As Integer = 38, Scale As Integer
    Public Cols As List(Of SqlType)   ' TVP columns
    Public TypeName As String         ' TVP type name
    Public Name As String             ' TVP column name
    Public Fixed As Boolean           ' sent in the fixed-length form (NOT NULL columns)

    Shared ReadOnly Latin As Encoding = CodePages()
    Shared Function CodePages() As Encoding
        Encoding.RegisterProvider(CodePagesEncodingProvider.Instance)
        Return Encoding.GetEncoding(1252)
    End Function
    Public Shared ReadOnly Collation As Byte() = {9, 4, &HD0, 0, &H34}

    ''' <summary>The wire type for a declared T-SQL type such as "nvarchar(50)" or "decimal(18,2)".</summary>
    Shared Function FromDecl(decl As String) As SqlType
        Dim d = If(decl, "").Trim().ToLowerInvariant()
        Dim args As String() = {}
        Dim p = d.IndexOf("("c)
        If p >= 0 Then
            args = d.Substring(p + 1).TrimEnd(")"c, " "c).Split(","c)
            d = d.Substring(0, p).Trim()
        End If
        Dim n As Integer = 0
        If args.Length > 0 Then Integer.TryParse(args(0).Trim(), n)
        Dim isMax = args.Length > 0 AndAlso args(0).Trim() = "max"
        Select Case d
            Case "int", "integer" : Return New SqlType With {.Code = &H26, .Len = 4}
            Case "bigint" : Return New SqlType With {.Code = &H26, .Len = 8}
            Case "smallint" : Return New SqlType With {.Code = &H26, .Len = 2}
            Case "tinyint" : Return New SqlType With {.Code = &H26, .Len = 1}
            Case "bit", "boolean" : Return New SqlType With {.Code = &H68, .Len = 1}
            Case "float", "double", "real_8" : Return New SqlType With {.Code = &H6D, .Len = 8}
            Case "real" : Return New SqlType With {.Code = &H6D, .Len = 4}
            ' smallmoney comes out as 8-byte money here; SQL Server keeps it as its 4-byte type.
            Case "money", "smallmoney" : Return New SqlType With {.Code = &H6E, .Len = 8}
            Case "decimal", "numeric", "dec"
                Dim s As Integer = 0
                If args.Length > 1 Then Integer.TryParse(args(1).Trim(), s)
                Return New SqlType With {.Code = &H6A, .Len = 17, .Prec = If(n > 0, n, 18), .Scale = s}
            ' date, smalldatetime, datetime2, datetimeoffset and time all collapse to datetime in
            ' this stub, so their ranges, precision and offset are lost, whereas SQL Server sends
            ' each as its own wire type.
            Case "datetime", "date", "smalldatetime", "datetime2", "datetimeoffset", "time"
                Return New SqlType With {.Code = &H6F, .Len = 8}
            Case "uniqueidentifier" : Return New SqlType With {.Code = &H24, .Len = 16}
            Case "varbinary", "binary", "image", "timestamp", "rowversion", "blob"
                Return New SqlType With {.Code = &HA5, .Len = If(isMax OrElse d = "image" OrElse n = 0 OrElse n > 8000, &HFFFF, n)}
            ' Every character type, char and varchar included, as well as text, xml and
            ' sql_variant, goes out as nvarchar here; SQL Server sends single-byte types as
            ' varchar with their collation and keeps text, xml and sql_variant as their own types.
            Case "char", "varchar", "nchar", "nvarchar", "sysname", "text", "ntext", "xml", "sql_variant"
                Dim len = If(isMax OrElse d = "text" OrElse d = "ntext" OrElse d = "xml", &HFFFF, If(n = 0, If(d = "sysname", 128, If(d = "sql_variant", 4000, 1)), n) * 2)
                If len > 8000 Then len = &HFFFF
                Return New SqlType With {.Code = &HE7, .Len = len}
        End Select
        Return Nothing
    End Function

    ''' <summary>The T-SQL name of this type, for procedure parameter declarations.</summary>
    Function Decl() As String
        Select Case Code
            Case &H26 : Return If(Len = 8, "bigint", If(Len = 2, "smallint", If(Len = 1, "tinyint", "int")))
            Case &H68 : Return "bit"
            Case &H6D : Return "float"
            Case &H6E : Return "money"
            Case &H6A : Return $"decimal({Prec},{Scale})"
            Case &H6F : Return "datetime"
            Case &H24 : Return "uniqueidentifier"
            Case &HA5 : Return "varbinary(max)"
            Case &HF3 : Return TypeName
        End Select
        Return "nvarchar(max)"
    End Function

    ''' <summary>Reads a TYPE_INFO sent by a client (RPC parameter or TVP column).</summary>
    Shared Function Read(r As TdsReader) As SqlType
        Dim t As New SqlType With {.Code = r.U8()}
        Select Case t.Code
            Case &H30, &H32 : t.Len = 1
            Case &H34 : t.Len = 2
            Case &H38, &H3A, &H3B, &H7A : t.Len = 4
            Case &H7F, &H3C, &H3D, &H3E : t.Len = 8
            Case &H1F : t.Len = 0
            Case &H24, &H26, &H68, &H6D, &H6E, &H6F, &H2F, &H27, &H2D, &H25 : t.Len = r.U8()
            Case &H6A, &H6C : t.Len = r.U8() : t.Prec = r.U8() : t.Scale = r.U8()
            Case &H28
            Case &H29, &H2A, &H2B : t.Scale = r.U8()
            Case &HA5, &HAD : t.Len = r.U16()
            Case &HA7, &HAF, &HE7, &HEF : t.Len = r.U16() : r.Bytes(5)
            Case &H23, &H63 : t.Len = r.I32() : r.Bytes(5)
            Case &H22, &H62 : t.Len = r.I32()
            Case &HF1 : If r.U8() = 1 Then r.BStr() : r.BStr() : r.UsStr()
                t.Len = &HFFFF
            Case &HF3
                r.BStr()
                Dim schema = r.BStr()
                t.TypeName = If(schema = "", "", schema & ".") & r.BStr()
                Dim n = r.U16()
                t.Cols = New List(Of SqlType)
                If n <> &HFFFF Then
                    For i = 1 To n
                        r.I32() : r.U16()
                        Dim c = Read(r)
                        c.Name = r.BStr()
                        t.Cols.Add(c)
                    Next
                End If
                Do
                    Dim tok = r.U8()
                    If tok = 0 Then Exit Do
                    Dim cnt = r.U16()
                    r.Bytes(cnt * If(tok = &H10, 3, 2))
                Loop
            Case Else : Throw New NotSupportedException("TDS type 0x" & Hex(t.Code) & " is not supported")
        End Select
        Return t
    End Function

    Shared Function ReadPlp(r As TdsReader) As Byte()
        Dim total = r.I64()
        If total = -1 Then Return Nothing
        Dim ms As New MemoryStream
        Do
            Dim n = r.I32()
            If n = 0 Then Exit Do
            ms.Write(r.Bytes(n), 0, n)
        Loop
        Return ms.ToArray()
    End Function

    Private Shared ReadOnly Day0 As New Date(1900, 1, 1)

    ''' <summary>Reads one value of this type sent by a client; Nothing for NULL.</summary>
    Function ReadValue(r As TdsReader) As Object
        Dim n As Integer
        Select Case Code
            Case &H30, &H32, &H34, &H38, &H7F, &H3A, &H3B, &H3C, &H3D, &H3E, &H7A, &H1F : n = Len
            Case &H24, &H26, &H68, &H6D, &H6E, &H6F, &H6A, &H6C, &H28, &H29, &H2A, &H2B, &H2F, &H27, &H2D, &H25 : n = r.U8()
                If n = 0 AndAlso Code <> &H2F AndAlso Code <> &H27 Then Return Nothing
                If n = &HFF Then Return Nothing
            Case &HA5, &HAD, &HA7, &HAF, &HE7, &HEF, &HF1
                Dim b As Byte()
                If Len = &HFFFF Then
                    b = ReadPlp(r)
                Else
                    n = r.U16()
                    If n = &HFFFF Then Return Nothing
                    b = r.Bytes(n)
                End If
                If b Is Nothing Then Return Nothing
                Return Decode(b)
            Case &H23, &H63, &H22
                n = r.I32()
                If n = -1 Then Return Nothing
                Return Decode(r.Bytes(n))
            Case &H62
                n = r.I32()
                If n = 0 Then Return Nothing
                Dim valueEnd = r.P + n
                Dim inner As New SqlType With {.Code = r.U8()}
                Dim props = r.U8()
                Select Case inner.Code
                    Case &H6A, &H6C : inner.Prec = r.U8() : inner.Scale = r.U8()
                    Case &H29, &H2A, &H2B : inner.Scale = r.U8()
                    Case Else : r.Bytes(props)
                End Select
                inner.Len = valueEnd - r.P
                If inner.Code >= &HA0 Then Return inner.Decode(r.Bytes(inner.Len))
                Dim rr As New TdsReader(r.Bytes(inner.Len))
                Select Case inner.Code
                    Case &H24, &H26, &H68, &H6D, &H6E, &H6F, &H6A, &H6C, &H28, &H29, &H2A, &H2B
                        Dim b(rr.B.Length) As Byte
                        b(0) = CByte(rr.B.Length) : Array.Copy(rr.B, 0, b, 1, rr.B.Length)
                        Return inner.ReadValue(New TdsReader(b))
                End Select
                Return inner.ReadValue(rr)
            Case &HF3
                Dim rows As New List(Of Object())
                Do While r.U8() = 1
                    Dim row(Cols.Count - 1) As Object
                    For i = 0 To Cols.Count - 1
                        row(i) = Cols(i).ReadValue(r)
                    Next
                    rows.Add(row)
                Loop
                Return New TvpValue With {.Type = Me, .Rows = rows}
        End Select
        Dim v = r.Bytes(n)
        Select Case Code
            Case &H30 : Return CLng(v(0))
            Case &H32, &H68 : Return v(0) <> 0
            Case &H34 : Return CLng(BitConverter.ToInt16(v, 0))
            Case &H38 : Return CLng(BitConverter.ToInt32(v, 0))
            Case &H7F : Return BitConverter.ToInt64(v, 0)
            Case &H26
                Select Case n
                    Case 1 : Return CLng(v(0))
                    Case 2 : Return CLng(BitConverter.ToInt16(v, 0))
                    Case 4 : Return CLng(BitConverter.ToInt32(v, 0))
                End Select
                Return BitConverter.ToInt64(v, 0)
            Case &H3B : Return CDbl(BitConverter.ToSingle(v, 0))
            Case &H3E : Return BitConverter.ToDouble(v, 0)
            Case &H6D : Return If(n = 4, CDbl(BitConverter.ToSingle(v, 0)), BitConverter.ToDouble(v, 0))
            Case &H7A : Return BitConverter.ToInt32(v, 0) / 10000D
            Case &H3C, &H6E
                If n = 4 Then Return BitConverter.ToInt32(v, 0) / 10000D
                Return ((CLng(BitConverter.ToInt32(v, 0)) << 32) Or BitConverter.ToUInt32(v, 4)) / 10000D
            Case &H3A : Return Day0.AddDays(BitConverter.ToUInt16(v, 0)).AddMinutes(BitConverter.ToUInt16(v, 2))
            Case &H3D : Return DateTimeOf(v)
            Case &H6F : Return If(n = 4, Day0.AddDays(BitConverter.ToUInt16(v, 0)).AddMinutes(BitConverter.ToUInt16(v, 2)), DateTimeOf(v))
            Case &H6A, &H6C
                Dim mag(v.Length - 1) As Byte
                Array.Copy(v, 1, mag, 0, v.Length - 1)
                Dim bi As New BigInteger(mag)
                If v(0) = 0 Then bi = -bi
                ' Decimal values pass through Double here, so digits beyond about 15 significant
                ' places are lost, unlike SQL Server, which keeps the full 38-digit precision.
                Return CDec(CDbl(bi) / Math.Pow(10, Scale))
            Case &H24 : Return New Guid(v)
            Case &H28 : Return New Date(1, 1, 1).AddDays(v(0) Or (CInt(v(1)) << 8) Or (CInt(v(2)) << 16))
            Case &H29, &H2A, &H2B
                Dim timeLen = If(Scale <= 2, 3, If(Scale <= 4, 4, 5))
                Dim units As Long = 0
                For i = timeLen - 1 To 0 Step -1
                    units = (units << 8) Or v(i)
                Next
                Dim ts = TimeSpan.FromTicks(units * CLng(Math.Pow(10, 7 - Scale)))
                If Code = &H29 Then Return ts
                Return New Date(1, 1, 1).AddDays(v(timeLen) Or (CInt(v(timeLen + 1)) << 8) Or (CInt(v(timeLen + 2)) << 16)).Add(ts)
            Case &H2F, &H27, &H2D, &H25 : Return Decode(v)
        End Select
        Return Nothing
    End Function

    Private Shared Function DateTimeOf(v As Byte()) As Date
        Return Day0.AddDays(BitConverter.ToInt32(v, 0)).AddMilliseconds(Math.Round(BitConverter.ToUInt32(v, 4) * 10 / 3.0))
    End Function

    Private Function Decode(b As Byte()) As Object
        Select Case Code
            Case &HE7, &HEF, &H63, &HF1 : Return Encoding.Unicode.GetString(b)
            ' Single-byte strings are decoded as code page 1252 whatever collation the client
            ' sent, whereas SQL Server uses the code page of that collation.
            Case &HA7, &HAF, &H23, &H2F, &H27 : Return Latin.GetString(b)
        End Select
        Return b
    End Function

    ''' <summary>Writes this type as TYPE_INFO of a result column or output parameter.</summary>
    Sub Write(w As TdsWriter)
        If Fixed Then w.U8(FixedCode()) : Return
        w.U8(Code)
        Select Case Code
            Case &H6A : w.U8(17) : w.U8(Prec) : w.U8(Scale)
            Case &HE7 : w.U16(Len) : w.Bytes(Collation)
            Case &HA5 : w.U16(Len)
            Case Else : w.U8(Len)
        End Select
    End Sub

    Function FixedCode() As Integer
        Select Case Code
            Case &H26 : Return If(Len = 1, &H30, If(Len = 2, &H34, If(Len = 4, &H38, &H7F)))
            Case &H68 : Return &H32
            Case &H6D : Return If(Len = 4, &H3B, &H3E)
            Case &H6E : Return &H3C
            Case &H6F : Return &H3D
        End Select
        Return 0
    End Function

    Private Sub LenByte(w As TdsWriter, n As Integer)
        If Not Fixed Then w.U8(n)
    End Sub

    ''' <summary>Writes one value of this type; v comes from SQLite (Long, Double, String, Byte()) or a client.</summary>
    Sub WriteValue(w As TdsWriter, v As Object)
        Dim isNull = v Is Nothing OrElse TypeOf v Is DBNull
        Select Case Code
            Case &HE7, &HA5
                Dim b As Byte() = Nothing
                If Not isNull Then b = If(Code = &HA5, If(TypeOf v Is Byte(), DirectCast(v, Byte()), Encoding.UTF8.GetBytes(CStr(v))), Encoding.Unicode.GetBytes(Str(v)))
                If Len = &HFFFF Then
                    If isNull Then w.I64(-1) : Return
                    w.I64(b.Length)
                    If b.Length > 0 Then w.I32(b.Length) : w.Bytes(b)
                    w.I32(0)
                Else
                    If isNull Then w.U16(&HFFFF) : Return
                    If b.Length > Len Then ReDim Preserve b(Len - 1)
                    w.U16(b.Length) : w.Bytes(b)
                End If
                Return
        End Select
        If isNull Then w.U8(0) : Return
        Select Case Code
            Case &H26
                Dim l = CLng(Num(v))
                LenByte(w, Len)
                Select Case Len
                    Case 1 : w.U8(CInt(l))
                    Case 2 : w.U16(CInt(l))
                    Case 4 : w.I32(CInt(l))
                    Case Else : w.I64(l)
                End Select
            Case &H68 : LenByte(w, 1) : w.U8(If(CDbl(Num(v)) <> 0, 1, 0))
            Case &H6D
                LenByte(w, Len)
                If Len = 4 Then w.Bytes(BitConverter.GetBytes(CSng(Num(v)))) Else w.Bytes(BitConverter.GetBytes(CDbl(Num(v))))
            Case &H6E
                Dim m = CLng(Math.Round(CDec(Num(v)) * 10000D))
                LenByte(w, 8) : w.I32(CInt(m >> 32)) : w.I32(CInt(m And &HFFFFFFFFL))
            Case &H6A
                Dim d = Math.Round(CDec(Num(v)), Math.Min(Scale, 28))
                Dim bi = New BigInteger(d * CDec(Math.Pow(10, Scale)))
                w.U8(17) : w.U8(If(bi.Sign < 0, 0, 1))
                Dim mag = BigInteger.Abs(bi).ToByteArray()
                Dim buf(15) As Byte
                Array.Copy(mag, buf, Math.Min(16, mag.Length))
                w.Bytes(buf)
            Case &H6F
                Dim dt = ToDate(v)
                Dim days = CInt((dt.Date - Day0).TotalDays)
                LenByte(w, 8) : w.I32(days) : w.I32(CInt(Math.Round(dt.TimeOfDay.TotalMilliseconds * 0.3)))
            Case &H24
                w.U8(16) : w.Bytes(If(TypeOf v Is Guid, DirectCast(v, Guid), Guid.Parse(CStr(v))).ToByteArray())
        End Select
    End Sub

    Shared Function Str(v As Object) As String
        If TypeOf v Is Double Then Return DirectCast(v, Double).ToString("R", Globalization.CultureInfo.InvariantCulture)
        If TypeOf v Is Byte() Then Return Encoding.UTF8.GetString(DirectCast(v, Byte()))
        Return Convert.ToString(v, Globalization.CultureInfo.InvariantCulture)
    End Function

    Shared Function Num(v As Object) As Object
        If TypeOf v Is String Then
            Dim d As Double
            If Double.TryParse(CStr(v), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, d) Then Return d
            If CStr(v) = "True" Then Return 1
            If CStr(v) = "False" Then Return 0
            Throw New InvalidCastException($"Conversion failed when converting the varchar value '{v}' to a number.")
        End If
        If TypeOf v Is Boolean Then Return If(v, 1, 0)
        Return v
    End Function

    Shared Function ToDate(v As Object) As Date
        If TypeOf v Is Date Then Return v
        If TypeOf v Is String Then Return Date.Parse(CStr(v), Globalization.CultureInfo.InvariantCulture)
        Return Day0.AddDays(CDbl(v))
    End Function
End Class

''' <summary>A table-valued parameter as received: its type and rows.</summary>
Friend Class TvpValue
    Public Type As SqlType
    Public Rows As List(Of Object())
End Class
