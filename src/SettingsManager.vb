Imports System.Xml
Imports System.Text
''' <summary>
''' Holds every user setting as public fields and keeps them in one XML file in the application
''' folder. Load reads the file, Reset writes the defaults, and Save rewrites the whole file from
''' the current field values.
''' </summary>
Public Class SettingsManager
    ''' <summary>
    ''' Ends with a backslash so the file name can be appended directly.
    ''' </summary>
    Private SettingsPath As String = My.Application.Info.DirectoryPath & "\"
    Private SettingsFilename As String = "quittersettings.xml"
    Public Token As String = String.Empty
    Public TokenSecret As String = String.Empty
    Public FilteredItems As New List(Of String)
    Public HighlightedItems As New List(Of String)
    Public Groups As New List(Of Group)
    Public URLShortener As String = String.Empty
    Public WindowTitle As String = String.Empty
    Public TextColor As ConsoleColor
    Public HighlightColor As ConsoleColor
    Public NumberOfTweets As Integer
    ''' <summary>
    ''' Holds the last document loaded or saved; each Save replaces it with a freshly parsed copy of
    ''' what was written.
    ''' </summary>
    Private SettingsXML As XmlDocument
    Public CheckForUpdates As Boolean = True
    Public StatusSortOrder As StatusSorter.SortMethod

    ''' <summary>
    ''' Returns True when the file was read, or when it was absent and Reset created it with
    ''' defaults. Any exception, including a missing required element such as oauthtokens,
    ''' urlshortener or colors, makes it return False and leaves in place the fields already loaded.
    ''' </summary>
    Public Function Load() As Boolean
        ' Set when a value had to be migrated or defaulted, so the file is rewritten once at the
        ' end in the current layout.
        Dim updatefile As Boolean = False
        Try
            Dim f As New System.IO.FileInfo(SettingsPath & SettingsFilename)
            If f.Exists Then
                Dim x As XmlNode
                SettingsXML = New XmlDocument
                SettingsXML.Load(SettingsPath & SettingsFilename)
                x = SettingsXML.SelectSingleNode("//oauthtokens")
                Token = x.Attributes.ItemOf("token").Value
                TokenSecret = x.Attributes.ItemOf("tokensecret").Value
                FilteredItems = New List(Of String)
                Dim ns As XmlNodeList = SettingsXML.SelectNodes("//filtereditems/filtereditem")
                For Each node As XmlNode In ns
                    FilteredItems.Add(node.InnerText)
                Next
                HighlightedItems = New List(Of String)
                ns = SettingsXML.SelectNodes("//highlighteditems/highlighteditem")
                For Each node As XmlNode In ns
                    HighlightedItems.Add(node.InnerText)
                Next
                Groups = New List(Of Group)
                ns = SettingsXML.SelectNodes("//groups/group")
                For Each node As XmlNode In ns
                    Dim g As New Group
                    g.Name = node.Attributes.ItemOf("groupname").Value
                    g.HotKey = node.Attributes.ItemOf("grouphotkey").Value
                    Dim members As New List(Of GroupMember)
                    ' Every child of a group element is read as a member and must carry a
                    ' screenname attribute and a numeric id attribute; CLng throws on a
                    ' non-numeric id.
                    For Each m As XmlNode In node.ChildNodes
                        Dim gm As New GroupMember
                        gm.ScreenName = m.Attributes.ItemOf("screenname").Value
                        gm.ID = CLng(m.Attributes.ItemOf("id").Value)
                        members.Add(gm)
                    Next
                    g.Members = members
                    Groups.Add(g)
                Next
                x = SettingsXML.SelectSingleNode("//urlshortener")
                URLShortener = x.InnerText
                ' A stored value of Tr.Im is swapped for the default shortener and the file is
                ' flagged for rewriting, so ShortenURL never receives it.
                If URLShortener = "Tr.Im" Then
                    URLShortener = "TinyUrl.com"
                    updatefile = True
                End If
                x = SettingsXML.SelectSingleNode("//windowtitle")
                WindowTitle = x.InnerText
                x = SettingsXML.SelectSingleNode("//colors")
                ' Enum.Parse expects the color name in the form Save writes it, for example
                ' Yellow; an unknown name throws and Load returns False.
                TextColor = CType([Enum].Parse(GetType(ConsoleColor), x.Attributes.ItemOf("textcolor").Value), ConsoleColor)
                HighlightColor = CType([Enum].Parse(GetType(ConsoleColor), x.Attributes.ItemOf("highlightcolor").Value), ConsoleColor)
                x = SettingsXML.SelectSingleNode("//numberoftweets")
                NumberOfTweets = Convert.ToInt32(x.InnerText)
                x = SettingsXML.SelectSingleNode("//checkforupdates")
                ' Files without this element get the default True and are rewritten so the element
                ' exists next time.
                If x Is Nothing Then
                    CheckForUpdates = True
                    updatefile = True
                Else
                    ' Only text equal to Boolean.TrueString, the form Save writes, enables checks;
                    ' any other text reads as False.
                    If x.InnerText = Boolean.TrueString Then
                        CheckForUpdates = True
                    Else
                        CheckForUpdates = False
                    End If
                End If
                x = SettingsXML.SelectSingleNode("//statussortorder")
                ' A missing sort order defaults to NewestLast and triggers a rewrite, as with
                ' checkforupdates.
                If x Is Nothing Then
                    StatusSortOrder = StatusSorter.SortMethod.NewestLast
                    updatefile = True
                Else
                    StatusSortOrder = CType([Enum].Parse(GetType(StatusSorter.SortMethod), x.InnerText), StatusSorter.SortMethod)
                End If
                ' Save runs inside the Try, so a write failure here also makes Load return False.
                If updatefile Then Save()
            Else
                Reset()
            End If
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Restores every default, including empty OAuth tokens and empty lists, and writes the file at
    ''' once; it returns whatever Save returns.
    ''' </summary>
    Public Function Reset() As Boolean
        FilteredItems = New List(Of String)
        HighlightedItems = New List(Of String)
        Groups = New List(Of Group)
        Token = String.Empty
        TokenSecret = String.Empty
        URLShortener = "TinyUrl.com"
        WindowTitle = "Quitter - A Quiet Little Twitter Client"
        TextColor = ConsoleColor.Gray
        HighlightColor = ConsoleColor.Yellow
        NumberOfTweets = 20
        CheckForUpdates = True
        StatusSortOrder = StatusSorter.SortMethod.NewestLast
        Return Save()
    End Function
    ''' <summary>
    ''' Builds the XML as text, then parses it with LoadXml before saving, so malformed output
    ''' throws before the file on disk is replaced. It returns True or throws, never False.
    ''' </summary>
    Public Function Save() As Boolean
        Dim sb As New StringBuilder
        With sb
            .Append("<?xml version=""1.0""?>")
            .AppendFormat(vbTab & "<quittersettings>")
            .AppendFormat(vbTab & "<oauthtokens token=""{0}"" tokensecret=""{1}"" />" & vbNewLine, Token, TokenSecret)
            .AppendLine(vbTab & "<filtereditems>")
            For Each s As String In FilteredItems
                ' SecurityElement.Escape turns characters such as < and & into entities, so filter
                ' text like a<b survives the round trip and reads back through InnerText
                ' unchanged.
                .AppendFormat(vbTab & vbTab & "<filtereditem>{0}</filtereditem>" & vbNewLine, System.Security.SecurityElement.Escape(s))
            Next
            .AppendLine(vbTab & "</filtereditems>")
            .AppendLine(vbTab & "<highlighteditems>")
            For Each s As String In HighlightedItems
                .AppendFormat(vbTab & vbTab & "<highlighteditem>{0}</highlighteditem>" & vbNewLine, System.Security.SecurityElement.Escape(s))
            Next
            .AppendLine(vbTab & "</highlighteditems>")
            .AppendLine(vbTab & "<groups>")
            For Each g As Group In Groups
                .AppendFormat(vbTab & vbTab & "<group groupname=""{0}"" grouphotkey=""{1}"">" & vbNewLine, System.Security.SecurityElement.Escape(g.Name), g.HotKey)
                For Each m As GroupMember In g.Members
                    .AppendFormat(vbTab & vbTab & vbTab & "<member screenname=""{0}"" id=""{1}"" />" & vbNewLine, m.ScreenName, m.ID)
                Next
                .AppendLine("</group>")
            Next
            .AppendLine("</groups>")
            .AppendFormat(vbTab & "<urlshortener>{0}</urlshortener>" & vbNewLine, URLShortener)
            .AppendFormat(vbTab & "<windowtitle>{0}</windowtitle>" & vbNewLine, System.Security.SecurityElement.Escape(WindowTitle))
            ' Enum values format as their names, for example Gray and Yellow, which is the form
            ' that Enum.Parse in Load reads back.
            .AppendFormat(vbTab & "<colors textcolor=""{0}"" highlightcolor=""{1}"" />", TextColor, HighlightColor)
            .AppendFormat(vbTab & "<numberoftweets>{0}</numberoftweets>", NumberOfTweets)
            ' Writes Boolean.TrueString or Boolean.FalseString, matching the exact comparison in
            ' Load.
            .AppendFormat(vbTab & "<checkforupdates>{0}</checkforupdates>", IIf(CheckForUpdates, Boolean.TrueString, Boolean.FalseString))
            .AppendFormat(vbTab & "<statussortorder>{0}</statussortorder>", StatusSortOrder)
            .AppendLine(vbTab & "</quittersettings>")
        End With
        ' Parsing first means SettingsXML always mirrors the text just written.
        SettingsXML = New XmlDocument
        SettingsXML.LoadXml(sb.ToString())
        SettingsXML.Save(SettingsPath & SettingsFilename)
        Return True
    End Function


End Class
