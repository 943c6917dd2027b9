Imports System.Globalization
Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Xml
Imports Newtonsoft.Json

''' <summary>
''' Value converters, name helpers, serializers and the program loader that the other CommonRes
''' parts call. The converters never throw: Nothing, DBNull and unreadable text give the default.
''' </summary>
Partial Public Module CommonRes

    Public Function GetStr(value As Object) As String
        If value Is Nothing OrElse TypeOf value Is DBNull Then Return String.Empty
        Return value.ToString()
    End Function

    Private Function TryNumber(value As Object, ByRef result As Double) As Boolean
        If value Is Nothing OrElse TypeOf value Is DBNull Then Return False
        If TypeOf value Is Boolean Then result = If(CBool(value), 1, 0) : Return True
        If IsNumeric(value) AndAlso Not TypeOf value Is String Then result = Convert.ToDouble(value) : Return True
        Return Double.TryParse(GetStr(value).Replace(" ", "").Replace(",", "."), NumberStyles.Float, CultureInfo.InvariantCulture, result)
    End Function

    Public Function GetDbl(value As Object) As Double
        Dim result As Double
        If TryNumber(value, result) Then Return result
        Return 0
    End Function

    Public Function GetInt(value As Object) As Integer
        Return GetInt(value, 0)
    End Function

    Public Function GetInt(value As Object, [default] As Integer) As Integer
        Dim result As Double
        If TryNumber(value, result) AndAlso Math.Abs(result) <= Integer.MaxValue Then Return CInt(result)
        Return [default]
    End Function

    Public Function GetLong(value As Object) As Long
        Dim result As Double
        If TryNumber(value, result) AndAlso Math.Abs(result) <= Long.MaxValue Then Return CLng(result)
        Return 0
    End Function

    Public Function GetBool(value As Object) As Boolean
        If value Is Nothing OrElse TypeOf value Is DBNull Then Return False
        If TypeOf value Is Boolean Then Return CBool(value)
        Select Case GetStr(value).Trim().ToLower()
            Case "true", "yes", "1", "-1"
                Return True
        End Select
        Return GetDbl(value) <> 0
    End Function

    Public Function GetDate(value As Object) As Date
        If value Is Nothing OrElse TypeOf value Is DBNull Then Return Nothing
        If TypeOf value Is Date Then Return CDate(value)
        Dim result As Date
        If Date.TryParse(GetStr(value), result) OrElse Date.TryParse(GetStr(value), CultureInfo.InvariantCulture, DateTimeStyles.None, result) Then Return result
        Return Nothing
    End Function

    Public Function CheckForNum(value As Object) As Boolean
        Return TryNumber(value, 0)
    End Function

    Public Function CheckForDate(value As Object) As Boolean
        If value Is Nothing OrElse TypeOf value Is DBNull Then Return False
        Return IsDate(value)
    End Function

    Public Function ParseDouble(value As String, [default] As Double) As Double
        Dim result As Double
        If Not String.IsNullOrEmpty(value) AndAlso TryNumber(value, result) Then Return result
        Return [default]
    End Function

    Public Function ParseDecimal(value As String, [default] As Decimal) As Decimal
        Dim result As Decimal
        If Not String.IsNullOrEmpty(value) AndAlso Decimal.TryParse(value.Replace(" ", "").Replace(",", "."), NumberStyles.Float, CultureInfo.InvariantCulture, result) Then Return result
        Return [default]
    End Function

    ''' <summary>The database server's clock, not this computer's.</summary>
    Public Function GetServerDate() As DateTime
        Return CDate(MSSqlHelper.GlobalMSSqlHelper.ExecuteScalar("SELECT GETDATE()"))
    End Function

    ''' <summary>"dbo.Orders" gives "Orders"; a name without an owner comes back as it is.</summary>
    Public Function GetTableNameNoOwner(name As String) As String
        Return name.Substring(name.LastIndexOf("."c) + 1).Trim("["c, "]"c)
    End Function

    ''' <summary>The physical table of a model table: its AliasOf when it has one, else its Name.</summary>
    Public Function GetTrueName(xmlTable As XmlElement) As String
        Return If(xmlTable.GetAttribute("AliasOf") <> Nothing, xmlTable.GetAttribute("AliasOf"), xmlTable.GetAttribute("Name"))
    End Function

    ''' <summary>
    ''' Qualifies with the table every column of "[a],[b],(expr) AS [c]" after the first one, which
    ''' the caller qualifies itself; computed entries stay as they are.
    ''' </summary>
    Public Function GetTrueFieldNames(fields As String, tableName As String) As String
        Return fields.Replace("],[", $"],{tableName}.[")
    End Function

    Public Function XmlSerialize(obj As Object, type As Type) As String
        Using writer As New StringWriter()
            Dim serializer As New Serialization.XmlSerializer(type)
            serializer.Serialize(writer, obj)
            Return writer.ToString()
        End Using
    End Function

    Public Function XmlDeSerialize(xml As String, type As Type) As Object
        Using reader As New StringReader(xml)
            Return New Serialization.XmlSerializer(type).Deserialize(reader)
        End Using
    End Function

    Public Function JSONDeSerialize(json As String, type As Type) As Object
        Return JsonConvert.DeserializeObject(json, type)
    End Function

    ''' <summary>Loads a program assembly of a module and creates its IRKbaseAction.</summary>
    Public Function LoadProgram(programName As String, moduleName As String) As IRKbaseAction
        Dim asm = LoadAssembly(moduleName, programName, True, "")
        Dim actionType = asm.GetExportedTypes().First(Function(t) GetType(IRKbaseAction).IsAssignableFrom(t) AndAlso Not t.IsAbstract)
        Return CType(Activator.CreateInstance(actionType), IRKbaseAction)
    End Function

