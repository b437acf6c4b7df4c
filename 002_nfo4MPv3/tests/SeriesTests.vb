''' <summary>
''' Runs series mode over show folders laid out as show/Season n. It checks which file names count
''' as episodes, how episodes are renamed into "Season 01", and what the info files, images and
''' Matroska tags hold. It also covers how a show id is taken from a marker file or an existing
''' tvshow.nfo.
''' </summary>
<Collection("web")>
Public Class SeriesTests
    Private ReadOnly Web As WebServices

    Public Sub New(web As WebServices)
        Me.Web = web
    End Sub

    <Fact>
    Public Sub ShowsFromBothDatabasesGetInfoFilesImagesTagsAndNames()
        Dim dir As String = TempDir()
        ' Five name forms sit in one season: SxxEyy, a double episode, "105" read as season 1
        ' episode 5, and two forms that name no episode.
        Video(Path.Combine(dir, "Harbor Lights", "Season 1", "Harbor Lights S01E02.mkv"), 2, "eng")
        Video(Path.Combine(dir, "Harbor Lights", "Season 1", "Harbor Lights S01E03E04.mkv"), 2, "eng")
        Video(Path.Combine(dir, "Harbor Lights", "Season 1", "Harbor Lights 105.mkv"), 2, "eng")
        Video(Path.Combine(dir, "Harbor Lights", "Season 1", "Harbor Lights 12.mkv"), 2, "eng")
        Video(Path.Combine(dir, "Harbor Lights", "Season 1", "Harbor Lights 2012.mkv"), 2, "eng")
        Video(Path.Combine(dir, "Copper Valley", "Season 1", "Copper Valley S01E01.mkv"), 2, "eng")
        ' This show folder starts with the same words as "Copper Valley", to check that the two
        ' stay apart.
        Video(Path.Combine(dir, "Copper Valley Mine", "Season 1", "Copper Valley Mine S01E02.mkv"), 2, "eng")
        ' A video with no episode number in a folder that is no show.
        Video(Path.Combine(dir, "extras", "Trailer.mkv"), 2, "eng")
        Dim output As String = Run(Install(), "--type:series ""--folder:" & dir & """", Web.Port)
        Assert.Contains("3 found", output)

        ' The "Season 1" folder ends up as "Season 01", and the renamed episodes are found there.
        Dim season As String = Path.Combine(dir, "Harbor Lights", "Season 01")
        ' Every renamed episode must carry its own info file and the season poster as attachments.
        For Each name In {"Harbor Lights S01E02 The Lamp", "Harbor Lights S01E03E04 Fog", "Harbor Lights S01E05 Departure"}
            Assert.True(File.Exists(Path.Combine(season, name & ".nfo")), name)
            Dim identified As String = Identify(Path.Combine(season, name & ".mkv"))
            Assert.Contains("file name '" & name & ".nfo'", identified)
            Assert.Contains("file name 'poster.jpg'", identified)
        Next
        ' The series database adds episode 4 and the DVD numbers; one file holds episodes 3 and 4.
        Dim both As String = File.ReadAllText(Path.Combine(season, "Harbor Lights S01E03E04 Fog.nfo"))
        Assert.Contains("<title>Fog</title>", both)
        Assert.Contains("<title>The Wreck</title>", both)
        ' English is asked for, so the film database's English plot stays.
        Assert.Contains("<plot>A ship is lost in the fog.</plot>", both)
        ' Two digits and a year name no episode; those files keep their names.
        Assert.True(File.Exists(Path.Combine(season, "Harbor Lights 12.mkv")))
        Assert.True(File.Exists(Path.Combine(season, "Harbor Lights 2012.mkv")))
        Assert.Contains("<dvd_episode>5.0</dvd_episode>", both)
        Dim tags As String = Extract(Path.Combine(season, "Harbor Lights S01E03E04 Fog.mkv"), "tags -")
        ' Matroska target levels 70 and 60 are the collection and season levels, so the show's
        ' network and the second episode's title are written at those levels.
        For Each expected In {"<TargetTypeValue>70</TargetTypeValue>", "<TargetTypeValue>60</TargetTypeValue>", "<String>Coast TV</String>", "<String>The Wreck</String>"}
            Assert.Contains(expected, tags)
        Next
        ' Show-level files go into the show folder, and the season poster goes into the season
        ' folder.
        For Each image In {"tvshow.nfo", "poster.jpg", "banner.jpg", "fanart.jpg", "clearlogo.png"}
            Assert.True(File.Exists(Path.Combine(dir, "Harbor Lights", image)), image)
        Next
        Assert.True(File.Exists(Path.Combine(season, "poster.jpg")))

        ' Only the series database finds this one by name.
        Assert.Contains("<plot>Miners in a quiet valley", File.ReadAllText(Path.Combine(dir, "Copper Valley", "tvshow.nfo")))
        Assert.True(File.Exists(Path.Combine(dir, "Copper Valley", "Season 01", "Copper Valley S01E01 The Shaft.mkv")))
        ' A show folder whose name starts with this one's is not part of it, and no show is found for it.
        Assert.Equal({"Copper Valley Mine S01E02.mkv"}, Directory.GetFiles(Path.Combine(dir, "Copper Valley Mine"), "*", SearchOption.AllDirectories).Select(Function(f) Path.GetFileName(f)))
        ' The extras folder is left exactly as it was.
        Assert.Equal({"Trailer.mkv"}, Directory.GetFiles(Path.Combine(dir, "extras")).Select(Function(f) Path.GetFileName(f)))
    End Sub

    ''' <summary>
    ''' The ids come from outside the names: an empty TVDB-3001.txt marker in one show, and a
    ''' tvshow.nfo with a tmdbid and an empty id in the other.
    ''' </summary>
    <Fact>
    Public Sub IdsFromMarkerFileAndInfoFileAndAShowFolderChosenItself()
        Dim dir As String = TempDir()
        Video(Path.Combine(dir, "Lights", "Season 1", "Lights S01E01.mkv"), 2, "eng")
        File.WriteAllText(Path.Combine(dir, "Lights", "TVDB-3001.txt"), "")
        Video(Path.Combine(dir, "Something Else", "Season 1", "Else S01E02.mkv"), 2, "eng")
        File.WriteAllText(Path.Combine(dir, "Something Else", "tvshow.nfo"), "<?xml version=""1.0""?>" & vbLf & "<tvshow><tmdbid>2002</tmdbid><id></id></tvshow>")
        Dim program As String = Install()
        Run(program, "--type:series ""--folder:" & dir & """", Web.Port)

        ' The marker file is deleted once it has been used.
        Assert.False(File.Exists(Path.Combine(dir, "Lights", "TVDB-3001.txt")))
        Assert.True(File.Exists(Path.Combine(dir, "Lights", "Season 01", "Harbor Lights S01E01 Arrival.mkv")))
        ' The episode is named after the show found through the tmdbid, not after "Something Else"
        ' or "Else".
        Assert.True(File.Exists(Path.Combine(dir, "Something Else", "Season 01", "The Copper Vale Chronicles S01E02 Old Lamps.nfo")))

        ' A second run covers only the show folder, with a new episode already in "Season 01"; the
        ' marker is gone, yet the show must still be found as Harbor Lights.
        Video(Path.Combine(dir, "Lights", "Season 01", "Lights S01E02.mkv"), 2, "eng")
        Run(program, "--type:series ""--folder:" & Path.Combine(dir, "Lights") & """", Web.Port)
        Assert.True(File.Exists(Path.Combine(dir, "Lights", "Season 01", "Harbor Lights S01E02 The Lamp.mkv")))
    End Sub
End Class
