' A stand-in for SQL Server for this project's runs and tests.
' This file: the command line and the TCP listener (one thread per client connection).
'   SqlServerStandIn.exe [--port 42396] [--data ./sqldata] [--schema src/Database/cs5.sql] [--root DIR] [--var NAME=VALUE]... [--quiet]
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Public Module Program
    Private _quiet As Boolean
    Private ReadOnly _logLock As New Object()

    Public Sub Log(msg As String)
        If _quiet Then Return
        SyncLock _logLock
            Console.WriteLine(DateTime.Now.ToString("HH:mm:ss.fff") & " " & msg)
        End SyncLock
    End Sub

    Public Function Main(args As String()) As Integer
        Dim port = 42396
        Dim dataDir = "sqldata"
        Dim schema = "src/Database/cs5.sql"
        Dim root As String = Nothing
        Dim vars As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Dim i = 0
        While i < args.Length
            Select Case args(i)
                Case "--port" : i += 1 : port = Integer.Parse(args(i))
                Case "--data" : i += 1 : dataDir = args(i)
                Case "--schema" : i += 1 : schema = args(i)
                Case "--root" : i += 1 : root = IO.Path.GetFullPath(args(i))
                Case "--var" : i += 1 : vars(args(i).Split("="c)(0)) = args(i).Substring(args(i).IndexOf("="c) + 1)
                Case "--quiet" : _quiet = True
                Case Else
                    Console.Error.WriteLine("usage: SqlServerStandIn.exe [--port N] [--data DIR] [--schema FILE] [--root DIR] [--var NAME=VALUE]... [--quiet]")
                    Return 2
            End Select
            i += 1
        End While
        Dim engine As New Engine(dataDir, schema, root, vars)
        ' Only plain TCP on one port is served, with no named pipes, shared memory or Browser
        ' lookup of instance names, all of which SQL Server offers.
        Dim listener As New TcpListener(IPAddress.Any, port)
        listener.Server.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, True)
        listener.Start()
        Console.WriteLine("SQL Server stand-in listening on port " & port & ", data in " & engine.DataDir)
        Do
            Dim client = listener.AcceptTcpClient()
            Dim t As New Thread(Sub() Call New TdsSession(client, engine).Run()) With {.IsBackground = True}
            t.Start()
        Loop
    End Function
End Module
