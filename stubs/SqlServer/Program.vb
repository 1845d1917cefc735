' Stand-in for SQL Server, which can't be had here. It listens on 127.0.0.1 at the port that
' the service's constr names, speaks as much TDS (MS-TDS) as NLSData's calls need, and hands the
' SQL itself on to SQLite in a database file that it makes from NLS.sqlite.sql, the SQLite mirror
' of src/Database/NLS.sql. Usage: SqlServer [port (1433)] [database file (nls.db)]; stop it with
' SIGTERM or Ctrl+C.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports Microsoft.Data.Sqlite

Module Program

    Sub Main(args As String())
        Dim port As Integer = If(args.Length > 0, CInt(args(0)), 1433)
        Dim dbPath As String = If(args.Length > 1, args(1), "nls.db")
        Dim connectionString As String = New SqliteConnectionStringBuilder With {.DataSource = dbPath}.ToString()

        If Not File.Exists(dbPath) Then
            Using con As New SqliteConnection(connectionString)
                con.Open()
                Using cmd = con.CreateCommand()
                    cmd.CommandText = File.ReadAllText(Path.Combine(AppContext.BaseDirectory, "NLS.sqlite.sql"))
                    cmd.ExecuteNonQuery()
                End Using
            End Using
        End If

        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Console.WriteLine("Listening on 127.0.0.1:" & port & ", database " & Path.GetFullPath(dbPath))
        Do
            Dim session As New TdsSession(listener.AcceptTcpClient(), connectionString)
            Dim worker As New Thread(AddressOf session.Run) With {.IsBackground = True}
            worker.Start()
        Loop
    End Sub

End Module
