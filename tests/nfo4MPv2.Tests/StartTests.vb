''' <summary>The help text and the settings.</summary>
Public Class StartTests

    <Fact>
    Public Sub HelpIsPrintedWithoutValidFolderAndTheFirstStartWritesTheIni()
        Dim bed As New TestBed
        ' Both a run without arguments and one naming a folder that does not exist must print the
        ' help, and each output is checked the same way.
        For Each output As String In {bed.Run(), bed.Run("--Type:TMDB", "--Folder:" & Path.Combine(bed.Dir, "missing"))}
            Assert.Matches("nfo4MPv2 v2\.0\.\d+ \(\d\d\.\d\d\.\d{4}\), Copyright", output)
            Assert.Contains("Folgende Parameter sind nötig:", output)
            Assert.Contains("--Type:[TMDB|TVDB]", output)
        Next
        ' The INI is expected with CRLF line ends, with each section's keys following its header
        ' line by line.
        Dim ini As String = File.ReadAllText(bed.IniFile)
        Assert.Contains("[MEDIAFILES]" & vbCrLf & "File_Backdrop=backdrop.jpg", ini)
        Assert.Contains("Rename_Movie={title} ({year})\{title}", ini)
        Assert.Contains("[CHAPTER]" & vbCrLf & "GrabChapter=True" & vbCrLf & "MaxDifferenceSeconds=10", ini)
    End Sub

    <Fact>
    Public Sub SettingsAreUsedBlankedKeysResetAndABackslashInTheShowPatternStops()
        Dim bed As New TestBed
        bed.MakeMkv("Sternenflug (2015).mkv")
        bed.SetIni("File_Backdrop", "fanart.jpg")
        ' A blanked key is reset to its default on the next run, as the Language check after the
        ' scan shows.
        bed.SetIni("Language", "")
        bed.Scan("TMDB")
        ' The movie is moved by the default Rename_Movie pattern {title} ({year})\{title}:
        ' Sternenflug and 2015 give Sternenflug (2015)/Sternenflug.
        Assert.Contains("Sternenflug (2015)/fanart.jpg", bed.Files())
        Assert.DoesNotContain("Sternenflug (2015)/backdrop.jpg", bed.Files())
        Assert.Equal("de", bed.GetIni("Language"))
        Assert.Contains("<plot>Eine Crew bricht zu den Sternen auf.</plot>", bed.Read("Sternenflug (2015)/Sternenflug.nfo"))

        ' Without image downloads a new movie is still found and its .nfo written.
        bed.SetIni("Download_Images", "False")
        bed.MakeMkv("Silent Harbor (2018).mkv")
        bed.Scan("TMDB")
        Assert.Contains("<title>Silent Harbor</title>", bed.Read("Silent Harbor (2018)/Silent Harbor.nfo"))
        Assert.DoesNotContain("Silent Harbor (2018)/fanart.jpg", bed.Files())

        bed.SetIni("Rename_TVShow", "{showtitle}\S{Season}")
        Dim output As String = bed.Scan("TVDB")
        ' The message is checked in two parts, so a line break between them does not matter; the
        ' missing search line shows that the scan stopped before it began.
        Assert.Contains("Der Parameter 'Rename_TVShow' in der Einstellungsdatei darf keinen", output)
        Assert.Contains("Backslash (\) beinhalten.", output)
        Assert.DoesNotContain("Searching for TV-Shows", output)
    End Sub

End Class
