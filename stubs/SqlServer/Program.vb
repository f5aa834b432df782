' Stand-in for SQL Server, for running this project here: a TDS listener on 127.0.0.1 that keeps
' the data in one SQLite file. Settings: --port N (default 14330), --db FILE (default
' SqlServer.db), --schema FILE (T-SQL run when the database file is new; batches split at GO).
' It prints "listening on 127.0.0.1:PORT" once it accepts connections.
Module Program

    Sub Main(args As String())
        Dim port = 14330
        Dim schema As String = Nothing
        Database.Path = "SqlServer.db"
        For i = 0 To args.Length - 2
            Select Case args(i)
                Case "--port" : port = CInt(args(i + 1))
                Case "--db" : Database.Path = args(i + 1)
                Case "--schema" : schema = args(i + 1)
            End Select
        Next
        Database.RegisterFunctions()
        If Not File.Exists(Database.Path) AndAlso schema IsNot Nothing Then RunSchema(schema)

        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Console.WriteLine("listening on 127.0.0.1:" & port)
        Do
            Dim session As New TdsSession(listener.AcceptTcpClient())
            Dim t As New Thread(AddressOf session.Run)
            t.IsBackground = True
            t.Start()
        Loop
    End Sub

    ' Runs the schema on the new database file; on an error the file goes again and the program stops.
    Sub RunSchema(schema As String)
        Dim batches = Regex.Split(File.ReadAllText(schema), "^\s*GO\s*$", RegexOptions.Multiline Or RegexOptions.IgnoreCase)
        Dim err As String = Nothing
        Using conn = Database.Open()
            For Each b In batches
                Database.Execute(conn, b, New Dictionary(Of String, Object), err)
                If err IsNot Nothing Then Exit For
            Next
        End Using
        If err IsNot Nothing Then
            SQLiteConnection.ClearAllPools()
            File.Delete(Database.Path)
            Console.Error.WriteLine("schema failed: " & err)
            Environment.Exit(1)
        End If
    End Sub

End Module
