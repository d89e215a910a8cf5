Public Module Common
    ' The service's port on 127.0.0.1; every request URL it hands the EPG names it.
    Public Const iListenPort As Integer = 8090
    ' Shows on one listing page of the site; a multiple of iEPGPageSize, as ProcessList counts
    ' EPG pages from whole listing pages.
    Public Const iYouKuPageSize As Integer = 20
    ' Items on one EPG page.
    Public Const iEPGPageSize As Integer = 10
    ' Episodes on one episode-list page of the site.
    Public Const iYouKuSecondPageSize As Integer = 20

    Public Enum ControlList
        GetMainList
        GetSubList
        GetSecondMainList
        GetSecondSubList
        GetFilmInfo
        GetVideoList
    End Enum

    Public Enum xmlTagList
        FilmVideoList
        PageCount
        CurPage
        Total
        FilmVideoUrl
        ID
        FilmVideoType
        ActionUrl
        ClickCountUrl
        RootTip
        FilmInfo
        Name
        BigImage
        SmallImage
        Info
        FilmCompany
        FilmEnName
        FilmAliaList
        FilmShowDate
        FilmTypeList
        FilmDirectors
        FilmStars
        FilmCommend
        isCollection
        Action
        FilmClassList
        NextPage
        PreviousPage
        FilmClass
        YKWebList
    End Enum
End Module
