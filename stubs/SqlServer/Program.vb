' Stand-in for Microsoft SQL Server, which cannot be had on these machines: it listens on
' 127.0.0.1 on the port it is given, speaks as much TDS as SqlClient needs for MyDBTools' jobs,
' and hands every statement to one SQLite database file, which does the real work.
'
' Usage: mono SqlServerStandIn.exe <port> <sqlite database file>
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Module Program
    Sub Main(args As String())
        Dim port As Integer = Integer.Parse(args(0))
        Dim databaseFile As String = args(1)
        Using db As New SQLiteConnection("Data Source=" & databaseFile)
            db.Open()
            ' Readers on other connections see the last committed data while one writes.
            Using cm As New SQLiteCommand("PRAGMA journal_mode=WAL", db)
                cm.ExecuteNonQuery()
            End Using
        End Using
        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Console.WriteLine("SQL Server stand-in on 127.0.0.1:" & port & ", SQLite file " & databaseFile)
        Do
            Dim session As New TdsSession(listener.AcceptTcpClient(), databaseFile)
            Dim worker As New Thread(AddressOf session.Run)
            worker.IsBackground = True
            worker.Start()
        Loop
    End Sub
End Module
