''' <summary>
''' Two flags, Images and NFO, both False until set.
''' </summary>
Friend Class cRefresh
    Public Property Images As Boolean = False
    Public Property NFO As Boolean = False
End Class
