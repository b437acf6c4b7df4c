' Wraps a TheTVDB client to search for TV shows and to grab a full show into a cVideo. The search
' and grab methods block on the client's async calls and report progress through MMain.Status.
' GetTVShow maps series fields, actors, images, seasons and episodes into the cVideo tree. It then
' passes that same object to GetDVD_Order, which downloads the series XML and copies DVD numbering
' onto episodes matched by id. GetLanguage converts nfo4MP language codes for every client call,
' and SetImage turns relative image paths into full URLs.
Imports System.IO
Imports System.Xml
Imports System.Web

Class cGrab_TVDB

    ''' <summary>
    '''     DB for API
    ''' </summary>
    ''' <remarks></remarks>
    Private ApiKey As String = "YOUR_TVDB_API_KEY"
    ''' <summary>
    '''     TheTVDBSharp Database Client
    ''' </summary>
    ''' <remarks></remarks>
    Private Client As New TheTVDBSharp.TheTVDBManager(ApiKey, "http://thetvdb.com")

    ''' <summary>
    ''' Prefix that SetImage puts in front of the relative image paths returned by the API, so
    ''' "a.jpg" becomes this prefix followed by "a.jpg".
    ''' </summary>
    Private ImageURL As String = "http://thetvdb.com/banners/"

    ''' <summary>
    ''' Map folders from nfo4MP to TVDBSharp Language Structure.
    ''' </summary>
    ''' <returns>TVDBSharp.Language</returns>
    ''' <remarks></remarks>
    Private Function GetLanguage(strLanguage As String) As TheTVDBSharp.Models.Language
        ' Matching ignores case, and both country-style and language-style codes are accepted, so
        ' "DK" and "da" both give Dansk.
        Select Case strLanguage.ToLower
            Case "cn", "zh"
                Return TheTVDBSharp.Models.Language.Chinese
            Case "hr"
                Return TheTVDBSharp.Models.Language.Croatian
            Case "cz", "cs"
                Return TheTVDBSharp.Models.Language.Czech
            Case "dk", "da"
                Return TheTVDBSharp.Models.Language.Dansk
            Case "de"
                Return TheTVDBSharp.Models.Language.Deutsch
            Case "en", "us"
                Return TheTVDBSharp.Models.Language.English
            Case "es"
                Return TheTVDBSharp.Models.Language.Español
            Case "fr"
                Return TheTVDBSharp.Models.Language.Français
            Case "gr", "el"
                Return TheTVDBSharp.Models.Language.Greek
            Case "il", "he"
                Return TheTVDBSharp.Models.Language.Hebrew
            Case "it"
                Return TheTVDBSharp.Models.Language.Italiano
            Case "jp", "ja"
                Return TheTVDBSharp.Models.Language.Japanese
            Case "kp", "kr", "ko"
                Return TheTVDBSharp.Models.Language.Korean
            Case "hu"
                Return TheTVDBSharp.Models.Language.Magyar
            Case "nl"
                Return TheTVDBSharp.Models.Language.Nederlands
            Case "no"
                Return TheTVDBSharp.Models.Language.Norsk
            Case "pl"
                Return TheTVDBSharp.Models.Language.Polski
            Case "pt"
                Return TheTVDBSharp.Models.Language.Portuguese
            Case "by", "ru"
                Return TheTVDBSharp.Models.Language.Russian
            Case "si", "sl"
                Return TheTVDBSharp.Models.Language.Slovenian
            Case "fi"
                Return TheTVDBSharp.Models.Language.Suomeksi
            Case "se", "sv"
                Return TheTVDBSharp.Models.Language.Svenska
            Case "tr"
                Return TheTVDBSharp.Models.Language.Turkish
            ' Any unlisted code, including an empty one, falls back to English; GetImage relies on
            ' this when it decides whether an English retry is still possible.
            Case Else
                Return TheTVDBSharp.Models.Language.English
        End Select
    End Function


    ''' <summary>
    '''     Searchs for a TV-Shows via SeriesName
    ''' </summary>
    ''' <param name="strName">SerieName</param>
    ''' <returns>List of cResult_SearchVideo</returns>
    ''' <remarks></remarks>
    Public Function SearchTVShow(strName As String, strLanguage As String) As _
        System.Collections.Generic.List(Of cResult_SearchVideo)
        MMain.Status("Searching on TVDB...", True)
        Dim tmpReturn As New List(Of cResult_SearchVideo)

        Try
            ' GetAwaiter().GetResult() blocks until the async search finishes and rethrows the
            ' original exception instead of an AggregateException. If a failure happens partway
            ' through, the results already added are kept.
            For Each s As TheTVDBSharp.Models.Series In Client.SearchSeries(strName, GetLanguage(strLanguage)).GetAwaiter().GetResult()
                Dim result As New cResult_SearchVideo
                result.Name = s.Title
                result.ID = s.Id.ToString
                result.Database = eDatabases.TVDB
                tmpReturn.Add(result)
            Next
        Catch ex As Exception
            ' don't need to log it. just do nothing.
        End Try

        ' The list is never Nothing; no matches and failed searches both give an empty list.
        Return tmpReturn
    End Function

    ''' <summary>
    ''' Search for a TV-Show via SeriesID
    ''' </summary>
    ''' <param name="ID">SeriesID</param>
    ''' <param name="strLanguage">Language</param>
    ''' <returns>List of cResult_SearchVideo</returns>
    ''' <remarks></remarks>
    Public Function SearchTVShow(ID As Int32, strLanguage As String) As List(Of cResult_SearchVideo)
        MMain.Status("Searching on TVDB...", True)

        Dim tmpReturn As New List(Of cResult_SearchVideo)
        Dim outSeries As TheTVDBSharp.Models.Series = Nothing
        Try
            ' CUInt throws on a negative ID, and that exception is caught here like a failed
            ' lookup, so the caller gets an empty list.
            outSeries = Client.GetSeries(CUInt(ID), GetLanguage(strLanguage), True).GetAwaiter().GetResult()
            Dim result As New cResult_SearchVideo
            result.Name = outSeries.Title
            ' The caller's ID is stored, not the ID returned by the service; they are the same
            ' series because the lookup is made by that ID.
            result.ID = ID.ToString
            result.Database = eDatabases.TVDB

            tmpReturn.Add(result)
        Catch ex As Exception
            ' just catch the expetion. next search will lookup for alernative titles
        End Try

        Return tmpReturn
    End Function

    ''' <summary>
    '''     Grabs a TV-Show
    ''' </summary>
    ''' <param name="ID">Movie ID</param>
    ''' <param name="strLanguage">Language</param>
    ''' <returns>Video</returns>
    ''' <remarks></remarks>
    Public Function GetTVShow(ID As String, strLanguage As String) As cVideo
        ' Returned with no data filled in if the lookup fails, so callers get an empty cVideo
        ' rather than Nothing.
        Dim tmpReturn As New cVideo

        MMain.Status("Grabbing on TVDB...", True)
        Dim result As TheTVDBSharp.Models.Series = Nothing
        Try
            ' A non-numeric or negative ID makes CUInt throw, and that error is caught here. Its
            ' message is shown as the status.
            result = Client.GetSeries(CUInt(ID), GetLanguage(strLanguage), True).GetAwaiter().GetResult()
        Catch ex As Exception
            MMain.Status(ex.Message, True)
            Return tmpReturn
        End Try

        With tmpReturn

#Region "General"
            .Name = result.Title
            .Plot = result.Description

            ' FirstAired is nullable, and only a present date is formatted. Aired gets the
            ' yyyy-MM-dd form and Year gets just the year number as a string.
            If IsDate(result.FirstAired) Then
                .Aired = result.FirstAired.Value.ToString("yyyy-MM-dd")
                .Year = result.FirstAired.Value.Year.ToString
            End If

            .idTVDB = result.Id.ToString
            .idIMDB = result.ImdbId
            ' The values are parsed from their string form. A parse failure leaves Rating or Votes
            ' at 0, because TryParse sets the output to zero when it fails.
            Double.TryParse(result.Rating.ToString, .Rating)    'double
            Int32.TryParse(result.RatingCount.ToString, .Votes)
            .Status = result.Status.ToString
            .Studio = result.Network
#End Region

            'Genres
            If Not IsNothing(result.Genres) Then
                For Each item In result.Genres
                    .Genres.Add(item)
                Next
            End If

            'Actors
            .Credits.Cast = GetActors(result.Actors)

            'Fanart
            .Images.Banner = SetImage(result.BannerRemotePath)
            .Images.Fanart = SetImage(result.FanartRemotePath)
            .Images.Poster = SetImage(result.PosterRemotePath)

            'Seasons
            Dim tmpSeasonList As New List(Of Int32)
            For Each _episode As TheTVDBSharp.Models.Episode In result.Episodes
                Dim _season As New cVideo_Season
                _season.id = _episode.SeasonId

                _season.SeasonNumber = _episode.SeasonNumber
                If Not tmpSeasonList.Contains(_episode.SeasonNumber) Then
                    tmpSeasonList.Add(_episode.SeasonNumber)
                    .Seasons.Add(_season)
                End If
            Next

            'Episodes
            For Each _season As cVideo_Season In .Seasons
                For Each _episode As TheTVDBSharp.Models.Episode In result.Episodes
                    If _season.SeasonNumber = _episode.SeasonNumber Then

                        ' The poster is the season banner whose season number matches. The banner
                        ' is series-wide, so every season gets the same one.
                        _season.Images.Poster = GetImage(result.Banners, eBannerType.Season, strLanguage, _season.SeasonNumber)
                        _season.Images.Banner = GetImage(result.Banners, eBannerType.Banner, strLanguage)

                        Dim _tmpEpisode As New cVideo_Season_Episode
                        _tmpEpisode.id = _episode.Id
                        _tmpEpisode.EpisodeName = _episode.Title
                        _tmpEpisode.EpisodeNumber = _episode.Number
                        _tmpEpisode.Plot = _episode.Description
                        _tmpEpisode.Images.Thumb = SetImage(_episode.ThumbRemotePath)

                        _season.Episodes.Add(_tmpEpisode)
                    End If
                Next
            Next

            ' add dvd episode info
            tmpReturn = GetDVD_Order(tmpReturn, strLanguage)

        End With
        Return tmpReturn

    End Function

    ''' <summary>
    ''' Chooses which banner subtype GetImage keeps: SeasonBanner for Season and SeriesBanner for
    ''' Banner.
    ''' </summary>
    Enum eBannerType
        Season
        Banner
    End Enum

    ''' <summary>
    '''     Returns the remote path to the image given upon its type and language
    ''' </summary>
    ''' <param name="Banners"></param>
    ''' <param name="BannerType">Season/Series</param>
    ''' <param name="strLanguage">Language</param>
    ''' <param name="intSeason">The season a season image must belong to</param>
    ''' <returns>Remote Path</returns>
    ''' <remarks></remarks>
    Private Function GetImage(Banners As IReadOnlyCollection(Of TheTVDBSharp.Models.Banner), _
                    BannerType As eBannerType, _
                    strLanguage As String, Optional intSeason As Integer = -1) As String
        ' Only banners in the requested language and of the requested subtype get a RemotePath.
        ' The others keep Nothing, and in VB, Nothing = "" is True, so the check below skips them.
        Dim _imlist As New List(Of cBannerImage)

        For Each BannerImage As TheTVDBSharp.Models.Banner In Banners
            Dim tmpBanner As New cBannerImage

            If BannerImage.Language = GetLanguage(strLanguage) Then
                ' For season posters the banner's season must equal intSeason. The default of -1
                ' only matters for Banner calls, where the season is not checked.
                If BannerType = eBannerType.Season AndAlso TypeOf BannerImage Is TheTVDBSharp.Models.SeasonBanner AndAlso CType(BannerImage, TheTVDBSharp.Models.SeasonBanner).Season = intSeason Then
                    tmpBanner.RemotePath = SetImage(BannerImage.RemotePath)
                    tmpBanner.Language = BannerImage.Language.ToString
                End If
                If BannerType = eBannerType.Banner AndAlso TypeOf BannerImage Is TheTVDBSharp.Models.SeriesBanner Then
                    tmpBanner.RemotePath = SetImage(BannerImage.RemotePath)
                    tmpBanner.Language = BannerImage.Language.ToString
                End If
            End If
            If Not tmpBanner.RemotePath = "" Then
                _imlist.Add(tmpBanner)
            End If
        Next

        ' If nothing matched and the language is not already English, the search runs once more
        ' with "en". Because "en" maps to English, the recursion stops there. Example: "de" with
        ' no German season poster tries English and returns its first match, or "".
        If _imlist.Count = 0 AndAlso Not GetLanguage(strLanguage) = TheTVDBSharp.Models.Language.English Then
            Return GetImage(Banners, BannerType, "en", intSeason)
        ElseIf _imlist.Count = 0 Then
            Return ""
        Else
            ' The first match in the collection's order wins.
            Return _imlist(0).RemotePath
        End If
    End Function

    ''' <summary>
    ''' Format Remote Path to local Remote Path
    ''' </summary>
    ''' <param name="strImage"></param>
    ''' <returns>Remote Path</returns>
    ''' <remarks></remarks>
    Private Function SetImage(strImage As String) As String
        ' Nothing also counts as equal to "" here, so both give "".
        If Not strImage = "" Then
            Return ImageURL & strImage
        End If
        Return ""
    End Function

    ''' <summary>
    '''     Returns the actors as List of type cVideo_Credits_Cast
    ''' </summary>
    ''' <param name="Actors">List of Actors in form of TheTVDBSharp.Models.Actor</param>
    ''' <returns>List of cVideo_Credits_Cast</returns>
    ''' <remarks></remarks>
    Private Function GetActors(Actors As IReadOnlyCollection(Of TheTVDBSharp.Models.Actor)) As List(Of cVideo_Credits_Cast)
        ' Returns Nothing, not an empty list, when the series has no actor collection.
        If IsNothing(Actors) Then
            Return Nothing
        Else
            Dim tmp As New List(Of cVideo_Credits_Cast)
            For Each Actor As TheTVDBSharp.Models.Actor In Actors
                Dim _tmp As New cVideo_Credits_Cast
                _tmp.Character = Actor.Role
                _tmp.Name = Actor.Name
                _tmp.Thumb = SetImage(Actor.ImageRemotePath)
                tmp.Add(_tmp)
            Next

            Return tmp
        End If
    End Function

    ''' <summary>
    '''     This will grab the dvd_ keys out of the downloaded xml for the given show
    ''' </summary>
    ''' <param name="Video">The video to fill the dvd keys for</param>
    ''' <param name="strLanguage">The language to load the file for</param>
    ''' <returns>The updated Video VDB</returns>
    ''' <remarks></remarks>
    Public Function GetDVD_Order(Video As cVideo, strLanguage As String) As cVideo
        ' out_Video refers to the same object as Video, so the DVD fields are written into the
        ' caller's instance.
        Dim out_Video As cVideo = Video
        ' The language code is put into the URL exactly as passed, without going through
        ' GetLanguage.
        Dim strURL As String = String.Format("http://thetvdb.com/api/{0}/series/{1}/all/{2}.xml", ApiKey,
                                             out_Video.idTVDB, strLanguage)
        Dim xmlDoc As New XmlDocument
        ' With no resolver set, the parser does not fetch external resources referenced by the
        ' downloaded XML.
        xmlDoc.XmlResolver = Nothing
        ' An empty download skips everything below and returns the video unchanged.
        Dim strXML As String = MMain.Download(strURL)
        If strXML <> "" Then
            Try
                ' If parsing fails, the error is ignored and xmlDoc stays empty. The "Data" lookup
                ' below then finds nothing and no DVD data is applied.
                xmlDoc.LoadXml(strXML)
            Catch ex As Exception

            End Try

            ' The root element must be named Data; each Episode child under it is handled by
            ' comparing its name without regard to case.
            If Not IsNothing(xmlDoc.SelectSingleNode("Data")) Then
                For Each xmlNode As XmlNode In xmlDoc.SelectSingleNode("Data").ChildNodes
                    If xmlNode.Name.ToLower = "episode" Then
                        Dim epID As Int32 = 0
                        ' An episode node whose id is missing or is not an Int32 is skipped.
                        If Int32.TryParse(mXML.Node2Text(xmlNode, "id"), epID) Then
                            For Each Season As cVideo_Season In out_Video.Seasons
                                For Each Episode As cVideo_Season_Episode In Season.Episodes
                                    ' Every season is searched for the id. The DVD episode and
                                    ' season numbers are stored as the raw text of their XML
                                    ' elements.
                                    If Episode.id = epID Then
                                        Episode.DVD_Episode = mXML.Node2Text(xmlNode, "DVD_episodenumber")
                                        Episode.DVD_Season = mXML.Node2Text(xmlNode, "DVD_season")
                                    End If
                                Next
                            Next
                        End If
                    End If
                Next
            End If
        End If
        Return out_Video
    End Function

End Class
