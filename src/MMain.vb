' Runs a console tool that scans a folder of movies or TV episodes, fetches their details and
' artwork over HTTP, and writes .nfo XML files. Main parses the command line into SCli, loads
' settings from an ini file next to the executable into Einst, applies the refresh mode to
' doRefresh, and then hands the folder to GetMovies or GetSeries. Those scans share the helpers
' here to download files, build and write XML text, read XML back into DataSets and report
' progress through Status. Settings must be loaded before the refresh mode is applied, and
' SCli.ToolBox must hold a Boolean string before Status first runs.
Imports System.Collections.ObjectModel
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports Newtonsoft.Json

Module MMain

    ''' <summary>
    ''' Timeout applied to every download made through Download, in seconds; Download converts it to
    ''' milliseconds.
    ''' </summary>
    Private Const IntTimeoutSec As Integer = 30
    ''' <summary>
    ''' Arguments are captured once, when the module is first used; GetCli searches this collection.
    ''' </summary>
    Private ReadOnly Cli As ReadOnlyCollection(Of String) = My.Application.CommandLineArgs
    ''' <summary>
    ''' The settings file sits beside the executable, so settings follow the install rather than the
    ''' working directory.
    ''' </summary>
    Private ReadOnly strIniFile As String = Path.Combine(My.Application.Info.DirectoryPath, "nfo4MPv2.ini")
    ''' <summary>
    ''' Set only when a scan starts; Status measures elapsed time from it in toolbox mode.
    ''' </summary>
    Private dtStartTime As Date
    ''' <summary>
    ''' Public settings shared with the scanning code; filled by Einstellungen_lesen and then
    ''' adjusted in Main.
    ''' </summary>
    Public ReadOnly Einst As New Einstellungen

#Region "API"

    ''' <summary>
    ''' Reads one key from an ini file into a caller-sized buffer; used only through IniGetValue.
    ''' </summary>
    <System.Runtime.InteropServices.DllImport("kernel32.dll", EntryPoint:="GetPrivateProfileString", SetLastError:=True, BestFitMapping:=False, ThrowOnUnmappableChar:=True)> _
    Private Function GetPrivateProfileString(ByVal lpAppName As String, ByVal lpKeyName As String, ByVal lpDefault As String, ByVal lpReturnedString As StringBuilder, ByVal nSize As Integer, ByVal lpFileName As String) As Integer
    End Function

    ''' <summary>
    ''' Writes one key to an ini file, creating the file, section or key as needed; used only
    ''' through IniSetValue.
    ''' </summary>
    <System.Runtime.InteropServices.DllImport("kernel32.dll", EntryPoint:="WritePrivateProfileString", SetLastError:=True, BestFitMapping:=False, ThrowOnUnmappableChar:=True)> _
    Private Function WritePrivateProfileString(ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpString As String, ByVal lpFileName As String) As Integer
    End Function

#End Region ' API

#Region "Commandline"

    ''' <summary>
    ''' Holds the raw option values taken from the command line; every field stays a string and is
    ''' parsed where it is used.
    ''' </summary>
    Public Structure StructCli
        Dim Type As String
        Dim Folder As String
        Dim Refresh As String
        Dim ToolBox As String
        Dim Tag_Remove As Boolean
        Dim Tag_Refresh As String
    End Structure

    Public SCli As New StructCli

#End Region ' Commandline

#Region "Status"

    ''' <summary>
    ''' Shared progress state that the scans update and Status renders.
    ''' </summary>
    Public Stat As New cStatus

