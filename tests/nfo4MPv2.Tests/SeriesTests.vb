''' <summary>The series scan (--Type:TVDB), its missing-episodes export and the episode rename.</summary>
<Collection("Program state")>
Public Class SeriesTests

    ''' <summary>
    ''' Builds the show used by several tests: season 1 holds episodes 1, 2 and 3, with one file
    ''' carrying S01E02E03, and a file named only by the bare number 105. Season 2 holds episode 1,
    ''' and each season sits in a folder named Staffel.
    ''' </summary>
    Private Shared Function ShowBed() As TestBed
        Dim bed As New TestBed
        bed.MakeMkv("Die Hafenwache/Staffel 1/Die Hafenwache S01E01.mkv")
        bed.MakeMkv("Die Hafenwache/Staffel 1/Die Hafenwache S01E02E03.mkv")
        bed.MakeMkv("Die Hafenwache/Staffel 1/Die Hafenwache - 105.mkv")
        bed.MakeMkv("Die Hafenwache/Staffel 2/Die Hafenwache S02E01.mkv")
        Return bed
    End Function

    <Fact>
    Public Sub SeriesScanWritesShowSeasonAndEpisodeFiles()
        Dim bed As TestBed = ShowBed()
        ' Nordlichter keeps its episode right in the show folder, without a season folder.
        bed.MakeMkv("Nordlichter/Nordlichter S01E01.mkv")
        ' A tvshow.nfo without an id is searched by the folder name.
        File.WriteAllText(Path.Combine(bed.Media, "Nordlichter", "tvshow.nfo"), "<tvshow><title>Nordlichter</title></tvshow>")
        ' A folder whose name starts with another show's is not part of that show.
        bed.MakeMkv("Nordlichter Spezial/Nordlichter Spezial S01E02.mkv")
        ' Renaming is off, so the paths asserted below keep the names made here;
        ' EpisodesAreRenamedByThePattern checks the renamed ones.
        bed.SetIni("Rename_Files", "False")
        bed.Scan("TVDB")

        Dim show As String = bed.Read("Die Hafenwache/tvshow.nfo")
        ' Each string is looked for anywhere in tvshow.nfo, so the order and indenting of the
        ' elements are not checked.
        For Each line As String In {"<title>Die Hafenwache</title>", "<id>2001</id>", "<genre>Krimi</genre>", "<genre>Drama</genre>",
                                    "<premiered>2019-03-04</premiered>", "<studio>Nord TV</studio>", "<name>Hanna Kurz</name>", "<role>Bootsmann</role>"}
            Assert.Contains(line, show)
        Next
        ' Files gives paths relative to the media folder with forward slashes, hence the show
        ' folder prefixed below.
        Dim files As String() = bed.Files()
        For Each f As String In {"fanart.jpg", "poster.jpg", "banner.jpg", "clearlogo.png", "clearart.png", "Staffel 1/poster.jpg",
                                 "Staffel 1/banner.jpg", "Staffel 2/poster.jpg", "Staffel 2/banner.jpg", "Staffel 1/Die Hafenwache S01E01.jpg"}
            Assert.Contains("Die Hafenwache/" & f, files)
        Next
        Assert.Contains("<title>Polarnacht</title>", bed.Read("Nordlichter/Nordlichter S01E01.nfo"))
        Assert.DoesNotContain("Nordlichter Spezial/Nordlichter Spezial S01E02.nfo", files)
        ' The season banner in the show's language wins over the English one.
        Assert.Equal(New Drawing.Size(1000, 185), TestBed.ImageSize(Path.Combine(bed.Media, "Die Hafenwache", "Staffel 1", "banner.jpg")))

        Dim multi As String = bed.Read("Die Hafenwache/Staffel 1/Die Hafenwache S01E02E03.nfo")
        ' Split yields one piece more than there are separators: two <episodedetails> give three
        ' pieces, so 3 - 1 = 2 episode blocks in the one .nfo.
        Assert.Equal(2, multi.Split({"<episodedetails>"}, StringSplitOptions.None).Length - 1)
        Assert.Contains("<title>Nebel</title>", multi)
        Assert.Contains("<title>Ebbe</title>", multi)
        ' The bare number 105 is read as season 1, episode 5. Since the name shows no SxxEyy,
        ' S1E05 is added to the .nfo name, with the season unpadded and the episode padded to two
        ' digits.
        Dim bare As String = bed.Read("Die Hafenwache/Staffel 1/Die Hafenwache - 105 S1E05.nfo")
        Assert.Contains("<episode>5</episode>", bare)
        ' The thumbnail URL carries the show id 2001 asserted for tvshow.nfo above.
        Assert.Contains("<thumb>http://thetvdb.com/banners/episodes/2001/3105-400x225.jpg</thumb>", bare)

        ' A second run keeps the play count of an existing .nfo.
        Dim first As String = Path.Combine(bed.Media, "Die Hafenwache", "Staffel 1", "Die Hafenwache S01E01.nfo")
        ' The play count is set to 3 by plain text replacement, which only takes effect if the
        ' first run wrote <playcount>0</playcount> exactly.
        File.WriteAllText(first, File.ReadAllText(first).Replace("<playcount>0</playcount>", "<playcount>3</playcount>"))
        bed.Scan("TVDB")
        Assert.Contains("<playcount>3</playcount>", File.ReadAllText(first))
    End Sub

    <Fact>
    Public Sub MissingEpisodesBetweenFirstAndLastAreExported()
        Dim bed As TestBed = ShowBed()
        bed.Scan("TVDB")
        ' The export lands in the bed's folder, which is the program's working directory, not in
        ' the media folder.
        Dim export As String = File.ReadAllText(Path.Combine(bed.Dir, "nfo4MPv2 - Missing Episodes.txt"))
        ' Season 1 has episodes 1, 2, 3 and 5, so only 4 lies in a gap; season 2 has just episode
        ' 1, and nothing after a season's last found episode is exported. Trim and the U+FEFF
        ' strip leave just the line, whatever line end or byte order mark the file has.
        Assert.Equal("Die Hafenwache - Season: 1 Episode: 4", export.Trim().TrimStart(ChrW(&HFEFF)))
    End Sub

    <Fact>
    Public Sub EpisodesAreRenamedByThePattern()
        Dim bed As TestBed = ShowBed()
        bed.Scan("TVDB")
        Dim files As String() = bed.Files()
        ' The two-episode file keeps only the first title, Nebel, in its new name, and the bare
        ' 105 becomes S01E05. The .nfo and .jpg beside an episode are renamed with it.
        For Each f As String In {"Staffel 1/Die Hafenwache - S01E01 - Ankunft.mkv", "Staffel 1/Die Hafenwache - S01E02E03 - Nebel.mkv",
                                 "Staffel 1/Die Hafenwache - S01E02E03 - Nebel.nfo", "Staffel 1/Die Hafenwache - S01E05 - Sturm.mkv",
                                 "Staffel 2/Die Hafenwache - S02E01 - Neue Wache.jpg"}
            Assert.Contains("Die Hafenwache/" & f, files)
        Next
    End Sub

    <Fact>
    Public Sub SeasonAndEpisodeAreReadFromTheNamePatterns()
        Dim bed As New TestBed
        bed.SetIni("Rename_Files", "False")
        ' Each name uses a different notation: s01.e04, S2x02, the range S01E02-E03, a bare
        ' four-digit 0201 read as season 2 episode 1, and a two-digit number.
        bed.MakeMkv("Die Hafenwache/Die Hafenwache s01.e04.mkv")
        bed.MakeMkv("Die Hafenwache/Die Hafenwache S2x02.mkv")
        bed.MakeMkv("Die Hafenwache/Die Hafenwache S01E02-E03.mkv")
        bed.MakeMkv("Die Hafenwache/Die Hafenwache - 0201.mkv")
        bed.MakeMkv("Die Hafenwache/Die Hafenwache - Folge 12.mkv")
        ' The show's folder chosen itself, with the episodes right in it.
        bed.Run("--Type:TVDB", "--Folder:" & Path.Combine(bed.Media, "Die Hafenwache"))
        Assert.Contains("<title>Flut</title>", bed.Read("Die Hafenwache/Die Hafenwache s01.e04.nfo"))
        Assert.Contains("<title>Leuchtfeuer</title>", bed.Read("Die Hafenwache/Die Hafenwache S2x02.nfo"))
        Dim multi As String = bed.Read("Die Hafenwache/Die Hafenwache S01E02-E03.nfo")
        Assert.Contains("<title>Nebel</title>", multi)
        Assert.Contains("<title>Ebbe</title>", multi)
        ' As with 105, the bare number gets S02E01 added to the .nfo name, here with a two-digit
        ' season.
        Assert.Contains("<title>Neue Wache</title>", bed.Read("Die Hafenwache/Die Hafenwache - 0201 S02E01.nfo"))
        ' A bare number of other than three or four digits is no episode number.
        Assert.Contains("Die Hafenwache/Die Hafenwache - Folge 12.mkv", bed.Files())
    End Sub

    <Fact>
    Public Sub RenamePadsEpisodesAndJoinsThemWithTheEpisodeChar()
        ' Rename is called inside this test process, so the command line and settings are set
        ' directly on the program's module fields rather than through the INI file.
        Prog.CommandLine("ToolBox", "True")
        Prog.Settings("RenameFiles", True, "RenameTvShowEpisodeChar", "x", "FolderSeason", "Staffel")
        Dim dir As String = TestBed.NewFolder()
        Dim episode As String = "<episodedetails><showtitle>Show</showtitle><season>3</season><episode>{0}</episode><title>T{0}</title></episodedetails>"
        File.WriteAllText(Path.Combine(dir, "a.nfo"), String.Format(episode, 5) & String.Format(episode, 6))
        File.WriteAllText(Path.Combine(dir, "b.nfo"), String.Format(episode, 123))
        File.WriteAllText(Path.Combine(dir, "c.nfo"), "<episodedetails><showtitle>Show</showtitle><season></season><episode>7</episode></episodedetails>")
        File.WriteAllText(Path.Combine(dir, "a.mkv"), "")
        File.WriteAllText(Path.Combine(dir, "b.mkv"), "")
        File.WriteAllText(Path.Combine(dir, "c.mkv"), "")
        Dim pattern As String = "{showtitle} - S{Season}E{Episode}"
        ' a.nfo holds season 3 with episodes 5 and 6. The season pads to 03, each episode pads to
        ' two digits, and the episodes are joined with the x set above, giving S03E05x06.
        Assert.Equal(Path.Combine(dir, "Show - S03E05x06.mkv"), Prog.Call("mFile_Rename", "Rename", Path.Combine(dir, "a.mkv"), pattern))
        ' Padding never cuts a longer number: 123 stays E123.
        Assert.Equal(Path.Combine(dir, "Show - S03E123.mkv"), Prog.Call("mFile_Rename", "Rename", Path.Combine(dir, "b.mkv"), pattern))
        ' An empty season stays empty.
        Assert.Equal(Path.Combine(dir, "Show - SE07.mkv"), Prog.Call("mFile_Rename", "Rename", Path.Combine(dir, "c.mkv"), pattern))
        ' The .nfo beside the video is renamed to the same base name.
        Assert.True(File.Exists(Path.Combine(dir, "Show - S03E05x06.nfo")))
    End Sub

    <Fact>
    Public Sub ValuesOfARowWithoutTheElementReadEmpty()
        ' The second Episode row has no filename element, yet the table has that column because
        ' the first row does.
        Dim ds As Object = Prog.Call("MMain", "Xml2Ds", "<Data><Episode><id>1</id><filename>a.jpg</filename></Episode><Episode><id>2</id></Episode></Data>")
        Assert.Equal("a.jpg", Prog.Call("MMain", "DsGetValue", ds, "Episode", "filename", 0))
        Assert.Equal("", Prog.Call("MMain", "DsGetValue", ds, "Episode", "filename", 1))
        ' DtGetValue on the table itself gives the same empty result as DsGetValue on the set.
        Assert.Equal("", Prog.Call("MMain", "DtGetValue", CType(ds, Data.DataSet).Tables("Episode"), "filename", 1))
    End Sub

    <Fact>
    Public Sub IgnoreFolderSkipsDotSegmentsAndIgnoredNames()
        ' Only .actors, not .hidden, is in this list, so the third case shows that a segment
        ' starting with a dot is ignored on its own.
        Prog.Settings("FolderIgnore", ".actors;metadata;extrafanart")
        ' Joining with a leading empty string makes rooted paths such as /tv/Show/metadata.
        Dim sep As String = Path.DirectorySeparatorChar
        Assert.True(Prog.Call("MMain", "IgnoreFolder", String.Join(sep, "", "tv", "Show", "metadata")))
        ' Extrafanart2 differs from the listed extrafanart by case and a trailing digit, and it is
        ' not the last segment, yet the path is still ignored.
        Assert.True(Prog.Call("MMain", "IgnoreFolder", String.Join(sep, "", "tv", "Show", "Extrafanart2", "x")))
        Assert.True(Prog.Call("MMain", "IgnoreFolder", String.Join(sep, "", "tv", ".hidden", "Show")))
        Assert.False(Prog.Call("MMain", "IgnoreFolder", String.Join(sep, "", "tv", "Show", "Staffel 1")))
    End Sub

End Class
