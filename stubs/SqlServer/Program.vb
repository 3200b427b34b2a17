' SqlServerStandIn: a stand-in for Microsoft SQL Server for this project's development and tests,
' keeping data in SQLite (Mono.Data.Sqlite). It speaks enough TDS 7.4 for Mono's System.Data.SqlClient.
' Usage: mono SqlServerStandIn.exe <port> <sqlite database file> <schema script>
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text.RegularExpressions
Imports System.Threading
Imports Mono.Data.Sqlite

Module Program
    Public Db As SqliteConnection
    Public ReadOnly DbLock As New Object()

    Function Main(args As String()) As Integer
        If args.Length < 3 Then
            Console.Error.WriteLine("usage: mono SqlServerStandIn.exe <port> <sqlite database file> <schema script>")
            Return 2
        End If
        Dim port = Integer.Parse(args(0))
        Dim isNew = Not File.Exists(args(1))
        Db = New SqliteConnection("Data Source=" & args(1))
        Db.Open()
        If isNew Then
            Try
                ' The schema script is T-SQL split into batches on lines that read GO.
                For Each batch In Regex.Split(File.ReadAllText(args(2)), "^\s*GO\s*$", RegexOptions.Multiline Or RegexOptions.IgnoreCase)
                    If batch.Trim() <> "" Then
                        Using cmd As New SqliteCommand(SqlText.Translate(batch), Db)
                            cmd.ExecuteNonQuery()
                        End Using
                    End If
                Next
            Catch
                Db.Close()
                File.Delete(args(1))
                Throw
            End Try
        End If
        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Console.WriteLine("listening on 127.0.0.1:" & port)
        Console.Out.Flush()
        Do
            Dim session As New TdsSession(listener.AcceptTcpClient())
            Dim t As New Thread(AddressOf session.Run)
            t.IsBackground = True
            t.Start()
        Loop
    End Function
End Module
