Imports System.IO
Imports System.Reflection
Imports System.Reflection.Emit
Imports System.Windows.Forms

''' <summary>
''' What the caller's programs were asked to do. The programs the tests build hand every DoAction
''' here; "edit_component" answers with the component's card, as the BOM program does.
''' </summary>
Public Module ProgramCalls
    Public ReadOnly Calls As New List(Of String)
    Public ReadOnly Cards As New List(Of Form)

    Public Function Record(program As String, action As String, args As Object()) As Object
        Calls.Add($"{program}.{action}({String.Join(", ", args.Select(Function(a) If(TypeOf a Is Date, CDate(a).ToString("yyyy-MM-dd"), CStr(a))))})")
        If action <> "edit_component" Then Return Nothing
        Dim card As New Form With {.Text = "Component " & CStr(args(0))}
        Cards.Add(card)
        Return card
    End Function
End Module

Public Class ProgramTests
    Implements IDisposable
    Private ReadOnly oldDir As String = Environment.CurrentDirectory

    ''' <summary>
    ''' The setting ViewsPath (tests/App.config) is relative: it resolves against the tests' own
    ''' folder, made the current directory here as a host starts in its own folder.
    ''' </summary>
    Public Sub New()
        Environment.CurrentDirectory = Path.GetDirectoryName(New Uri(GetType(ProgramTests).Assembly.CodeBase).LocalPath)
        EmitProgram("BOM", "ComponentDefinition")
        EmitProgram("Accounting", "CurrencyRateUpdater")
        EmitProgram("TechEquipment", "ElectricityData")
        ProgramCalls.Calls.Clear()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Environment.CurrentDirectory = oldDir
    End Sub

    Private Shared ReadOnly emitted As New HashSet(Of String)

    ''' <summary>Writes ViewsPath\module\Programs\program\bin\program.dll: a class implementing IRKbaseAction whose DoAction calls ProgramCalls.Record.</summary>
    Private Shared Sub EmitProgram(moduleName As String, program As String)
        If Not emitted.Add(program) Then Return
        Dim dir = Path.Combine(System.Configuration.ConfigurationManager.AppSettings("ViewsPath"), moduleName, "Programs", program, "bin")
        Directory.CreateDirectory(dir)
        Dim ab = AppDomain.CurrentDomain.DefineDynamicAssembly(New AssemblyName(program), AssemblyBuilderAccess.Save, dir)
        Dim tb = ab.DefineDynamicModule(program, program & ".dll").DefineType(program & ".Program", TypeAttributes.Public Or TypeAttributes.Class)
        tb.AddInterfaceImplementation(GetType(IRKbaseAction))
        tb.DefineDefaultConstructor(MethodAttributes.Public)
        Dim doAction = tb.DefineMethod("DoAction", MethodAttributes.Public Or MethodAttributes.Virtual Or MethodAttributes.Final Or MethodAttributes.HideBySig Or MethodAttributes.NewSlot,
                                       GetType(Object), {GetType(String), GetType(Object())})
        Dim il = doAction.GetILGenerator()
        il.Emit(OpCodes.Ldstr, program)
        il.Emit(OpCodes.Ldarg_1)
        il.Emit(OpCodes.Ldarg_2)
        il.Emit(OpCodes.Call, GetType(ProgramCalls).GetMethod("Record"))
        il.Emit(OpCodes.Ret)
        tb.DefineMethodOverride(doAction, GetType(IRKbaseAction).GetMethod("DoAction"))
        tb.CreateType()
        ab.Save(program & ".dll")
    End Sub

    <Fact>
    Public Sub ShowEntityOpensTheComponentCardFromTheBomProgram()
        SeededData.Seed()
        Try
            ' Without a type the database names it (Comp); with one it is taken as given; an unknown entity does nothing.
            Commands.ShowEntity("TST-C2")
            Commands.ShowEntity("TST-C3", "comp")
            Commands.ShowEntity("TST-NONE")
            Assert.Equal({"ComponentDefinition.edit_component(TST-C2)", "ComponentDefinition.edit_component(TST-C3)"}, ProgramCalls.Calls.ToArray())
            Assert.Equal({"Component TST-C2", "Component TST-C3"}, ProgramCalls.Cards.Select(Function(f) f.Text).ToArray())
            Assert.True(ProgramCalls.Cards.All(Function(f) f.Visible))
        Finally
            ProgramCalls.Cards.ForEach(Sub(f) f.Close())
            ProgramCalls.Cards.Clear()
        End Try

        ' Any other type is not implemented here: the error box tells so and the caller goes on.
        Dim text = ""
        Dialogs.Drive(Sub() Commands.ShowEntity("TST-C1", "Doc"), Sub(box) text = Dialogs.MessageText(box))
        ErrHandlerTests.Clean()
        Assert.Equal(CommonResManager.GetString("strError") & "CustCommon.UICommands.ShowEntity", text)
    End Sub

    <Fact>
    Public Sub DownloadsCallTheCallersPrograms()
        DownloadCurrencyRates()
        DownloadElectricityData()
        Dim d = Date.Today
        Assert.Equal({$"CurrencyRateUpdater.DownloadRates({d.AddDays(-2):yyyy-MM-dd})", $"CurrencyRateUpdater.DownloadRates({d.AddDays(-1):yyyy-MM-dd})",
                      $"CurrencyRateUpdater.DownloadRates({d:yyyy-MM-dd})", "ElectricityData.DownloadData()"}, ProgramCalls.Calls.ToArray())
    End Sub
End Class
