' SqlServer stand-in: NOT a real SQL Server. A small TDS server on 127.0.0.1 that stands in for
' Microsoft SQL Server in this project's example and tests. It speaks just enough of the TDS
' protocol for System.Data.SqlClient (no encryption, SQL login as sa) and hands the lightly
' translated T-SQL to SQLite (Microsoft.Data.Sqlite); every answer comes from SQLite.
' Each catalog is an in-memory SQLite database created at start from seed/<Catalog>/*.sql
' (SQLite dialect, run in ordinal file-name order), so every start begins with fresh data.
' It also takes integrated security (Kerberos, Integrated.vb) and answers the SQL Server Browser
' for instance PAYROLL (Browser.vb).
'
' Usage: SqlServer [--port 1433] [--password P] [--seed DIR] [--verbose]

Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports Microsoft.Data.Sqlite

Module Program
    Public Password As String = ""
    Public Verbose As Boolean
    ' One SQLite connection per catalog; sessions lock it while they run a request.
    Public ReadOnly Catalogs As New Dictionary(Of String, SqliteConnection)(StringComparer.OrdinalIgnoreCase)

    Function Main(args As String()) As Integer
        Dim port = 1433, seed As String = Nothing, i = 0
        While i < args.Length
            Select Case args(i)
                Case "--port" : i += 1 : port = CInt(args(i))
                Case "--password" : i += 1 : Password = args(i)
                Case "--seed" : i += 1 : seed = args(i)
                Case "--verbose" : Verbose = True
                Case Else
                    Console.Error.WriteLine("Usage: SqlServer [--port N] [--password P] [--seed DIR] [--verbose]")
                    Return 2
            End Select
            i += 1
        End While
        If seed Is Nothing Then seed = FindSeed()
        If seed Is Nothing OrElse Not Directory.Exists(seed) Then
            Console.Error.WriteLine("seed folder not found: " & seed)
            Return 1
        End If
        Try
            For Each folder In Directory.GetDirectories(seed).OrderBy(Function(d) d, StringComparer.Ordinal)
                LoadCatalog(Path.GetFileName(folder), Directory.GetFiles(folder, "*.sql"))
            Next
            If Not Catalogs.ContainsKey("master") Then LoadCatalog("master", {})
        Catch ex As Exception
            Console.Error.WriteLine("seeding failed: " & ex.Message)
            Return 1
        End Try

        Dim listener As New TcpListener(IPAddress.Loopback, port)
        Try
            listener.Start()
        Catch ex As SocketException
            Console.Error.WriteLine($"cannot listen on 127.0.0.1:{port}: {ex.Message}")
            Return 1
        End Try
        Console.WriteLine($"SqlServer stand-in listening on 127.0.0.1:{port}; catalogs: {String.Join(", ", Catalogs.Keys)}")
        Browser.Start(port)
        Dim spid = 50
        Do
            Dim client = listener.AcceptTcpClient()
            spid = If(spid >= 30000, 51, spid + 1)
            Dim session As New Session(client, spid)
            Dim t As New Thread(AddressOf session.Run) With {.IsBackground = True}
            t.Start()
        Loop
    End Function

    ' The seed folder beside the project source: the first ancestor of the executable holding one.
    Function FindSeed() As String
        Dim folder = New DirectoryInfo(AppContext.BaseDirectory)
        While folder IsNot Nothing
            If Directory.Exists(Path.Combine(folder.FullName, "seed")) Then Return Path.Combine(folder.FullName, "seed")
            folder = folder.Parent
        End While
        Return Nothing
    End Function

    Sub LoadCatalog(name As String, files As String())
        Dim db As New SqliteConnection("Data Source=:memory:")
        db.Open()
        Run(db, "ATTACH DATABASE ':memory:' AS sys; CREATE TABLE sys.tables (name nvarchar(128) COLLATE NOCASE, is_filetable bit);")
        For Each f In files.OrderBy(Function(p) Path.GetFileName(p), StringComparer.Ordinal)
            Try
                Run(db, File.ReadAllText(f))
            Catch ex As SqliteException
                Throw New Exception($"{f}: {ex.Message}", ex)
            End Try
        Next
        Catalogs(name) = db
    End Sub

    Sub Run(db As SqliteConnection, sql As String)
        Using cmd As New SqliteCommand(sql, db)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    Sub Log(text As String)
        Console.WriteLine($"{DateTime.Now:HH:mm:ss.fff} {text}")
    End Sub
End Module
