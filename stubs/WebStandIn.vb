' Stand-in for the installer's web servers (update site, download site and log upload); not the real
' servers. A proxy on 127.0.0.1 that the run names in http_proxy: it answers CONNECT with TLS under the
' stand-in's certificate, and plain requests by their absolute URL. GET serves the file
' SITE_DIR/<host>/<URL-decoded path>, 404 for any other; POST stores the upload in UPLOAD_DIR and only
' then answers "Success".

Module WebStandIn
    Private site As String
    Private uploads As String
    Private certificate As X509Certificate2
    Private uploadCount As Integer

    Sub Serve(siteDir As String, uploadDir As String, certFile As String, port As Integer)
        site = Path.GetFullPath(siteDir)
        uploads = Path.GetFullPath(uploadDir)
        Directory.CreateDirectory(uploads)
        certificate = New X509Certificate2(certFile, "standin")
        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Console.WriteLine($"web stand-in on 127.0.0.1:{port} serving {site}")
        Do
            Dim client As TcpClient = listener.AcceptTcpClient()
            Dim worker As New Thread(Sub() Handle(client)) With {.IsBackground = True}
            worker.Start()
        Loop
    End Sub

    ''' <summary>
    ''' Each connection gets one request and is then closed, whatever the client asks for, unlike a
    ''' real HTTP/1.1 server, which keeps the connection open for further requests unless told to
    ''' close it.
    ''' </summary>
    Private Sub Handle(client As TcpClient)
        Using client
            Try
                Dim stream As Stream = client.GetStream()
                Dim head As List(Of String) = ReadHead(stream)
                If head Is Nothing Then Return
                Dim request As String() = head(0).Split(" "c)
                If request(0) = "CONNECT" Then
                    Dim host As String = request(1).Split(":"c)(0)
                    Send(stream, "200 Connection established", Nothing)
                    Dim tls As New SslStream(stream)
                    tls.AuthenticateAsServer(certificate)
                    stream = tls
                    head = ReadHead(stream)
                    If head Is Nothing Then Return
                    request = head(0).Split(" "c)
                    Answer(stream, head, New Uri($"https://{host}{request(1)}"))
                Else
                    Answer(stream, head, New Uri(request(1)))
                End If
                stream.Flush()
            Catch ex As Exception
                Console.Error.WriteLine($"web stand-in: {ex.Message}")
            End Try
        End Using
    End Sub

    Private Sub Answer(stream As Stream, head As List(Of String), url As Uri)
        Dim method As String = head(0).Split(" "c)(0)
        Dim headers As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        For Each line As String In head.Skip(1)
            Dim colon As Integer = line.IndexOf(":"c)
            If colon > 0 Then headers(line.Substring(0, colon).Trim()) = line.Substring(colon + 1).Trim()
        Next
        If method = "POST" Then
            If headers.ContainsKey("Expect") Then Send(stream, "100 Continue", Nothing)
            ' The body is read by Content-Length alone, so a chunked upload is stored as an empty
            ' file here; an HTTP/1.1 server must accept chunked bodies.
            Dim body(CInt(If(headers.ContainsKey("Content-Length"), headers("Content-Length"), "0")) - 1) As Byte
            Dim read As Integer = 0
            While read < body.Length
                Dim n As Integer = stream.Read(body, read, body.Length - read)
                If n = 0 Then Exit While
                read += n
            End While
            Dim stored As String = Path.Combine(uploads, $"upload-{DateTime.Now:yyyyMMdd-HHmmss}-{Interlocked.Increment(uploadCount)}.txt")
            File.WriteAllBytes(stored, body)
            Console.WriteLine($"web stand-in: POST {url} stored in {stored}")
            Send(stream, "200 OK", Encoding.ASCII.GetBytes("Success"))
            Return
        End If
        Dim served As String = Path.GetFullPath(Path.Combine(site, url.Host, Uri.UnescapeDataString(url.AbsolutePath).TrimStart("/"c)))
        If method = "GET" AndAlso served.StartsWith(site & Path.DirectorySeparatorChar) AndAlso File.Exists(served) Then
            Console.WriteLine($"web stand-in: GET {url} 200")
            Send(stream, "200 OK", File.ReadAllBytes(served))
        Else
            Console.WriteLine($"web stand-in: {method} {url} 404")
            Send(stream, "404 Not Found", Encoding.ASCII.GetBytes("Not Found"))
        End If
    End Sub

    ''' <summary>Reads a request line and its headers, up to the empty line; Nothing if the peer closed.</summary>
    Private Function ReadHead(stream As Stream) As List(Of String)
        Dim lines As New List(Of String)
        Dim line As New StringBuilder()
        Do
            Dim b As Integer = stream.ReadByte()
            If b < 0 Then Return Nothing
            If b = 10 Then
                If line.Length = 0 AndAlso lines.Count > 0 Then Return lines
                If line.Length > 0 Then lines.Add(line.ToString())
                line.Clear()
            ElseIf b <> 13 Then
                line.Append(ChrW(b))
            End If
        Loop
    End Function

    Private Sub Send(stream As Stream, status As String, body As Byte())
        Dim head As New StringBuilder($"HTTP/1.1 {status}{vbCrLf}")
        If body IsNot Nothing Then head.Append($"Content-Length: {body.Length}{vbCrLf}Connection: close{vbCrLf}")
        head.Append(vbCrLf)
        Dim bytes As Byte() = Encoding.ASCII.GetBytes(head.ToString())
        stream.Write(bytes, 0, bytes.Length)
        If body IsNot Nothing Then stream.Write(body, 0, body.Length)
        stream.Flush()
    End Sub
End Module
