''' <summary>
''' Checks that SettingsManager round-trips every setting through quittersettings.xml. Each test
''' starts from Reset and reads back with a second, fresh manager, so values must have reached the
''' file rather than only staying in memory. The tests also cover first-run defaults, upgrading an
''' older file in place, refusing a malformed one, and the order StatusSorter gives.
''' </summary>
Public Class SettingsTests
    ''' <summary>
    ''' The settings file sits next to the program assembly, the same path Reset deletes.
    ''' </summary>
    Private ReadOnly SettingsFile As String = Path.Combine(ProgramFolder, "quittersettings.xml")

    Public Sub New()
        Reset()
    End Sub

    <Fact>
    Public Sub FirstLoadWritesTheDefaults()
        File.Delete(SettingsFile)
        ' With no file, Load still returns True and writes one holding the defaults; the second
        ' manager below reads those defaults back from disk.
        Assert.True(New SettingsManager().Load())
        Assert.True(File.Exists(SettingsFile))
        Dim s As New SettingsManager
        Assert.True(s.Load())
        Assert.Equal("TinyUrl.com", s.URLShortener)
        Assert.Equal(20, s.NumberOfTweets)
        Assert.Equal(ConsoleColor.Gray, s.TextColor)
        Assert.Equal(ConsoleColor.Yellow, s.HighlightColor)
        Assert.Equal(String.Empty, s.Token)
    End Sub

    <Fact>
    Public Sub SaveAndLoadKeepEverything()
        ' The ampersands, angle brackets and quotes here and below check that Save escapes XML
        ' text and attributes and Load restores them exactly.
        Dim s As New SettingsManager With {.Token = "tok", .TokenSecret = "sec", .URLShortener = "Is.Gd", .WindowTitle = "Q & <A>",
            .TextColor = ConsoleColor.Green, .HighlightColor = ConsoleColor.Red, .NumberOfTweets = 7,
            .CheckForUpdates = False, .StatusSortOrder = StatusSorter.SortMethod.NewestFirst}
        s.FilteredItems.Add("<spam> & ""ads""")
        s.HighlightedItems.Add("Tom's & Jerry's")
        s.Groups.Add(New Group With {.Name = "Birds & <Bees>", .HotKey = "B", .Members = New List(Of GroupMember) From {
            New GroupMember With {.ScreenName = "birdwatcher", .ID = 2}, New GroupMember With {.ScreenName = "townnews", .ID = 3}}})
        s.Save()

        Dim l As New SettingsManager
        Assert.True(l.Load())
        Assert.Equal({"tok", "sec", "Is.Gd", "Q & <A>"}, {l.Token, l.TokenSecret, l.URLShortener, l.WindowTitle})
        Assert.Equal({"<spam> & ""ads"""}, l.FilteredItems)
        Assert.Equal({"Tom's & Jerry's"}, l.HighlightedItems)
        Assert.Equal("Birds & <Bees>", l.Groups.Single().Name)
        Assert.Equal("B", l.Groups.Single().HotKey)
        ' Joining name and ID checks both fields and the member order in one assertion.
        Assert.Equal({"birdwatcher 2", "townnews 3"}, l.Groups.Single().Members.Select(Function(m) m.ScreenName & " " & m.ID))
        Assert.Equal({ConsoleColor.Green, ConsoleColor.Red}, {l.TextColor, l.HighlightColor})
        Assert.Equal(7, l.NumberOfTweets)
        Assert.False(l.CheckForUpdates)
        Assert.Equal(StatusSorter.SortMethod.NewestFirst, l.StatusSortOrder)
    End Sub

    <Fact>
    Public Sub AnOlderFileIsUpgradedAndABrokenOneRefused()
        ' This older file has no checkforupdates or statussortorder and names Tr.Im as shortener.
        ' Load must replace the shortener with TinyUrl.com, add the defaults True and NewestLast,
        ' and write all three back, as the file text checks below show.
        File.WriteAllText(SettingsFile, "<quittersettings><oauthtokens token=""t"" tokensecret=""s"" /><filtereditems /><highlighteditems /><groups />" &
            "<urlshortener>Tr.Im</urlshortener><windowtitle>Old</windowtitle><colors textcolor=""Gray"" highlightcolor=""Yellow"" /><numberoftweets>20</numberoftweets></quittersettings>")
        Dim s As New SettingsManager
        Assert.True(s.Load())
        Assert.Equal("TinyUrl.com", s.URLShortener)
        Assert.True(s.CheckForUpdates)
        Assert.Equal(StatusSorter.SortMethod.NewestLast, s.StatusSortOrder)
        Dim Written As String = File.ReadAllText(SettingsFile)
        Assert.Contains("<urlshortener>TinyUrl.com</urlshortener>", Written)
        Assert.Contains("<checkforupdates>True</checkforupdates>", Written)
        Assert.Contains("<statussortorder>NewestLast</statussortorder>", Written)

        ' An unclosed root element is not well-formed XML, so Load reports False rather than
        ' throwing.
        File.WriteAllText(SettingsFile, "<quittersettings>")
        Assert.False(New SettingsManager().Load())
    End Sub

    <Fact>
    Public Sub StatusSorterOrdersByCreated()
        ' The dates are one day apart; the IDs only tell the two apart.
        Dim Older As New TwitterVB.TwitterStatus With {.ID = 1, .Created = #1/1/2026#}
        Dim Newer As New TwitterVB.TwitterStatus With {.ID = 2, .Created = #1/2/2026#}
        Dim Statuses As New List(Of TwitterVB.TwitterStatus) From {Newer, Older}
        Statuses.Sort(New StatusSorter(StatusSorter.SortMethod.NewestLast))
        Assert.Equal({Older, Newer}, Statuses)
        ' The list is already oldest first, so this sort has to reverse it: NewestFirst orders by
        ' Created descending.
        Statuses.Sort(New StatusSorter(StatusSorter.SortMethod.NewestFirst))
        Assert.Equal({Newer, Older}, Statuses)
    End Sub
End Class
