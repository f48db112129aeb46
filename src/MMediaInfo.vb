' Opens a media file with the MediaInfoNET library and copies its running time, in minutes and
' milliseconds, plus the languages of its audio streams into a CMediaInfo.
Imports MediaInfoNET

Module MMediaInfo
    Public Function GetMediaInfo(ByVal strFile As String) As CMediaInfo
        'info http://sourceforge.net/p/mediainfo/wiki/Language%20bindings/

        Dim MF As New MediaInfoNET.MediaFile(strFile)

        'Laufzeit
        Dim Info As New CMediaInfo
        Info.Laufzeit = 0
        ' Milliseconds are divided down to minutes, so 5,400,000 ms gives 90.
        Info.Laufzeit = Val(MF.General.DurationMillis / 1000 / 60)
        Info.Duration_MS = MF.General.DurationMillis
        Info.Duration_Accurate = MF.General.DurationStringAccurate

        'Sprache
        Info.Sprache = ""
        If IsNothing(MF.Audio) = False Then
            For Each Stream As MediaInfoNET.MediaInfo_Stream_Audio In MF.Audio
                Info.Sprache &= Stream.GetProperty("Language") & "|"
            Next
            ' Languages are joined with "|", for example "German|English". TrimEnd removes the
            ' trailing separator.
            Info.Sprache = Info.Sprache.TrimEnd("|")
        End If

        GetMediaInfo = Info
    End Function
End Module
