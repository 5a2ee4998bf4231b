Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Xml
Imports System.Web.HttpUtility


''' <summary>
''' Shared console helpers that read and write the program-wide _Settings, _Timeline, _Friends and
''' _HitsRemaining values.
''' </summary>
Public Module SupportMethods

    ''' <summary>
    ''' Shows one friend screen name at a time at the current cursor, starting with the last entry
    ''' in _Friends. Up and Down wrap round the list, Enter returns that friend's ID and Escape
    ''' returns 0. _Friends must hold at least one user, since index Count - 1 is read at once.
    ''' </summary>
    Public Function SelectFriend() As Long
        Dim CurrentLeft As Integer
        Dim CurrentTop As Integer

        Dim FriendIndex As Integer = _Friends.Count - 1
        Dim FriendID As Long
        CurrentTop = Console.CursorTop
        CurrentLeft = Console.CursorLeft
        Console.CursorVisible = False
        Do
            ' Returning to the same spot on each pass draws the next name over the previous one
            ' instead of printing a new line.
            Console.CursorTop = CurrentTop
            Console.CursorLeft = CurrentLeft
            Dim f As TwitterVB.TwitterUser = _Friends.Item(FriendIndex)
            ' Padding to the remaining width minus 5 blanks out a longer previous name; at width
            ' 80 with the cursor at column 20, names are padded to 55 characters.
            Dim DisplayLength As Integer = Console.WindowWidth - Console.CursorLeft - 5
            Dim ThisDisplay As String = f.ScreenName.PadRight(DisplayLength, " "c)
            ConsoleMethods.Write(ThisDisplay)
            Dim k As ConsoleKeyInfo = ConsoleMethods.ReadKey()
            Select Case k.Key
                Case ConsoleKey.UpArrow
                    FriendIndex -= 1
                    If FriendIndex < 0 Then
                        FriendIndex = _Friends.Count - 1
                    End If
                Case ConsoleKey.DownArrow
                    FriendIndex += 1
                    If FriendIndex > _Friends.Count - 1 Then
                        FriendIndex = 0
                    End If
                Case ConsoleKey.Escape
                    Exit Do
                Case ConsoleKey.Enter
                    FriendID = f.ID
                    ConsoleMethods.WriteLine()
            End Select
        Loop Until FriendID > 0 'user chooses a friend
        Console.CursorVisible = True
        Return FriendID
    End Function

    Public Function SelectTweet() As Long
        Return SelectTweetBase(String.Empty)
    End Function

    Public Function SelectTweet(ByVal SearchExpression As String) As Long
        Return SelectTweetBase(SearchExpression)
    End Function

    ''' <summary>
    ''' Lets the user pick a tweet from _Timeline, or only from those whose text matches
    ''' SearchExpression as a regular expression. Returns the chosen ID, or 0 when nothing matches
    ''' or Escape is pressed.
    ''' </summary>
    Public Function SelectTweetBase(ByVal SearchExpression As String) As Long
        Dim CurrentLeft As Integer
        Dim CurrentTop As Integer

        Dim FilteredTimeline As New List(Of TwitterVB.TwitterStatus)

        If SearchExpression = String.Empty Then 'no search term specified
            ' No copy is made here: the variable refers to _Timeline itself, which this method
            ' only reads.
            FilteredTimeline = _Timeline
            If FilteredTimeline.Count = 0 Then
                ConsoleMethods.WriteLine("There were no tweets in the timeline")
                Return 0
            End If
        Else 'search for links in the message
            For Each ts As TwitterVB.TwitterStatus In _Timeline
                ' SearchExpression is a regex pattern, not plain text, so an invalid pattern makes
                ' Regex.Match throw.
                Dim m As Match = Regex.Match(ts.Text, SearchExpression)
                If m.Success Then
                    FilteredTimeline.Add(ts)
                End If
            Next
            If FilteredTimeline.Count = 0 Then
                ConsoleMethods.WriteLine("There were no tweets with links in them")
                Return 0
            End If
        End If

        ' Browsing starts at the last status in the list.
        Dim TweetIndex As Integer = FilteredTimeline.Count - 1
        Dim TweetID As Long
        CurrentTop = Console.CursorTop
        CurrentLeft = Console.CursorLeft
        Console.CursorVisible = False
        Do
            Console.CursorTop = CurrentTop
            Console.CursorLeft = CurrentLeft
            Dim s As TwitterVB.TwitterStatus = FilteredTimeline.Item(TweetIndex)
            ConsoleMethods.Write("@" & s.TwitterUser.ScreenName & ": ")
            Dim DisplayLength As Integer = Console.WindowWidth - Console.CursorLeft - 5
            ' DisplayLength is measured after the @name prefix is written, and exactly 3
            ' characters follow the cut text, so every row ends at the same column and covers the
            ' previous one. With DisplayLength 60, a 75-character tweet shows its first 60
            ' characters and ..., while a 40-character tweet is padded to 60 and followed by 3
            ' spaces.
            Dim ThisDisplay As String = s.Text.PadRight(DisplayLength, " "c).Substring(0, DisplayLength)
            If s.Text.Length > ThisDisplay.Length Then
                ThisDisplay += "..."
            Else
                ThisDisplay += "   "
            End If
            ConsoleMethods.Write(ThisDisplay)

            Dim k As ConsoleKeyInfo = ConsoleMethods.ReadKey()
            Select Case k.Key
                Case ConsoleKey.UpArrow
                    TweetIndex -= 1
                    If TweetIndex < 0 Then
                        TweetIndex = FilteredTimeline.Count - 1
                    End If
                Case ConsoleKey.DownArrow
                    TweetIndex += 1
                    If TweetIndex > FilteredTimeline.Count - 1 Then
                        TweetIndex = 0
                    End If
                Case ConsoleKey.Escape
                    ConsoleMethods.WriteLine()
                    ConsoleMethods.WriteLine("(cancelled)")
                    Exit Do
                Case ConsoleKey.Enter
                    TweetID = s.ID
                    ConsoleMethods.WriteLine()
            End Select
        Loop Until TweetID > 0 'user chooses a tweet
        Console.CursorVisible = True
        Return TweetID
    End Function

    ''' <summary>
    ''' Lists seven colors, each printed in its own color, and reads a digit from 1 to 7. An empty
    ''' key result is treated as cancellation and returns Black, which the menu does not offer, so
    ''' callers can tell the two cases apart.
    ''' </summary>
    Public Function SelectColor() As ConsoleColor
        ConsoleMethods.WriteLine()
        ' Gray is reset before each label so only the color name shows in its color.
        Console.ForegroundColor = ConsoleColor.Gray
        ConsoleMethods.Write("[1] - ")
        Console.ForegroundColor = ConsoleColor.White
        ConsoleMethods.WriteLine("White")

        Console.ForegroundColor = ConsoleColor.Gray
        ConsoleMethods.Write("[2] - ")
        Console.ForegroundColor = ConsoleColor.Yellow
        ConsoleMethods.WriteLine("Yellow")

        Console.ForegroundColor = ConsoleColor.Gray
        ConsoleMethods.Write("[3] - ")
        Console.ForegroundColor = ConsoleColor.Gray
        ConsoleMethods.WriteLine("Gray")

        Console.ForegroundColor = ConsoleColor.Gray
        ConsoleMethods.Write("[4] - ")
        Console.ForegroundColor = ConsoleColor.Blue
        ConsoleMethods.WriteLine("Blue")

        Console.ForegroundColor = ConsoleColor.Gray
        ConsoleMethods.Write("[5] - ")
        Console.ForegroundColor = ConsoleColor.Cyan
        ConsoleMethods.WriteLine("Cyan")

        Console.ForegroundColor = ConsoleColor.Gray
        ConsoleMethods.Write("[6] - ")
        Console.ForegroundColor = ConsoleColor.Red
        ConsoleMethods.WriteLine("Red")

        Console.ForegroundColor = ConsoleColor.Gray
        ConsoleMethods.Write("[7] - ")
        Console.ForegroundColor = ConsoleColor.Green
        ConsoleMethods.WriteLine("Green")

        Console.ForegroundColor = ConsoleColor.Gray
        ConsoleMethods.Write("Choice (ESCAPE cancels):")
        Dim k As String = ConsoleMethods.ReadKey("1234567")
        If k <> String.Empty Then
            Select Case k
                Case "1"
                    ConsoleMethods.WriteLine("White")
                    Return ConsoleColor.White
                Case "2"
                    ConsoleMethods.WriteLine("Yellow")
                    Return ConsoleColor.Yellow
                Case "3"
                    ConsoleMethods.WriteLine("Gray")
                    Return ConsoleColor.Gray
                Case "4"
                    ConsoleMethods.WriteLine("Blue")
                    Return ConsoleColor.Blue
                Case "5"
                    ConsoleMethods.WriteLine("Cyan")
                    Return ConsoleColor.Cyan
                Case "6"
                    ConsoleMethods.WriteLine("Red")
                    Return ConsoleColor.Red
                Case "7"
                    ConsoleMethods.WriteLine("Green")
                    Return ConsoleColor.Green
            End Select
        Else 'user cancelled
            Return ConsoleColor.Black
        End If

    End Function

    Public Sub ShowHelp()
        ConsoleMethods.WriteLine(My.Resources.Help)
    End Sub

    Public Sub ShowHelpInBrowser()
        If ConsoleMethods.ReadYesNo("Help will open in a web browser.  Are you sure? (Y/N):") Then
            ' The help page is looked for beside the executable in the application folder.
            Dim HelpPath As String = String.Format("{0}\{1}", My.Application.Info.DirectoryPath, "QuitterHelp.html")
            OpenWebBrowser(HelpPath)
        End If
        ConsoleMethods.WriteLine()
    End Sub

    ''' <summary>
    ''' Creates a new client on every call, authenticated with the application's consumer key pair
    ''' and the user's stored token pair. The first call made while a token is stored also fetches
    ''' account information to record the remaining API hits in _HitsRemaining; later calls skip
    ''' this because the value is then set.
    ''' </summary>
    Public Function GetTwitterObject() As TwitterVB.Twitter
        Dim Twitter As New TwitterVB.Twitter
        Twitter.AuthenticateWith(_ConsumerKey, _ConsumerKeySecret, _Settings.Token, _Settings.TokenSecret)

        If Not _HitsRemaining.HasValue And (_Settings.Token <> String.Empty) Then
            Twitter.AccountMethods.GetAccountInformation()
            _HitsRemaining = Twitter.RemainingHits
        End If
        Return Twitter
    End Function

    Public Sub OpenWebBrowser(ByVal URL As String)
        System.Diagnostics.Process.Start(URL)
    End Sub

    Public Function ShortenURL(ByVal URLToShorten As String) As String
        Dim ShortenedURL As String
        ' Names must match exactly; an empty or unknown setting falls back to the same shortener
        ' as the default.
        Select Case _Settings.URLShortener
            Case "TinyUrl.com"
                ShortenedURL = URLShortenerMethods.ShortenWithTinyUrl(URLToShorten)
            Case "Is.Gd"
                ShortenedURL = URLShortenerMethods.ShortenWithIsGd(URLToShorten)
            Case Else
                ShortenedURL = URLShortenerMethods.ShortenWithTinyUrl(URLToShorten)
        End Select
        Return ShortenedURL
    End Function

    ''' <summary>
    ''' Concatenates every group's hot key in list order; returns an empty string when there are no
    ''' groups.
    ''' </summary>
    Public Function GetGroupHotKeys() As String
        Dim sb As New StringBuilder
        For Each g As Group In _Settings.Groups
            sb.Append(g.HotKey)
        Next
        Return sb.ToString()
    End Function

    Public Function GetGroupFromHotKey(ByVal HotKey As String) As Group
        Dim LookForGroup As Group = Nothing
        For Each g As Group In _Settings.Groups
            ' The comparison ignores case, and because the loop never exits early, the last group
            ' with a matching key wins; Nothing is returned when none match.
            If g.HotKey.ToUpper = HotKey.ToUpper Then LookForGroup = g
        Next
        Return LookForGroup
    End Function

    ''' <summary>
    ''' Removes every &amp;nbsp; entity regardless of case and returns an empty string when only
    ''' spaces remain, so "&amp;NBSP; &amp;nbsp;" gives "" while "hi&amp;nbsp;there" gives
    ''' "hithere".
    ''' </summary>
    Public Function CleanPostText(ByVal Text As String) As String
        Dim s As String = String.Empty
        If Text.Length > 0 Then
            s = Replace(Text, "&nbsp;", String.Empty, , , vbTextCompare)
            If s.Replace(" ", String.Empty).Length = 0 Then
                s = String.Empty
            End If
        Else
            s = String.Empty
        End If
        Return s
    End Function

    ''' <summary>
    ''' Decodes only &amp;lt; and &amp;gt;, leaving other entities such as &amp;amp; as they are,
    ''' and removes CR and LF so a tweet prints on one line; "a&amp;lt;b", a line break and "c"
    ''' become "a&lt;bc".
    ''' </summary>
    Public Function CleanTweetText(ByVal Text As String) As String
        Dim s As String = String.Empty

        s = Replace(Text, "&lt;", "<", , , vbTextCompare)
        s = Replace(s, "&gt;", ">", , , vbTextCompare)
        s = s.Replace(vbCr, String.Empty)
        s = s.Replace(vbLf, String.Empty)
        Return s
    End Function

    Public Sub LoadFriends()
        Dim twitter As TwitterVB.Twitter = GetTwitterObject()
        ' Replaces the whole _Friends list with every friend the client returns, so SelectFriend
        ' sees fresh data.
        _Friends = twitter.UserMethods.AllFriends()
    End Sub

    Public Function GetTweetByID(ByVal TweetID As Long) As TwitterVB.TwitterStatus
        Dim LookForTweet As TwitterVB.TwitterStatus = Nothing
        ' Scans the whole timeline; when an ID appears more than once the last occurrence is
        ' returned, and Nothing is returned when it is absent.
        For i As Integer = 0 To _Timeline.Count - 1
            If _Timeline.Item(i).ID = TweetID Then
                LookForTweet = _Timeline.Item(i)
            End If
        Next
        Return LookForTweet
    End Function

    ''' <summary>
    ''' Takes the user from the first status of the account's own timeline; with no tweets it
    ''' returns a new, empty TwitterUser.
    ''' </summary>
    Public Function GetCurrentUser() As TwitterVB.TwitterUser
        Dim twitter As TwitterVB.Twitter = GetTwitterObject()
        Dim ul As List(Of TwitterVB.TwitterStatus) = twitter.TimelineMethods.UserTimeLine()
        If ul.Count > 0 Then
            Return ul(0).TwitterUser
        Else
            Return New TwitterVB.TwitterUser
        End If
    End Function

    ''' <summary>
    ''' Fetches an XML version file and compares its latestversion with the running assembly
    ''' version. If the file is newer and the user agrees, downloads the file named by filename from
    ''' latestversionurl into the application folder.
    ''' </summary>
    Public Sub CheckForUpdates()
        Try
            Dim page As String = GetWebPage("https://www.updates.example/version.xml")
            Dim doc As New XmlDocument
            doc.LoadXml(page)


            Dim latestversion As New Version(doc.SelectSingleNode("//latestversion").InnerText)
            Dim currentversion As Version = My.Application.Info.Version
            ' Version compares part by part, so 1.2.10 counts as newer than 1.2.9, unlike a plain
            ' string comparison.
            If latestversion > currentversion Then
                ConsoleMethods.WriteLine("There is a new version of Quitter available.")
                ConsoleMethods.WriteLine(String.Format("You are using {0}", currentversion.ToString))
                ConsoleMethods.WriteLine(String.Format("The new version is {0}", latestversion.ToString))
                If ConsoleMethods.ReadYesNo("Would you like to download the new version? (Y/N): ") Then
                    Dim FileName As String = doc.SelectSingleNode("//filename").InnerText
                    ConsoleMethods.Write("Downloading...")
                    DownloadFile(doc.SelectSingleNode("//latestversionurl").InnerText, FileName)
                    ConsoleMethods.WriteLine("Success!")
                    ConsoleMethods.WriteLine(String.Format("The ""{0}"" file was placed in your Quitter folder.", FileName))
                    If ConsoleMethods.ReadYesNo("Would you like to exit Quitter now so you can unzip the new version? (Y/N): ") Then
                        ' After Enter is pressed, End stops the whole process at once without
                        ' returning to the caller.
                        ConsoleMethods.WriteLine("Press [ENTER] to close Quitter.  See you in a few!")
                        Console.ReadLine()
                        End
                    Else
                        ConsoleMethods.WriteLine("Okay, then!")
                        Console.ReadLine()
                    End If
                Else
                    ConsoleMethods.WriteLine("Okay, then!")
                End If
            Else
                ConsoleMethods.WriteLine("You are running the latest version of Quitter.")
            End If
        Catch ex As Exception
            ' Any failure, including a malformed version file or a rejected file name, overwrites
            ' error.txt with just the exception message and lets the program continue after Enter.
            Dim sw As New System.IO.StreamWriter(My.Application.Info.DirectoryPath & "\error.txt")
            sw.Write(ex.Message)
            sw.Close()
            ConsoleMethods.WriteLine("There was a problem when checking for updates.")
            ConsoleMethods.WriteLine("A file called ""error.txt"" was created in your Quitter folder.")
            ConsoleMethods.WriteLine("Please consider sending this file to sam@support.example so he can fix the problem.")
            ConsoleMethods.WriteLine("In the meantime, you should still be able to use Quitter.")
            ConsoleMethods.WriteLine("Press [ENTER] to continue.")
            Console.ReadLine()
        End Try
    End Sub

    ''' <summary>
    ''' Performs a plain GET and returns the whole body decoded as UTF-8; errors such as HTTP
    ''' failure statuses surface as exceptions from GetResponse.
    ''' </summary>
    Public Function GetWebPage(ByVal URL As String) As String
        Dim request As HttpWebRequest = DirectCast(System.Net.WebRequest.Create(New Uri(URL)), HttpWebRequest)
        With request
            .Method = "GET"
            .MaximumAutomaticRedirections = 4
            ' This limit is measured in kilobytes, so the response headers may total up to 4 KB.
            .MaximumResponseHeadersLength = 4
            .ContentLength = 0
        End With
        Dim response As HttpWebResponse = DirectCast(request.GetResponse(), HttpWebResponse)
        Dim reader As New StreamReader(response.GetResponseStream(), System.Text.Encoding.UTF8)
        Dim responseString As String = reader.ReadToEnd()
        response.Close()
        reader.Close()
        Return responseString
    End Function

    ''' <summary>
    ''' Saves the file at FileURL into the application folder under Filename and returns True; it
    ''' throws, rather than returning False, when the name is rejected or the download fails.
    ''' </summary>
    Public Function DownloadFile(ByVal FileURL As String, ByVal Filename As String) As Boolean
        Dim BaseFolder As String = Path.GetFullPath(My.Application.Info.DirectoryPath)
        ' The trailing separator keeps the prefix test below from accepting a sibling folder whose
        ' name merely starts with the same text.
        If Not BaseFolder.EndsWith(Path.DirectorySeparatorChar.ToString()) Then
            BaseFolder &= Path.DirectorySeparatorChar
        End If
        Dim TargetPath As String = Path.GetFullPath(Path.Combine(BaseFolder, Filename))
        ' Rejects names that resolve outside the folder or to the folder itself. For example,
        ' ..\x.zip or an absolute path in another folder fails, while update.zip resolves to a
        ' file inside the folder and passes.
        If Not TargetPath.StartsWith(BaseFolder, StringComparison.OrdinalIgnoreCase) OrElse TargetPath.Length = BaseFolder.Length Then
            Throw New ArgumentException("The file name must refer to a file in the Quitter folder.", "Filename")
        End If
        Dim request As HttpWebRequest = CType(HttpWebRequest.Create(FileURL), HttpWebRequest)
        Dim response As HttpWebResponse = CType(request.GetResponse(), HttpWebResponse)
        Using reader As Stream = response.GetResponseStream()
            ' VB array bounds are inclusive, so this buffer holds 100001 bytes; the loop copies
            ' chunks until Read returns 0 at the end of the stream.
            Dim buffer As Byte() = New Byte(100000) {}
            ' FileMode.Create overwrites any existing file of the same name.
            Using stream As New FileStream(TargetPath, FileMode.Create, FileAccess.Write)
                Dim r As Integer = reader.Read(buffer, 0, buffer.Length)
                Do While (r > 0)
                    stream.Write(buffer, 0, r)
                    r = reader.Read(buffer, 0, buffer.Length)
                Loop
                stream.Close()
            End Using
        End Using
        Return True
    End Function

    Public Sub ShowErrorMessage()
        ConsoleMethods.WriteLine()
        ConsoleMethods.WriteLine()
        Console.ForegroundColor = ConsoleColor.Red
        ConsoleMethods.WriteLine("==Quitter has encountered an error=============================")
        ConsoleMethods.WriteLine("This could be just a Twitter hiccup, or a temporary network interruption.")
        ConsoleMethods.WriteLine("You can probably go back to using Quitter normally.")
        ConsoleMethods.WriteLine("If you continue to get this message, you can let Sam know at")
        ConsoleMethods.WriteLine("sam@support.example.  Tell him exactly what you were doing when")
        ConsoleMethods.WriteLine("you got this message.  Thanks!")
        ' Restores the configured text color after the red message.
        Console.ForegroundColor = _Settings.TextColor
    End Sub

  ''' <summary>
  ''' Overwrites error.txt with the given message instead of appending, so only the latest error is
  ''' kept.
  ''' </summary>
  Public Sub LogError(ByVal ErrorMessage As String)
    Using sw As New StreamWriter(My.Application.Info.DirectoryPath & "\error.txt")
      sw.WriteLine(ErrorMessage)
    End Using
  End Sub


End Module
