''' <summary>
''' Runs the console client. Main loads the settings, signs in by PIN when no token is stored, shows
''' the home timeline, and then loops on one-key commands until Q. Commands talk to Twitter through
''' GetTwitterObject and share the module state _Settings, _Timeline and _Friends, which they read
''' and replace. An exception from any command is logged and reported, and the loop carries on.
''' </summary>
Public Module Program
    Public _Settings As New SettingsManager
    Public _Timeline As New List(Of TwitterVB.TwitterStatus)
    Public _Friends As New List(Of TwitterVB.TwitterUser)
    'the program's registration with Twitter
    Public _ConsumerKey As String = String.Empty
    Public _ConsumerKeySecret As String = String.Empty
    Public _HitsRemaining As Long?

    Private Const LinkPattern As String = "https?://\S+"

    Sub Main()
        ' Load gives False when the settings file is not well-formed XML, and the program then
        ' ends before any Twitter call.
        If Not _Settings.Load() Then
            ConsoleMethods.WriteLine("The settings file quittersettings.xml could not be read.")
            Return
        End If
        Console.Title = _Settings.WindowTitle
        Console.ForegroundColor = _Settings.TextColor
        If _Settings.CheckForUpdates Then CheckForUpdates()
        ' AndAlso runs Authorize only when no token is stored, so a saved token skips sign-in;
        ' giving up at the PIN prompt ends the program.
        If _Settings.Token = String.Empty AndAlso Not Authorize() Then Return
        ConsoleMethods.WriteLine(String.Format("Logged in as @{0}, {1} hits remaining.  Press H for help.", GetCurrentUser().ScreenName, _HitsRemaining))
        RefreshTimeline()
        Do
            ConsoleMethods.Write("> ")
            ' ESCAPE gives String.Empty, which matches no Case, so the loop just prints a new
            ' prompt.
            Dim Key As String = ConsoleMethods.ReadKey("TPRDLGCHBQ")
            ConsoleMethods.WriteLine(Key)
            Try
                Select Case Key
                    Case "T"
                        RefreshTimeline()
                    Case "P"
                        PostTweet(String.Empty)
                    Case "R"
                        Dim TweetID As Long = SelectTweet()
                        ' SelectTweet gives 0 when nothing is chosen. The reply prefix "@name " is
                        ' shown in the prompt and put in front of the typed text.
                        If TweetID > 0 Then PostTweet("@" & GetTweetByID(TweetID).TwitterUser.ScreenName & " ")
                    Case "D"
                        SendDirectMessage()
                    Case "L"
                        Dim TweetID As Long = SelectTweet(LinkPattern)
                        If TweetID > 0 Then OpenWebBrowser(Regex.Match(GetTweetByID(TweetID).Text, LinkPattern).Value)
                    Case "G"
                        ShowGroup()
                    Case "C"
                        ChooseColors()
                    Case "H"
                        ShowHelp()
                    Case "B"
                        ShowHelpInBrowser()
                    Case "Q"
                        Exit Do
                End Select
            Catch ex As Exception
                ' Catching here means one failed call, such as a WebException for a rejected token
                ' or exhausted hits, does not end the session.
                LogError(ex.ToString())
                ShowErrorMessage()
            End Try
        Loop
    End Sub

    'signs in by PIN and stores the token pair; False when the user gives up
    Private Function Authorize() As Boolean
        Dim Twitter As TwitterVB.Twitter = GetTwitterObject()
        ConsoleMethods.WriteLine("Quitter needs your permission to use your Twitter account.  Allow it at:")
        ConsoleMethods.WriteLine(Twitter.GetAuthorizationLink())
        Do
            ConsoleMethods.Write("Then type the PIN that Twitter gives you (ENTER alone quits): ")
            ' ReadLine gives Nothing at end of input, which IsNullOrEmpty treats like ENTER, so
            ' closed input ends the loop instead of spinning.
            Dim PIN As String = Console.ReadLine()
            If String.IsNullOrEmpty(PIN) Then Return False
            If Twitter.ValidatePIN(PIN.Trim()) Then
                _Settings.Token = Twitter.Token
                _Settings.TokenSecret = Twitter.TokenSecret
                _Settings.Save()
                Return True
            End If
            ConsoleMethods.WriteLine("That PIN was not accepted.")
        Loop
    End Function

    Public Sub RefreshTimeline()
        _Timeline = GetTwitterObject().TimelineMethods.HomeTimeLine(_Settings.NumberOfTweets)
        _Timeline.Sort(New StatusSorter(_Settings.StatusSortOrder))
        ShowStatuses(_Timeline)
    End Sub

    'prints the statuses but the filtered ones, the highlighted ones in the highlight color
    Private Sub ShowStatuses(ByVal Statuses As List(Of TwitterVB.TwitterStatus))
        For Each s As TwitterVB.TwitterStatus In Statuses
            ' These are case-sensitive substring tests, and filtering wins over highlighting. An
            ' empty string in FilteredItems hides every status, since any text contains it.
            If Not _Settings.FilteredItems.Exists(Function(i) s.Text.Contains(i)) Then
                Console.ForegroundColor = If(_Settings.HighlightedItems.Exists(Function(i) s.Text.Contains(i)), _Settings.HighlightColor, _Settings.TextColor)
                ConsoleMethods.WriteLine("@" & s.TwitterUser.ScreenName & ": " & CleanTweetText(s.Text))
            End If
        Next
        ' Restores the text color so a highlighted last line does not color the prompt.
        Console.ForegroundColor = _Settings.TextColor
    End Sub

    'reads a line of text; empty means cancelled
    Private Function ReadPostText(ByVal Prompt As String) As String
        ConsoleMethods.Write(Prompt)
        ' A Nothing from ReadLine becomes empty, and CleanPostText turns text made only of spaces
        ' and &nbsp; into empty, so both cancel.
        Dim Text As String = CleanPostText(If(Console.ReadLine(), String.Empty))
        If Text = String.Empty Then ConsoleMethods.WriteLine("(cancelled)")
        Return Text
    End Function

    Public Sub PostTweet(ByVal Prefix As String)
        Dim Text As String = ReadPostText("Tweet (ENTER alone cancels): " & Prefix)
        If Text = String.Empty Then Return
        ' Matches come from the text as typed, and Replace swaps every copy, so a repeated link is
        ' replaced everywhere on its first match. The prefix is added afterwards, so it is never
        ' shortened.
        For Each m As Match In Regex.Matches(Text, LinkPattern)
            Text = Text.Replace(m.Value, ShortenURL(m.Value))
        Next
        GetTwitterObject().StatusMethods.Update(Prefix & Text)
        RefreshTimeline()
    End Sub

    Private Sub SendDirectMessage()
        ' Friends are loaded on first use and kept for the session; the second check covers an
        ' account with none.
        If _Friends.Count = 0 Then LoadFriends()
        If _Friends.Count = 0 Then
            ConsoleMethods.WriteLine("You have no friends to send a message to.")
            Return
        End If
        ConsoleMethods.Write("To: ")
        Dim FriendID As Long = SelectFriend()
        If FriendID = 0 Then Return
        Dim Text As String = ReadPostText("Message (ENTER alone cancels): ")
        If Text <> String.Empty Then GetTwitterObject().DirectMessageMethods.SendDirectMessage(FriendID, Text)
    End Sub

    Private Sub ShowGroup()
        If _Settings.Groups.Count = 0 Then
            ConsoleMethods.WriteLine("There are no groups in quittersettings.xml.")
            Return
        End If
        ConsoleMethods.Write("Group hot key (ESCAPE cancels): ")
        Dim g As Group = GetGroupFromHotKey(ConsoleMethods.ReadKey(GetGroupHotKeys()))
        If g Is Nothing Then Return
        ConsoleMethods.WriteLine(g.Name)
        ' Only statuses already in _Timeline are searched and nothing is fetched; members match by
        ' ID, not by ScreenName.
        ShowStatuses(_Timeline.FindAll(Function(s) g.Members.Exists(Function(m) m.ID = s.TwitterUser.ID)))
    End Sub

    Private Sub ChooseColors()
        ConsoleMethods.Write("Text color:")
        Dim c As ConsoleColor = SelectColor()
        ' Black is the cancel value, so it can never be chosen. Cancelling here saves nothing,
        ' while cancelling the highlight below still saves the new text color.
        If c = ConsoleColor.Black Then Return
        _Settings.TextColor = c
        ConsoleMethods.Write("Highlight color:")
        c = SelectColor()
        If c <> ConsoleColor.Black Then _Settings.HighlightColor = c
        _Settings.Save()
        Console.ForegroundColor = _Settings.TextColor
    End Sub

End Module
