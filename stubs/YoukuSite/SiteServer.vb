' Stand-in for the video site (www.youku.com), not part of the service. It listens on 127.0.0.1 at the
' port on its command line and builds each page that the service reads from catalogue.txt (one show a
' line: title, tab, number of episodes). Requests come in proxy form (start the service with
' http_proxy=http://127.0.0.1:PORT) or plain; any other path is a 404.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Text.RegularExpressions

Public Module SiteServer
    Private Const Site As String = "http://www.youku.com"
    ' Page sizes of the site: shows on a listing page, episodes on an episode-list page.
    Private Const ListingPageSize As Integer = 20
    Private Const EpisodePageSize As Integer = 20
    Private ReadOnly shows As New List(Of String())

    Sub Main(ByVal args() As String)
        For Each line As String In File.ReadAllLines(Path.Combine(AppContext.BaseDirectory, "catalogue.txt"))
            If line <> "" Then shows.Add(line.Split(vbTab))
        Next
        Dim listener As New TcpListener(IPAddress.Loopback, CInt(args(0)))
        listener.Start()
        Console.WriteLine("Video site stand-in listening on 127.0.0.1:" & args(0))
        Do
            Using client As TcpClient = listener.AcceptTcpClient()
                Dim reader As New StreamReader(client.GetStream(), Encoding.ASCII)
                Dim requestLine As String = reader.ReadLine()
                If requestLine Is Nothing Then Continue Do
                Dim target As String = requestLine.Split(" "c)(1)
                Do While reader.ReadLine() <> ""
                Loop
                If target.StartsWith("http://") Then target = New Uri(target).AbsolutePath
                Dim body As String = Page(target)
                Dim bytes() As Byte = Encoding.UTF8.GetBytes(If(body, ""))
                Dim head As String = If(body Is Nothing, "HTTP/1.1 404 Not Found", "HTTP/1.1 200 OK" & vbCrLf & "Content-Type: text/html; charset=utf-8") &
                    vbCrLf & "Content-Length: " & bytes.Length & vbCrLf & "Connection: close" & vbCrLf & vbCrLf
                client.GetStream().Write(Encoding.ASCII.GetBytes(head))
                client.GetStream().Write(bytes)
            End Using
        Loop
    End Sub

    ' Builds the page at a path of the site: /list/N, /show/S, /show/S/episodes/N, /show/S/episode/E;
    ' Nothing where there is none.
    Private Function Page(ByVal target As String) As String
        Dim m As Match = Regex.Match(target, "^/(list|show)/(\d+)(?:/(episodes|episode)/(\d+))?$")
        If Not m.Success Then Return Nothing
        Dim n As Integer = CInt(m.Groups(2).Value)
        If m.Groups(1).Value = "list" Then
            Return If(InRange(n, Pages(shows.Count, ListingPageSize)), Listing(n), Nothing)
        End If
        If Not InRange(n, shows.Count) Then Return Nothing
        Dim title As String = shows(n - 1)(0)
        Dim episodes As Integer = CInt(shows(n - 1)(1))
        Dim k As Integer = If(m.Groups(4).Success, CInt(m.Groups(4).Value), 0)
        Select Case m.Groups(3).Value
            Case ""
                Return "<html><body><h1>" & title & "</h1><a charset=""404-01-02"" href=""" & Site & "/show/" & n & "/episodes/1"" target=""_blank"">全部</a></body></html>"
            Case "episodes"
                Return If(InRange(k, Pages(episodes, EpisodePageSize)), EpisodeList(n, k, episodes), Nothing)
            Case Else
                If Not InRange(k, episodes) Then Return Nothing
                Return "<html><head><meta name=""description"" content=""" & Description(n, k) & """ />" & vbCrLf &
                    "</head><body><input type=""hidden"" id=""link2"" value=""" & PlayerUrl(n, k) & """ /></body></html>"
        End Select
    End Function

    Private Function Listing(ByVal n As Integer) As String
        Dim html As New StringBuilder("<html><body><ul class=""pages"">")
        For k As Integer = 1 To Pages(shows.Count, ListingPageSize)
            If k <> n Then html.Append("<li><a onclick=""go(" & k & ")"" href=""" & Site & "/list/" & k & """ charset=""401-01"">" & k & "</a></li>")
        Next
        html.Append("</ul>" & vbCrLf & "<ul>")
        For s As Integer = (n - 1) * ListingPageSize + 1 To Math.Min(n * ListingPageSize, shows.Count)
            html.Append("<li class=""p_link""><a title=""" & shows(s - 1)(0) & """ href=""" & Site & "/show/" & s & """><img src=""" & Site & "/pic/" & s & ".jpg"" alt="""" /></a><span>" & shows(s - 1)(0) & "</span></li>")
        Next
        Return html.Append("</ul></body></html>").ToString()
    End Function

    Private Function EpisodeList(ByVal s As Integer, ByVal n As Integer, ByVal count As Integer) As String
        Dim first As Integer = (n - 1) * EpisodePageSize + 1
        Dim last As Integer = Math.Min(n * EpisodePageSize, count)
        Dim html As New StringBuilder("<html><body><div class=""showList"">第<span class=""num"">" & first & "-" & last & "/" & count & "</span>条" & vbCrLf & "<div class=""collgrid4w"">")
        For e As Integer = first To last
            Dim title As String = EpisodeTitle(s, e)
            html.Append("<ul><li class=""v_link""><a charset=""402-01"" href=""" & Site & "/show/" & s & "/episode/" & e & """ target=""video""></a></li><li class=""v_title"">" & title &
                "</li><li class=""v_thumb""><img src=""" & Site & "/pic/" & s & "/" & e & ".jpg"" alt=""" & title & """ title=""" & title & """/></li></ul>")
        Next
        html.Append("</div><!-- .collgrid4w --><ul class=""pages"">")
        For k As Integer = 1 To Pages(count, EpisodePageSize)
            If k <> n Then html.Append("<li><a onclick=""go(" & k & ");return false"" title='" & k & "' href=""/show/" & s & "/episodes/" & k & """>" & k & "</a></li>")
        Next
        Return html.Append("</ul></div><!-- .showList --></body></html>").ToString()
    End Function

    Private Function EpisodeTitle(ByVal s As Integer, ByVal e As Integer) As String
        Return shows(s - 1)(0) & " 第" & e & "集"
    End Function

    Private Function Description(ByVal s As Integer, ByVal e As Integer) As String
        Return EpisodeTitle(s, e) & "：" & shows(s - 1)(0) & "的第" & e & "期节目"
    End Function

    Private Function PlayerUrl(ByVal s As Integer, ByVal e As Integer) As String
        Return Site & "/player/" & s & "/" & e & ".swf"
    End Function

    Private Function Pages(ByVal items As Integer, ByVal pageSize As Integer) As Integer
        Return CInt(Math.Ceiling(items / pageSize))
    End Function

    Private Function InRange(ByVal value As Integer, ByVal last As Integer) As Boolean
        Return value >= 1 AndAlso value <= last
    End Function
End Module
