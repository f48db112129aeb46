''' <summary>
''' Fetches artwork metadata for a movie, a series or a series season from the fanart.tv web service
''' and saves selected images into a folder. Each public entry point builds the request URL from an
''' id and passes the response through WebRequest2, JSon2Xml and Xml2Ds to get a DataSet. That
''' DataSet goes to GetFanart or GetSeasonsUrl, which pick one URL per image kind by preferred
''' language, falling back to English. Settings in Einst decide which images are wanted. FanartExist
''' lets callers skip a fetch when the wanted files are already present.
''' </summary>
Module mGrab_Fanart

    Public Sub GetFanart_Series(id As String, strFolder As String, strLang As String)
        Const strURL As String = "http://webservice.fanart.tv/v3/tv/$ID$?api_key=" &
                                 "YOUR_FANART_API_KEY"
        Dim ActURL As String = strURL.Replace("$ID$", id)
        GetFanart(Xml2Ds(JSon2Xml(WebRequest2(ActURL))), strFolder, strLang)
    End Sub

    Public Sub GetFanart_Movie(id As String, strFolder As String, strLang As String)
        'API url
        Const strURL As String = "http://webservice.fanart.tv/v3/movies/$ID$?api_key=" &
                                 "YOUR_FANART_API_KEY"
        Dim ActURL As String = strURL.Replace("$ID$", id)
        GetFanart(Xml2Ds(JSon2Xml(WebRequest2(ActURL))), strFolder, strLang)
    End Sub

    Public Sub GetFanart_Series_Season(id As String, strFolder As String, strLang As String, strSeason As String)
        If Einst.ImageTvShowSeasonPoster = False Then Return
        ' Skips the request when images are not being refreshed and both season images already
        ' exist in the folder.
        If doRefresh.Images = False And IO.File.Exists(IO.Path.Combine(strFolder, "poster.jpg")) And IO.File.Exists(IO.Path.Combine(strFolder, "banner.jpg")) Then Return

        Const strURL As String = "http://webservice.fanart.tv/v3/tv/$ID$?api_key=" &
                               "YOUR_FANART_API_KEY"
        Dim ActURL As String = strURL.Replace("$ID$", id)
        Dim ds As DataSet = Xml2Ds(JSon2Xml(WebRequest2(ActURL)))
        If IsNothing(ds) Then Return

        ' Builds a language priority list, so "de" becomes "de|en" and English is tried after the
        ' requested language. A request for "en" is left unchanged.
        If Not strLang.ToLower = "en" Then strLang &= "|en"

        Dim poster As String = GetSeasonsUrl(ds, "seasonposter", strLang, strSeason)
        Dim banner As String = GetSeasonsUrl(ds, "seasonbanner", strLang, strSeason)

        If poster <> "" Then DownloadImage(poster, IO.Path.Combine(strFolder, "poster.jpg"))
        If banner <> "" Then DownloadImage(banner, IO.Path.Combine(strFolder, "banner.jpg"))
    End Sub

    Private Sub GetFanart(ds As DataSet, strFolder As String, strLang As String)
        If IsNothing(ds) Then Return

        If Not strLang.ToLower = "en" Then strLang &= "|en"

        Dim CoverUrl As String = GetFanartUrl(ds, "hdclearart|hdmovieclearart|clearart|movieclearart", strLang)
        Dim LogoUrl As String = GetFanartUrl(ds, "hdmovielogo|hdtvlogo|movielogo|clearlogo", strLang)
        Dim DiscUrl As String = GetFanartUrl(ds, "moviedisc|cdart", strLang)

        If CoverUrl <> "" AndAlso Einst.ImageClearArt Then DownloadImage(CoverUrl, IO.Path.Combine(strFolder, "clearart.png"))
        If LogoUrl <> "" AndAlso Einst.ImageClearLogo Then DownloadImage(LogoUrl, IO.Path.Combine(strFolder, "clearlogo.png"))
        If DiscUrl <> "" AndAlso Einst.ImageMovieDisc Then DownloadImage(DiscUrl, IO.Path.Combine(strFolder, "disc.png"))
    End Sub

    Private Function GetFanartUrl(ds As DataSet, strSearch As String, strLang As String) As String
        Dim strReturn As String = ""

        strSearch = "|" & strSearch & "|"

        ' find requested image
        For Each dt As DataTable In ds.Tables
            ' Matching checks whether the table name occurs inside the candidate list. Because of
            ' this, the table order in the DataSet, not the order of names in the list, decides
            ' which image kind is tried first.
            If strSearch.ToLower.IndexOf(dt.TableName.ToLower, StringComparison.Ordinal) > -1 Then
                ' find requested lang
                For Each strL As String In strLang.Split("|"c)
                    For Each dr As DataRow In dt.Rows
                        ' The first row in the first matching table whose language is highest in
                        ' the priority list wins. Language is read through DrGetValue, but url is
                        ' read directly from the row.
                        If DrGetValue(dr, "lang").ToLower = strL.ToLower Then
                            strReturn = dr.Item("url")
                            Return strReturn
                        End If
                    Next
                Next
            End If
        Next
        Return strReturn
    End Function

    Private Function GetSeasonsUrl(ds As DataSet, strSearch As String, strLang As String, strSeason As String) As String
        Dim strReturn As String = ""

        strSearch = "|" & strSearch & "|"

        ' find requested image
        For Each dt As DataTable In ds.Tables
            If strSearch.ToLower.IndexOf(dt.TableName.ToLower, StringComparison.Ordinal) > -1 Then
                ' find requested lang
                For Each strL As String In strLang.Split("|"c)
                    ' Within a language a later matching row replaces a URL already found; the
                    ' first language that gives one wins.
                    For Each dr As DataRow In dt.Rows
                        If DrGetValue(dr, "lang").ToLower = strL.ToLower Then
                            ' Example: with strSeason "2", a row for season "2" sets the URL even
                            ' if an earlier "all" row set one. An "all" row is used only while
                            ' nothing has been set yet. A non-numeric strSeason makes CInt throw.
                            Select Case IsNumeric(DrGetValue(dr, "season"))
                                Case True
                                    If CInt(DrGetValue(dr, "season")) = CInt(strSeason) Then
                                        strReturn = DrGetValue(dr, "url")
                                    End If
                                Case Else 'See if there is an all image, but dont ovveride a specific season.
                                    If DrGetValue(dr, "season") = "all" And strReturn = "" Then strReturn = DrGetValue(dr, "url")
                            End Select
                        End If
                    Next
                    If strReturn <> "" Then Return strReturn
                Next
            End If
        Next
        Return strReturn
    End Function

    Public Function FanartExist(strDir As String) As Boolean
        Dim bolExist As Boolean = False

        ' When all three image kinds are disabled there is nothing to fetch, so the result is
        ' True.
        If Not Einst.ImageClearArt And Not Einst.ImageClearLogo And Not Einst.ImageMovieDisc Then bolExist = True
        ' A single enabled image that already exists is enough to return True, even if other
        ' enabled kinds are missing.
        If Einst.ImageClearArt AndAlso IO.File.Exists(IO.Path.Combine(strDir, "clearart.png")) Then bolExist = True
        If Einst.ImageClearLogo AndAlso IO.File.Exists(IO.Path.Combine(strDir, "clearlogo.png")) Then bolExist = True
        If Einst.ImageMovieDisc AndAlso IO.File.Exists(IO.Path.Combine(strDir, "disc.png")) Then bolExist = True
        Return bolExist
    End Function

End Module
