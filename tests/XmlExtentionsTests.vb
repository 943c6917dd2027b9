Imports System.Reflection
Imports System.Reflection.Emit
Imports JalvoLia.XML

Public Class XmlExtentionsTests
    <Fact>
    Public Sub ReadsLiteralAttributeValues()
        Dim el = XElement.Parse("<Column Title=""Total"" Width=""1 234,5"" Rows=""42"" Bad=""abc"" Bold=""true"" From=""2024-03-15""/>")
        Assert.Equal("Total", el.GetString("Title"))
        Assert.Equal("none", el.GetString("Missing", "none"))
        ' "1 234,5" is read with a space as group separator and a comma as decimal point.
        Assert.Equal(1234.5, el.GetDouble("Width"))
        Assert.Equal(42, el.GetInt("Rows"))
        ' GetInt gives 0 for non-numeric text even with 5 as default, while GetDouble on the same
        ' text gives the default (see below).
        Assert.Equal(0, el.GetInt("Bad", 5))
        Assert.True(el.GetBool("Bold"))
        Assert.Equal(New Date(2024, 3, 15), el.GetDate("From"))
        Dim rows As Object = Nothing, width As Object = Nothing
        ' The holders start as Nothing and are filled with a value object whose Value is read
        ' late-bound.
        el.SetInt("Rows", rows)
        el.SetDouble("Width", width)
        Assert.Equal(42, rows.Value)
        Assert.Equal(1234.5, width.Value)
        ' A missing attribute gives the default, also to a holder that is still Nothing.
        Dim typed As XmlAttributeValue(Of String) = Nothing, loose As Object = Nothing
        el.SetString("Missing", typed, "none")
        el.SetString("Missing", loose, "none")
        Assert.Equal("none|none", typed.Value & "|" & loose.Value)
        ' Signs and exponents read back; text that is no number gives the default.
        Dim signed = XElement.Parse("<Column Low=""-2"" Tiny=""1E-05""/>")
        Assert.Equal({-2, 0.00001, 5}, {signed.GetDouble("Low"), signed.GetDouble("Tiny"), el.GetDouble("Bad", 5)})
        Dim written As New XElement("Column")
        written.AddAttribute("Title", "Total")
        ' The empty string, zero and 0.000005 produce no attributes in the expected text, which
        ' keeps Title and Width in insertion order.
        written.AddAttribute("Empty", "")
        written.AddAttribute("Zero", 0)
        written.AddAttribute("Tiny", 0.000005)
        written.AddAttribute("Width", 2.5)
        Assert.Equal("<Column Title=""Total"" Width=""2.5"" />", written.ToString())
    End Sub

    ' The "=" values name methods of the caller's own assemblies, found next to its entry
    ' assembly: a program (Host.exe with Report.Formulas) and a library beside it (Tools.dll).
    ' Both are emitted here and the program is run in its own application domain.
    <Fact>
    Public Sub ResolvesFormulasFromCallerAssemblies()
        ' A unique temporary folder keeps parallel or repeated runs from clashing over the emitted
        ' files.
        Dim dir = IO.Path.Combine(IO.Path.GetTempPath(), "xmlext" & Guid.NewGuid.ToString("N"))
        IO.Directory.CreateDirectory(dir)
        EmitAssembly(dir, "Tools", "Tools.Fmt", False)
        ' Tools is written first so Host.exe sits beside an existing library when resolution runs.
        EmitAssembly(dir, "Host", "Report.Formulas", True)
        ' The new domain shares the test's base folder so this test assembly and the library load
        ' there.
        Dim domain = AppDomain.CreateDomain("caller", Nothing, New AppDomainSetup With {.ApplicationBase = AppDomain.CurrentDomain.BaseDirectory})
        Try
            ' Running Host.exe makes it that domain's entry assembly, whose folder the formulas
            ' are searched in.
            domain.ExecuteAssembly(IO.Path.Combine(dir, "Host.exe"))
            ' ReadFormulas runs inside the other domain and hands back its result only as a string
            ' through SetData, read here with GetData.
            domain.DoCallBack(AddressOf ReadFormulas)
            Assert.Equal("2.5|From Tools|From Host|2.5|Attribute Value: Assembly 'Missing' not found!|Attribute Value: Method 'Nope' not found in type 'Tools.Fmt'!", domain.GetData("result"))
        Finally
            ' The domain is unloaded before the folder is deleted because the assemblies it loaded
            ' come from that folder.
            AppDomain.Unload(domain)
            IO.Directory.Delete(dir, True)
        End Try
    End Sub

    Private Shared Sub ReadFormulas()
        ' Full paths name assembly, type and method; "=title" and "=Rate" give only a method and
        ' are expected to resolve in Host's Report.Formulas, with "title" matching Title despite
        ' its case.
        Dim el = XElement.Parse("<Column Width=""=Tools.Fmt.Rate"" Title=""=Tools.Fmt.Title"" Label=""=title"" Rate=""=Rate"" A=""=Missing.X.Y"" B=""=Tools.Fmt.Nope""/>")
        Dim res As New List(Of String)
        res.Add(el.GetDouble("Width"))
        Dim title As XmlAttributeValue(Of String) = Nothing
        el.SetString("Title", title)
        res.Add(title.Value)
        res.Add(el.GetString("Label"))
        res.Add(el.GetDouble("Rate"))
        ' Both names are expected to throw: A names an absent assembly, B an absent method of an
        ' existing type.
        For Each name In {"A", "B"}
            Try
                el.GetString(name)
            Catch ex As Exception
                res.Add(ex.Message)
            End Try
        Next
        AppDomain.CurrentDomain.SetData("result", String.Join("|", res))
    End Sub

    ' Type typeName with Shared Rate() As Double = 2.5 and Title() As String = "From <asm>".
    Private Shared Sub EmitAssembly(dir As String, asmName As String, typeName As String, isExe As Boolean)
        Dim fileName = asmName & If(isExe, ".exe", ".dll")
        ' Save access lets the built assembly be written to dir as a file instead of living only
        ' in memory.
        Dim ab = AppDomain.CurrentDomain.DefineDynamicAssembly(New AssemblyName(asmName), AssemblyBuilderAccess.Save, dir)
        ' The module's file name equals the assembly's, so the whole assembly is one file.
        Dim tb = ab.DefineDynamicModule(asmName, fileName).DefineType(typeName, TypeAttributes.Public)
        Dim attrs = MethodAttributes.Public Or MethodAttributes.Static
        Dim il = tb.DefineMethod("Rate", attrs, GetType(Double), Type.EmptyTypes).GetILGenerator()
        il.Emit(OpCodes.Ldc_R8, 2.5)
        il.Emit(OpCodes.Ret)
        il = tb.DefineMethod("Title", attrs, GetType(String), Type.EmptyTypes).GetILGenerator()
        il.Emit(OpCodes.Ldstr, "From " & asmName)
        il.Emit(OpCodes.Ret)
        If isExe Then
            ' ExecuteAssembly needs an entry point, so the program gets an empty Main.
            Dim main = tb.DefineMethod("Main", attrs, GetType(Void), Type.EmptyTypes)
            main.GetILGenerator().Emit(OpCodes.Ret)
            ab.SetEntryPoint(main)
        End If
        ' The type must be created before Save writes the assembly.
        tb.CreateType()
        ab.Save(fileName)
    End Sub
End Class
