Imports System.Text

''' <summary>
''' One listing entry: a picture URL, a link and a title, each defaulting to an empty string. The
''' list builders below treat an empty UrlPath as an entry that has not been loaded yet, so keep
''' that default when adding fields.
''' </summary>
Public Class YoukuListObject
    Private _csPicPath As String = ""
    Private _csUrlPath As String = ""
    Private _csTitle As String = ""

    Property PicPath() As String
        Get
            Return _csPicPath
        End Get
        Set(ByVal value As String)
            _csPicPath = value
        End Set
    End Property

    Property UrlPath() As String
        Get
            Return _csUrlPath
        End Get
        Set(ByVal value As String)
            _csUrlPath = value
        End Set
    End Property

    Property Title() As String
        Get
            Return _csTitle
        End Get
        Set(ByVal value As String)
            _csTitle = value
        End Set
    End Property

End Class

Public Class ProcessClass
    ''' <summary>
    ''' Reply document that every request rebuilds. InitXML resets it to a bare data root, the
    ''' Process and Get methods append to it, and getXML serialises it.
    ''' </summary>
    Private xmlReport As New Xml.XmlDocument
    ''' <summary>
    ''' First-level entries, indexed from 1. Slot 0 is unused. The array is sized by initServerList
    ''' and filled lazily by FillData, and it persists between requests on the same instance, so a
    ''' GetSubList request depends on an earlier GetMainList.
    ''' </summary>
    Private youkuList() As YoukuListObject
    ''' <summary>
    ''' Listing page URLs, indexed from 1. Slot 1 is the root URL, and later slots are added by
    ''' GetServerListPage whenever a page is fetched.
    ''' </summary>
    Private ServerUrl() As String
    Private secondYoukuList() As YoukuListObject
    Private secondServerUrl() As String
    ''' <summary>
    ''' Entry total read from the second-level page. It sets both the size of secondYoukuList and
    ''' the page count in ProcessSecondList.
    ''' </summary>
    Private secondVideoCount As Integer
    ''' <summary>
    ''' Any failure returns an empty string, which every caller treats as failure. This covers an
    ''' unknown charset, a 2-second timeout and an HTTP error. CR and LF are stripped, so the caller
    ''' receives the body as one line.
    ''' </summary>
    Public Function GetHttpData(ByVal csUrl As String, Optional ByVal csCharset As String = "UTF-8") As String
        Dim csRtn As String = ""
        Dim req As System.Net.HttpWebRequest = DirectCast(System.Net.WebRequest.Create(csUrl), System.Net.HttpWebRequest)
        Dim objEncoding As Encoding
        Try
            objEncoding = System.Text.Encoding.GetEncoding(csCharset)
            req.Timeout = 2000
            req.Headers.Set("Pragma", "no-cache")
            Using rsp As System.Net.HttpWebResponse = CType(req.GetResponse(), System.Net.HttpWebResponse)
                Dim stm As System.IO.Stream = rsp.GetResponseStream()
                Using sr As System.IO.StreamReader = New System.IO.StreamReader(stm, objEncoding)
                    csRtn = Replace(Replace(sr.ReadToEnd, Chr(13), ""), Chr(10), "")
                End Using
            End Using
        Catch ex As Exception
        End Try
        Return csRtn
    End Function

    ''' <summary>
    ''' Dispatches one raw request. It takes the path of the single "GET ... HTTP/1.1" line, drops
    ''' the leading slash and anything from the first "&amp;" on, then Base64-decodes it as UTF-8
    ''' and splits it on tabs. Field 0 names the action and the later fields are its arguments. The
    ''' reply is the header block followed by the XML.
    ''' </summary>
    Public Function ProcessQuery(ByVal csData As String) As String
        Dim csEnCodeAction As String
        Dim csDeCodeAction As String
        Dim csRtn As String
        Dim ActionList() As String

        ' The document must be reset before any handler appends to it. Otherwise nodes from the
        ' previous request would leak into this reply.
        InitXML()
        csEnCodeAction = EnumAction(csData)
        If csEnCodeAction = "" Then
            Return ""
        End If

        csEnCodeAction = csEnCodeAction.Substring(1, csEnCodeAction.Length - 1)

        ' The cut applies only when "&" is past position 1. For example, "abc&x=1" becomes "abc",
        ' but a path starting with "&" is left whole.
        If InStr(csEnCodeAction, "&", vbTextCompare) > 1 Then
            csEnCodeAction = Left(csEnCodeAction, InStr(csEnCodeAction, "&", vbTextCompare) - 1)
        End If
        csDeCodeAction = Base64DeCode(csEnCodeAction)

        ActionList = Split(csDeCodeAction, vbTab)
        ' Argument layouts match the URLs built below: GetSecondMainList carries url and title,
        ' GetSecondSubList carries page and title, and GetFilmInfo carries url, picture, title and
        ' path. The last one is reordered here to fit GetFilmPage's parameters.
        Select Case (ActionList(0))
            Case Common.ControlList.GetMainList.ToString
                initServerList(ActionList(1))
                ProcessList(1)
            Case Common.ControlList.GetSubList.ToString
                ProcessList(ActionList(1))
            Case Common.ControlList.GetSecondMainList.ToString
                initSecondList(ActionList(1))
                ProcessSecondList(1, ActionList(2))
            Case Common.ControlList.GetSecondSubList.ToString
                ProcessSecondList(ActionList(1), ActionList(2))
            Case Common.ControlList.GetFilmInfo.ToString
                GetFilmPage(ActionList(1), ActionList(3), ActionList(4), ActionList(2))
            Case Common.ControlList.GetVideoList.ToString
                GetVideoList(ActionList(1))
            Case Else
                ' Unknown actions, including an undecodable path that decodes to "", get headers
                ' only and no XML body.
                Return getHttpHead()
        End Select
        csRtn = getHttpHead() & getXML()

        Return csRtn
    End Function

    ''' <summary>
    ''' Emits a one-item video list pointing straight at the player URL that GetFilmPage encoded
    ''' into its GetVideoList action. Page count, current page and total are fixed at 1.
    ''' </summary>
    Private Sub GetVideoList(ByVal csPlayerUrl As String)
        Dim xmlNode As Xml.XmlElement

        xmlNode = AddXmlElement("data", Common.xmlTagList.FilmVideoList.ToString, "")
        AddXmlNodeAttribute(xmlNode, Common.xmlTagList.PageCount.ToString, "1")
        AddXmlNodeAttribute(xmlNode, Common.xmlTagList.CurPage.ToString, "1")
        AddXmlNodeAttribute(xmlNode, Common.xmlTagList.Total.ToString, "1")

        xmlNode = AddXmlElement("data/" & Common.xmlTagList.FilmVideoList.ToString, Common.xmlTagList.FilmVideoUrl.ToString, "")
        AddXmlNodeAttribute(xmlNode, Common.xmlTagList.ID.ToString, "1")
        AddXmlNodeAttribute(xmlNode, Common.xmlTagList.FilmVideoType.ToString, "3partmedia")
        AddXmlNodeAttribute(xmlNode, Common.xmlTagList.ActionUrl.ToString, csPlayerUrl)
        AddXmlNodeAttribute(xmlNode, Common.xmlTagList.ClickCountUrl.ToString, "")

    End Sub

    ''' <summary>
    ''' Fetches the item page and asks YoukuProcess for its description and player URL. If either
    ''' step fails, nothing is appended, so the reply holds only the empty data root.
    ''' </summary>
    Private Sub GetFilmPage(ByVal csYouKuUrl As String, ByVal csTitle As String, ByVal csRootPath As String, ByVal csPicUrl As String)
        Dim csHtml As String = GetHttpData(csYouKuUrl)
        Dim csCommend As String
        Dim csPlayerUrl As String
        Dim xmlNode As Xml.XmlElement


        If csHtml = "" Then Exit Sub
        Dim youkuProcess As New YoukuProcess
        csCommend = ""
        csPlayerUrl = ""
        If (youkuProcess.GetFilmInfo(csHtml, csCommend, csPlayerUrl) = False) Then
            Exit Sub
        End If

        AddXmlElement("data", Common.xmlTagList.RootTip.ToString, csRootPath & csTitle)

        xmlNode = AddXmlElement("data", Common.xmlTagList.FilmInfo.ToString, "")
        AddXmlNodeAttribute(xmlNode, Common.xmlTagList.ID.ToString, "99999")
        AddXmlNodeAttribute(xmlNode, Common.xmlTagList.Name.ToString, csTitle)
        AddXmlNodeAttribute(xmlNode, Common.xmlTagList.BigImage.ToString, csPicUrl)
        AddXmlNodeAttribute(xmlNode, Common.xmlTagList.SmallImage.ToString, csPicUrl)

        ' Info gets the full-width form of the description while FilmCommend keeps the raw text.
        ' The two attributes therefore differ for any ASCII content.
        AddXmlNodeAttribute(xmlNode, Common.xmlTagList.Info.ToString, ToSBC(csCommend))
        AddXmlNodeAttribute(xmlNode, Common.xmlTagList.FilmCompany.ToString, "")
        AddXmlNodeAttribute(xmlNode, Common.xmlTagList.FilmEnName.ToString, "")
        AddXmlNodeAttribute(xmlNode, Common.xmlTagList.FilmAliaList.ToString, "")
        AddXmlNodeAttribute(xmlNode, Common.xmlTagList.FilmShowDate.ToString, "")
        AddXmlNodeAttribute(xmlNode, Common.xmlTagList.FilmTypeList.ToString, "综艺娱乐")
        AddXmlNodeAttribute(xmlNode, Common.xmlTagList.FilmDirectors.ToString, "")
        AddXmlNodeAttribute(xmlNode, Common.xmlTagList.FilmStars.ToString, "")
        AddXmlNodeAttribute(xmlNode, Common.xmlTagList.FilmCommend.ToString, csCommend)
        AddXmlNodeAttribute(xmlNode, Common.xmlTagList.isCollection.ToString, "false")

        AddXmlElement("data", Common.xmlTagList.FilmVideoList.ToString, "")

        xmlNode = AddXmlElement("data/" & Common.xmlTagList.FilmVideoList.ToString, Common.xmlTagList.FilmVideoType.ToString, "")
        AddXmlNodeAttribute(xmlNode, Common.xmlTagList.ID.ToString, "3")
        AddXmlNodeAttribute(xmlNode, Common.xmlTagList.Name.ToString, "优酷视频")
        ' The action URL loops back to this proxy's own listener. Selecting the entry sends a
        ' GetVideoList request back through ProcessQuery.
        AddXmlNodeAttribute(xmlNode, Common.xmlTagList.Action.ToString, "http://127.0.0.1:" & Common.iListenPort.ToString & "/" & Base64EnCode(Common.ControlList.GetVideoList.ToString & vbTab & csPlayerUrl))
    End Sub

    ''' <summary>
    ''' Both arrays are reset to one empty slot first. On an early exit after a failed fetch,
    ''' ProcessSecondList then finds no entries instead of stale ones.
    ''' </summary>
    Private Sub initSecondList(ByVal csRootPath As String)
        Dim csHtml As String
        Dim nCounter As Integer

        ReDim secondYoukuList(0)
        ReDim secondServerUrl(0)
        csHtml = GetHttpData(csRootPath)
        If csHtml = "" Then Exit Sub
        Dim youkuProcess As New YoukuProcess
        ' The first page is used only to derive the real listing URL. The second fetch supplies
        ' the page count, page links, entry count and first page of entries.
        csRootPath = youkuProcess.ConvertUrl(csHtml)

        csHtml = GetHttpData(csRootPath)
        If csHtml = "" Then Exit Sub

        ReDim secondServerUrl(youkuProcess.GetSecondMaxPageNumber(csHtml))
        secondServerUrl(1) = csRootPath
        youkuProcess.GetSubListPage(csHtml, secondServerUrl)

        secondVideoCount = youkuProcess.GetSecondVideoCount(csHtml)
        ' Slots 1..secondVideoCount get fresh objects with empty UrlPath. Only the first listing
        ' page is parsed now, and the rest are filled on demand by FillSecondData.
        ReDim secondYoukuList(secondVideoCount)
        For nCounter = 1 To secondVideoCount
            secondYoukuList(nCounter) = New YoukuListObject
        Next

        youkuProcess.GetSecondPageObject(csHtml, 1, secondYoukuList)
    End Sub

    Private Sub initServerList(ByVal csRootPath As String)
        Dim csHtml As String
        Dim nCounter As Integer

        ReDim ServerUrl(0)
        ReDim youkuList(0)
        csHtml = GetHttpData(csRootPath)
        If csHtml = "" Then Exit Sub
        Dim youkuProcess As New YoukuProcess

        ' At least two slots (0 and 1) are allocated, so ServerUrl(1) can always hold the root
        ' even if no page count is found.
        ReDim ServerUrl(Math.Max(1, youkuProcess.GetMaxPageNumber(csHtml)))
        ServerUrl(1) = csRootPath

        youkuProcess.GetServerListPage(csHtml, ServerUrl)
        ' The list is sized from the page-slot count plus one, times the site page size. For
        ' example, a page count of 3 and a page size of 20 give UBound 3 and array bound 81, with
        ' objects created in 1..80.
        ReDim youkuList(((UBound(ServerUrl) + 1) * Common.iYouKuPageSize) + 1)

        For nCounter = 1 To ((UBound(ServerUrl) + 1) * Common.iYouKuPageSize)
            youkuList(nCounter) = New YoukuListObject
        Next
        youkuProcess.GetPageObject(csHtml, 1, youkuList)
    End Sub

    ''' <summary>
    ''' Builds status and header lines joined by LF. The sixth array slot is never set, so the loop
    ''' emits a bare LF as the final line. The charset named here matches the gb2312 declaration
    ''' InitXML writes.
    ''' </summary>
    Private Function getHttpHead() As String
        Dim Counter As Integer
        Dim rtn As String
        Dim csHead(5) As String
        csHead(0) = "HTTP/1.1 200 OK"
        csHead(1) = "Server: MelroRio EPGProxy Service"
        csHead(2) = "Date:" & Now.ToUniversalTime
        csHead(3) = "Connection: Keep-Alive"
        csHead(4) = "Content-Type: text/html;charset=GB2312"
        For Counter = 0 To UBound(csHead)
            rtn = rtn & csHead(Counter) & Chr(10)
        Next
        Return rtn
    End Function

    ''' <summary>
    ''' Same paging scheme as ProcessList, but over the second-level list. The page count comes from
    ''' secondVideoCount, and the title is carried in every previous/next and item URL so the
    ''' breadcrumb survives paging.
    ''' </summary>
    Private Function ProcessSecondList(ByVal nPage As Integer, Optional ByVal csTitle As String = "") As Boolean
        Dim nCounter As Integer
        Dim csNextPage As String
        Dim csPreviousPage As String
        Dim nEPGPageCount As Integer
        Dim xmlNode As Xml.XmlElement

        csPreviousPage = ""
        csNextPage = ""
        Dim csPath As String = "首页>>综艺娱乐>>" & csTitle & ">>"
        AddXmlElement("data", Common.xmlTagList.RootTip.ToString, csPath)

        xmlNode = AddXmlElement("data", Common.xmlTagList.FilmClassList.ToString, "")
        ' Math.Ceiling rounds up so a partial last page is counted. For example, 17 entries with 8
        ' per screen give 3 pages.
        nEPGPageCount = Math.Ceiling(secondVideoCount / Common.iEPGPageSize)
        If nPage > 1 Then csPreviousPage = "http://127.0.0.1:" & Common.iListenPort.ToString & "/" & Base64EnCode(Common.ControlList.GetSecondSubList.ToString & vbTab & CStr(nPage - 1) & vbTab & csTitle)
        If nPage < nEPGPageCount Then csNextPage = "http://127.0.0.1:" & Common.iListenPort.ToString & "/" & Base64EnCode(Common.ControlList.GetSecondSubList.ToString & vbTab & CStr(nPage + 1) & vbTab & csTitle)

        AddXmlNodeAttribute(xmlNode, Common.xmlTagList.NextPage.ToString, csNextPage)
        AddXmlNodeAttribute(xmlNode, Common.xmlTagList.PreviousPage.ToString, csPreviousPage)
        AddXmlNodeAttribute(xmlNode, Common.xmlTagList.PageCount.ToString, nEPGPageCount.ToString)
        AddXmlNodeAttribute(xmlNode, Common.xmlTagList.CurPage.ToString, nPage.ToString)

        For nCounter = 1 To Common.iEPGPageSize
            ' Entry index for this screen is nCounter + (nPage - 1) * iEPGPageSize. On page 2 with
            ' 8 per screen, that covers entries 9..16. The loop stops at the array bound.
            If (nCounter + (nPage - 1) * Common.iEPGPageSize) > UBound(secondYoukuList) Then Exit For
            ' If a missing entry cannot be fetched, the method stops early. The nodes already
            ' added still go out in the reply.
            If (secondYoukuList(nCounter + (nPage - 1) * Common.iEPGPageSize).UrlPath = "") Then If FillSecondData(nCounter + (nPage - 1) * Common.iEPGPageSize) = False Then Return False
            If (secondYoukuList(nCounter + (nPage - 1) * Common.iEPGPageSize).UrlPath <> "") Then
                xmlNode = AddXmlElement("data/" & Common.xmlTagList.FilmClassList.ToString, Common.xmlTagList.FilmClass.ToString, "")
                AddXmlNodeAttribute(xmlNode, Common.xmlTagList.Action.ToString, Common.ControlList.GetFilmInfo.ToString)
                AddXmlNodeAttribute(xmlNode, Common.xmlTagList.ActionUrl.ToString, "http://127.0.0.1:" & Common.iListenPort.ToString & "/" & Base64EnCode(Common.ControlList.GetFilmInfo.ToString & vbTab & secondYoukuList(nCounter + (nPage - 1) * Common.iEPGPageSize).UrlPath & vbTab & secondYoukuList(nCounter + (nPage - 1) * Common.iEPGPageSize).PicPath & vbTab & secondYoukuList(nCounter + (nPage - 1) * Common.iEPGPageSize).Title & vbTab & csPath))
                AddXmlNodeAttribute(xmlNode, Common.xmlTagList.Name.ToString, ToSBC(secondYoukuList(nCounter + (nPage - 1) * Common.iEPGPageSize).Title))
                AddXmlNodeAttribute(xmlNode, Common.xmlTagList.BigImage.ToString, secondYoukuList(nCounter + (nPage - 1) * Common.iEPGPageSize).PicPath)
                AddXmlNodeAttribute(xmlNode, Common.xmlTagList.SmallImage.ToString, secondYoukuList(nCounter + (nPage - 1) * Common.iEPGPageSize).PicPath)
            End If
        Next
    End Function

    ''' <summary>
    ''' Builds one screen of the first-level list, with links to the previous and next screens. Each
    ''' item's ActionUrl is a GetSecondMainList request carrying that entry's link and title, and
    ''' entries not yet loaded are fetched through FillData.
    ''' </summary>
    Private Function ProcessList(ByVal nPage As Integer) As Boolean
        Dim nCounter As Integer
        Dim csNextPage As String
        Dim csPreviousPage As String
        Dim nEPGPageCount As Integer
        Dim xmlNode As Xml.XmlElement

        csPreviousPage = ""
        csNextPage = ""
        AddXmlElement("data", Common.xmlTagList.RootTip.ToString, "首页>>综艺娱乐>>")

        xmlNode = AddXmlElement("data", Common.xmlTagList.FilmClassList.ToString, "")
        ' Screen count derives from known listing pages times the site page size. For example,
        ' UBound 3 with page size 20 is 60 entries, and at 8 per screen that gives 7.5, rounded up
        ' to 8.
        nEPGPageCount = Math.Ceiling(((UBound(ServerUrl) * Common.iYouKuPageSize) / Common.iEPGPageSize))
        If nPage > 1 Then csPreviousPage = "http://127.0.0.1:" & Common.iListenPort.ToString & "/" & Base64EnCode(Common.ControlList.GetSubList.ToString & vbTab & CStr(nPage - 1))
        If nPage < nEPGPageCount Then csNextPage = "http://127.0.0.1:" & Common.iListenPort.ToString & "/" & Base64EnCode(Common.ControlList.GetSubList.ToString & vbTab & CStr(nPage + 1))

        AddXmlNodeAttribute(xmlNode, Common.xmlTagList.NextPage.ToString, csNextPage)
        AddXmlNodeAttribute(xmlNode, Common.xmlTagList.PreviousPage.ToString, csPreviousPage)
        AddXmlNodeAttribute(xmlNode, Common.xmlTagList.PageCount.ToString, nEPGPageCount.ToString)
        AddXmlNodeAttribute(xmlNode, Common.xmlTagList.CurPage.ToString, nPage.ToString)

        For nCounter = 1 To Common.iEPGPageSize
            If (nCounter + (nPage - 1) * Common.iEPGPageSize) > UBound(youkuList) Then Exit For
            ' FillData loads the whole listing page containing this index, so usually only the
            ' first unloaded entry of a screen triggers a fetch.
            If (youkuList(nCounter + (nPage - 1) * Common.iEPGPageSize).UrlPath = "") Then If FillData(nCounter + (nPage - 1) * Common.iEPGPageSize) = False Then Return False
            ' An entry can still be empty after filling if its listing page had fewer items. Such
            ' entries are skipped rather than shown blank.
            If (youkuList(nCounter + (nPage - 1) * Common.iEPGPageSize).UrlPath <> "") Then
                xmlNode = AddXmlElement("data/" & Common.xmlTagList.FilmClassList.ToString, Common.xmlTagList.FilmClass.ToString, "")
                AddXmlNodeAttribute(xmlNode, Common.xmlTagList.Action.ToString, Common.xmlTagList.YKWebList.ToString)
                AddXmlNodeAttribute(xmlNode, Common.xmlTagList.ActionUrl.ToString, "http://127.0.0.1:" & Common.iListenPort.ToString & "/" & Base64EnCode(Common.ControlList.GetSecondMainList.ToString & vbTab & youkuList(nCounter + (nPage - 1) * Common.iEPGPageSize).UrlPath & vbTab & youkuList(nCounter + (nPage - 1) * Common.iEPGPageSize).Title))
                AddXmlNodeAttribute(xmlNode, Common.xmlTagList.Name.ToString, ToSBC(youkuList(nCounter + (nPage - 1) * Common.iEPGPageSize).Title))
                AddXmlNodeAttribute(xmlNode, Common.xmlTagList.BigImage.ToString, youkuList(nCounter + (nPage - 1) * Common.iEPGPageSize).PicPath)
                AddXmlNodeAttribute(xmlNode, Common.xmlTagList.SmallImage.ToString, youkuList(nCounter + (nPage - 1) * Common.iEPGPageSize).PicPath)
            End If
        Next
    End Function

    ''' <summary>
    ''' Maps an entry index to its listing page by ceiling division. For example, index 21 with page
    ''' size 20 gives page 2, whose entries are written from index 21. Parsing the page also
    ''' refreshes ServerUrl with any page links found on it.
    ''' </summary>
    Private Function FillData(ByVal nNeedId As Integer) As Boolean
        Dim nPage As Integer
        Dim csHtml As String

        nPage = Math.Ceiling(nNeedId / Common.iYouKuPageSize)
        csHtml = GetHttpData(ServerUrl(nPage))
        If csHtml = "" Then Return False
        Dim youkuProcess As New YoukuProcess
        youkuProcess.GetServerListPage(csHtml, ServerUrl)
        youkuProcess.GetPageObject(csHtml, ((nPage - 1) * Common.iYouKuPageSize) + 1, youkuList)
        Return True
    End Function

    ''' <summary>
    ''' Second-level twin of FillData. It uses iYouKuSecondPageSize for both the page lookup and the
    ''' start index.
    ''' </summary>
    Private Function FillSecondData(ByVal nNeedId As Integer) As Boolean
        Dim nPage As Integer
        Dim csHtml As String

        nPage = Math.Ceiling(nNeedId / Common.iYouKuSecondPageSize)
        csHtml = GetHttpData(secondServerUrl(nPage))
        If csHtml = "" Then Return False
        Dim youkuProcess As New YoukuProcess
        youkuProcess.GetSubListPage(csHtml, secondServerUrl)
        youkuProcess.GetSecondPageObject(csHtml, ((nPage - 1) * Common.iYouKuSecondPageSize) + 1, secondYoukuList)
        Return True
    End Function

    Private Function EnumAction(ByVal csData As String) As String
        Dim rex As System.Text.RegularExpressions.Regex
        Dim mc As System.Text.RegularExpressions.MatchCollection

        ' The pattern is non-greedy, so the capture ends at the first " HTTP/1.1". The result
        ' keeps its leading "/", which ProcessQuery strips.
        rex = New System.Text.RegularExpressions.Regex("GET (.+?) HTTP/1.1")  '取到第一行
        mc = rex.Matches(csData)
        ' Exactly one match is required. Input with no request line, or with several, yields ""
        ' and ProcessQuery returns an empty string.
        If mc.Count = 1 Then
            Return mc(0).Groups(1).Value
        End If
        Return ""

    End Function

    Private Sub InitXML()
        xmlReport.LoadXml("<?xml version=" & Chr(34) & "1.0" & Chr(34) & " encoding=" & Chr(34) & "gb2312" & Chr(34) & "?>" & "<data></data>")
    End Sub

    Private Function getXML() As String
        getXML = xmlReport.OuterXml
    End Function

    ''' <summary>
    ''' The parent is chosen by an XPath from the document root, such as "data" or
    ''' "data/FilmVideoList", and the first matching node is used. Any failure, such as a missing
    ''' parent, returns Nothing instead of throwing.
    ''' </summary>
    Private Function AddXmlElement(ByVal csParentNodeName As String, ByVal csNodeName As String, ByVal csNodeValues As String) As Xml.XmlElement
        Dim xmlParentNode As Xml.XmlNode
        Dim objXMLNode As Xml.XmlNode

        Try
            objXMLNode = xmlReport.CreateElement(csNodeName)
            objXMLNode.InnerText = csNodeValues
            xmlParentNode = xmlReport.SelectSingleNode(csParentNodeName)
            Return xmlParentNode.AppendChild(objXMLNode)
        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Setting an existing attribute name replaces its value. The result is always True.
    ''' </summary>
    Private Function AddXmlNodeAttribute(ByRef objXMLNode As Xml.XmlElement, ByVal AttName As String, ByVal AttValue As String) As Boolean
        objXMLNode.SetAttribute(AttName, AttValue)
        Return True
    End Function

    ''' <summary>
    ''' Returns "" for input that is not valid Base64, so a malformed path falls through to the
    ''' default branch in ProcessQuery.
    ''' </summary>
    Private Function Base64DeCode(ByVal csData) As String
        Dim objEncoding As Encoding
        Dim bytes() As Byte
        Try
            bytes = Convert.FromBase64String(csData)
            objEncoding = Encoding.GetEncoding("utf-8")
            Return objEncoding.GetString(bytes)
        Catch ex As Exception
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' UTF-8 is used here and in Base64DeCode, so the action strings built into URLs decode back to
    ''' the same text.
    ''' </summary>
    Private Function Base64EnCode(ByVal csData As String) As String
        Dim objEncoding As Encoding
        Dim bytes() As Byte
        objEncoding = Encoding.GetEncoding("utf-8")
        bytes = objEncoding.GetBytes(csData)
        Return Convert.ToBase64String(bytes)
    End Function

    ''' <summary>
    ''' Converts text to full-width form. A space becomes U+3000, and every other code below 127 is
    ''' shifted by 65248 into the full-width block, so "A" (65) becomes U+FF21 (65313). Characters
    ''' of 127 and above pass through unchanged, apart from the final "·" replacement.
    ''' </summary>
    Private Function ToSBC(ByVal input As String) As String
        Dim c As Char() = input.ToCharArray()
        Dim i As Integer = 0
        While i < c.Length
            If c(i) = " "c Then
                c(i) = ChrW(12288)
            ElseIf AscW(c(i)) < 127 Then
                c(i) = ChrW(AscW(c(i)) + 65248)
            End If
            i += 1
        End While

        Dim rtn As String = New String(c)
        rtn = Replace(rtn, "·", "－")
        Return rtn
    End Function

End Class
