''' <summary>
''' Logs unhandled or caught exceptions to a file in a Log folder beside the application and keeps
''' up to four older copies. Both public handlers pass the exception to Fehlerbehandlung_Msg. It
''' formats the entry, makes sure the folder exists, rotates earlier logs through ReNameLog and
''' appends the text. The shared bolReName flag limits rotation to the first entry written in a run.
''' </summary>
Module MError
    Private strLogDir As String = System.IO.Path.Combine(My.Application.Info.DirectoryPath, "Log")
    ''' <summary>
    ''' The {0} is filled with the log type name, so eLogType.Error gives ProductName.Error.log.
    ''' </summary>
    Private strLogFile As String = My.Application.Info.ProductName & ".{0}.log"

    Public bolReName As Boolean = True

    Public Sub Fehlerbehandlung(sender As Object, e As System.UnhandledExceptionEventArgs)
        Fehlerbehandlung_Msg(e.ExceptionObject)
    End Sub

    Public Sub Fehlerbehandlung_ex(ex As Exception)
        Fehlerbehandlung_Msg(ex)
    End Sub

    Private Sub Fehlerbehandlung_Msg(ex As Exception)
        Dim st = New StackTrace(ex, True)
        ' Frame 0 is the frame closest to where the exception was thrown. GetFileLineNumber
        ' returns 0 when no debug symbols are available.
        Dim sf = st.GetFrame(0)

        Dim Merker = Now.ToLongDateString & ", " & Now.ToLongTimeString & vbNewLine &
                     "Source:     " & ex.Source & vbNewLine &
                     "TargetSite: " & ex.TargetSite.ToString & vbNewLine &
                     "Message:    " & ex.Message & vbNewLine &
                     "StackTrace: " & vbNewLine & ex.StackTrace.Replace("C:\Users\devuser\Dropbox\Dokumente\Programmierung\VB 2015\nfo4MPv2\", "") & vbNewLine &
                 "ErrorLine:  " & sf.GetFileLineNumber().ToString() & vbNewLine &
                 StrDup(80, "-") & vbNewLine & vbNewLine

        IO.Directory.CreateDirectory(strLogDir)

        ' Rotation happens before the append, so the first error of a run starts a new file.
        ReNameLog(eLogType.Error)
        My.Computer.FileSystem.WriteAllText(GetLogFile(eLogType.Error), Merker, True)
    End Sub

    Public Sub Protokoll(ByVal strText As String)
        ' reserviert ;-)
        Return
    End Sub

    Private Sub ReNameLog(ByVal Type As eLogType)
        If bolReName Then
            Dim strOldFile As String = GetLogFile(Type)
            Dim strFileTemplate As String = System.IO.Path.Combine(strLogDir, My.Application.Info.ProductName & "." & Type.ToString & ".{0}.log")

            If IO.File.Exists(String.Format(strFileTemplate, 4)) Then
                IO.File.Delete(String.Format(strFileTemplate, 4))
            End If

            ' Moving in descending order (.3 to .4, .2 to .3, .1 to .2) ensures no move targets an
            ' existing file. Together with deleting .4 above, this caps the archives at four.
            For i = 3 To 1 Step -1
                If IO.File.Exists(String.Format(strFileTemplate, i)) Then
                    IO.File.Move(String.Format(strFileTemplate, i), String.Format(strFileTemplate, i + 1))
                End If
            Next

            If IO.File.Exists(strOldFile) Then
                IO.File.Move(strOldFile, String.Format(strFileTemplate, 1))
            End If
            ' Once the flag is cleared, later errors in the same run append to the current file
            ' instead of rotating again.
            bolReName = False
        End If
    End Sub

    Private Function GetLogFile(ByVal Type As eLogType) As String
        Return System.IO.Path.Combine(strLogDir, String.Format(strLogFile, Type.ToString))
    End Function

    Public Enum eLogType
        [Error] = 0
        Info = 1
    End Enum

End Module
