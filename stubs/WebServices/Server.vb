' Stand-in for the web services that nfo4MPv3 calls (the film database, the artwork service, the
' series database, the chapter database and the image hosts), which can't be reached here. It runs
' as an HTTP proxy on http://*:<port>/ (port from the command line): with
' http_proxy=http://127.0.0.1:<port> every http request reaches it with its real host name. It
' answers from catalog.json beside it; searches are computed over the catalog, images are blank
' placeholders made on the fly, and anything unknown gets 404.
Imports System.Drawing
Imports System.Net
Imports System.Text.RegularExpressions
Imports Newtonsoft.Json.Linq

Module Server
    Private Catalog As JObject

    Sub Main(args As String())
        Catalog = JObject.Parse(IO.File.ReadAllText(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "catalog.json")))
        Dim listener As New HttpListener
        listener.Prefixes.Add("http://*:" & args(0) & "/")
        listener.Start()
        Console.WriteLine("Listening on port " & args(0))
        Do
            Dim context As HttpListenerContext = listener.GetContext
            Try
                Answer(context)
            Catch ex As Exception
                Console.WriteLine(ex.ToString)
                context.Response.StatusCode = 500
            End Try
            context.Response.Close()
        Loop
    End Sub

    Private Sub Answer(context As HttpListenerContext)
        Dim url As Uri = context.Request.Url
        Dim query = Web.HttpUtility.ParseQueryString(url.Query)
        Dim lang As String = If(query("language"), "en")
        Dim path As String = url.AbsolutePath
        Dim m As Match
        Console.WriteLine(url.ToString)
        Select Case True
            ' No api_key is checked for any host; the real services refuse requests without a
            ' valid key.
            Case url.Host = "api.themoviedb.org"
                Dim movies As JArray = Catalog("movies"), shows As JArray = Catalog("tv")
                m = Regex.Match(path, "^/3/(search/movie|search/tv|movie/(?<id>\w+)|tv/(?<id>\d+)(/season/(?<season>\d+))?|find/(?<id>\w+))$")
                If Not m.Success Then Exit Select
                Select Case True
                    Case path = "/3/search/movie"
                        Dim found = movies.Where(Function(f) Matches(Localize(f, lang), query("query"), "title", "original_title") AndAlso
                                                     (query("year") Is Nothing OrElse CStr(f("release_date")).StartsWith(query("year"))))
                        ' Every match comes back on page 1, without the total_pages and
                        ' total_results that the film database sends.
                        SendJson(context, New JObject(New JProperty("page", 1), New JProperty("results", found.Select(Function(f) Summary(Localize(f, lang), "id", "title", "original_title", "release_date")))))
                    Case path = "/3/search/tv"
                        Dim found = shows.Where(Function(s) Matches(Localize(s, lang), query("query"), "name", "original_name"))
                        SendJson(context, New JObject(New JProperty("page", 1), New JProperty("results", found.Select(Function(s) Summary(Localize(s, lang), "id", "name", "original_name")))))
                    Case path.StartsWith("/3/movie/")
                        Dim film = movies.FirstOrDefault(Function(f) CStr(f("id")) = m.Groups("id").Value OrElse CStr(f("imdb_id")) = m.Groups("id").Value)
                        If film IsNot Nothing Then SendJson(context, Localize(film, lang))
                    Case path.StartsWith("/3/find/")
                        ' Only the tvdb_id source is answered and only tv_results is returned; the
                        ' real find answer also has movie_results and the other result lists.
                        Dim found = shows.Where(Function(s) query("external_source") = "tvdb_id" AndAlso CStr(s("external_ids")("tvdb_id")) = m.Groups("id").Value)
                        SendJson(context, New JObject(New JProperty("tv_results", found.Select(Function(s) Summary(Localize(s, lang), "id", "name", "original_name")))))
                    Case Else
                        Dim show = shows.FirstOrDefault(Function(s) CStr(s("id")) = m.Groups("id").Value)
                        If show Is Nothing Then Exit Select
                        show = Localize(show, lang)
                        ' The whole catalog entry is sent whatever append_to_response asks for, so
                        ' credits, external ids and content ratings come back unrequested, unlike
                        ' the film database.
                        If Not m.Groups("season").Success Then
                            For Each season As JObject In show("seasons")
                                season.Remove("episodes")
                            Next
                            SendJson(context, show)
                        Else
                            Dim season = show("seasons").FirstOrDefault(Function(s) CStr(s("season_number")) = m.Groups("season").Value)
                            If season IsNot Nothing Then SendJson(context, season)
                        End If
                End Select
            Case url.Host = "webservice.fanart.tv"
                m = Regex.Match(path, "^/v3/(?<kind>movies|tv)/(?<id>\w+)$")
                If m.Success AndAlso Catalog("fanart")(m.Groups("kind").Value)(m.Groups("id").Value) IsNot Nothing Then
                    SendJson(context, Catalog("fanart")(m.Groups("kind").Value)(m.Groups("id").Value))
                End If
            Case url.Host = "thetvdb.com" AndAlso Not path.StartsWith("/banners/")
                Dim series As JArray = Catalog("tvdb")
                If path = "/api/GetSeries.php" Then
                    lang = query("language")
                    Dim found = series.Where(Function(s) Matches(Localize(s, lang), query("seriesname"), "SeriesName"))
                    ' Each hit carries only seriesid and SeriesName; the series database's search
                    ' answer also gives fields such as the overview, banner and first-aired date.
                    SendXml(context, New XElement("Data", found.Select(Function(s) New XElement("Series", New XElement("seriesid", CStr(s("id"))), New XElement("SeriesName", CStr(Localize(s, lang)("SeriesName")))))))
                    Exit Select
                End If
                m = Regex.Match(path, "^/api/\w+/series/(?<id>\d+)/(?<all>all/)?((?<lang>[a-z]{2})\.xml|(?<list>banners|actors)\.xml)$")
                Dim one = series.FirstOrDefault(Function(s) m.Success AndAlso CStr(s("id")) = m.Groups("id").Value)
                If one Is Nothing Then Exit Select
                one = Localize(one, If(m.Groups("lang").Success, m.Groups("lang").Value, "en"))
                Select Case m.Groups("list").Value
                    Case "banners" : SendXml(context, New XElement("Banners", one("banners").Select(Function(b) ToXml("Banner", b))))
                    Case "actors" : SendXml(context, New XElement("Actors", one("actors").Select(Function(a) ToXml("Actor", a))))
                    Case Else
                        Dim data As New XElement("Data", ToXml("Series", one))
                        If m.Groups("all").Success Then data.Add(one("episodes").Select(Function(e) ToXml("Episode", e)))
                        SendXml(context, data)
                End Select
            Case url.Host = "chapterdb.org" AndAlso path = "/chapters/search"
                Dim found = Catalog("chapters").Where(Function(c) Matches(c, query("title"), "title"))
                SendXml(context, New XElement("results", found.Select(Function(c) New XElement("chapterInfo",
                    New XElement("title", CStr(c("title"))), New XElement("ref", New XElement("chapterSetId", CStr(c("chapterSetId")))),
                    New XElement("source", New XElement("type", CStr(c("type"))), New XElement("hash", CStr(c("hash"))), New XElement("duration", CStr(c("duration")))),
                    New XElement("chapters", c("chapters").Select(Function(ch) New XElement("chapter", New XAttribute("name", CStr(ch("name"))), New XAttribute("time", CStr(ch("time"))))))))))
            Case {"image.tmdb.org", "assets.fanart.tv", "thetvdb.com"}.Contains(url.Host) AndAlso Regex.IsMatch(path, "\.(jpg|png)$")
                SendImage(context, path)
        End Select
        ' An unknown path gets 404 with an empty body, where the film database would send a JSON
        ' error object.
        If context.Response.StatusCode = 200 AndAlso context.Response.ContentType Is Nothing Then context.Response.StatusCode = 404
    End Sub

    ''' <summary>
    ''' A copy in the language: every object's two-letter member ("de") overrides its fields, and
    ''' all such members are dropped.
    ''' </summary>
    Private Function Localize(token As JToken, lang As String) As JToken
        Dim copy As JToken = token.DeepClone
        For Each obj As JObject In DirectCast(copy, JContainer).DescendantsAndSelf.OfType(Of JObject).ToList
            Dim local As JObject = TryCast(obj(If(lang, "en")), JObject)
            For Each p As JProperty In obj.Properties.Where(Function(x) Regex.IsMatch(x.Name, "^[a-z]{2}$") AndAlso TypeOf x.Value Is JObject).ToList
                p.Remove()
            Next
            If local IsNot Nothing Then
                For Each p As JProperty In local.Properties
                    obj(p.Name) = p.Value
                Next
            End If
        Next
        Return copy
    End Function

    ''' <summary>
    ''' True when every word of the query is a word of one of the fields, compared without case.
    ''' </summary>
    Private Function Matches(item As JToken, searched As String, ParamArray fields As String()) As Boolean
        Dim words = Regex.Split(If(searched, "").ToLower, "\W+").Where(Function(w) w <> "").ToList
        Dim known = fields.SelectMany(Function(f) Regex.Split(CStr(item(f)).ToLower, "\W+")).ToList
        Return words.Count > 0 AndAlso words.All(Function(w) known.Contains(w))
    End Function

    Private Function Summary(item As JToken, ParamArray fields As String()) As JObject
        Return New JObject(fields.Select(Function(f) New JProperty(f, item(f))))
    End Function

    Private Function ToXml(name As String, item As JToken) As XElement
        Return New XElement(name, DirectCast(item, JObject).Properties.Where(Function(p) TypeOf p.Value Is JValue).Select(Function(p) New XElement(p.Name, CStr(p.Value))))
    End Function

    Private Sub Send(context As HttpListenerContext, contentType As String, body As Byte())
        context.Response.ContentType = contentType
        context.Response.ContentLength64 = body.Length
        context.Response.OutputStream.Write(body, 0, body.Length)
    End Sub

    Private Sub SendJson(context As HttpListenerContext, value As JToken)
        Send(context, "application/json; charset=utf-8", System.Text.Encoding.UTF8.GetBytes(value.ToString))
    End Sub

    Private Sub SendXml(context As HttpListenerContext, root As XElement)
        Send(context, "text/xml; charset=utf-8", System.Text.Encoding.UTF8.GetBytes(New XDocument(New XDeclaration("1.0", "UTF-8", Nothing), root).ToString))
    End Sub

    ''' <summary>
    ''' A blank image sized for its kind, taken from the file name: posters 2:3, banners 758:140,
    ''' discs square, logos 400:155, everything else 16:9.
    ''' </summary>
    Private Sub SendImage(context As HttpListenerContext, path As String)
        ' Only the file name counts, so the size segment of a film-database image path, such as
        ' w500 or original, makes no difference.
        Dim name As String = IO.Path.GetFileName(path).ToLower
        Dim size As Size = If(name.Contains("poster"), New Size(200, 300), If(name.Contains("banner"), New Size(379, 70),
                           If(name.Contains("disc"), New Size(200, 200), If(name.Contains("logo"), New Size(200, 78), New Size(320, 180)))))
        Using bmp As New Bitmap(size.Width, size.Height), g As Graphics = Graphics.FromImage(bmp), stream As New IO.MemoryStream
            g.Clear(Color.FromArgb(name.Length * 7 Mod 256, 90, 140))
            Dim png As Boolean = path.EndsWith(".png")
            bmp.Save(stream, If(png, Imaging.ImageFormat.Png, Imaging.ImageFormat.Jpeg))
            Send(context, If(png, "image/png", "image/jpeg"), stream.ToArray)
        End Using
    End Sub
End Module
