' Turns TMDB TV data into the program's own result types through a TMDbLib client, blocking on
' each async call with .Result. The search overloads produce cResult_SearchVideo lists, and
' FindTVShow maps an external id to a TMDB id. GetTVShow builds a full cVideo from the show record
' plus one Get_TVSeason call per season. Each season call also loads the English season, so that
' empty episode names and plots can fall back to it. SetImage, GetCredits_TVShow and GetCrew
' convert image paths and credit lists at every level.
Imports Newtonsoft.Json
Imports TMDbLib.Client
Imports TMDbLib.Objects.Find
Imports TMDbLib.Objects.General
Imports TMDbLib.Objects.Movies
Imports TMDbLib.Objects.Search
Imports TMDbLib.Objects.TvShows

Class cGrab_TMDB_TVShows
    Private Client As New TMDbLib.Client.TMDbClient("YOUR_TMDB_API_KEY", False, "api.themoviedb.org", Nothing)
    ''' <summary>
    ''' Prefix that SetImage puts in front of TMDB's relative image paths.
    ''' </summary>
    Private ImageURL As String = "https://image.tmdb.org/t/p/original"

    Public Function SearchTVShow(strName As String, strLanguage As String) As List(Of cResult_SearchVideo)
        MMain.Status("Searching on TMDB...", True)

        Dim Results As New List(Of cResult_SearchVideo)

        ' .Result blocks until the call completes; a failing search is not caught here and leaves
        ' the method.
        Dim xSearch = Client.SearchTvShowAsync(strName).Result

        For Each TVShow In xSearch.Results
            Dim xTvshow As New TvShow
            Try
                ' Each hit is fetched again in strLanguage so that its names follow that language.
                ' If this call throws, xTvshow keeps its blank New TvShow, so the hit is still
                ' listed with its search id but without names; only a Nothing result is skipped.
                xTvshow = Client.GetTvShowAsync(TVShow.Id, TvShowMethods.ExternalIds, strLanguage).Result
            Catch ex As Exception
            Finally
                If IsNothing(xTvshow) = False Then
                    Dim [single] As New cResult_SearchVideo
                    [single].Name = xTvshow.Name
                    [single].OriginalName = xTvshow.OriginalName
                    [single].ID = TVShow.Id.ToString
                    [single].Database = eDatabases.TMDB

                    Results.Add([single])
                End If
            End Try
        Next

        Return Results
    End Function
    Public Function SearchTVShow(id As Integer, strLanguage As String) As List(Of cResult_SearchVideo)
        MMain.Status("Searching on TMDB...", True)
        Dim Results As New List(Of cResult_SearchVideo)

        Dim xTvShow As New TvShow
        Try
            xTvShow = Client.GetTvShowAsync(id, TvShowMethods.ExternalIds, strLanguage).Result
        Catch ex As Exception
        Finally
            If IsNothing(xTvShow) = False Then
                Dim [single] As New cResult_SearchVideo
                [single].Name = xTvShow.Name
                [single].OriginalName = xTvShow.OriginalName
                [single].ID = id.ToString
                [single].Database = eDatabases.TMDB

                Results.Add([single])
            End If
        End Try

        Return Results
    End Function

    ''' <summary>
    ''' A TMDB id comes back only when exactly one TV result matches; zero or several results give
    ''' -1.
    ''' </summary>
    Public Function FindTVShow(strID As String, Typ As FindExternalSource) As Integer
        Dim xSearch As FindContainer = Client.FindAsync(Typ, strID).Result

        If xSearch.TvResults.Count = 1 Then
            Return xSearch.TvResults.Item(0).Id
        Else
            Return -1
        End If
    End Function

    Public Function GetTVShow(ID As String, strLanguage As String) As cVideo
        Dim video As New cVideo
        MMain.Status("Grabbing on TMDB...", True)
        Dim xSerie As TvShow = Get_TVShow(ID, strLanguage)

        video.Name = xSerie.Name
        video.Plot = xSerie.Overview


        ' FirstAirDate can be empty, in which case Aired and Year stay unset.
        If IsDate(xSerie.FirstAirDate) Then
            video.Aired = xSerie.FirstAirDate.Value.ToString("yyyy-MM-dd")
            video.Year = xSerie.FirstAirDate.Value.Year.ToString
        End If

        video.idTMDB = xSerie.Id.ToString
        video.idIMDB = xSerie.ExternalIds.ImdbId
        video.idTVDB = xSerie.ExternalIds.TvdbId

        video.OriginalName = xSerie.OriginalName
        video.Rating = xSerie.VoteAverage
        video.Votes = xSerie.VoteCount
        video.Status = xSerie.Status

        If xSerie.Networks.Count > 0 Then
            video.Studio = xSerie.Networks(0).Name
        End If

        For Each genre In xSerie.Genres
            video.Genres.Add(genre.Name)
        Next

        Dim CertificationEN As String = ""

        ' Ratings are keyed by country code but compared with the language code. The loop never
        ' exits early, so the last match wins, and an en or us rating is kept as fallback. Example
        ' with "de" and ratings US TV-14 and DE 12: Certification is 12; without the DE entry it
        ' would be TV-14.
        For Each certification As ContentRating In xSerie.ContentRatings.Results
            If certification.Iso_3166_1.ToLower = strLanguage.ToLower Then
                video.Certification = certification.Rating
            End If

            If certification.Iso_3166_1.ToLower = "en" Or certification.Iso_3166_1.ToLower = "us" Then
                CertificationEN = certification.Rating
            End If
        Next

        ' In VB a Nothing string equals "", so an unset certification also takes the fallback.
        If video.Certification = "" Then video.Certification = CertificationEN

        video.Credits.Cast = GetCredits_TVShow(xSerie.Credits.Cast)

        video.Credits.Crew = GetCrew(xSerie.Credits.Crew)

        video.Images.Fanart = SetImage(xSerie.BackdropPath)
        video.Images.Poster = SetImage(xSerie.PosterPath)

        ' Each season costs one or two further requests, depending on whether strLanguage is "en".
        For i As Integer = 0 To xSerie.Seasons.Count - 1
            MMain.Status(String.Format("Grabbing on TMDB (Part {0}/{1})...", (i + 1), xSerie.Seasons.Count), True)
            Dim xTVSeason = Get_TVSeason(ID, xSerie.Seasons.Item(i).SeasonNumber, strLanguage)

            Dim eseason As New cVideo_Season
            eseason.id = xTVSeason.TVSeason_Own.Id
            eseason.SeasonNumber = xTVSeason.TVSeason_Own.SeasonNumber
            eseason.SeasonName = xTVSeason.TVSeason_Own.Name
            eseason.Plot = xTVSeason.TVSeason_Own.Overview

            eseason.Images.Poster = SetImage(xTVSeason.TVSeason_Own.PosterPath)

            eseason.Credits.Cast = GetCredits_TVShow(xTVSeason.TVSeason_Own.Credits.Cast)
            eseason.Credits.Crew = GetCrew(xTVSeason.TVSeason_Own.Credits.Crew)

            If IsNothing(xTVSeason.TVSeason_Own.Episodes) = False Then
                For a As Integer = 0 To xTVSeason.TVSeason_Own.Episodes.Count - 1
                    Dim xEpisode = xTVSeason.TVSeason_Own.Episodes(a)
                    Dim xEpisodeEN As New TvSeasonEpisode
                    ' Episodes are paired with the English list by position, not by episode
                    ' number; past the end of that list the blank TvSeasonEpisode supplies empty
                    ' fallbacks.
                    If a <= xTVSeason.TVSeason_EN.Episodes.Count - 1 Then xEpisodeEN = xTVSeason.TVSeason_EN.Episodes(a)

                    Dim eepisode As New cVideo_Season_Episode

                    ' Nulls become "" so that the IIf choices below never call ToString on
                    ' Nothing.
                    If IsNothing(xEpisode.Name) Then xEpisode.Name = ""
                    If IsNothing(xEpisode.Overview) Then xEpisode.Overview = ""
                    If IsNothing(xEpisodeEN.Name) Then xEpisodeEN.Name = ""
                    If IsNothing(xEpisodeEN.Overview) Then xEpisodeEN.Overview = ""


                    eepisode.id = xEpisode.Id
                    If IsDate(xEpisode.AirDate) Then eepisode.Aired = xEpisode.AirDate.Value.ToString("yyyy-MM-dd")
                    eepisode.EpisodeNumber = xEpisode.EpisodeNumber
                    eepisode.EpisodeName = IIf(xEpisode.Name <> "", xEpisode.Name, xEpisodeEN.Name).ToString
                    eepisode.Plot = IIf(xEpisode.Overview <> "", xEpisode.Overview, xEpisodeEN.Overview).ToString

                    eepisode.Credits.Crew = GetCrew(xEpisode.Crew)
                    eepisode.Images.Thumb = SetImage(xEpisode.StillPath)

                    eseason.Episodes.Add(eepisode)
                Next
            End If


            video.Seasons.Add(eseason)
        Next

        Return video
    End Function

    Private Function Get_TVShow(ID As String, strLanguage As String) As TvShow
        ' A single request loads the credits, external ids and content ratings that GetTVShow
        ' reads, and the result passes through SetValues first.
        Return SetValues(Client.GetTvShowAsync(ID, TvShowMethods.Credits Or TvShowMethods.Images Or TvShowMethods.ExternalIds Or TvShowMethods.ContentRatings, strLanguage).Result)
    End Function
    Private Function Get_TVSeason(ID As String, intSeasonNumber As Integer, strLanguage As String) As sTVSeason_Results
        Dim xResult As New sTVSeason_Results

        xResult.TVSeason_Own = Client.GetTvSeasonAsync(ID, intSeasonNumber, TvSeasonMethods.Credits Or TvSeasonMethods.Images Or TvSeasonMethods.ExternalIds, strLanguage).Result
        ' The English season is requested only for other languages; for "en" both fields hold the
        ' same object, so the fallback equals the original.
        If strLanguage.ToLower <> "en" Then
            xResult.TVSeason_EN = Client.GetTvSeasonAsync(ID, intSeasonNumber, TvSeasonMethods.Credits Or TvSeasonMethods.Images Or TvSeasonMethods.ExternalIds, "en").Result
        Else
            xResult.TVSeason_EN = xResult.TVSeason_Own
        End If

        xResult.TVSeason_Own = SetValues(xResult.TVSeason_Own)
        xResult.TVSeason_EN = SetValues(xResult.TVSeason_EN)

        Return xResult
    End Function
    Private Function SetImage(strImage As String) As String
        ' A Nothing path compares equal to "" in VB, so a missing path gives "" instead of a bare
        ' prefix.
        Return IIf(strImage <> "", ImageURL & strImage, "")
    End Function

    Private Function GetCredits_TVShow(Credits As List(Of TMDbLib.Objects.TvShows.Cast)) As List(Of cVideo_Credits_Cast)
        ' A Nothing list yields Nothing rather than an empty list; GetCredits_Movie and GetCrew
        ' follow the same rule.
        If IsNothing(Credits) Then Return Nothing

        Dim xCredits As New List(Of cVideo_Credits_Cast)

        For Each [single] In Credits
            Dim xSingle As New cVideo_Credits_Cast

            xSingle.Character = [single].Character
            xSingle.Name = [single].Name
            xSingle.Thumb = SetImage([single].ProfilePath)

            xCredits.Add(xSingle)
        Next

        Return xCredits
    End Function
    Private Function GetCredits_Movie(Credits As List(Of TMDbLib.Objects.Movies.Cast)) As List(Of cVideo_Credits_Cast)
        If IsNothing(Credits) Then Return Nothing

        Dim xCredits As New List(Of cVideo_Credits_Cast)

        For Each [single] In Credits
            Dim xSingle As New cVideo_Credits_Cast

            xSingle.Character = [single].Character
            xSingle.Name = [single].Name
            xSingle.Thumb = SetImage([single].ProfilePath)

            xCredits.Add(xSingle)
        Next

        Return xCredits
    End Function

    Private Function GetCrew(Credits As List(Of Crew)) As List(Of cVideo_Credits_Crew)
        If IsNothing(Credits) Then Return Nothing

        Dim xCredits As New List(Of cVideo_Credits_Crew)

        For Each [single] In Credits
            Dim xSingle As New cVideo_Credits_Crew

            xSingle.Job = [single].Job
            xSingle.Name = [single].Name
            xSingle.Thumb = SetImage([single].ProfilePath)

            xCredits.Add(xSingle)
        Next

        Return xCredits
    End Function

    ''' <summary>
    ''' Holds a season in the requested language next to the same season in English, for the episode
    ''' fallback in GetTVShow.
    ''' </summary>
    Public Structure sTVSeason_Results
        Dim TVSeason_Own As TvSeason
        Dim TVSeason_EN As TvSeason
    End Structure
End Class
