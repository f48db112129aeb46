Imports System.Text.RegularExpressions

''' <summary>MKV tagging through MKVToolNix after the scans.</summary>
<Collection("Program state")>
Public Class TaggingTests

    ''' <summary>
    ''' The English UI language keeps mkvmerge's output in the wording that the regex in Attachments
    ''' matches.
    ''' </summary>
    Private Shared Function Identify(file As String) As String
        Return TestBed.Tool("mkvmerge", "--identify", "--ui-language", "en_US", file)
    End Function

    Private Shared Function Attachments(file As String) As String()
        ' Each attachment's name is taken from the text between the quotes after "file name".
        Return Regex.Matches(Identify(file), "file name '([^']+)'").Cast(Of Match).Select(Function(m) m.Groups(1).Value).ToArray
    End Function

    <Fact>
    Public Sub ScansEmbedAttachmentsAndTagsAndKeepTheFileDate()
        ' tagging sets MKVToolNix_Path in the bed's INI to the tool folder used below.
        Dim bed As New TestBed(tagging:=True)
        ' The file date set here is compared after the scan, so tagging must leave it unchanged.
        File.SetLastWriteTime(bed.MakeMkv("Sternenflug (2015).mkv"), New Date(2020, 1, 1, 10, 0, 0))
        bed.Scan("TMDB")
        Dim movie As String = Path.Combine(bed.Media, "Sternenflug (2015)", "Sternenflug.mkv")
        Dim names As String() = Attachments(movie)
        For Each name As String In {"cover.jpg", "small_cover.jpg", "backdrop.jpg", "Sternenflug.nfo"}
            Assert.Contains(name, names)
        Next
        ' Given - as the target, mkvextract writes the tags to standard output, which Tool
        ' returns.
        Assert.Contains("<String>Sternenflug</String>", TestBed.Tool("mkvextract", movie, "tags", "-"))
        Assert.Equal(New Date(2020, 1, 1, 10, 0, 0), File.GetLastWriteTime(movie))

        ' A refresh replaces the attachments instead of adding them twice.
        bed.Scan("TMDB", "--Refresh:all")
        ' Both lists are sorted before comparing, so their order may differ, but a duplicated
        ' attachment would make them unequal.
        Assert.Equal(names.OrderBy(Function(n) n), Attachments(movie).OrderBy(Function(n) n))

        Dim shows As New TestBed(tagging:=True)
        shows.MakeMkv("Die Hafenwache/Staffel 1/Die Hafenwache S01E01.mkv")
        shows.Scan("TVDB")
        ' Renaming is not switched off in this bed, so the episode is looked for under its renamed
        ' name.
        Dim episode As String = Path.Combine(shows.Media, "Die Hafenwache", "Staffel 1", "Die Hafenwache - S01E01 - Ankunft.mkv")
        Dim episodeNames As String() = Attachments(episode)
        ' The show's images from the show folder are attached to the episode too.
        For Each name As String In {"fanart.jpg", "poster.jpg", "banner.jpg", "clearlogo.png", "Die Hafenwache - S01E01 - Ankunft.nfo"}
            Assert.Contains(name, episodeNames)
        Next
        Dim tags As String = TestBed.Tool("mkvextract", episode, "tags", "-")
        Assert.Contains("<String>Die Hafenwache</String>", tags)
        Assert.Contains("<String>Ankunft</String>", tags)
    End Sub

    <Fact>
    Public Sub IdentifiedAttachmentsOfTheTaggedKindsAreDeletedByTheirNumbers()
        Dim bed As New TestBed(tagging:=True)
        Dim movie As String = bed.MakeMkv("Sternenflug (2015).mkv")
        Dim font As String = Path.Combine(bed.Dir, "font.ttf")
        File.WriteAllText(font, "font")
        File.WriteAllText(Path.Combine(bed.Dir, "old.nfo"), "<movie/>")
        Using image As New Drawing.Bitmap(8, 8)
            image.Save(Path.Combine(bed.Dir, "Old.JPG"), Drawing.Imaging.ImageFormat.Jpeg)
        End Using
        ' Three attachments are added first: a font, an image with an upper-case extension and an
        ' .nfo.
        TestBed.Tool("mkvpropedit", movie, "--add-attachment", font, "--add-attachment", Path.Combine(bed.Dir, "Old.JPG"),
                     "--add-attachment", Path.Combine(bed.Dir, "old.nfo"))

        ' SetMKVTag_Identify runs in this process and reads the tool path from the settings field
        ' rather than from the INI.
        Prog.Settings("MKVToolNixPath", Path.Combine(TestBed.Root, "stubs", "mkvtoolnix"))
        Dim listed = CType(Prog.Call("mFile_MKV_Tags", "SetMKVTag_Identify", movie), List(Of String))
        ' Each entry is a backslash, the lower-cased name, a bar and the size in bytes. The font
        ' is 4 bytes and <movie/> is 8, while Old.JPG becomes \old.jpg with whatever length the
        ' saved image has.
        Assert.Equal({"\font.ttf|4", "\old.jpg|" & New FileInfo(Path.Combine(bed.Dir, "Old.JPG")).Length, "\old.nfo|8"}, listed)

        bed.Scan("TMDB")
        Dim names As String() = Attachments(Path.Combine(bed.Media, "Sternenflug (2015)", "Sternenflug.mkv"))
        ' After the scan the font is kept, while the earlier image and .nfo are gone and the new
        ' .nfo is attached.
        Assert.Contains("font.ttf", names)
        Assert.DoesNotContain("Old.JPG", names)
        Assert.DoesNotContain("old.nfo", names)
        Assert.Contains("Sternenflug.nfo", names)
    End Sub

    <Fact>
    Public Sub TagXmlCarriesOnlySimplesWithAValue()
        Dim tags As Type = Prog.Asm.GetType("nfo4MPv2.mFile_MKV_Tags")
        ' Both binding flags are given, so the nested enums are found whether or not they are
        ' public.
        Dim target As Object = [Enum].Parse(tags.GetNestedType("eTarget_types", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Public), "MOVIE_EPISODE_CONCERT")
        Dim types As Type = tags.GetNestedType("eType", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Public)

        ' Fsk is empty, which is why no LAW_RATING simple may appear below.
        Dim movie As Object = Prog.NewObject("CMovie", "Titel", "Sternenflug", "IdImdb", "tt1000001", "IdTmdb", "1001", "Jahr", 2015, "Fsk", "", "Beschreibung", "Plot")
        Dim movieXml As String = CStr(Prog.Call("mFile_MKV_Tags", "SetMKVTag", movie, [Enum].Parse(types, "Movies"), target))
        Assert.Contains("<TargetTypeValue>50</TargetTypeValue>", movieXml)
        ' Each name must be followed by a CRLF, six spaces and its value, so every value is tied
        ' to that very name.
        For Each simple As String In {"DATE_RELEASED</Name>" & vbCrLf & "      <String>2015", "TITLE</Name>" & vbCrLf & "      <String>Sternenflug",
                                      "IMDB</Name>" & vbCrLf & "      <String>tt1000001", "TMDB</Name>" & vbCrLf & "      <String>1001"}
            Assert.Contains(simple, movieXml)
        Next
        Assert.DoesNotContain("LAW_RATING", movieXml)

        ' The episode has no IMDb id set, so no IMDB simple may be written for it.
        Dim episode As Object = Prog.NewObject("CSeasonEpisode", "Titel", "Ankunft", "Episode", 5, "Erstaustrahlung", "2019-03-04")
        Dim episodeXml As String = CStr(Prog.Call("mFile_MKV_Tags", "SetMKVTag", episode, [Enum].Parse(types, "Episode"), target))
        ' ChapterUID is matched only as some digits, since the test fixes no value for it.
        Assert.Matches("<ChapterUID>\d+</ChapterUID>", episodeXml)
        Assert.Contains("<Name>PART_NUMBER</Name>", episodeXml)
        Assert.Contains("<String>5</String>", episodeXml)
        Assert.DoesNotContain("IMDB", episodeXml)

        For Each xml As String In {movieXml, episodeXml}
            ' Singleline lets .*? cross line ends, and the lazy match stops at the first
            ' </Simple>, so each block is checked on its own.
            For Each simple As Match In Regex.Matches(xml, "<Simple>.*?</Simple>", RegexOptions.Singleline)
                Assert.Contains("<String>", simple.Value)
            Next
        Next
    End Sub

End Class
