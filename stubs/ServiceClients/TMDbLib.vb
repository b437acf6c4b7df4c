' Stand-in for the film database's client library (TMDbLib), which no registry here serves: only
' the types and members that nfo4MPv3 calls. It asks the film database's v3 JSON API at the base
' URL it is given and reads the answers with Newtonsoft.Json.
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Serialization
Imports TMDbLib.Objects.Find
Imports TMDbLib.Objects.General
Imports TMDbLib.Objects.Movies
Imports TMDbLib.Objects.Search
Imports TMDbLib.Objects.TvShows

Namespace TMDbLib.Client
    Public Class TMDbClient
        Private ReadOnly ApiKey As String
        Private ReadOnly BaseUrl As String
        Private Shared ReadOnly Settings As New JsonSerializerSettings With {
            .ContractResolver = New DefaultContractResolver With {.NamingStrategy = New SnakeCaseNamingStrategy}}

        ''' <summary>
        ''' useSsl defaults to False here, so requests go over plain http unless asked, while the
        ''' library defaults it to true; the serializer argument is ignored.
        ''' </summary>
        Public Sub New(apiKey As String, Optional useSsl As Boolean = False, Optional baseUrl As String = "api.themoviedb.org", Optional serializer As Object = Nothing)
            Me.ApiKey = apiKey
            Me.BaseUrl = If(useSsl, "https://", "http://") & baseUrl & "/3/"
        End Sub

        ''' <summary>
        ''' Nothing when the service does not know the id (404), as the real library does.
        ''' </summary>
        Private Async Function GetAsync(Of T)(path As String, ParamArray query As String()) As Task(Of T)
            ' Failures other than 404 come out as WebException from WebClient, not as the
            ' library's own exception types.
            Dim url As String = BaseUrl & path & "?api_key=" & Uri.EscapeDataString(ApiKey)
            For i As Integer = 0 To query.Length - 2 Step 2
                If query(i + 1) <> "" Then url &= "&" & query(i) & "=" & Uri.EscapeDataString(query(i + 1))
            Next
            Using client As New Net.WebClient With {.Encoding = Text.Encoding.UTF8}
                Try
                    Return JsonConvert.DeserializeObject(Of T)(Await client.DownloadStringTaskAsync(url), Settings)
                Catch ex As Net.WebException When TypeOf ex.Response Is Net.HttpWebResponse AndAlso
                        DirectCast(ex.Response, Net.HttpWebResponse).StatusCode = Net.HttpStatusCode.NotFound
                    Return Nothing
                End Try
            End Using
        End Function

        ''' <summary>
        ''' The names of the set flags, lower case and joined by commas, as append_to_response wants.
        ''' </summary>
        Private Shared Function Append(methods As [Enum]) As String
            ' The library takes these names from attributes on its enum members; here they come
            ' from the member names, so ExternalIds gives "External_Ids" and then external_ids,
            ' and a new member must be named to fit.
            Return String.Join(",", [Enum].GetValues(methods.GetType).Cast(Of [Enum]).Where(Function(m) Convert.ToInt32(m) <> 0 AndAlso methods.HasFlag(m)).Select(Function(m) Text.RegularExpressions.Regex.Replace(m.ToString, "(?<=.)([A-Z])", "_$1").ToLower))
        End Function

        Public Function SearchMovieAsync(query As String, Optional language As String = "", Optional page As Integer = 0, Optional includeAdult As Boolean = False, Optional year As Integer = 0) As Task(Of SearchContainer(Of SearchMovie))
            Return GetAsync(Of SearchContainer(Of SearchMovie))("search/movie", "query", query, "language", language, "page", If(page > 0, page.ToString, ""), "include_adult", includeAdult.ToString.ToLower, "year", If(year > 0, year.ToString, ""))
        End Function

        Public Function GetMovieAsync(imdbOrTmdbId As String, language As String, Optional extraMethods As MovieMethods = MovieMethods.Undefined) As Task(Of Movie)
            Return GetAsync(Of Movie)("movie/" & imdbOrTmdbId, "language", language, "append_to_response", Append(extraMethods))
        End Function

        Public Function SearchTvShowAsync(query As String) As Task(Of SearchContainer(Of SearchTv))
            Return GetAsync(Of SearchContainer(Of SearchTv))("search/tv", "query", query)
        End Function

        Public Function GetTvShowAsync(id As Integer, Optional extraMethods As TvShowMethods = TvShowMethods.Undefined, Optional language As String = "") As Task(Of TvShow)
            Return GetAsync(Of TvShow)("tv/" & id, "language", language, "append_to_response", Append(extraMethods))
        End Function

        Public Function GetTvSeasonAsync(tvShowId As Integer, seasonNumber As Integer, Optional extraMethods As TvSeasonMethods = TvSeasonMethods.Undefined, Optional language As String = "") As Task(Of TvSeason)
            Return GetAsync(Of TvSeason)("tv/" & tvShowId & "/season/" & seasonNumber, "language", language, "append_to_response", Append(extraMethods))
        End Function

        Public Function FindAsync(source As FindExternalSource, id As String) As Task(Of FindContainer)
            Return GetAsync(Of FindContainer)("find/" & id, "external_source", source.ToString.ToLower & "_id")
        End Function
    End Class
End Namespace

