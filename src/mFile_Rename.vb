' Renames a media file and its companion files from a placeholder pattern filled with values from
' the .nfo file of the same base name, and can also move the folder that holds them. The .nfo text
' is loaded into a DataSet with Xml2Ds, and either its movie table or its episodedetails table
' fills the {column} placeholders. The last "\" segment of the filled pattern names the files, and
' any earlier part names a sibling folder. Every file sharing the old base name is moved first,
' and the folder is moved after that.
Imports System.IO
Imports System.Text.RegularExpressions

Module mFile_Rename

    ''' <summary>
    ''' Returns the new path of strFile, or strFile unchanged when renaming is off, no same-named
    ''' .nfo exists, the pattern comes out empty, or the file could not be moved.
    ''' </summary>
    Public Function Rename(strFile As String, strSchema As String) As String
        ' Every path that renames nothing returns this starting value.
        Dim strReturn As String = strFile
        If Not Einst.RenameFiles Then
            strReturn = strFile
        Else
            Dim bolRenamed As Boolean = False
            Dim sFolder As String = Path.GetDirectoryName(strFile)
            ' For example, "C:\M\Film.mkv" gives "C:\M\Film.nfo".
            Dim sNFO As String = Path.Combine(sFolder, Path.GetFileNameWithoutExtension(strFile) & ".nfo")
            If Not File.Exists(sNFO) Then
                strReturn = strFile
            Else
                Dim nDS As DataSet = Xml2Ds(My.Computer.FileSystem.ReadAllText(sNFO))
                Dim dirNew As String = ""
                ' Select Case True runs only the first case whose DsCheck is True; if neither is,
                ' dirNew stays "" and no file is touched.
                Select Case True
                    Case DsCheck(nDS, "movie", "")
                        dirNew = strSchema
                        ' Only Rows(0) supplies values here, and any placeholder without a
                        ' matching column stays in the pattern as literal text.
                        For nCol As Integer = 0 To nDS.Tables("movie").Columns.Count - 1
                            Dim colName As String = nDS.Tables("movie").Columns(nCol).ColumnName
                            Dim colValue As String = ""
                            If Not IsDBNull(nDS.Tables("movie").Rows(0).Item(colName)) Then colValue = CStr(nDS.Tables("movie").Rows(0).Item(colName))
                            dirNew = Regex.Replace(dirNew, "{" & colName & "}", colValue, RegexOptions.IgnoreCase)
                        Next nCol
                    Case DsCheck(nDS, "episodedetails", "")
                        dirNew = strSchema
                        For nCol As Integer = 0 To nDS.Tables("episodedetails").Columns.Count - 1
                            Dim colName As String = nDS.Tables("episodedetails").Columns(nCol).ColumnName
                            Dim colValue As String = ""
                            If Not IsDBNull(nDS.Tables("episodedetails").Rows(0).Item(colName)) Then colValue = CStr(nDS.Tables("episodedetails").Rows(0).Item(colName))

                            ' Pads season numbers to two digits, so "3" becomes "03".
                            If colName.ToLower = "season" AndAlso colValue <> "" Then
                                colValue = Format(CInt(colValue), "00")
                            End If

                            Dim ePre As String = "00"
                            ' With several rows, each episode is padded and prefixed by the
                            ' separator, so "x" with episodes 1 and 2 builds "x01x02", and
                            ' Substring(1) trims this to "01x02". After a value longer than two
                            ' digits widens ePre, ePre stays widened for later rows, so "123" then
                            ' "5" gives "123" and "005".
                            If colName.ToLower = "episode" AndAlso nDS.Tables("episodedetails").Rows.Count > 1 Then
                                colValue = ""
                                For Each eRow As DataRow In nDS.Tables("episodedetails").Rows
                                    If CStr(eRow.Item(colName)).Length > 2 Then ePre = New String("0"c, CStr(eRow.Item(colName)).Length)
                                    colValue &= Einst.RenameTvShowEpisodeChar & Format(CInt(eRow.Item(colName)), ePre)
                                Next
                                colValue = colValue.Substring(1)
                            Else
                                ' A single episode pads to two digits, so "7" becomes "07"; longer
                                ' values keep their own width.
                                If colValue.Length > 2 Then ePre = New String("0"c, colValue.Length)
                                If colName.ToLower = "episode" AndAlso colValue <> "" Then
                                    colValue = Format(CInt(colValue), ePre)
                                End If
                            End If
                            dirNew = Regex.Replace(dirNew, "{" & colName & "}", colValue, RegexOptions.IgnoreCase)
                        Next nCol
                        ' This placeholder is filled only for episodes, after all column
                        ' placeholders.
                        dirNew = Regex.Replace(dirNew, "{Folder_Season}", Einst.FolderSeason, RegexOptions.IgnoreCase)
                        dirNew = CheckFileFolder(dirNew)
                End Select
                If dirNew = "" Then
                    strReturn = strFile
                Else
                    ' Turns the XML entity "&amp;" back into "&".
                    dirNew = dirNew.Replace("&amp;", "&")
                    Dim sSubFolder As String = ""
                    ' For example, the pattern "Show\S01E02" in folder "C:\TV\Old" gives
                    ' sSubFolder "C:\TV\Show" and the file name "S01E02".
                    If dirNew.IndexOf("\", StringComparison.Ordinal) > -1 Then
                        ' The new folder is placed beside the current one; only the last pattern
                        ' segment names the files. The pattern's "\" separates its folders on every
                        ' system.
                        sSubFolder = Path.Combine(sFolder.Substring(0, sFolder.LastIndexOf(Path.DirectorySeparatorChar)), CheckFileFolder(dirNew.Substring(0, dirNew.LastIndexOf("\", StringComparison.Ordinal))))
                        dirNew = CheckFileFolder(dirNew.Substring(dirNew.LastIndexOf("\", StringComparison.Ordinal) + 1))
                    Else
                        dirNew = CheckFileFolder(dirNew)
                    End If
                    strReturn = Path.Combine(sFolder, dirNew & Path.GetExtension(strFile))
                    ' The wildcard also matches the media file itself and its .nfo, so these move
                    ' together with the other companion files.
                    For Each sfile As String In Directory.GetFiles(sFolder, Path.GetFileNameWithoutExtension(strFile) & ".*")
                        ' What follows the old name is kept, e.g. "Film.de.srt" becomes
                        ' "<new>.de.srt".
                        Dim sRest As String = Path.GetFileName(sfile).Substring(Path.GetFileNameWithoutExtension(strFile).Length)
                        ' Skips any target that already exists, so no file is overwritten; errors
                        ' from a move are ignored.
                        If Not File.Exists(Path.Combine(sFolder, dirNew & sRest)) Then
                            If Not bolRenamed Then
                                ' Status is reported once, just before the first move is
                                ' attempted.
                                Stat.ToDo = "RENAMING"
                                Status("Renaming files...", False)
                                bolRenamed = True
                            End If
                            Try
                                File.Move(sfile, Path.Combine(sFolder, CheckFileFolder(dirNew & sRest)))
                            Catch ex As Exception
                            End Try
                        End If
                    Next
                    ' A file that could not be moved keeps its old path.
                    If File.Exists(strFile) Then strReturn = strFile
                    ' The folder moves only when the pattern had a folder part and the target
                    ' folder does not yet exist; if the move fails, the returned path stays in the
                    ' old folder.
                    If sSubFolder <> "" AndAlso Not Directory.Exists(sSubFolder) Then
                        Try
                            Directory.Move(sFolder, sSubFolder)
                            strReturn = Path.Combine(sSubFolder, Path.GetFileName(strReturn))
                        Catch ex As Exception
                        End Try
                    End If
                End If
            End If
        End If
        Return strReturn
    End Function

End Module
