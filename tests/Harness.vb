Imports System.Net
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

'runs WebStub in this process as the program's HTTP proxy, trusting its certificate, and gives each test fresh settings and Twitter data
Public Module Harness
    Public ReadOnly ProgramFolder As String = Path.GetDirectoryName(GetType(SettingsManager).Assembly.Location)
    Public ReadOnly WebFolder As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "quitter-tests-web")).FullName
    Public ReadOnly DataPath As String = Path.Combine(Path.GetTempPath(), "quitter-tests-twitter.xml")

    Sub New()
        Dim Listener As New Sockets.TcpListener(IPAddress.Loopback, 0)
        Listener.Start()
        Dim Server As New Threading.Thread(Sub() WebStub.WebStub.Serve(Listener, WebFolder)) With {.IsBackground = True}
        Server.Start()
        WebRequest.DefaultWebProxy = New WebProxy("http://127.0.0.1:" & CType(Listener.LocalEndpoint, IPEndPoint).Port)
        Net.ServicePointManager.ServerCertificateValidationCallback = Function(Sender, Certificate, Chain, Errors) Certificate.GetCertHashString() = WebStub.WebStub.Certificate.GetCertHashString()
    End Sub

    'default settings signed in as the sample's quietreader, on a fresh copy of stubs/twitter.xml
    Public Sub Reset()
        File.Delete(Path.Combine(ProgramFolder, "quittersettings.xml"))
        _Settings = New SettingsManager
        _Settings.Load()
        _Settings.Token = "t-quietreader"
        _Settings.TokenSecret = "s-quietreader"
        _HitsRemaining = Nothing
        _Timeline = New List(Of TwitterVB.TwitterStatus)
        _Friends = New List(Of TwitterVB.TwitterUser)
        File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "twitter.xml"), DataPath, True)
        Environment.SetEnvironmentVariable("TWITTER_DATA", DataPath)
    End Sub

    'what the action writes to the console
    Public Function Output(ByVal Action As Action) As String
        Dim Saved As TextWriter = Console.Out
        Dim Captured As New StringWriter
        Console.SetOut(Captured)
        Try
            Action()
        Finally
            Console.SetOut(Saved)
        End Try
        Return Captured.ToString()
    End Function
End Module
