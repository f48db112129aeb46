''' <summary>
''' Plain record for one season or episode; SetMKVTag_Simple writes Season as the part number for
''' Season targets and Episode for Episode targets.
''' </summary>
Friend Class CSeasonEpisode
    Public ShowTitel As String              ' TvShowTitle 
    Public Titel As String                  ' Title
    Public Jahr As Integer
    Public IdTvdb As String
    Public IdImdb As String
    Public IdTvdbSeason As String
    Public Beschreibung As String           ' Overview
    Public Erstaustrahlung As String        ' FirstAired
    Public Genres As String
    Public ProduktionStudio As String       ' Network / ProductionCompany 
    Public Rating As String
    Public Votes As String
    Public ImdbRating As String
    Public ImdbVotes As String
    Public Fsk As String                    ' ContentRating
    Public Status As String
    Public Season As Integer
    Public Episode As Integer
    Public PlayCount As String
    Public Watched As String
    Public Thumb As String
    ''' <summary>
    ''' Actor starts as an empty list, while MediaInfo stays Nothing until assigned.
    ''' </summary>
    Public Actor As New List(Of CCast)
    Public MediaInfo As CMediaInfo
End Class
