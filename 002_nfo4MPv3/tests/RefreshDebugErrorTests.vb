''' <summary>
''' Checks the switches around the main pass. --refresh decides whether existing images and the info
''' file are replaced, --debug saves each database answer as XML in the working folder, and an
''' unhandled exception is written to a log, with older logs kept in rotation.
''' </summary>
<Collection("web")>
Public Class RefreshDebugErrorTests
    Private ReadOnly Web As WebServices

    Public Sub New(web As WebServices)
        Me.Web = web
    End Sub

    <Fact>
    Public Sub RefreshReplacesImagesAndRewritesInfoFilesOnlyWhenAsked()
        Dim dir As String = TempDir()
        Video(Path.Combine(dir, "Star Quest (2010).mkv"), 2, "eng")
        Dim program As String = Install()
        Dim args As String = "--type:movies ""--folder:" & dir & """"
        Run(program, args, Web.Port)
        Dim film As String = Path.Combine(dir, "Star Quest (2010)")
        Dim nfo As String = Path.Combine(film, "Star Quest (2010).nfo")
        ' The edited tagline and a three-byte fanart mark the files, so each later run shows
        ' whether it rewrote them.
        File.WriteAllText(nfo, File.ReadAllText(nfo).Replace("<tagline>Beyond the sky</tagline>", "<tagline>edited</tagline>"))
        File.WriteAllText(Path.Combine(film, "fanart.jpg"), "old")

        ' Without --refresh, both edits must survive a second full run.
        Run(program, args, Web.Port)
        Assert.Contains("<tagline>edited</tagline>", File.ReadAllText(nfo))
        Assert.Equal("old", File.ReadAllText(Path.Combine(film, "fanart.jpg")))

        ' "images" fetches the fanart again, since more than 1000 bytes is far beyond the marker,
        ' and leaves the edited info file alone; no temporary *.new file may remain.
        Run(program, args & " --refresh:images", Web.Port)
        Assert.True(New FileInfo(Path.Combine(film, "fanart.jpg")).Length > 1000)
        Assert.Contains("<tagline>edited</tagline>", File.ReadAllText(nfo))
        Assert.Empty(Directory.GetFiles(film, "*.new"))

        ' "nfo" rewrites the info file from the service, which restores the original tagline.
        Run(program, args & " --refresh:nfo", Web.Port)
        Assert.Contains("<tagline>Beyond the sky</tagline>", File.ReadAllText(nfo))
    End Sub

    <Fact>
    Public Sub DebugSavesWhatEachDatabaseReturned()
        Dim dir As String = TempDir(), cwd As String = TempDir()
        Video(Path.Combine(dir, "Harbor Lights", "Season 1", "Harbor Lights S01E01.mkv"), 2, "eng")
        Video(Path.Combine(dir, "Copper Valley", "Season 2", "Copper Valley S02E01.mkv"), 2, "eng")
        ' A separate empty working folder is passed because the debug files are written there,
        ' named by database, language and show.
        Run(Install(), "--type:series --debug ""--folder:" & dir & """", Web.Port, cwd)
        Assert.Contains("<Name>Harbor Lights</Name>", File.ReadAllText(Path.Combine(cwd, "TMDB-EN-Harbor Lights.xml")))
        Assert.Contains("<DVD_Episode>1.0</DVD_Episode>", File.ReadAllText(Path.Combine(cwd, "TMDB-TVDB-Harbor Lights.xml")))
        ' Each season of the series database has its own poster.
        Assert.Contains("seasons/3002-2-poster.jpg", File.ReadAllText(Path.Combine(cwd, "TVDB-EN-Copper Valley.xml")))
    End Sub

    <Fact>
    Public Sub UnhandledExceptionIsLoggedAndFourOlderLogsKept()
        ' Settings that are not XML make the settings read in Main throw before any folder is
        ' touched, so these runs need no web port.
        Dim program As String = Install(settings:="not xml")
        ' Six failing runs write six logs; the check below expects only the newest plus four
        ' numbered older ones to remain.
        For i As Integer = 1 To 6
            Run(program, "--type:movies --folder:" & i)
        Next
        Dim logs As String = Path.Combine(Path.GetDirectoryName(program), "Log")
        Assert.Equal({"nfo4MPv3.Error.1.log", "nfo4MPv3.Error.2.log", "nfo4MPv3.Error.3.log", "nfo4MPv3.Error.4.log", "nfo4MPv3.Error.log"},
                     Directory.GetFiles(logs).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f))
        Assert.Contains("Message:    There is an error in XML document", File.ReadAllText(Path.Combine(logs, "nfo4MPv3.Error.log")))
    End Sub
End Class
