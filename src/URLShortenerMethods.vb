Public Module URLShortenerMethods

    Public Function ShortenWithTinyUrl(ByVal URL As String) As String
        Return AskShortener("http://tinyurl.com/api-create.php?url=", URL)
    End Function

    Public Function ShortenWithIsGd(ByVal URL As String) As String
        Return AskShortener("http://is.gd/create.php?format=simple&url=", URL)
    End Function

    'the services answer the short link as plain text; anything else, or no answer, leaves the URL as it is
    Private Function AskShortener(ByVal APIURL As String, ByVal URL As String) As String
        Try
            Dim Answer As String = GetWebPage(APIURL & Uri.EscapeDataString(URL)).Trim()
            If Uri.IsWellFormedUriString(Answer, UriKind.Absolute) Then Return Answer
        Catch ex As System.Net.WebException
        End Try
        Return URL
    End Function

End Module
