' Scrapes Youku HTML pages with regular expressions to pull out page links, video entries, page
' counts and film details. Callers pass in page text already fetched and, where needed, arrays
' they have sized themselves, which the methods fill in place. The list methods store page links
' by page number and place video entries from a caller-chosen offset. The count methods decide how
' many list pages to request. None of the patterns use Singleline, so each match must sit on one
' line of the HTML.
Imports System.Text.RegularExpressions

Public Class YoukuProcess
    ''' <summary>
    ''' Prefixed to the relative hrefs that GetSubListPage finds; no other method uses it.
    ''' </summary>
    Private csSecondUrlRoot As String = "http://www.youku.com"

#Region "Youku 爬虫"

    Public Function GetServerListPage(ByVal csHttpData As String, ByRef serverUrl() As String) As Boolean
        Dim rgx As Regex
        Dim mc As MatchCollection

        rgx = New Regex("<li><a onclick=""(.+?)href=""(.+?)"" charset=""(.+?)"">(.+?)</a></li>", RegexOptions.IgnoreCase)
        mc = rgx.Matches(csHttpData)
        If mc.Count = 0 Then Return False
        Dim iPage As Integer
        For i As Integer = 0 To mc.Count - 1
            ' The link text is the page number and becomes the array index, so page 3's href goes
            ' to serverUrl(3) unchanged. Non-numeric text, and numbers beyond the caller's array,
            ' are skipped.
            If Integer.TryParse(mc(i).Groups(4).Value, iPage) AndAlso iPage >= 0 AndAlso iPage <= UBound(serverUrl) Then
                serverUrl(iPage) = mc(i).Groups(2).Value
            End If
        Next
        ' True means some link matched, even if none could be stored.
        Return True
    End Function

    Public Function GetPageObject(ByVal csHttpData As String, ByVal iStartAt As Integer, ByRef youkuList() As YoukuListObject) As Boolean
        Dim rgx As Regex
        Dim mc, mcTemp As MatchCollection

        rgx = New Regex("<li class=""p_link"">(.+?)</span></li>")
        mc = rgx.Matches(csHttpData)
        If mc.Count = 0 Then Return False
        For i As Integer = 0 To mc.Count - 1
            ' Block i is written to youkuList(i + iStartAt), so with iStartAt 20, three blocks
            ' fill slots 20 to 22. Blocks that would land past the end of the array are dropped.
            If i + iStartAt < 0 OrElse i + iStartAt > UBound(youkuList) Then Continue For
            rgx = New Regex("title=""(.+?)""", RegexOptions.IgnoreCase)
            mcTemp = rgx.Matches(mc(i).Value)
            ' Each block takes the first title, href and img src found inside it.
            youkuList(i + iStartAt).Title = mcTemp(0).Groups(1).Value

            mcTemp = Regex.Matches(mc(i).Value, "href=""(.+?)""")
            youkuList(i + iStartAt).UrlPath = mcTemp(0).Groups(1).Value

            mcTemp = Regex.Matches(mc(i).Value, "<img src=""(.+?)""")
            youkuList(i + iStartAt).PicPath = mcTemp(0).Groups(1).Value
        Next
        Return True
    End Function

    Public Function GetSubListPage(ByVal csHttpData As String, ByRef serverUrl() As String) As Boolean
        Dim rgx As Regex
        Dim mc As MatchCollection
        Dim csTemp As String

        rgx = New Regex("<div class=""collgrid4w"">(.+?)</div><!-- .showList -->")
        mc = rgx.Matches(csHttpData)
        If mc.Count = 0 Then
            Return False
        End If

        ' Only the first grid block is searched for page links.
        csTemp = mc(0).Groups(1).Value
        rgx = New Regex("return false"" title='(.+?)' href=""(.+?)"">(.+?)</a></li>", RegexOptions.IgnoreCase)
        mc = rgx.Matches(csTemp)
        If mc.Count = 0 Then
            Return False
        End If

        Dim iPage As Integer
        For i As Integer = 0 To mc.Count - 1
            If Integer.TryParse(mc(i).Groups(3).Value, iPage) AndAlso iPage >= 0 AndAlso iPage <= UBound(serverUrl) Then
                serverUrl(iPage) = csSecondUrlRoot + mc(i).Groups(2).Value
            End If
        Next

        Return True
    End Function

    Public Function GetSecondPageObject(ByVal csHttpData As String, ByVal iStartAt As Integer, ByRef youkuList() As YoukuListObject) As Boolean
        Dim rgx As Regex
        Dim mc As MatchCollection
        Dim csTemp As String

        ' This end marker differs from the one in GetSubListPage, so the two methods read
        ' different regions.
        rgx = New Regex("<div class=""collgrid4w"">(.+?)</div><!-- .collgrid4w -->")
        mc = rgx.Matches(csHttpData)
        If mc.Count = 0 Then
            Return False
        End If

        csTemp = mc(0).Groups(1).Value
        rgx = New Regex("<li class=""v_link""><a charset=""(.+?)"" href=""(.+?)"" target=""video""></a></li>(.+?)<li class=""v_thumb""><img src=""(.+?)"" alt=""(.+?)"" title=""(.+?)""/></li>")
        mc = rgx.Matches(csTemp)
        If mc.Count = 0 Then
            Return False
        End If

        For i As Integer = 0 To mc.Count - 1
            If i + iStartAt < 0 OrElse i + iStartAt > UBound(youkuList) Then Continue For
            ' The groups are 6 for the image title, 2 for the link href and 4 for the thumbnail
            ' src.
            youkuList(i + iStartAt).Title = mc(i).Groups(6).Value
            youkuList(i + iStartAt).UrlPath = mc(i).Groups(2).Value
            youkuList(i + iStartAt).PicPath = mc(i).Groups(4).Value
        Next
        Return True
    End Function

#End Region

#Region "更新EPG池子"

    Public Function GetMaxPageNumber(ByVal csHttpData As String) As Integer
        Dim rgx As Regex
        Dim mc As MatchCollection
        Dim iMax As Integer
        Dim iPage As Integer

        rgx = New Regex("<li><a onclick=""(.+?)href=""(.+?)"" charset=""(.+?)"">(.+?)</a></li>")
        mc = rgx.Matches(csHttpData)
        iMax = 0
        For i As Integer = 0 To mc.Count - 1
            ' Non-numeric link text, such as a next-page link, is skipped as in GetServerListPage;
            ' returns 0 when no link matches.
            If Integer.TryParse(mc(i).Groups(4).Value, iPage) AndAlso iPage > iMax Then
                iMax = iPage
            End If
        Next
        Return iMax
    End Function

    Public Function GetSecondMaxPageNumber(ByVal csHttpData As String) As Integer
        Dim iMax As Integer

        iMax = GetSecondVideoCount(csHttpData)
        ' The count is divided by the page size and rounded up. With 45 videos and a page size of
        ' 20, 2.25 becomes 3 pages.
        iMax = CInt(Math.Ceiling(iMax / Common.iYouKuSecondPageSize))

        Return iMax
    End Function

    Public Function GetSecondVideoCount(ByVal csHttpData As String) As Integer
        Dim rgx As Regex
        Dim mc As MatchCollection

        ' The num span holds text like "a/b", and the part after the slash is taken as the total.
        rgx = New Regex("第<span class=""num"">(.+?)/(.+?)</span>条")
        mc = rgx.Matches(csHttpData)
        If mc.Count = 0 Then
            Dim mcSecond As MatchCollection
            Dim csTemp As String

            rgx = New Regex("<div class=""collgrid4w"">(.+?)</div><!-- .collgrid4w -->")
            mcSecond = rgx.Matches(csHttpData)
            If mcSecond.Count = 0 Then
                ' With neither the counter nor a grid block, this returns one full page's worth,
                ' so GetSecondMaxPageNumber gives one page.
                Return Common.iYouKuSecondPageSize
            End If

            rgx = New Regex("<a charset=""(.+?)"" href=""(.+?)"" target=""video""></a></li>(.+?)<li class=""v_thumb""><img src=""(.+?)"" alt=""(.+?)"" title=""(.+?)""/></li>")
            csTemp = mcSecond(0).Groups(1).Value
            mcSecond = rgx.Matches(csTemp)
            ' Without the counter, the total is the number of thumbnails in the first grid block,
            ' which covers only the videos on this page.
            Return mcSecond.Count
        End If
        Return CInt(mc(0).Groups(2).Value)
    End Function

#End Region

    Public Function ConvertUrl(ByVal csHttpData As String) As String
        Dim rgx As Regex
        Dim mc As MatchCollection

        rgx = New Regex("<a charset=""404-01-02"" href=""(.+?)"" target=""_blank"">")
        mc = rgx.Matches(csHttpData)
        ' An empty string, not Nothing, signals that the link was not found.
        If mc.Count = 0 Then Return ""
        Return mc(0).Groups(1).Value
    End Function

    Public Function GetFilmInfo(ByVal csHttpData As String, ByRef csComment As String, ByRef csPlayerUrl As String) As Boolean
        Dim rgx As Regex
        Dim mc As MatchCollection

        rgx = New Regex("<meta name=""description"" content=""(.+?)"" />")
        mc = rgx.Matches(csHttpData)
        ' When the player link is missing, False comes back but csComment has already been
        ' overwritten.
        If mc.Count = 0 Then Return False
        ' The description meta tag supplies the comment text. The link2 input's value supplies the
        ' player URL.
        csComment = mc(0).Groups(1).Value

        rgx = New Regex("id=""link2"" value=""(.+?)"" />")
        mc = rgx.Matches(csHttpData)
        If mc.Count = 0 Then Return False
        csPlayerUrl = mc(0).Groups(1).Value

        Return True
    End Function

End Class
