' Writes error and diagnostic records to err.log in the application's startup folder, and shows
' error messages to the user. The shared constructor runs once before first use. It rotates the
' log and reads the debug switch into logMessages, which LogMsg checks and LogErr ignores. ShowErr
' can log through LogErr, and both logging methods build one XML-like record and pass it to
' WriteInLogFile, which appends it. Each step that touches files or settings swallows its
' exceptions, so logging never throws into the caller.
Imports System.Windows.Forms
Imports System.IO
Imports System.Text

Public Class ErrHandler
    ''' <summary>
    ''' Gives 17 digits in local time, down to milliseconds, so entries sort correctly as plain
    ''' text.
    ''' </summary>
    Const TIMESTAMP_FORMAT As String = "yyyyMMddHHmmssfff"
    Const STR_LOGFILE As String = "err.log"
    Const STR_BAKFILE As String = "err.bak"

    ''' <summary>
    ''' Stays False unless the "log_debug_info" setting exists and converts to True; any failure in
    ''' the shared constructor also leaves it False.
    ''' </summary>
    Private Shared logMessages As Boolean = False

    Shared Sub New()
        Try
            ' Проверяем, не слишком ли велик файл протокола,
            ' если слишком, делаем бакап и начинаем заново.
            Dim currentLogFile As New System.IO.FileInfo(Application.StartupPath + "\" + STR_LOGFILE)
            Dim currentBakFile As New System.IO.FileInfo(Application.StartupPath + "\" + STR_BAKFILE)
            ' 1024 ^ 2 is 1,048,576 bytes, so a log over 1 MiB is moved to err.bak. The old backup
            ' is deleted first because MoveTo fails when the target exists, which keeps at most
            ' one backup.
            If currentLogFile.Exists AndAlso currentLogFile.Length > 1024 ^ 2 Then
                If currentBakFile.Exists Then
                    currentBakFile.Delete()
                End If
                currentLogFile.MoveTo(Application.StartupPath + "\" + STR_BAKFILE)
            End If

            If CommonRes.GlobalSettings.Contains("log_debug_info") Then
                logMessages = CType(CommonRes.GlobalSettings("log_debug_info"), Boolean)
            End If

        Catch ex2 As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Показ сообщения об ошибке, в том числе и Exception'ов
    ''' </summary>
    Public Shared Sub ShowErr(ByVal ex As Exception, Optional ByVal errMsg As String = "")
        ShowErr(ex, errMsg, True)
    End Sub

    ''' <summary>
    ''' When errMsg is empty, the text is the "strError" resource followed by ex.Message, so ex must
    ''' not be Nothing in that case. The record is written before the modal box appears, so it is
    ''' saved even while the box stays open.
    ''' </summary>
    Public Shared Sub ShowErr(ByVal ex As Exception, ByVal errMsg As String, ByVal log As Boolean)
        Dim msg As String = errMsg

        If String.IsNullOrEmpty(errMsg) Then
            msg = CommonRes.CommonResManager.GetString("strError") + ex.Message
        End If

        If log Then
            LogErr(ex)
        End If

        MessageBox.Show(msg, "DraroVo", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
    End Sub


    ''' <summary>
    ''' Builds a record with Timestamp, WinUser, Computer and AppVer attributes, adding AppUser and
    ''' DB only when those objects exist. It then lists the type, message, source and stack trace of
    ''' the exception and of each inner exception, outermost first.
    ''' </summary>
    Public Shared Sub LogErr(ByVal ex As Exception)
        Dim sb As New System.Text.StringBuilder

        Try
            sb.AppendLine()
            sb.Append("<Error ")
            sb.Append("Timestamp=""")
            sb.Append(DateTime.Now.ToString(TIMESTAMP_FORMAT))

            If Not CommonRes.CurrentUser Is Nothing Then
                ' Each piece closes the previous attribute's quote and opens the next one, so
                ' optional attributes can be skipped without breaking the quoting; the final """
                ' >" closes the last one.
                sb.Append(""" AppUser=""")
                sb.Append(CommonRes.CurrentUser.UserName)
            End If

            sb.Append(""" WinUser=""")
            sb.Append(My.User.Name)

            sb.Append(""" Computer=""")
            sb.Append(My.Computer.Name)

            sb.Append(""" AppVer=""")
            sb.Append(My.Application.Info.Version.ToString())

            If Not CommonRes.DataConnection Is Nothing Then
                sb.Append(""" DB=""")
                sb.Append(CommonRes.DataConnection.Database)
            End If

            sb.Append(""" >")

            Dim err As Exception = ex

            While Not err Is Nothing
                sb.AppendLine()
                sb.AppendLine(err.GetType().ToString())
                sb.AppendLine(err.Message)
                sb.AppendLine(err.Source)
                sb.AppendLine(err.StackTrace)
                err = err.InnerException
            End While

            sb.AppendLine("</Error>")

            WriteInLogFile(sb)
        Catch ex2 As Exception
        End Try
    End Sub

    Public Shared Sub LogMsg(ByVal msg As String, Optional ByVal tag As String = "")
        ' Messages are dropped unless the setting enabled them at start-up. The Tag attribute is
        ' always written, and is empty when no tag is given.
        If Not logMessages Then
            Return
        End If

        Try
            Dim sb As New System.Text.StringBuilder

            sb.AppendLine()
            sb.Append("<Msg ")
            sb.Append("Timestamp=""")
            sb.Append(DateTime.Now.ToString(TIMESTAMP_FORMAT))
            If Not CommonRes.CurrentUser Is Nothing Then
                sb.Append(""" AppUser=""")
                sb.Append(CommonRes.CurrentUser.UserName)
            End If
            sb.Append(""" WinUser=""")
            sb.Append(My.User.Name)
            sb.Append(""" Computer=""")
            sb.Append(My.Computer.Name)
            sb.Append(""" AppVer=""")
            sb.Append(My.Application.Info.Version.ToString())
            If Not CommonRes.DataConnection Is Nothing Then
                sb.Append(""" DB=""")
                sb.Append(CommonRes.DataConnection.Database)
            End If
            sb.Append(""" Tag=""")
            sb.Append(tag + """ >")
            sb.AppendLine()

            sb.AppendLine(msg)
            sb.AppendLine("</Msg>")

            WriteInLogFile(sb)
        Catch ex2 As Exception
        End Try
    End Sub

    Private Shared Sub WriteInLogFile(ByVal sb As StringBuilder)
        Dim fs As FileStream
        Dim writer As StreamWriter

        Try
            ' FileMode.Append creates the file when it is missing and writes at its end. The
            ' writer is closed before the stream so its buffer is flushed, and write errors are
            ' swallowed.
            fs = New FileStream(Application.StartupPath + "\" + STR_LOGFILE, FileMode.Append)
            writer = New StreamWriter(fs)
            writer.Write(sb.ToString())
        Catch ex2 As Exception
        Finally
            If Not writer Is Nothing Then
                writer.Close()
            End If

            If Not fs Is Nothing Then
                fs.Close()
            End If
        End Try
    End Sub
End Class
