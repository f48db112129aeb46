''' <summary>
''' Plain record of a series' Name, Id, Folder and Language, which defaults to "en".
''' </summary>
Friend Class CTvSerie
    Public Name As String
    Public Id As Integer
    Public Folder As String
    Public Language As String = "en"
End Class
