' Holds the metadata for one video as a tree of plain serializable data classes. A cVideo carries
' titles, identifiers, genre and company lists and its seasons. Each season holds its episodes.
' The video, each season and each episode have their own images and credits objects, and the video
' also has one technical media-info record. The classes have no behaviour: the New initializers
' create every list and nested object along with its owner, so callers can fill them without null
' checks.
Imports System.Xml.Serialization
Imports System.Drawing
Imports TMDbLib
Imports FanartTv
Imports System.Web
Imports TMDbLib.Objects.Search

<Serializable> _
 Public Class cVideo

#Region "Properties"

    Property Collection As String
    Property ExtraInfo As String
    Property SortTitle As String
    Property Name As String
    Property Tagline As String
    Property OriginalName As String
    Property Certification As String
    Property Year As String
    Property Aired As String
    Property Plot As String
    ''' <summary>
    ''' These lists start empty rather than Nothing, so callers can Add to them straight after
    ''' construction.
    ''' </summary>
    Property Genres As New List(Of String)
    Property ProductionCompanies As New List(Of String)
    Property ProductionCountries As New List(Of String)
    Property Seasons As New List(Of cVideo_Season)
    Property Rating As Double
    Property Votes As Integer

    Property Country As String
    Property idIMDB As String
    Property idTVDB As String
    Property idTMDB As String
    Property idChapter As String
    Property idHTPC_TOOLS As String

    Property Status As String
    Property Studio As String
    Property Images As New cMedia_Images
    Property Credits As New cVideo_Credits
    Property MediaInfo As New cVideo_Mediainfo

    ''' <summary>
    ''' These are plain integers that default to 0, and nothing here checks them against the Seasons
    ''' list.
    ''' </summary>
    Property SelectedSeason As Integer
    Property SelectedEpisode As Integer

#End Region        'Properties

End Class

<Serializable> _
 Public Class cMedia_Images

    ''' <summary>
    ''' Every image path defaults to an empty string rather than Nothing, so code reading an unset
    ''' image gets "" and not a null.
    ''' </summary>
    Property Banner As String = ""
    Property Poster As String = ""
    Property Fanart As String = ""
    Property ClearArt As String = ""
    Property ClearLogo As String = ""
    Property Disc As String = ""
    Property Thumb As String = ""

    Property MovieSet_Fanart As String = ""
    Property MovieSet_Poster As String = ""

End Class

<Serializable> _
Public Class cVideo_Season

    ''' <summary>
    ''' Nullable, so an unset id stays Nothing and is not confused with 0, unlike SeasonNumber,
    ''' which defaults to 0.
    ''' </summary>
    Property id As Integer?
    Property SeasonNumber As Integer = 0
    Property SeasonName As String = ""
    Property Plot As String = ""

    Property Episodes As New List(Of cVideo_Season_Episode)

    Property Credits As New cVideo_Credits
    Property Images As New cMedia_Images

End Class

<Serializable> _
Public Class cVideo_Season_Episode

    Property Aired As String
    Property id As Integer?
    Property EpisodeNumber As Integer = 0
    Property EpisodeName As String = ""
    Property Abosulte_Number As Integer = 0
    Property DVD_Season As String = ""
    Property DVD_Episode As String = ""
    Property Plot As String = ""
    Property Images As New cMedia_Images
    Property Credits As New cVideo_Credits

End Class

<Serializable> _
Public Class cVideo_Credits

    Property Cast As New List(Of cVideo_Credits_Cast)
    Property Crew As New List(Of cVideo_Credits_Crew)

End Class

<Serializable> _
Public Class cVideo_Credits_Cast

    Property Name As String
    Property [Character] As String
    Property Thumb As String

End Class

<Serializable> _
Public Class cVideo_Credits_Crew

    Property Name As String
    Property Job As String
    Property Thumb As String

End Class

<Serializable> _
Public Class cVideo_Mediainfo

    Property Runtime As Integer = 0
    Property Language As String = ""
    ''' <summary>
    ''' A Long holds millisecond durations past the Integer limit of 2,147,483,647 ms, which is
    ''' about 24.8 days.
    ''' </summary>
    Property Duration_MS As Long
    Property Duration_Accurate As String = ""
    Property mv3D As Boolean
    Property mvLayout As eVideo_Mediainfo_Layout

    Property Bitrate_All As String = ""
    Property Bitrate_Video As String = ""

End Class
