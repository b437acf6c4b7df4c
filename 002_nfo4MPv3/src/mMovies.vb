' Organises a folder of video files for tagging. Each loose top-level video is first moved into a
' folder of its own. Every video found below the folder is then looked up, described in an .nfo
' file, given images, chapters and an MKV tag, and renamed. CollectMovies drives the run and
' reports progress through the shared MMain.Stat and MMain.Status. SplitMovieName turns a file
' name into the search title, year and bracketed extra text, using GetParts and RemoveParts to cut
' out bracketed pieces. The tag is written only after Rename, so every file path collected for it
' is rebuilt against the folder the video ends up in.
Imports System.Text.RegularExpressions

Module mMovies
  Friend Sub CollectMovies(ByVal strDir As String, Optional ByVal strLanguage As String = "en")
    MMain.Stat.ToDo = "SEARCH"
    MMain.Status("Searching for files... ", True)

	' folder for each movie
	Dim strMoviesAll() As String = (From strExtension In MMain.Einst.FileExtensions From strFound As String In IO.Directory.GetFiles(strDir, strExtension, IO.SearchOption.TopDirectoryOnly) Order By strFound Ascending Select strFound).ToArray

	For i As Integer = 0 To strMoviesAll.Length - 1
		Dim strFile As String
		strFile = strMoviesAll(i)
		Dim strMovieFolder As String = IO.Path.Combine(strDir, "00-" & My.Application.Info.Title & "-" & IO.Path.GetFileNameWithoutExtension(strFile))
		IO.Directory.CreateDirectory(strMovieFolder)
		IO.File.Move(strFile, IO.Path.Combine(strMovieFolder, IO.Path.GetFileName(strFile)))
	Next

	' all movies with extensions listed in settings
	Dim strMovies() As String = (From strExtension In MMain.Einst.FileExtensions From strFound As String In IO.Directory.GetFiles(strDir, strExtension, IO.SearchOption.AllDirectories) Order By strFound Ascending Select strFound).ToArray

	' The second search runs after the moves and recurses, so both the new folders and any older
	' subfolders are included; the count shown is the length of this list.
	MMain.Status(strMovies.Count.ToString & " file(s) found", True)
    Dim intCount As Integer = 1

    For Each strFile As String In strMovies

      Dim SplittedMovie As cSplitMovie = SplitMovieName(strFile)

            Dim strPath As String = IO.Path.GetDirectoryName(strFile)
            ' The .nfo name comes from the FileNfo setting, with {movie} replaced by the video's
            ' base name, and the file sits beside the video.
            Dim strNFO As String = IO.Path.Combine(strPath, MMain.Einst.FileNfo.Replace("{movie}", IO.Path.GetFileNameWithoutExtension(strFile)))
            Dim moviegrab As New List(Of cResult_SearchVideo)
      Dim TagToSet As New cMKVTag


      ' An existing .nfo with a movie id skips the online search, and a single result holding that
      ' id and title is used instead. Without an .nfo, or when it has no id, GetMovies searches by
      ' the name and year from SplitMovieName.
      If Not IO.File.Exists(strNFO) Then
        moviegrab = GetMovies(SplittedMovie.Name, strLanguage, SplittedMovie.Year)
      Else
        'DAten aus nfo entnehmen
        Dim ds As System.Data.DataSet = Xml2DS(My.Computer.FileSystem.ReadAllText(strNFO))
        Dim search As New cResult_SearchVideo
        If Not DsGetValue(ds, "movie", "id", 0) = "" Then
          search.ID = DsGetValue(ds, "movie", "id", 0)
          search.Name = DsGetValue(ds, "movie", "title", 0)
        Else
          ' ID nicht vorhahnden
          moviegrab = GetMovies(SplittedMovie.Name, strLanguage, SplittedMovie.Year)
        End If

        If search.ID = "" Then
          moviegrab = GetMovies(SplittedMovie.Name, strLanguage, SplittedMovie.Year)
        Else
          moviegrab.Add(search)
        End If


      End If

      ' Only the first search result is processed, because the loop ends with Exit For once one
      ' movie has been written, tagged and renamed.
      If Not IsNothing(moviegrab) Then
        For Each searchresult In moviegrab

          MMain.Stat.ToDo = "GRABBING"
          MMain.Stat.File = "Movie: " & searchresult.Name

          MMain.Status("Get Infos: " & searchresult.Name, True)
          Dim movie As cVideo = GetMovie(searchresult, strLanguage, SplittedMovie)

          ' Bracketed extra text from the file name is kept in the title written to the .nfo, e.g.
          ' "Director's Cut" from "Heat [Director's Cut]".
          If Not SplittedMovie.Extrainfos = "" Then
            movie.Name &= " [" & SplittedMovie.Extrainfos & "]"
          End If

                    MMain.Stat.ToDo = "MEDIAINFO"
                    movie.MediaInfo = MMediaInfo.GetMediaInfo(strFile)

          If MMain.Einst.ChapterGrabChapter Then
            MMain.Stat.ToDo = "CHAPTER"
            MMain.Status("Searching for chapters...", True)

            Dim chapters As List(Of ChapterSet)
            ' Chapter sets are looked up by the original title first, and by the local title only
            ' if that returns Nothing. A remaining Nothing becomes an empty list, so the loop
            ' below does not run.
            chapters = GrabChapters(movie.OriginalName)
            If IsNothing(chapters) Then
              chapters = GrabChapters(movie.Name)
            End If

            If IsNothing(chapters) Then
              chapters = New List(Of ChapterSet)
            End If

            For Each chapter As ChapterSet In chapters

              If IsDate(movie.MediaInfo.Duration_Accurate) Then
                ' sec is the movie's accurate duration minus the chapter set's duration, both read
                ' as times of day. If the movie duration is not date-like, every set is skipped.
                Dim sec As Long = DateDiff(DateInterval.Second, CDate(chapter.Duration), CDate(movie.MediaInfo.Duration_Accurate))

                Dim bolDurationOK As Boolean = False

                ' A limit of -1 or lower accepts the first set whatever its length. Otherwise the
                ' difference must lie within the limit in either direction, e.g. limit 5 with the
                ' set at 01:30:02 and the movie at 01:30:00 gives sec = -2, which is accepted.
                If MMain.Einst.ChapterMaxDifferenceSeconds > -1 Then
                  If sec = 0 Then bolDurationOK = True
                  If sec < 0 AndAlso sec >= MMain.Einst.ChapterMaxDifferenceSeconds * -1 Then bolDurationOK = True
                  If sec > 0 AndAlso sec <= MMain.Einst.ChapterMaxDifferenceSeconds Then bolDurationOK = True
                Else
                  bolDurationOK = True
                End If

                If bolDurationOK Then
                  MMain.Stat.ToDo = "CHAPTER"
                  MMain.Status("Generate chapters...", True)
                  movie.idChapter = chapter.ChapterSetID.ToString
                  ' The first acceptable set wins: its id reaches the .nfo through
                  ' movie.idChapter, and its chapters go into a temporary chapters.txt beside the
                  ' video.
                  TagToSet.File_Movie_Chapter = IO.Path.Combine(strPath, "chapters.txt")
                  My.Computer.FileSystem.WriteAllText(TagToSet.File_Movie_Chapter, GenerateChapter(chapter), False, System.Text.Encoding.UTF8)
                  Exit For
                End If
              End If

            Next
          End If

          MMain.Stat.ToDo = "WRITE NFO"
          MMain.Status("Writing movie nfo-file", True)
          ' An existing .nfo is kept unless a refresh of .nfo files is requested, in which case it
          ' is deleted and rebuilt from the grabbed data.
          If IO.File.Exists(strNFO) AndAlso MMain.doRefresh.NFO Then MMain.DeleteFile(strNFO)
          If Not IO.File.Exists(strNFO) Then ErzeugeNFO(movie, eXML_Typ.movie).Save(strNFO)

          DownloadImages(movie.Images, strPath, True, "")

          ' The tag's file list and the tag are built before renaming, so their paths still carry
          ' the old folder and are rebuilt below.
          TagToSet.Files_Movie = Generate_MKVTag(strPath, True)
          TagToSet.Movie = SetMKVTag(strNFO, "", "", eType.Movies, eTarget_types.MOVIE_EPISODE_CONCERT)

          ' Rename may change the file name and move the whole folder. The loop then waits,
          ' checking every 25 ms, until the returned path exists.
          strFile = Rename(strFile, MMain.Einst.RenameMovie)

          Do
            Threading.Thread.Sleep(25)
          Loop While Not IO.File.Exists(strFile)


          strPath = IO.Path.GetDirectoryName(strFile)
          ' The .nfo is looked up again under the video's new base name with the old extension,
          ' and it is added to the tag's file list when present.
          strNFO = System.IO.Path.Combine(strPath, System.IO.Path.GetFileNameWithoutExtension(strFile) & System.IO.Path.GetExtension(strNFO))
          If IO.File.Exists(strNFO) Then TagToSet.Files_Movie.Add(strNFO)

          ' Each collected file keeps its name but is re-pointed to the new folder; chapters.txt
          ' is re-pointed the same way.
          For i As Integer = 0 To TagToSet.Files_Movie.Count - 1
            TagToSet.Files_Movie(i) = IO.Path.Combine(strPath, IO.Path.GetFileName(TagToSet.Files_Movie(i)))
          Next
          If Not TagToSet.File_Movie_Chapter = "" Then TagToSet.File_Movie_Chapter = IO.Path.Combine(strPath, "chapters.txt")


          SetTag_File(strFile, TagToSet)

          ' After tagging, the temporary chapters.txt and small_cover.jpg are deleted. cover.jpg
          ' is deleted too unless it is the configured cover name. cover_org.jpg then replaces the
          ' file named by FileCover.
          If Not TagToSet.File_Movie_Chapter = "" Then DeleteFile(IO.Path.Combine(strPath, "chapters.txt"))
          If Not MMain.Einst.FileCover.ToLower = "cover.jpg" Then DeleteFile(IO.Path.Combine(strPath, "cover.jpg"))
          DeleteFile(IO.Path.Combine(strPath, "small_cover.jpg"))

          If IO.File.Exists(IO.Path.Combine(strPath, "cover_org.jpg")) Then
            Dim tmp As String = IO.Path.Combine(strPath, System.IO.Path.GetFileName(MMain.Einst.FileCover))
            If IO.File.Exists(tmp) Then IO.File.Delete(tmp)
            IO.File.Move(IO.Path.Combine(strPath, "cover_org.jpg"), tmp)
          End If
          Exit For
        Next
      End If

      ' Progress is the share of files done, e.g. 4 files give 25, 50, 75 and 100, and it advances
      ' even when no result was found.
      MMain.Stat.Percent = 100 / strMovies.Length * intCount
      intCount += 1
    Next

  End Sub


  ''' <summary>
  ''' Splits a file path into search parts. For example, "The.Matrix.1999 [Extended].mkv" gives
  ''' Extrainfos "Extended", Name "The Matrix" and Year 1999 when no ignore string matches. Year
  ''' stays 0 when none is found.
  ''' </summary>
  Private Function SplitMovieName(strFilm As String) As cSplitMovie
    strFilm = IO.Path.GetFileNameWithoutExtension(strFilm)
	Dim Result As New cSplitMovie
    ' find computer sculty edition
    Result.Extrainfos = GetParts(strFilm, "[", "]")
    strFilm = RemoveParts(strFilm, "[", "]")
    Result.Year = 0
    Result.Name = strFilm
    ' build name ignore strings
    For Each igns As String In MMain.Einst.FileIgnoreStrings.Split("|")
      Result.Name = Regex.Replace(Result.Name, igns, "", RegexOptions.IgnoreCase)
    Next
    Result.Name = Result.Name.Replace(".", " ").Trim

    ' find Year with brackets
    If strFilm.EndsWith(")") AndAlso (strFilm.LastIndexOf("(", StringComparison.OrdinalIgnoreCase) + 6 = strFilm.Length) Then
      ' year found
      Result.Year = strFilm.Substring(strFilm.LastIndexOf("(", StringComparison.OrdinalIgnoreCase) + 1, 4)
      ' The bracket test runs on strFilm, where "(" must sit six characters from the end, e.g.
      ' "Heat (1995)" has length 11 and "(" at 5. The name is then cut at its own last "(".
      If Result.Year > 0 Then
        Result.Name = Result.Name.Substring(0, Result.Name.LastIndexOf("(", StringComparison.OrdinalIgnoreCase)).Trim
      Else
        Result.Year = 0
      End If
    End If
    ' find year whitout brackets

    If Result.Name.LastIndexOf(" ") > -1 Then
      ' A last word that is a number above 1900 and at most next year is also taken as the year
      ' and removed, e.g. "Heat 1995" gives 1995 and "Heat". It overrides a bracketed year found
      ' above.
      Dim possibleYear As String = Result.Name.Substring(Result.Name.LastIndexOf(" ") + 1).Trim
      If IsNumeric(possibleYear) Then
        If CInt(possibleYear) > 1900 Then
          If CInt(possibleYear) < Now.Year + 2 Then
            Result.Year = CInt(possibleYear)
            Result.Name = Result.Name.Substring(0, Result.Name.LastIndexOf(" "))
          End If
        End If
      End If
    End If

    ' find prependet Name
    Result.Name = RemoveParts(Result.Name, "(", ")")

    Return Result
	End Function


    ''' <summary>
    ''' Removes every piece that starts with a space plus strStart and runs to the next strEnde,
    ''' trimming after each cut, e.g. "Heat [Cut] [HD]" becomes "Heat". It stops at the first
    ''' strStart that has no strEnde after it.
    ''' </summary>
    Private Function RemoveParts(strContent As String, strStart As String, strEnde As String) As String
        Dim tmp As String = strContent

        Do While True

            Dim intAnf As Integer = tmp.IndexOf(" " & strStart, StringComparison.OrdinalIgnoreCase)
            If intAnf = -1 Then Exit Do
            Dim intEnde As Integer = tmp.IndexOf(strEnde, intAnf, StringComparison.OrdinalIgnoreCase)
            If intEnde = -1 Then Exit Do

            tmp = tmp.Substring(0, intAnf) & tmp.Substring(intEnde + 1)
            tmp = tmp.Trim
        Loop

        Return tmp
    End Function


    ''' <summary>
    ''' Returns the trimmed text of the first space-prefixed group only, skipping the space and the
    ''' opening mark through intAnf + 2, e.g. "Heat [Extended]" gives "Extended". It returns "" when
    ''' either mark is missing.
    ''' </summary>
    Private Function GetParts(strContent As String, strStart As String, strEnde As String) As String
        Dim intAnf As Integer = strContent.IndexOf(" " & strStart, StringComparison.OrdinalIgnoreCase)
        If intAnf = -1 Then Return ""

        Dim intEnde As Integer = strContent.IndexOf(strEnde, intAnf, StringComparison.OrdinalIgnoreCase)

        If intEnde = -1 Then Return ""

        Return strContent.Substring(intAnf + 2, intEnde - intAnf - 2).Trim
    End Function


    End Module
