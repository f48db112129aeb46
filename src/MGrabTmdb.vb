' Scans a folder for video files, gives each loose file its own subfolder, then for every video
' found looks up movie data on TMDb, fetches artwork, reads media info, picks a chapter set,
' writes an NFO, renames the file and embeds attachments and tags with SetTag_File. GetMovies is
' the entry point and hands each file to LeseFilminfos. LeseFilminfos finds the movie through
' tmdb_FindMovie, which parses the name with SplitMovieName and retries in English, or through
' tmdb_GetMovieInfos, which fills a CMovie from TMDb details and may add OMDb ratings and a rating
' from clsMyAPIFilm. The module field strNfoFile is assigned per file in LeseFilminfos before
' tmdb_Abfrage_durchführen and tmdb_GetMovieInfos read it, so files are handled one at a time.
' DatStart and intMovies keep their values from one file to the next to throttle the lookups.
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Web
Imports nfo4MPv2.MMain

Module MGrabTmdb

#Region "Fields"

    ''' <summary>
    ''' NFO path of the video being processed. LeseFilminfos sets it, and tmdb_Abfrage_durchführen
    ''' and tmdb_GetMovieInfos read it to decide whether to query and whether to fetch extra
    ''' ratings.
    ''' </summary>
    Private strNfoFile As String

#End Region 'Fields

#Region "Methods"

    ''' <summary>
    ''' Start of the current throttle window. It is set when the module loads and reset each time 30
    ''' movies have been counted.
    ''' </summary>
    Private DatStart As Date = Now
    ''' <summary>
    ''' Movies queried in the current throttle window. It only grows for files that
    ''' tmdb_Abfrage_durchführen lets through.
    ''' </summary>
    Private intMovies As Integer = 0

    ''' <summary>
    ''' Works in two passes: first it moves loose videos into their own folders, then it processes
    ''' every video below strDir in path order. strLang is the TMDb language, "en" by default.
    ''' </summary>
    Public Sub GetMovies(strDir As String, Optional strLang As String ="en")
        Dim strFiles As String()

        'Alle Dateien Suchen und sortieren
        Stat.ToDo = "SEARCH"
        Status("Searching for files... ", False)
        ' Only files directly in strDir are gathered here, so videos already inside subfolders
        ' stay where they are.
        strFiles = (From strExt In Einst.FileExtensions From strFile In Directory.GetFiles(strDir, strExt, SearchOption.TopDirectoryOnly) Order By strFile Select strFile).ToArray

        For Each strFile As String In strFiles
            ' A loose "Alien.mkv" moves into a folder named "00-" plus the application title plus
            ' "-Alien". A folder per video matters because cover.jpg, chapters.txt and the other
            ' helper files are written under fixed names in the video's folder.
            Dim strNewDir As String = Path.Combine(strDir, "00-" & My.Application.Info.Title & "-" & Path.GetFileNameWithoutExtension(strFile))
            Directory.CreateDirectory(strNewDir)
            File.Move(strFile, Path.Combine(strNewDir, Path.GetFileName(strFile)))
        Next

        ' This second search covers all subdirectories, so it picks up the files just moved as
        ' well as those that were already in folders.
        strFiles = (From strExt In Einst.FileExtensions From strFile In Directory.GetFiles(strDir, strExt, SearchOption.AllDirectories) Order By strFile Select strFile).ToArray
        Status(strFiles.Count.ToString & " file(s) found", True)

        Dim intCount As Integer = 1
        For Each strFile As String In strFiles
            LeseFilminfos(strFile, strLang)
            ' Progress after each file. With 4 files, the second gives 100 / 4 * 2 = 50. With no
            ' files the loop does not run, so there is no division.
            Stat.Percent = 100.0 / strFiles.Length * intCount
            intCount += 1
        Next
    End Sub

    ''' <summary>
    ''' Handles one video end to end: throttle, lookup, images, media info, chapters, NFO, rename,
    ''' then tagging and clean-up of the temporary files.
    ''' </summary>
    Private Sub LeseFilminfos(strFile As String, Optional strLang As String = "en")
        'Infos zu einer Videodatei Schreiben
        Dim strFileName As String = Path.GetFileNameWithoutExtension(strFile)
        ' Seconds since DatStart, taken before any work on this file, for the throttle check
        ' below.
        Dim intTime As Integer = CInt(DateDiff(DateInterval.Second, DatStart, Now))
        Dim MKVTag As New cMKVTag
        ' Fills the Einst.FileNfo template: "{movie}.nfo" for "Alien.mkv" becomes "Alien.nfo" in
        ' the video's folder. It must be set before tmdb_Abfrage_durchführen, which tests whether
        ' this file exists.
        strNfoFile = Path.Combine(Path.GetDirectoryName(strFile), Einst.FileNfo.Replace("{movie}", Path.GetFileNameWithoutExtension(strFile)))

        ' Throttle: once 30 movies are counted and fewer than 10 seconds have passed since
        ' DatStart, sleep for the rest of those 10 seconds. Example: the 30th movie at 4 s sleeps
        ' 6000 ms.
        If intMovies = 30 AndAlso intTime < 10 Then
            Threading.Thread.Sleep((10 - intTime) * 1000)
        End If
        ' Then the count and the 10 seconds start anew.
        If intMovies = 30 Then intMovies = 0 : DatStart = Now

        ' A file the check rejects gets no lookup, no rename and no tagging; the whole rest of the
        ' method is skipped.
        If tmdb_Abfrage_durchführen(strFile) Then
            Stat.ToDo = "GRABBING"
            Stat.File = strFileName
            Status("Get Infos: " & strFileName, False)

            ' The count is raised before the lookup, so a failed lookup still counts toward the 30
            ' per window.
            intMovies += 1

            'Film finden
            Dim fm As CMovie
            ' When an existing NFO holds a movie/id, that stored id is looked up directly and the
            ' NFO's DataSet goes in as dsTmp, so the title and any bracketed extra info come from
            ' the NFO rather than from TMDb.
            If File.Exists(strNfoFile) Then '             NFO PRüfen
                Dim ds As DataSet = Xml2Ds(My.Computer.FileSystem.ReadAllText(strNfoFile))
                If DsGetValue(ds, "movie", "id", 0) <> "" Then
                    fm = tmdb_GetMovieInfos(DsGetValue(ds, "movie", "id", 0), strLang, ds)
                Else
                    fm = tmdb_FindMovie(strFileName, strLang)
                End If
            Else
                fm = tmdb_FindMovie(strFileName, strLang)
            End If

            ' An empty IdTmdb means no movie was found. Images, media info, chapters and the NFO
            ' are then skipped, but the rename and tagging below still run.
            If fm.IdTmdb <> "" Then
                Status("Get Infos: " & fm.Titel, True)

                'FileName festlegen
                fm.Images.FileFanart = Path.Combine(Path.GetDirectoryName(strFile), Einst.FileBackdrop.Replace("{movie}", Path.GetFileNameWithoutExtension(strFile)))
                fm.Images.FilePoster = Path.Combine(Path.GetDirectoryName(strFile), Einst.FileCover.Replace("{movie}", Path.GetFileNameWithoutExtension(strFile)))
                fm.Images.FileMovieSetFanart = Path.Combine(Path.GetDirectoryName(strFile), Einst.FileMovieSetFanart.Replace("{movie}", Path.GetFileNameWithoutExtension(strFile)))
                fm.Images.FileMovieSetPoster = Path.Combine(Path.GetDirectoryName(strFile), Einst.FileMovieSetPoster.Replace("{movie}", Path.GetFileNameWithoutExtension(strFile)))

                '#Region "Bild Suchen"
                If Einst.Download_Images Then
                    Stat.ToDo = "IMAGES"
                    Status("Searching for Images...", False)

                    If Einst.ImageMovieBackdrop Then DownloadImage(fm.Images.WebFanart, fm.Images.FileFanart)
                    If Einst.ImageMovieCover Then DownloadImage(fm.Images.WebPoster, fm.Images.FilePoster)
                    If Einst.ImageMovieSetFanart Then DownloadImage(fm.Images.WebMovieSetFanart, fm.Images.FileMovieSetFanart)
                    If Einst.ImageMovieSetPoster Then DownloadImage(fm.Images.WebMovieSetPoster, fm.Images.FileMovieSetPoster)

                    If Einst.Download_Images Or doRefresh.Images Or Not mGrab_Fanart.FanartExist(Path.GetDirectoryName(strFile)) Then
                        Status("Searching on Fanart.tv...", True)
                        ' Fanart.tv is queried with the IMDb id, not the TMDb id.
                        mGrab_Fanart.GetFanart_Movie(fm.IdImdb, Path.GetDirectoryName(strFile), strLang)
                    End If
                End If
                '#End Region

                '#Region "MKV-Tags"
                If File.Exists(fm.Images.FilePoster) Then
                    ' The poster is kept as cover_org.jpg and resized into cover.jpg and
                    ' small_cover.jpg under fixed names for the MKV attachments. After tagging,
                    ' the two resized copies are deleted and cover_org.jpg is copied back under
                    ' the poster's file name.
                    File.Copy(fm.Images.FilePoster, Path.Combine(Path.GetDirectoryName(strFile), "cover_org.jpg"), True)
                    SaveJpgWithCompressionSetting(ResizeImage(Image.FromFile(fm.Images.FilePoster), New Size(600, 0)), Path.Combine(Path.GetDirectoryName(strFile), "cover.jpg"), Einst.ImageResizeQuality)
                    SaveJpgWithCompressionSetting(ResizeImage(Image.FromFile(fm.Images.FilePoster), New Size(120, 0)), Path.Combine(Path.GetDirectoryName(strFile), "small_cover.jpg"), Einst.ImageResizeQuality)

                    MKVTag.Files_Movie.Add(Path.Combine(Path.GetDirectoryName(strFile), "cover.jpg"))
                    MKVTag.Files_Movie.Add(Path.Combine(Path.GetDirectoryName(strFile), "small_cover.jpg"))
                    MKVTag.Files_Movie.Add(Path.Combine(Path.GetDirectoryName(strFile), "cover_org.jpg"))
                End If
                ' Only files present on disk are attached, so an image that failed to download
                ' simply drops out of the list.
                If File.Exists(fm.Images.FileFanart) Then MKVTag.Files_Movie.Add(fm.Images.FileFanart)
                If File.Exists(fm.Images.FileMovieSetFanart) Then MKVTag.Files_Movie.Add(fm.Images.FileMovieSetFanart)
                If File.Exists(fm.Images.FileMovieSetPoster) Then MKVTag.Files_Movie.Add(fm.Images.FileMovieSetPoster)
                ' clearart.png, clearlogo.png and disc.png are attached whenever they exist in the
                ' folder, whatever produced them.
                If File.Exists(Path.Combine(Path.GetDirectoryName(strFile), "clearart.png")) Then MKVTag.Files_Movie.Add(Path.Combine(Path.GetDirectoryName(strFile), "clearart.png"))
                If File.Exists(Path.Combine(Path.GetDirectoryName(strFile), "clearlogo.png")) Then MKVTag.Files_Movie.Add(Path.Combine(Path.GetDirectoryName(strFile), "clearlogo.png"))
                If File.Exists(Path.Combine(Path.GetDirectoryName(strFile), "disc.png")) Then MKVTag.Files_Movie.Add(Path.Combine(Path.GetDirectoryName(strFile), "disc.png"))
                '#End Region

                '#Region "MediaInfo"
                Stat.ToDo = "MEDIAINFO"
                Status("Collect Infos from File", True)
                ' Media info has to be read before the chapter matching, which compares durations,
                ' and before Create_NFO, which uses its language and runtime.
                fm.MediaInfo = GetMediaInfo(strFile)
                '#End Region

                '#Region "Chapter"
                If Einst.ChapterGrabChapter Then
                    Stat.ToDo = "CHAPTER"
                    Status("Searching for chapters...", True)

                    ' Tries the original title first, then the localized one. If both return
                    ' Nothing, the list is empty and no chapters are written.
                    Dim lstTmp As List(Of ChapterSet) = GrabChapters(fm.OriginalTitel)
                    If IsNothing(lstTmp) Then lstTmp = GrabChapters(fm.Titel)
                    If IsNothing(lstTmp) Then lstTmp = New List(Of ChapterSet)

                    For Each chapter As ChapterSet In lstTmp
                        ' Difference in seconds from the chapter set's duration to the file's
                        ' duration, both parsed with CDate. A set of "01:57:00" against a file of
                        ' "01:57:05" gives 5.
                        Dim lngDiff As Long = DateDiff(DateInterval.Second, CDate(chapter.Duration), CDate(fm.MediaInfo.Duration_Accurate))
                        Dim useChapter As Boolean = False

                        ' With ChapterMaxDifferenceSeconds = 10, differences from -10 to 10 are
                        ' accepted. A value of -1 or less accepts any set. Because of Exit For,
                        ' the first accepted set wins.
                        If Einst.ChapterMaxDifferenceSeconds > -1 Then
                            If lngDiff = 0 Then useChapter = True
                            If lngDiff < 0 AndAlso lngDiff >= (Einst.ChapterMaxDifferenceSeconds * -1) Then useChapter = True
                            If lngDiff > 0 AndAlso lngDiff <= Einst.ChapterMaxDifferenceSeconds Then useChapter = True
                        Else
                            useChapter = True
                        End If

                        If useChapter Then
                            Stat.ToDo = "CHAPTER"
                            Status("Generate chapters...", True)

                            fm.IdChapter = chapter.ChapterSetID.ToString
                            ' chapters.txt is a temporary file in the video folder; it is deleted
                            ' after SetTag_File has used it.
                            MKVTag.File_Movie_Chapter = Path.Combine(Path.GetDirectoryName(strFile), "chapters.txt")
                            My.Computer.FileSystem.WriteAllText(MKVTag.File_Movie_Chapter, GenerateChapter(chapter), False, Encoding.UTF8)
                            Exit For
                        End If
                    Next
                End If
                '#End Region

                '#Region "NFO"
                Stat.ToDo = "WRITE NFO"
                Status("Writing nfo-File", True)
                ' Create_NFO sets MKVTag.Movie through the ByRef parameter and appends "
                ' [ExtraInfo]" to fm.Titel. It runs even when the NFO is not written, so the tags
                ' are still built.
                Dim strNfo As String = Create_NFO(fm, MKVTag)
                ' An existing NFO is kept unless doRefresh.NFO asks to overwrite it.
                If Not File.Exists(strNfoFile) Or doRefresh.NFO Then Schreibe_NFO(strNfoFile, strNfo)
                '#End Region
            End If

            '#Region "File Rename"
            strFile = mFile_Rename.Rename(strFile, Einst.RenameMovie)
            Do
                Threading.Thread.Sleep(25)
            Loop Until File.Exists(strFile)

            ' Rebuilds the NFO path from the renamed video's base name with the NFO's own
            ' extension. "Alien (1979).mkv" with "Alien.nfo" gives "Alien (1979).nfo", which is
            ' attached only if it exists.
            strNfoFile = Path.Combine(Path.GetDirectoryName(strFile), Path.GetFileNameWithoutExtension(strFile) & Path.GetExtension(strNfoFile))
            If File.Exists(strNfoFile) Then MKVTag.Files_Movie.Add(strNfoFile)

            ' Attachments and chapters are repointed by file name into the renamed video's folder,
            ' so every attachment must live in that folder.
            For intFile As Integer = 0 To MKVTag.Files_Movie.Count - 1
                MKVTag.Files_Movie(intFile) = Path.Combine(Path.GetDirectoryName(strFile), Path.GetFileName(MKVTag.Files_Movie(intFile)))
            Next
            If MKVTag.File_Movie_Chapter <> "" Then MKVTag.File_Movie_Chapter = Path.Combine(Path.GetDirectoryName(strFile), Path.GetFileName(MKVTag.File_Movie_Chapter))
            '#End Region

            '#Region "MKV-Tags schreiben"
            SetTag_File(strFile, MKVTag)

            ' Removes the temporary chapters file once it has been embedded.
            If MKVTag.File_Movie_Chapter <> "" AndAlso File.Exists(Path.Combine(Path.GetDirectoryName(strFile), "chapters.txt")) Then
                File.Delete(Path.Combine(Path.GetDirectoryName(strFile), "chapters.txt"))
            End If

            ' The resized covers served only as attachments and are removed after tagging.
            If File.Exists(Path.Combine(Path.GetDirectoryName(strFile), "cover.jpg")) Then File.Delete(Path.Combine(Path.GetDirectoryName(strFile), "cover.jpg"))
            If File.Exists(Path.Combine(Path.GetDirectoryName(strFile), "small_cover.jpg")) Then File.Delete(Path.Combine(Path.GetDirectoryName(strFile), "small_cover.jpg"))

            ' Restores the unscaled poster under the poster's file name, overwriting what is
            ' there, and then drops the copy.
            If File.Exists(Path.Combine(Path.GetDirectoryName(strFile), "cover_org.jpg")) Then
                File.Copy(Path.Combine(Path.GetDirectoryName(strFile), "cover_org.jpg"), Path.Combine(Path.GetDirectoryName(strFile), Path.GetFileName(fm.Images.FilePoster)), True)
                File.Delete(Path.Combine(Path.GetDirectoryName(strFile), "cover_org.jpg"))
            End If
            '#End Region
        End If
    End Sub

    ''' <summary>
    ''' Returns False when the backdrop, the cover, the NFO or fanart already exists, and True
    ''' otherwise. doRefresh.NFO or Einst.Download_Images forces True. Example: a folder holding
    ''' only the NFO, with both switches off, gives False. It reads strNfoFile, so it must run after
    ''' that field is set.
    ''' </summary>
    Private Function tmdb_Abfrage_durchführen(strFile As String) As Boolean
        Dim strPfad As String = Path.GetDirectoryName(strFile)
        Dim fDoAbfrage As Boolean = True

        If File.Exists(Path.Combine(strPfad, Einst.FileBackdrop.Replace("{movie}", Path.GetFileNameWithoutExtension(strFile)))) Then fDoAbfrage = False
        If File.Exists(Path.Combine(strPfad, Einst.FileCover.Replace("{movie}", Path.GetFileNameWithoutExtension(strFile)))) Then fDoAbfrage = False
        If File.Exists(strNfoFile) Then fDoAbfrage = False
        If mGrab_Fanart.FanartExist(strPfad) Then fDoAbfrage = False

        If doRefresh.NFO Then fDoAbfrage = True
        If Einst.Download_Images Then fDoAbfrage = True

        Return fDoAbfrage
    End Function

    ''' <summary>
    ''' strFilm is the file name without extension. On a match the CMovie comes from
    ''' tmdb_GetMovieInfos; otherwise the CMovie parsed by SplitMovieName is returned with IdTmdb
    ''' empty.
    ''' </summary>
    Private Function tmdb_FindMovie(strFilm As String, strLang As String) As CMovie
        'Movie DB
        Dim fm As CMovie = SplitMovieName(strFilm)
        Dim strExtraInfo As String = fm.ExtraInfo
        Dim strFilmTmp As String = Path.GetFileNameWithoutExtension(strFilm)
        ' An IMDb-style id such as "tt1234567" anywhere in the name skips the search and is looked
        ' up directly. ExtraInfo is put back afterwards because tmdb_GetMovieInfos builds a new
        ' CMovie.
        Dim resTmp As Match = Regex.Match(strFilmTmp, "tt\d{7}", RegexOptions.IgnoreCase)

        If resTmp.Success Then
            fm = tmdb_GetMovieInfos(strFilmTmp.Substring(resTmp.Index, resTmp.Length), strLang)
            fm.ExtraInfo = strExtraInfo
        Else
            ' The query uses UrlFindString, which may already carry "&year=" from SplitMovieName.
            Dim ds As DataSet = Xml2Ds(JSon2Xml(WebRequest2(ClsTmdb.FindMovie.Replace("$query$", fm.UrlFindString).Replace("$LANG$", strLang))))

            If DsCheck(ds, "results", "") Then
                Dim dt As DataTable = ds.Tables("results")
                For Each dr As DataRow In dt.Rows
                    Dim strId As String = DrGetValue(dr, "id")
                    Dim strTitel As String = DrGetValue(dr, "title")

                    'Direkt Treffer
                    If Vergleichen(fm.Titel, strTitel) >= 75 Then
                        fm = tmdb_GetMovieInfos(strId, strLang)
                        Exit For
                    Else
                        fm.IdTmdb = ""
                    End If

                    'Kein Treffer..., suche alle Details durch...
                    ' A single result is taken when the file's title resembles the title or the
                    ' original title in its details.
                    If dt.Rows.Count = 1 Then
                        Dim dsTmp As DataSet = Xml2Ds(JSon2Xml(WebRequest2(ClsTmdb.MovieInfo.Replace("$id$", DrGetValue(dr, "id")).Replace("$LANG$", strLang))))

                        ' If(dsTmp, New DataSet) turns a Nothing result into an empty set, so the
                        ' loop just finds no tables.
                        For Each dtDetails As DataTable In If(dsTmp, New DataSet).Tables
                            Select Case dtDetails.TableName.ToLower
                                Case "objects"
                                    ' This test needs a score strictly above 75, while the
                                    ' direct-hit test above accepts exactly 75.
                                    If Vergleichen(DtGetValue(dtDetails, "title", 0), fm.Titel) > 75 Or Vergleichen(DtGetValue(dtDetails, "original_title", 0), fm.Titel) > 75 Then
                                        fm = tmdb_GetMovieInfos(strId, strLang, dsTmp)
                                        Exit For
                                    End If
                            End Select
                        Next
                    End If
                Next
            End If

            ' Every tmdb_GetMovieInfos call replaces fm, so the bracketed extra info from the file
            ' name is restored here.
            fm.ExtraInfo = strExtraInfo

            'Nicht gefunden und in Englisch neu versuchen.....
            If fm.IdTmdb = "" And strLang <> "en" Then fm = tmdb_FindMovie(strFilm, "en")
        End If

        Return fm
    End Function

    ''' <summary>
    ''' Fetches the TMDb details for id and maps the result tables into a new CMovie. If the fetch
    ''' yields Nothing, the returned CMovie has an empty IdTmdb, which callers treat as not found.
    ''' dsTmp, when given, overrides the title.
    ''' </summary>
    Private Function tmdb_GetMovieInfos(id As String, strLang As String, Optional dsTmp As DataSet = Nothing) As CMovie
        Dim fm As New CMovie
        Dim ds As DataSet = Xml2Ds(JSon2Xml(WebRequest2(ClsTmdb.MovieInfo.Replace("$id$", id).Replace("$LANG$", strLang))))

        fm.Images.WebPoster = "" : fm.Images.WebFanart = ""
        fm.Images.WebMovieSetFanart = "" : fm.Images.WebMovieSetPoster = ""

        If IsNothing(ds) Then Return fm


        'Ersten Backdrop und ersten Poster ermittel
        For Each dttmp As DataTable In ds.Tables
            Select Case dttmp.TableName.ToLower
                Case "backdrops"
                    fm.Images.WebFanart = "http://image.tmdb.org/t/p/original" & DtGetValue(dttmp, "file_path", 0)
                Case "posters"
                    fm.Images.WebPoster = "http://image.tmdb.org/t/p/original" & DtGetValue(dttmp, "file_path", 0)
            End Select
        Next

        'Infos Grabben
        For Each dt As DataTable In ds.Tables
            Select Case dt.TableName.ToLower
                Case "objects"
                    '#Region "Infos"
                    If fm.Images.WebFanart.Length < 40 Then fm.Images.WebFanart = "http://image.tmdb.org/t/p/original" & DtGetValue(dt, "backdrop_path", 0)
                    If fm.Images.WebFanart.Length < 40 Then fm.Images.WebFanart = ""
                    If fm.Images.WebPoster.Length < 40 Then fm.Images.WebPoster = "http://image.tmdb.org/t/p/original" & DtGetValue(dt, "poster_path", 0)
                    If fm.Images.WebPoster.Length < 40 Then fm.Images.WebPoster = ""

                    fm.IdImdb = DtGetValue(dt, "imdb_id", 0)
                    fm.OriginalTitel = DtGetValue(dt, "original_title", 0)
                    fm.Beschreibung = DtGetValue(dt, "overview", 0).Replace("null", "0")
                    fm.Veröffentlicht = DtGetValue(dt, "release_date", 0)
                    fm.Tagline = DtGetValue(dt, "tagline", 0).Replace("null", "0")
                    fm.Laufzeit = DtGetValue(dt, "runtime", 0).Replace("null", "0")
                    fm.Titel = DtGetValue(dt, "title", 0)
                    ' Sorttitle starts as the title and may be replaced by the dsTmp or collection
                    ' rules below.
                    fm.Sorttitle = fm.Titel
                    fm.IdTmdb = DtGetValue(dt, "id", 0)
                    ' An empty release_date, e.g. of an unreleased film, leaves the year at 0.
                    If IsDate(fm.Veröffentlicht) Then fm.Jahr = CDate(fm.Veröffentlicht).Year
                    fm.TmdbRating = DtGetValue(dt, "vote_average", 0)
                    fm.TmdbVotes = DtGetValue(dt, "vote_count", 0)
                    '#End Region
                Case "genres"
                    '#Region "Genres"
                    For Each dr As DataRow In dt.Rows
                        ' Genres, studios and countries are pipe-terminated lists such as
                        ' "Horror|Science Fiction|", which Split4Xml turns into repeated elements
                        ' in Create_NFO.
                        fm.Genres += DrGetValue(dr, "name") & "|"
                    Next
                    '#End Region
                Case "production_companies"
                    '#Region "Studios"
                    For Each dr As DataRow In dt.Rows
                        fm.ProduktionStudio += DrGetValue(dr, "name") & "|"
                    Next
                    '#End Region
                Case "production_countries"
                    '#Region "Länder"
                    For Each dr As DataRow In dt.Rows
                        fm.ProduktionLand += DrGetValue(dr, "name") & "|"
                    Next
                    '#End Region
                Case "belongs_to_collection"
                    '#Region "Collection"
                    fm.Collection = DtGetValue(dt, "name", 0)
                    fm.Images.WebMovieSetFanart = DtGetValue(dt, "backdrop_path", 0)
                    fm.Images.WebMovieSetPoster = DtGetValue(dt, "poster_path", 0)


                    ' The base URL is added only to non-empty collection paths, so a collection
                    ' without images keeps empty URLs.
                    If fm.Images.WebMovieSetFanart <> "" Then fm.Images.WebMovieSetFanart = "http://image.tmdb.org/t/p/original" & fm.Images.WebMovieSetFanart
                    If fm.Images.WebMovieSetPoster <> "" Then fm.Images.WebMovieSetPoster = "http://image.tmdb.org/t/p/original" & fm.Images.WebMovieSetPoster
                    '#End Region
                Case "cast" 'Schauspieler"
                    '#Region "Schauspieler"
                    fm.Cast.Clear()
                    For Each dr As DataRow In dt.Rows
                        Dim Darsteller As New CCast
                        Darsteller.Character = DrGetValue(dr, "character")
                        Darsteller.Name = DrGetValue(dr, "name")
                        If DrGetValue(dr, "profile_path") <> "" Then Darsteller.Profil = "http://image.tmdb.org/t/p/original" & DrGetValue(dr, "profile_path")
                        fm.Cast.Add(Darsteller)
                    Next
                    '#End Region
                Case "crew"
                    '#Region "Crew"
                    fm.Crew.Clear()
                    For Each dr As DataRow In dt.Rows
                        Dim CrewMember As New CCrew
                        ' Job holds the department, not the job title, which is why Create_NFO
                        ' tests for "Directing".
                        CrewMember.Job = DrGetValue(dr, "department")
                        CrewMember.Name = DrGetValue(dr, "name")
                        If DrGetValue(dr, "profile_path") <> "" Then CrewMember.Profil = "http://image.tmdb.org/t/p/original" & DrGetValue(dr, "profile_path")
                        fm.Crew.Add(CrewMember)
                    Next
                    '#End Region
                Case "countries"
                    '#Region "Alterfreigabe"
                    fm.Fsk = ""
                    For Each dr As DataRow In dt.Rows
                        If DrGetValue(dr, "iso_3166_1").ToLower = strLang.ToLower Then
                            fm.Fsk = DrGetValue(dr, "certification")
                            Exit For
                        End If
                    Next
                    '#End Region
            End Select
        Next

        If Not IsNothing(dsTmp) Then
            fm.Titel = DtGetValue(dsTmp.Tables(0), "title", 0)
            ' Splits "Alien [Director's Cut]" into Titel "Alien" and ExtraInfo "Director's Cut",
            ' which reverses the suffix Create_NFO appends.
            If fm.Titel.IndexOf("[") > -1 AndAlso fm.Titel.EndsWith("]") Then
                fm.ExtraInfo = fm.Titel.Substring(fm.Titel.IndexOf("[") + 1)
                fm.ExtraInfo = fm.ExtraInfo.Substring(0, fm.ExtraInfo.Length - 1).Trim
                fm.Titel = fm.Titel.Substring(0, fm.Titel.IndexOf("[")).Trim
            End If
            fm.Sorttitle = fm.Titel
        End If

        ' Collection members sort by release. "Alien Collection" with release 1979-05-25 gives the
        ' Sorttitle "Alien Collection1979-05".
        If fm.Collection <> "" AndAlso IsDate(fm.Veröffentlicht) Then
            fm.Sorttitle = fm.Collection & fm.Jahr & "-" & CDate(fm.Veröffentlicht).Month.ToString("00")
        End If

        ' The extra rating lookups run only when the NFO is missing or a refresh is requested,
        ' using the module-level strNfoFile.
        If Not File.Exists(strNfoFile) Or doRefresh.NFO Then
            If Einst.UseIMDB Then
                ' OMDb is queried by IMDb id. Votes "1,234" become "1234", and an OMDb runtime of
                ' "117 min" becomes "117 ", used only when TMDb gave none.
                ds = Xml2Ds(JSon2Xml(WebRequest2("http://www.omdbapi.com/?i=" & fm.IdImdb)))
                fm.ImdbRating = DsGetValue(ds, "objects", "imdbRating", 0)
                fm.ImdbVotes = DsGetValue(ds, "objects", "imdbVotes", 0).Replace(",", "")

                If fm.Laufzeit = "0" Or fm.Laufzeit = "" Then fm.Laufzeit = DsGetValue(ds, "objects", "Runtime", 0).Replace("min", "").Replace("N/A", "0")
            End If

            ' A missing or non-numeric rating, such as "PG-13", triggers the lookup through
            ' clsMyAPIFilm by IMDb id.
            If fm.Fsk = "" Or Not IsNumeric(fm.Fsk) Then 'Wenn amerikanisches Rating, 
                Dim clsAPI As New clsMyAPIFilm
                ' strLang is passed by value, so this change only affects the rest of this call.
                If strLang = "de" Then strLang = "de-de" 'Diese 1x falsch in API von TMDb
                clsAPI.FindMovie = clsAPI.FindMovie.Replace("$id$", fm.IdImdb).Replace("$LANG$", strLang)
                ds = Xml2Ds(JSon2Xml(WebRequest2(clsAPI.FindMovie)))
                fm.Fsk = DsGetValue(ds, "movies", "rated", 0)
            End If
        End If

        Return fm
    End Function

    ''' <summary>
    ''' Builds the NFO XML as a string with SetXml, where 2 or 4 is the indent. It also changes
    ''' movie.Titel in place by appending " [ExtraInfo]", and fills MKVTag.Movie from that changed
    ''' movie, so the tags carry the same title.
    ''' </summary>
    Private Function Create_NFO(movie As CMovie, ByRef MKVTag As cMKVTag) As String
        Dim strNfo As String = ""

        If Not IsNothing(movie.ExtraInfo) AndAlso movie.ExtraInfo <> "" Then movie.Titel &= " [" & movie.ExtraInfo & "]"

        strNfo &= "<movie>" & vbNewLine
        strNfo &= SetXml(2, "id", movie.IdImdb, False)
        strNfo &= SetXml(2, "tmdbId", movie.IdTmdb, False)
        strNfo &= SetXml(2, "title", movie.Titel, False)
        strNfo &= SetXml(2, "originaltitle", movie.OriginalTitel, False)
        strNfo &= SetXml(2, "sorttitle", movie.Sorttitle, False)
        strNfo &= SetXml(2, "set", movie.Collection, False)
        strNfo &= SetXml(2, "year", movie.Jahr.ToString, False)

        strNfo &= SetXml(2, "premiered", movie.Veröffentlicht, False)
        strNfo &= SetXml(2, "aired", movie.Veröffentlicht, False)

        strNfo &= SetXml(2, "plot", movie.Beschreibung, False)
        strNfo &= SetXml(2, "tagline", movie.Tagline, False)

        strNfo &= SetXml(2, "mpaa", movie.Fsk, False)
        ' The rating is labelled "Germany:" whatever language was used for the lookup.
        strNfo &= SetXml(2, "certification", "Germany:" & movie.Fsk, False)

        strNfo &= SetXml(2, "ChapterId", movie.IdChapter, False)
        strNfo &= SetXml(2, "language", movie.MediaInfo.Sprache, False)

        strNfo &= SetXml(2, "runtime", SetRuntime(movie.Laufzeit, movie.MediaInfo.Laufzeit), False)

        ' The rating source follows Einst.UseIMDB, the same switch that decides whether OMDb was
        ' queried.
        If Einst.UseIMDB Then
            strNfo &= SetXml(2, "rating", movie.ImdbRating, False)
            strNfo &= SetXml(2, "votes", movie.ImdbVotes, False)
        Else
            strNfo &= SetXml(2, "rating", movie.TmdbRating, False)
            strNfo &= SetXml(2, "votes", movie.TmdbVotes, False)
        End If

        strNfo &= Split4Xml("country", movie.ProduktionLand)
        strNfo &= Split4Xml("studio", movie.ProduktionStudio)
        strNfo &= Split4Xml("genre", movie.Genres)

        For Each crewtmp As CCrew In movie.Crew
            ' Every crew member is written as credits, and those from the Directing department are
            ' also written as director.
            If crewtmp.Job = "Directing" Then strNfo &= SetXml(2, "director", crewtmp.Name, False)
            strNfo &= SetXml(2, "credits", crewtmp.Name, False)
        Next

        For Each casttmp As CCast In movie.Cast
            ' Each actor block is indented by 2 spaces and its children by 4.
            strNfo &= "  <actor>" & vbNewLine
            strNfo &= SetXml(4, "name", casttmp.Name, False)
            strNfo &= SetXml(4, "role", casttmp.Character, False)
            strNfo &= SetXml(4, "thumb", casttmp.Profil, False)
            strNfo &= "  </actor>" & vbNewLine
        Next

        strNfo &= "</movie>"

        MKVTag.Movie = mFile_MKV_Tags.SetMKVTag(movie, mFile_MKV_Tags.eType.Movies, mFile_MKV_Tags.eTarget_types.MOVIE_EPISODE_CONCERT)

        Return strNfo
    End Function

    ''' <summary>
    ''' Turns a file name into a title, a year and bracketed extra info. "Alien.1979 [Director's
    ''' Cut]" gives ExtraInfo "Director's Cut", title "Alien 1979" after the dots become spaces,
    ''' then Jahr 1979, Titel "Alien" and UrlFindString "Alien&amp;year=1979".
    ''' </summary>
    Private Function SplitMovieName(strFilm As String) As CMovie
        Dim fm As New CMovie

        fm.ExtraInfo = GetParts(strFilm, "[", "]")
        strFilm = RemoveParts(strFilm, "[", "]")
        fm.Jahr = 0
        fm.Titel = strFilm
        ' Each entry of Einst.FileIgnoreStrings is used as a case-insensitive regular expression,
        ' so characters such as "." keep their regex meaning.
        For Each strIgnore As String In Einst.FileIgnoreStrings.Split("|"c)
            fm.Titel = Regex.Replace(fm.Titel, strIgnore, "", RegexOptions.IgnoreCase)
        Next

        fm.Titel = fm.Titel.Replace(".", " ").Trim

        ' Matches a year written as "(dddd)", where "(" is exactly five characters before the end.
        ' "Alien (1979)" gives Jahr 1979 and Titel "Alien", the cleaned title before the
        ' parenthesis. Four letters in the parentheses give no year.
        If strFilm.EndsWith(")") AndAlso strFilm.LastIndexOf("(", StringComparison.Ordinal) + 6 = strFilm.Length Then
            fm.Jahr = CInt(Val(strFilm.Substring(strFilm.LastIndexOf("(", StringComparison.Ordinal) + 1, 4)))
            If fm.Jahr > 0 Then
                fm.Titel = fm.Titel.Substring(0, fm.Titel.LastIndexOf("(", StringComparison.Ordinal)).Trim
            Else
                fm.Jahr = 0
            End If
        End If

        If fm.Titel.LastIndexOf(" ") > -1 Then
            Dim strTmp As String = fm.Titel.Substring(fm.Titel.LastIndexOf(" ") + 1).Trim
            ' A trailing number counts as a year only when it is above 1900 and below the current
            ' year plus 2, so next year's releases are still accepted.
            If IsNumeric(strTmp) AndAlso CInt(strTmp) > 1900 Then
                If CInt(strTmp) < Now.Year + 2 Then
                    fm.Jahr = CInt(strTmp)
                    fm.Titel = fm.Titel.Substring(0, fm.Titel.LastIndexOf(" "))
                End If
            End If
        End If

        ' Removes any remaining " (...)" groups, such as "Alien (Remastered)".
        fm.Titel = RemoveParts(fm.Titel, "(", ")")
        ' The title is URL-encoded for the query string, so spaces become "+".
        fm.UrlFindString = HttpUtility.UrlEncode(fm.Titel)
        If fm.Jahr > 0 Then fm.UrlFindString &= "&year=" & fm.Jahr
        Return fm
    End Function

    ''' <summary>
    ''' Removes every span that starts with a space plus strStart and runs to the next strEnde. "A
    ''' (x) B (y)" becomes "A B (y)", then "A B". A group with no space before it, as in
    ''' "Alien[Cut]", stays. Each pass removes text, so the loop ends.
    ''' </summary>
    Private Function RemoveParts(strContent As String, strStart As String, strEnde As String) As String
        Dim tmpStr As String = strContent
        Do
            Dim intStart As Integer = tmpStr.IndexOf(" " & strStart, StringComparison.Ordinal)
            If intStart = -1 Then Exit Do
            Dim intEnde As Integer = tmpStr.IndexOf(strEnde, intStart, StringComparison.Ordinal)
            If intEnde = -1 Then Exit Do
            tmpStr = (tmpStr.Substring(0, intStart) & tmpStr.Substring(intEnde + 1)).Trim
        Loop
        Return tmpStr
    End Function

    ''' <summary>
    ''' Returns the text inside the first group that has a space before strStart, or "" if there is
    ''' none. "Alien [Cut]" has the space at 5 and "]" at 10, so Substring(7, 3) gives "Cut". The +2
    ''' assumes strStart is a single character.
    ''' </summary>
    Private Function GetParts(strContent As String, strStart As String, strEnde As String) As String
        Dim intStart As Integer = strContent.IndexOf(" " & strStart, StringComparison.Ordinal)
        If intStart = -1 Then Return ""

        Dim intEnde As Integer = strContent.IndexOf(strEnde, intStart, StringComparison.Ordinal)
        If intEnde = -1 Then Return ""

        Return strContent.Substring(intStart + 2, intEnde - intStart - 2).Trim
    End Function

#End Region 'Methods

End Module
