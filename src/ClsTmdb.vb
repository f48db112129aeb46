''' <summary>
''' TMDB request URL templates for movie and series search, details, seasons and episodes.
''' </summary>
Friend Class ClsTmdb

    Private Const ApiKey As String = "api_key=YOUR_TMDB_API_KEY"

    ''' <summary>
    ''' $query$ and $LANG$ are tokens replaced before the request; include_adult=true keeps adult
    ''' titles in results.
    ''' </summary>
    Public Const FindMovie As String = "https://api.themoviedb.org/3/search/movie?" & ApiKey & "&query=$query$&search_type=phrase&language=$LANG$&include_adult=true"
    ''' <summary>
    ''' append_to_response folds releases, credits and images into one reply; include_image_language
    ''' adds untagged images (null) to those in $LANG$.
    ''' </summary>
    Public Const MovieInfo As String = "https://api.themoviedb.org/3/movie/$id$?" & ApiKey & "&language=$LANG$&include_image_language=$LANG$,null&append_to_response=releases,credits,images"

    Public Const FindSeries As String = "https://api.themoviedb.org/3/search/tv?" & ApiKey & "&query=$query$&search_type=phrase&language=$LANG$&include_adult=true"
    Public Const SeriesInfo As String = "https://api.themoviedb.org/3/tv/$id$?" & ApiKey & "&language=$LANG$&include_image_language=$LANG$,null&append_to_response=releases,credits,images"
    ''' <summary>
    ''' $season$ and $episode$ are extra tokens next to $id$.
    ''' </summary>
    Public Const FindSeries_Season As String = "https://api.themoviedb.org/3/tv/$id$/season/$season$?" & ApiKey & "&language=$LANG$&include_image_language=$LANG$,null&append_to_response=releases,credits,images"
    Public Const FindSeries_Episode As String = "https://api.themoviedb.org/3/tv/$id$/season/$season$/episode/$episode$?" & ApiKey & "&language=$LANG$&include_image_language=$LANG$,null&append_to_response=releases,credits,images"

End Class
