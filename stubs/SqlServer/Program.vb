' Stands in for SQL Server: a TDS 7.4 listener on 127.0.0.1 that runs the statements on a SQLite file.
' Usage: SqlServer [--port N] [--db FILE] [--schema FILE] [--trace]
'   (or the variables SQLSERVER_PORT, SQLSERVER_DB, SQLSERVER_SCHEMA, SQLSERVER_TRACE=1).
' The database file is made from the T-SQL schema script when it does not exist.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Module Program
    Function Main(args As String()) As Integer
        Dim port = Integer.Parse(Setting(args, "port", "1433"))
        Dim db = Path.GetFullPath(Setting(args, "db", "LorleNo.db"))
        Dim schema = Setting(args, "schema", Path.Combine("db", "LorleNo.sql"))
        Session.Trace = args.Contains("--trace") OrElse Environment.GetEnvironmentVariable("SQLSERVER_TRACE") = "1"
        Try
            If Not File.Exists(db) Then
                Directory.CreateDirectory(Path.GetDirectoryName(db))
                Engine.CreateDatabase(db, schema)
                Console.WriteLine("Created " & db & " from " & schema)
            End If
        Catch ex As Exception
            Console.Error.WriteLine("Cannot create " & db & " from " & schema & ": " & ex.Message)
            Return 1
        End Try
        Session.DbPath = db
        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Console.WriteLine("SQL Server stand-in listening on 127.0.0.1:" & port & ", database " & db)
        Do
            Dim client = listener.AcceptTcpClient()
            client.NoDelay = True
            Dim t As New Thread(AddressOf New Session(client).Run) With {.IsBackground = True}
            t.Start()
        Loop
    End Function

    ''' <summary>--name value on the command line, else SQLSERVER_NAME in the environment, else the default.</summary>
    Private Function Setting(args As String(), name As String, def As String) As String
        Dim i = Array.IndexOf(args, "--" & name)
        If i >= 0 AndAlso i + 1 < args.Length Then Return args(i + 1)
        Dim env = Environment.GetEnvironmentVariable("SQLSERVER_" & name.ToUpperInvariant())
        Return If(String.IsNullOrEmpty(env), def, env)
    End Function
End Module
