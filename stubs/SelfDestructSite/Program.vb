' Stand-in for the self-destruct message site (SystemSettings.SelfDestructURL), for running this
' project here: an HTTP listener on 127.0.0.1 that answers every POST with 200 and keeps its body
' as one file per message. Settings: --port N (default 8081), --dir FOLDER (default messages).
' It prints "listening on 127.0.0.1:PORT" once it accepts requests.
Module Program

    Sub Main(args As String())
        Dim port = 8081
        Dim folder = "messages"
        For i = 0 To args.Length - 2
            Select Case args(i)
                Case "--port" : port = CInt(args(i + 1))
                Case "--dir" : folder = args(i + 1)
            End Select
        Next
        Directory.CreateDirectory(folder)

        Dim listener As New HttpListener()
        listener.Prefixes.Add("http://127.0.0.1:" & port & "/")
        listener.Start()
        Console.WriteLine("listening on 127.0.0.1:" & port)
        Dim count = 0
        Do
            Dim context = listener.GetContext()
            If context.Request.HttpMethod = "POST" Then
                Dim text As String
                Using reader As New StreamReader(context.Request.InputStream, context.Request.ContentEncoding)
                    text = reader.ReadToEnd()
                End Using
                count += 1
                ' Written under a temporary name first, so that a reader never sees half a message.
                Dim name = Path.Combine(folder, DateTime.UtcNow.ToString("yyyyMMddHHmmssfff") & "-" & count & ".json")
                File.WriteAllText(name & ".tmp", text)
                File.Move(name & ".tmp", name)
                Console.WriteLine("POST " & context.Request.RawUrl & " -> " & name)
            End If
            context.Response.StatusCode = 200
            context.Response.Close()
        Loop
    End Sub

End Module
