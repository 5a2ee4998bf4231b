' Stand-in for the TwitterVB library and the Twitter service behind it, compiled into Quitter.
' It is not the real library and reaches no server: it keeps the service's data in the XML file
' named by the TWITTER_DATA environment variable (see stubs/twitter.xml), answers every call from
' that data and writes changes back.
Namespace TwitterVB
    Public Class TwitterUser
        Public Property ID As Long
        Public Property ScreenName As String = String.Empty
    End Class

    Public Class TwitterStatus
        Public Property ID As Long
        Public Property Text As String
        Public Property Created As DateTime
        Public Property TwitterUser As TwitterUser
    End Class

    Public Class Twitter
        Public Property Token As String
        Public Property TokenSecret As String
        Public Property RemainingHits As Long
        ' The library groups its calls; here one object answers them all.
        Public ReadOnly Property AccountMethods As Twitter = Me
        Public ReadOnly Property UserMethods As Twitter = Me
        Public ReadOnly Property TimelineMethods As Twitter = Me
        Public ReadOnly Property StatusMethods As Twitter = Me
        Public ReadOnly Property DirectMessageMethods As Twitter = Me
        Private Data As XDocument

        ''' <summary>
        ''' ConsumerKey and ConsumerKeySecret are ignored in this stub; the library uses them to
        ''' sign each OAuth request.
        ''' </summary>
        Public Sub AuthenticateWith(ByVal ConsumerKey As String, ByVal ConsumerKeySecret As String, ByVal Token As String, ByVal TokenSecret As String)
            Me.Token = Token
            Me.TokenSecret = TokenSecret
        End Sub

        Public Function GetAuthorizationLink() As String
            ' The token is made up locally, whereas the library first asks the service for a
            ' request token.
            Return "http://twitter.com/oauth/authorize?oauth_token=" & Guid.NewGuid().ToString("N")
        End Function

        Public Function ValidatePIN(ByVal PIN As String) As Boolean
            ' Any user's PIN in the data file is accepted, unrelated to the link shown; the
            ' service only accepts the PIN it issued for that request token.
            Dim u As XElement = XDocument.Load(DataPath).Root.<user>.FirstOrDefault(Function(x) x.@pin = PIN)
            If u Is Nothing Then Return False
            Token = u.@token
            TokenSecret = u.@tokensecret
            Return True
        End Function

        Public Function GetAccountInformation() As TwitterUser
            Return ToUser(Account())
        End Function

        Public Function AllFriends() As List(Of TwitterUser)
            Return Account().<friend>.Select(Function(f) ToUser(FindUser(f.@id))).ToList()
        End Function

        Public Function UserTimeLine() As List(Of TwitterStatus)
            Return Statuses({Account().@id}, Integer.MaxValue)
        End Function

        Public Function HomeTimeLine(ByVal Count As Integer) As List(Of TwitterStatus)
            Dim u As XElement = Account()
            Return Statuses(u.<friend>.Select(Function(f) f.@id).Concat({u.@id}), Count)
        End Function

        Public Function Update(ByVal Text As String) As TwitterStatus
            Dim u As XElement = Account()
            Dim ID As Long = Data.Root.<status>.Select(Function(s) CLng(s.@id)).DefaultIfEmpty().Max() + 1
            Data.Root.Add(<status id=<%= ID %> userid=<%= u.@id %> created=<%= DateTime.UtcNow %>><%= Text %></status>)
            Data.Save(DataPath)
            Return ToStatus(Data.Root.<status>.Last())
        End Function

        Public Sub SendDirectMessage(ByVal UserID As Long, ByVal Text As String)
            Dim u As XElement = Account()
            Data.Root.Add(<directmessage from=<%= u.@id %> to=<%= FindUser(UserID).@id %> created=<%= DateTime.UtcNow %>><%= Text %></directmessage>)
            Data.Save(DataPath)
        End Sub

        Private Shared ReadOnly Property DataPath As String
            Get
                Return Environment.GetEnvironmentVariable("TWITTER_DATA")
            End Get
        End Property

        ' Finds the account of this token pair and uses one of its hits, as the service does.
        Private Function Account() As XElement
            Data = XDocument.Load(DataPath)
            Dim u As XElement = Data.Root.<user>.FirstOrDefault(Function(x) x.@token = Token AndAlso x.@tokensecret = TokenSecret)
            If u Is Nothing Then Throw New System.Net.WebException("The remote server returned an error: (401) Unauthorized.")
            If CLng(u.@remaininghits) <= 0 Then Throw New System.Net.WebException("The remote server returned an error: (400) Bad Request. Rate limit exceeded.")
            RemainingHits = CLng(u.@remaininghits) - 1
            u.@remaininghits = RemainingHits
            Data.Save(DataPath)
            Return u
        End Function

        Private Function FindUser(ByVal ID As String) As XElement
            Dim u As XElement = Data.Root.<user>.FirstOrDefault(Function(x) x.@id = ID)
            If u Is Nothing Then Throw New System.Net.WebException("The remote server returned an error: (404) Not Found.")
            Return u
        End Function

        Private Function ToUser(ByVal u As XElement) As TwitterUser
            Return New TwitterUser With {.ID = CLng(u.@id), .ScreenName = u.@screenname}
        End Function

        Private Function ToStatus(ByVal s As XElement) As TwitterStatus
            Return New TwitterStatus With {.ID = CLng(s.@id), .Text = s.Value, .Created = CType(s.Attribute("created"), DateTime), .TwitterUser = ToUser(FindUser(s.@userid))}
        End Function

        ' The statuses of these users, newest first, at most Count.
        Private Function Statuses(ByVal UserIDs As IEnumerable(Of String), ByVal Count As Integer) As List(Of TwitterStatus)
            Return Data.Root.<status>.Where(Function(s) UserIDs.Contains(s.@userid)).Select(AddressOf ToStatus).OrderByDescending(Function(s) s.Created).Take(Count).ToList()
        End Function
    End Class
End Namespace
