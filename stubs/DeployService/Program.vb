' Stand-in for the vendor's deploy server: hosts the IService contract (src/IService.vb) over
' basicHttpBinding on 127.0.0.1 and serves a folder laid out as the client's DraroVo folder:
'   ROOT\{customer}\{module}\Programs\{program}\...   (GetProgram: zip of the folder)
'   ROOT\{customer}\{module}\{view}\...                (GetView: zip of the folder)
'   ROOT\{customer}\reports\{report}, ROOT\{customer}\_FrameworkRK\{file}   (GetFile)
'   ROOT\{customer}\_FrameworkRK\...                   (GetFramework: zip of the folder)
' Usage: mono DeployService.exe --port N --root DIR
Imports System.IO
Imports System.ServiceModel
Imports Ionic.Zip

<ServiceBehavior(InstanceContextMode:=InstanceContextMode.Single, IncludeExceptionDetailInFaults:=True)>
Public Class FolderService
    Implements IService

    Private ReadOnly root As String

    Public Sub New(root As String)
        Me.root = root
    End Sub

    ''' <summary>
    ''' UTC write time of the file the client compares with its own copy: bin\{item}.dll of a
    ''' program or view folder (GetProgram/GetView), or the file itself for GetFile (module
    ''' "reports" or "_FrameworkRK"). Cut to the microsecond: under Mono the client's extracted dll
    ''' keeps the zipped time only that far and must not look older than this.
    ''' </summary>
    Public Function UpdateTime(customerName As String, moduleName As String, itemName As String) As Date Implements IService.UpdateTime
        Dim item = ItemPath(customerName, moduleName, "Programs", itemName)
        If Not Directory.Exists(item) Then item = ItemPath(customerName, moduleName, itemName)
        If Directory.Exists(item) Then item = Path.Combine(item, "bin", itemName & ".dll")
        If Not File.Exists(item) Then Throw New FileNotFoundException("No such item: " + item)
        Return Microseconds(File.GetLastWriteTimeUtc(item))
    End Function

    Private Shared Function Microseconds(t As Date) As Date
        Return New Date(t.Ticks - t.Ticks Mod 10, DateTimeKind.Utc)
    End Function

    Public Function GetProgram(customerName As String, moduleName As String, programName As String) As Byte() Implements IService.GetProgram
        Return ZipFolder(ItemPath(customerName, moduleName, "Programs", programName))
    End Function

    Public Function GetView(customerName As String, moduleName As String, viewName As String) As Byte() Implements IService.GetView
        Return ZipFolder(ItemPath(customerName, moduleName, viewName))
    End Function

    Public Function GetFramework(customerName As String) As Byte() Implements IService.GetFramework
        Return ZipFolder(ItemPath(customerName, "_FrameworkRK"))
    End Function

    ''' <summary>
    ''' filePath is relative to the customer folder and comes with backslashes (e.g. reports\x.rpt).
    ''' </summary>
    Public Function GetFile(customerName As String, filePath As String) As Byte() Implements IService.GetFile
        Return File.ReadAllBytes(ItemPath(customerName, filePath))
    End Function

    Private Function ItemPath(customerName As String, ParamArray parts As String()) As String
        Dim result = Path.Combine(root, customerName)
        For Each part In parts
            result = Path.Combine(result, part.Replace("\"c, Path.DirectorySeparatorChar))
        Next
        Return result
    End Function

    ''' <summary>
    ''' Entries are relative to the folder (bin/x.dll) and keep the files' write times, so the
    ''' client's extracted dll gets the time UpdateTime reports.
    ''' </summary>
    Private Function ZipFolder(folder As String) As Byte()
        If Not Directory.Exists(folder) Then Throw New DirectoryNotFoundException("No such folder: " + folder)
        Using zip As New ZipFile(), ms As New MemoryStream()
            zip.AddDirectory(folder)
            zip.Save(ms)
            Return ms.ToArray()
        End Using
    End Function
End Class

Module Program
    Function Main(args As String()) As Integer
        Dim port = 0, root As String = Nothing
        For i = 0 To args.Length - 2
            If args(i) = "--port" Then port = CInt(args(i + 1))
            If args(i) = "--root" Then root = Path.GetFullPath(args(i + 1))
        Next
        If port = 0 OrElse root Is Nothing Then
            Console.Error.WriteLine("usage: DeployService.exe --port N --root DIR")
            Return 2
        End If

        ' Zips of a few MB travel whole in one message.
        Dim binding As New BasicHttpBinding() With {.MaxReceivedMessageSize = 64 * 1024 * 1024, .MaxBufferSize = 64 * 1024 * 1024}
        binding.ReaderQuotas.MaxArrayLength = 64 * 1024 * 1024
        binding.ReaderQuotas.MaxStringContentLength = 64 * 1024 * 1024

        Dim address = String.Format("http://127.0.0.1:{0}/", port)
        Dim host As New ServiceHost(New FolderService(root))
        host.AddServiceEndpoint(GetType(IService), binding, address)
        host.Open()
        Console.WriteLine("listening on {0} serving {1}", address, root)
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
        Return 0
    End Function
End Module
