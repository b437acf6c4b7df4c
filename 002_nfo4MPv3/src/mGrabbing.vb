Imports System.Text
Imports System.Text.RegularExpressions
Imports System.IO
Imports System.Reflection
Imports System.Security.Cryptography
Imports TMDbLib.Objects.Search
Imports TMDbLib.Objects.Find

Module mGrabbing

#Region "Fields"

    ''' <summary>
    ''' The grabber instances are created once with the module and reused by every search and fetch
    ''' below.
    ''' </summary>
    Private TMDB_TV As New cGrab_TMDB_TVShows
    Private TMDB_MOVIE As New cGrab_TMDB_Movies
    Private TVDB As New cGrab_TVDB
    Private FanArt As New cGrab_Fanart
    ''' <summary>
    ''' Scheme prefix, including the colon, that DownloadImage puts in front of every image URL. It
    ''' flips between http: and https: after a bad download and keeps that value for later
    ''' downloads.
    ''' </summary>
    Private LastURL As String = "http:"

#End Region 'Fields

#Region "Methods"

    ''' <summary>
    ''' Searches TheTVDB only when no TMDb result scores at least 75 in GetShow. If the chosen
    ''' database returns nothing, the result is a single placeholder with ID "0" and the cleaned
    ''' name. Otherwise it is the GetShow-filtered list, which is empty if results exist but none
    ''' reaches 75.
    ''' </summary>
    Public Function GetTVShows(ByVal strName As String, ByVal strLanguage As String) As List(Of cResult_SearchVideo)
        Dim SearchTVShows As New List(Of cResult_SearchVideo)
        ' Curly, acute and grave apostrophes become a plain apostrophe before searching and
        ' scoring, so "It’s" and "It's" compare as the same word.
        strName = strName.Replace("’", "'").Replace("´", "'").Replace("`", "'") 'komische Sonderzeichen als Hochkommata...
        SearchTVShows = TMDB_TV.SearchTVShow(strName, strLanguage)
        ' GetShow is called here only as a test; its list is discarded and computed again in the
        ' Else branch below.
        If GetShow(SearchTVShows, strName).Count = 0 Then
            SearchTVShows = TVDB.SearchTVShow(strName, strLanguage)
        End If
        If SearchTVShows.Count = 0 Then
            Dim Result As New cResult_SearchVideo
            Result.ID = "0"
            Result.Name = strName
            SearchTVShows.Add(Result)
            Return SearchTVShows
        Else
            Return GetShow(SearchTVShows, strName)
        End If
    End Function

    ''' <summary>
    ''' Looks up a show by numeric ID. A TMDb ID falls back to TheTVDB with the same number when
    ''' TMDb returns nothing, and a TVDB ID goes to TheTVDB only. No name filtering is done, and an
    ''' empty outcome becomes one placeholder with ID "0" and an empty name.
    ''' </summary>
    Public Function GetTVShows(ByVal ID As Integer, ByVal strLanguage As String, ByVal IDType As eIDType) As List(Of cResult_SearchVideo)
        Dim SearchTVShows As New List(Of cResult_SearchVideo)
        Select Case IDType
            Case eIDType.TMDB
                SearchTVShows = TMDB_TV.SearchTVShow(ID, strLanguage)
                If SearchTVShows.Count = 0 Then
                    SearchTVShows = TVDB.SearchTVShow(ID, strLanguage)
                End If
            Case eIDType.TVDB
                SearchTVShows = TVDB.SearchTVShow(ID, strLanguage)
        End Select
        If SearchTVShows.Count = 0 Then
            Dim Result As New cResult_SearchVideo
            Result.ID = "0"
            Result.Name = ""
            SearchTVShows.Add(Result)
            Return SearchTVShows
        Else
            Return SearchTVShows
        End If
    End Function

    ''' <summary>
    ''' Counts distinct entries of Einst.LanguageWordsToIdentifyEnglish that occur with a space on
    ''' each side. A word at the very start or end of the text, or next to punctuation, is not
    ''' counted, and repeats count once. Example: with a minimum of 3, a plot containing " the ", "
    ''' and " and " with " returns True.
    ''' </summary>
    Public Function isEnglish(ByVal strContent As String) As Boolean
        Dim countEn As Integer = 0
        For Each word In Einst.LanguageWordsToIdentifyEnglish
            If strContent.IndexOf(" " & word & " ") > -1 Then
                countEn += 1
            End If
        Next
        If countEn >= Einst.LanguageIdentifyMinimumDifferentWords Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' A name containing "tt" plus seven digits skips the search, and the result holds only that
    ''' ID: "Film tt1234567 1080p" gives "tt1234567". Otherwise TMDb is searched with the optional
    ''' year, which is 0 when not given. The method returns Nothing, not an empty list, when TMDb
    ''' finds nothing.
    ''' </summary>
    Public Function GetMovies(ByVal strName As String, ByVal strLanguage As String, Optional ByVal intYear As Integer = 0) As List(Of cResult_SearchVideo)
        Dim m As Match = Regex.Match(strName, "tt\d{7}", RegexOptions.IgnoreCase)
        If m.Success Then
            Dim Result As New cResult_SearchVideo
            Result.ID = strName.Substring(m.Index, m.Length)
            Dim SearchMovies As New List(Of cResult_SearchVideo)
            SearchMovies.Add(Result)
            Return SearchMovies
        Else
            Dim SearchMovies As List(Of cResult_SearchVideo) = TMDB_MOVIE.SearchMovie(strName, strLanguage, intYear)
            If SearchMovies.Count = 0 Then
                Return Nothing
            Else
                Dim FoundMovies As New List(Of cResult_SearchVideo)
                ' Same ranking as GetShow. A movie is kept when its better score for Name or
                ' OriginalName is at least 75 and at least the best so far. Kept movies go to the
                ' front, so the highest scorer is first, and a perfect 100 stops the scan.
                Dim bestMatch As Double = 75
                For Each Movie In SearchMovies
                    Dim diffName As Double = Vergleichen(Movie.Name, strName)
                    Dim diffOriginalName As Double = Vergleichen(Movie.OriginalName, strName)
                    Dim diffMax As Double = diffName
                    If diffOriginalName > diffName Then
                        diffMax = diffOriginalName
                    End If
                    If diffMax >= bestMatch Then
                        bestMatch = diffMax
                        FoundMovies.Insert(0, Movie)
                        If bestMatch = 100 Then Exit For
                    End If
                Next
                Return FoundMovies
            End If
        End If
    End Function

    ''' <summary>
    ''' Builds the full show record from the database named in the search result, then merges in the
    ''' other database's seasons and episodes. Every Serialize call runs only when SCli.Debug is
    ''' non-empty. Afterwards the show gets its generated ID and fanart.tv images, at show level and
    ''' for each season.
    ''' </summary>
    Public Function GetTVShow(ByVal TVShow As cResult_SearchVideo, ByVal strLanguage As String) As cVideo
        Dim tvShow_Full As cVideo = Nothing
        Dim tvShow_Full_TVDB As cVideo

        Select Case TVShow.Database
            Case eDatabases.TMDB
                Dim grabbedFromTVDB As Boolean = False

                'Grab TMDB
                tvShow_Full = TMDB_TV.GetTVShow(TVShow.ID, strLanguage)
                If SCli.Debug <> "" Then Serialize(String.Format("TMDB-{0}-{1}.xml", strLanguage.ToUpper, TVShow.Name), tvShow_Full)
                ' For a non-English request, a TMDb plot that looks English counts as no plot,
                ' which triggers the TheTVDB attempt below.
                If Not strLanguage = "en" Then
                    If isEnglish(tvShow_Full.Plot) Then
                        tvShow_Full.Plot = ""
                    End If
                End If
                ' An empty plot is looked up first on TheTVDB in the requested language, then on
                ' English TMDb. Reaching English TMDb clears grabbedFromTVDB again, so the TheTVDB
                ' merge below still runs.
                If tvShow_Full.Plot = "" AndAlso Not tvShow_Full.idTVDB = "" Then
                    grabbedFromTVDB = True
                    'Maybe on TheTVDB is a Plot?
                    tvShow_Full = TVDB.GetTVShow(tvShow_Full.idTVDB, strLanguage)
                    If SCli.Debug <> "" Then Serialize(String.Format("TVDB-{0}-{1}.xml", strLanguage.ToUpper, TVShow.Name), tvShow_Full)
                    If tvShow_Full.Plot = "" AndAlso Not strLanguage.ToLower = "en" Then
                        'Maybe on English TMDb is one?
                        tvShow_Full = TMDB_TV.GetTVShow(TVShow.ID, "en")
                        If SCli.Debug <> "" Then Serialize(String.Format("TMDB-{0}-{1}.xml", "en".ToUpper, TVShow.Name), tvShow_Full)
                        grabbedFromTVDB = False
                    End If
                End If
                ' Merges only when the record came from TMDb. TheTVDB seasons and episodes missing
                ' on TMDb are added first, then empty or rejected episode plots are filled. The
                ' order matters because filling only looks at episodes already in the record.
                If Not grabbedFromTVDB AndAlso Not tvShow_Full.idTVDB = "" Then
                    'Add missing/Fill empty from (English) TVDB
                    tvShow_Full_TVDB = TVDB.GetTVShow(tvShow_Full.idTVDB, strLanguage)
                    tvShow_Full = AddMissingSeasonEpisode(tvShow_Full_TVDB, tvShow_Full)
                    tvShow_Full = FillMissingSeasonEpisode(tvShow_Full, tvShow_Full_TVDB, strLanguage)
                    If SCli.Debug <> "" Then Serialize(String.Format("TMDB-TVDB-{0}.xml", TVShow.Name), tvShow_Full)
                End If
            Case eDatabases.TVDB
                tvShow_Full = TVDB.GetTVShow(TVShow.ID, strLanguage)
                ' The English copy is fetched up front and serves as the last source for empty
                ' episodes.
                Dim tvShow_Full_No_Language As cVideo = TVDB.GetTVShow(TVShow.ID, "en")
                If SCli.Debug <> "" Then Serialize(String.Format("TVDB-{0}-{1}.xml", strLanguage.ToUpper, TVShow.Name), tvShow_Full)

                If Not tvShow_Full.idTVDB = "" Then
                    ' Resolves the TMDb ID through TMDb's external-ID lookup. A result of -1 means
                    ' no match and skips all merging, leaving the plain TheTVDB record.
                    Dim idTMDB As Integer = TMDB_TV.FindTVShow(tvShow_Full.idTVDB, FindExternalSource.TvDb)
                    If SCli.Debug <> "" Then Serialize(String.Format("TMDB-{0}-{1}.xml", strLanguage.ToUpper, TVShow.Name), tvShow_Full)
                    If Not idTMDB = -1 Then
                        Dim tvShow_Full_TMDB As cVideo = TMDB_TV.GetTVShow(idTMDB.ToString, strLanguage)
                        'Add missing from TMDb directly
                        tvShow_Full = AddMissingSeasonEpisode(tvShow_Full_TMDB, tvShow_Full)
                        'Fill empty from TMDb
                        tvShow_Full = FillMissingSeasonEpisode(tvShow_Full, tvShow_Full_TMDB, strLanguage)
                        'Fill empty from TVDB
                        tvShow_Full = FillMissingSeasonEpisode(tvShow_Full, tvShow_Full_No_Language, strLanguage)
                        If SCli.Debug <> "" Then Serialize(String.Format("TVDB-TMDB-{0}.xml", TVShow.Name), tvShow_Full)
                    End If
                End If
        End Select

        If Not IsNothing(tvShow_Full) Then
            tvShow_Full.idHTPC_TOOLS = GenerateID(tvShow_Full)
            Status("Searching on fanart.tv", True)

            'RefreshStart
            tvShow_Full.Images = FanArt.GetFanart_TV(tvShow_Full.idTVDB, tvShow_Full.Images, strLanguage, -1)
            For Each itm_Season As cVideo_Season In tvShow_Full.Seasons
                itm_Season.Images = FanArt.GetFanart_TV(tvShow_Full.idTVDB, itm_Season.Images, strLanguage, itm_Season.SeasonNumber)
            Next
            'RefreshEnd
        End If

        Return tvShow_Full
    End Function

    ''' <summary>
    ''' Movies come from TMDb alone, and SplitMovie is passed through unchanged. A returned record
    ''' gets the same name-and-year ID as shows, plus fanart.tv images looked up by its TMDb ID.
    ''' </summary>
    Public Function GetMovie(ByVal Movie As cResult_SearchVideo, ByVal strLanguage As String, ByVal SplitMovie As cSplitMovie) As cVideo
        Dim videoMovie As cVideo = Nothing
        videoMovie = TMDB_MOVIE.GetMovie(Movie.ID, strLanguage, SplitMovie)
        If Not IsNothing(videoMovie) Then
            videoMovie.idHTPC_TOOLS = GenerateID(videoMovie)
            Status("Searching on fanart.tv", True)
            videoMovie.Images = FanArt.GetFanart_MOVIE(videoMovie.idTMDB, videoMovie.Images, strLanguage)
        End If
        Return videoMovie
    End Function

    ''' <summary>
    ''' Runs only when Einst.Download_Images or doRefresh.Images is set. Every public property of
    ''' images is read by reflection, and each non-empty value is used as a URL. The file is named
    ''' after the lowercased property plus the URL's extension, e.g. property Banner with
    ''' ".../x.jpg" becomes banner.jpg.
    ''' </summary>
    Public Sub DownloadImages(ByVal images As cMedia_Images, ByVal strFolder As String, ByVal isMovie As Boolean, Optional ByVal strFilename As String = "")
        If Einst.Download_Images Or doRefresh.Images Then
            Stat.ToDo = "IMAGES"
            Status("Downloading images...", True)
            For Each Picture As PropertyInfo In images.GetType.GetProperties
                Dim Value As String = Picture.GetValue(images, Nothing).ToString
                If Not Value = "" Then
                    Dim strFilePicture As String = Picture.Name.ToLower & Path.GetExtension(Value)

                    ' For movies, the four poster and fanart properties use the configured file
                    ' names instead of the property name.
                    If isMovie Then
                        Select Case Picture.Name.ToLower
                            Case "poster"
                                strFilePicture = Einst.FileCover
                            Case "fanart"
                                strFilePicture = Einst.FileBackdrop
                            Case "movieset_poster"
                                strFilePicture = Einst.FileMovieSetPoster
                            Case "movieset_fanart"
                                strFilePicture = Einst.FileMovieSetFanart
                        End Select
                    End If

                    Dim strPath As String = Path.Combine(strFolder, strFilePicture)
                    DownloadImage(Value, strPath)

                    ' This check runs after every downloaded picture, not only after the thumb. It
                    ' moves a thumb.jpg in the folder to the video's name with a .jpg extension,
                    ' or deletes it if that file already exists.
                    If Not strFilename = "" Then 'Special handling for compatibility to Mediaportal Video-Browser
                        'Vorschaubilder
                        Dim strPathThumb As String = Path.Combine(strFolder, "thumb.jpg")
                        If File.Exists(strPathThumb) Then
                            If Not File.Exists(strFilename.Replace(Path.GetExtension(strFilename), ".jpg")) Then
                                File.Move(strPathThumb, strFilename.Replace(Path.GetExtension(strFilename), ".jpg"))
                            Else
                                File.Delete(strPathThumb)
                            End If
                        End If
                    End If
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Does nothing when the target exists. In refresh mode the target is the .new file, so an
    ''' existing image is replaced only after a fresh copy arrives.
    ''' </summary>
    Private Sub DownloadImage(ByVal strURL As String, ByVal strFile As String)
        If doRefresh.Images Then strFile = strFile & ".new"
        If Not File.Exists(strFile) Then
            strURL = LastURL & strURL.Substring(strURL.IndexOf(":") + 1) 'mit "//" vorneweg
            Status("  Downloading: " & Path.GetFileNameWithoutExtension(strFile), True)
            ' A download counts as bad if Download reports failure or the saved file cannot be
            ' decoded as an image.
            Dim isBadDownloaded As Boolean = Not Download(strURL, strFile)
            If Not isBadDownloaded Then isBadDownloaded = Not isImage(strFile)
            ' One retry is made with the other scheme, and LastURL keeps the switched scheme so
            ' later downloads start with it. A file that is still not an image is deleted.
            If isBadDownloaded Then
                Select Case LastURL
                    Case "http:"
                        LastURL = "https:"
                        strURL = strURL.Replace("http:", "https:")
                        Status("    Try again with https", True)
                    Case "https:"
                        LastURL = "http:"
                        strURL = strURL.Replace("https:", "http:")
                        Status("    Try again with http", True)
                End Select
                Download(strURL, strFile)
                If Not isImage(strFile) Then
                    File.Delete(strFile)
                End If
            End If
            ' The .new file replaces the old image only if it exists, so a failed refresh keeps
            ' the previous picture.
            If doRefresh.Images Then
                'Rename
                If File.Exists(strFile) AndAlso File.Exists(strFile.Replace(".new", "")) Then
                    File.Delete(strFile.Replace(".new", ""))
                End If
                If File.Exists(strFile) Then
                    File.Move(strFile, strFile.Replace(".new", ""))
                End If
                strFile = strFile.Replace(".new", "")
            End If
            ' The resize target size is chosen by base file name. Thumb and poster have their own
            ' sizes, and every other name gets the backdrop size. ImageResize checks
            ' Einst.ImageResize again itself.
            If File.Exists(strFile) Then
                'Resizen
                Select Case Path.GetFileNameWithoutExtension(strFile).ToLower
                    Case "thumb"
                        ImageResize(strFile, Einst.ImageResize_Thumb)
                    Case "poster"
                        ImageResize(strFile, Einst.ImageResize_Poster)
                    Case Else
                        If Einst.ImageResize Then ImageResize(strFile, Einst.ImageResize_Backdrop)
                End Select
            End If
        End If
    End Sub

    ''' <summary>
    ''' Decodes the whole file with Image.FromStream. Any exception, including one for a missing
    ''' file, gives False.
    ''' </summary>
    Private Function isImage(ByVal strFile As String) As Boolean
        Try
            Using fs As Stream = File.OpenRead(strFile)
                Image.FromStream(fs).Dispose()
            End Using
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Copies into Video2 the seasons and episodes of Video1 it lacks, matched by number, and
    ''' returns Video2.
    ''' </summary>
    Private Function AddMissingSeasonEpisode(ByVal Video1 As cVideo, ByVal Video2 As cVideo) As cVideo
        ' Seasons are matched by SeasonNumber and episodes by EpisodeNumber, not by position. A
        ' missing episode is inserted at its index in Video1 to keep the order close. When that
        ' index is past the end of Video2's list, Insert throws and the episode is appended
        ' instead.
        For intSeason1 As Integer = 0 To Video1.Seasons.Count - 1
            Dim isMissing As Boolean = True
            For intSeason2 As Integer = 0 To Video2.Seasons.Count - 1
                Dim season1 As cVideo_Season = Video1.Seasons(intSeason1)
                Dim season2 As cVideo_Season = Video2.Seasons(intSeason2)
                If season1.SeasonNumber = season2.SeasonNumber Then
                    isMissing = False
                    For intEpisode1 As Integer = 0 To season1.Episodes.Count - 1
                        Dim isMissingEpisode As Boolean = True
                        For intEpisode2 As Integer = 0 To season2.Episodes.Count - 1
                            If season1.Episodes.Item(intEpisode1).EpisodeNumber = season2.Episodes.Item(intEpisode2).EpisodeNumber Then
                                isMissingEpisode = False
                                Exit For
                            End If
                        Next
                        If isMissingEpisode Then
                            Try
                                season2.Episodes.Insert(intEpisode1, season1.Episodes.Item(intEpisode1))
                            Catch ex As Exception
                                season2.Episodes.Add(season1.Episodes.Item(intEpisode1))
                            End Try
                        End If
                    Next
                    Exit For
                End If
            Next
            ' A season Video2 lacks entirely is inserted at Video1's index, with all its episodes.
            If isMissing Then
                Video2.Seasons.Insert(intSeason1, Video1.Seasons.Item(intSeason1))
            End If
        Next
        Return Video2
    End Function

    ''' <summary>
    ''' Changes Video1 in place in three passes and returns it. The first pass blanks rejected plots
    ''' and names, the second copies name, plot and credits for empty plots, and the third fills DVD
    ''' numbers for every episode.
    ''' </summary>
    Private Function FillMissingSeasonEpisode(ByVal Video1 As cVideo, ByVal Video2 As cVideo, ByVal strLanguage As String) As cVideo
        Dim blnSearchForEnglish As Boolean = False
        For Each Season In Video1.Seasons
            For Each Episode In Season.Episodes
                ' The English check runs inside this loop, so when SeriesIgnoreEpisodeNames is
                ' empty no plot is cleared here. English plots stay when English is requested.
                For Each ignore In Einst.SeriesIgnoreEpisodeNames
                    If Not strLanguage.ToLower = "en" AndAlso isEnglish(Episode.Plot) Then
                        Episode.Plot = ""
                        Episode.EpisodeName = ""
                    End If
                    ' An episode name that starts with an ignore prefix and ends in a digit counts
                    ' as a placeholder. Example: with prefix "Episode", "Episode 12" is cleared
                    ' and "Episode Pilot" is kept.
                    If Episode.EpisodeName.ToLower.StartsWith(ignore.ToLower) Then
                        If IsNumeric(Episode.EpisodeName.Substring(Episode.EpisodeName.Length - 1)) Then
                            Episode.EpisodeName = ""
                            Episode.Plot = ""
                        End If
                    End If
                Next
                ' A single empty plot anywhere is enough to run the copy pass.
                If Episode.Plot = "" Then blnSearchForEnglish = True
            Next
        Next
        If blnSearchForEnglish Then
            For Each Season In Video1.Seasons
                For Each Episode In Season.Episodes
                    Dim isFound As Boolean = False
                    ' Name, plot and credits are copied as they are from the matching Video2
                    ' episode, even when its plot is empty too. DVD numbers are filled only where
                    ' Video1 has none.
                    If Episode.Plot = "" Then
                        For Each SeasonEng In Video2.Seasons
                            If SeasonEng.SeasonNumber = Season.SeasonNumber Then
                                For Each EpisodeEng In SeasonEng.Episodes
                                    If EpisodeEng.EpisodeNumber = Episode.EpisodeNumber Then
                                        If Episode.DVD_Episode = "" Then Episode.DVD_Episode = EpisodeEng.DVD_Episode
                                        If Episode.DVD_Season = "" Then Episode.DVD_Season = EpisodeEng.DVD_Season
                                        Episode.EpisodeName = EpisodeEng.EpisodeName
                                        Episode.Plot = EpisodeEng.Plot
                                        Episode.Credits = EpisodeEng.Credits
                                        isFound = True
                                        Exit For
                                    End If
                                Next
                            End If
                            If isFound Then Exit For
                        Next
                    End If
                    For Each SeasonEng In Video2.Seasons
                        If SeasonEng.SeasonNumber = Season.SeasonNumber Then
                            For Each EpisodeEng In SeasonEng.Episodes
                                If EpisodeEng.EpisodeNumber = Episode.EpisodeNumber Then
                                    If Episode.DVD_Episode = "" Then Episode.DVD_Episode = EpisodeEng.DVD_Episode
                                    If Episode.DVD_Season = "" Then Episode.DVD_Season = EpisodeEng.DVD_Season
                                    isFound = True
                                    Exit For
                                End If
                            Next
                        End If
                        If isFound Then Exit For
                    Next
                Next
            Next
        End If
        ' DVD season and episode numbers are filled for every episode, including those that
        ' already had a plot.
        For Each Season In Video1.Seasons
            For Each Episode In Season.Episodes
                For Each SeasonEng In Video2.Seasons
                    Dim isFound As Boolean = False
                    If SeasonEng.SeasonNumber = Season.SeasonNumber Then
                        For Each EpisodeEng In SeasonEng.Episodes
                            If EpisodeEng.EpisodeNumber = Episode.EpisodeNumber Then
                                If Episode.DVD_Episode = "" Then Episode.DVD_Episode = EpisodeEng.DVD_Episode
                                If Episode.DVD_Season = "" Then Episode.DVD_Season = EpisodeEng.DVD_Season
                                isFound = True
                                Exit For
                            End If
                        Next
                    End If
                    If isFound Then Exit For
                Next
            Next
        Next
        Return Video1
    End Function

    ''' <summary>
    ''' The ID depends only on the lowercased name and the year, so equal titles give equal IDs.
    ''' Example: the 40 hex characters get 7 - 40\7 = 2 zeros, making 42. A dash then goes in every
    ''' 7 characters from the right and the trailing dash is trimmed, giving six 7-character groups;
    ''' "-" and the year follow when a year is set.
    ''' </summary>
    Private Function GenerateID(ByVal TvShow As cVideo) As String
        Dim strName As String = TvShow.Name
        Dim intMinLen As Integer = 7

        Dim hash As String = SHA1StringHash(strName.ToLower)
        hash = hash.PadRight(hash.Length + (intMinLen - (hash.Length \ intMinLen)), "0")

        Dim shash As New StringBuilder(hash)
        Dim length As Integer = shash.Length
        For index As Integer = length To 1 Step -intMinLen
            shash.Insert(index, "-")
        Next

        Dim value = shash.ToString.Trim("-")
        If Not String.IsNullOrEmpty(TvShow.Year) Then
            value &= "-" & TvShow.Year
        End If
        Return value
    End Function

    ''' <summary>
    ''' Hex writes uppercase digits without a leading zero, so PadLeft makes every byte two
    ''' characters. SHA-1's 20 bytes become 40 uppercase hex characters.
    ''' </summary>
    Private Function SHA1StringHash(ByVal strString As String) As String
        Dim bytes As Byte()
        Using SHA1 As New SHA1CryptoServiceProvider()
            bytes = SHA1.ComputeHash(Encoding.UTF8.GetBytes(strString))
        End Using
        SHA1StringHash = ""
        For i As Integer = 0 To bytes.Length - 1
            SHA1StringHash &= Hex(bytes(i)).PadLeft(2, "0")
        Next
    End Function

    ''' <summary>
    ''' Keeps results whose better score for Name or OriginalName is at least 75 and not below the
    ''' best kept so far, and puts each kept one at the front. Example: scores 80, 76, 90 keep 80,
    ''' skip 76, then keep 90, giving [90, 80]. A score of 100 ends the scan.
    ''' </summary>
    Private Function GetShow(ByVal Result_SearchTVShows As List(Of cResult_SearchVideo), ByVal strName As String) As List(Of cResult_SearchVideo)
        Dim bestMatch As Double = 75
        Dim FoundShows As New List(Of cResult_SearchVideo)
        For Each Show As cResult_SearchVideo In Result_SearchTVShows
            Dim diffName As Double = Vergleichen(Show.Name, strName)
            Dim diffOriginalName As Double = Vergleichen(Show.OriginalName, strName)
            Dim diffMax As Double = diffName
            If diffOriginalName > diffName Then
                diffMax = diffOriginalName
            End If
            If diffMax >= bestMatch Then
                bestMatch = diffMax
                FoundShows.Insert(0, Show)
                If bestMatch = 100 Then Exit For
            End If
        Next

        Return FoundShows
    End Function

    ''' <summary>
    ''' Files with extensions other than jpg, jpeg and png are resized but not saved back.
    ''' </summary>
    Private Sub ImageResize(ByVal strFile As String, ByVal Resolution As Size)
        If Einst.ImageResize Then
            Dim newImageBitmap As Image = ResizeImage(New Bitmap(strFile), Resolution)
            Select Case Path.GetExtension(strFile).ToLower
                Case ".jpg", ".jpeg"
                    SaveJpgWithCompressionSetting(newImageBitmap, strFile, Einst.ImageResizeQuality)
                Case ".png"
                    newImageBitmap.Save(strFile, System.Drawing.Imaging.ImageFormat.Png)
            End Select
        End If
    End Sub

    ''' <summary>
    ''' Returns a word-overlap percentage from 0 to 100; callers pass the database title first and
    ''' the searched name second. A trailing "(1)" to "(99)" is removed from string2 unless string1
    ''' also ends with one. Found counts words of string1 that occur in string2, divided by the
    ''' longer list's non-empty word count. Example: "Matrix" vs "Matrix Reloaded" gives 1 of 2 =
    ''' 50, then 80 because one starts with the other.
    ''' </summary>
    Private Function Vergleichen(ByVal string1 As String, ByVal string2 As String) As Double
        Dim EmptyWords As Integer = 0
        Dim EmptyWords2 As Integer = 0
        Dim Prozent As Double = 0
        Dim Found As Integer = 0
        Dim isYear As Boolean = True
        For i = 1 To 99
            If string1.EndsWith(String.Format("({0})", i)) Then
                isYear = False
                Exit For
            End If
        Next
        If isYear = True Then
            For i = 1 To 99
                If string2.EndsWith(String.Format("({0})", i)) Then
                    string2 = string2.Substring(0, string2.Length - String.Format("({0})", i).Length).Trim
                End If
            Next
        End If
        'Remove special characters
        string1 = Regex.Replace(string1, "[^\s\w]", "")
        ' Removing all non-word characters also removes Like's wildcards such as *, ? and [, so
        ' the Like test below compares whole words. A string left empty by cleaning scores 0.
        string2 = Regex.Replace(string2, "[^\s\w]", "")
        If string2 = "" Then
            Return 0
        ElseIf string1 = "" Then
            Return 0
        Else
            ' Splitting on single spaces turns double spaces into empty entries. These are counted
            ' per list in EmptyWords and EmptyWords2 and taken off that list's length.
            Dim aWort1() = Split(string1.Trim.ToUpper, " ")
            Dim aWort2() = Split(string2.Trim.ToUpper, " ")
            For i = 0 To aWort1.Length - 1
                If aWort1(i) = "" = False Then
                    For j = 0 To aWort2.Length - 1
                        If aWort2(j) = "" = False Then
                            If aWort1(i) Like aWort2(j) Then
                                Found += 1
                                Exit For
                            End If
                        End If
                    Next
                Else
                    EmptyWords += 1
                End If
            Next
            For j = 0 To aWort2.Length - 1
                If aWort2(j) = "" = True Then EmptyWords2 += 1
            Next
            ' Dividing by the longer list means extra words on either side lower the score.
            ' Example: "The Island" vs "Island" scores 1 of 2 = 50, and neither string starts with
            ' the other.
            If aWort1.Length >= aWort2.Length Then
                If aWort1.Length - EmptyWords > 0 Then
                    Prozent = (Found * 100) / (aWort1.Length - EmptyWords)
                End If
            Else
                If aWort2.Length - EmptyWords2 > 0 Then
                    Prozent = (Found * 100) / (aWort2.Length - EmptyWords2)
                End If
            End If
            ' A prefix match in either direction raises the score to at least 80, which clears the
            ' 75 threshold the filters use.
            If Prozent < 80 Then
                If string2.ToLower.StartsWith(string1.ToLower) Then
                    Prozent = 80
                End If
            End If
            If Prozent < 80 Then
                If string1.ToLower.StartsWith(string2.ToLower) Then
                    Prozent = 80
                End If
            End If
            Return Prozent
        End If
    End Function

    ''' <summary>
    ''' Replaces every Nothing String property of the object with an empty string. Indexed
    ''' properties and properties of other types are skipped, and the same object is returned.
    ''' </summary>
    Public Function SetValues(ByVal Properties As Object) 'Initializes strings of the object
        For Each Item As PropertyInfo In Properties.GetType.GetProperties
            If Item.GetIndexParameters.Length <= 0 Then
                Dim Value As Object = Item.GetValue(Properties, Nothing)
                Select Case Item.PropertyType.Name.ToLower
                    Case "string"
                        Item.SetValue(Properties, If(Value, ""))
                End Select
            End If
        Next
        Return Properties
    End Function

#End Region 'Methods

#Region "Nested Types"

    ''' <summary>
    ''' Tells GetTVShows which database a numeric ID belongs to.
    ''' </summary>
    Enum eIDType
        TMDB
        TVDB
    End Enum

#End Region 'Nested Types

End Module
