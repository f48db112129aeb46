' Scans a folder tree for video files, treats each top-level subfolder that holds one as a TV
' show, and looks the show up on thetvdb.com. For each show it writes tvshow.nfo and per-episode
' .nfo files, downloads artwork, renames the video files and writes MKV tags, and it can record
' gaps in episode numbering. The public GetSeries fills the module-level file and folder lists.
' For each show folder it gets a TVDB id, from an existing tvshow.nfo or from a name search in
' TVDB_GetID, and then calls the private GetSeries overload. That overload reads the show's zip
' and builds NFO and tag text through Erzeuge_NFO, so TvSerie and loSerien_Dateien must already be
' set by the public method. SetSeasonAndEpisodes gathers the episode numbers found, and
' CheckMissingEpisodes appends the gaps to an export file at the end of each show.
Imports System.IO
Imports System.Text.RegularExpressions
Imports System.IO.Compression

Module MGrabTvdb

    ''' <summary>
    ''' One instance is reused for every show folder. The public GetSeries overwrites Name, Folder,
    ''' Language and Id on each pass, and the private overload reads Folder from it.
    ''' </summary>
    Private ReadOnly TvSerie As New CTvSerie
    ''' <summary>
    ''' Holds every file below the scanned root whose name ends in a configured extension, sorted.
    ''' The private GetSeries reads it again to pick the current show's episode files.
    ''' </summary>
    Private loSerien_Dateien As New List(Of String)
    ''' <summary>
    ''' Holds the top-level subfolders of the root that contain at least one matching file. Each
    ''' entry is handled as one show.
    ''' </summary>
    Private loSerien_Ordner As New List(Of String)

    ''' <summary>
    ''' strLang is used both for the name search and to pick the "&lt;lang&gt;.xml" file inside the
    ''' downloaded zip. useImdb is passed through, but the private overload turns it off unless NFOs
    ''' are being refreshed.
    ''' </summary>
    Public Sub GetSeries(ByVal strFolder As String, Optional ByVal strLang As String = "en", Optional ByVal useImdb As Boolean = False)
        Stat.ToDo = "SEARCH"
        Status("Searching for TV-Shows... ")
        If IgnoreFolder(strFolder) Then Exit Sub

        ' Files are collected recursively, while show folders are taken from the top level only.
        ' Season subfolders therefore count toward their parent show.
        loSerien_Dateien = Directory.GetFiles(strFolder, "*.*", SearchOption.AllDirectories).ToList()
        loSerien_Ordner = Directory.GetDirectories(strFolder, "*.*", SearchOption.TopDirectoryOnly).ToList()
        loSerien_Dateien.Sort()
        loSerien_Ordner.Sort()

        Dim s As List(Of String) = loSerien_Dateien.ToList
        loSerien_Dateien.Clear()
        For Each f As String In s
            ' Patterns such as "*.mkv" lose their asterisk and are compared case-insensitively
            ' against the end of the path. A file that matches more than one pattern is added once
            ' per pattern.
            For Each e As String In Einst.FileExtensions
                If f.ToLower.EndsWith(e.ToLower.Replace("*", "")) Then loSerien_Dateien.Add(f)
            Next
        Next

        s = loSerien_Ordner.ToList
        loSerien_Ordner.Clear()
        For Each Dir As String In s
            For Each f As String In loSerien_Dateien
                ' A folder is kept if any filtered file lies beneath it. The appended separator
                ' stops "Show" from claiming the files of "Show 2". This prefix test is
                ' case-sensitive.
                If f.StartsWith(Dir & Path.DirectorySeparatorChar) Then
                    loSerien_Ordner.Add(Dir)
                    Exit For
                End If
            Next
        Next

        ' Leaving here when no video exists keeps the progress arithmetic below from running on an
        ' empty show list.
        If loSerien_Dateien.Count = 0 Then Exit Sub

        ' Season folders, e.g. "<show>/Staffel 1" with "/" the system's separator, are never
        ' treated as shows.
        loSerien_Ordner = loSerien_Ordner.Where(Function(strDir) Not IgnoreFolder(strDir)).Where(Function(strDir) Not strDir.ToLower.Contains(Path.DirectorySeparatorChar & Einst.FolderSeason.ToLower & " ")).ToList
        ' When no subfolder qualifies, the root itself is treated as the single show, unless the
        ' root is itself a season folder.
        If loSerien_Ordner.Count = 0 AndAlso Not strFolder.ToLower.Contains(Path.DirectorySeparatorChar & Einst.FolderSeason.ToLower & " ") Then loSerien_Ordner.Add(strFolder)

        Status(loSerien_Ordner.Count.ToString & " found", True)

        Dim Counter As Integer = 1

        ' Each show's share of the progress bar; with 4 shows this is 25. The episode loop later
        ' adds fractions of this share per file.
        Stat.OnePercent = 100 / loSerien_Ordner.Count
        For Each TvFolder As String In loSerien_Ordner
            ' The show name is the last path segment, so "TV\Lost" gives "Lost". That name drives
            ' the TVDB search.
            TvSerie.Name = TvFolder.Substring(TvFolder.LastIndexOf(Path.DirectorySeparatorChar) + 1)
            TvSerie.Folder = TvFolder
            TvSerie.Language = strLang
            Stat.ToDo = "GRABBING"
            Stat.File = "TV-Series: " & TvSerie.Name

            ' Re-checks this folder with the wildcard patterns handed directly to
            ' Directory.GetFiles. Only the count of the ordered result matters.
            If Einst.FileExtensions.SelectMany(Function(f) Directory.GetFiles(TvSerie.Folder, f, SearchOption.AllDirectories)).OrderBy(Function(f) f).ToArray.Length > 0 Then
                Status("Get Infos: " & TvSerie.Name, True)

                If Not File.Exists(Path.Combine(TvFolder, "tvshow.nfo")) Then
                    ' TVDB_GetID returns "0" when no search result is similar enough.
                    TvSerie.Id = TVDB_GetID(TvSerie.Name, TvSerie.Language)
                Else
                    ' An existing tvshow.nfo supplies the id. DsGetValue gives "" for a missing id
                    ' and Val 0 for that or a non-numeric one, which falls back to a name search.
                    Dim ds As DataSet = Xml2Ds(My.Computer.FileSystem.ReadAllText(Path.Combine(TvFolder, "tvshow.nfo")))
                    TvSerie.Id = Val(DsGetValue(ds, "tvshow", "id"))
                    If TvSerie.Id = 0 Then TvSerie.Id = TVDB_GetID(TvSerie.Name, TvSerie.Language)
                End If

                ' Only a positive id leads to a download. A show that is not found is skipped, and
                ' only progress advances.
                If TvSerie.Id > 0 Then GetSeries(TvSerie.Id, TvSerie.Language, useImdb)
            Else
                Status("Get Infos: No files found", True)
            End If
            ' Sets the percentage absolutely after each show, which replaces the per-file
            ' fractions added on the way. With 4 shows, finishing the second gives 50.
            Stat.Percent = (100 / loSerien_Ordner.Count) * Counter
            Counter += 1

        Next
    End Sub

    'Sucht eine Serie in der DB und erstellt die .nfo / .xml
    Private Sub GetSeries(ByVal id As Integer, Optional ByVal strLang As String = "en", Optional ByVal useImdb As Boolean = False)
        ' IMDb ratings are only fetched while NFOs are being refreshed.
        If Not doRefresh.NFO Then useImdb = False

        ' Collects, for the whole show, the tag text and the lists of files to attach.
        ' Files_Season stays across episodes, while Files_Episode is cleared after each file.
        Dim MKVTag As New cMKVTag

        Dim strTemp As String
        Dim strPath As String

        Dim dsSeries, dsActors As DataSet
        Dim dr As DataRow

        ' Holds the show-level data. Its title, studio and TVDB id are copied into every episode
        ' later on.
        Dim se As New CSeasonEpisode
        se.MediaInfo = New CMediaInfo
        Dim actors = New List(Of CCast)

        Status("Get Show-Infos...", True)
        ' GetTempFileName creates an empty file that receives the zip. The zip is unpacked into a
        ' sibling ".dir" folder. Any leftover folder is removed first, because ExtractToDirectory
        ' fails when a target file already exists.
        strTemp = Path.GetTempFileName
        strPath = strTemp & ".dir"
        If Directory.Exists(strPath) Then Directory.Delete(strPath, True)

        ' The $id$ placeholder is replaced, and the language plus ".zip" is appended. For id 12345
        ' and "de" the URL ends in "de.zip". The archive must contain "de.xml" and "actors.xml".
        Download(ClsTvdb.GetSerie.Replace("$id$", id.ToString) & strLang & ".zip", strTemp)
        ZipFile.ExtractToDirectory(strTemp, strPath)
        File.Delete(strTemp)
        dsSeries = Xml2Ds(My.Computer.FileSystem.ReadAllText(Path.Combine(strPath, strLang & ".xml")))
        dsActors = Xml2Ds(My.Computer.FileSystem.ReadAllText(Path.Combine(strPath, "actors.xml")))
        ' Both XML files are already loaded into DataSets, so the unpacked folder is no longer
        ' needed.
        If Directory.Exists(strPath) Then Directory.Delete(strPath, True)

        'Schauspieler hinzufügen
        If DsCheck(dsActors, "Actor", "") Then
            For Each dre As DataRow In dsActors.Tables("Actor").Rows
                Dim ac As New CCast
                ac.Name = DrGetValue(dre, "Name")
                ac.Character = DrGetValue(dre, "Role")
                ' TVDB gives the image as a relative path, so the banner base URL is prefixed only
                ' when a path is present.
                If DrGetValue(dre, "Image") <> "" Then ac.Profil = "http://thetvdb.com/banners/" & DrGetValue(dre, "Image")
                actors.Add(ac)
            Next
        End If

        If DsCheck(dsSeries, "Series", "") Then

            Status("Reading Seasons...")
            Dim tvShowPath As String = Path.Combine(TvSerie.Folder, "tvshow.nfo")
            ' Every row overwrites the fields of the same object, so if there are several Series
            ' rows, the last one wins.
            For Each dr In dsSeries.Tables("Series").Rows
                se.Beschreibung = DrGetValue(dr, "Overview")
                se.Fsk = DrGetValue(dr, "ContentRating")
                se.Genres = DrGetValue(dr, "Genre")
                se.IdImdb = DrGetValue(dr, "IMDB_ID")
                se.IdTvdb = DrGetValue(dr, "id")
                ' FirstAired is only used when IsDate accepts it; otherwise Jahr and
                ' Erstaustrahlung keep their defaults.
                If IsDate(DrGetValue(dr, "FirstAired")) Then se.Jahr = CDate(DrGetValue(dr, "FirstAired")).Year
                se.ProduktionStudio = DrGetValue(dr, "Network")
                se.Titel = DrGetValue(dr, "SeriesName")
                If IsDate(DrGetValue(dr, "FirstAired")) Then se.Erstaustrahlung = DrGetValue(dr, "FirstAired")
                se.Status = DrGetValue(dr, "Status")
                se.Rating = DrGetValue(dr, "Rating")
                ' Thousands separators are stripped, so "1,234" becomes "1234".
                se.Votes = DrGetValue(dr, "RatingCount").Replace(",", "")
                se.Actor = actors
                'Sammle Infos von IMDB
                If useImdb Then
                    ' The OMDb lookup uses the IMDb id, with the JSON converted to XML and then to
                    ' a DataSet. Only reading the two values is guarded. On failure both are
                    ' blanked, which makes Erzeuge_NFO fall back to the TVDB rating.
                    Dim jds As DataSet = Xml2Ds(JSon2Xml(WebRequest2("http://www.omdbapi.com/?i=" & se.IdImdb)))
                    Try
                        se.ImdbRating = DsGetValue(jds, "objects", "imdbRating", 0)
                        se.ImdbVotes = DsGetValue(jds, "objects", "imdbVotes", 0).Replace(",", "")
                    Catch ex As Exception
                        se.ImdbRating = ""
                        se.ImdbVotes = ""
                    End Try
                End If
                ' Show artwork is fetched when downloads are enabled globally or when an image
                ' refresh was requested.
                If Einst.Download_Images Or doRefresh.Images Then
                    Stat.ToDo = "IMAGES"
                    Status("Searching & downloading Images...", True)
                    'Bilder laden
                    If Einst.ImageTvShowFanart Then tvdb_DownloadImage(DrGetValue(dr, "fanart"), TvSerie.Folder, "fanart")
                    If Einst.ImageTvShowPoster Then tvdb_DownloadImage(DrGetValue(dr, "poster"), TvSerie.Folder, "poster")
                    If Einst.ImageTvShowBanner Then tvdb_DownloadImage(DrGetValue(dr, "banner"), TvSerie.Folder, "banner")
                    ' Fanart.tv is always queried when downloads are enabled. Under an image
                    ' refresh alone, it is queried only when FanartExist returns False for the
                    ' parent of the show folder.
                    If Einst.Download_Images Or Not mGrab_Fanart.FanartExist(Path.GetDirectoryName(TvSerie.Folder)) Then
                        Status("Searching on Fanart.tv for TV-Serie...", True)
                        mGrab_Fanart.GetFanart_Series(se.IdTvdb, TvSerie.Folder, strLang)
                    End If
                End If
            Next
            Stat.ToDo = "WRITE NFO"
            Status("Writing Series nfo-File", True)
            ' tvshow.nfo is rewritten whenever a Series table exists, whether or not the file was
            ' already there. The same call also fills MKVTag.Season.
            Schreibe_NFO(tvShowPath, Erzeuge_NFO(se, True, useImdb, MKVTag))

            If File.Exists(Path.Combine(TvSerie.Folder, "poster.jpg")) Then
                ' poster.jpg is rescaled into cover.jpg and small_cover.jpg so they can be
                ' attached to the MKV files. Both are deleted again after the episode loop.
                SaveJpgWithCompressionSetting(ResizeImage(Image.FromFile(Path.Combine(TvSerie.Folder, "poster.jpg")), New Size(600, 0)), Path.Combine(TvSerie.Folder, "cover.jpg"), Einst.ImageResizeQuality)
                SaveJpgWithCompressionSetting(ResizeImage(Image.FromFile(Path.Combine(TvSerie.Folder, "poster.jpg")), New Size(120, 0)), Path.Combine(TvSerie.Folder, "small_cover.jpg"), Einst.ImageResizeQuality)
                MKVTag.Files_Season.Add(Path.Combine(TvSerie.Folder, "cover.jpg"))
                MKVTag.Files_Season.Add(Path.Combine(TvSerie.Folder, "small_cover.jpg"))
            End If

            ' Only artwork that exists on disk is queued as an attachment for every episode of the
            ' show.
            If File.Exists(Path.Combine(TvSerie.Folder, "fanart.jpg")) Then MKVTag.Files_Season.Add(Path.Combine(TvSerie.Folder, "fanart.jpg"))
            If File.Exists(Path.Combine(TvSerie.Folder, "poster.jpg")) Then MKVTag.Files_Season.Add(Path.Combine(TvSerie.Folder, "poster.jpg"))
            If File.Exists(Path.Combine(TvSerie.Folder, "banner.jpg")) Then MKVTag.Files_Season.Add(Path.Combine(TvSerie.Folder, "banner.jpg"))
            If File.Exists(Path.Combine(TvSerie.Folder, "clearart.png")) Then MKVTag.Files_Season.Add(Path.Combine(TvSerie.Folder, "clearart.png"))
            If File.Exists(Path.Combine(TvSerie.Folder, "clearlogo.png")) Then MKVTag.Files_Season.Add(Path.Combine(TvSerie.Folder, "clearlogo.png"))
        End If

        ' Records the season and episode numbers of the files handled, for the gap report at the
        ' end.
        Dim MissingSeries As New cSeries_Missing
        MissingSeries.Name = se.Titel

        If DsCheck(dsSeries, "Episode", "") Then
            ' Remembers the last season seen, so season artwork is fetched once per change of
            ' season rather than once per file. The files are sorted, so a season's episodes
            ' usually come together.
            Dim Season As String = ""
            Stat.ToDo = "GRABBING"
            Status("Reading Episodes...", True)

            Dim Episoden As New List(Of String)
            ' Relies on loSerien_Dateien having been filled by the public GetSeries. The show's
            ' files are picked by a case-insensitive folder-path prefix, separator included, so
            ' "Show" does not take the files of "Show 2".
            For Each f As String In loSerien_Dateien
                If f.ToLower.StartsWith(TvSerie.Folder.ToLower & Path.DirectorySeparatorChar) Then Episoden.Add(f)
            Next

            For Each strFile As String In Episoden
                ' Each file adds its share of this show's progress slice. With OnePercent 25 and
                ' 10 files, that is 2.5 per file.
                Stat.Percent += Stat.OnePercent / Episoden.Count
                Dim strName As String = Path.GetFileNameWithoutExtension(strFile)
                ' Matches names such as "S01E02", "s1x02", "S01.E02" and multi-episode forms like
                ' "S02E05E06". For "Show.S02E05E06" the season group is "02" and the episode group
                ' is "05E06".
                Dim m As Match = Regex.Match(strName, "S(?<season>\d{1,4})[\s|\.|\-|_]{0,1}[EX](?<episode>\d{1,3}([\s|\.|\-|_]{0,1}[E]\d{1,3})+)|S(?<season>\d{1,4})[\s|\.|\-|_]{0,1}[EX](?<episode>\d{1,3})", RegexOptions.IgnoreCase)
                If Not m.Success Then
                    ' Fallback for names ending in a bare three- or four-digit number. "Show - 105"
                    ' becomes "Show - 105 S1E05" and "Show_1205" becomes "Show_1205 S12E05". The
                    ' file is renamed on disk so the pattern below can match it.
                    Dim strNr As String = strName.Replace("-", " ").Replace("_", " ")
                    ' Takes the last space-separated token after dashes and underscores have been
                    ' turned into spaces.
                    strNr = strNr.Substring(strNr.LastIndexOf(" ") + 1)
                    If IsNumeric(strNr) AndAlso (strNr.Length = 3 Or strNr.Length = 4) Then
                        Dim strEp As String = "E"
                        Dim strSe As String = "S"
                        Select Case strNr.Length
                            Case 3
                                strSe &= strNr.Substring(0, 1)
                                strEp &= strNr.Substring(1, 2)
                            Case 4
                                strSe &= strNr.Substring(0, 2)
                                strEp &= strNr.Substring(2, 2)
                        End Select
                        Dim strNewFile As String = Path.Combine(Path.GetDirectoryName(strFile), Path.GetFileNameWithoutExtension(strFile) & " " & strSe & strEp & Path.GetExtension(strFile))
                        ' The rename on disk is permanent and happens before any check that TVDB
                        ' knows this episode.
                        File.Move(strFile, strNewFile)
                        strFile = strNewFile
                        'Strings neu laden da Datei verschoben wurde
                        strName = Path.GetFileNameWithoutExtension(strFile)
                    End If
                End If

                ' Matching again lets a file that was just renamed be handled like any other.
                m = Regex.Match(strName, "S(?<season>\d{1,4})[\s|\.|\-|_]{0,1}[EX](?<episode>\d{1,3}([\s|\.|\-|_]{0,1}[E]\d{1,3})+)|S(?<season>\d{1,4})[\s|\.|\-|_]{0,1}[EX](?<episode>\d{1,3})", RegexOptions.IgnoreCase)
                ' The episode .nfo sits next to the video and shares its base name.
                strPath = Path.Combine(Path.GetDirectoryName(strFile), Path.GetFileNameWithoutExtension(strFile) & ".nfo")
                ' A file is handled when its .nfo is missing or when a refresh or rename is
                ' requested, and only if its name matches. Files that do not match are neither
                ' tagged nor counted for the gap report.
                If (Not File.Exists(strPath) Or doRefresh.Images Or doRefresh.NFO Or Einst.RenameFiles) AndAlso m.Success Then

                    Dim strSeason As String = m.Groups("season").Value
                    Dim episodes As String = m.Groups("episode").Value
                    ' Splits the episode group into numbers, so "05E06" and "05-E06" both give
                    ' {"05","06"}.
                    Dim arrEpisode() As String = episodes.Split(New String() {"E", "e", "_", "-", ".", " "}, StringSplitOptions.RemoveEmptyEntries)
                    Dim strTempEpisoden As String = ""

                    ' Compared numerically, so "01" and "1" count as the same season.
                    If Val(strSeason) <> Val(Season) Then
                        If Einst.Download_Images Or doRefresh.Images Then
                            Stat.ToDo = "IMAGES"
                            Status("Searching on Fanart.tv for Season...", True)
                            ' Season artwork goes into the folder of the episode file, which is
                            ' usually the season folder.
                            mGrab_Fanart.GetFanart_Series_Season(se.IdTvdb, Path.GetDirectoryName(strFile), strLang, strSeason)
                        End If
                        Season = strSeason
                    End If

                    ' When season posters are preferred and the episode's folder has its own
                    ' poster.jpg, the show poster is dropped from the shared list and the folder's
                    ' poster is attached to this file only. Otherwise the show poster is put back.
                    If Einst.TaggingUseSeasonPoster AndAlso File.Exists(Path.Combine(Path.GetDirectoryName(strFile), "poster.jpg")) Then
                        MKVTag.Files_Season.Remove(Path.Combine(TvSerie.Folder, "poster.jpg"))
                        MKVTag.Files_Episode.Add(Path.Combine(Path.GetDirectoryName(strFile), "poster.jpg"))
                    Else
                        If Not MKVTag.Files_Season.Contains(Path.Combine(TvSerie.Folder, "poster.jpg")) AndAlso File.Exists(Path.Combine(TvSerie.Folder, "poster.jpg")) Then MKVTag.Files_Season.Add(Path.Combine(TvSerie.Folder, "poster.jpg"))
                    End If

                    If Einst.TaggingUseSeasonBanner AndAlso File.Exists(Path.Combine(Path.GetDirectoryName(strFile), "banner.jpg")) Then
                        MKVTag.Files_Season.Remove(Path.Combine(TvSerie.Folder, "banner.jpg"))
                        MKVTag.Files_Episode.Add(Path.Combine(Path.GetDirectoryName(strFile), "banner.jpg"))
                    Else
                        If Not MKVTag.Files_Season.Contains(Path.Combine(TvSerie.Folder, "banner.jpg")) AndAlso File.Exists(Path.Combine(TvSerie.Folder, "banner.jpg")) Then MKVTag.Files_Season.Add(Path.Combine(TvSerie.Folder, "banner.jpg"))
                    End If

                    ' Erzeuge_NFO appends to this, so a multi-episode file gets one tag block per
                    ' episode.
                    MKVTag.Episode = ""

                    For Each ep As String In arrEpisode
                        ' Every number taken from the file name is recorded for the gap check,
                        ' whether or not TVDB lists that episode.
                        MissingSeries = SetSeasonAndEpisodes(MissingSeries, strSeason, ep)
                        For Each dr In dsSeries.Tables("Episode").Rows
                            ' Season and episode are compared as integers, so "01" matches "1".
                            If CInt(strSeason) = CInt(DrGetValue(dr, "SeasonNumber")) Then
                                If CInt(ep) = CInt(DrGetValue(dr, "EpisodeNumber")) Then
                                    Stat.ToDo = "GRABBING"
                                    Stat.File = "S" & CInt(strSeason).ToString & " E" & CInt(ep).ToString
                                    Status("Working on Season " & CInt(strSeason).ToString & " Episode " & CInt(ep).ToString & "...", True)
                                    Dim se2 As New CSeasonEpisode
                                    se2.MediaInfo = New CMediaInfo
                                    se2.ShowTitel = se.Titel
                                    se2.Titel = DrGetValue(dr, "EpisodeName")
                                    se2.Rating = DrGetValue(dr, "Rating")
                                    se2.Votes = DrGetValue(dr, "RatingCount")
                                    se2.Season = DrGetValue(dr, "SeasonNumber")
                                    se2.Episode = DrGetValue(dr, "EpisodeNumber")
                                    se2.IdImdb = DrGetValue(dr, "IMDB_ID")
                                    se2.IdTvdb = se.IdTvdb
                                    se2.IdTvdbSeason = DrGetValue(dr, "id")
                                    se2.Beschreibung = DrGetValue(dr, "Overview")
                                    If IsDate(DrGetValue(dr, "FirstAired")) Then se2.Erstaustrahlung = DrGetValue(dr, "FirstAired")
                                    se2.ProduktionStudio = se.ProduktionStudio
                                    If IsDate(DrGetValue(dr, "FirstAired")) Then se2.Jahr = CDate(DrGetValue(dr, "FirstAired")).Year
                                    se2.PlayCount = "0"
                                    se2.Watched = "False"
                                    ' An existing .nfo supplies the play count and watched state,
                                    ' so the generated text keeps the current play state. Without
                                    ' one, "0" and "False" are used.
                                    If File.Exists(strPath) AndAlso Not doRefresh.NFO Then
                                        Dim ds As DataSet = Xml2Ds(My.Computer.FileSystem.ReadAllText(strPath))
                                        se2.PlayCount = DsGetValue(ds, "episodedetails", "PlayCount", 0)
                                        se2.Watched = DsGetValue(ds, "episodedetails", "Watched", 0)
                                    End If
                                    se2.Actor = actors
                                    ' Media info is read from the video only when a new .nfo will
                                    ' be written. Otherwise the empty CMediaInfo stays in place.
                                    If Not File.Exists(strPath) Or doRefresh.NFO Then
                                        se2.MediaInfo = GetMediaInfo(strFile)
                                    End If
                                    'Sammle Infos von IMDB
                                    If useImdb Then
                                        Dim jds As DataSet = Xml2Ds(JSon2Xml(WebRequest2("http://www.omdbapi.com/?i=" & se2.IdImdb)))
                                        Try
                                            se2.ImdbRating = DsGetValue(jds, "objects", "imdbRating", 0)
                                            se2.ImdbVotes = DsGetValue(jds, "objects", "imdbVotes", 0).Replace(",", "")
                                        Catch ex As Exception
                                            se2.ImdbRating = ""
                                            se2.ImdbVotes = ""
                                        End Try
                                    End If
                                    If DrGetValue(dr, "filename") <> "" Then se2.Thumb = "http://thetvdb.com/banners/" & DrGetValue(dr, "filename")
                                    ' The episode thumbnail is saved next to the video under the
                                    ' video's base name, with the extension of the remote file.
                                    If Einst.Download_Images AndAlso Einst.ImageTvShowEpisode Then tvdb_DownloadImage(DrGetValue(dr, "filename"), Path.GetDirectoryName(strFile), Path.GetFileNameWithoutExtension(strFile))

                                    ' Each episode's <episodedetails> block is concatenated, so a
                                    ' multi-episode file gets one .nfo that holds several blocks.
                                    strTempEpisoden &= Erzeuge_NFO(se2, False, useImdb, MKVTag)
                                    ' Stops at the first TVDB row that matches this season and
                                    ' episode.
                                    Exit For
                                End If
                            End If
                        Next
                    Next

                    ' Uses the same condition as the media-info read. An existing .nfo is left
                    ' alone when only images or renaming are being refreshed.
                    If Not File.Exists(strPath) Or doRefresh.NFO Then
                        Stat.ToDo = "WRITE NFO"
                        Status("Writing episode nfo-File", True)
                        Schreibe_NFO(strPath, strTempEpisoden)
                    End If

                    ' Rename returns the new path. The loop polls every 25 ms until that file is
                    ' visible before tagging.
                    strFile = Rename(strFile, Einst.RenameTvShow)
                    'Warten bis Umbenennung Durchgeführt wurde
                    Do
                        If File.Exists(strFile) Then Exit Do
                        Threading.Thread.Sleep(25)
                    Loop

                    ' Sidecar paths are built by cutting the last three characters of the path, so
                    ' "Ep.mkv" becomes "Ep.jpg" and "Ep.nfo".
                    If File.Exists(strFile.Substring(0, strFile.Length - 3) & "jpg") Then MKVTag.Files_Episode.Add(strFile.Substring(0, strFile.Length - 3) & "jpg")
                    If File.Exists(strFile.Substring(0, strFile.Length - 3) & "nfo") Then MKVTag.Files_Episode.Add(strFile.Substring(0, strFile.Length - 3) & "nfo")
                    ' After tagging, only the per-file attachments are cleared. The show-wide list
                    ' carries over to the next file.
                    SetTag_File(strFile, MKVTag)
                    MKVTag.Files_Episode.Clear()
                End If
            Next

            ' Removes the temporary resized covers once every episode has been tagged.
            If File.Exists(Path.Combine(TvSerie.Folder, "cover.jpg")) Then File.Delete(Path.Combine(TvSerie.Folder, "cover.jpg"))
            If File.Exists(Path.Combine(TvSerie.Folder, "small_cover.jpg")) Then File.Delete(Path.Combine(TvSerie.Folder, "small_cover.jpg"))
        End If

        ' Runs even when there is no Episode table. MissingSeries then has no seasons and nothing
        ' is written.
        CheckMissingEpisodes(MissingSeries)
    End Sub

    'Erzeugt eine .nfo / .xml Datei
    Private Function Erzeuge_NFO(ByVal se As CSeasonEpisode, ByVal isSeason As Boolean, ByVal useImdbRating As Boolean, ByRef MKVTag As cMKVTag) As String
        ' IMDb values are used only when both rating and votes are present; otherwise the TVDB
        ' values are written.
        If se.ImdbRating = "" Or se.ImdbVotes = "" Then useImdbRating = False

        Dim strTemp As String = ""
        ' Builds the XML as plain text. The root is tvshow for the show and episodedetails for an
        ' episode, fields are indented by two spaces, and actor fields by four.
        If isSeason Then
            strTemp &= "<tvshow>" & vbNewLine
        Else
            strTemp &= "<episodedetails>" & vbNewLine
        End If
        strTemp &= SetXml(2, "Title", se.Titel, False)
        If isSeason Then strTemp &= SetXml(2, "SortTitle", se.Titel, False)
        If Not isSeason Then strTemp &= SetXml(2, "ShowTitle", se.ShowTitel, False)
        strTemp &= SetXml(2, "Year", se.Jahr.ToString, False)
        If useImdbRating Then
            strTemp &= SetXml(2, "Rating", se.ImdbRating, False)
            strTemp &= SetXml(2, "Votes", se.ImdbVotes, False)
        Else
            strTemp &= SetXml(2, "Rating", se.Rating, False)
            strTemp &= SetXml(2, "Votes", se.Votes, False)
        End If
        strTemp &= SetXml(2, "Season", se.Season.ToString, False)
        strTemp &= SetXml(2, "Episode", se.Episode.ToString, False)
        strTemp &= SetXml(2, "UniqueID", se.IdTvdbSeason, False)
        strTemp &= SetXml(2, "Plot", se.Beschreibung, False)
        strTemp &= SetXml(2, "MPAA", se.Fsk, False)
        strTemp &= SetXml(2, "ID", se.IdTvdb, False)
        strTemp &= SetXml(2, "Genre", se.Genres, True)

        If isSeason Then
            strTemp &= SetXml(2, "Premiered", se.Erstaustrahlung, False)
        Else
            strTemp &= SetXml(2, "Aired", se.Erstaustrahlung, False)
        End If

        strTemp &= SetXml(2, "Status", se.Status, False)
        strTemp &= SetXml(2, "Studio", se.ProduktionStudio, False)

        strTemp &= SetXml(2, "PlayCount", se.PlayCount, False)
        strTemp &= SetXml(2, "Watched", se.Watched, False)

        strTemp &= SetXml(2, "Thumb", se.Thumb, False)
        ' Language and runtime are written only when a MediaInfo object is present.
        If Not IsNothing(se.MediaInfo) Then
            strTemp &= SetXml(2, "Language", se.MediaInfo.Sprache, False)
            strTemp &= SetXml(2, "Runtime", SetRuntime("", se.MediaInfo.Laufzeit), False)
        End If

        ' The show and its episodes share the same actor list, so every episode .nfo lists the
        ' whole show cast.
        For Each ac As CCast In se.Actor
            strTemp &= "  <actor>" & vbNewLine
            strTemp &= SetXml(4, "name", ac.Name, False)
            strTemp &= SetXml(4, "role", ac.Character, False)
            strTemp &= SetXml(4, "thumb", ac.Profil, False)
            strTemp &= "  </actor>" & vbNewLine
        Next
        If isSeason Then
            strTemp &= "</tvshow>" & vbNewLine
        Else
            strTemp &= "</episodedetails>" & vbNewLine
        End If

        ' Besides returning the XML, this fills the caller's MKVTag. The show replaces Season with
        ' a collection-level and a season-level block, while each episode appends one block to
        ' Episode.
        If isSeason Then
            MKVTag.Season = mFile_MKV_Tags.SetMKVTag(se, mFile_MKV_Tags.eType.Season, mFile_MKV_Tags.eTarget_types.COLLECTION)
            MKVTag.Season &= mFile_MKV_Tags.SetMKVTag(se, mFile_MKV_Tags.eType.Season, mFile_MKV_Tags.eTarget_types.SEASON_SEQUEL_VOLUME)
        Else
            MKVTag.Episode &= mFile_MKV_Tags.SetMKVTag(se, mFile_MKV_Tags.eType.Episode, mFile_MKV_Tags.eTarget_types.MOVIE_EPISODE_CONCERT)
        End If

        Return strTemp
    End Function

    'Lädt die Bilder aus der DB
    Private Sub tvdb_DownloadImage(ByVal strWeb As String, ByVal strPath As String, ByVal strFile As String)
        ' An empty path means TVDB has no such image, so nothing is downloaded.
        If strWeb <> "" Then
            strWeb = "http://thetvdb.com/banners/" & strWeb
            ' The local name is the given base name plus the remote extension. A remote ".jpg"
            ' saved as "fanart" becomes "fanart.jpg" in the target folder.
            strFile = Path.Combine(strPath, strFile & Path.GetExtension(strWeb))
            ' An image refresh deletes the existing file so it is fetched again. Otherwise an
            ' existing file is kept.
            If File.Exists(strFile) AndAlso doRefresh.Images Then File.Delete(strFile)
            If Not File.Exists(strFile) Then
                Status("Downloading: " & Path.GetFileNameWithoutExtension(strFile), True)
                Download(strWeb, strFile)
            End If
        End If
    End Sub

    'thetvdb.com sucht gleich in allen sprachen, die Sprache >language< wird als erstes bevorzugt
    Private Function TVDB_GetID(ByVal strFilm As String, ByVal strLang As String) As String
        ' The $query$ placeholder gets the URL-encoded folder name, and the language is appended.
        Dim dsSerie As DataSet = Xml2Ds(WebRequest2(ClsTvdb.GetSeries.Replace("$query$", System.Web.HttpUtility.UrlEncode(strFilm)) & strLang))
        If DsCheck(dsSerie, "Series", "") Then
            For Each dr As DataRow In dsSerie.Tables("Series").Rows
                If DsCheck(dsSerie, "Series", "SeriesName") Then
                    ' The first row whose name or alias scores at least 75 in Vergleichen wins, in
                    ' the order the search returns them.
                    If Vergleichen(dr("SeriesName").ToString, strFilm) >= 75 Then
                        Return dr("seriesid").ToString
                    End If
                End If
                If DsCheck(dsSerie, "Series", "AliasNames") Then
                    If Vergleichen(dr("AliasNames").ToString, strFilm) >= 75 Then
                        Return dr("seriesid").ToString
                    End If
                End If
            Next
        End If
        ' Callers treat "0" as "not found".
        Return "0"
    End Function

    Private Function SetSeasonAndEpisodes(ByVal Series As cSeries_Missing, ByVal strSeason As String, ByVal strEpisode As String) As cSeries_Missing
        ' SeasonExist stays True while no entry for this season is found, and then means a new
        ' season must be added. EpisodeExist turns False when the number is already recorded.
        Dim SeasonExist As Boolean = True
        Dim EpisodeExist As Boolean = True

        ' When the search is disabled the list stays empty, and CheckMissingEpisodes exits too.
        If Einst.File_MissingEpisode_Search = False Then Return Series

        For Each s As cSeason_Missing In Series.Season
            If s.Number = CInt(strSeason) Then
                SeasonExist = False
                For Each e As cEpisodes_Missing In s.Episode
                    If e.Number = CInt(strEpisode) Then
                        EpisodeExist = False
                        Exit For
                    End If
                Next
                ' A second file for the same episode, for example two copies of S01E03, is not
                ' recorded twice.
                If EpisodeExist = False Then Exit For

                Dim Episode As New cEpisodes_Missing
                Episode.Number = CInt(strEpisode)
                ' Episodes are appended in arrival order; CheckMissingEpisodes looks for the
                ' lowest and highest numbers itself.
                s.Episode.Add(Episode)
                Exit For
            End If
        Next

        ' A season is created together with its first episode, so every recorded season holds at
        ' least one number. Calls for (1,2), (1,3), (1,3) and (2,1) give season 1 {2,3} and season
        ' 2 {1}.
        If SeasonExist Then
            Dim Season As New cSeason_Missing
            Season.Number = CInt(strSeason)
            Dim Episode As New cEpisodes_Missing
            Episode.Number = CInt(strEpisode)
            Season.Episode.Add(Episode)
            Series.Season.Add(Season)
        End If

        Return Series
    End Function

    Private Sub CheckMissingEpisodes(ByVal Series As cSeries_Missing)
        If Einst.File_MissingEpisode_Search = False Then Exit Sub

        Dim strEpisodeMissing As String = ""
        ' Each season holds at least one episode, so Min and Max below always have values.
        For Each s As cSeason_Missing In Series.Season
            ' Only gaps between the lowest and highest recorded episode are reported. Episodes 2, 3
            ' and 5 report 4, but never 1 or 6.
            For i_episode As Integer = s.Episode.Min(Function(e) e.Number) To s.Episode.Max(Function(e) e.Number)
                Dim FileExist As Boolean = False
                For Each se As cEpisodes_Missing In s.Episode
                    If se.Number = i_episode Then FileExist = True
                Next
                If Not FileExist Then
                    ' Gives one line per gap, for example "Lost - Season: 1 Episode: 4".
                    strEpisodeMissing &= Series.Name & " - Season: " & s.Number.ToString & " Episode: " & i_episode.ToString & vbNewLine
                End If
            Next
        Next
        ' Appends to the export file in the system's default encoding, and only when a gap was
        ' found.
        If strEpisodeMissing <> "" Then My.Computer.FileSystem.WriteAllText(Einst.File_MissingEpisode_Exportfile, strEpisodeMissing, True, System.Text.Encoding.Default)
    End Sub

End Module
