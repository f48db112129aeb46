Imports System.Text.RegularExpressions

''' <summary>Refresh modes, ToolBox progress, image resize and the error log.</summary>
<Collection("Program state")>
Public Class RunModeTests

    <Fact>
    Public Sub RefreshModesRedownloadImagesAndRewriteNfoFiles()
        Dim bed As New TestBed
        bed.MakeMkv("Sternenflug (2015).mkv")
        bed.Scan("TMDB")
        Dim nfo As String = Path.Combine(bed.Media, "Sternenflug (2015)", "Sternenflug.nfo")
        Dim backdrop As String = Path.Combine(bed.Media, "Sternenflug (2015)", "backdrop.jpg")
        Dim written As String = File.ReadAllText(nfo)

        ' The four refresh values form a table: "" rewrites nothing, nfo rewrites only the nfo,
        ' images only the backdrop, and all rewrites both.
        For Each refresh As String In {"", "nfo", "images", "all"}
            File.WriteAllText(nfo, written & "<!-- old -->")
            File.WriteAllText(backdrop, "old")
            If refresh = "" Then bed.Scan("TMDB") Else bed.Scan("TMDB", "--Refresh:" & refresh)
            ' The marker survives, meaning the nfo was not rewritten, only for "" and images; the
            ' backdrop keeps "old" only for "" and nfo.
            Assert.Equal(refresh = "" OrElse refresh = "images", File.ReadAllText(nfo).EndsWith("<!-- old -->"))
            Assert.Equal(refresh = "" OrElse refresh = "nfo", File.ReadAllText(backdrop) = "old")
        Next

        ' Rewritten episode .nfo files start their play count anew.
        Dim shows As New TestBed
        shows.SetIni("Rename_Files", "False")
        shows.MakeMkv("Nordlichter/Nordlichter S01E01.mkv")
        shows.Scan("TVDB")
        Dim episode As String = Path.Combine(shows.Media, "Nordlichter", "Nordlichter S01E01.nfo")
        ' The play count is raised to 3 by hand, so finding 0 after --Refresh:nfo shows that the
        ' rewrite starts the count anew rather than carrying over the old value.
        File.WriteAllText(episode, File.ReadAllText(episode).Replace("<playcount>0</playcount>", "<playcount>3</playcount>"))
        shows.Scan("TVDB", "--Refresh:nfo")
        Assert.Contains("<playcount>0</playcount>", File.ReadAllText(episode))
    End Sub

    <Fact>
    Public Sub ToolBoxPrintsMachineReadableProgressLines()
        ' With tagging on, the unmatched first movie gets no tags; the next one's lines still say TMDB.
        Dim bed As New TestBed(tagging:=True)
        bed.MakeMkv("Sternenflug (2015).mkv")
        ' Aaa sorts first, so it is item 1 of 2 at 00,00 and Sternenflug is item 2 at 50,00.
        bed.MakeMkv("Aaa Gibtsnicht.mkv")
        ' Mono's X11 layer, which the tagging's DoEvents starts, now and then warns on stderr.
        Dim lines As String() = bed.Scan("TMDB", "--ToolBox:True").Split({vbLf}, StringSplitOptions.RemoveEmptyEntries).Select(Function(l) l.Trim).Where(Function(l) l <> "" AndAlso l <> "Could not set X locale modifiers").ToArray
        ' Each line reads #|TYPE - TASK|file|percent|elapsed|projected| with a comma in the
        ' percent; the projected field may be empty, while the 50 % line below must carry one.
        Assert.All(lines, Sub(l) Assert.Matches("^#\|[A-Z]* - [A-Z ]*\|[^|]*\|\d\d,\d\d\|\d\d:\d\d:\d\d\|(\d\d:\d\d:\d\d)?\|$", l))
        Assert.Contains(lines, Function(l) l.StartsWith("#|TMDB - GRABBING|Aaa Gibtsnicht|00,00|"))
        Assert.DoesNotContain(lines, Function(l) l.Contains("|Sternenflug (2015)|") AndAlso Not l.StartsWith("#|TMDB - "))
        Assert.Contains(lines, Function(l) Regex.IsMatch(l, "^#\|TMDB - GRABBING\|Sternenflug \(2015\)\|50,00\|\d\d:\d\d:\d\d\|\d\d:\d\d:\d\d\|$"))
    End Sub

    <Fact>
    Public Sub StatusLinesCarryTypeTaskPercentAndProjectedTotal()
        ' Setting MMain.Stat and dtStartTime by reflection gives Status a known type, task, file
        ' and 25 %, with 60 s elapsed.
        Dim stat As Object = Prog.Asm.GetType("nfo4MPv2.MMain").GetField("Stat").GetValue(Nothing)
        SetFields(stat, {"Typ", "TMDB", "ToDo", "GRABBING", "File", "Film", "Percent", 25.0})
        Prog.Asm.GetType("nfo4MPv2.MMain").GetField("dtStartTime", Reflection.BindingFlags.Static Or Reflection.BindingFlags.NonPublic).SetValue(Nothing, Now.AddSeconds(-60))
        Prog.CommandLine("ToolBox", "True")
        Dim output As New StringWriter
        Dim console As TextWriter = System.Console.Out
        ' Console output is captured in the StringWriter and restored in Finally, so a failing
        ' call doesn't leave later tests writing into it.
        System.Console.SetOut(output)
        Try
            Prog.Call("MMain", "Status", "Get Infos: Film", True)
        Finally
            System.Console.SetOut(console)
        End Try
        ' 60 s at 25 % project a total of 4 minutes.
        Assert.Matches("^#\|TMDB - GRABBING\|Film\|25[.,]00\|00:01:0\d\|00:04:0\d\|$", output.ToString.Trim)

        ' Without the ToolBox switch the line reads "TYPE [TASK] [percent] : text".
        Dim bed As New TestBed
        bed.MakeMkv("Sternenflug (2015).mkv")
        bed.MakeMkv("Silent Harbor (2018).mkv")
        Dim plain As String = bed.Scan("TMDB")
        ' Two files are found; Silent Harbor sorts before Sternenflug, so Sternenflug is grabbed
        ' second of two and shows 50.00 %.
        Assert.Contains("TMDB [SEARCH] [0.00 %] : 2 file(s) found", plain)
        Assert.Contains("TMDB [GRABBING] [50.00 %] : Get Infos: Sternenflug (2015)", plain)
    End Sub

    <Fact>
    Public Sub DownloadedImagesAreResizedWhenAsked()
        Dim bed As New TestBed
        bed.SetIni("Image_Resize", "True")
        bed.MakeMkv("Sternenflug (2015).mkv")
        bed.Scan("TMDB")
        Dim folder As String = Path.Combine(bed.Media, "Sternenflug (2015)")
        ' The placeholder images take their size from the -WxH in their URLs; these results follow
        ' the resize rule traced in ResizeImageKeepsBothSidesAtOrAboveTheTarget.
        Assert.Equal(New Drawing.Size(2160, 1080), TestBed.ImageSize(Path.Combine(folder, "backdrop.jpg")))
        Assert.Equal(New Drawing.Size(1000, 1500), TestBed.ImageSize(Path.Combine(folder, "cover.jpg")))
        Assert.Equal(New Drawing.Size(1000, 562), TestBed.ImageSize(Path.Combine(folder, "clearart.png")))

        ' A download that fails leaves nothing to resize.
        Prog.CommandLine("ToolBox", "True")
        Prog.Settings("Download_Images", True, "ImageResize", True, "ImageResizeWidth", 1920, "ImageResizeHeight", 1080)
        Dim missing As String = Path.Combine(bed.Dir, "missing.jpg")
        ' Nothing answers this port-9 URL, so the download fails, and the check below shows that
        ' no file is written and nothing is left to resize.
        Prog.Call("MMain", "DownloadImage", "http://localhost:9/missing.jpg", missing)
        Assert.False(File.Exists(missing))
    End Sub

    <Fact>
    Public Sub ResizeImageKeepsBothSidesAtOrAboveTheTarget()
        ' The scale is the larger of target/width and target/height, and it never exceeds 1:
        ' 4000x2000 gives max(0.48, 0.54) = 0.54, so 2160x1080; 1000x1500 would need 1.92 and
        ' stays as it is; a target height of 0 scales by width alone, 600/1000 gives 600x900.
        Dim sizes = {({4000, 2000, 1920, 1080}, New Drawing.Size(2160, 1080)),
                     ({3840, 2160, 1920, 1080}, New Drawing.Size(1920, 1080)),
                     ({1000, 1500, 1920, 1080}, New Drawing.Size(1000, 1500)),
                     ({1000, 1500, 600, 0}, New Drawing.Size(600, 900))}
        For Each c In sizes
            Dim source As New Drawing.Bitmap(c.Item1(0), c.Item1(1))
            Dim result = CType(Prog.Call("MMain", "ResizeImage", source, New Drawing.Size(c.Item1(2), c.Item1(3))), Drawing.Image)
            Assert.Equal(c.Item2, result.Size)
        Next

        ' A JPEG without a density reads as 0 dpi here.
        Dim jpeg As New MemoryStream
        ' 3000x1500 scales by max(0.64, 0.72) = 0.72 to 2160x1080, so the result is worked from
        ' pixels alone, whatever density the image carries.
        Call New Drawing.Bitmap(3000, 1500).Save(jpeg, Drawing.Imaging.ImageFormat.Jpeg)
        Dim loaded As Drawing.Image = Drawing.Image.FromStream(jpeg)
        Assert.Equal(New Drawing.Size(2160, 1080), CType(Prog.Call("MMain", "ResizeImage", loaded, New Drawing.Size(1920, 1080)), Drawing.Image).Size)
    End Sub

    <Fact>
    Public Sub UnhandledErrorsAreLoggedAndOlderLogsRotated()
        Dim bed As New TestBed
        ' "vielleicht" is not a Boolean, so reading the settings throws, and that error is what
        ' the log must record.
        bed.SetIni("Download_Images", "vielleicht")
        Dim logs As String = Path.Combine(bed.App, "Log")
        Directory.CreateDirectory(logs)
        File.WriteAllText(Path.Combine(logs, "nfo4MPv2.Error.log"), "current")
        ' The current log and four older ones are set up so that the rotation of each can be
        ' checked after the run.
        For i As Integer = 1 To 4
            File.WriteAllText(Path.Combine(logs, "nfo4MPv2.Error." & i & ".log"), "old " & i)
        Next
        bed.Scan("TMDB")
        Dim log As String = File.ReadAllText(Path.Combine(logs, "nfo4MPv2.Error.log"))
        Assert.Contains("Message:    Conversion from string ""vielleicht"" to type 'Boolean' is not valid.", log)
        Assert.Contains("Einstellungen_lesen", log)
        ' Each log moves up one number: current becomes .1, old 1 becomes .2 and old 3 becomes .4;
        ' what becomes of old 4 is not checked.
        Assert.Equal("current", File.ReadAllText(Path.Combine(logs, "nfo4MPv2.Error.1.log")))
        Assert.Equal("old 1", File.ReadAllText(Path.Combine(logs, "nfo4MPv2.Error.2.log")))
        Assert.Equal("old 3", File.ReadAllText(Path.Combine(logs, "nfo4MPv2.Error.4.log")))
    End Sub

End Class
