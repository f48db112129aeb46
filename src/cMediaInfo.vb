''' <summary>
''' Plain data holder for Laufzeit, Sprache and two duration values.
''' </summary>
Friend Class CMediaInfo
    Public Laufzeit As Integer
    Public Sprache As String
    Public Duration_MS As Long
    Public Duration_Accurate As String
End Class