#Region "Formula To SQL parts"
    ''' <summary>
    ''' Finds each call of the function in the formula and hands its argument text, split at the
    ''' top-level commas, to the converter, whose text replaces the call.
    ''' </summary>
    Private Function ReplaceFormulaCalls(formula As String, funcName As String, convert As Func(Of List(Of String), String)) As String
        Dim m = Regex.Match(formula, $"\b{funcName}\(", RegexOptions.IgnoreCase)
        While m.Success
            Dim args As New List(Of String)
            Dim depth = 0, start = m.Index + m.Length, i = start
            Dim inQuotes = False
            Do While i < formula.Length
                Dim c = formula(i)
                If c = """"c Then inQuotes = Not inQuotes
                If Not inQuotes Then
                    If c = "("c Then depth += 1
                    If c = ")"c AndAlso depth = 0 Then Exit Do
                    If c = ")"c Then depth -= 1
                    If c = ","c AndAlso depth = 0 Then args.Add(formula.Substring(start, i - start).Trim()) : start = i + 1
                End If
                i += 1
            Loop
            args.Add(formula.Substring(start, i - start).Trim())
            formula = formula.Substring(0, m.Index) & convert(args) & formula.Substring(Math.Min(i + 1, formula.Length))
            m = Regex.Match(formula, $"\b{funcName}\(", RegexOptions.IgnoreCase)
        End While
        Return formula
    End Function

    ''' <summary>in(x, a, b) gives x IN (a, b).</summary>
    Private Function ParseInFormula(formula As String) As String
        Return ReplaceFormulaCalls(formula, "in", Function(a) $"{a(0)} IN ({String.Join(", ", a.Skip(1))})")
    End Function

    ''' <summary>starts(x, "p") gives x LIKE "p%".</summary>
    Private Function ParseStartsFormula(formula As String) As String
        Return ReplaceFormulaCalls(formula, "starts", Function(a) $"{a(0)} LIKE {If(a(1).EndsWith(""""), a(1).Insert(a(1).Length - 1, "%"), a(1) & " + '%'")}")
    End Function

    ''' <summary>attrexists("ID") gives an EXISTS test on the component's attributes.</summary>
    Private Function ParseAttrExistsFormula(formula As String) As String
        Return ReplaceFormulaCalls(formula, "attrexists", Function(a) $"EXISTS (SELECT 1 FROM exact.ComponentAttr WHERE ComponentID=c.ID AND AttrID='{a(0).Trim(""""c)}')")
    End Function
#End Region

End Module
