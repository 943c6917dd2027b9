' Stands in for SQL Server for tests/examples: a TDS server on 127.0.0.1 that keeps each database in SQLite.
' Usage: SqlServer --port N --data DIR [--schema FILE]
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Module Program
    Function Main(args As String()) As Integer
        Dim port = 1433, data = "data", schema = ""
        For i = 0 To args.Length - 2
            Select Case args(i)
                Case "--port" : port = CInt(args(i + 1))
                Case "--data" : data = args(i + 1)
                Case "--schema" : schema = IO.Path.GetFullPath(args(i + 1))
            End Select
        Next
        IO.Directory.CreateDirectory(data)
        data = IO.Path.GetFullPath(data)
        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Console.WriteLine($"listening on 127.0.0.1:{CType(listener.LocalEndpoint, IPEndPoint).Port}")
        Console.Out.Flush()
        Do
            Dim s = listener.AcceptSocket()
            s.NoDelay = True
            Dim t As New Thread(AddressOf New Session(s, data, schema).Run) With {.IsBackground = True}
            t.Start()
        Loop
    End Function
End Module
