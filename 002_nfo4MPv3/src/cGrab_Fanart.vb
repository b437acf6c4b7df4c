' Fills the artwork slots of a cMedia_Images object from fanart.tv, for a TV show by TVDB id or
' for a movie by IMDB or TMDB id. Each public method sets the shared API fields, loads the artwork
' lists, and asks GetBestFanart for one URL per slot. GetBestFanart first picks a language and
' then the most-liked entry, reading the four artwork types through the FanArt_Get helpers. Slots
' that already hold a value are kept, except in TV season mode, and every path that reaches a
' request ends in ClearFanart, which blanks slots switched off in MMain.Einst.
Imports FanartTv
Imports TMDbLib.Objects.Find

Class cGrab_Fanart
    Public Function GetFanart_TV(idTVDB As String, Images As cMedia_Images, strLanguage As String, Optional intSeasonNumber As Integer = -1) As cMedia_Images
        ' A missing id, or image downloading switched off, hands Images back unchanged, so
        ' ClearFanart's settings filter is skipped on these exits.
        If IsNothing(idTVDB) Then Return Images
        If MMain.Einst.Download_Images = False Then Return Images

        API.cKey = "YOUR_FANARTTV_API_KEY"
        API.Proxy = True
        API.Server = "http://webservice.fanart.tv/v3/"

        ' Get TV Show Artwork by TVDB ID
        Dim TVSHow As New FanartTv.TV.Show(idTVDB)

        If API.ErrorOccurred = False Then
            ' Season mode: show-level clear art, logo and fanart are wiped because a season gets
            ' only a banner and a poster. Those two are replaced only when a matching season image
            ' is found; otherwise the values passed in stay.
            If intSeasonNumber > -1 Then
                Images.ClearArt = ""
                Images.ClearLogo = ""
                Images.Fanart = ""
                Dim strBannerSeason As String = GetBestFanart(TVSHow.List.Seasonbanner, strLanguage, intSeasonNumber)
                Dim strPosterSeason As String = GetBestFanart(TVSHow.List.Seasonposter, strLanguage, intSeasonNumber)
                If strBannerSeason <> "" Then Images.Banner = strBannerSeason
                If strPosterSeason <> "" Then Images.Poster = strPosterSeason
            Else
                ' Show mode fills only empty slots, trying the HD list first and the standard list
                ' only when the HD pick came back empty.
                If Images.ClearArt = "" Then Images.ClearArt = GetBestFanart(TVSHow.List.Hdclearart, strLanguage)
                If Images.ClearArt = "" Then Images.ClearArt = GetBestFanart(TVSHow.List.Clearart, strLanguage)

                If Images.ClearLogo = "" Then Images.ClearLogo = GetBestFanart(TVSHow.List.Hdtvlogo, strLanguage)
                If Images.ClearLogo = "" Then Images.ClearLogo = GetBestFanart(TVSHow.List.Clearlogo, strLanguage)

                If Images.Fanart = "" Then Images.Fanart = GetBestFanart(TVSHow.List.Showbackground, strLanguage)
                If Images.Banner = "" Then Images.Banner = GetBestFanart(TVSHow.List.Tvbanner, strLanguage)
                If Images.Poster = "" Then Images.Poster = GetBestFanart(TVSHow.List.Tvposter, strLanguage)
            End If
        End If

        ' intSeasonNumber is passed on so that ClearFanart applies the season-poster setting
        ' instead of the show-poster one.
        Return ClearFanart(Images, intSeasonNumber)
    End Function

    Public Function GetFanart_MOVIE(idIMDB_TMDB As String, Images As cMedia_Images, strLanguage As String) As cMedia_Images
        If IsNothing(idIMDB_TMDB) Then Return Images

        API.cKey = "YOUR_FANARTTV_API_KEY"
        API.Proxy = True
        API.Server = "http://webservice.fanart.tv/v3/"

        ' Get Movie Artwork by IMDB or TMDB ID
        Dim Movie As New FanartTv.Movies.Movie(idIMDB_TMDB)

        ' Same fill-if-empty rule as the TV path; disc and thumb slots are filled only for movies.
        If API.ErrorOccurred = False Then
            If Images.ClearArt = "" Then Images.ClearArt = GetBestFanart(Movie.List.Hdmovieclearart, strLanguage)
            If Images.ClearArt = "" Then Images.ClearArt = GetBestFanart(Movie.List.Movieart, strLanguage)

            If Images.ClearLogo = "" Then Images.ClearLogo = GetBestFanart(Movie.List.Hdmovielogo, strLanguage)
            If Images.ClearLogo = "" Then Images.ClearLogo = GetBestFanart(Movie.List.Movielogo, strLanguage)

            If Images.Disc = "" Then Images.Disc = GetBestFanart(Movie.List.Moviedisc, strLanguage)

            If Images.Fanart = "" Then Images.Fanart = GetBestFanart(Movie.List.Moviebackground, strLanguage)
            If Images.Banner = "" Then Images.Banner = GetBestFanart(Movie.List.Moviebanner, strLanguage)
            If Images.Poster = "" Then Images.Poster = GetBestFanart(Movie.List.Movieposter, strLanguage)
            If Images.Thumb = "" Then Images.Thumb = GetBestFanart(Movie.List.Moviethumb, strLanguage)
        End If

        Return ClearFanart(Images)
    End Function

    ''' <summary>
    ''' Blanks every slot whose image type is switched off in MMain.Einst, changing the object in
    ''' place and also returning it. Clear art and logo are checked for all media, and the other
    ''' slots depend on MMain.SCli.Type, so a type other than movies or series touches only those
    ''' two.
    ''' </summary>
    Private Function ClearFanart(images As cMedia_Images, Optional intSeasonNumber As Integer = -1) As cMedia_Images
        If MMain.Einst.ImageClearArt = False Then images.ClearArt = ""
        If MMain.Einst.ImageClearLogo = False Then images.ClearLogo = ""

        Select Case MMain.SCli.Type.ToLower
            Case "movies"
                If MMain.Einst.ImageMovieBackdrop = False Then images.Fanart = ""

                If MMain.Einst.ImageMovieCover = False Then images.Poster = ""
                If MMain.Einst.ImageMovieSetFanart = False Then images.MovieSet_Fanart = ""
                If MMain.Einst.ImageMovieSetPoster = False Then images.MovieSet_Poster = ""
                If MMain.Einst.ImageDisc = False Then images.Disc = ""
                If MMain.Einst.ImageMovieThumb = False Then images.Thumb = ""

                If MMain.Einst.ImageMovieBanner = False Then images.Banner = ""
            Case "series"

                If intSeasonNumber > -1 Then
                    If MMain.Einst.ImageTvShowSeasonPoster = False Then images.Poster = ""
                Else
                    If MMain.Einst.ImageTvShowPoster = False Then images.Poster = ""
                End If
                If MMain.Einst.ImageTvShowFanart = False Then images.Fanart = ""

                If MMain.Einst.ImageTvShowEpisode = False Then images.Thumb = ""

                If MMain.Einst.ImageTvShowBanner = False Then images.Banner = ""
        End Select

        Return images
    End Function
    ''' <summary>
    ''' Makes two passes over the list. The first finds the first entry whose language is
    ''' strLanguage (case-insensitive) or "all", and which also matches the season when one is
    ''' given; its language becomes the chosen one, or "en" if nothing matched. The second returns
    ''' the URL of the most-liked entry in the chosen language or "all", with the same season
    ''' filter; ties keep the earlier entry, and an empty list gives "". Example with "de" and
    ''' entries en/5, de/2, all/3: "de" is chosen, de/2 is taken first, then all/3 replaces it.
    ''' </summary>
    Private Function GetBestFanart(objFanart As IEnumerable(Of Object), strLanguage As String, Optional intSeason As Integer = -1) As String
        If IsNothing(objFanart) Then Return ""

        ' Starting at -1 lets an entry with zero likes still be picked.
        Dim intLikes As Integer = -1
        Dim strBestLanguage As String = "en"
        Dim strURL As String = ""

        For Each Fan In objFanart
            If FanArt_GetLanguage(Fan).ToLower = strLanguage.ToLower Or FanArt_GetLanguage(Fan).ToLower = "all" Then
                If intSeason = -1 Then  'Movies or no season info
                    strBestLanguage = FanArt_GetLanguage(Fan)
                    ' Only the first match decides, so if an "all" entry comes first the chosen
                    ' language becomes "all", and the second pass then accepts "all" entries
                    ' alone.
                    Exit For
                Else
                    If isFanArtSeason(Fan, intSeason) Then
                        strBestLanguage = FanArt_GetLanguage(Fan)
                        Exit For
                    End If
                End If
            End If
        Next

        For Each Fan In objFanart
            If FanArt_GetLanguage(Fan).ToLower = strBestLanguage.ToLower Or FanArt_GetLanguage(Fan).ToLower = "all" Then
                If FanArt_GetLikes(Fan) > intLikes Then
                    If intSeason = -1 Then  'Movies or no season info
                        intLikes = FanArt_GetLikes(Fan)
                        strURL = FanArt_GetURL(Fan)
                    Else
                        If isFanArtSeason(Fan, intSeason) Then
                            intLikes = FanArt_GetLikes(Fan)
                            strURL = FanArt_GetURL(Fan)
                        End If
                    End If
                End If
            End If
        Next

        Return strURL
    End Function

    ''' <summary>
    ''' The value is cast to TvImage, so this is called only for season lists. A season of "all"
    ''' matches any number, a numeric season must equal intSeason, and any other text fails.
    ''' </summary>
    Private Function isFanArtSeason(Value As Object, intSeason As Integer) As Boolean
        Dim strSeason As String = DirectCast(Value, FanartTv.Types.TvImage).Season

        Select Case True
            Case strSeason = "all" : Return True
            Case IsNumeric(strSeason) AndAlso CInt(strSeason) = intSeason : Return True
            Case Else : Return False
        End Select
    End Function

    ''' <summary>
    ''' The lists arrive as plain Object, so this helper and the two below tell the four known
    ''' fanart types apart by their runtime type name.
    ''' </summary>
    Private Function FanArt_GetLanguage(Value As Object) As String
        Select Case Value.GetType.Name
            Case "TvArt" : Return DirectCast(Value, FanartTv.Types.TvArt).Lang
            Case "TvImage" : Return DirectCast(Value, FanartTv.Types.TvImage).Lang
            Case "MovieArt" : Return DirectCast(Value, FanartTv.Types.MovieArt).Lang
            Case "MovieDisc" : Return DirectCast(Value, FanartTv.Types.MovieDisc).Lang
            Case Else
                Stop : Return ""
        End Select
    End Function
    Private Function FanArt_GetLikes(Value As Object) As Integer
        Select Case Value.GetType.Name
            Case "TvArt" : Return DirectCast(Value, FanartTv.Types.TvArt).Likes
            Case "TvImage" : Return DirectCast(Value, FanartTv.Types.TvImage).Likes
            Case "MovieArt" : Return DirectCast(Value, FanartTv.Types.MovieArt).Likes
            Case "MovieDisc" : Return DirectCast(Value, FanartTv.Types.MovieDisc).Likes
            Case Else
                Stop : Return 0
        End Select
    End Function
    Private Function FanArt_GetURL(Value As Object) As String
        Select Case Value.GetType.Name
            Case "TvArt" : Return DirectCast(Value, FanartTv.Types.TvArt).Url
            Case "MovieArt" : Return DirectCast(Value, FanartTv.Types.MovieArt).Url
            Case "TvImage" : Return DirectCast(Value, FanartTv.Types.TvImage).Url
            Case "MovieDisc" : Return DirectCast(Value, FanartTv.Types.MovieDisc).Url
            Case Else
                Stop : Return ""
        End Select
    End Function
End Class
