' Stand-in for the artwork service's client library (FanartTv), which no registry here serves:
' only the types and members that nfo4MPv3 calls. Creating a Show or Movie asks the service's v3
' JSON API at API.Server and reads the answer with Newtonsoft.Json; API.ErrorOccurred tells
' whether that failed.
Imports Newtonsoft.Json

Namespace FanartTv
    Public Class API
        Public Shared cKey As String = ""
        Public Shared Server As String = "http://webservice.fanart.tv/v3/"
        ''' <summary>
        ''' With True the system's proxy settings are used, otherwise none.
        ''' </summary>
        Public Shared Proxy As Boolean = True
        Public Shared ErrorOccurred As Boolean

        ''' <summary>
        ''' The answer for the path, or a blank T with ErrorOccurred set when the request fails.
        ''' </summary>
        Friend Shared Function Fetch(Of T As New)(path As String) As T
            Using client As New Net.WebClient With {.Encoding = Text.Encoding.UTF8}
                If Not Proxy Then client.Proxy = Nothing
                Try
                    Dim result As T = JsonConvert.DeserializeObject(Of T)(client.DownloadString(Server & path & "?api_key=" & Uri.EscapeDataString(cKey)))
                    ErrorOccurred = False
                    Return result
                Catch ex As Exception
                    ErrorOccurred = True
                    Return New T
                End Try
            End Using
        End Function
    End Class
End Namespace

Namespace FanartTv.Types
    Public Class TvArt
        Public Property Url As String
        Public Property Lang As String
        Public Property Likes As Integer
    End Class

    Public Class TvImage
        Inherits TvArt
        Public Property Season As String
    End Class

    Public Class MovieArt
        Public Property Url As String
        Public Property Lang As String
        Public Property Likes As Integer
    End Class

    Public Class MovieDisc
        Inherits MovieArt
    End Class
End Namespace

Namespace FanartTv.TV
    Public Class Show
        Public ReadOnly Property List As ShowList

        Public Sub New(idTVDB As String)
            List = API.Fetch(Of ShowList)("tv/" & idTVDB)
        End Sub
    End Class

    Public Class ShowList
        Public Property Clearart As List(Of Types.TvArt)
        Public Property Hdclearart As List(Of Types.TvArt)
        Public Property Clearlogo As List(Of Types.TvArt)
        Public Property Hdtvlogo As List(Of Types.TvArt)
        Public Property Showbackground As List(Of Types.TvImage)
        Public Property Tvbanner As List(Of Types.TvArt)
        Public Property Tvposter As List(Of Types.TvArt)
        Public Property Seasonbanner As List(Of Types.TvImage)
        Public Property Seasonposter As List(Of Types.TvImage)
    End Class
End Namespace

Namespace FanartTv.Movies
    Public Class Movie
        Public ReadOnly Property List As MovieList

        Public Sub New(idIMDB_TMDB As String)
            List = API.Fetch(Of MovieList)("movies/" & idIMDB_TMDB)
        End Sub
    End Class

    Public Class MovieList
        Public Property Hdmovieclearart As List(Of Types.MovieArt)
        Public Property Movieart As List(Of Types.MovieArt)
        Public Property Hdmovielogo As List(Of Types.MovieArt)
        Public Property Movielogo As List(Of Types.MovieArt)
        Public Property Moviedisc As List(Of Types.MovieDisc)
        Public Property Moviebackground As List(Of Types.MovieArt)
        Public Property Moviebanner As List(Of Types.MovieArt)
        Public Property Movieposter As List(Of Types.MovieArt)
        Public Property Moviethumb As List(Of Types.MovieArt)
    End Class
End Namespace
