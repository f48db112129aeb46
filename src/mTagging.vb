''' <summary>
''' Picks a tag writer by file extension; only ".mkv" and ".mk3d" files are tagged, and all others
''' are silently ignored.
''' </summary>
Friend Module mTagging
    '###########################################################################################################################################
    Public Sub SetTag_File(strFile As String, Tags As Object)
        ' Lowercasing the extension makes matching case-insensitive, so "Movie.MKV" still reaches
        ' the Matroska writer.
        Select Case System.IO.Path.GetExtension(strFile).ToLower
            Case ".mkv", ".mk3d"
                mFile_MKV_Tags.SetMKVTagFile(strFile, Tags)
        End Select
    End Sub


End Module
