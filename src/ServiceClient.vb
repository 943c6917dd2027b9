' Client for a remote deployment service that keeps a per-customer copy of programs, views,
' reports and framework files under the user's application data folder in DraroVo\<customer>. The
' service contract methods forward calls over the WCF channel. The Download methods fetch bytes
' through them; for zip payloads they clear the target folder and extract the archive after
' checking its entry paths. The IfNeeded methods compare the server's UpdateTime with the UTC
' last-write time of a local file, where a missing file counts as Date.MinValue, so anything
' absent is fetched. Option Compare Text makes the string comparisons here case-insensitive.
Option Compare Text

Imports System.CodeDom.Compiler
Imports System.IO
Imports Ionic.Zip

<GeneratedCode("System.ServiceModel", "3.0.0.0")>
Public Class ServiceClient
    Inherits System.ServiceModel.ClientBase(Of JalvoLia.IService)
    Implements JalvoLia.IService

    ''' <summary>
    ''' Backing field for GlobalDeployClient; stays Nothing until the property is first read.
    ''' </summary>
    Private Shared mServiceClient As ServiceClient

    ''' <summary>
    ''' Each service contract member forwards one call over the channel that ClientBase opens, so
    ''' communication failures reach the caller as exceptions.
    ''' </summary>
    Public Function UpdateTime(ByVal customerName As String, ByVal moduleName As String, ByVal itemName As String) As Date Implements IService.UpdateTime
        Return MyBase.Channel.UpdateTime(customerName, moduleName, itemName)
    End Function


    ''' <summary>
    ''' GetProgram, GetView and GetFramework return zip archives that the Download methods read with
    ''' ZipFile, while GetFile bytes are written to disk unchanged.
    ''' </summary>
    Public Function GetProgram(customerName As String, moduleName As String, programName As String) As Byte() Implements IService.GetProgram
        Return MyBase.Channel.GetProgram(customerName, moduleName, programName)
    End Function
    Public Function GetView(customerName As String, moduleName As String, viewName As String) As Byte() Implements IService.GetView
        Return MyBase.Channel.GetView(customerName, moduleName, viewName)
    End Function
    Public Function GetFramework(customerName As String) As Byte() Implements IService.GetFramework
        Return MyBase.Channel.GetFramework(customerName)
    End Function
    Public Function GetFile(customerName As String, filePath As String) As Byte() Implements IService.GetFile
        Return MyBase.Channel.GetFile(customerName, filePath)
    End Function

    ''' <summary>
    ''' The constructors pass straight to ClientBase, which takes the endpoint from configuration by
    ''' name or from the given binding and address; the parameterless one uses the default
    ''' configured endpoint.
    ''' </summary>
    Public Sub New()
        MyBase.New()
    End Sub
    Public Sub New(ByVal endpointConfigurationName As String)
        MyBase.New(endpointConfigurationName)
    End Sub
    Public Sub New(ByVal endpointConfigurationName As String, ByVal remoteAddress As String)
        MyBase.New(endpointConfigurationName, remoteAddress)
    End Sub
    Public Sub New(ByVal endpointConfigurationName As String, ByVal remoteAddress As System.ServiceModel.EndpointAddress)
        MyBase.New(endpointConfigurationName, remoteAddress)
    End Sub
    Public Sub New(ByVal binding As System.ServiceModel.Channels.Binding, ByVal remoteAddress As System.ServiceModel.EndpointAddress)
        MyBase.New(binding, remoteAddress)
    End Sub

    ''' <summary>
    ''' Creates one shared client with the default endpoint on first access and returns that same
    ''' instance afterwards.
    ''' </summary>
    Public Shared ReadOnly Property GlobalDeployClient As ServiceClient
        Get
            If mServiceClient Is Nothing Then
                mServiceClient = New ServiceClient()
            End If
            Return mServiceClient

        End Get
    End Property

    ''' <summary>
    ''' Returns without downloading when the local copy is at least as new as the server's. Example:
    ''' customer A, module M and program P unpack into AppData\DraroVo\A\M\Programs\P, replacing
    ''' that folder, and later checks read the time of bin\P.dll inside it. Errors are not caught
    ''' here.
    ''' </summary>
    Public Sub DownloadProgram(customerName As String, moduleName As String, programName As String)
        Dim localTime = LocalUpdateTime(customerName, moduleName, programName)
        Dim serverTime = UpdateTime(customerName, moduleName, programName)

        If localTime >= serverTime Then
            Return
        End If
        Dim data = GetProgram(customerName, moduleName, programName)

        ' The bytes are copied into a stream and rewound so ZipFile.Read starts at the archive's
        ' first byte.
        Using memoryStream As New MemoryStream()
            memoryStream.Write(data, 0, data.Length)
            memoryStream.Seek(0, SeekOrigin.Begin)

            Using zip As ZipFile = ZipFile.Read(memoryStream)
                Dim programFolder As String = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData)
                programFolder = Path.Combine(programFolder, String.Format("DraroVo\{0}\{1}\Programs\{2}", customerName, moduleName, programName))
                ' Deleting the old folder first keeps files that are absent from the new archive
                ' from lingering.
                ClearFolder(programFolder)

                ExtractInto(zip, programFolder)
            End Using
        End Using

    End Sub
    ''' <summary>
    ''' Any failure, including an unreachable server, is logged and swallowed, so callers carry on
    ''' with whatever local copy exists.
    ''' </summary>
    Public Sub DownloadProgramIfNeeded(ByVal customerName As String, ByVal moduleName As String, ByVal programName As String)
        Try
            Dim serverTime = UpdateTime(customerName, moduleName, programName)
            ' The three-argument LocalUpdateTime declares no return type, so its boxed Date is
            ' converted here.
            Dim localTime = CDate(LocalUpdateTime(customerName, moduleName, programName))

            If serverTime > localTime Then
                DownloadProgram(customerName, moduleName, programName)

            End If
        Catch ex As Exception
            ErrHandler.LogErr(ex)

        End Try

    End Sub


    ''' <summary>
    ''' Reports are single files, not archives: the local time comes from
    ''' DraroVo\&lt;customer&gt;\reports\&lt;name&gt;, and the file is fetched to that same relative
    ''' path.
    ''' </summary>
    Public Sub DownloadReportIfNeeded(ByVal customerName As String, ByVal reportName As String)
        Try
            Dim serverTime = UpdateTime(customerName, "reports", reportName)
            Dim localTime = CDate(LocalUpdateTime(customerName, "reports", reportName))

            If serverTime > localTime Then
                DownloadFile(customerName, "reports\" + reportName)

            End If
        Catch ex As Exception
            ErrHandler.LogErr(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Saves the bytes under the customer folder at the given relative path; for example, customer
    ''' A and reports\R give AppData\DraroVo\A\reports\R. Errors are logged, not thrown.
    ''' </summary>
    Public Sub DownloadFile(ByVal customerName As String, ByVal filePath As String)
        Try
            Dim data = GetFile(customerName, filePath)
            Dim localFileName As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), String.Format("DraroVo\{0}\", customerName), filePath)
            Dim fi As New FileInfo(localFileName)

            ' Creates any missing parent folders, without which WriteAllBytes would fail.
            fi.Directory.Create()
            File.WriteAllBytes(localFileName, data)
        Catch ex As Exception
            ErrHandler.LogErr(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Unlike DownloadProgram, this has no freshness check and always replaces the folder. Views
    ''' live in DraroVo\&lt;customer&gt;\&lt;module&gt;\&lt;view&gt;, with no Programs level.
    ''' </summary>
    Public Sub DownloadView(customerName As String, moduleName As String, viewName As String)
        Dim data = GetView(customerName, moduleName, viewName)

        Using memoryStream As New MemoryStream()
            memoryStream.Write(data, 0, data.Length)
            memoryStream.Seek(0, SeekOrigin.Begin)

            Using zip As ZipFile = ZipFile.Read(memoryStream)
                Dim viewFolder As String = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData)
                viewFolder = Path.Combine(viewFolder, String.Format("DraroVo\{0}\{1}\{2}", customerName, moduleName, viewName))
                ClearFolder(viewFolder)

                ExtractInto(zip, viewFolder)
            End Using
        End Using


    End Sub
    ''' <summary>
    ''' The local time comes from LocalUpdateTime, which checks the program dll path before the view
    ''' dll. A program with the same name in the same module therefore decides the result.
    ''' </summary>
    Public Sub DownloadViewIfNeed(ByVal customerName As String, ByVal moduleName As String, ByVal viewName As String)
        Try
            Dim serverTime = UpdateTime(customerName, moduleName, viewName)
            Dim localTime = CDate(LocalUpdateTime(customerName, moduleName, viewName))

            If serverTime > localTime Then
                DownloadView(customerName, moduleName, viewName)
            End If
        Catch ex As Exception
            ErrHandler.LogErr(ex)

        End Try

    End Sub


    ''' <summary>
    ''' Returns True when the server copy of a framework file is newer than the local one in
    ''' _FrameworkRK, and also when the check fails, so an error leads toward downloading.
    ''' </summary>
    Public Function CheckIfFileIsNeeded(customerName As String, fileName As String) As Boolean
        Dim localFileTime, serverFileTime As DateTime

        Try
            serverFileTime = UpdateTime(customerName, "_FrameworkRK", fileName)
            localFileTime = LocalUpdateTime(customerName, "_FrameworkRK\" + fileName)

            If serverFileTime > localFileTime Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            ' Placeholder {0} is the line break; a time not yet assigned when the error occurred
            ' shows as the default Date.
            ErrHandler.ShowErr(ex, String.Format("Customer: {1}{0}Local Time: {2}{0}Remote Time:{3}{0}File Name:{4}{0}Exception: {5}", vbCrLf, customerName, localFileTime, serverFileTime, fileName, ex.Message))
            Return True

        End Try


    End Function

    ''' <summary>
    ''' Makes the same check as CheckIfFileIsNeeded but downloads the newer file itself; errors are
    ''' shown to the user rather than only logged.
    ''' </summary>
    Public Sub DownloadFileIfNeeded(ByVal customerName As String, ByVal fileName As String)
        Dim serverFileTime, localFileTime As DateTime

        Try
            serverFileTime = UpdateTime(customerName, "_FrameworkRK", fileName)
            localFileTime = LocalUpdateTime(customerName, "_FrameworkRK\" + fileName)

            If serverFileTime > localFileTime Then
                DownloadFile(customerName, "_FrameworkRK\" + fileName)
            End If
        Catch ex As Exception
            ErrHandler.ShowErr(ex, String.Format("Customer: {1}{0}Local Time: {2}{0}Remote Time:{3}{0}File Name:{4}{0}Exception: {5}", vbCrLf, customerName, localFileTime, serverFileTime, fileName, ex.Message))
        End Try

    End Sub

    ''' <summary>
    ''' Time source for framework files at DraroVo\&lt;customer&gt;\&lt;itemName&gt;, where itemName
    ''' already carries the _FrameworkRK prefix. A missing file yields Date.MinValue, which any
    ''' later server time exceeds.
    ''' </summary>
    Private Function LocalUpdateTime(ByVal customerName As String, itemName As String) As Date
        Dim fileTime As Date

        Dim programFile As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), String.Format("DraroVo\{0}\{1}", customerName, itemName))
        If File.Exists(programFile) Then
            fileTime = File.GetLastWriteTimeUtc(programFile)
        Else
            fileTime = Date.MinValue
        End If

        Return fileTime
    End Function

    ''' <summary>
    ''' Replaces the customer's _FrameworkRK folder with the server's. Errors reach the caller.
    ''' </summary>
    Public Sub DownloadFramework(ByVal customerName As String)
        Dim data = GetFramework(customerName)

        ' Unlike the other download methods, the stream wraps the byte array directly and already
        ' starts at position 0.
        Using memoryStream As New MemoryStream(data)
            Using zip As ZipFile = ZipFile.Read(memoryStream)
                Dim frameworkFolder As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), String.Format("DraroVo\{0}\_FrameworkRK", customerName))
                ClearFolder(frameworkFolder)

                ExtractInto(zip, frameworkFolder)
            End Using
        End Using
    End Sub
    ''' <summary>
    ''' Checks every entry before extracting anything, so one entry outside the folder stops the
    ''' whole archive from being written.
    ''' </summary>
    Private Sub ExtractInto(ByVal zip As ZipFile, ByVal folder As String)
        ' The trailing separator makes the prefix test exact: with base C:\d\P\, an entry
        ' resolving to C:\d\PX\f does not match, though it would against C:\d\P.
        Dim baseFolder As String = Path.GetFullPath(folder).TrimEnd(Path.DirectorySeparatorChar) + Path.DirectorySeparatorChar
        For Each entry As ZipEntry In zip
            ' GetFullPath collapses .. segments, so an entry named ..\x resolves above the base
            ' and fails the test.
            Dim target As String = Path.GetFullPath(Path.Combine(baseFolder, entry.FileName))
            If Not target.StartsWith(baseFolder, StringComparison.OrdinalIgnoreCase) Then
                Throw New IOException("Zip entry lies outside of the target folder: " + entry.FileName)
            End If
        Next
        zip.ExtractAll(folder)
    End Sub
    ''' <summary>
    ''' Deletes recursively; a folder that does not exist is left alone.
    ''' </summary>
    Private Sub ClearFolder(ByVal folder As String)
        If IO.Directory.Exists(folder) Then
            IO.Directory.Delete(folder, True)
        End If
    End Sub
    ''' <summary>
    ''' Looks for a report file first, then a program's dll, then a view's dll. For example,
    ''' customer A, module M and item P give DraroVo\A\M\Programs\P\bin\P.dll.
    ''' </summary>
    Private Function LocalUpdateTime(customerName As String, moduleName As String, itemName As String)
        Dim fileTime As Date

        Dim dataFolder = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData)
        ' Option Compare Text makes this match any casing of reports. A missing report file falls
        ' through to the dll checks below rather than returning Date.MinValue at once.
        If moduleName = "reports" Then
            Dim reportFile As String = Path.Combine(dataFolder, String.Format("DraroVo\{0}\{1}\{2}", customerName, moduleName, itemName))
            If File.Exists(reportFile) Then
                fileTime = File.GetLastWriteTimeUtc(reportFile)
                Return fileTime
            End If
        End If
        ' {2} appears twice, so item P gives both the folder name and the dll name, as in
        ' P\bin\P.dll.
        Dim programFile As String = Path.Combine(dataFolder, String.Format("DraroVo\{0}\{1}\Programs\{2}\bin\{2}.dll", customerName, moduleName, itemName))
        Dim viewFile As String = Path.Combine(dataFolder, String.Format("DraroVo\{0}\{1}\{2}\bin\{2}.dll", customerName, moduleName, itemName))

        If File.Exists(programFile) Then
            fileTime = File.GetLastWriteTimeUtc(programFile)
        ElseIf File.Exists(viewFile) Then
            fileTime = File.GetLastWriteTimeUtc(viewFile)
        Else
            fileTime = Date.MinValue
        End If

        Return fileTime
    End Function
    ''' <summary>
    ''' Reads filePath as given, not under the application data folder, so a relative path resolves
    ''' against the current directory.
    ''' </summary>
    Private Function LocalFileUpdateTime(customerName As String, ByVal filePath As String) As Date
        Dim fileTime As Date

        If File.Exists(filePath) Then
            fileTime = File.GetLastWriteTimeUtc(filePath)
        Else
            fileTime = Date.MinValue
        End If

        Return fileTime
    End Function

    ''' <summary>
    ''' When the write fails, the current file is renamed to path.old, replacing any earlier .old,
    ''' and the write is retried once with trys set to 1. That retry's catch does not recurse again.
    ''' </summary>
    Private Sub TryWriteFile(path As String, data As Byte(), Optional ByVal trys As Integer = 0)

        Try
            File.WriteAllBytes(path, data)
        Catch ex As Exception
            File.Delete(path + ".old")
            File.Move(path, path + ".old")

            If trys = 0 Then
                TryWriteFile(path, data, trys + 1)
            End If
        End Try

    End Sub

End Class