#End Region ' Status

    ''' <summary>
    ''' Refresh flags that make DownloadImage and Schreibe_NFO replace existing files instead of
    ''' keeping them.
    ''' </summary>
    Public doRefresh As New cRefresh

    <STAThread>
    Public Sub Main()

        ' Fehlerbehandlung
        AddHandler AppDomain.CurrentDomain.UnhandledException, AddressOf MError.Fehlerbehandlung

        ' Stays True unless a known type runs against an existing folder, so any other input ends
        ' with the usage text.
        Dim bolShowHelp As Boolean = True

        GetCli("--Type:", SCli.Type)
        GetCli("--Folder:", SCli.Folder)
        GetCli("--Refresh:", SCli.Refresh)
        GetCli("--ToolBox:", SCli.ToolBox)
        ' Status converts ToolBox with CBool, which throws on an empty string, so a missing option
        ' must become "False" before the first Status call below.
        If SCli.ToolBox = "" Then
            SCli.ToolBox = "False"
        End If

        Status(My.Application.Info.Title & " v" & GetVersion(True) & ", " & My.Application.Info.Copyright)

        ' Settings are read before the refresh mode is applied, because the refresh cases below
        ' override Download_Images from the ini file.
        Einstellungen_lesen()

        ' "all" refreshes both images and .nfo files; "images" only images. Both force image
        ' downloads on, since a refresh without downloading would only delete files. Any other
        ' value leaves everything as read.
        Select Case SCli.Refresh.ToLower
            Case "all"
                doRefresh.Images = True
                doRefresh.NFO = True
                Einst.Download_Images = True
            Case "images"
                doRefresh.Images = True
                Einst.Download_Images = True
            Case "nfo"
                doRefresh.NFO = True
        End Select

        ' An empty language falls back to English; the value is then lowercased, so "DE" becomes
        ' "de".
        If Einst.Language = "" Then
            Einst.Language = "en"
        End If
        Einst.Language = Einst.Language.ToLower

        If Einst.RenameFiles = True Then
            ' Unlike Rename_Movie, whose default holds a backslash, the TV-show pattern may not
            ' contain one; End stops the process at once, without the usage text.
            If Einst.RenameTvShow.IndexOf("\", StringComparison.Ordinal) > -1 Then
                Status("Der Parameter 'Rename_TVShow' in der Einstellungsdatei darf keinen")
                Status("Backslash (\) beinhalten.")
                End
            End If
        End If

        ' A missing or nonexistent folder skips both scans and leads to the usage text.
        If SCli.Folder <> "" AndAlso Directory.Exists(SCli.Folder) Then

            ' Starting the clock here makes the elapsed and projected times in toolbox output
            ' cover only the scan.
            dtStartTime = Now

            Select Case SCli.Type.ToLower
                Case "tmdb"
                    Stat.Typ = "TMDB"
                    GetMovies(SCli.Folder, Einst.Language)
                    bolShowHelp = False

                Case "tvdb"
                    Stat.Typ = "TVDB"

                    ' The missing-episodes export file from an earlier run is removed before the
                    ' series scan begins.
                    If File.Exists(Einst.File_MissingEpisode_Exportfile) Then
                        File.Delete(Einst.File_MissingEpisode_Exportfile)
                    End If

                    GetSeries(SCli.Folder, Einst.Language, Einst.UseIMDB)
                    bolShowHelp = False
            End Select

        End If

        If bolShowHelp Then
            Status("")
            Status("Dieses Programm erzeugt .nfo-Dateien aus Filmen und TV-Serien. Die Informationen")
            Status("werden über die Webseiten The Movie Database, TheTVDB und IMDB ermittelt.")
            Status("")
            Status("Folgende Parameter sind nötig:")
            Status("--Type:[TMDB|TVDB]  Gibt an welche Webseite zum Auslesen benutzt werden soll.")
            Status("--Folder:           Gibt den Ordner an welcher durchsucht werden soll.")
            Status("")
        End If

    End Sub

#Region "Useful Functions"


    ''' <summary>
    ''' Matches the option prefix ignoring case; the first matching argument wins and its remainder
    ''' is trimmed, so "--folder: D:\Movies " gives "D:\Movies". The value is reset to "" first, so
    ''' an absent option leaves "".
    ''' </summary>
    Private Function GetCli(ByVal strFind As String, ByRef strValue As String) As Boolean
        strValue = ""
        For Each strCli As String In Cli.Where(Function(strCli1) strCli1.ToLower.StartsWith(strFind.ToLower))
            strValue = strCli.Substring(strFind.Length).Trim
            Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' The build number counts days since 01.01.2000, and the third version part is that date's day
    ''' of the year. Build 31 gives the date 01.02.2000 and day 31, so version 1.2 reads "1.2.31
    ''' (01.02.2000)".
    ''' </summary>
    Private Function GetVersion(Optional withDate As Boolean = True) As String
        Dim appVersionDate = Format(DateAdd(DateInterval.Day, My.Application.Info.Version.Build, CDate("01.01.2000")), "dd.MM.yyyy")
        Dim appDayOfYear = DateDiff(DateInterval.Day, CDate("01.01." & Year(CDate(appVersionDate))), CDate(appVersionDate), FirstDayOfWeek.Sunday).ToString

        If withDate = True Then
            Return My.Application.Info.Version.Major & "." & My.Application.Info.Version.Minor & "." & appDayOfYear & " (" & appVersionDate & ")"
        Else
            Return My.Application.Info.Version.Major & "." & My.Application.Info.Version.Minor & "." & appDayOfYear
        End If
    End Function

    ''' <summary>
    ''' GetTempFileName creates an empty file, and Download ignores failures, so a failed request
    ''' returns "" rather than throwing; the temporary file is deleted in every case.
    ''' </summary>
    Public Function WebRequest2(ByVal strUrl As String) As String

        Dim strData As String = ""

        Dim tempFile As String = Path.GetTempFileName
        Download(strUrl, tempFile)
        If File.Exists(tempFile) Then
            strData = My.Computer.FileSystem.ReadAllText(tempFile)
        End If
        File.Delete(tempFile)

        Return strData
    End Function

    Public Sub Download(ByVal strUrl As String, ByVal strFile As String)
        Try
            ' Times out after IntTimeoutSec seconds and overwrites an existing file. Failures are
            ' ignored, so callers see a missing or unchanged file.
            My.Computer.Network.DownloadFile(strUrl, strFile, "", "", False, IntTimeoutSec * 1000, True)
        Catch ex As Exception
        End Try
    End Sub

    Public Sub DownloadImage(ByVal strWeb As String, ByVal strFile As String)

        ' With no URL, or with downloads disabled, nothing is fetched and any existing file stays
        ' untouched.
        If strWeb = "" OrElse Not Einst.Download_Images Then
            Exit Sub
        End If

        ' In image-refresh mode an existing file is removed so it is fetched again; if deletion
        ' fails, the next check keeps the old file.
        If File.Exists(strFile) AndAlso doRefresh.Images Then
            Try
                File.Delete(strFile)
            Catch ex As Exception
            End Try
        End If

        ' Without a refresh an existing file is kept, so repeated runs only fetch what is missing.
        If File.Exists(strFile) Then
            Exit Sub
        End If

        Status("Downloading: " & Path.GetFileNameWithoutExtension(strFile))
        Download(strWeb, strFile)

        ' Only .jpg, .jpeg and .png files are resized; other types stay as downloaded. A failed
        ' download leaves no file to resize.
        If Einst.ImageResize AndAlso File.Exists(strFile) Then
            Select Case Path.GetExtension(strFile).ToLower
                Case ".jpg", ".jpeg"
                    ' ResizeImage disposes the image it is given, which releases the lock
                    ' Image.FromFile holds on the file, so the result can be saved over the same
                    ' path.
                    Using imgResized As Image = ResizeImage(Image.FromFile(strFile), New Size(Einst.ImageResizeWidth, Einst.ImageResizeHeight))
                        SaveJpgWithCompressionSetting(imgResized, strFile, Einst.ImageResizeQuality)
                    End Using
                Case ".png"
                    Using imgResized As Image = ResizeImage(Image.FromFile(strFile), New Size(Einst.ImageResizeWidth, Einst.ImageResizeHeight))
                        imgResized.Save(strFile, Imaging.ImageFormat.Png)
                    End Using
                Case Else
            End Select
        End If

    End Sub

    ''' <summary>
    ''' Each comma- or pipe-separated part becomes its own element at indent 2; Nothing yields "".
    ''' </summary>
    Public Function Split4Xml(ByVal strTree As String, ByVal objValues As Object) As String
        Dim strXml As String = ""

        If Not IsNothing(objValues) Then
            ' Commas split here and pipes split inside SetXml. With tree "genre" the value
            ' "Action, Drama|War" yields three lines: "  <genre>Action</genre>", "
            ' <genre>Drama</genre>" and "  <genre>War</genre>".
            Dim strSplit() As String = objValues.ToString.Split(","c)
            For Each strSplitSingle As String In strSplit
                strXml &= SetXml(2, strTree, strSplitSingle.Trim, True)
            Next
        End If

        Return strXml

    End Function

    Public Function JSon2Xml(ByVal strText As String) As String

        ' An empty response converts to an empty string instead of reaching the JSON parser.
        If strText = "" Then
            Return ""
        End If

        ' Wrapping the text as the value of one property named objects gives the converter a
        ' single property to use as the root element; {"a":1} becomes
        ' "<objects><a>1</a></objects>".
        strText = "{objects: " & strText & "}"

        Return JsonConvert.DeserializeXmlNode(strText).InnerXml

    End Function

    Public Function SetXml(ByVal intPos As Integer, ByVal strTree As String, ByVal strValue As String, Optional ByVal bolSplit As Boolean = False) As String
        Dim strReturn As String = ""

        ' Nothing, empty and whitespace-only values produce no element at all, so callers can
        ' append the result unconditionally.
        If IsNothing(strValue) Then
            Return strReturn
        End If

        If strValue.Trim = "" Then
            Return strReturn
        End If

        ' Tag names are lowercased for .nfo output; while an MKV tag is being built, the caller's
        ' casing is kept.
        If Not mFile_MKV_Tags.bolSetMKVTag Then
            strTree = strTree.ToLower
        End If

        ' Trailing pipes are dropped so split mode yields no trailing empty part, and any HTML in
        ' web text is removed before it is wrapped.
        strValue = strValue.TrimEnd("|"c)
        strValue = StripTags(strValue)

        If bolSplit Then
            For Each strTemp As String In strValue.Split("|"c)
                If strTemp <> "" Then
                    ' Each non-empty part becomes its own line; SetXml(4, "Title", "Heat") in
                    ' plain mode gives four spaces, "<title>Heat</title>" and a line break.
                    strReturn &= Space(intPos) & "<" & strTree & ">" & strTemp.Trim & "</" & strTree & ">" & vbNewLine
                End If
            Next
        Else
            strReturn &= Space(intPos) & "<" & strTree & ">" & strValue & "</" & strTree & ">" & vbNewLine
        End If

        Return strReturn

    End Function

    Public Sub Schreibe_NFO(ByVal strFile As String, ByVal strText As String)
        ' Same rule as DownloadImage: an .nfo refresh deletes the old file, otherwise an existing
        ' file is left alone and nothing is written.
        If File.Exists(strFile) AndAlso doRefresh.NFO Then
            Try
                File.Delete(strFile)
            Catch ex As Exception
            End Try
        End If

        If Not File.Exists(strFile) Then
            Dim strChain As String

            ' The header declares UTF-8, and the bytes below are encoded as UTF-8 to match. The
            ' comment line records the write time and program version.
            strChain = "<?xml version=""1.0"" encoding=""UTF-8"" standalone=""yes""?>" & vbNewLine
            strChain &= "<!-- created on " & Format(Now, "yyyy-MM-dd HH:mm:ss") & " - " & My.Application.Info.Title & " v" & GetVersion(True) & " -->" & vbNewLine
            strChain &= strText

            ' GetBytes emits no byte-order mark, so the file starts directly with the XML
            ' declaration.
            Dim encoding = New UTF8Encoding()
            Dim bytes = encoding.GetBytes(strChain)

            My.Computer.FileSystem.WriteAllBytes(strFile, bytes, False)

        End If
    End Sub

    Public Function StripTags(ByVal html As String) As String
        ' The lazy pattern removes each bracketed tag separately: "<b>Heat</b> 1995" becomes "Heat
        ' 1995". A "<" with no closing ">" stays.
        Return Regex.Replace(html, "<.*?>", "")
    End Function

    ''' <summary>
    ''' The runtime read from the media file wins; the web value is used only when the media runtime
    ''' is 0. SetRuntime("120", 0) gives "120", SetRuntime("120", 95) gives "95", and
    ''' SetRuntime("0", 0) gives "".
    ''' </summary>
    Public Function SetRuntime(ByVal webRuntime As String, ByVal mediaRuntime As Integer) As String
        Dim strRuntime As String = mediaRuntime.ToString
        If strRuntime = "0" Or strRuntime = "" Then
            strRuntime = webRuntime
        End If
        If strRuntime = "0" Then strRuntime = ""
        Return strRuntime
    End Function

    Public Function FindDate(ByVal strChain As String) As String

        Dim strDate As String = ""

        ' Tries ever shorter tails of the text and returns the first one IsDate accepts, so the
        ' date must run to the end of the string. Which formats count as dates depends on the
        ' current culture. A tail with a leading space may already parse, so the result is
        ' trimmed. Empty text, or text with no date, gives "".
        For i As Integer = 0 To strChain.Length - 1
            If IsDate(strChain.Substring(i)) Then
                strDate = strChain.Substring(i).Trim
                Exit For
            End If
        Next

        Return strDate

    End Function

    Public Function CheckFileFolder(ByVal strFileFolder As String) As String

        ' Builds one character class from every character that is invalid in a file name or path,
        ' escaped for the regex. On Windows "Mission: Impossible" becomes "Mission Impossible".
        ' Backslashes are removed too, so this cleans single names, not whole paths.
        Dim rgx As New Regex(String.Format("[{0}]", Regex.Escape(New String(Path.GetInvalidFileNameChars()) & New String(Path.GetInvalidPathChars()))))

        Return rgx.Replace(strFileFolder, "").Trim()

    End Function

    Public Sub Status(ByVal strText As String, Optional ByVal NewLine As Boolean = True)
        ' Stores the text in the shared status, then renders it with the current job type, step
        ' and percentage.
        Stat.Text = strText
        Status(NewLine)
    End Sub

    Public Sub Status(Optional ByVal NewLine As Boolean = True)

        Dim strTextAll As String = ""

        ' Toolbox mode writes one machine-readable line per call; otherwise the console line is
        ' redrawn in place for a person to read.
        Select Case CBool(SCli.ToolBox)

            Case True

                Dim dtSpan As Long = DateDiff(DateInterval.Second, dtStartTime, Now)
                Dim alItems As New ArrayList
                alItems.Add(Stat.Typ & " - " & Stat.ToDo)
                alItems.Add(Path.GetFileNameWithoutExtension(Stat.File))
                ' Items are type and step, file name without extension, percentage, elapsed time
                ' and projected total time, joined by pipes after a leading "#". The trailing
                ' empty item ends the line with a pipe.
                alItems.Add(Format(Stat.Percent, "#00.00"))
                alItems.Add(FormatSeconds(dtSpan, "HH:mm:ss"))
                ' Projected total time is elapsed time scaled up to 100 percent: 60 seconds at 25
                ' percent gives 240 seconds, "00:04:00". If the division yields a value FromOADate
                ' rejects, FormatSeconds returns "".
                alItems.Add(FormatSeconds(dtSpan / Stat.Percent * 100, "HH:mm:ss"))
                alItems.Add("")
                strTextAll = "#|" & String.Join("|", alItems.ToArray())
                Console.WriteLine(strTextAll)

            Case Else

                ' With no job state set, as during startup and the usage text, only the bare
                ' message is shown.
                If Stat.Typ = "" AndAlso Stat.ToDo = "" AndAlso Stat.Percent = 0 Then
                    strTextAll = Stat.Text
                Else
                    ' The invariant "p" format prints 0.25 as "25.00 %", whatever the system
                    ' culture.
                    strTextAll = Stat.Typ & " [" & Stat.ToDo & "] [" & (Stat.Percent / 100).ToString("p", Globalization.CultureInfo.InvariantCulture) & "] : " & Stat.Text
                End If

                Dim top As Integer = Console.CursorTop

                ' Eighty spaces first blank the row, so a shorter message does not leave the tail
                ' of the previous one.
                Console.SetCursorPosition(0, top)
                Console.WriteLine(Space(80))

                Console.SetCursorPosition(0, top)
                Console.WriteLine(strTextAll)

                ' When no new line is wanted, the cursor returns to the start of the same row, so
                ' the next Status call overwrites it as a progress line.
                If NewLine = False Then
                    Console.SetCursorPosition(0, top)
                    Console.CursorVisible = False
                Else
                    Console.CursorVisible = True
                End If
        End Select

    End Sub

#End Region ' Useful Functions

#Region "Helper"

    Private Function CountWords(ByVal strText As String, ByVal strWord As String) As Integer
        ' z.B.: CountWords("Das ist ein Satz", "ist")
        Dim regex As New Regex(strWord)
        Return regex.Matches(strText).Count()
    End Function
    ''' <summary>
    ''' Returns a word-match score from 0 to 100 comparing two titles, after dropping punctuation,
    ''' ignoring case and splitting on single spaces.
    ''' </summary>
    Public Function Vergleichen(ByVal string1 As String, ByVal string2 As String) As Double
        Dim ungueltig As Integer = 0
        Dim prozentANG As Double = 0
        Dim wortANG As Integer = 0

        string1 = Regex.Replace(string1, "[^\s\w]", "")
        string2 = Regex.Replace(string2, "[^\s\w]", "")
        Dim angebot() As String
        Dim suchwort() As String
        angebot = Split(string1.Trim.ToUpper, " ")
        suchwort = Split(string2.Trim.ToUpper, " ")


        ' Counts each word of the first string that equals any word of the second; empty parts
        ' from doubled spaces are counted as invalid instead. Punctuation removal above leaves
        ' Like with no wildcard characters.
        For i As Integer = 0 To angebot.Length - 1
            If angebot(i) <> "" Then
                For j As Integer = 0 To suchwort.Length - 1
                    If suchwort(j) <> "" AndAlso angebot(i) Like suchwort(j) Then
                        wortANG += 1
                        Exit For
                    End If
                Next
            Else
                ungueltig += 1
            End If

        Next

        For i As Integer = 0 To suchwort.Length - 1
            If suchwort(i) = "" Then ungueltig += 1
        Next
        ' The match count is divided by the longer word list, less the empty parts of both lists.
        ' "Matrix Reloaded" against "Matrix" gives 1 match of 2 words, 50.
        If angebot.Length >= suchwort.Length Then
            If angebot.Length - ungueltig > 0 Then prozentANG = (wortANG * 100) / (angebot.Length - ungueltig)
        Else
            If suchwort.Length - ungueltig > 0 Then prozentANG = (wortANG * 100) / (suchwort.Length - ungueltig)
        End If


        ' A title that starts with the other title is raised to at least 75; "Matrix Reloaded"
        ' against "Matrix" ends at 75 rather than 50.
        If prozentANG < 75 Then
            If string2.ToLower.StartsWith(string1.ToLower) Then
                prozentANG = 75
            End If
        End If
        If prozentANG < 75 Then
            If string1.ToLower.StartsWith(string2.ToLower) Then
                prozentANG = 75
            End If
        End If

        Return prozentANG
    End Function

    ' Searchfolder
    Public Function IgnoreFolder(ByVal strDir As String) As Boolean
        ' Any path component that starts with a dot is ignored, hidden folders as well as "." or
        ' ".." in a relative path.
        Dim strParts As String() = strDir.Split(Path.DirectorySeparatorChar)

        If strParts.Any(Function(strPart) strPart.StartsWith(".")) Then
            Return True
        End If
        ' Entries match as substrings after a path separator, ignoring case, so "metadata" also
        ' ignores "/metadata2". An empty entry, e.g. after a trailing semicolon, matches every path
        ' that contains a separator.
        If Einst.FolderIgnore.Split(";"c).Any(Function(strPart) strDir.ToLower.Contains(Path.DirectorySeparatorChar & strPart.ToLower)) Then
            Return True
        End If

        Return False
    End Function

    Private Function FormatSeconds(ByVal nSeconds As Double, Optional ByVal sFormat As String = "HH:mm:ss") As String
        Dim sResult As String

        Try
            ' Seconds become a fraction of a day and are formatted as a time of day, so values
            ' wrap at 24 hours: 90000 seconds gives "01:00:00". Values FromOADate rejects give "".
            sResult = Date.FromOADate(nSeconds * (1.0 / (60 * 60 * 24))).ToString(sFormat)
        Catch ex As Exception
            sResult = ""
        End Try

        Return sResult
    End Function

#End Region

#Region "Dataset"


    ''' <summary>
    ''' Returns Nothing for empty input or for text ReadXml cannot parse; the temporary file is
    ''' deleted either way.
    ''' </summary>
    Public Function Xml2Ds(ByVal strXml As String) As DataSet

        If strXml = "" Then
            Return Nothing
        End If

        Dim strTempFile As String = IO.Path.GetTempFileName
        ' XML allows only one root element, so a file holding several episodes is wrapped in a
        ' multiepisode element from the first episodedetails tag onward; anything before it, such
        ' as the declaration, stays outside the wrapper.
        If CountWords(strXml, "<episodedetails>") > 1 Then
            strXml = strXml.Substring(0, strXml.IndexOf("<episodedetails>", StringComparison.Ordinal)) & "<multiepisode>" & vbNewLine & strXml.Substring(strXml.IndexOf("<episodedetails>", StringComparison.Ordinal)) & "</multiepisode>"
        End If
        ' A bare " & " is not well-formed XML; it is replaced with an entity reference so ReadXml
        ' can parse the text.
        strXml = strXml.Replace(" & ", " &amp;amp; ")
        ' The file is written in the encoding the text mentions, so the bytes match the XML
        ' declaration ReadXml will read. The check is a case-sensitive search of the whole text.
        Select Case True
            Case strXml.Contains("UTF-16")
                My.Computer.FileSystem.WriteAllText(strTempFile, strXml, False, Encoding.Unicode)
            Case strXml.Contains("UTF-8")
                My.Computer.FileSystem.WriteAllText(strTempFile, strXml, False, Encoding.UTF8)
            Case Else
                My.Computer.FileSystem.WriteAllText(strTempFile, strXml, False)
        End Select

        Dim dataset As New DataSet("DataSet")

        Try
            dataset.ReadXml(strTempFile)
        Catch ex As Exception
            dataset = Nothing
        End Try

        File.Delete(strTempFile)

        Return dataset
    End Function

    ''' <summary>
    ''' False for a missing DataSet, a missing table, a missing column or a table without rows. An
    ''' empty column name checks only the table and its rows.
    ''' </summary>
    Public Function DsCheck(ByVal ds As DataSet, ByVal strTable As String, ByVal strColumn As String) As Boolean
        If IsNothing(ds) Then Return False
        If Not ds.Tables.Contains(strTable) Then Return False
        If Not strColumn = "" Then
            If Not ds.Tables(strTable).Columns.Contains(strColumn) Then Return False
        End If
        If ds.Tables(strTable).Rows.Count = 0 Then Return False
        Return True
    End Function

    Public Function DsGetValue(ByVal ds As DataSet, ByVal strTable As String, ByVal strColumn As String, Optional ByVal intRow As Integer = 0) As String
        Dim strValue As String = ""
        If DsCheck(ds, strTable, strColumn) Then
            ' Rows outside the table, and a row without this element, yield "".
            If intRow >= 0 AndAlso intRow <= ds.Tables(strTable).Rows.Count - 1 Then
                If Not IsDBNull(ds.Tables(strTable).Rows(intRow)(strColumn)) Then strValue = CStr(ds.Tables(strTable).Rows(intRow)(strColumn))
            End If
        End If
        Return strValue
    End Function

    Public Function DrGetValue(ByVal dr As DataRow, ByVal strColumn As String) As String
        Dim strValue As String = ""
        ' A missing column, or a row without this element, yields "".
        If dr.Table.Columns.Contains(strColumn) Then
            If Not IsDBNull(dr(strColumn)) Then strValue = CStr(dr(strColumn))
        End If
        Return strValue
    End Function

    ''' <summary>
    ''' A missing column, or a row without this element, yields "".
    ''' </summary>
    Public Function DtGetValue(ByVal dt As DataTable, ByVal strColumn As String, Optional ByVal intRow As Integer = 0) As String
        Dim strValue As String = ""
        If dt.Columns.Contains(strColumn) Then
            If Not IsDBNull(dt.Rows(intRow)(strColumn)) Then strValue = CStr(dt.Rows(intRow)(strColumn))
        End If
        Return strValue
    End Function

#End Region ' Dataset

#Region "Ini-File"

    <System.Runtime.InteropServices.ComVisibleAttribute(True)> _
    Private Sub IniSetValue(ByVal iniFile As String, ByVal strSection As String, ByVal strKey As String, ByVal strEntry As String)
        ' The API's return value is discarded, so a failed write goes unnoticed here.
        WritePrivateProfileString(strSection, strKey, strEntry, iniFile)
    End Sub


    <System.Runtime.InteropServices.ComVisibleAttribute(True)> _
    Private Function IniGetValue(ByVal iniFile As String, ByVal strSection As String, ByVal strKey As String) As String
        ' A missing file reads as empty, which makes SetFromIni write the default and thereby
        ' create the file.
        If Not File.Exists(iniFile) Then
            Return ""
        End If

        ' Values longer than the 65535-character buffer come back truncated.
        Dim temp As New StringBuilder(65535)
        GetPrivateProfileString(strSection, strKey, "", temp, temp.Capacity, iniFile)
        Return temp.ToString()
    End Function

    Private Function SetFromIni(ByVal strFile As String, ByVal strSection As String, ByVal strKey As String, ByVal strDefault As String) As String
        ' An absent or empty key is written back with the default, so the first run fills the ini
        ' file with every default. An empty value left on purpose is therefore also replaced.
        ' Non-empty values are read a second time to return them.
        If IniGetValue(strFile, strSection, strKey) = "" Then
            IniSetValue(strFile, strSection, strKey, strDefault)
            Return strDefault
        Else
            Return IniGetValue(strFile, strSection, strKey)
        End If
    End Function

#End Region ' Ini-File

#Region "INI -> Einst"

    ''' <summary>
    ''' Loads every setting, in the order shown, falling back to and persisting defaults. Values
    ''' passed to CBool or CInt must parse: text such as "yes" throws, and the exception reaches the
    ''' UnhandledException handler that Main registers.
    ''' </summary>
    Private Sub Einstellungen_lesen()

        ' Mediafiles
        Einst.FileBackdrop = SetFromIni(strIniFile, "MEDIAFILES", "File_Backdrop", "backdrop.jpg")
        Einst.FileCover = SetFromIni(strIniFile, "MEDIAFILES", "File_Cover", "cover.jpg")
        Einst.FileMovieSetFanart = SetFromIni(strIniFile, "MEDIAFILES", "File_MovieSet_Fanart", "movieset-fanart.jpg")
        Einst.FileMovieSetPoster = SetFromIni(strIniFile, "MEDIAFILES", "File_MovieSet_Poster", "movieset-poster.jpg")
        Einst.FileNfo = SetFromIni(strIniFile, "MEDIAFILES", "File_NFO", "{movie}.nfo")

        ' Settings
        Einst.Language = SetFromIni(strIniFile, "SETTINGS", "Language", "de")
        Einst.Download_Images = CBool(SetFromIni(strIniFile, "SETTINGS", "Download_Images", "True"))

        ' File-Folder
        Einst.FolderSeason = SetFromIni(strIniFile, "FILE-FOLDER", "Folder_Season", "Staffel")
        Einst.FolderSeasonSpecial = SetFromIni(strIniFile, "FILE-FOLDER", "Folder_Season_Special", "00")
        Einst.FolderIgnore = SetFromIni(strIniFile, "FILE-FOLDER", "Folder_Ignore", ".actors;metadata;extrafanart;extrathumbs")
        Einst.FileIgnoreStrings = SetFromIni(strIniFile, "FILE-FOLDER", "File_Ignore_Strings", "HDTV|1080i|1080p|720p")
        ' Split into separate search patterns, one per extension.
        Einst.FileExtensions = SetFromIni(strIniFile, "FILE-FOLDER", "FileExtensions", "*.mkv,*.mk3d,*.mp4,*.avi,*.ts,*.mpg,*.mpeg,*.mov,*.divx,*.wmv,*.flv,*.wtv,*.dvr-ms").Split(","c)

        ' Rename
        Einst.RenameMovie = SetFromIni(strIniFile, "RENAME", "Rename_Movie", "{title} ({year})\{title}")
        Einst.RenameTvShow = SetFromIni(strIniFile, "RENAME", "Rename_TVShow", "{showtitle} - S{Season}E{Episode} - {Title}")
        Einst.RenameTvShowEpisodeChar = SetFromIni(strIniFile, "RENAME", "Rename_TVShow_EpisodeChar", "E")
        Einst.RenameFiles = CBool(SetFromIni(strIniFile, "RENAME", "Rename_Files", "True"))

        ' Movies
        Einst.UseIMDB = CBool(SetFromIni(strIniFile, "MOVIES", "Movie_Use_IMDB", "True"))
        Einst.ImageMovieCover = CBool(SetFromIni(strIniFile, "MOVIES", "Image_Movie_Cover", "True"))
        Einst.ImageMovieBackdrop = CBool(SetFromIni(strIniFile, "MOVIES", "Image_Movie_Backdrop", "True"))
        Einst.ImageMovieSetFanart = CBool(SetFromIni(strIniFile, "MOVIES", "Image_MovieSet_Fanart", "True"))
        Einst.ImageMovieSetPoster = CBool(SetFromIni(strIniFile, "MOVIES", "Image_MovieSet_Poster", "True"))
        Einst.ImageClearLogo = CBool(SetFromIni(strIniFile, "MOVIES", "Image_ClearLogo", "True"))
        Einst.ImageClearArt = CBool(SetFromIni(strIniFile, "MOVIES", "Image_ClearArt", "True"))
        Einst.ImageMovieDisc = CBool(SetFromIni(strIniFile, "MOVIES", "Image_Disc", "True"))

        ' Series
        Einst.ImageTvShowFanart = CBool(SetFromIni(strIniFile, "SERIES", "Image_TVShow_Fanart", "True"))
        Einst.ImageTvShowPoster = CBool(SetFromIni(strIniFile, "SERIES", "Image_TVShow_Poster", "True"))
        Einst.ImageTvShowBanner = CBool(SetFromIni(strIniFile, "SERIES", "Image_TVShow_Banner", "True"))
        Einst.ImageTvShowEpisode = CBool(SetFromIni(strIniFile, "SERIES", "Image_TVShow_Episode", "True"))
        Einst.ImageTvShowSeasonPoster = CBool(SetFromIni(strIniFile, "SERIES", "Image_TVShow_Season_Poster", "True"))
        Einst.File_MissingEpisode_Search = CBool(SetFromIni(strIniFile, "SERIES", "MissingEpisodes_Search", "True"))
        ' The default export file name has no folder, so it resolves against the current working
        ' directory.
        Einst.File_MissingEpisode_Exportfile = SetFromIni(strIniFile, "SERIES", "MissingEpisodes_Exportfile", My.Application.Info.Title & " - " & "Missing Episodes.txt")

        ' Image-Resizing
        Einst.ImageResize = CBool(SetFromIni(strIniFile, "IMAGE", "Image_Resize", "False"))
        Einst.ImageResizeHeight = CInt(SetFromIni(strIniFile, "IMAGE", "Image_Resize_Height", "1080"))
        Einst.ImageResizeWidth = CInt(SetFromIni(strIniFile, "IMAGE", "Image_Resize_Width", "1920"))
        Einst.ImageResizeQuality = CInt(SetFromIni(strIniFile, "IMAGE", "Image_Resize_Quality", "90"))

        ' Tagging
        Einst.MKVToolNixPath = SetFromIni(strIniFile, "TAGGING", "MKVToolNix_Path", SearchMkvToolNix())
        Einst.TaggingKeepFileDate = CBool(SetFromIni(strIniFile, "TAGGING", "KeepFileDate", "True"))
        Einst.TaggingUseSeasonPoster = CBool(SetFromIni(strIniFile, "TAGGING", "UseSeasonPoster", "True"))
        Einst.TaggingUseSeasonBanner = CBool(SetFromIni(strIniFile, "TAGGING", "UseSeasonBanner", "True"))
        Einst.TaggingSaveNFO = CBool(SetFromIni(strIniFile, "TAGGING", "SaveAttachmentNFO", "True"))
        Einst.TaggingSaveImages = CBool(SetFromIni(strIniFile, "TAGGING", "SaveAttachmentImages", "True"))
        Einst.TaggingSaveTAG = CBool(SetFromIni(strIniFile, "TAGGING", "SaveTag", "True"))

        ' Chapter
        Einst.ChapterGrabChapter = CBool(SetFromIni(strIniFile, "CHAPTER", "GrabChapter", "True"))
        Einst.ChapterMaxDifferenceSeconds = CInt(SetFromIni(strIniFile, "CHAPTER", "MaxDifferenceSeconds", "10"))

    End Sub

    Private Function SearchMkvToolNix() As String

        Dim strReturn As String = ""

        ' Checked in order: the executable's folder, then MKVToolNix under Program Files and under
        ' Program Files (x86). The first folder holding mkvpropedit.exe wins, and none gives "".
        Dim astrPaths() As String = {Path.GetDirectoryName(System.Windows.Forms.Application.ExecutablePath), Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles), "MKVToolNix"), Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFilesX86), "MKVToolNix")}

        For Each strPath As String In astrPaths
            If IsMkvToolNix(strPath) Then
                strReturn = strPath
                Exit For
            End If
        Next

        Return strReturn

    End Function

    Private Function IsMkvToolNix(ByVal strPath As String) As Boolean
        Return File.Exists(Path.Combine(strPath, "mkvpropedit.exe"))
    End Function

