' Stand-in for the series database's client library (TheTVDBSharp), which no registry here serves:
' only the types and members that nfo4MPv3 calls. It asks the series database's XML API at the
' base URL it is given and reads the answers with System.Xml.
Imports System.Xml
Imports TheTVDBSharp.Models

Namespace TheTVDBSharp
    Public Class TheTVDBManager
        Private ReadOnly ApiKey As String
        Private ReadOnly BaseUrl As String

        Public Sub New(apiKey As String, baseUrl As String)
            Me.ApiKey = apiKey
            Me.BaseUrl = baseUrl.TrimEnd("/"c) & "/api/"
        End Sub

        Private Async Function LoadAsync(path As String) As Task(Of XmlDocument)
            Using client As New Net.WebClient With {.Encoding = System.Text.Encoding.UTF8}
                Dim doc As New XmlDocument With {.XmlResolver = Nothing}
                doc.LoadXml(Await client.DownloadStringTaskAsync(BaseUrl & path))
                Return doc
            End Using
        End Function

        Public Async Function SearchSeries(name As String, language As Language) As Task(Of IReadOnlyCollection(Of Series))
            Dim doc As XmlDocument = Await LoadAsync("GetSeries.php?seriesname=" & Uri.EscapeDataString(name) & "&language=" & language.Abbreviation)
            Return doc.SelectNodes("Data/Series").Cast(Of XmlNode).Select(Function(n) Series.FromXml(n)).ToList
        End Function

        ''' <summary>
        ''' With loadFull the episodes, banners and actors are loaded too. An unknown id throws.
        ''' </summary>
        Public Async Function GetSeries(id As UInteger, language As Language, loadFull As Boolean) As Task(Of Series)
            Dim path As String = ApiKey & "/series/" & id & "/"
            Dim doc As XmlDocument = Await LoadAsync(path & If(loadFull, "all/", "") & language.Abbreviation & ".xml")
            Dim result As Series = Series.FromXml(doc.SelectSingleNode("Data/Series"))
            If loadFull Then
                result.Episodes = doc.SelectNodes("Data/Episode").Cast(Of XmlNode).Select(Function(n) Episode.FromXml(n)).ToList
                result.Banners = (Await LoadAsync(path & "banners.xml")).SelectNodes("Banners/Banner").Cast(Of XmlNode).Select(Function(n) Banner.FromXml(n)).ToList
                result.Actors = (Await LoadAsync(path & "actors.xml")).SelectNodes("Actors/Actor").Cast(Of XmlNode).Select(Function(n) New Actor With {
                    .Name = Text(n, "Name"), .Role = Text(n, "Role"), .ImageRemotePath = Text(n, "Image")}).ToList
            End If
            Return result
        End Function

        Friend Shared Function Text(node As XmlNode, name As String) As String
            Return If(node.SelectSingleNode(name)?.InnerText, "").Trim
        End Function

        Friend Shared Function Number(node As XmlNode, name As String) As Integer?
            Dim value As Double
            If Double.TryParse(Text(node, name), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, value) Then Return CInt(value)
            Return Nothing
        End Function
    End Class
End Namespace

Namespace TheTVDBSharp.Models
    ''' <summary>
    ''' The series database's languages; Abbreviation gives the code that its URLs use.
    ''' </summary>
    Public Enum Language
        Chinese
        Croatian
        Czech
        Dansk
        Deutsch
        English
        Español
        Français
        Greek
        Hebrew
        Italiano
        Japanese
        Korean
        Magyar
        Nederlands
        Norsk
        Polski
        Portuguese
        Russian
        Slovenian
        Suomeksi
        Svenska
        Turkish
    End Enum

    Public Module LanguageCodes
        Private ReadOnly Codes As String() = {"zh", "hr", "cs", "da", "de", "en", "es", "fr", "el", "he", "it", "ja", "ko", "hu", "nl", "no", "pl", "pt", "ru", "sl", "fi", "sv", "tr"}

        <Runtime.CompilerServices.Extension>
        Public Function Abbreviation(language As Language) As String
            Return Codes(language)
        End Function

        Friend Function FromAbbreviation(code As String) As Language?
            Dim index As Integer = Array.IndexOf(Codes, code.ToLower)
            Return If(index < 0, Nothing, CType(index, Language?))
        End Function
    End Module

    Public Class Series
        Public Property Id As UInteger
        Public Property Title As String
        Public Property Description As String
        Public Property FirstAired As Date?
        Public Property ImdbId As String
        Public Property Rating As Double?
        Public Property RatingCount As Integer?
        Public Property Status As String
        Public Property Network As String
        Public Property Genres As IReadOnlyCollection(Of String)
        Public Property BannerRemotePath As String
        Public Property FanartRemotePath As String
        Public Property PosterRemotePath As String
        Public Property Episodes As IReadOnlyCollection(Of Episode) = New List(Of Episode)
        Public Property Banners As IReadOnlyCollection(Of Banner) = New List(Of Banner)
        Public Property Actors As IReadOnlyCollection(Of Actor)

        Friend Shared Function FromXml(n As XmlNode) As Series
            Dim s As New Series With {
                .Id = CUInt(TheTVDBManager.Number(n, "id").GetValueOrDefault(TheTVDBManager.Number(n, "seriesid").GetValueOrDefault)),
                .Title = TheTVDBManager.Text(n, "SeriesName"), .Description = TheTVDBManager.Text(n, "Overview"),
                .ImdbId = TheTVDBManager.Text(n, "IMDB_ID"), .Status = TheTVDBManager.Text(n, "Status"), .Network = TheTVDBManager.Text(n, "Network"),
                .RatingCount = TheTVDBManager.Number(n, "RatingCount"),
                .Genres = TheTVDBManager.Text(n, "Genre").Split({"|"c}, StringSplitOptions.RemoveEmptyEntries),
                .BannerRemotePath = TheTVDBManager.Text(n, "banner"), .FanartRemotePath = TheTVDBManager.Text(n, "fanart"), .PosterRemotePath = TheTVDBManager.Text(n, "poster")}
            Dim rating As Double
            If Double.TryParse(TheTVDBManager.Text(n, "Rating"), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, rating) Then s.Rating = rating
            Dim aired As Date
            If Date.TryParseExact(TheTVDBManager.Text(n, "FirstAired"), "yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, aired) Then s.FirstAired = aired
            Return s
        End Function
    End Class

    Public Class Episode
        Public Property Id As UInteger
        Public Property SeasonId As UInteger
        Public Property SeasonNumber As Integer
        Public Property Number As Integer
        Public Property Title As String
        Public Property Description As String
        Public Property ThumbRemotePath As String

        Friend Shared Function FromXml(n As XmlNode) As Episode
            Return New Episode With {
                .Id = CUInt(TheTVDBManager.Number(n, "id").GetValueOrDefault), .SeasonId = CUInt(TheTVDBManager.Number(n, "seasonid").GetValueOrDefault),
                .SeasonNumber = TheTVDBManager.Number(n, "SeasonNumber").GetValueOrDefault, .Number = TheTVDBManager.Number(n, "EpisodeNumber").GetValueOrDefault,
                .Title = TheTVDBManager.Text(n, "EpisodeName"), .Description = TheTVDBManager.Text(n, "Overview"), .ThumbRemotePath = TheTVDBManager.Text(n, "filename")}
        End Function
    End Class

    Public Class Actor
        Public Property Name As String
        Public Property Role As String
        Public Property ImageRemotePath As String
    End Class

    ''' <summary>
    ''' A banner of the series database: "season" ones are SeasonBanner, "series" ones SeriesBanner,
    ''' posters and fanart plain Banner.
    ''' </summary>
    Public Class Banner
        Public Property RemotePath As String
        Public Property Language As Language?

        Friend Shared Function FromXml(n As XmlNode) As Banner
            Dim b As Banner
            Select Case TheTVDBManager.Text(n, "BannerType").ToLower
                Case "season" : b = New SeasonBanner With {.Season = TheTVDBManager.Number(n, "Season").GetValueOrDefault}
                Case "series" : b = New SeriesBanner
                Case Else : b = New Banner
            End Select
            b.RemotePath = TheTVDBManager.Text(n, "BannerPath")
            b.Language = FromAbbreviation(TheTVDBManager.Text(n, "Language"))
            Return b
        End Function
    End Class

    Public Class SeasonBanner
        Inherits Banner
        Public Property Season As Integer
    End Class

    Public Class SeriesBanner
        Inherits Banner
    End Class
End Namespace
