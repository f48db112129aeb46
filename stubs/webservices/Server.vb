' Stand-in for the online services that nfo4MPv2 calls (TMDb, TheTVDB, fanart.tv, OMDb, myapifilms,
' chapterdb and their image hosts), which can't be reached here. It listens on 127.0.0.1 as an HTTP
' proxy: plain http arrives as absolute-URI requests, https as CONNECT, answered with TLS under the
' test certificate that start.sh makes. Every answer is computed from catalogue.xml; images are
' blank placeholders whose size a "-<width>x<height>" in the file name sets.
Imports System.Drawing
Imports System.IO.Compression
Imports System.Net
Imports System.Net.Security
Imports System.Net.Sockets
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Text
Imports System.Web
Imports Newtonsoft.Json.Linq

Public Module Server

    Private Catalogue As XElement
    Private Certificate As X509Certificate2
    Private ReadOnly LogLock As New Object

    ''' <summary>Arguments: port, catalogue file, certificate (.pfx, no password).</summary>
    Public Sub Main(args As String())
        Catalogue = XElement.Load(args(1))
        Certificate = New X509Certificate2(args(2), "")
        Dim listener As New TcpListener(IPAddress.Loopback, CInt(args(0)))
        listener.Start()
        Log("listening on 127.0.0.1:" & args(0))
        Do
            Dim client As TcpClient = listener.AcceptTcpClient()
            Threading.ThreadPool.QueueUserWorkItem(Sub() Serve(client))
        Loop
    End Sub

    Private Sub Log(text As String)
        SyncLock LogLock
            Console.WriteLine(Format(Now, "HH:mm:ss") & " " & text)
        End SyncLock
    End Sub

    Private Sub Serve(client As TcpClient)
        Try
            Using client
                Dim stream As Stream = client.GetStream()
                Dim head As String() = ReadHead(stream)
                If head Is Nothing Then Return
                Dim request As String() = head(0).Split(" "c)
                Dim url As String = request(1)
                If request(0) = "CONNECT" Then
                    Dim reply As Byte() = Encoding.ASCII.GetBytes("HTTP/1.1 200 Connection established" & vbCrLf & vbCrLf)
                    stream.Write(reply, 0, reply.Length)
                    Dim ssl As New SslStream(stream, False)
                    ssl.AuthenticateAsServer(Certificate, False, System.Security.Authentication.SslProtocols.Tls12, False)
                    stream = ssl
                    head = ReadHead(stream)
                    If head Is Nothing Then Return
                    url = "https://" & request(1).Split(":"c)(0) & head(0).Split(" "c)(1)
                End If
                Dim status As Integer = 200
                Dim type As String = "application/json"
                Dim body As Byte() = Answer(New Uri(url), status, type)
                Log(head(0).Split(" "c)(0) & " " & url & " -> " & status)
                ' Mono reads Proxy-Connection, not Connection, on a request through a proxy; without
                ' it Mono sends the next request on this closed connection, and that request fails.
                Dim header As String = "HTTP/1.1 " & status & If(status = 200, " OK", " Not Found") & vbCrLf &
                    "Content-Type: " & type & vbCrLf & "Content-Length: " & body.Length & vbCrLf &
                    "Connection: close" & vbCrLf & "Proxy-Connection: close" & vbCrLf & vbCrLf
                Dim bytes As Byte() = Encoding.ASCII.GetBytes(header)
                stream.Write(bytes, 0, bytes.Length)
                stream.Write(body, 0, body.Length)
                stream.Flush()
                stream.Close()
            End Using
        Catch ex As Exception
            Log("error: " & ex.Message)
        End Try
    End Sub

    ''' <summary>The request line and header lines, read byte by byte up to the blank line.</summary>
    Private Function ReadHead(stream As Stream) As String()
        Dim lines As New List(Of String)
        Dim line As New StringBuilder
        Do
            Dim b As Integer = stream.ReadByte()
            If b < 0 Then Return Nothing
            If b = 10 Then
                If line.Length = 0 Then Exit Do
                lines.Add(line.ToString)
                line.Clear()
            ElseIf b <> 13 Then
                line.Append(ChrW(b))
            End If
        Loop
        Return lines.ToArray
    End Function

    Private Function Answer(url As Uri, ByRef status As Integer, ByRef type As String) As Byte()
        ' Any api_key or other query value not read below is ignored, so a request without a valid
        ' key still gets an answer in this stub, unlike TMDb, which answers 401 to a missing or
        ' wrong key.
        Dim query = HttpUtility.ParseQueryString(url.Query)
        Dim path As String = url.AbsolutePath
        Dim ext As String = IO.Path.GetExtension(path).ToLower

        If ext = ".jpg" OrElse ext = ".jpeg" OrElse ext = ".png" Then
            type = If(ext = ".png", "image/png", "image/jpeg")
            Return Placeholder(path)
        End If

        Dim json As JToken = Nothing
        Select Case True
            Case url.Host = "api.themoviedb.org" AndAlso path = "/3/search/movie"
                json = TmdbSearch(query("query"), query("year"), query("language"))
            Case url.Host = "api.themoviedb.org" AndAlso path.StartsWith("/3/movie/")
                json = TmdbMovie(FindMovie(path.Substring(9)), query("language"))
            Case url.Host = "webservice.fanart.tv" AndAlso path.StartsWith("/v3/movies/")
                json = FanartMovie(FindMovie(path.Substring(11)))
            Case url.Host = "webservice.fanart.tv" AndAlso path.StartsWith("/v3/tv/")
                json = FanartShow(FindShow(path.Substring(7)))
            Case url.Host = "www.omdbapi.com"
                json = Omdb(query("i"))
            Case url.Host = "api.myapifilms.com"
                json = MyApiFilms(FindMovie(query("idIMDB")))
            Case url.Host = "chapterdb.org"
                type = "text/xml"
                Return Encoding.UTF8.GetBytes(ChapterSearch(query("title")).ToString)
            Case url.Host = "thetvdb.com" AndAlso path = "/api/GetSeries.php"
                type = "text/xml"
                Return Encoding.UTF8.GetBytes(TvdbSearch(query("seriesname")).ToString)
            Case url.Host = "thetvdb.com" AndAlso path.EndsWith(".zip")
                ' /api/<key>/series/<id>/all/<lang>.zip
                Dim parts As String() = path.Split("/"c)
                Dim show As XElement = FindShow(parts(4))
                If show IsNot Nothing Then
                    type = "application/zip"
                    Return SeriesZip(show, IO.Path.GetFileNameWithoutExtension(path))
                End If
        End Select

        If json Is Nothing Then
            status = 404
            json = New JObject From {{"status_code", 34}, {"status_message", "The resource you requested could not be found."}}
        End If
        Return Encoding.UTF8.GetBytes(json.ToString)
    End Function

