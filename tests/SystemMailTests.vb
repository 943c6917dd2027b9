Imports System.IO
Imports System.Net
Imports System.Net.Sockets

''' <summary>
''' Sends through a local SMTP server (Debian's python3-aiosmtpd, Mailbox handler) started on
''' 127.0.0.1 and reads what it delivered into its maildir.
''' </summary>
Public Class SystemMailTests
    ''' <summary>
    ''' This polls the maildir's new folder up to 100 times at 100 ms, about 10 s, and returns the
    ''' first message file's text, or an empty string if none arrived.
    ''' </summary>
    Private Shared Function Delivered(dir As String) As String
        Dim newDir = Path.Combine(dir, "new")
        For i = 1 To 100
            If Directory.Exists(newDir) AndAlso Directory.GetFiles(newDir).Length > 0 Then
                Return File.ReadAllText(Directory.GetFiles(newDir)(0))
            End If
            Threading.Thread.Sleep(100)
        Next
        Return ""
    End Function

    <Fact>
    Public Sub SystemMailReachesTheSmtpServerWithSettingsFromGlobalSettingsAndRegistry()
        ' Port 0 lets the OS pick a free port. The listener stops straight away so the SMTP server
        ' can bind to that port.
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim port = CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
        Dim box = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        ' aiosmtpd runs in the foreground (-n) on that port, and its Mailbox handler writes into
        ' box.
        Dim smtp = Process.Start(New ProcessStartInfo("/usr/bin/python3", String.Format("-m aiosmtpd -n -l 127.0.0.1:{0} -c aiosmtpd.handlers.Mailbox {1}", port, box)) With {.UseShellExecute = False})
        ' This is remembered so that the Preferences key is deleted afterwards only if this code
        ' created it.
        Dim prefsExisted = CommonRes.RegistryKeyExists("Preferences")
        Dim settings = New Dictionary(Of String, Object) From {{"SenderMail", "erp@example.test"}, {"SenderName", "ERP System"},
            {"SysSMTPServer", "127.0.0.1"}, {"Port", port}, {"SSL", False}, {"Account", ""}, {"Password", ""}}
        Try
            ' The loop waits up to about 10 s for the server to accept connections; a refused
            ' connect throws SocketException and the loop retries.
            For i = 1 To 100
                Try
                    Using c As New TcpClient("127.0.0.1", port)
                    End Using
                    Exit For
                Catch ex As SocketException
                    Threading.Thread.Sleep(100)
                End Try
            Next
            For Each kv In settings
                ' Add takes the value first and the name second, as its key.
                CommonRes.GlobalSettings.Add(kv.Value, kv.Key)
            Next
            ' The two recipients go in one comma-separated string.
            CommonRes.SendSystemMail("store@example.test,boss@example.test", "Stock low", "Item 42 is below minimum.")
            Dim msg = Delivered(box)
            Assert.Matches("(?m)^From: ""?ERP System""? <erp@example.test>", msg)
            Assert.Matches("(?m)^To: .*store@example.test.*boss@example.test", msg)
            ' X-RcptTo is written by the Mailbox handler from the envelope, so it shows that both
            ' addresses were sent.
            Assert.Matches("(?m)^X-RcptTo: store@example.test, boss@example.test", msg)
            Assert.Matches("(?m)^Subject: Stock low", msg)
            Assert.Contains("Item 42 is below minimum.", msg)

            ' The first message is deleted so that Delivered returns the second one.
            File.Delete(Directory.GetFiles(Path.Combine(box, "new"))(0))
            ' SendSystemMail2 takes its SMTP settings from these Preferences registry values.
            For Each kv In {"Account=clerk@example.test", "SMTPServer=127.0.0.1", "Port=" & port, "SSL=False", "ReqAuthentication=False"}
                CommonRes.SaveValueInRegistry("Preferences", kv.Split("="c)(0), kv.Split("="c)(1))
            Next
            CommonRes.SendSystemMail2("store@example.test", "Order 7", "Order 7 shipped.")
            msg = Delivered(box)
            ' The sender's name and address both come from Account.
            Assert.Matches("(?m)^From: ""?clerk@example.test""? <clerk@example.test>", msg)
            Assert.Matches("(?m)^X-RcptTo: store@example.test", msg)
            Assert.Matches("(?m)^Subject: Order 7", msg)
            Assert.Contains("Order 7 shipped.", msg)
        Finally
            ' Cleanup stops the server, removes the settings, deletes the key if it was new and
            ' removes the mailbox.
            If Not smtp.HasExited Then smtp.Kill()
            For Each kv In settings
                If CommonRes.GlobalSettings.Contains(kv.Key) Then CommonRes.GlobalSettings.Remove(kv.Key)
            Next
            If Not prefsExisted Then CommonRes.DeleteRegistryKey("", "Preferences")
            If Directory.Exists(box) Then Directory.Delete(box, True)
        End Try
    End Sub
End Class
