' Stand-in for SQL Server and the registrar's stored procedures: not SQL Server. It speaks as much
' TDS as Mono's SqlClient needs (pre-login without encryption, login, RPC calls of stored
' procedures) and answers each procedure from a small in-memory store seeded from Seed.xml.
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Module Program
    ' Usage: SqlServer.exe <port> <seed file>. Listens on 127.0.0.1 until it is ended.
    Sub Main(ByVal args As String())
        Store.Load(args(1))
        Dim listener As New TcpListener(IPAddress.Loopback, Integer.Parse(args(0)))
        listener.Start()
        Log("listening on 127.0.0.1:" & args(0))
        Do
            Dim client = listener.AcceptTcpClient()
            Dim session As New TdsSession(client)
            Dim worker As New Thread(AddressOf session.Run) With {.IsBackground = True}
            worker.Start()
        Loop
    End Sub

    Private ReadOnly LogLock As New Object

    ' Writes a line to standard output, which the start script keeps as the stand-in's log.
    Sub Log(ByVal line As String)
        SyncLock LogLock
            Console.WriteLine(Date.Now.ToString("yyyy-MM-dd HH:mm:ss") & " " & line)
            Console.Out.Flush()
        End SyncLock
    End Sub
End Module
