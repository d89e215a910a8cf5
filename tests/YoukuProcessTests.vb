Imports Xunit

' The rules of YoukuProcess that the jobs rest on, on small markup.
Public Class YoukuProcessTests
    Private ReadOnly youku As New YoukuProcess
    ''' <summary>
    ''' One entry of the site's episode grid; the count test puts two of them between the grid's
    ''' markers.
    ''' </summary>
    Private Const Episode As String = "<li class=""v_link""><a charset=""c"" href=""/e"" target=""video""></a></li> <li class=""v_thumb""><img src=""p"" alt=""a"" title=""t""/></li>"

    <Fact>
    Public Sub VideoCountComesFromTheCountTextElseTheEntriesElseOnePage()
        ' Sources in order: the number after the slash in the count text; else the entries in the
        ' grid; else one full page, iYouKuSecondPageSize.
        Assert.Equal(45, youku.GetSecondVideoCount("第<span class=""num"">1-20/45</span>条"))
        Assert.Equal(2, youku.GetSecondVideoCount("<div class=""collgrid4w"">" & Episode & Episode & "</div><!-- .collgrid4w -->"))
        Assert.Equal(Common.iYouKuSecondPageSize, youku.GetSecondVideoCount("<p>none</p>"))
    End Sub

    <Fact>
    Public Sub PageLinksThatAreNotNumbersOrLiePastTheArrayAreSkipped()
        Dim pager As String = "<li><a onclick=""go()"" href=""/p2"" charset=""x"">2</a></li><li><a onclick=""go()"" href=""/next"" charset=""x"">next</a></li><li><a onclick=""go()"" href=""/p9"" charset=""x"">9</a></li>"
        ' Only numeric link texts count, so "next" is passed over and 9 is the largest.
        Assert.Equal(9, youku.GetMaxPageNumber(pager))
        Dim listing(2) As String
        ' Page 2 lands at index 2 of the array; page 9 lies past its last index and is skipped
        ' while the call still gives True.
        Assert.True(youku.GetServerListPage(pager, listing))
        Assert.Equal({Nothing, Nothing, "/p2"}, listing)

        Dim episodes(2) As String
        Assert.True(youku.GetSubListPage("<div class=""collgrid4w""><li><a onclick=""return false"" title='2' href=""/e2"">2</a></li><li><a onclick=""return false"" title='n' href=""/en"">next</a></li><li><a onclick=""return false"" title='9' href=""/e9"">9</a></li></div><!-- .showList -->", episodes))
        ' Links from the episode pager get the site's address put in front.
        Assert.Equal({Nothing, Nothing, "http://www.youku.com/e2"}, episodes)
    End Sub

    <Fact>
    Public Sub ShowPageWithoutTheEpisodeListLinkGivesNoUrl()
        Assert.Equal("", youku.ConvertUrl("<a charset=""404-01-03"" href=""/list"" target=""_blank"">"))
    End Sub

    <Fact>
    Public Sub EpisodePageWithoutAPlayerLinkIsRefused()
        Dim comment As String = "", player As String = ""
        ' Without the hidden link2 input the call gives False and leaves the player empty.
        Assert.False(youku.GetFilmInfo("<meta name=""description"" content=""d"" />", comment, player))
        Assert.Equal("", player)
    End Sub
End Class
