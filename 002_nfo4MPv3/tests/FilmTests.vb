''' <summary>
''' End-to-end checks of film mode. Each test makes short Matroska files in a fresh temporary folder
''' with ffmpeg and runs a private copy of the program on them, with its web requests sent through
''' the shared local web service on Web.Port. It then inspects the renamed folders, the info files
''' and images, and what mkvmerge and mkvextract report inside the videos. xUnit starts the
''' WebServices fixture once for every class in the "web" collection, so the expected titles and ids
''' here are the answers that one process gives.
''' </summary>
<Collection("web")>
Public Class FilmTests
    ''' <summary>
    ''' xUnit fills this from the collection fixture; only its Port is read, and Run turns it into
    ''' the http_proxy of the started program.
    ''' </summary>
    Private ReadOnly Web As WebServices

    Public Sub New(web As WebServices)
        Me.Web = web
    End Sub

    ''' <summary>
    ''' Three inputs cover a year in brackets, a name that carries an id token and a name with no
    ''' match, all with German asked for.
    ''' </summary>
    <Fact>
    Public Sub FilmsGetFoldersInfoFilesImagesTagsChaptersAndNames()
        Dim dir As String = TempDir()
        ' This video is 40 seconds long with a German and an English audio track, and the info
        ' file is expected to list the languages as de|en; the other inputs are 3 seconds with
        ' English only.
        Video(Path.Combine(dir, "Star Quest (2010).mkv"), 40, "ger", "eng")
        Video(Path.Combine(dir, "The Silent Harbor tt0100102.mkv"), 3, "eng")
        Video(Path.Combine(dir, "Unknown Film 1999.mkv"), 3, "eng")
        ' Install("de") rewrites the Language element of the copied settings, which is why the
        ' folder and titles expected below are German.
        Run(Install("de"), "--type:movies ""--folder:" & dir & """", Web.Port)

        ' The video is moved into a new folder named after the German title found, not after the
        ' input name "Star Quest".
        Dim film As String = Path.Combine(dir, "Sternenreise (2010)")
        Dim nfo As String = File.ReadAllText(Path.Combine(film, "Sternenreise (2010).nfo"))
        ' Each fragment is a substring match, so the plot is checked by its opening words only and
        ' other fields may surround these.
        For Each expected In {"<title>Sternenreise</title>", "<plot>Eine kleine Crew reist", "<year>2010</year>", "<id>tt0100101</id>",
                              "<tmdbid>1001</tmdbid>", "<genre>Science Fiction</genre>", "<studio>Nova Films</studio>", "<country>Canada</country>",
                              "<name>Ada Reyes</name>", "<runtime>1</runtime>", "<language>de|en</language>", "<mpaa>12</mpaa>",
                              "<set>Star Quest Collection</set>", "<chapterid>501</chapterid>"}
            Assert.Contains(expected, nfo)
        Next
        ' The two movieset-* images are expected as well, because the film belongs to a collection
        ' (see the set element above).
        For Each image In {"poster.jpg", "fanart.jpg", "banner.jpg", "thumb.jpg", "clearlogo.png", "clearart.png", "disc.png", "movieset-poster.jpg", "movieset-fanart.jpg"}
            Assert.True(File.Exists(Path.Combine(film, image)), image)
        Next
        ' ffprobe prints "width,height" for the saved fanart; Trim drops the trailing line break
        ' before it is compared with exactly 1280 by 720.
        Assert.Equal("1280,720", Exec("ffprobe", "-v error -show_entries stream=width,height -of csv=p=0 """ & Path.Combine(film, "fanart.jpg") & """").Trim)
        ' These names must not remain as loose files, even though cover.jpg and small_cover.jpg
        ' are found below as attachments inside the video.
        For Each gone In {"cover.jpg", "small_cover.jpg", "cover_org.jpg", "chapters.txt"}
            Assert.False(File.Exists(Path.Combine(film, gone)), gone)
        Next

        Dim mkv As String = Path.Combine(film, "Sternenreise (2010).mkv")
        ' mkvmerge --identify lists each attachment by its quoted file name and mentions global
        ' tags when the file has any, so one output serves all the checks in the loop.
        Dim identified As String = Identify(mkv)
        For Each attachment In {"'cover.jpg'", "'small_cover.jpg'", "'poster.jpg'", "'movieset-poster.jpg'", "'Sternenreise (2010).nfo'", "Global tags"}
            Assert.Contains(attachment, identified)
        Next
        ' "tags -" writes the tag XML to standard output, and the title must appear as a tag's
        ' String value.
        Assert.Contains("<String>Sternenreise</String>", Extract(mkv, "tags -"))
        ' "chapters -s" prints the simple chapter format, so the second chapter's name shows up as
        ' CHAPTER02NAME.
        Assert.Contains("CHAPTER02NAME=Journey", Extract(mkv, "chapters -s"))

        ' The German overview is empty: the English one stands in.
        Assert.Contains("<plot>A fisherman keeps a secret", File.ReadAllText(Path.Combine(dir, "Der stille Hafen (2015)", "Der stille Hafen (2015).nfo")))
        ' A film without a match is moved alone into a folder with the 00-nfo4MPv3- prefix, and
        ' the exact list proves that no info file or image was written beside it.
        Assert.Equal({"Unknown Film 1999.mkv"}, Directory.GetFiles(Path.Combine(dir, "00-nfo4MPv3-Unknown Film 1999")).Select(Function(f) Path.GetFileName(f)))
    End Sub

    ''' <summary>
    ''' Checks how years and bracketed extras in a name are read, how an existing info file is used,
    ''' and when a chapter set is refused.
    ''' </summary>
    <Fact>
    Public Sub NameRulesExistingInfoFileAndChapterLimit()
        Dim dir As String = TempDir()
        Video(Path.Combine(dir, "Star Quest 2014.mkv"), 3, "eng")
        Video(Path.Combine(dir, "Star Quest [Extended] (2010).mkv"), 3, "eng")
        ' German and 1080p follow the title here; the search must still find "Midnight Garden",
        ' and the 40-second length gives the chapter check a runtime to compare.
        Video(Path.Combine(dir, "Midnight Garden German 1080p.mkv"), 40, "eng")
        Video(Path.Combine(dir, "Old", "Old.mkv"), 3, "eng")
        ' The hand-written info file holds an id and a title that differ from the name "Old", so
        ' the results below can only come from that file.
        File.WriteAllText(Path.Combine(dir, "Old", "Old.nfo"), "<?xml version=""1.0""?><movie><id>1003</id><title>Garden Copy</title><year>2018</year></movie>")
        ' The console output is kept to find the status line that names the film being processed.
        Dim output As String = Run(Install(), "--type:movies ""--folder:" & dir & """", Web.Port)

        ' The trailing year picks the later film of two that share the words.
        Assert.True(File.Exists(Path.Combine(dir, "Star Quest Returns (2014)", "Star Quest Returns (2014).nfo")))
        ' The year in brackets is taken, the extras in [ ] stay with the title.
        Assert.Contains("<title>Star Quest [Extended]</title>", File.ReadAllText(Path.Combine(dir, "Star Quest [Extended] (2010)", "Star Quest [Extended] (2010).nfo")))
        ' Ignore strings are cut; its only chapter set is 30 minutes long and is not taken.
        Dim garden As String = Path.Combine(dir, "Midnight Garden (2018)")
        Assert.DoesNotContain("<chapterid>", File.ReadAllText(Path.Combine(garden, "Midnight Garden (2018).nfo")))
        Assert.DoesNotContain("CHAPTER", Extract(Path.Combine(garden, "Midnight Garden (2018).mkv"), "chapters -s"))
        ' The id in the existing info file is used without a search; the file itself stays.
        Assert.Contains("Get Infos: Garden Copy", output)
        ' An artwork file in the renamed folder shows that the image lookup also ran for the film
        ' taken from the info file.
        Assert.True(File.Exists(Path.Combine(dir, "Garden Copy (2018)", "clearlogo.png")))
        Assert.Contains("<title>Garden Copy</title>", File.ReadAllText(Path.Combine(dir, "Garden Copy (2018)", "Garden Copy (2018).nfo")))
    End Sub

    ''' <summary>
    ''' Checks a rename pattern without a folder part, files that travel with the video, a move that
    ''' cannot be done, and tag saving switched off.
    ''' </summary>
    <Fact>
    Public Sub PatternWithoutFolderSideFilesFailedMoveAndTagsSwitchedOff()
        Dim dir As String = TempDir()
        Video(Path.Combine(dir, "Origins", "Star Quest Origins.mkv"), 3, "eng")
        ' The subtitle files share the video's base name plus a language suffix; they must follow
        ' the rename and keep their content.
        File.WriteAllText(Path.Combine(dir, "Origins", "Star Quest Origins.en.srt"), "en")
        File.WriteAllText(Path.Combine(dir, "Origins", "Star Quest Origins.de.srt"), "de")
        Video(Path.Combine(dir, "The.Silent.Harbor.1080p.(2015).mkv"), 3, "eng")
        Dim program As String = Install()
        Dim settings As String = Path.Combine(Path.GetDirectoryName(program), "Einstellungen.xml")
        ' The two edits are plain text replacements in the copied settings: the pattern loses its
        ' "/" folder part and gains {plot}, and TaggingSaveTAG becomes false, so they rely on the
        ' default text being exactly as written here.
        File.WriteAllText(settings, File.ReadAllText(settings).Replace("<RenameMovie>{title} ({year})/{title} ({year})<", "<RenameMovie>{title} - {plot}<").Replace("<TaggingSaveTAG>true<", "<TaggingSaveTAG>false<"))
        Run(program, "--type:movies ""--folder:" & dir & """", Web.Port)

        ' A film of a collection with no release date; the colon of its title is left out of the name.
        Dim origins As String = Path.Combine(dir, "Origins", "Star Quest Origins - The crew meets for the first time")
        ' The collection name ends up as the sort title of this film.
        Assert.Contains("<sorttitle>Star Quest Collection</sorttitle>", File.ReadAllText(origins & ".nfo"))
        Assert.Equal("en", File.ReadAllText(origins & ".en.srt"))
        Assert.Equal("de", File.ReadAllText(origins & ".de.srt"))
        ' The info file is still attached to the video under its new name even with tag saving
        ' off.
        Assert.Contains("first time.nfo'", Identify(origins & ".mkv"))
        ' With TaggingSaveTAG false, the title must not appear in the video's tags.
        Assert.DoesNotContain("Star Quest", Extract(origins & ".mkv", "tags -"))

        ' Dots and ignored words leave the name before the year; the name from the pattern is too
        ' long to move to, so the film is tagged where it is.
        Dim harbor As String = Path.Combine(dir, "00-nfo4MPv3-The.Silent.Harbor.1080p.(2015)", "The.Silent.Harbor.1080p.(2015)")
        ' The title in the info file is the cleaned one, although the files keep their original
        ' dotted name.
        Assert.Contains("<title>The Silent Harbor</title>", File.ReadAllText(harbor & ".nfo"))
        Assert.Contains("'The.Silent.Harbor.1080p.(2015).nfo'", Identify(harbor & ".mkv"))
    End Sub
End Class
