Imports System.Net

Public Class SupportMethodsTests
    Public Sub New()
        Reset()
    End Sub

    <Fact>
    Public Sub GroupsAreFoundByHotKeyInEitherCase()
        Dim Birds As New Group With {.Name = "Birds", .HotKey = "B"}
        Dim News As New Group With {.Name = "News", .HotKey = "n"}
        _Settings.Groups.AddRange({Birds, News})
        ' Hot keys are joined in group order with their case kept: "B" and "n" give "Bn", the
        ' string ReadKey is given.
        Assert.Equal("Bn", GetGroupHotKeys())
        ' Lookup ignores case both ways: "b" finds "B" and "N" finds "n".
        Assert.Same(Birds, GetGroupFromHotKey("b"))
        Assert.Same(News, GetGroupFromHotKey("N"))
        Assert.Null(GetGroupFromHotKey("x"))
    End Sub

    <Fact>
    Public Sub TextIsCleaned()
        Assert.Equal(String.Empty, CleanPostText(String.Empty))
        ' &nbsp; is matched in any case, and text of only spaces and &nbsp; ends up empty, which
        ' ReadPostText treats as cancelled.
        Assert.Equal(String.Empty, CleanPostText(" &NBSP; &nbsp; "))
        ' The &nbsp; plus the space after it become a single space.
        Assert.Equal("hello there", CleanPostText("hello&nbsp; there"))
        ' Entities decode in any case, and the CRLF is removed rather than turned into a space,
        ' giving "a <b>c".
        Assert.Equal("a <b>c", CleanTweetText("a &LT;b&gt;" & vbCrLf & "c"))
    End Sub

    <Fact>
    Public Sub TwitterCallsGoThroughTheSignedInAccount()
        Dim Twitter As TwitterVB.Twitter = GetTwitterObject()
        ' Creating the object already sets _HitsRemaining to the count left on the account.
        Assert.Equal(149L, _HitsRemaining)
        LoadFriends()
        Assert.Equal({"birdwatcher", "townnews"}, _Friends.Select(Function(f) f.ScreenName))
        Assert.Equal("quietreader", GetCurrentUser().ScreenName)
        _Timeline = Twitter.TimelineMethods.HomeTimeLine(20)
        Assert.Equal("Trying out a quiet little client.", GetTweetByID(3).Text)
        ' GetTweetByID looks only in _Timeline, and ID 4 is not in quietreader's home timeline, so
        ' it returns Nothing rather than throwing.
        Assert.Null(GetTweetByID(4))

        _Settings.Token = "unknown"
        _HitsRemaining = Nothing
        ' An unknown token makes the account lookup fail with a WebException, which reaches the
        ' caller.
        Assert.Throws(Of WebException)(Function() GetTwitterObject())
    End Sub

    <Fact>
    Public Sub ShortenURLAsksTheChosenService()
        Const Link As String = "http://example.com/a/long/page?a=1&b=2"
        _Settings.URLShortener = "TinyUrl.com"
        ' AskShortener escapes the whole link, so "&b=2" stays part of the url parameter instead
        ' of splitting the query.
        Assert.Matches("^http://tinyurl\.com/\w+$", ShortenURL(Link))
        _Settings.URLShortener = "Is.Gd"
        Assert.Matches("^http://is\.gd/\w+$", ShortenURL(Link))
        ' Text that is not a link gets an answer that is not well-formed, so AskShortener returns
        ' the input unchanged.
        Assert.Equal("not a link", ShortenURL("not a link"))
        _Settings.URLShortener = "Unknown"
        ' An unrecognised shortener name still shortens with TinyURL.
        Assert.Matches("^http://tinyurl\.com/\w+$", ShortenURL(Link))
    End Sub

    <Fact>
    Public Sub SelectTweetFromAnEmptyTimelineChoosesNone()
        Assert.Contains("There were no tweets in the timeline", Output(Sub() Assert.Equal(0L, SelectTweet())))
        ' After Reset _Timeline is empty, so both forms return 0 and print their own message.
        Assert.Contains("There were no tweets with links in them", Output(Sub() Assert.Equal(0L, SelectTweet("https?://"))))
    End Sub

    <Fact>
    Public Sub CheckForUpdatesWhenUpToDate()
        File.WriteAllText(Path.Combine(WebFolder, "version.xml"),
            "<quitter><latestversion>" & GetType(SettingsManager).Assembly.GetName().Version.ToString() & "</latestversion></quitter>")
        Assert.Contains("You are running the latest version of Quitter.", Output(AddressOf CheckForUpdates))
    End Sub

    <Fact>
    Public Sub DownloadFileStaysInTheProgramFolder()
        File.WriteAllText(Path.Combine(WebFolder, "Quitter-9.zip"), "the new version")
        DownloadFile("https://www.updates.example/Quitter-9.zip", "Quitter-9.zip")
        Assert.Equal("the new version", File.ReadAllText(Path.Combine(ProgramFolder, "Quitter-9.zip")))
        ' A file name that leads outside the program folder is refused with ArgumentException.
        Assert.Throws(Of ArgumentException)(Function() DownloadFile("https://www.updates.example/Quitter-9.zip", "../Quitter-9.zip"))
    End Sub

    <Fact>
    Public Sub ErrorsAreLoggedAndHelpIsShown()
        LogError("something broke")
        ' LogError writes error.txt in the program folder; Trim drops any line break around the
        ' text.
        Assert.Equal("something broke", File.ReadAllText(Path.Combine(ProgramFolder, "error.txt")).Trim())
        Assert.Contains("quittersettings.xml", Output(AddressOf ShowHelp))
    End Sub
End Class
