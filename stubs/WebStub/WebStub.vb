' Stand-in for the web that Quitter reaches over HTTP; not the real services. Quitter reaches it
' as its HTTP proxy (http_proxy=http://127.0.0.1:PORT), so the URLs in its code stay as they are.
' Started as "WebStub.exe PORT FOLDER", it listens on 127.0.0.1 only and answers the TinyURL and
' is.gd APIs with a short link of their own host (the same URL gets the same code), and any other
' GET with the file of that path under FOLDER (404 when absent).
Public Module WebStub
    Private ReadOnly Codes As New Dictionary(Of String, String)

    Sub Main(ByVal Args As String())
        Dim Listener As New TcpListener(IPAddress.Loopback, CInt(Args(0)))
        Listener.Start()
        Serve(Listener, Args(1))
    End Sub

    Public Sub Serve(ByVal Listener As TcpListener, ByVal Folder As String)
        Do
            Using Client As TcpClient = Listener.AcceptTcpClient(), Stream As NetworkStream = Client.GetStream()
                Dim Reader As New StreamReader(Stream)
                Dim Target As New Uri(Reader.ReadLine().Split(" "c)(1))
                Do Until String.IsNullOrEmpty(Reader.ReadLine())
                Loop
                Dim Status As String = "200 OK"
                Dim Body As Byte() = {}
                Select Case Target.Host & Target.AbsolutePath
                    Case "tinyurl.com/api-create.php", "is.gd/create.php"
                        Body = Text.Encoding.UTF8.GetBytes(Shorten(Target.Host, Web.HttpUtility.ParseQueryString(Target.Query)("url")))
                    Case Else
                        Dim FilePath As String = Path.Combine(Folder, Uri.UnescapeDataString(Target.AbsolutePath.TrimStart("/"c)))
                        If File.Exists(FilePath) Then Body = File.ReadAllBytes(FilePath) Else Status = "404 Not Found"
                End Select
                Dim Head As Byte() = Text.Encoding.ASCII.GetBytes("HTTP/1.0 " & Status & vbCrLf & "Content-Length: " & Body.Length & vbCrLf & "Connection: close" & vbCrLf & vbCrLf)
                Stream.Write(Head, 0, Head.Length)
                Stream.Write(Body, 0, Body.Length)
            End Using
        Loop
    End Sub

    'the short link of this host for the URL; the services answer "Error" when there is no URL
    Private Function Shorten(ByVal Host As String, ByVal URL As String) As String
        If Not Uri.IsWellFormedUriString(URL, UriKind.Absolute) Then Return "Error"
        If Not Codes.ContainsKey(Host & " " & URL) Then Codes(Host & " " & URL) = (Codes.Count + 1).ToString("x6")
        Return "http://" & Host & "/" & Codes(Host & " " & URL)
    End Function
End Module