#Region "Catalogue"

    ''' <summary>A movie by TMDb id or IMDb id, or Nothing.</summary>
    Private Function FindMovie(id As String) As XElement
        Return Catalogue.<movie>.FirstOrDefault(Function(m) m.@id = id OrElse m.@imdb = id)
    End Function

    Private Function FindShow(id As String) As XElement
        Return Catalogue.<show>.FirstOrDefault(Function(s) s.<Series>.<id>.Value = id)
    End Function

    ''' <summary>The value in the language asked for, else the English one.</summary>
    Private Function InLanguage(item As XElement, name As String, lang As String) As String
        Dim values = item.Elements(name)
        Dim value As XElement = If(values.FirstOrDefault(Function(v) v.@lang = Left(lang, 2)), values.FirstOrDefault(Function(v) v.@lang = "en"))
        Return If(value Is Nothing, "", value.Value)
    End Function

    ''' <summary>True when each word of the query stands in the title, whatever the case.</summary>
    Private Function Matches(title As String, query As String) As Boolean
        If title = "" Then Return False
        Dim words = query.ToLower.Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
        Return words.Length > 0 AndAlso words.All(Function(w) title.ToLower.Contains(w))
    End Function

#End Region

#Region "TMDb"

    Private Function TmdbSearch(query As String, year As String, lang As String) As JToken
        Dim results As New JArray
        For Each m As XElement In Catalogue.<movie>
            ' A title the catalogue holds only in another language is not found in this one.
            Dim title As String = m.Elements("title").Where(Function(t) t.@lang = Left(lang, 2)).Select(Function(t) t.Value).FirstOrDefault
            If Matches(title, query) AndAlso (String.IsNullOrEmpty(year) OrElse m.<release_date>.Value.StartsWith(year)) Then
                results.Add(New JObject From {{"id", CInt(m.@id)}, {"title", title}})
            End If
        Next
        ' Each result holds only id and title, and there is no total_pages; TMDb's own search
        ' results also carry fields such as release_date and poster_path, and a page count.
        Return New JObject From {{"page", 1}, {"results", results}, {"total_results", results.Count}}
    End Function

    Private Function TmdbMovie(m As XElement, lang As String) As JToken
        If m Is Nothing Then Return Nothing
        Dim movie As New JObject From {
            {"id", CInt(m.@id)}, {"imdb_id", m.@imdb},
            {"title", InLanguage(m, "title", lang)}, {"original_title", m.<original_title>.Value},
            {"overview", InLanguage(m, "overview", lang)}, {"tagline", InLanguage(m, "tagline", lang)},
            {"runtime", CInt(m.<runtime>.Value)}, {"release_date", m.<release_date>.Value},
            {"vote_average", Double.Parse(m.<vote_average>.Value, System.Globalization.CultureInfo.InvariantCulture)},
            {"vote_count", CInt(m.<vote_count>.Value)},
            {"backdrop_path", m.<backdrop>.Value}, {"poster_path", m.<poster>.Value}}
        movie("genres") = Names(m.<genre>)
        movie("production_companies") = Names(m.<company>)
        movie("production_countries") = Names(m.<country>)
        Dim collection As XElement = m.<collection>.FirstOrDefault
        If collection Is Nothing Then
            movie("belongs_to_collection") = JValue.CreateNull
        Else
            movie("belongs_to_collection") = New JObject From {{"name", collection.@name}, {"poster_path", collection.@poster}, {"backdrop_path", collection.@backdrop}}
        End If
        ' Releases, credits and images are added to every movie answer in this stub, whereas TMDb
        ' includes them only when append_to_response names them.
        movie("releases") = New JObject From {{"countries", New JArray(m.<certification>.Select(Function(c) New JObject From {{"iso_3166_1", c.@country}, {"certification", c.Value}}))}}
        movie("credits") = New JObject From {
            {"cast", New JArray(m.<cast>.Select(Function(c) New JObject From {{"character", c.@character}, {"name", c.@name}, {"profile_path", Nullable(c.@profile)}}))},
            {"crew", New JArray(m.<crew>.Select(Function(c) New JObject From {{"department", c.@department}, {"name", c.@name}, {"profile_path", Nullable(c.@profile)}}))}}
        movie("images") = New JObject From {
            {"backdrops", New JArray(m.<backdrop>.Select(Function(b) New JObject From {{"file_path", b.Value}}))},
            {"posters", New JArray(m.<poster>.Select(Function(p) New JObject From {{"file_path", p.Value}}))}}
        Return movie
    End Function

    Private Function Names(items As IEnumerable(Of XElement)) As JArray
        Return New JArray(items.Select(Function(i) New JObject From {{"name", i.Value}}))
    End Function

    Private Function Nullable(value As String) As JToken
        Return If(String.IsNullOrEmpty(value), JValue.CreateNull, New JValue(value))
    End Function

#End Region

#Region "OMDb, myapifilms, fanart.tv, chapterdb"

    Private Function Omdb(imdb As String) As JToken
        Dim m As XElement = FindMovie(imdb)
        If m Is Nothing Then m = Catalogue.<show>.FirstOrDefault(Function(s) s.<Series>.<IMDB_ID>.Value = imdb)
        If m Is Nothing Then Return New JObject From {{"Response", "False"}, {"Error", "Incorrect IMDb ID."}}
        ' Only these four fields come back for a found title; OMDb's answer also holds Title,
        ' Year, Plot and more, which this stub leaves out.
        Return New JObject From {{"imdbRating", m.<imdb_rating>.Value}, {"imdbVotes", m.<imdb_votes>.Value},
                                 {"Runtime", If(m.<runtime>.Value Is Nothing, "N/A", m.<runtime>.Value & " min")}, {"Response", "True"}}
    End Function

    Private Function MyApiFilms(m As XElement) As JToken
        If m Is Nothing Then Return New JObject From {{"error", New JObject From {{"message", "Movie not found"}}}}
        Return New JObject From {{"data", New JObject From {{"movies", New JArray(New JObject From {{"idIMDB", m.@imdb}, {"rated", m.<rated>.Value}})}}}}
    End Function

    ''' <summary>One array per image type; every element carries the same keys.</summary>
    Private Function FanartArrays(item As XElement, result As JObject) As JObject
        For Each group In item.<fanart>.GroupBy(Function(f) f.@type)
            result(group.Key) = New JArray(group.Select(Function(f, n) FanartEntry(f, n)))
        Next
        Return result
    End Function

    Private Function FanartEntry(f As XElement, n As Integer) As JObject
        ' likes is a fixed "0" in this stub, where fanart.tv reports each image's real count of
        ' likes.
        Dim entry As New JObject From {{"id", (n + 1).ToString}, {"url", f.@url}, {"lang", f.@lang}, {"likes", "0"}}
        If f.@season IsNot Nothing Then entry("season") = f.@season
        Return entry
    End Function

    Private Function FanartMovie(m As XElement) As JToken
        If m Is Nothing OrElse Not m.<fanart>.Any Then Return Nothing
        Return FanartArrays(m, New JObject From {{"name", InLanguage(m, "title", "en")}, {"tmdb_id", m.@id}, {"imdb_id", m.@imdb}})
    End Function

    Private Function FanartShow(s As XElement) As JToken
        If s Is Nothing OrElse Not s.<fanart>.Any Then Return Nothing
        Return FanartArrays(s, New JObject From {{"name", s.<Series>.<SeriesName>.Value}, {"thetvdb_id", s.<Series>.<id>.Value}})
    End Function

    ''' <summary>Always well-formed: an empty result list when no title matches.</summary>
    Private Function ChapterSearch(title As String) As XElement
        Dim results = <results/>
        For Each m As XElement In Catalogue.<movie>
            If Not m.Elements("title").Any(Function(t) t.Value.ToLower = title.ToLower) AndAlso m.<original_title>.Value.ToLower <> title.ToLower Then Continue For
            For Each c As XElement In m.<chapters>
                Dim times As String = String.Join(";", c.<chapter>.Select(Function(ch) ch.@time))
                Dim hash As String = BitConverter.ToString(MD5.Create.ComputeHash(Encoding.UTF8.GetBytes(times))).Replace("-", "")
                results.Add(<chapterInfo>
                                <title><%= m.<original_title>.Value %></title>
                                <chapterSetId><%= c.@id %></chapterSetId>
                                <duration><%= c.@duration %></duration>
                                <hash><%= hash %></hash>
                                <type>DVD</type>
                                <chapters><%= c.<chapter>.Select(Function(ch) <chapter time=<%= ch.@time %> name=<%= ch.@name %>/>) %></chapters>
                            </chapterInfo>)
            Next
        Next
        Return results
    End Function

#End Region

#Region "TheTVDB"

    Private Function TvdbSearch(name As String) As XElement
        Dim data = <Data/>
        For Each s As XElement In Catalogue.<show>
            Dim series As XElement = s.<Series>.First
            If Matches(series.<SeriesName>.Value, name) OrElse Matches(series.<AliasNames>.Value, name) Then
                data.Add(<Series>
                             <seriesid><%= series.<id>.Value %></seriesid>
                             <SeriesName><%= series.<SeriesName>.Value %></SeriesName>
                             <AliasNames><%= series.<AliasNames>.Value %></AliasNames>
                         </Series>)
            End If
        Next
        Return data
    End Function

    ''' <summary>The series zip: "&lt;lang&gt;.xml" with the series and its episodes, and actors.xml.</summary>
    Private Function SeriesZip(show As XElement, lang As String) As Byte()
        Using buffer As New MemoryStream
            Using zip As New ZipArchive(buffer, ZipArchiveMode.Create, True)
                ' The zip holds only the language file and actors.xml; TheTVDB's series zip also
                ' carries banners.xml.
                AddEntry(zip, lang & ".xml", <Data><%= show.<Series> %><%= show.<Episode> %></Data>)
                AddEntry(zip, "actors.xml", <Actors><%= show.<Actor> %></Actors>)
            End Using
            Return buffer.ToArray
        End Using
    End Function

    Private Sub AddEntry(zip As ZipArchive, name As String, content As XElement)
        Using writer As New StreamWriter(zip.CreateEntry(name).Open, New UTF8Encoding(False))
            writer.Write("<?xml version=""1.0"" encoding=""UTF-8"" ?>" & vbLf & content.ToString)
        End Using
    End Sub

#End Region

    ''' <summary>A blank image, "-1920x1080" in the name sets its size, else 400x300.</summary>
    Private Function Placeholder(path As String) As Byte()
        Dim size = System.Text.RegularExpressions.Regex.Match(path, "-(\d+)x(\d+)\.")
        Dim width As Integer = If(size.Success, CInt(size.Groups(1).Value), 400)
        Dim height As Integer = If(size.Success, CInt(size.Groups(2).Value), 300)
        Using image As New Bitmap(width, height), g As Graphics = Graphics.FromImage(image), buffer As New MemoryStream
            g.Clear(Color.SlateGray)
            image.Save(buffer, If(path.ToLower.EndsWith(".png"), Imaging.ImageFormat.Png, Imaging.ImageFormat.Jpeg))
            Return buffer.ToArray
        End Using
    End Function

End Module
