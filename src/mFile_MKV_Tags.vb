' Builds Matroska tag XML from movie or season/episode records and writes tags, chapters and
' attachments into .mkv files with the MKVToolNix command-line tools. SetMKVTag returns one <Tag>
' block per target level, and a cMKVTag carries the prepared text in Movie, or in Season and
' Episode, together with the files to attach. SetMKVTagFile wraps that text in a <Tags> document
' saved beside the video, lists current attachments through SetMKVTag_Identify (mkvmerge), then
' runs mkvpropedit through SetMKVTag_Process: once to delete old NFO and image attachments and
' once to add new files, chapters and tags. Nothing is run when the file is not .mkv or the
' executable is missing from Einst.MKVToolNixPath, and Stat.Typ reads TAGGING while the work runs.
Imports System.Text

Friend Module mFile_MKV_Tags
    ''' <summary>
    ''' Raised at the start of SetMKVTag and lowered before it returns normally, so it is True only
    ''' while a tag block is being built.
    ''' </summary>
    Public bolSetMKVTag As Boolean = False
    ''' <summary>
    ''' The values are written verbatim as TargetTypeValue; CStr on an enum gives its number, so
    ''' MOVIE_EPISODE_CONCERT becomes "50".
    ''' </summary>
    Enum eTarget_types
        COLLECTION = 70
        SEASON_SEQUEL_VOLUME = 60
        MOVIE_EPISODE_CONCERT = 50
        PART_SESSION = 40
        CHAPTER = 30
        SCENE = 20
        SHOT = 10
    End Enum
    Enum eType
        Movies
        Season
        Episode
    End Enum
    ''' <summary>
    ''' Member names are written as the Simple Name through ToString.ToUpper, so renaming a member
    ''' changes the tag name in the output.
    ''' </summary>
    Enum eSegment
        TITLE
        TVDB
        DATE_RELEASED
        NETWORK
        LAW_RATING
        SUMMARY
        TMDB
        PART_NUMBER
        IMDB
    End Enum
    ''' <summary>
    ''' Returns one &lt;Tag&gt; element as text; var must be a CMovie for Movies and a
    ''' CSeasonEpisode otherwise, or the CType in SetMKVTag_Simple throws. Level 60 gets only
    ''' PART_NUMBER, level 50 gets PART_NUMBER (not for movies) followed by date, title, IMDB, TMDB,
    ''' summary and rating, and level 70 gets the collection set; any other level yields Targets
    ''' with no Simple entries. For season/episode records IMDB and TMDB have no case and are
    ''' dropped.
    ''' </summary>
    Public Function SetMKVTag(var As Object, typ As eType, TT As eTarget_types) As String
        bolSetMKVTag = True
        Dim txt As String = ""

        txt &= "  <Tag>" & vbNewLine
        txt &= "    <Targets>" & vbNewLine
        txt &= SetXml(6, "TargetTypeValue", CStr(TT), False)
        If TT = eTarget_types.MOVIE_EPISODE_CONCERT Then
            If typ = eType.Episode Then
                ' Reseeds from the timer, then draws a ChapterUID in 0 to 65535; for example Rnd
                ' 0.5 gives CInt(32767.5) = 32768, since CInt rounds halves to even. Only episodes
                ' at level 50 get one.
                Randomize()
                txt &= SetXml(6, "ChapterUID", CInt(Rnd() * 65535).ToString, False)
            End If

        End If
        txt &= "    </Targets>" & vbNewLine
        Select Case TT
            Case eTarget_types.SEASON_SEQUEL_VOLUME
                txt &= SetMKVTag_Simple(var, typ, eSegment.PART_NUMBER)
            Case eTarget_types.MOVIE_EPISODE_CONCERT
                If typ <> eType.Movies Then
                    txt &= SetMKVTag_Simple(var, typ, eSegment.PART_NUMBER)
                End If
                txt &= SetMKVTag_Simple(var, typ, eSegment.DATE_RELEASED)
                txt &= SetMKVTag_Simple(var, typ, eSegment.TITLE)
                txt &= SetMKVTag_Simple(var, typ, eSegment.IMDB)
                txt &= SetMKVTag_Simple(var, typ, eSegment.TMDB)
                txt &= SetMKVTag_Simple(var, typ, eSegment.SUMMARY)
                txt &= SetMKVTag_Simple(var, typ, eSegment.LAW_RATING)
            ' SetMKVTag_Simple has no movie case for TVDB or NETWORK. For Movies those entries
            ' are left out.
            Case eTarget_types.COLLECTION
                txt &= SetMKVTag_Simple(var, typ, eSegment.TITLE)
                txt &= SetMKVTag_Simple(var, typ, eSegment.TVDB)
                txt &= SetMKVTag_Simple(var, typ, eSegment.DATE_RELEASED)
                txt &= SetMKVTag_Simple(var, typ, eSegment.NETWORK)
                txt &= SetMKVTag_Simple(var, typ, eSegment.LAW_RATING)
                txt &= SetMKVTag_Simple(var, typ, eSegment.SUMMARY)
        End Select
        txt &= "  </Tag>" & vbNewLine
        bolSetMKVTag = False
        Return txt
    End Function
    ''' <summary>
    ''' A segment with no matching case or an empty value yields "", since mkvpropedit refuses a
    ''' Simple without a String.
    ''' </summary>
    Private Function SetMKVTag_Simple(var As Object, typ As eType, Segment As eSegment) As String
        Dim txt As String = ""
        txt &= "    <Simple>" & vbNewLine
        txt &= SetXml(6, "Name", Segment.ToString.ToUpper, False)
        Select Case typ
            Case eType.Season, eType.Episode
                ' Season and episode share one record type; the outer typ decides which number
                ' PART_NUMBER writes below.
                Dim m As CSeasonEpisode = CType(var, CSeasonEpisode)
                Select Case Segment
                    Case eSegment.TITLE
                        txt &= SetXml(6, "String", m.Titel, False)
                    Case eSegment.TVDB
                        txt &= SetXml(6, "String", m.IdTvdb, False)
                    Case eSegment.DATE_RELEASED
                        txt &= SetXml(6, "String", m.Erstaustrahlung, False)
                    Case eSegment.NETWORK
                        txt &= SetXml(6, "String", m.ProduktionStudio, False)
                    Case eSegment.LAW_RATING
                        txt &= SetXml(6, "String", m.Fsk, False)
                    Case eSegment.SUMMARY
                        txt &= SetXml(6, "String", m.Beschreibung, False)
                    ' For example an S02E05 record gives "2" at Season level and "5" at Episode
                    ' level; integers never produce an empty string.
                    Case eSegment.PART_NUMBER
                        If typ = eType.Season Then txt &= SetXml(6, "String", CStr(m.Season), False)
                        If typ = eType.Episode Then txt &= SetXml(6, "String", CStr(m.Episode), False)
                End Select
            Case eType.Movies
                Dim m As CMovie = CType(var, CMovie)
                Select Case Segment
                    Case eSegment.TITLE : txt &= SetXml(6, "String", m.Titel, False)
                    Case eSegment.IMDB : txt &= SetXml(6, "String", m.IdImdb, False)
                    Case eSegment.TMDB : txt &= SetXml(6, "String", m.IdTmdb, False)
                    ' Movies have no full release date here, only the year, so 2010 gives "2010"
                    ' and an unset Jahr gives "0".
                    Case eSegment.DATE_RELEASED : txt &= SetXml(6, "String", CStr(m.Jahr), False)
                    Case eSegment.LAW_RATING : txt &= SetXml(6, "String", m.Fsk, False)
                    Case eSegment.SUMMARY : txt &= SetXml(6, "String", m.Beschreibung, False)
                End Select
        End Select
        ' The test runs on the assembled text with ordinal matching, so the Name line already
        ' built is discarded along with the missing value.
        If txt.IndexOf("<String>", StringComparison.Ordinal) = -1 Then Return ""
        ' "und" is the ISO 639-2 code for an undetermined language.
        txt &= SetXml(6, "TagLanguage", "und", False)
        txt &= SetXml(6, "DefaultLanguage", "1", False)
        txt &= "    </Simple>" & vbNewLine
        Return txt
    End Function
    ''' <summary>
    ''' Writes the tag XML next to strMKVFile, then edits the file in place with mkvpropedit;
    ''' MKVTag.Movie wins over Season/Episode when both are filled.
    ''' </summary>
    Public Sub SetMKVTagFile(strMKVFile As String, MKVTag As cMKVTag)
        'Global : Einst.MKVToolNixPath

        If System.IO.Path.GetExtension(strMKVFile).ToLower <> ".mkv" Then Exit Sub
        If Not System.IO.File.Exists(System.IO.Path.Combine(Einst.MKVToolNixPath, "MKVPropEdit.exe")) Then Exit Sub
        ' Saved so the caller's status type can be restored at the end; the early exits above
        ' leave it untouched.
        Dim strStatus As String = Stat.Typ
        Stat.Typ = "TAGGING"

        ' Attachments are listed before anything changes, so their positions match the file that
        ' the first mkvpropedit run edits.
        Dim att As List(Of String) = SetMKVTag_Identify(strMKVFile)

        ' Captured before any edit so TaggingKeepFileDate can put them back afterwards.
        Dim dtCreationTime As DateTime = System.IO.File.GetCreationTime(strMKVFile)
        Dim dtLastAccessTime As DateTime = System.IO.File.GetLastAccessTime(strMKVFile)
        Dim dtLastWriteTime As DateTime = System.IO.File.GetLastWriteTime(strMKVFile)

        Dim txt As String = ""
        ' Both parts must be present; VB's <> treats Nothing as "", so unset fields count as
        ' empty.
        If MKVTag.Season <> "" AndAlso MKVTag.Episode <> "" Then
            txt = MKVTag.Season & vbNewLine &
                    MKVTag.Episode
        End If
        If MKVTag.Movie <> "" Then
            txt = MKVTag.Movie
        End If
        If txt <> "" Then
            txt = "<?xml version=""1.0""?>" & vbNewLine & "<!-- <!DOCTYPE Tags SYSTEM ""matroskatags.dtd""> -->" & vbNewLine & "<Tags>" & vbNewLine & txt & "</Tags>"
            ' Swaps the extension, e.g. "D:\v\film.mkv" becomes "D:\v\film.xml"; an existing file
            ' of that name is overwritten.
            Dim MKVTag_File As String = strMKVFile.Substring(0, strMKVFile.Length - 3) & "xml"
            My.Computer.FileSystem.WriteAllText(MKVTag_File, txt, False, Encoding.UTF8)
            Dim strAttachment As String = """" & strMKVFile & """"
            If att.Count > 0 Then
                Stat.ToDo = "REMOVE IMAGES & NFO"
                Status("Remove MKV-Tags...", True)
                ' mkvpropedit numbers attachments from 1, so list position n becomes n + 1; names
                ' come lowercased from SetMKVTag_Identify, so ".JPG" files match too.
                For n As Integer = 0 To att.Count - 1
                    If Einst.TaggingSaveNFO Then
                        If att.Item(n).Contains(".nfo") Then strAttachment &= " --delete-attachment " & (n + 1).ToString
                    End If
                    If Einst.TaggingSaveImages Then
                        If att.Item(n).Contains(".png") Then strAttachment &= " --delete-attachment " & (n + 1).ToString
                        If att.Item(n).Contains(".jpg") Then strAttachment &= " --delete-attachment " & (n + 1).ToString
                        If att.Item(n).Contains(".jpeg") Then strAttachment &= " --delete-attachment " & (n + 1).ToString
                    End If
                Next
                ' First run only deletes; it happens whenever any attachment was listed, even if
                ' no delete option was added.
                SetMKVTag_Process(System.IO.Path.Combine(Einst.MKVToolNixPath, "MKVPropEdit.exe"), strAttachment)
            End If
            ' Reset to the bare file path so the second run does not repeat the deletions.
            strAttachment = """" & strMKVFile & """"

            If MKVTag.Files_Season.Count > 0 Then
                For Each f As String In MKVTag.Files_Season
                    ' Season files are added only under TaggingSaveImages, whatever their
                    ' extension; the NFO setting is not consulted here.
                    If Einst.TaggingSaveImages Then
                        strAttachment &= " --add-attachment " & """" & f & """"
                    End If
                Next
            End If

            If MKVTag.Files_Episode.Count > 0 Then
                For Each f As String In MKVTag.Files_Episode
                    ' Only .nfo and image extensions are attached; other files in the list are
                    ' skipped.
                    Select Case System.IO.Path.GetExtension(f).ToLower
                        Case ".nfo"
                            If Einst.TaggingSaveNFO Then
                                strAttachment &= " --add-attachment " & """" & f & """"
                            End If
                        Case ".png", ".jpg", ".jpeg"
                            If Einst.TaggingSaveImages Then
                                strAttachment &= " --add-attachment " & """" & f & """"
                            End If
                    End Select
                Next
            End If

            If MKVTag.Files_Movie.Count > 0 Then
                For Each f As String In MKVTag.Files_Movie
                    Select Case System.IO.Path.GetExtension(f).ToLower
                        Case ".nfo"
                            If Einst.TaggingSaveNFO Then
                                strAttachment &= " --add-attachment " & """" & f & """"
                            End If
                        Case ".png", ".jpg", ".jpeg"
                            If Einst.TaggingSaveImages Then
                                strAttachment &= " --add-attachment " & """" & f & """"
                            End If
                    End Select
                Next
            End If

            If MKVTag.File_Movie_Chapter <> "" Then
                ' A chapter path that does not exist is skipped rather than passed on.
                If System.IO.File.Exists(MKVTag.File_Movie_Chapter) Then
                    strAttachment &= " --chapters " & """" & MKVTag.File_Movie_Chapter & """"
                End If
            End If

            ' The XML is always written and later deleted; this setting only decides whether
            ' mkvpropedit reads it.
            If Einst.TaggingSaveTAG Then
                strAttachment &= " --tags global:" & """" & MKVTag_File & """"
            End If
            Stat.ToDo = "WRITE IMAGES & NFO"
            ' Runs even when no option was added, since the arguments still hold the file path.
            SetMKVTag_Process(System.IO.Path.Combine(Einst.MKVToolNixPath, "MKVPropEdit.exe"), strAttachment)
            If Einst.TaggingKeepFileDate Then
                ' The short pause comes before restoring the times; a failure while restoring is
                ' swallowed so tagging still finishes.
                Threading.Thread.Sleep(100)
                Try
                    System.IO.File.SetCreationTime(strMKVFile, dtCreationTime)
                    System.IO.File.SetLastAccessTime(strMKVFile, dtLastAccessTime)
                    System.IO.File.SetLastWriteTime(strMKVFile, dtLastWriteTime)
                Catch ex As Exception

                End Try
            End If
            ' The XML is only needed while mkvpropedit runs, so it is removed right after.
            System.IO.File.Delete(MKVTag_File)
        End If
        Stat.Typ = strStatus
    End Sub
    ''' <summary>
    ''' Works on a copy so items can be removed while the original is enumerated; each item whose
    ''' lowercased text contains strRemove goes, so strRemove must itself be lowercase to match.
    ''' </summary>
    Private Sub RemoveListOf(ByRef lo As List(Of String), strRemove As String)
        Dim lo_ As New List(Of String)
        lo_.AddRange(lo)
        For Each s As String In lo
            If s.ToLower.Contains(strRemove) Then lo_.Remove(s)
        Next
        lo.Clear()
        lo.AddRange(lo_)
    End Sub
    ''' <summary>
    ''' Starts the tool hidden with both streams redirected, logs every output line, blocks until it
    ''' exits, then sleeps TaggingWaitAfterTag_MS and pumps UI messages.
    ''' </summary>
    Private Sub SetMKVTag_Process(strFilename As String, strAttachment As String)
        Dim Prozess As New Process
        Protokoll("MKVPropEdit")
        MError.Protokoll($"Filename : {strFilename}")
        MError.Protokoll($"Arguments: {strAttachment}")
        With Prozess.StartInfo
            .UseShellExecute = False
            .RedirectStandardOutput = True
            .RedirectStandardError = True

            .FileName = strFilename
            .Arguments = strAttachment

            .CreateNoWindow = True
            .WindowStyle = ProcessWindowStyle.Hidden
        End With
        Prozess.Start()


        ' Handlers are attached before BeginOutputReadLine, and the events fire only after those
        ' calls, so no lines are lost.
        AddHandler Prozess.ErrorDataReceived, AddressOf TrueImageStdOutputHandler
        AddHandler Prozess.OutputDataReceived, AddressOf TrueImageStdOutputHandler

        Prozess.BeginOutputReadLine()
        Prozess.BeginErrorReadLine()
        ' Without a timeout this blocks until exit and until the asynchronous readers have
        ' delivered their last line.
        Prozess.WaitForExit()
        If Prozess.HasExited Then
            Prozess.CancelErrorRead()
            Prozess.CancelOutputRead()
            Prozess.Close()
        End If
        Threading.Thread.Sleep(Einst.TaggingWaitAfterTag_MS)
        Application.DoEvents()
    End Sub
    ''' <summary>
    ''' Serves both streams; at end of stream e.Data is Nothing and logs an empty Output line.
    ''' </summary>
    Private Sub TrueImageStdOutputHandler(sender As Object, e As DataReceivedEventArgs)
        Protokoll($"Output:    {e.Data}")
        Application.DoEvents()
    End Sub
    ''' <summary>
    ''' Returns "\name|size" for each attachment plus any "global tags" lines, all lowercased; the
    ''' list is empty when the file is not .mkv, mkvmerge is missing or it fails to start.
    ''' </summary>
    Public Function SetMKVTag_Identify(strMKVFile As String) As List(Of String)
        Dim att As New List(Of String)
        If System.IO.Path.GetExtension(strMKVFile).ToLower <> ".mkv" Then Return att
        If Not System.IO.File.Exists(System.IO.Path.Combine(Einst.MKVToolNixPath, "MKVmerge.exe")) Then Return att
        Dim firstProcess As New Process()
        firstProcess.StartInfo.UseShellExecute = False
        firstProcess.StartInfo.RedirectStandardOutput = True
        firstProcess.StartInfo.RedirectStandardError = True
        firstProcess.StartInfo.StandardOutputEncoding = Encoding.UTF8
        firstProcess.StartInfo.StandardErrorEncoding = Encoding.UTF8

        firstProcess.StartInfo.CreateNoWindow = True
        firstProcess.StartInfo.FileName = System.IO.Path.Combine(Einst.MKVToolNixPath, "MKVmerge.exe")
        ' English UI text keeps the prefixes parsed below stable.
        firstProcess.StartInfo.Arguments = "--identify --ui-language en """ & strMKVFile & """"

        Try
            firstProcess.Start()
        Catch ex As Exception
            Return att
        End Try
        ' All output is read before WaitForExit so a full pipe buffer cannot stall the child; CR
        ' is stripped and the text split on LF.
        Dim txt() As String = firstProcess.StandardOutput.ReadToEnd.Replace(vbCr, "").ToLower.Split(vbLf)
        firstProcess.WaitForExit()
        firstProcess.Close()

        For Each t As String In txt
            Select Case True
                ' The offsets skip the markers: 7 is the length of ", size " and 13 of ", file
                ' name '"; a line with "size 12345 bytes, file name 'cover.jpg'" gives
                ' "\cover.jpg|12345".
                Case t.ToLower.StartsWith("attachment id")
                    Dim size As Integer = 0
                    t = t.Substring(t.IndexOf(", size ") + 7)
                    size = CInt(t.Substring(0, t.IndexOf(" ")).Trim)
                    t = t.Substring(t.IndexOf(", file name '") + 13)
                    t = t.Substring(0, t.IndexOf("'"))
                    att.Add("\" & t & "|" & size.ToString)
                Case t.ToLower.StartsWith("global tags")
                    att.Add(t)
            End Select
        Next
        Return att
    End Function
End Module
''' <summary>
''' Input to SetMKVTagFile: the tag text in Movie, or Season plus Episode, the files to attach and
''' an optional chapter file; the three lists start empty.
''' </summary>
Friend Class cMKVTag
    Public Episode As String
    Public Season As String
    Public Movie As String
    Public Files_Season As New List(Of String)
    Public Files_Episode As New List(Of String)
    Public Files_Movie As New List(Of String)
    Public File_Movie_Chapter As String
End Class
