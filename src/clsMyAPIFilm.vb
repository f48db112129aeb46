''' <summary>
''' Lookup URL template with $id$ and $LANG$; FindMovie copies Token once, at construction.
''' </summary>
Friend Class clsMyAPIFilm


    Public Property Token As String = "&token=YOUR_MYAPIFILMS_TOKEN"
    Public Property FindMovie As String = "http://api.myapifilms.com/imdb/idIMDB?idIMDB=$id$&language=$LANG$" & Token

End Class
