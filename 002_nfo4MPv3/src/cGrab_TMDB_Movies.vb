Imports TMDbLib.Client
Imports TMDbLib.Objects.Movies
Imports TMDbLib.Objects.Search
Imports TMDbLib.Objects.General
Class cGrab_TMDB_Movies

#Region "Fields"

    ''' <summary>
    ''' One client instance serves both the search and the detail requests of this class.
    ''' </summary>
    Dim Client As TMDbClient = New TMDbClient("YOUR_TMDB_API_KEY", False)
    ''' <summary>
    ''' SetImage prepends this prefix to the relative paths TMDB returns, for posters, backdrops and
    ''' profile pictures.
    ''' </summary>
    Dim ImageURL As String = "https://image.tmdb.org/t/p/original"

#End Region 'Fields

#Region "Structures"

    ''' <summary>
    ''' Holds the same movie fetched twice: once in the requested language and once in English, so
    ''' empty localized text can fall back to English.
    ''' </summary>
    Structure sMovie_Results
        Dim Movie_Own As Movie
        Dim Movie_EN As Movie
    End Structure

#End Region 'Structures

#Region "Methods"

    Public Function SearchMovie(ByVal strName As String, ByVal strLanguage As String, Optional ByVal intYear As Integer = 0) As List(Of cResult_SearchVideo)
        MMain.Status("Searching on TMDB...", True)

        ' Blocks until the request finishes; only the single page returned by this call is mapped
        ' into results.
        Dim Result As SearchContainer(Of SearchMovie) = Client.SearchMovieAsync(strName, strLanguage, 0, True, intYear).GetAwaiter.GetResult
        Dim Results As New List(Of cResult_SearchVideo)

        ' Each hit keeps the order the search returned; the ID is stored as text so GetMovie can
        ' take it back.
        For Each Movie As SearchMovie In Result.Results
            Dim aResult As New cResult_SearchVideo
            aResult.Name = Movie.Title
            aResult.OriginalName = Movie.OriginalTitle
            aResult.ID = Movie.Id.ToString
            aResult.Database = eDatabases.TMDB
            Results.Add(aResult)
        Next

        Return Results
    End Function

    Public Function GetMovie(ByVal ID As String, ByVal strLanguage As String, ByVal SplitMovie As cSplitMovie) As cVideo
        MMain.Status("Grabbing on TMDB...", True)
        ' Both language versions are loaded before any field is mapped; later steps read the
        ' localized version first.
        Dim Movie_R As sMovie_Results = Get_Movie(ID, strLanguage)

        Dim Movie As New cVideo

        Movie.Name = Movie_R.Movie_Own.Title
        Movie.SortTitle = Movie_R.Movie_Own.Title
        ' IIf evaluates both branches, so Movie_EN is read even when the localized overview is
        ' present; it only supplies the plot when that overview is empty.
        Movie.Plot = IIf(Not Movie_R.Movie_Own.Overview = "", Movie_R.Movie_Own.Overview, Movie_R.Movie_EN.Overview).ToString
        ' Aired and Year stay unset when there is no usable release date.
        If IsDate(Movie_R.Movie_Own.ReleaseDate) Then
            Movie.Aired = Movie_R.Movie_Own.ReleaseDate.Value.ToString("yyyy-MM-dd")
            Movie.Year = Movie_R.Movie_Own.ReleaseDate.Value.Year.ToString
        End If


        Movie.idTMDB = Movie_R.Movie_Own.Id.ToString
        Movie.idIMDB = Movie_R.Movie_Own.ImdbId
        Movie.Tagline = IIf(Not Movie_R.Movie_Own.Tagline = "", Movie_R.Movie_Own.Tagline, Movie_R.Movie_EN.Tagline).ToString
        ' If the runtime text does not parse, TryParse writes 0 into the runtime.
        Int32.TryParse(Movie_R.Movie_Own.Runtime.ToString, Movie.MediaInfo.Runtime)
        Movie.OriginalName = Movie_R.Movie_Own.OriginalTitle
        Movie.Rating = Movie_R.Movie_Own.VoteAverage
        Movie.Votes = Movie_R.Movie_Own.VoteCount
        Movie.Status = Movie_R.Movie_Own.Status

        ' Names are added only once, so duplicate genre names from the source collapse into one
        ' entry; the same applies to companies and countries below.
        If Not IsNothing(Movie_R.Movie_Own.Genres) Then
            For Each Genre In Movie_R.Movie_Own.Genres
                If Not Movie.Genres.Contains(Genre.Name) Then Movie.Genres.Add(Genre.Name)
            Next
        End If

        If Not IsNothing(Movie_R.Movie_Own.ProductionCompanies) Then
            For Each ProductionCompany In Movie_R.Movie_Own.ProductionCompanies
                If Not Movie.ProductionCompanies.Contains(ProductionCompany.Name) Then Movie.ProductionCompanies.Add(ProductionCompany.Name)
            Next
        End If

        If Not IsNothing(Movie_R.Movie_Own.ProductionCountries) Then
            For Each ProductionCountry In Movie_R.Movie_Own.ProductionCountries
                If Not Movie.ProductionCountries.Contains(ProductionCountry.Name) Then Movie.ProductionCountries.Add(ProductionCountry.Name)
            Next
        End If

        Dim CertificationEN As String = ""

        If Not IsNothing(Movie_R.Movie_Own.Releases) AndAlso Not IsNothing(Movie_R.Movie_Own.Releases.Countries) Then
            ' The country code is compared case-insensitively with the language code; if several
            ' entries match, the last one wins.
            For Each Release In Movie_R.Movie_Own.Releases.Countries
                If Release.Iso_3166_1.ToLower = strLanguage.ToLower Then Movie.Certification = Release.Certification
                If Release.Iso_3166_1.ToLower = "en" Or Release.Iso_3166_1.ToLower = "us" Then CertificationEN = Release.Certification
            Next
        End If

        ' The en/us certification is used only when no entry matched the requested code.
        If Movie.Certification = "" Then Movie.Certification = CertificationEN

        ' GetCast and GetCrew return Nothing when the movie has no credits, so these lists can be
        ' Nothing rather than empty.
        Movie.Credits.Cast = GetCast(Movie_R.Movie_Own.Credits)
        Movie.Credits.Crew = GetCrew(Movie_R.Movie_Own.Credits)
        Movie.Images.Fanart = SetImage(Movie_R.Movie_Own.BackdropPath)
        Movie.Images.Poster = SetImage(Movie_R.Movie_Own.PosterPath)

        If Not IsNothing(Movie_R.Movie_Own.BelongsToCollection) Then
            Movie.Collection = Movie_R.Movie_Own.BelongsToCollection.Name
            Movie.Images.MovieSet_Poster = SetImage(Movie_R.Movie_Own.BelongsToCollection.PosterPath)
            Movie.Images.MovieSet_Fanart = SetImage(Movie_R.Movie_Own.BelongsToCollection.BackdropPath)
        End If

        Movie.ExtraInfo = SplitMovie.Extrainfos

        ' Movies in a collection sort by collection, year and release month, for example "Alien
        ' Collection" with Aired "1979-05-25" gives "Alien Collection1979-05"; without a date only
        ' the year is appended.
        If Not Movie.Collection = "" Then Movie.SortTitle = Movie.Collection & Movie.Year & If(IsDate(Movie.Aired), "-" & CDate(Movie.Aired).Month.ToString("00"), "")
        Return Movie
    End Function

    Private Function Get_Movie(ByVal ID As String, ByVal strLanguage As String) As sMovie_Results
        Dim Res As sMovie_Results
        ' Credits, images and release data are requested along with the details, because GetMovie
        ' reads all three.
        Res.Movie_Own = Client.GetMovieAsync(ID, strLanguage, MovieMethods.Credits Or MovieMethods.Images Or MovieMethods.Releases).Result

        ' A second request is made only for a language other than English; for "en" both fields
        ' point to the same object.
        If Not strLanguage.ToLower = "en" Then
            Res.Movie_EN = Client.GetMovieAsync(ID, "en", MovieMethods.Credits Or MovieMethods.Images Or MovieMethods.Releases).Result
        Else
            Res.Movie_EN = Res.Movie_Own
        End If

        ' Both versions pass through mGrabbing.SetValues before GetMovie reads them.
        Res.Movie_Own = mGrabbing.SetValues(Res.Movie_Own)
        Res.Movie_EN = mGrabbing.SetValues(Res.Movie_EN)

        Return Res
    End Function

    Private Function SetImage(ByVal strImage As String) As String
        Dim strResult As String
        ' A Nothing path compares equal to "" in VB, so both missing and empty paths yield "".
        If Not strImage = "" Then
            strResult = ImageURL & strImage
        Else
            strResult = ""
        End If

        Return strResult
    End Function

    Private Function GetCast(ByVal Credits As TMDbLib.Objects.Movies.Credits) As List(Of cVideo_Credits_Cast)
        If IsNothing(Credits) Then Return Nothing

        Dim lCredits As New List(Of cVideo_Credits_Cast)

        ' Each cast member becomes one entry in the source order, with the profile image turned
        ' into a full URL.
        For Each Person In Credits.Cast
            Dim Credit_Cast As New cVideo_Credits_Cast
            Credit_Cast.Character = Person.Character
            Credit_Cast.Name = Person.Name
            Credit_Cast.Thumb = SetImage(Person.ProfilePath)
            lCredits.Add(Credit_Cast)
        Next

        Return lCredits
    End Function

    Private Function GetCrew(ByVal Credits As TMDbLib.Objects.Movies.Credits) As List(Of cVideo_Credits_Crew)
        If IsNothing(Credits) Then Return Nothing

        Dim lCredits As New List(Of cVideo_Credits_Crew)

        ' Crew entries keep the job title instead of a character; the rest mirrors GetCast.
        For Each Person In Credits.Crew
            Dim Credit_Crew As New cVideo_Credits_Crew
            Credit_Crew.Job = Person.Job
            Credit_Crew.Name = Person.Name
            Credit_Crew.Thumb = SetImage(Person.ProfilePath)
            lCredits.Add(Credit_Crew)
        Next

        Return lCredits
    End Function

#End Region 'Methods

End Class
