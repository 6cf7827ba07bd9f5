' Stand-in for SQL Server, which can't be had on this machine (stubs/, named in the README).
' It listens on 127.0.0.1 and speaks as much of TDS as System.Data.SqlClient uses: PRELOGIN (no
' encryption), LOGIN7, SQL batches and sp_executesql RPC calls. Each statement, with its
' parameters, is run by SQLite (Mono.Data.Sqlite) on the database file given on the command line.
'
' Usage: mono SqlServerStub.exe PORT DATABASE-FILE
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Module Program

    Function Main(ByVal args() As String) As Integer
        If args.Length <> 2 Then
            Console.Error.WriteLine("usage: SqlServerStub.exe PORT DATABASE-FILE")
            Return 2
        End If

        Dim listener As New TcpListener(IPAddress.Loopback, Integer.Parse(args(0)))
        listener.Start()
        Console.WriteLine("SQL Server stand-in listening on 127.0.0.1:{0}, database {1}", args(0), args(1))

        Do
            Dim session As New TdsSession(listener.AcceptTcpClient(), args(1))
            Dim worker As New Thread(AddressOf session.Run)
            worker.IsBackground = True
            worker.Start()
        Loop
    End Function

End Module
