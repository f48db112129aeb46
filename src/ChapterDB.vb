' Searches a remote chapter database by title and turns each returned chapterInfo element into a
' ChapterSet holding its Chapter entries. It can also render one set as text made of numbered
' CHAPTERnn time and name lines. GrabChapters fetches the XML through GetXml and builds the list.
' GenerateChapter takes one of those sets as its input.
Imports System.Net
Imports System.Web
Imports System.Xml

Public Module mGrab_ChapterDB

    Public Function GrabChapters(searchString As String) As List(Of ChapterSet)
        Dim chapterList As New List(Of ChapterSet)
        Dim strXml As String = GetXml(String.Format("{0}/chapters/search?title={1}&chapterCount=0", "http://chapterdb.org", HttpUtility.UrlEncode(searchString)))
        Dim xmlDoc As New XmlDocument()
        ' With XmlResolver set to Nothing, LoadXml does not resolve external entities or DTDs
        ' referenced by the downloaded response.
        xmlDoc.XmlResolver = Nothing
        xmlDoc.LoadXml(strXml)
        Dim nodeList As XmlNodeList = xmlDoc.GetElementsByTagName("chapterInfo")
        ' When there are no matches the caller gets Nothing rather than an empty list, so callers
        ' must test for Nothing.
        If nodeList.Count = 0 Then Return Nothing
        For Each xNode As XmlNode In nodeList
            Dim chapter As New ChapterSet()
            Dim innerDoc As New XmlDocument()
            ' Each entry is reloaded into its own document so the tag lookups below search only
            ' that entry. Each lookup reads index 0, so an entry lacking one of these elements
            ' throws.
            innerDoc.LoadXml(xNode.OuterXml)
            chapter.Name = innerDoc.GetElementsByTagName("title")(0).InnerText
            chapter.ChapterSetID = CInt(innerDoc.GetElementsByTagName("chapterSetId")(0).InnerText)
            chapter.Duration = innerDoc.GetElementsByTagName("duration")(0).InnerText
            chapter.Hash = innerDoc.GetElementsByTagName("hash")(0).InnerText
            chapter.Type = innerDoc.GetElementsByTagName("type")(0).InnerText
            For Each cNode As XmlNode In innerDoc.GetElementsByTagName("chapter")
                Dim tim As New Chapter()
                tim.Name = cNode.Attributes("name").Value
                ' TimeSpan.Parse reads values such as "00:05:30.5000000". A time it cannot parse
                ' throws and aborts the whole search.
                tim.Time = TimeSpan.Parse(cNode.Attributes("time").Value)
                chapter.Chapters.Add(tim)
            Next
            chapterList.Add(chapter)
        Next
        Return chapterList
    End Function

    Private Function GetXml(url As String) As String
        Dim strXml As String
        Using client As New WebClient()
            client.Headers("ApiKey") = "YOUR_CHAPTERDB_API_KEY"
            strXml = client.DownloadString(url)
        End Using
        Return strXml
    End Function

    Public Function GenerateChapter(Chapter As ChapterSet) As String
        Dim output As String = ""
        For i As Integer = 0 To Chapter.Chapters.Count - 1
            Dim tim As TimeSpan = Chapter.Chapters(i).Time
            ' Example: the first chapter at 1:02:03.045 gives "CHAPTER01=01:02:03.045" followed by
            ' a "CHAPTER01NAME=" line. Only Hours, not Days, is printed, so a time of 24 hours or
            ' more loses its whole days.
            output &= "CHAPTER" & (i + 1).ToString("00") & "=" & String.Format("{0:D2}:{1:D2}:{2:D2}.{3:D3}", tim.Hours, tim.Minutes, tim.Seconds, tim.Milliseconds) & vbCrLf
            output &= "CHAPTER" & (i + 1).ToString("00") & "NAME=" & Chapter.Chapters(i).Name & vbCrLf
        Next
        Return output
    End Function

End Module

Public Class ChapterSet
    Public Name As String
    Public Chapters As New List(Of Chapter)
    Public Confirmations As Integer
    Public Type As String
    Public Duration As String
    Public Hash As String
    Public ChapterSetID As Integer
End Class


Public Class Chapter
    Public Name As String
    Public Time As TimeSpan
End Class