Namespace TMDbLib.Objects.General
    Public Class Genre
        Public Property Id As Integer
        Public Property Name As String
    End Class

    Public Class Crew
        Public Property Name As String
        Public Property Job As String
        Public Property ProfilePath As String
    End Class
End Namespace

Namespace TMDbLib.Objects.Search
    ''' <summary>
    ''' Only the page and its results are kept; the library's container also carries the total page
    ''' and result counts.
    ''' </summary>
    Public Class SearchContainer(Of T)
        Public Property Page As Integer
        Public Property Results As New List(Of T)
    End Class

    Public Class SearchMovie
        Public Property Id As Integer
        Public Property Title As String
        Public Property OriginalTitle As String
    End Class

    Public Class SearchTv
        Public Property Id As Integer
        Public Property Name As String
        Public Property OriginalName As String
    End Class
End Namespace

Namespace TMDbLib.Objects.Find
    Public Enum FindExternalSource
        Imdb
        TvDb
    End Enum

    Public Class FindContainer
        Public Property TvResults As New List(Of SearchTv)
    End Class
End Namespace

Namespace TMDbLib.Objects.Movies
    ''' <summary>
    ''' The flag values need not match the library's; only their names reach the request.
    ''' </summary>
    <Flags>
    Public Enum MovieMethods
        Undefined = 0
        Credits = 1
        Images = 2
        Releases = 4
    End Enum

    Public Class Movie
        Public Property Id As Integer
        Public Property ImdbId As String
        Public Property Title As String
        Public Property OriginalTitle As String
        Public Property Overview As String
        Public Property Tagline As String
        Public Property ReleaseDate As Date?
        Public Property Runtime As Integer?
        Public Property VoteAverage As Double
        Public Property VoteCount As Integer
        Public Property Status As String
        Public Property BackdropPath As String
        Public Property PosterPath As String
        Public Property Genres As List(Of Genre)
        Public Property ProductionCompanies As List(Of ProductionCompany)
        Public Property ProductionCountries As List(Of ProductionCountry)
        Public Property Releases As Releases
        Public Property Credits As Credits
        Public Property BelongsToCollection As SearchCollection
    End Class

    Public Class ProductionCompany
        Public Property Name As String
    End Class

    Public Class ProductionCountry
        Public Property Name As String
    End Class

    Public Class Releases
        Public Property Countries As List(Of Country)
    End Class

    Public Class Country
        Public Property Iso_3166_1 As String
        Public Property Certification As String
    End Class

    Public Class Credits
        Public Property Cast As List(Of Cast)
        Public Property Crew As List(Of Crew)
    End Class

    Public Class Cast
        Public Property Name As String
        Public Property Character As String
        Public Property ProfilePath As String
    End Class

    Public Class SearchCollection
        Public Property Name As String
        Public Property PosterPath As String
        Public Property BackdropPath As String
    End Class
End Namespace

Namespace TMDbLib.Objects.TvShows
    <Flags>
    Public Enum TvShowMethods
        Undefined = 0
        Credits = 1
        Images = 2
        ExternalIds = 4
        ContentRatings = 8
    End Enum

    <Flags>
    Public Enum TvSeasonMethods
        Undefined = 0
        Credits = 1
        Images = 2
        ExternalIds = 4
    End Enum

    ''' <summary>
    ''' TvShow, TvSeason and their lists start out empty, not null, so a part the answer lacks reads
    ''' as empty here, whereas the library leaves unrequested parts null.
    ''' </summary>
    Public Class TvShow
        Public Property Id As Integer
        Public Property Name As String
        Public Property OriginalName As String
        Public Property Overview As String
        Public Property FirstAirDate As Date?
        Public Property VoteAverage As Double
        Public Property VoteCount As Integer
        Public Property Status As String
        Public Property BackdropPath As String
        Public Property PosterPath As String
        Public Property ExternalIds As New ExternalIds
        Public Property Networks As New List(Of Network)
        Public Property Genres As New List(Of Genre)
        Public Property ContentRatings As New ContentRatings
        Public Property Credits As New Credits
        Public Property Seasons As New List(Of SearchTvSeason)
    End Class

    Public Class ExternalIds
        Public Property ImdbId As String
        Public Property TvdbId As String
    End Class

    Public Class Network
        Public Property Name As String
    End Class

    Public Class ContentRatings
        Public Property Results As New List(Of ContentRating)
    End Class

    Public Class ContentRating
        Public Property Iso_3166_1 As String
        Public Property Rating As String
    End Class

    Public Class Credits
        Public Property Cast As New List(Of Cast)
        Public Property Crew As New List(Of Crew)
    End Class

    Public Class Cast
        Inherits Movies.Cast
    End Class

    Public Class SearchTvSeason
        Public Property SeasonNumber As Integer
    End Class

    Public Class TvSeason
        Public Property Id As Integer?
        Public Property SeasonNumber As Integer
        Public Property Name As String
        Public Property Overview As String
        Public Property PosterPath As String
        Public Property Credits As New Credits
        Public Property Episodes As New List(Of TvSeasonEpisode)
    End Class

    Public Class TvSeasonEpisode
        Public Property Id As Integer
        Public Property EpisodeNumber As Integer
        Public Property Name As String
        Public Property Overview As String
        Public Property AirDate As Date?
        Public Property StillPath As String
        Public Property Crew As New List(Of Crew)
    End Class
End Namespace
