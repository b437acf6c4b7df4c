' Scans a chosen folder for TV shows and, for each show folder, looks up the show, writes
' tvshow.nfo, downloads images and then names, describes and tags each episode file. CollectSeries
' collects media files recursively and the top-level folders that hold any of them, drops ignored
' and season folders, and reuses a single cTVSerie object for every show by overwriting its name,
' folder and language on each pass. The show ID comes from an existing tvshow.nfo, then from a
' file named like TMDB-<number> or TVDB-<number> read by GetFileID, and otherwise from a name
' search. GetEpisodes then works through that show's files in sorted order, and it shares progress
' with CollectSeries through Stat.OnePercent and Stat.Percent.
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions


Module mSeries


  Sub CollectSeries(ByVal strFolder As String, Optional ByVal strLang As String = "en")

    Dim ToDoTVShow As New cTVSerie
    Stat.ToDo = "SEARCH"
    Status("Searching for TV-Shows... ", True)
    'verhindere, das diese Funktion auf eine verbotene Ordnerstruktur los gehe
    If IgnoreFolder(strFolder) Then
      Exit Sub
    End If
    ' Files are gathered from the whole tree, but folders only from the top level, so each
    ' candidate show folder is a direct child of strFolder.
    ToDoTVShow.loSerien_Dateien = Directory.GetFiles(strFolder, "*.*", SearchOption.AllDirectories).ToList
    ToDoTVShow.loSerien_Ordner = Directory.GetDirectories(strFolder, "*.*").ToList
    ToDoTVShow.loSerien_Dateien.Sort()
    ToDoTVShow.loSerien_Ordner.Sort()

    Dim lo = ToDoTVShow.loSerien_Dateien.ToList
    ToDoTVShow.loSerien_Dateien.Clear()
    For Each strFile In lo
      For Each strType In Einst.FileExtensions
        ' The "*" is stripped from the configured pattern so "*.mkv" becomes ".mkv", and both
        ' sides are lower-cased, so "Ep1.MKV" is kept.
        If strFile.ToLower.EndsWith(strType.ToLower.Replace("*", "")) Then
          ToDoTVShow.loSerien_Dateien.Add(strFile)
        End If
      Next
    Next

    lo = ToDoTVShow.loSerien_Ordner.ToList
    ToDoTVShow.loSerien_Ordner.Clear()

    For Each strDir In lo
      For Each strDirFile In ToDoTVShow.loSerien_Dateien
        ' The separator is appended so that a folder named "Show" is not matched by a file under
        ' "Show 2"; a folder is kept as soon as one media file lies beneath it.
        If strDirFile.StartsWith(strDir & IO.Path.DirectorySeparatorChar) Then
          ToDoTVShow.loSerien_Ordner.Add(strDir)
          Exit For
        End If
      Next
    Next

    If ToDoTVShow.loSerien_Ordner.Count = 0 Then Exit Sub
    'Entferne alle Ordner, welche unerwünschte Dateiendungen enthalten (ignore ...)
    'entferne alle Ordner, welche "Ordnerstruktur im ToDo haben

    ToDoTVShow.loSerien_Ordner = (From strDir As String In ToDoTVShow.loSerien_Ordner.ToArray
                                Where IgnoreFolder(strDir) = False
                                Where strDir.ToLower.Contains(IO.Path.DirectorySeparatorChar & Einst.FolderSeason.ToLower & " ") = False).ToList

    ' When every child folder was dropped, strFolder itself becomes the single show folder, unless
    ' strFolder is itself a season folder, in which case the method ends with nothing to process.
    If ToDoTVShow.loSerien_Ordner.Count = 0 Then
      'vielleich wurde ein Folder-Season ausgewählt.
      If strFolder.ToLower.Contains(IO.Path.DirectorySeparatorChar & Einst.FolderSeason.ToLower & " ") = False Then
        ToDoTVShow.loSerien_Ordner.Add(strFolder)
      End If
    End If

    Status(ToDoTVShow.loSerien_Ordner.Count & " found", True)

    Dim i As Integer = 1
    ' Each show gets an equal share of 100; with 4 folders this is 25, and GetEpisodes adds 25
    ' divided by its file count for each file it handles.
    Stat.OnePercent = 100 / ToDoTVShow.loSerien_Ordner.Count
    For Each strFolder In ToDoTVShow.loSerien_Ordner

      ' The show name is the last path segment, so a folder ending in "Shows" then "Dark" yields
      ' "Dark"; this name is the search term when no ID is found.
      ToDoTVShow.Name = strFolder.Substring(strFolder.LastIndexOf(IO.Path.DirectorySeparatorChar) + 1)
      ToDoTVShow.Folder = strFolder
      ToDoTVShow.Language = strLang
      Stat.ToDo = "GRABBING"
      Stat.File = "TV-Series: " & ToDoTVShow.Name
      'Gibt es überhaupt etwas zum bearbeiten ?
      If (From f In Einst.FileExtensions
                         From strFile In Directory.GetFiles(ToDoTVShow.Folder,
                                                            f, SearchOption.AllDirectories)
         Order By strFile).Count = 0 Then

        Status("Get Infos: No files found", True)
      Else
        Status("Get Infos: " & ToDoTVShow.Name, True)

        Dim loSuchergebnis As New List(Of cResult_SearchVideo)
        Dim strMovieDB_ID As String = ""
        Dim strTVDB_ID As String = ""
        If IO.File.Exists(Path.Combine(ToDoTVShow.Folder, "tvshow.nfo")) Then
          Dim XMLDoc = New Xml.XmlDocument
          Try
            ' The IDs come from the tmdbid and id children of the tvshow root; if the file does
            ' not load as XML, the catch block reads it line by line instead.
            XMLDoc.Load(Path.Combine(ToDoTVShow.Folder, "tvshow.nfo"))
            strMovieDB_ID = mXML.Node2Text(XMLDoc.SelectSingleNode("tvshow"), "tmdbid")
            strTVDB_ID = mXML.Node2Text(XMLDoc.SelectSingleNode("tvshow"), "id")
          Catch ex As Exception
            'old style
            For Each strLine In IO.File.ReadAllLines(Path.Combine(ToDoTVShow.Folder, "tvshow.nfo"))

              If strLine.Contains("<tmdbid>") Then
                ' The value is the text between the first ">" and the next "<", so "
                ' <tmdbid>1399</tmdbid>" yields "1399"; a line holding several tags yields only
                ' the first value.
                strMovieDB_ID = strLine.Substring(strLine.IndexOf(">") + 1)
                strMovieDB_ID = strMovieDB_ID.Substring(0, strMovieDB_ID.IndexOf("<"))
              End If

              If strLine.Contains("<id>") Then
                strTVDB_ID = strLine.Substring(strLine.IndexOf(">") + 1)
                strTVDB_ID = strTVDB_ID.Substring(0, strTVDB_ID.IndexOf("<"))
              End If
            Next
          End Try
          XMLDoc = Nothing
        End If
        ' IDs found in tvshow.nfo take precedence; the files that GetFileID reads are used only
        ' for an ID that is still empty.
        If strMovieDB_ID = "" Then strMovieDB_ID = GetFileID(ToDoTVShow.Folder, "TMDB")
        If strTVDB_ID = "" Then strTVDB_ID = GetFileID(ToDoTVShow.Folder, "TVDB")

        ' When both IDs are known, the TVDB lookup runs last and replaces the TMDB result; both
        ' IDs must be numeric here, because CInt throws on any other text.
        If strMovieDB_ID = "" AndAlso strTVDB_ID = "" Then
          loSuchergebnis = GetTVShows(ToDoTVShow.Name, ToDoTVShow.Language)
        Else
          'wenn den richtigen Key nicht gefunden wird, so hole alle Trefferliste und nimm den ersten Treffer
          If loSuchergebnis.Count = 0 Then
            If strMovieDB_ID <> "" Then
              loSuchergebnis = GetTVShows(CInt(strMovieDB_ID), ToDoTVShow.Language, eIDType.TMDB)
            End If
            If strTVDB_ID <> "" Then
              loSuchergebnis = GetTVShows(CInt(strTVDB_ID), ToDoTVShow.Language, eIDType.TVDB)
            End If
          End If
        End If
        ' Only the first usable result is processed, since the loop ends at the end of its body; a
        ' result with ID "0", or a lookup that returns Nothing, stops the loop before anything is
        ' written.
        For Each searchResult In loSuchergebnis
          If searchResult.ID = "0" Then
            Exit For
          End If
          Dim TVShow = GetTVShow(searchResult, ToDoTVShow.Language)
          If IsNothing(TVShow) Then
            Exit For
          End If
          'Prüfe, ob eine andere Serie mit einem zusätzlichen Strin bei der MoviDB geführt wird
          If ToDoTVShow.Name <> TVShow.Name Then
            'möglicher Grund: Bei den TV-Show-Titeln ist auch das "Premiere-Jahr" im Titel enthalten (z.B. Hawaii Five-0 (2010) / Hawaii Five-0 (1967))
            If ToDoTVShow.Name.EndsWith("(" & TVShow.Year & ")") Then
              TVShow.Name = TVShow.Name & " (" & TVShow.Year & ")"
            End If
          End If

          Dim MKVTag As New cMKVTag
          'Write NFO
          Dim strNameNFO = Path.Combine(ToDoTVShow.Folder, "tvshow.nfo")
          Stat.ToDo = "WRITE NFO"
          Status("Writing Series nfo-File", True)
          ' An existing tvshow.nfo is kept unless doRefresh.NFO is set, in which case it is
          ' deleted and written again from the lookup.
          If File.Exists(strNameNFO) AndAlso doRefresh.NFO Then
            DeleteFile(strNameNFO)
          End If
          If IO.File.Exists(strNameNFO) = False Then
            ErzeugeNFO(TVShow, eXML_Typ.tvshow).Save(strNameNFO)
          End If
          DownloadImages(TVShow.Images, ToDoTVShow.Folder, False)
          ' The season attachment list starts from what Generate_MKVTag returns for the show
          ' folder; GetEpisodes may add posters or banners to it, or remove them.
          MKVTag.Files_Season = Generate_MKVTag(ToDoTVShow.Folder)


          'Damit eine Episode erkannt wird, muß der Filename mit dem Ordner beginnen.
          Dim loEpisodes As New List(Of String)
          For Each strSerienDatei In ToDoTVShow.loSerien_Dateien
            ' The folder is trimmed of a trailing separator before one is added, so it matches
            ' with or without one; because the match is case-insensitive, only files under this
            ' show folder become its episodes.
            If strSerienDatei.ToLower.StartsWith(ToDoTVShow.Folder.ToLower.TrimEnd(Path.DirectorySeparatorChar) & Path.DirectorySeparatorChar) Then
              loEpisodes.Add(strSerienDatei)
            End If
          Next

          GetEpisodes(TVShow, loEpisodes, ToDoTVShow, MKVTag)
          'Bilder löschen des Folders
          DeleteFile(IO.Path.Combine(ToDoTVShow.Folder, "cover.jpg"))
          DeleteFile(IO.Path.Combine(ToDoTVShow.Folder, "small_cover.jpg"))
          DeleteFile(IO.Path.Combine(ToDoTVShow.Folder, "cover_org.jpg"))
          Exit For
        Next
      End If
      Stat.Percent = 100 / ToDoTVShow.loSerien_Ordner.Count * i
      i += 1
    Next
  End Sub
  'ist eine File-ID vorhanden ?
  Private Function GetFileID(ByVal strDir As String, ByVal strFile As String) As String
    Dim strResult As String = ""
    ' This looks for a top-level file such as "TMDB-1399.txt"; exactly one match is needed, and
    ' with none or several the result is "".
    Dim lo = Directory.GetFiles(strDir, strFile & "-*.*", SearchOption.TopDirectoryOnly)
    If lo.Count = 1 Then
      ' The marker file is deleted before its name is parsed, so an ID is read from it once; a
      ' name like "TMDB-abc.txt" is still deleted and yields "".
      File.Delete(lo(0))
      lo(0) = Path.GetFileNameWithoutExtension(lo(0))
      ' The part after the first "-" is taken, so "TMDB-1399" gives "1399".
      strResult = lo(0).Split("-"c)(1)
      If IsNumeric(strResult) = False Then
        strResult = ""
      End If
    End If
    Return strResult
  End Function

  ''' <summary>
  ''' Works through one show's episode files in order. Each file gets a season/episode match, an
  ''' optional rename to an SxxEyy form, an .nfo built from the matching TVShow episodes, images,
  ''' MKV tag text, a final rename and file tagging. MKVTag.Files_Season persists across files,
  ''' while Files_Episode is cleared after each file.
  ''' </summary>
  Private Sub GetEpisodes(ByVal TVShow As cVideo, ByVal loSerie_Dateien As List(Of String), ByVal TVSerie As cTVSerie, ByVal MKVTag As cMKVTag)
    Dim strFile_Processed As String
    ' A rename may move the season folder; the files listed from it follow it.
    Dim strMovedFrom As String = "", strMovedTo As String = ""

    For Each strFile In loSerie_Dateien
      ' Only the most recent move is remembered, so a file still listed under the old directory is
      ' redirected by its file name to the new one.
      If Path.GetDirectoryName(strFile) = strMovedFrom Then strFile = Path.Combine(strMovedTo, Path.GetFileName(strFile))
      Dim strPoster As String = Path.Combine(Path.GetDirectoryName(strFile), Path.GetFileNameWithoutExtension(strFile) & ".jpg")
      Stat.Percent += Stat.OnePercent / loSerie_Dateien.Count
      strFile_Processed = IO.Path.GetFileNameWithoutExtension(strFile)
      Dim result As Match
      ' This matches names such as "S01E02", "s1x02", "S01.E02" and multi-episode forms such as
      ' "S01E01-E02", where the episode group becomes "01-E02".
      result = Regex.Match(strFile_Processed, "S(?<season>\d{1,4})[\s|\.|\-|_]{0,1}[EX](?<episode>\d{1,3}([\s|\.|\-|_]{0,1}[E]\d{1,3})+)|S(?<season>\d{1,4})[\s|\.|\-|_]{0,1}[EX](?<episode>\d{1,3})", RegexOptions.IgnoreCase)
      If result.Success = False Then
        'Ja sieht schlimm aus, muß aber Nested ausgelegt werden um komplett alle Webseiten-Variationen
        'berüsichtigen zu können
        Dim strF = strFile_Processed
        ' FileIgnoreStrings holds regular expressions separated by "|", and each one is removed
        ' before the trailing number is looked for.
        For Each strIgnore In Einst.FileIgnoreStrings.Split("|"c)
          strF = Regex.Replace(strF, strIgnore, "", RegexOptions.IgnoreCase)
        Next
        strF = strF.Replace("-", " ").Replace("_", " ").Trim
        'nur die letzten 2 Zeichen sind numerisch
        strF = strF.Substring(strF.LastIndexOf(" ") + 1)

        ' Only 3 or 4 digits name season and episode, and 4 digits that read as a year (as in the
        ' film names) are left alone.
        If IsNumeric(strF) = True AndAlso (strF.Length = 3 OrElse (strF.Length = 4 AndAlso Not (CInt(strF) > 1900 AndAlso CInt(strF) < Now.Year + 2))) Then
          Dim strEpi = "E"
          Dim strSea = "S"
          ' Worked example: "102" becomes S1E02 and "1203" becomes S12E03.
          Select Case strF.Length
            Case 3
              strSea = strSea & strF.Substring(0, 1)
              strEpi = strEpi & strF.Substring(1, 2)
            Case 4
              strSea = strSea & strF.Substring(0, 2)
              strEpi = strEpi & strF.Substring(2, 2)
          End Select
          ' The SxxEyy code is appended to the current name, so "Show 102.mkv" is moved to "Show
          ' 102 S1E02.mkv", and the second match below then succeeds.
          Dim strFilename = Path.Combine(Path.GetDirectoryName(strFile), Path.GetFileNameWithoutExtension(strFile) & " " & strSea & strEpi & Path.GetExtension(strFile))
          IO.File.Move(strFile, strFilename)
          strFile = strFilename
          strFile_Processed = IO.Path.GetFileNameWithoutExtension(strFile)
        End If
      End If
      result = Regex.Match(strFile_Processed, "S(?<season>\d{1,4})[\s|\.|\-|_]{0,1}[EX](?<episode>\d{1,3}([\s|\.|\-|_]{0,1}[E]\d{1,3})+)|S(?<season>\d{1,4})[\s|\.|\-|_]{0,1}[EX](?<episode>\d{1,3})", RegexOptions.IgnoreCase)
      Dim NFO_Name = Path.Combine(Path.GetDirectoryName(strFile), Path.GetFileNameWithoutExtension(strFile) & ".nfo")
      'Wenn noch keine NFO oder Image-Datei verfügbar ist, dann hole die Infos
      If (IO.File.Exists(NFO_Name) = False Or doRefresh.Images Or doRefresh.NFO Or Einst.RenameFiles) AndAlso result.Success Then
        Dim strSeasons As String = result.Groups.Item("season").Value
        ' Splitting on the separators and "E" turns "01-E02" into "01" and "02", so one file can
        ' yield several episodes; a single episode yields one entry.
        Dim strEpisodes As String() = result.Groups.Item("episode").Value.Split(New String() {"E", "e", "_", "-", ".", " "}, StringSplitOptions.RemoveEmptyEntries)
        'Wird als Season-Tagging auch das Poster des Folders vorne an gehangen der Season-Folder in dem sich die Datei befindet ?
        If Einst.TaggingUseSeasonPoster AndAlso IO.File.Exists(IO.Path.Combine(Path.GetDirectoryName(strFile), "poster.jpg")) Then
          MKVTag.Files_Season.Remove(IO.Path.Combine(TVSerie.Folder, "poster.jpg"))
          MKVTag.Files_Episode.Add(IO.Path.Combine(Path.GetDirectoryName(strFile), "poster.jpg"))
        ElseIf MKVTag.Files_Season.Contains(IO.Path.Combine(TVSerie.Folder, "poster.jpg")) = False AndAlso IO.File.Exists(IO.Path.Combine(TVSerie.Folder, "poster.jpg")) Then
          MKVTag.Files_Season.Add(IO.Path.Combine(TVSerie.Folder, "poster.jpg"))
        End If
        If Einst.TaggingUseSeasonBanner AndAlso IO.File.Exists(IO.Path.Combine(Path.GetDirectoryName(strFile), "banner.jpg")) Then
          MKVTag.Files_Season.Remove(IO.Path.Combine(TVSerie.Folder, "banner.jpg"))
          MKVTag.Files_Episode.Add(IO.Path.Combine(Path.GetDirectoryName(strFile), "banner.jpg"))
        ElseIf MKVTag.Files_Season.Contains(IO.Path.Combine(TVSerie.Folder, "banner.jpg")) = False AndAlso IO.File.Exists(IO.Path.Combine(TVSerie.Folder, "banner.jpg")) Then
          MKVTag.Files_Season.Add(IO.Path.Combine(TVSerie.Folder, "banner.jpg"))
        End If
        ' The episode tag text is reset for each file and then built up for every episode node
        ' found in its .nfo.
        MKVTag.Episode = ""

        ' bolAppend is False only for the first episode number of the file and is set to True
        ' after each one, and it is passed to ErzeugeNFO.
        Dim bolAppend As Boolean = False
        Dim strXML As String = ""

        For Each strEpisode In strEpisodes
          For Each season In TVShow.Seasons
            ' CInt turns "01" into 1, so leading zeros still match SeasonNumber and EpisodeNumber;
            ' an episode number with no match in TVShow adds nothing.
            If CInt(strSeasons) = season.SeasonNumber Then
              For Each episode In season.Episodes
                If CInt(strEpisode) = episode.EpisodeNumber Then
                  TVShow.SelectedSeason = season.SeasonNumber
                  TVShow.SelectedEpisode = episode.EpisodeNumber
                  TVShow.MediaInfo = New cVideo_Mediainfo
                  ' Media info is read from the file only when a new .nfo will be written;
                  ' otherwise an empty cVideo_Mediainfo is passed.
                  If IO.File.Exists(NFO_Name) = False Or doRefresh.NFO Then
                    TVShow.MediaInfo = GetMediaInfo(strFile)
                  End If
                  ' Each episode document is saved to a temp file and its text appended, so a file
                  ' holding two episodes gets two documents one after the other in strXML.
                  Dim strTempNFO = Path.GetTempFileName
                  ErzeugeNFO(TVShow, eXML_Typ.episodedetails, season, episode, bolAppend).Save(strTempNFO)
                  strXML = strXML & IO.File.ReadAllText(strTempNFO) & ControlChars.NewLine
                  DeleteFile(strTempNFO)
                  DownloadImages(season.Images, Path.GetDirectoryName(strFile), False, strFile)
                  DownloadImages(episode.Images, Path.GetDirectoryName(strFile), False, strFile)
                End If
              Next
            End If
          Next
          bolAppend = True
        Next
        ' With doRefresh.NFO the old .nfo is replaced; without it, an existing .nfo is kept, and
        ' nothing is written when no episode matched and strXML is empty.
        If IO.File.Exists(NFO_Name) AndAlso doRefresh.NFO Then
          System.IO.File.Delete(NFO_Name)
        End If
        If File.Exists(NFO_Name) = False And strXML <> "" Then
          IO.File.WriteAllText(NFO_Name, strXML, Encoding.UTF8)
        End If
        'vor episodedetails muß ein root eingefügt werden
        If IO.File.Exists(NFO_Name) Then
          strXML = IO.File.ReadAllText(NFO_Name)
          ' A multi-episode file holds several episode documents in one .nfo, so a <root> wrapper
          ' is added to load them as one XML document. Lines are split on CRLF or LF, and files
          ' with fewer than two lines are not parsed.
          Dim lo = (From l As String In strXML.Split(New String() {Chr(13) & Chr(10), Chr(10)}, StringSplitOptions.None) Select l).ToList
          If lo.Count >= 2 Then
            ' "<root>" goes in as the third line and "</root>" at the end, and each child of root
            ' is then handled as one episode below.
            lo.Insert(2, "<root>")
            lo.Add("</root>")
            Dim xmlDoc = New Xml.XmlDocument
            xmlDoc.LoadXml(String.Join(Chr(13) & Chr(10), lo.ToArray))

            For Each node As Xml.XmlNode In xmlDoc.SelectSingleNode("root").ChildNodes

              Dim XMLDoc_Episode = New Xml.XmlDocument
              Dim strTEMP As String = Path.GetTempFileName
              XMLDoc_Episode.AppendChild(XMLDoc_Episode.CreateElement("episodedetails"))
              XMLDoc_Episode.DocumentElement.AppendChild(XMLDoc_Episode.ImportNode(node, True))

              XMLDoc_Episode.Save(strTEMP)
              lo = IO.File.ReadAllLines(strTEMP).ToList
              lo.RemoveAt(0)
              lo.RemoveAt(lo.Count - 1)
              ' The temp file keeps only the lines between its first and last, and that file is
              ' what SetMKVTag reads.
              IO.File.WriteAllLines(strTEMP, lo.ToArray)
              ' Season is assigned anew for each node and so ends up holding the last node's text,
              ' while Episode keeps appending across all nodes.
              MKVTag.Season = SetMKVTag(strTEMP, TVShow.Plot, TVShow.Aired, eType.Season, eTarget_types.COLLECTION)
              MKVTag.Season &= SetMKVTag(strTEMP, "", TVShow.Aired, eType.Season, eTarget_types.SEASON_SEQUEL_VOLUME)
              MKVTag.Episode &= SetMKVTag(strTEMP, "", TVShow.Aired, eType.Episode, eTarget_types.MOVIE_EPISODE_CONCERT)
              IO.File.Delete(strTEMP)
              XMLDoc_Episode = Nothing
            Next
          End If
        End If
        Dim strOldFolder As String = Path.GetDirectoryName(strFile)
        ' Rename may place the file in another folder; that move is recorded so the later files
        ' listed from the old folder are found at their new path.
        strFile = Rename(strFile, Einst.RenameTvShow)
        If Path.GetDirectoryName(strFile) <> strOldFolder Then
          strMovedFrom = strOldFolder
          strMovedTo = Path.GetDirectoryName(strFile)
        End If
        ' The loop blocks, polling every 25 ms, until the renamed file exists, because the steps
        ' after it build paths from that name.
        Do Until File.Exists(strFile)
          System.Threading.Thread.Sleep(25)
        Loop
        ' The episode's .jpg and .nfo, named after the renamed file, are attached together with
        ' any season poster or banner added above.
        MKVTag.Files_Episode.Add(strFile.Replace(IO.Path.GetExtension(strFile), ".jpg"))
        MKVTag.Files_Episode.Add(strFile.Replace(IO.Path.GetExtension(strFile), ".nfo"))
        SetTag_File(strFile, MKVTag)

        ' The episode attachments are cleared so they are not carried over to the next file, while
        ' Files_Season is kept for the rest of the show.
        MKVTag.Files_Episode.Clear()
      End If
    Next
  End Sub
End Module
