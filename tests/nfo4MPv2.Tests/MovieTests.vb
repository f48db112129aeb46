''' <summary>The movie scan (--Type:TMDB), its chapters and its rename.</summary>
<Collection("Program state")>
Public Class MovieTests

    <Fact>
    Public Sub MovieScanFindsEachMovieAndWritesNfoAndArtwork()
        ' Six names cover separate cases of a scan: title and year, an IMDb id in the name, an
        ' extra in brackets, an English title, a name with only a loose match, and a movie without
        ' a release date.
        Dim bed As New TestBed
        bed.MakeMkv("Sternenflug (2015).mkv")
        ' The IMDb id in the name decides the match, not the words after it: this file ends up as
        ' Nachtzug (2009) below, and its eng audio track shows up as <language>en</language>.
        bed.MakeMkv("tt1000002 Lieblingsfilm.mkv", language:="eng")
        bed.MakeMkv("Die Brücke (2012) [Extended].mkv")
        bed.MakeMkv("Silent Harbor (2018).mkv")
        ' The server's Matches tests for substrings, so a search for Zug with year 2009 can return
        ' a longer title; the scan must turn that result down and leave the file in a 00-nfo4MPv2-
        ' folder.
        bed.MakeMkv("Zug (2009).mkv")
        ' There is no year in the name and no release date to fill it, so the folder below comes
        ' out as Ohne Datum (0).
        bed.MakeMkv("Ohne Datum.mkv")
        bed.Scan("TMDB")

        ' The nfo takes the title as its name and sits in a "Title (year)" folder that the scan
        ' creates.
        Dim star As String = bed.Read("Sternenflug (2015)/Sternenflug.nfo")
        For Each line As String In {"<id>tt1000001</id>", "<tmdbid>1001</tmdbid>", "<title>Sternenflug</title>",
                                    "<originaltitle>Star Flight</originaltitle>", "<sorttitle>Sternenflug Filmreihe2015-05</sorttitle>",
                                    "<set>Sternenflug Filmreihe</set>", "<year>2015</year>", "<premiered>2015-05-14</premiered>",
                                    "<tagline>Weiter als je zuvor.</tagline>", "<mpaa>12</mpaa>", "<certification>Germany:12</certification>",
                                    "<language>de</language>", "<runtime>120</runtime>", "<rating>7.3</rating>", "<votes>12345</votes>",
                                    "<country>Deutschland</country>", "<studio>Nordlicht Film</studio>", "<genre>Science Fiction</genre>",
                                    "<genre>Abenteuer</genre>", "<director>Mira Stein</director>", "<credits>Paul Hahn</credits>",
                                    "<role>Kapitänin Lind</role>"}
            Assert.Contains(line, star)
        Next
        ' Artwork lands beside the nfo: backdrop and cover for the movie, the movieset- images for
        ' its collection, and the png art from the fanart service.
        For Each image As String In {"backdrop.jpg", "cover.jpg", "movieset-fanart.jpg", "movieset-poster.jpg", "clearart.png", "clearlogo.png", "disc.png"}
            Assert.Contains("Sternenflug (2015)/" & image, bed.Files())
        Next

        Dim train As String = bed.Read("Nachtzug (2009)/Nachtzug.nfo")
        Assert.Contains("<mpaa>PG-13</mpaa>", train)
        Assert.Contains("<language>en</language>", train)
        ' The bracketed extra joins the title and comes before the year in the folder name.
        Assert.Contains("<title>Die Brücke [Extended]</title>", bed.Read("Die Brücke [Extended] (2012)/Die Brücke [Extended].nfo"))
        Assert.Contains("<plot>A fishing town keeps its secrets.</plot>", bed.Read("Silent Harbor (2018)/Silent Harbor.nfo"))
        ' A single search result whose title doesn't resemble the name is not taken.
        Assert.Contains("00-nfo4MPv2-Zug (2009)/Zug (2009).mkv", bed.Files())
        ' A movie without a release date is written without a year.
        Assert.Contains("<title>Ohne Datum</title>", bed.Read("Ohne Datum (0)/Ohne Datum.nfo"))

        ' A second run leaves what exists alone.
        File.WriteAllText(Path.Combine(bed.Media, "Nachtzug (2009)", "Nachtzug.nfo"), train & "<!-- kept -->")
        bed.Scan("TMDB")
        ' Nachtzug.nfo was given a marker before this run, so the marker still standing at its end
        ' shows that the second scan did not rewrite an existing nfo.
        Assert.EndsWith("<!-- kept -->", bed.Read("Nachtzug (2009)/Nachtzug.nfo"))
    End Sub

    <Fact>
    Public Sub ChaptersOfTheMatchingSetAreWrittenAndEmbedded()
        ' Tagging embeds the chosen chapter set in the mkv, so the check below reads the set back
        ' out of the file with mkvextract.
        Dim bed As New TestBed(tagging:=True)
        ' The duration set here is what the scan compares with the durations of the chapter sets
        ' the server returns for this title.
        bed.MakeMkv("Sternenflug (2015).mkv", duration:="01:59:58")
        bed.Scan("TMDB")
        Assert.Contains("<chapterid>4711</chapterid>", bed.Read("Sternenflug (2015)/Sternenflug.nfo"))
        Dim chapters As String = TestBed.Tool("mkvextract", Path.Combine(bed.Media, "Sternenflug (2015)", "Sternenflug.mkv"), "chapters", "-s")
        ' -s prints the simple CHAPTERnn= and CHAPTERnnNAME= form; carriage returns are stripped
        ' so the match holds whichever line endings mkvextract writes.
        Assert.Contains("CHAPTER02=00:31:12.500" & vbLf & "CHAPTER02NAME=Die Umlaufbahn", chapters.Replace(vbCr, ""))
        ' With tagging on, the chapters go into the video and no chapters.txt is left in the
        ' folder.
        Assert.DoesNotContain("Sternenflug (2015)/chapters.txt", bed.Files())
    End Sub

    <Fact>
    Public Sub ChapterSetIsTakenOnlyWithinMaxDifferenceSeconds()
        Dim bed As New TestBed
        ' With renaming off, each nfo keeps the video's name in the video's own folder, so the
        ' three copies of one movie stay apart.
        bed.SetIni("Rename_Files", "False")
        bed.SetIni("MaxDifferenceSeconds", "4")
        bed.MakeMkv("a/Sternenflug (2015).mkv", duration:="01:59:50")
        bed.MakeMkv("b/Sternenflug (2015).mkv", duration:="01:59:59")
        bed.MakeMkv("c/Sternenflug (2015).mkv", duration:="01:59:51")
        ' Together the three durations pin the set's length: it lies within 4 s of 01:59:51 and of
        ' 01:59:59 but not of 01:59:50, which puts it at about 01:59:55.
        bed.Scan("TMDB")
        Assert.DoesNotContain("<chapterid>", bed.Read("a/Sternenflug (2015).nfo"))
        Assert.Contains("<chapterid>4711</chapterid>", bed.Read("b/Sternenflug (2015).nfo"))
        Assert.Contains("<chapterid>4711</chapterid>", bed.Read("c/Sternenflug (2015).nfo"))
    End Sub

    <Fact>
    Public Sub MovieIsRenamedIntoItsPatternFolder()
        Dim bed As New TestBed
        bed.MakeMkv("Sternenflug (2015).mkv")
        bed.MakeMkv("Brücke/Die Brücke (2012).mkv")
        File.WriteAllText(Path.Combine(bed.Media, "Brücke", "Die Brücke (2012).de.srt"), "de")
        File.WriteAllText(Path.Combine(bed.Media, "Brücke", "Die Brücke (2012).en.srt"), "en")
        ' The backslash separates folders: {year} becomes the folder and "{originaltitle} -
        ' {title}" the file name, for example 2015\Star Flight - Sternenflug.
        bed.SetIni("Rename_Movie", "{year}\{originaltitle} - {title}")
        bed.Scan("TMDB")
        Assert.Contains("2015/Star Flight - Sternenflug.mkv", bed.Files())
        Assert.Contains("2015/Star Flight - Sternenflug.nfo", bed.Files())
        Assert.Contains("2015/backdrop.jpg", bed.Files())
        ' Once the movie is renamed into its pattern folder, no folder with the 00-nfo4MPv2-
        ' prefix is left for it.
        Assert.False(Directory.Exists(Path.Combine(bed.Media, "00-nfo4MPv2-Sternenflug (2015)")))
        ' Files beside the movie keep what follows its name.
        Assert.Equal("de", bed.Read("2012/Die Brücke - Die Brücke.de.srt"))
        Assert.Equal("en", bed.Read("2012/Die Brücke - Die Brücke.en.srt"))
    End Sub

    <Fact>
    Public Sub MovieRenameTakesEmptyFieldsAndReturnsTheCleanedName()
        ' Tests in the Program state collection run one at a time under xUnit, so these
        ' program-wide settings can't reach a test running alongside.
        Prog.CommandLine("ToolBox", "True")
        Prog.Settings("RenameFiles", True)
        Dim dir As String = TestBed.NewFolder()
        ' The slash in the title can't stand in a file name and is dropped, which gives HinZurück;
        ' the xsi:nil plot must read as an empty field without stopping the rename.
        File.WriteAllText(Path.Combine(dir, "a.nfo"), "<movie xmlns:xsi=""http://www.w3.org/2001/XMLSchema-instance""><title>Hin/Zurück</title><plot xsi:nil=""true""/></movie>")
        File.WriteAllText(Path.Combine(dir, "a.mkv"), "")
        Dim renamed As String = CStr(Prog.Call("mFile_Rename", "Rename", Path.Combine(dir, "a.mkv"), "{title}"))
        Assert.Equal(Path.Combine(dir, "HinZurück.mkv"), renamed)
        Assert.True(File.Exists(renamed))
    End Sub

    <Fact>
    Public Sub SplitMovieNameReadsTitleYearAndExtra()
        Prog.Settings("FileIgnoreStrings", "HDTV|1080i|1080p|720p")
        ' UrlFindString joins title and year as "title&year=...", the year parameter that the
        ' server's TmdbSearch reads.
        Dim alien As Object = Prog.Call("MGrabTmdb", "SplitMovieName", "Alien (1979) [Director's Cut]")
        Assert.Equal("Alien", GetField(alien, "Titel"))
        Assert.Equal(1979, GetField(alien, "Jahr"))
        Assert.Equal("Director's Cut", GetField(alien, "ExtraInfo"))
        Assert.Equal("Alien&year=1979", GetField(alien, "UrlFindString"))

        ' The dots read as spaces, 1080p is dropped as one of the FileIgnoreStrings, and 1982 is
        ' taken as the year.
        Dim runner As Object = Prog.Call("MGrabTmdb", "SplitMovieName", "Blade.Runner.1982.1080p")
        Assert.Equal("Blade Runner", GetField(runner, "Titel"))
        Assert.Equal(1982, GetField(runner, "Jahr"))

        ' A trailing number that can't be a year stays in the title.
        Dim odyssey As Object = Prog.Call("MGrabTmdb", "SplitMovieName", "Odyssee " & (Now.Year + 5).ToString)
        Assert.Equal("Odyssee " & (Now.Year + 5).ToString, GetField(odyssey, "Titel"))
        Assert.Equal(0, GetField(odyssey, "Jahr"))
    End Sub

    <Fact>
    Public Sub VergleichenScoresSharedWordsAndPrefixes()
        ' Case and the trailing "!" do not lower the score; one shared word, Die, between two
        ' two-word titles gives 50, and no shared word gives 0.
        Assert.Equal(100.0, Prog.Call("MMain", "Vergleichen", "The Matrix", "the matrix!"))
        Assert.Equal(75.0, Prog.Call("MMain", "Vergleichen", "Matrix", "Matrix Reloaded"))
        Assert.Equal(50.0, Prog.Call("MMain", "Vergleichen", "Die Brücke", "Die Hafenwache"))
        Assert.Equal(0.0, Prog.Call("MMain", "Vergleichen", "Alien", "Heat"))
    End Sub

End Class
