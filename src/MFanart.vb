' Downloads artwork from the fanart.tv web service into a media folder for movies, shows and show
' seasons. Each public entry point fetches the JSON for an id and turns it through XML into a
' DataSet whose tables are named after artwork kinds. It then hands the DataSet to helpers that
' pick one URL per kind by language, with English as the fallback, and DownloadImage saves the
' result. The Einst settings choose which kinds are fetched, and FanartExist reports whether the
' enabled kinds are already on disk.
Imports System.IO

Module MFanart

    Public Sub GetFanart_Series(id As String, strFolder As String, strLang As String)
        GetFanart(Xml2Ds(JSon2Xml(WebRequest2("http://webservice.fanart.tv/v3/tv/$ID$?api_key=YOUR_FANART_TV_API_KEY".Replace("$ID$", id)))), strFolder, strLang)
    End Sub

    Public Sub GetFanart_Movie(id As String, strFolder As String, strLang As String)
        GetFanart(Xml2Ds(JSon2Xml(WebRequest2("http://webservice.fanart.tv/v3/movies/$ID$?api_key=YOUR_FANART_TV_API_KEY".Replace("$ID$", id)))), strFolder, strLang)
    End Sub

    Public Sub GetFanart_Series_Season(id As String, strFolder As String, strLang As String, strSeason As String)
        If Einst.ImageTvShowSeasonPoster = False Then Exit Sub
        ' Unless images are being refreshed, a season whose poster.jpg and banner.jpg both exist
        ' is skipped before any web request; if only one of them exists, both are looked up again.
        If doRefresh.Images = False And File.Exists(Path.Combine(strFolder, "poster.jpg")) = True And File.Exists(Path.Combine(strFolder, "banner.jpg")) = True Then Exit Sub
        Dim ds As DataSet = Xml2Ds(JSon2Xml(WebRequest2("http://webservice.fanart.tv/v3/tv/$ID$?api_key=YOUR_FANART_TV_API_KEY".Replace("$ID$", id))))
        If IsNothing(ds) = True Then Exit Sub
        ' Adds English as a fallback: "de" becomes "de|en", and the URL helpers try the languages
        ' in that order; "en" or "EN" stays as it is.
        If strLang.ToLower <> "en" Then strLang = strLang & "|en"
        Dim SeasonPoster As String = GetSeasonsUrl(ds, "seasonposter", strLang, strSeason)
        Dim SeasonBanner As String = GetSeasonsUrl(ds, "seasonbanner", strLang, strSeason)
        If SeasonPoster <> "" Then DownloadImage(SeasonPoster, Path.Combine(strFolder, "poster.jpg"))
        If SeasonBanner <> "" Then DownloadImage(SeasonBanner, Path.Combine(strFolder, "banner.jpg"))
    End Sub

    Private Sub GetFanart(ds As DataSet, strFolder As String, strLang As String)
        If IsNothing(ds) = True Then Exit Sub

        If strLang.ToLower <> "en" Then strLang = strLang & "|en"

        Dim ClearArt As String = GetFanartUrl(ds, "hdclearart|hdmovieclearart|clearart|movieclearart", strLang)
        Dim ClearLogo As String = GetFanartUrl(ds, "hdmovielogo|hdtvlogo|movielogo|clearlogo", strLang)
        Dim MovieDisc As String = GetFanartUrl(ds, "moviedisc|cdart", strLang)

        If ClearArt <> "" AndAlso Einst.ImageClearArt = True Then DownloadImage(ClearArt, Path.Combine(strFolder, "clearart.png"))
        If ClearLogo <> "" AndAlso Einst.ImageClearLogo = True Then DownloadImage(ClearLogo, Path.Combine(strFolder, "clearlogo.png"))
        If MovieDisc <> "" AndAlso Einst.ImageMovieDisc = True Then DownloadImage(MovieDisc, Path.Combine(strFolder, "disc.png"))

    End Sub

    ''' <summary>
    ''' Returns the url of the first matching row, or "" when none matches. Tables are visited in
    ''' DataSet order, not in the order of names in strSearch, and inside a matching table every
    ''' language is tried before the next table, so with "de|en" an "en" row in an earlier table
    ''' wins over a "de" row in a later one.
    ''' </summary>
    Private Function GetFanartUrl(ds As DataSet, strSearch As String, strLang As String) As String
        Dim strFanartUrl As String = ""

        ' The pipes pad the list, but the test below only asks whether the table name occurs
        ' anywhere in it, so a table name that is part of a listed name also matches.
        strSearch = "|" & strSearch & "|"

        For Each dtFanart As DataTable In ds.Tables
            If strSearch.ToLower.IndexOf(dtFanart.TableName.ToLower, StringComparison.Ordinal) > -1 Then
                For Each l As String In strLang.Split("|"c)
                    For Each dr As DataRow In dtFanart.Rows
                        If DrGetValue(dr, "lang").ToLower = l.ToLower Then
                            strFanartUrl = CType(dr("url"), String)
                            Return strFanartUrl
                        End If
                    Next
                Next
            End If
        Next
        Return strFanartUrl
    End Function

    ''' <summary>
    ''' Works like GetFanartUrl but also requires the row's season to equal strSeason, which must
    ''' convert with CInt.
    ''' </summary>
    Private Function GetSeasonsUrl(ds As DataSet, strSearch As String, strLang As String, strSeason As String) As String
        Dim strSeasonUrl As String = ""

        strSearch = "|" & strSearch & "|"

        For Each dtSearch As DataTable In ds.Tables
            If strSearch.ToLower.IndexOf(dtSearch.TableName.ToLower, StringComparison.Ordinal) > -1 Then
                For Each l As String In strLang.Split("|"c)
                    For Each dr As DataRow In dtSearch.Rows
                        ' Seasons are compared as integers, so a season value of "01" matches a
                        ' requested "1"; a row for "all" seasons or without one is passed over.
                        If DrGetValue(dr, "lang").ToLower = l.ToLower AndAlso IsNumeric(DrGetValue(dr, "season")) AndAlso CInt(DrGetValue(dr, "season")) = CInt(strSeason) Then
                            strSeasonUrl = DrGetValue(dr, "url")
                            Return strSeasonUrl
                        End If
                    Next
                Next
            End If
        Next
        Return strSeasonUrl
    End Function

    ''' <summary>
    ''' True when all three fanart settings are off, or when at least one enabled kind already has
    ''' its file in strDir; with clear art and logo enabled, an existing clearart.png alone gives
    ''' True.
    ''' </summary>
    Public Function FanartExist(strDir As String) As Boolean
        FanartExist = False
        If Einst.ImageClearArt = False And Einst.ImageClearLogo = False And Einst.ImageMovieDisc = False Then
            FanartExist = True
        End If
        If Einst.ImageClearArt = True AndAlso File.Exists(Path.Combine(strDir, "clearart.png")) = True Then
            FanartExist = True
        End If
        If Einst.ImageClearLogo = True AndAlso File.Exists(Path.Combine(strDir, "clearlogo.png")) = True Then
            FanartExist = True
        End If
        If Einst.ImageMovieDisc = True AndAlso File.Exists(Path.Combine(strDir, "disc.png")) = True Then
            FanartExist = True
        End If
    End Function

End Module
