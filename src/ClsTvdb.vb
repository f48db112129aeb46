''' <summary>
''' Series search and full-series URL templates; only GetSerie puts ApiKey in its path.
''' </summary>
Friend Class ClsTvdb

    Private Const ApiKey As String = "/api/YOUR_TVDB_API_KEY/"

    Public Const GetSeries As String = "http://thetvdb.com/api/GetSeries.php?seriesname=$query$&language="
    Public Const GetSerie As String = "http://thetvdb.com" & ApiKey & "series/$id$/all/"

End Class
