''' <summary>
''' Holds one TV show's name, TMDB and TVDB IDs, folder and language (default "en"), plus the media
''' file paths and candidate show folders that CollectSeries fills and then filters.
''' </summary>
Class cTVSerie
  Public Property Name As String
  Public Property id_TMDB As Integer
  Public Property id_TVDB As Integer
  Public Property Folder As String
  Public Property Language As String

  Public Property loSerien_Dateien As List(Of String)
  Public Property loSerien_Ordner As List(Of String)

  Public Sub New()
    Name = ""
    id_TMDB = 0
    id_TVDB = 0
    Folder = ""
    Language = "en"

    loSerien_Dateien = New List(Of String)
    loSerien_Ordner = New List(Of String)
  End Sub

End Class
