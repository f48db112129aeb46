''' <summary>
''' URL templates for movie and series lookups; $ID$ marks the id.
''' </summary>
Friend Class ClsFanart

    Private Const ApiKey As String = "api_key=YOUR_FANART_API_KEY"

    Public Const GetFanartMovie As String = "http://webservice.fanart.tv/v3/movies/$ID$?" & ApiKey
    Public Const GetFanartSeries As String = "http://webservice.fanart.tv/v3/tv/$ID$?" & ApiKey

End Class
