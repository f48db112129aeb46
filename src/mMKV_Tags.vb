' Builds Matroska tag XML from movie, season and episode data and writes it into .mkv files with
' image and NFO attachments by running mkvmerge and mkvpropedit from MKVToolNix. SetMKVTag turns
' one object into a Tag fragment for a target level. SetMKVTagFile takes those fragments and the
' attachment lists from a cMKVTag and writes them as a temporary .xml next to the video. It lists
' the existing attachments through SetMKVTag_Identify, then prunes or deletes attachments, adds
' new ones, applies the tags and deletes the .xml. Stat.Typ is set to "TAGGING" for the run and
' restored on both returns.
Imports System.IO
Imports System.Runtime.CompilerServices

Module mMKV_Tags

#Region "TAGs"

    ' http://www.matroska.org/technical/specs/tagging/index.html
    ' http://sourceforge.net/p/matroska/code/HEAD/tree/trunk/foobar2000/matroska/matroska_tag_mapping.json

    '<?xml version = "1.0" ?>
    '<!-- <!DOCTYPE Tags SYSTEM "matroskatags.dtd"> -->
    '<Tags>
    '    <Tag>
    '        <Targets>
    '            <TargetTypeValue>50</TargetTypeValue>
    '        </Targets>
    '        <Simple>
    '            <Name>TITLE</Name>
    '            <String>Monthly Popular Ice Hockey: College Hockey</String>
    '            <TagLanguage>eng</TagLanguage>
    '            <DefaultLanguage>1</DefaultLanguage>
    '        </Simple>
    '        <Simple>
    '            <Name>DATE_RELEASE</Name>
    '            <String>2011-01-15</String>
    '            <TagLanguage>eng</TagLanguage>
    '            <DefaultLanguage>1</DefaultLanguage>
    '        </Simple>
    '        <Simple>
    '            <Name>GENRE</Name>
    '            <String>Sports &amp; Recreation</String>
    '            <TagLanguage>eng</TagLanguage>
    '            <DefaultLanguage>1</DefaultLanguage>
    '        </Simple>
    '        <Simple>
    '            <Name>COMMENT</Name>
    '            <String>Alaska at Ohio State in men’s hockey. Ohio State tied a school record with 27 shots against Alaska.</String>
    '            <TagLanguage>eng</TagLanguage>
    '            <DefaultLanguage>1</DefaultLanguage>
    '        </Simple>
    '    </Tag>
    '    <Tag>
    '        <Targets>
    '            <TargetTypeValue>30</TargetTypeValue>
    '            <ChapterUID>6008137916592885887</ChapterUID>
    '        </Targets>
    '        <Simple>
    '            <Name>TITLE</Name>
    '            <String>Monthly Popular Ice Hockey: Ohio State at Alaska</String>
    '            <TagLanguage>eng</TagLanguage>
    '            <DefaultLanguage>1</DefaultLanguage>
    '        </Simple>
    '    </Tag>
    '</Tags>

    Public bolSetMKVTag As Boolean = False

    ''' <summary>
    ''' Returns one Tag element for level TT, whose TargetTypeValue is the enum's number: 50 for a
    ''' movie or episode, 70 for a collection. Levels without a Case below, such as CHAPTER, yield a
    ''' Targets block alone. bolSetMKVTag is true while the fragment is built.
    ''' </summary>
    Public Function SetMKVTag(var As Object, typ As eType, TT As eTarget_types) As String
        bolSetMKVTag = True
        SetMKVTag = ""
        SetMKVTag += "  <Tag>" & vbCrLf
        SetMKVTag += "    <Targets>" & vbCrLf
        SetMKVTag += SetXml(6, "TargetTypeValue", CType(TT, Integer).ToString, False)
        If TT = eTarget_types.MOVIE_EPISODE_CONCERT AndAlso typ = eType.Episode Then
            ' Rnd gives a value in [0, 1), so after reseeding, CInt(65535 * Rnd()) rounds to a
            ' ChapterUID from 0 to 65535.
            Randomize() : SetMKVTag += SetXml(6, "ChapterUID", CInt(65535 * Rnd()).ToString, False)
        End If
        SetMKVTag += "    </Targets>" & vbCrLf

        Select Case TT
            Case eTarget_types.SEASON_SEQUEL_VOLUME
                SetMKVTag += SetMKVTag_Simple(var, typ, eSegment.PART_NUMBER)

            Case eTarget_types.MOVIE_EPISODE_CONCERT
                If typ <> eType.Movies Then SetMKVTag += SetMKVTag_Simple(var, typ, eSegment.PART_NUMBER)
                SetMKVTag += SetMKVTag_Simple(var, typ, eSegment.DATE_RELEASED)
                SetMKVTag += SetMKVTag_Simple(var, typ, eSegment.TITLE)
                SetMKVTag += SetMKVTag_Simple(var, typ, eSegment.IMDB)
                SetMKVTag += SetMKVTag_Simple(var, typ, eSegment.TMDB)
                SetMKVTag += SetMKVTag_Simple(var, typ, eSegment.SUMMARY)
                SetMKVTag += SetMKVTag_Simple(var, typ, eSegment.LAW_RATING)

            Case eTarget_types.COLLECTION
                SetMKVTag += SetMKVTag_Simple(var, typ, eSegment.TITLE)
                SetMKVTag += SetMKVTag_Simple(var, typ, eSegment.TVDB)
                SetMKVTag += SetMKVTag_Simple(var, typ, eSegment.DATE_RELEASED)
                SetMKVTag += SetMKVTag_Simple(var, typ, eSegment.NETWORK)
                SetMKVTag += SetMKVTag_Simple(var, typ, eSegment.LAW_RATING)
                SetMKVTag += SetMKVTag_Simple(var, typ, eSegment.SUMMARY)
        End Select

        SetMKVTag += "  </Tag>" & vbCrLf
        bolSetMKVTag = False
        Return SetMKVTag
    End Function

    ''' <summary>
    ''' Builds one Simple element named after the segment, e.g. DATE_RELEASED. var must be a
    ''' CSeasonEpisode for Season and Episode and a CMovie for Movies, or the CType cast throws. A
    ''' segment with no Case for the type, such as IMDB for an episode, still gets Name, language
    ''' and default flag but no String.
    ''' </summary>
    Private Function SetMKVTag_Simple(var As Object, typ As eType, Segment As eSegment) As String
        Dim SetMKVTag As String = ""
        SetMKVTag += "    <Simple>" & vbCrLf
        SetMKVTag += SetXml(6, "Name", Segment.ToString.ToUpper, False)
        Select Case typ
            Case eType.Season, eType.Episode
                With CType(var, CSeasonEpisode)
                    Select Case Segment
                        Case eSegment.TITLE : SetMKVTag += SetXml(6, "String", .Titel, False)
                        Case eSegment.TVDB : SetMKVTag += SetXml(6, "String", .IdTvdb, False)
                        Case eSegment.DATE_RELEASED : SetMKVTag += SetXml(6, "String", .Erstaustrahlung, False)
                        Case eSegment.NETWORK : SetMKVTag += SetXml(6, "String", .ProduktionStudio, False)
                        Case eSegment.LAW_RATING : SetMKVTag += SetXml(6, "String", .Fsk, False)
                        Case eSegment.SUMMARY : SetMKVTag += SetXml(6, "String", .Beschreibung, False)
                        Case eSegment.PART_NUMBER
                            ' PART_NUMBER takes the season number at season level and the episode
                            ' number at episode level.
                            If typ = eType.Season Then SetMKVTag += SetXml(6, "String", .Season.ToString, False)
                            If typ = eType.Episode Then SetMKVTag += SetXml(6, "String", .Episode.ToString, False)
                    End Select
                End With

            Case eType.Movies
                With CType(var, CMovie)
                    Select Case Segment
                        Case eSegment.TITLE : SetMKVTag += SetXml(6, "String", .Titel, False)
                        Case eSegment.IMDB : SetMKVTag += SetXml(6, "String", .IdImdb, False)
                        Case eSegment.TMDB : SetMKVTag += SetXml(6, "String", .IdTmdb, False)
                        Case eSegment.DATE_RELEASED : SetMKVTag += SetXml(6, "String", .Jahr.ToString, False)
                        Case eSegment.LAW_RATING : SetMKVTag += SetXml(6, "String", .Fsk, False)
                        Case eSegment.SUMMARY : SetMKVTag += SetXml(6, "String", .Beschreibung, False)
                    End Select
                End With
        End Select
        SetMKVTag += SetXml(6, "TagLanguage", "und", False)
        SetMKVTag += SetXml(6, "DefaultLanguage", "1", False)
        SetMKVTag += "    </Simple>" & vbCrLf
        Return SetMKVTag
    End Function

    Public Enum eType As Integer
        Movies = 0
        Season = 1
        Episode = 2
    End Enum

    ''' <summary>
    ''' The member names are written verbatim as tag names, so renaming one changes the XML.
    ''' </summary>
    Public Enum eSegment
        [TITLE]
        [TVDB]
        [DATE_RELEASED]
        [NETWORK]
        [LAW_RATING]
        [SUMMARY]
        [TMDB]
        [PART_NUMBER]
        [IMDB]
    End Enum

    Public Enum eTarget_types As Integer
        [COLLECTION] = 70
        [SEASON_SEQUEL_VOLUME] = 60
        [MOVIE_EPISODE_CONCERT] = 50
        [PART_SESSION] = 40
        [CHAPTER] = 30
        [SCENE] = 20
        [SHOT] = 10
    End Enum

