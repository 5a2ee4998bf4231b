' Stand-in for the web that Quitter reaches over HTTP; not the real services. Quitter reaches it
' as its HTTP proxy (http_proxy=http://127.0.0.1:PORT), so the URLs in its code stay as they are.
' Started as "WebStub.exe PORT FOLDER CERTFILE", it listens on 127.0.0.1 only and answers the
' TinyURL and is.gd APIs with a short link of their own host (the same URL gets the same code), and
' any other HTTPS GET with the file of that path under FOLDER (404 when absent). HTTPS comes as a
' CONNECT tunnel over TLS with Certificate, made at each start for the update server's host; Main
' writes it (PEM) to CERTFILE, for the client to trust, once it listens.
Public Module WebStub
    Private ReadOnly Codes As New Dictionary(Of String, String)
    Public ReadOnly Certificate As X509Certificate2 = MakeCertificate("www.updates.example")

    Sub Main(ByVal Args As String())
        Dim Listener As New TcpListener(IPAddress.Loopback, CInt(Args(0)))
        Listener.Start()
        File.WriteAllText(Args(2), "-----BEGIN CERTIFICATE-----" & vbLf & Convert.ToBase64String(Certificate.RawData, Base64FormattingOptions.InsertLineBreaks) & vbLf & "-----END CERTIFICATE-----" & vbLf)
        Serve(Listener, Args(1))
    End Sub

    Public Sub Serve(ByVal Listener As TcpListener, ByVal Folder As String)
        Do
            Using Client As TcpClient = Listener.AcceptTcpClient()
                Dim Stream As Stream = Client.GetStream()
                Dim Request As String = ReadRequest(New StreamReader(Stream))
                If Not Request.Contains("/") Then 'CONNECT host:443, one HTTPS request in a TLS tunnel
                    Dim Established As Byte() = Text.Encoding.ASCII.GetBytes("HTTP/1.0 200 Connection established" & vbCrLf & vbCrLf)
                    Stream.Write(Established, 0, Established.Length)
                    Dim Tls As New SslStream(Stream)
                    Tls.AuthenticateAsServer(Certificate)
                    Stream = Tls
                    Request = "https://" & Request.Split(":"c)(0) & ReadRequest(New StreamReader(Tls))
                End If
                Dim Target As New Uri(Request)
                Dim Status As String = "200 OK"
                Dim Body As Byte() = {}
                Select Case Target.Host & Target.AbsolutePath
                    Case "tinyurl.com/api-create.php", "is.gd/create.php"
                        Body = Text.Encoding.UTF8.GetBytes(Shorten(Target.Host, Web.HttpUtility.ParseQueryString(Target.Query)("url")))
                    Case Else
                        Dim FilePath As String = Path.Combine(Folder, Uri.UnescapeDataString(Target.AbsolutePath.TrimStart("/"c)))
                        If Target.Scheme = "https" AndAlso File.Exists(FilePath) Then Body = File.ReadAllBytes(FilePath) Else Status = "404 Not Found"
                End Select
                Dim Head As Byte() = Text.Encoding.ASCII.GetBytes("HTTP/1.0 " & Status & vbCrLf & "Content-Length: " & Body.Length & vbCrLf & "Connection: close" & vbCrLf & vbCrLf)
                Stream.Write(Head, 0, Head.Length)
                Stream.Write(Body, 0, Body.Length)
                Stream.Close()
            End Using
        Loop
    End Sub

    'the target of the request line; the headers are read past
    Private Function ReadRequest(ByVal Reader As StreamReader) As String
        Dim Target As String = Reader.ReadLine().Split(" "c)(1)
        Do Until String.IsNullOrEmpty(Reader.ReadLine())
        Loop
        Return Target
    End Function

    'a self-signed certificate for the host, with its private key, made by openssl
    Private Function MakeCertificate(ByVal Host As String) As X509Certificate2
        Dim Made As String = Path.Combine(Path.GetTempPath(), "webstub-" & Process.GetCurrentProcess().Id)
        Process.Start("openssl", String.Format("req -x509 -newkey ec -pkeyopt ec_paramgen_curve:prime256v1 -nodes -days 365 -subj /CN={0} -addext subjectAltName=DNS:{0} -keyout {1}.key -out {1}.pem", Host, Made)).WaitForExit()
        Process.Start("openssl", String.Format("pkcs12 -export -passout pass: -keypbe PBE-SHA1-3DES -certpbe PBE-SHA1-3DES -macalg sha1 -inkey {0}.key -in {0}.pem -out {0}.pfx", Made)).WaitForExit()
        Dim Certificate As New X509Certificate2(File.ReadAllBytes(Made & ".pfx"))
        Array.ForEach({".key", ".pem", ".pfx"}, Sub(Extension) File.Delete(Made & Extension))
        Return Certificate
    End Function

    'the short link of this host for the URL; the services answer "Error" when there is no URL
    Private Function Shorten(ByVal Host As String, ByVal URL As String) As String
        If Not Uri.IsWellFormedUriString(URL, UriKind.Absolute) Then Return "Error"
        If Not Codes.ContainsKey(Host & " " & URL) Then Codes(Host & " " & URL) = (Codes.Count + 1).ToString("x6")
        Return "http://" & Host & "/" & Codes(Host & " " & URL)
    End Function
End Module