#End Region ' Einstellungen    

#Region "Image-Resize"
    ''' <summary>
    ''' Resize an Image with High Quality     
    ''' </summary>
    ''' <param name="img">Image to resize</param>
    ''' <param name="size">Resize Ratio or Target Size</param>
    ''' <returns>Resized Image</returns>
    ''' <remarks></remarks>
    Public Function ResizeImage(ByVal img As Image, ByVal size As Size) As Image
        ' The input must be a Bitmap, and it is disposed before returning; the caller owns only
        ' the returned bitmap.
        Dim bm As Bitmap = CType(img, Bitmap)
        Dim nbm As Bitmap
        Dim hr, vr, r As Double

        hr = bm.Width / size.Width
        vr = bm.Height / size.Height

        ' Shrinks only when both sides exceed the target. The smaller ratio is used, so the image
        ' keeps its aspect ratio and covers the target: 4000x2000 into 1920x1080 gives ratios 2.08
        ' and 1.85, so 1.85 and a result of 2160x1080.
        If bm.Width > size.Width AndAlso bm.Height > size.Height Then

            If hr < vr Then r = hr Else r = vr
            nbm = New Bitmap(CInt(bm.Width / r), CInt(bm.Height / r))
            ' libgdiplus reads 0 dpi from a JPEG without a density, and SetResolution refuses 0.
            If bm.HorizontalResolution > 0 AndAlso bm.VerticalResolution > 0 Then nbm.SetResolution(bm.HorizontalResolution, bm.VerticalResolution)

            With Graphics.FromImage(nbm)
                .InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
                .DrawImage(bm, New Rectangle(0, 0, CInt(bm.Width / r), CInt(bm.Height / r)), 0, 0, bm.Width, bm.Height, GraphicsUnit.Pixel)
                .Dispose()
            End With

        Else

            ' An image that is not larger in both directions keeps its size and is redrawn into a
            ' new bitmap, so the caller always receives an image that is separate from the input.
            nbm = New Bitmap(bm.Width, bm.Height)
            ' libgdiplus reads 0 dpi from a JPEG without a density, and SetResolution refuses 0.
            If bm.HorizontalResolution > 0 AndAlso bm.VerticalResolution > 0 Then nbm.SetResolution(bm.HorizontalResolution, bm.VerticalResolution)

            With Graphics.FromImage(nbm)
                .InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
                .DrawImage(bm, New Rectangle(0, 0, bm.Width, bm.Height), 0, 0, bm.Width, bm.Height, GraphicsUnit.Pixel)
                .Dispose()
            End With

        End If

        bm.Dispose()

        Return nbm
    End Function
    ''' <summary>
    ''' Safes a specified Image using a Quality level (0 – 100) (JPEG)  
    ''' </summary>
    ''' <param name="image">Image to resize</param>
    ''' <param name="szFileName">Filename for saving </param>
    ''' <param name="lCompression">Quality level (0 – 100)</param>
    ''' <returns>True when the Image is saved</returns>
    ''' <remarks></remarks>
    Public Function SaveJpgWithCompressionSetting(ByVal image As Image, ByVal szFileName As String, ByVal lCompression As Long) As Boolean
        Dim bSaveOK As Boolean = True
        Dim ePars As New Imaging.EncoderParameters(1)

        ' The quality level is passed to the JPEG encoder; 0 gives the strongest compression and
        ' 100 the best quality.
        ePars.Param(0) = New Imaging.EncoderParameter(Imaging.Encoder.Quality, lCompression)
        Dim ciInfo As Imaging.ImageCodecInfo = GetEncoderInfo("image/jpeg")

        ' A failed save reports False instead of throwing; DownloadImage ignores the result.
        Try
            image.Save(szFileName, ciInfo, ePars)
        Catch
            bSaveOK = False
        End Try

        Return bSaveOK
    End Function

    Private Function GetEncoderInfo(ByVal mimeType As String) As Imaging.ImageCodecInfo
        Dim j As Integer
        Dim encoders As Imaging.ImageCodecInfo()
        encoders = Imaging.ImageCodecInfo.GetImageEncoders()
        ' Returns the first installed encoder whose MIME type matches exactly.
        For j = 0 To encoders.Length
            If encoders(j).MimeType = mimeType Then
                Return encoders(j)
            End If
        Next j
        Return Nothing
    End Function
#End Region ' Image-Resize

End Module