#End Region

    ''' <summary>
    ''' Nothing happens unless saving images or NFOs is enabled; TaggingSaveTAG alone is not enough.
    ''' </summary>
    Public Sub SetMKVTagFile(strMKVFile As String, MKVTag As cMKVTag)
        If Einst.TaggingSaveImages = False AndAlso Einst.TaggingSaveNFO = False Then Exit Sub

        If Path.GetExtension(strMKVFile).ToLower <> ".mkv" Then Exit Sub
        If File.Exists(Path.Combine(Einst.MKVToolNixPath, "MKVPropEdit.exe")) = False Then Exit Sub

        Dim boolTagWritten As Boolean = False
        Dim boolFilesWritten As Boolean = False

        Dim _sTyp As String = Stat.Typ
        Stat.Typ = "TAGGING"

        ' Attachments are listed before any change, so their ids and names describe the file as it
        ' was.
        Dim Files_ID As List(Of String) = SetMKVTag_Identify(strMKVFile)

        Dim dt_FileCreationTime As Date = File.GetCreationTime(strMKVFile)
        Dim dt_FileLastAccessTime As Date = File.GetLastAccessTime(strMKVFile)
        Dim dt_FileLastWriteTime As Date = File.GetLastWriteTime(strMKVFile)

        Dim MKVPropTag As String = ""

        ' A movie fragment replaces a season and episode pair; a season or an episode alone gives
        ' no tag document, and the file is left untouched.
        If MKVTag.Season <> "" AndAlso MKVTag.Episode <> "" Then MKVPropTag = MKVTag.Season & vbCrLf & MKVTag.Episode
        If MKVTag.Movie <> "" Then MKVPropTag = MKVTag.Movie

        If MKVPropTag = "" Then Stat.Typ = _sTyp : Exit Sub

        MKVPropTag = "<?xml version=""1.0""?>" & vbCrLf & "<!-- <!DOCTYPE Tags SYSTEM ""matroskatags.dtd""> -->" & vbCrLf & "<Tags>" & vbCrLf & MKVPropTag & "</Tags>"
        ' The last three characters are replaced, so "Show.MKV" gets "Show.xml" beside it; an
        ' existing file of that name is overwritten.
        Dim strTagFile As String = strMKVFile.Substring(0, strMKVFile.Length - 3) & "xml"
        My.Computer.FileSystem.WriteAllText(strTagFile, MKVPropTag, False, System.Text.Encoding.UTF8)

        Dim strExtension As String
        If SCli.Tag_Remove = False Then
            ' Each entry looks like "\cover.jpg|12345", so the part before the pipe is a
            ' lower-case name with a leading backslash. Unless Tag_Refresh is "all" or names that
            ' kind, every queued file whose path contains that name is dropped, so an attachment
            ' already present is not added again.
            For Each strAttFile As String In Files_ID
                strAttFile = strAttFile.Split("|"c)(0).ToLower
                Select Case Path.GetExtension(strAttFile).ToLower
                    Case ".nfo"
                        If SCli.Tag_Refresh = "all" Or SCli.Tag_Refresh = "nfo" Then
                        Else
                            RemoveListOf(MKVTag.Files_Season, strAttFile)
                            RemoveListOf(MKVTag.Files_Episode, strAttFile)
                            RemoveListOf(MKVTag.Files_Movie, strAttFile)
                        End If
                    Case ".png", ".jpg", ".jpeg"
                        If SCli.Tag_Refresh = "all" Or SCli.Tag_Refresh = "images" Then
                        Else
                            RemoveListOf(MKVTag.Files_Season, strAttFile)
                            RemoveListOf(MKVTag.Files_Episode, strAttFile)
                            RemoveListOf(MKVTag.Files_Movie, strAttFile)
                        End If
                End Select
            Next
        End If

        Dim strCMD As String = """" & strMKVFile & """"
        ' Passes one --delete-attachment per Files_ID entry, numbered 1 up to its count, and marks
        ' the file as changed so tags and dates are handled below.
        If SCli.Tag_Remove = True Then
            Stat.ToDo = "REMOVE IMAGES & NFO"
            Status("Remove MKV-Tags...", True)
            For i As Integer = 1 To Files_ID.Count
                strCMD &= " --delete-attachment " & i.ToString
            Next
            SetMKVTag_Process(Path.Combine(Einst.MKVToolNixPath, "MKVPropEdit.exe"), strCMD)
            SetMKVTag_Process(Path.Combine(Einst.MKVToolNixPath, "MKVPropEdit.exe"), strCMD) ' just double act to be sure
            boolFilesWritten = True
        End If

        Stat.ToDo = "WRITE IMAGES & NFO"

        ' For season files only TaggingSaveImages is checked, so every listed file is attached
        ' whatever its extension; with it off, the command holds the file name alone and still
        ' runs.
        If MKVTag.Files_Season.Count > 0 Then
            If boolTagWritten = False Then Status("Write MKV-Tags...", True) : boolTagWritten = True
            strCMD = """" & strMKVFile & """"
            For Each strAttFile As String In MKVTag.Files_Season
                If Einst.TaggingSaveImages = True Then strCMD &= " --add-attachment """ & strAttFile & """"
            Next
            SetMKVTag_Process(Path.Combine(Einst.MKVToolNixPath, "MKVPropEdit.exe"), strCMD)
            SetMKVTag_Process(Path.Combine(Einst.MKVToolNixPath, "MKVPropEdit.exe"), strCMD) ' just double act to be sure
            boolFilesWritten = True
        End If

        ' .nfo files follow TaggingSaveNFO, images follow TaggingSaveImages, and other extensions
        ' are left out.
        If MKVTag.Files_Episode.Count > 0 Then
            If boolTagWritten = False Then Status("Write MKV-Tags...", True) : boolTagWritten = True
            strCMD = """" & strMKVFile & """"
            For Each strAttFile As String In MKVTag.Files_Episode
                strExtension = Path.GetExtension(strAttFile).ToLower
                Select Case strExtension
                    Case ".nfo"
                        If Einst.TaggingSaveNFO = True Then strCMD &= " --add-attachment """ & strAttFile & """"
                    Case ".png", ".jpg", ".jpeg"
                        If Einst.TaggingSaveImages = True Then strCMD &= " --add-attachment """ & strAttFile & """"
                    Case Else
                End Select
            Next
            SetMKVTag_Process(Path.Combine(Einst.MKVToolNixPath, "MKVPropEdit.exe"), strCMD)
            SetMKVTag_Process(Path.Combine(Einst.MKVToolNixPath, "MKVPropEdit.exe"), strCMD) ' just double act to be sure
            boolFilesWritten = True
        End If

        If MKVTag.Files_Movie.Count > 0 Then
            If boolTagWritten = False Then Status("Write MKV-Tags...", True) : boolTagWritten = True
            strCMD = """" & strMKVFile & """"
            For Each strAttFile As String In MKVTag.Files_Movie
                strExtension = Path.GetExtension(strAttFile).ToLower
                Select Case strExtension
                    Case ".nfo"
                        If Einst.TaggingSaveNFO = True Then strCMD &= " --add-attachment """ & strAttFile & """"
                    Case ".png", ".jpg", ".jpeg"
                        If Einst.TaggingSaveImages = True Then strCMD &= " --add-attachment """ & strAttFile & """"
                    Case Else
                End Select
            Next
            SetMKVTag_Process(Path.Combine(Einst.MKVToolNixPath, "MKVPropEdit.exe"), strCMD)
            SetMKVTag_Process(Path.Combine(Einst.MKVToolNixPath, "MKVPropEdit.exe"), strCMD) ' just double act to be sure
            boolFilesWritten = True
        End If

        ' The sidecar XML becomes the file's global tags, but only after a removal or attachment
        ' step has set boolFilesWritten.
        If boolFilesWritten = True And Einst.TaggingSaveTAG = True Then
            If boolTagWritten = False Then Status("Write MKV-Tags...", True) : boolTagWritten = True
            SetMKVTag_Process(Path.Combine(Einst.MKVToolNixPath, "MKVPropEdit.exe"), """" & strMKVFile & """ --tags global:""" & strTagFile & """")
            SetMKVTag_Process(Path.Combine(Einst.MKVToolNixPath, "MKVPropEdit.exe"), """" & strMKVFile & """ --tags global:""" & strTagFile & """") ' just double act to be sure
        End If

        ' Any failure while writing back the captured dates is caught and ignored.
        If boolFilesWritten = True And Einst.TaggingKeepFileDate = True Then
            Threading.Thread.Sleep(100)
            Try
                File.SetCreationTime(strMKVFile, dt_FileCreationTime)
                File.SetLastAccessTime(strMKVFile, dt_FileLastAccessTime)
                File.SetLastWriteTime(strMKVFile, dt_FileLastWriteTime)
            Catch ex As Exception
            End Try
        End If

        ' The sidecar is deleted on every path past the empty-tag check, whether or not it was
        ' applied.
        File.Delete(strTagFile)

        Stat.Typ = _sTyp

    End Sub

    ''' <summary>
    ''' Removes every item whose lower-cased text contains strRemove, which must already be lower
    ''' case. The work is done on a copy because For Each forbids changing the list it walks, and
    ''' the copy then refills the same list object.
    ''' </summary>
    Private Sub RemoveListOf(ByRef lo As List(Of String), strRemove As String)
        Dim lo_temp As New List(Of String)
        lo_temp.AddRange(lo)
        For Each lo_item As String In lo
            If lo_item.ToLower.Contains(strRemove) Then
                lo_temp.Remove(lo_item)
            End If
        Next
        lo.Clear()
        lo.AddRange(lo_temp)
    End Sub

    ''' <summary>
    ''' Runs a program hidden and polls HasExited every millisecond until it ends; its output and
    ''' exit code are not read.
    ''' </summary>
    Private Sub SetMKVTag_Process(strFilename As String, strAttachment As String)
        Dim Process As New Process
        Process.StartInfo.FileName = strFilename
        Process.StartInfo.Arguments = strAttachment
        Process.StartInfo.CreateNoWindow = True
        Process.StartInfo.WindowStyle = ProcessWindowStyle.Hidden
        Process.Start()
        Do
            Threading.Thread.Sleep(1)
        Loop While Process.HasExited = False
        Process.Close()
    End Sub

    ''' <summary>
    ''' The English UI language keeps the phrases parsed below fixed. An empty list is returned for
    ''' other extensions, a missing mkvmerge or a process that fails to start.
    ''' </summary>
    Public Function SetMKVTag_Identify(strMKVFile As String) As List(Of String)
        Dim strReturn As New List(Of String)
        If Path.GetExtension(strMKVFile).ToLower <> ".mkv" Then Return strReturn
        If File.Exists(Path.Combine(Einst.MKVToolNixPath, "MKVmerge.exe")) = False Then Return strReturn

        Dim Process As New Process
        Process.StartInfo.UseShellExecute = False
        Process.StartInfo.RedirectStandardOutput = True
        Process.StartInfo.RedirectStandardError = True
        Process.StartInfo.StandardOutputEncoding = System.Text.Encoding.UTF8
        Process.StartInfo.StandardErrorEncoding = System.Text.Encoding.UTF8
        Process.StartInfo.CreateNoWindow = True

        Process.StartInfo.FileName = Path.Combine(Einst.MKVToolNixPath, "MKVmerge.exe")

        Process.StartInfo.Arguments = "--identify --ui-language en """ & strMKVFile & """"
        Try
            Process.Start()
        Catch ex As Exception
            Return strReturn
        End Try

        ' Output is read to the end before WaitForExit, so a full pipe buffer cannot stall the
        ' child while this waits.
        Dim strOutput As String = Process.StandardOutput.ReadToEnd()
        Process.WaitForExit()
        Process.Close()
        ' Lines are lower-cased, so the returned names are lower case.
        Dim s As String() = strOutput.Replace(vbCr, "").ToLower.Split(vbLf(0))
        For Each l As String In s
            Select Case True
                ' "attachment id 1: type 'image/jpeg', size 12345 bytes, file name 'cover.jpg'" is
                ' cut after ", size " to "12345", then after ", file name '" up to the next quote
                ' to "cover.jpg", and stored as "\cover.jpg|12345".
                Case l.ToLower.StartsWith("attachment id")
                    Dim size As Integer = 0
                    l = l.Substring(l.IndexOf(", size ") + 7)
                    size = CInt(l.Substring(0, l.IndexOf(" ")).Trim)
                    l = l.Substring(l.IndexOf(", file name '") + 13)
                    l = l.Substring(0, l.IndexOf("'"))
                    strReturn.Add("\" & l & "|" & size.ToString)
                Case l.ToLower.StartsWith("global tags")
                    ' Kept whole with no pipe, so SetMKVTagFile treats the entire line as a name,
                    ' and it adds to the count used for deletion.
                    strReturn.Add(l)
            End Select
        Next
        Return strReturn
    End Function

End Module
