' Stand-in for the pwned-passwords range service (https://api.pwnedpasswords.com/range/{prefix}) that
' report 35 asks, for running this project here: an HTTP proxy on 127.0.0.1 (SystemSettings.ProxyServer)
' that answers CONNECT api.pwnedpasswords.com:443, serves TLS on that connection with the given
' certificate and answers GET /range/{prefix} with a line SUFFIX:COUNT for each password of the list
' (lines PASSWORD:COUNT) whose SHA-1 starts with the prefix. Settings: --port N (default 8082),
' --cert FILE (PKCS#12), --password TEXT (the file's), --list FILE (default passwords.txt).
' It prints "listening on 127.0.0.1:PORT" once it accepts connections.
Module Program

    Sub Main(args As String())
        Dim port = 8082
        Dim certFile = "", certPassword = "", list = "passwords.txt"
        For i = 0 To args.Length - 2
            Select Case args(i)
                Case "--port" : port = CInt(args(i + 1))
                Case "--cert" : certFile = args(i + 1)
                Case "--password" : certPassword = args(i + 1)
                Case "--list" : list = args(i + 1)
            End Select
        Next
        ' Upper-case hex SHA-1 of each breached password -> its count.
        Dim counts As New Dictionary(Of String, String)
        Using sha = SHA1.Create()
            For Each line In File.ReadAllLines(list)
                Dim at = line.LastIndexOf(":"c)
                If line.StartsWith("#") OrElse at < 1 Then Continue For
                counts(BitConverter.ToString(sha.ComputeHash(Encoding.UTF8.GetBytes(line.Substring(0, at)))).Replace("-", "")) = line.Substring(at + 1).Trim()
            Next
        End Using
        Dim certificate As New X509Certificate2(certFile, certPassword)

        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Console.WriteLine("listening on 127.0.0.1:" & port)
        Do
            Dim client = listener.AcceptTcpClient()
            Call New Thread(Sub() Serve(client, certificate, counts)).Start()
        Loop
    End Sub

    Sub Serve(client As TcpClient, certificate As X509Certificate2, counts As Dictionary(Of String, String))
        Using client
            Try
                Dim stream = client.GetStream()
                Dim request = ReadHead(stream)
                If Not request.StartsWith("CONNECT api.pwnedpasswords.com:443 ") Then
                    Answer(stream, "403 Forbidden", "")
                    Return
                End If
                Dim ok = Encoding.ASCII.GetBytes("HTTP/1.1 200 Connection established" & vbCrLf & vbCrLf)
                stream.Write(ok, 0, ok.Length)
                Using tls As New SslStream(stream)
                    tls.AuthenticateAsServer(certificate, False, SslProtocols.Tls12, False)
                    request = ReadHead(tls)
                    While request <> ""
                        Dim target = request.Split(" "c)(1)
                        Dim prefix = If(target.StartsWith("/range/"), target.Substring(7).ToUpperInvariant(), "")
                        If request.StartsWith("GET ") AndAlso prefix.Length = 5 AndAlso prefix.All(Function(c) Uri.IsHexDigit(c)) Then
                            Answer(tls, "200 OK", String.Join(vbCrLf, counts.Where(Function(p) p.Key.StartsWith(prefix)).Select(Function(p) p.Key.Substring(5) & ":" & p.Value)))
                        Else
                            Answer(tls, "400 Bad Request", "The hash prefix was not in a valid format")
                        End If
                        Console.WriteLine(request.Split(ChrW(13))(0))
                        request = ReadHead(tls)
                    End While
                End Using
            Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is AuthenticationException
                Console.WriteLine(ex.Message)
            End Try
        End Using
    End Sub

    ' The request line and headers, up to the empty line; "" when the connection ends first.
    Function ReadHead(stream As Stream) As String
        Dim head As New StringBuilder()
        Do
            Dim b = stream.ReadByte()
            If b < 0 Then Return ""
            head.Append(ChrW(b))
        Loop Until head.Length >= 4 AndAlso head.ToString(head.Length - 4, 4) = vbCrLf & vbCrLf
        Return head.ToString()
    End Function

    Sub Answer(stream As Stream, status As String, body As String)
        Dim content = Encoding.ASCII.GetBytes(body)
        Dim head = Encoding.ASCII.GetBytes("HTTP/1.1 " & status & vbCrLf & "Content-Type: text/plain" & vbCrLf & "Content-Length: " & content.Length & vbCrLf & vbCrLf)
        stream.Write(head, 0, head.Length)
        stream.Write(content, 0, content.Length)
    End Sub

End Module
