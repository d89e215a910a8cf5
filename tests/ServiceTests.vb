Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports System.Xml
Imports Xunit

' The service as the EPG meets it: its real start, asked with raw HTTP on 127.0.0.1, its fetches sent
' to the video site's stand-in.
Public Class ServiceTests
    Private Const ListingPage As String = "http://www.youku.com/list/1"
    Private Shared ReadOnly started As New Lazy(Of Boolean)(AddressOf StartService)

    Private Shared Function StartService() As Boolean
        Dim free As New TcpListener(IPAddress.Loopback, 0)
        free.Start()
        Dim sitePort As Integer = CType(free.LocalEndpoint, IPEndPoint).Port
        free.Stop()
        ' Both servers loop forever, so they run on background threads, which do not keep the test
        ' process alive.
        Dim site As New Thread(Sub() YoukuSite.SiteServer.Main({sitePort.ToString})) With {.IsBackground = True}
        site.Start()
        WebRequest.DefaultWebProxy = New WebProxy("http://127.0.0.1:" & sitePort)
        Dim service As New Thread(AddressOf Program.Main) With {.IsBackground = True}
        service.Start()
        ' The service binds the fixed iListenPort, not a free one; this gives False if either port
        ' stays closed through every probe.
        Return Listening(sitePort) AndAlso Listening(Common.iListenPort)
    End Function

    Private Shared Function Listening(ByVal port As Integer) As Boolean
        For attempt As Integer = 1 To 100
            Try
                Using probe As New TcpClient("127.0.0.1", port)
                End Using
                Return True
            Catch ex As SocketException
                Thread.Sleep(100)
            End Try
        Next
        Return False
    End Function

    ''' <summary>
    ''' Asserts the start first, so each test fails at once if a server did not come up; the answer
    ''' is read until the service closes the connection, then decoded as GB2312.
    ''' </summary>
    Private Shared Function Send(ByVal request As String) As String
        Assert.True(started.Value)
        Using client As New TcpClient("127.0.0.1", Common.iListenPort)
            Dim bytes() As Byte = Encoding.ASCII.GetBytes(request)
            client.GetStream().Write(bytes, 0, bytes.Length)
            Dim answer As New IO.MemoryStream
            client.GetStream().CopyTo(answer)
            Return Encoding.GetEncoding("GB2312").GetString(answer.ToArray())
        End Using
    End Function

    ' The request URL for the action fields, in the form the service writes into its answers.
    Private Shared Function Url(ByVal ParamArray fields() As String) As String
        ' Fields are joined by tabs, UTF-8 encoded and put into the path as Base64, so
        ' Url("GetSubList", "2") ends in the Base64 of GetSubList, a tab and 2.
        Return "http://127.0.0.1:" & Common.iListenPort & "/" & Convert.ToBase64String(Encoding.UTF8.GetBytes(String.Join(vbTab, fields)))
    End Function

    Private Shared Function Ask(ByVal ParamArray fields() As String) As String
        Return Follow(Url(fields))
    End Function

    ' Sends a URL from an answer as the EPG does.
    Private Shared Function Follow(ByVal link As String) As String
        Return Send("GET " & link.Substring(link.IndexOf("/"c, 7)) & " HTTP/1.1" & vbCrLf & "Host: 127.0.0.1" & vbCrLf & vbCrLf)
    End Function

    Private Shared Function Parse(ByVal answer As String) As XmlDocument
        ' The service's head ends its lines with bare LF; the XML is taken from its declaration
        ' on.
        Assert.StartsWith("HTTP/1.1 200 OK" & vbLf, answer)
        Dim document As New XmlDocument
        document.LoadXml(answer.Substring(answer.IndexOf("<?xml")))
        Return document
    End Function

    Private Shared Function Attribute(ByVal document As XmlDocument, ByVal path As String, ByVal name As String) As String
        Return document.SelectSingleNode(path).Attributes(name).Value
    End Function

    Private Shared Function Names(ByVal document As XmlDocument) As String()
        Return document.SelectNodes("data/FilmClassList/FilmClass").Cast(Of XmlElement).Select(Function(e) e.GetAttribute("Name")).ToArray()
    End Function

    Private Shared Function EpisodeList() As XmlDocument
        ' Follows the first show's ActionUrl on the main list, a GetSecondMainList request, to
        ' that show's first episode page.
        Return Parse(Follow(Attribute(Parse(Ask("GetMainList", ListingPage)), "data/FilmClassList/FilmClass", "ActionUrl")))
    End Function

    Private Shared Function EpisodeInfo() As XmlDocument
        ' Follows the first episode's ActionUrl on that page to the episode's info.
        Return Parse(Follow(Attribute(EpisodeList(), "data/FilmClassList/FilmClass", "ActionUrl")))
    End Function

    <Fact>
    Public Sub UnknownActionGetsTheHeadAloneAndTheServiceOutlivesAThrowingRequest()
        Dim head As String = Ask("NoSuchAction", "x")
        Assert.StartsWith("HTTP/1.1 200 OK" & vbLf, head)
        Assert.EndsWith("Content-Type: text/html;charset=GB2312" & vbLf & vbLf, head)

        Assert.Equal("", Ask(Common.ControlList.GetMainList.ToString))
        Assert.StartsWith("HTTP/1.1 200 OK" & vbLf, Ask("NoSuchAction", "x"))
    End Sub

    <Fact>
    Public Sub TextWithoutARequestLineGetsNothing()
        Assert.Equal("", New ProcessClass().ProcessQuery("POST / HTTP/1.0" & vbCrLf & vbCrLf))
    End Sub

    <Fact>
    Public Sub GetMainListGivesTheFirstShowsOfTheListing()
        Dim list As XmlDocument = Parse(Ask("GetMainList", ListingPage))
        Assert.Equal("首页>>综艺娱乐>>", list.SelectSingleNode("data/RootTip").InnerText)
        ' The third page holds only five shows (next test), yet PageCount is 4: two listing pages
        ' of 20 shows make four EPG pages of 10.
        Assert.Equal("4", Attribute(list, "data/FilmClassList", "PageCount"))
        Assert.Equal(Url("GetSubList", "2"), Attribute(list, "data/FilmClassList", "NextPage"))
        Assert.Equal(10, Names(list).Length)
        Assert.Equal("星光剧场　２０２６", Names(list)(0))
        ' The listed name is in full-width characters, while the URL keeps the title in the site's
        ' half-width form.
        Assert.Equal(Url("GetSecondMainList", "http://www.youku.com/show/1", "星光剧场 2026"), Attribute(list, "data/FilmClassList/FilmClass", "ActionUrl"))
    End Sub

    <Fact>
    Public Sub GetSubListFollowsOnIntoTheSecondListingPage()
        ' EPG page 2 is the second half of listing page 1; page 3 starts on listing page 2.
        Dim page2 As XmlDocument = Parse(Follow(Attribute(Parse(Ask("GetMainList", ListingPage)), "data/FilmClassList", "NextPage")))
        Assert.Equal("历史回声", Names(page2)(0))
        Dim page3 As XmlDocument = Parse(Follow(Attribute(page2, "data/FilmClassList", "NextPage")))
        Assert.Equal("3", Attribute(page3, "data/FilmClassList", "CurPage"))
        Assert.Equal(Url("GetSubList", "2"), Attribute(page3, "data/FilmClassList", "PreviousPage"))
        Assert.Equal({"新闻眼", "笑口常开", "自然探索", "民间故事", "明星访谈"}, Names(page3))
    End Sub

    <Fact>
    Public Sub GetSecondMainListGivesTheFirstEpisodesOfAShow()
        Dim list As XmlDocument = EpisodeList()
        Assert.Equal("5", Attribute(list, "data/FilmClassList", "PageCount"))
        Assert.Equal(10, Names(list).Length)
        Assert.Equal("星光剧场　２０２６　第１集", Names(list)(0))
    End Sub

    <Fact>
    Public Sub GetSecondSubListReadsTheSitesLaterEpisodePages()
        Dim page2 As XmlDocument = Parse(Follow(Attribute(EpisodeList(), "data/FilmClassList", "NextPage")))
        Dim page3 As XmlDocument = Parse(Follow(Attribute(page2, "data/FilmClassList", "NextPage")))
        Assert.Equal("3", Attribute(page3, "data/FilmClassList", "CurPage"))
        ' EPG page 3 holds episodes 21 to 30, the first half of the site's second episode page of
        ' 20.
        Assert.Equal("星光剧场　２０２６　第２１集", Names(page3)(0))
        Assert.Equal("星光剧场　２０２６　第３０集", Names(page3)(9))
    End Sub

    <Fact>
    Public Sub GetFilmInfoDescribesTheEpisode()
        Dim info As XmlDocument = EpisodeInfo()
        ' Unlike the list names, the info keeps the site's half-width title.
        Assert.Equal("星光剧场 2026 第1集", Attribute(info, "data/FilmInfo", "Name"))
        Assert.Equal("星光剧场 2026 第1集：星光剧场 2026的第1期节目", Attribute(info, "data/FilmInfo", "FilmCommend"))
        Assert.Equal(Url("GetVideoList", "http://www.youku.com/player/1/1.swf"), Attribute(info, "data/FilmVideoList/FilmVideoType", "Action"))
    End Sub

    <Fact>
    Public Sub GetVideoListGivesThePlayerUrl()
        Dim videos As XmlDocument = Parse(Follow(Attribute(EpisodeInfo(), "data/FilmVideoList/FilmVideoType", "Action")))
        Assert.Equal("http://www.youku.com/player/1/1.swf", Attribute(videos, "data/FilmVideoList/FilmVideoUrl", "ActionUrl"))
    End Sub
End Class
