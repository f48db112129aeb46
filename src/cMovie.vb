''' <summary>
''' Plain record for one movie's metadata plus cast, crew, media info and image locations; SetMKVTag
''' reads Titel, IdImdb, IdTmdb, Jahr, Fsk and Beschreibung from it.
''' </summary>
Friend Class CMovie
    Public Titel As String
    Public ExtraInfo As String
    Public Jahr As Integer
    Public IdTmdb As String
    Public IdImdb As String
    Public IdAdult As String
    Public IdChapter As String
    Public OriginalTitel As String
    Public Sorttitle As String
    Public Beschreibung As String
    Public Veröffentlicht As String
    Public Tagline As String
    Public Genres As String
    Public ProduktionStudio As String
    Public ProduktionLand As String
    Public Laufzeit As String
    Public UrlFindString As String
    Public ImdbRating As String
    Public ImdbVotes As String
    Public TmdbRating As String
    Public TmdbVotes As String
    Public Fsk As String
    Public Collection As String
    ''' <summary>
    ''' ReadOnly fixes only the list references, so the lists are filled with Add rather than
    ''' reassigned.
    ''' </summary>
    Public ReadOnly Cast As New List(Of CCast)
    Public ReadOnly Crew As New List(Of CCrew)
    Public MediaInfo As CMediaInfo

    Public ReadOnly Images As New CImages
End Class
''' <summary>
''' Keeps each image twice, as a Web value and a File value, for fanart, poster and both set images.
''' </summary>
Friend Class CImages
    Public WebFanart As String
    Public WebPoster As String
    Public WebMovieSetFanart As String
    Public WebMovieSetPoster As String
    Public FileFanart As String
    Public FilePoster As String
    Public FileMovieSetFanart As String
    Public FileMovieSetPoster As String

End Class
