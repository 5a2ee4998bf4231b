''' <summary>
''' Drives RefreshTimeline and PostTweet on fresh sample data. Typed input is fed through
''' Console.SetIn and printed lines are captured with Output. Each test then checks the console text
''' and the data file the calls write.
''' </summary>
Public Class ProgramTests
    Public Sub New()
        Reset()
    End Sub

    <Fact>
    Public Sub RefreshShowsTheNewestInTheSetOrderButTheFiltered()
        _Settings.NumberOfTweets = 3
        _Settings.FilteredItems.Add("forecast")
        Dim Shown As String = Output(AddressOf RefreshTimeline)
        Assert.Equal({3L, 5L, 6L}, _Timeline.Select(Function(s) s.ID))
        ' Three statuses are kept, but one contains "forecast", so only two lines print.
        Assert.Equal({"@quietreader: Trying out a quiet little client.", "@birdwatcher: @quietreader welcome! Photos of the kingfisher: http://photos.example/kingfisher"},
            Shown.Split({Environment.NewLine}, StringSplitOptions.RemoveEmptyEntries))
    End Sub

    <Fact>
    Public Sub TweetIsPostedWithItsLinksShortened()
        ' The vbLf ends the line that ReadPostText reads.
        Console.SetIn(New StringReader("Look: http://example.com/a/long/page" & vbLf))
        Output(Sub() PostTweet(String.Empty))
        Dim Posted As XElement = XDocument.Load(DataPath).Root.<status>.Last()
        Assert.Equal("1", Posted.@userid)
        Assert.Matches("^Look: http://tinyurl\.com/\w+$", Posted.Value)
        Assert.Equal(Posted.Value, _Timeline.Last().Text)

        ' Spaces and &nbsp; alone clean to empty, so this post is cancelled and the count stays
        ' where the first post left it.
        Console.SetIn(New StringReader(" &nbsp; " & vbLf))
        Output(Sub() PostTweet(String.Empty))
        Assert.Equal(7, XDocument.Load(DataPath).Root.<status>.Count())
    End Sub
End Class
