''' <summary>
''' Plain settings object whose public fields hold output file and folder names, renaming patterns,
''' switches for which images to fetch or resize and their target sizes, language-detection word
''' lists, the MKVToolNix folder and tagging options. It has no logic, so any defaults or validation
''' must come from the code that fills it. The tagging module reads fields with these names through
''' Einst: the cover, backdrop and movie-set file names, JPEG quality, tool folder, the save-NFO,
''' save-images, save-tag and keep-file-date switches, the summary switch and the pause after each
''' tool run.
''' </summary>
Public Class Einstellungen
    Public FileBackdrop As String
    Public FileCover As String
    Public FileMovieSetPoster As String
    Public FileMovieSetFanart As String
    Public FileNfo As String
    Public FolderSeason As String
    Public FolderSeasonSpecial As String
    Public FolderIgnore As String
    Public RenameMovie As String
    Public RenameTvShow As String
    Public RenameTvShowEpisodeChar As String
    Public RenameFiles As Boolean
    Public ImageMovieCover As Boolean
    Public ImageMovieThumb As Boolean
    Public ImageMovieBanner As Boolean
    Public ImageMovieBackdrop As Boolean
    Public ImageClearLogo As Boolean
    Public ImageClearArt As Boolean
    Public ImageDisc As Boolean
    Public ImageMovieSetPoster As Boolean
    Public ImageMovieSetFanart As Boolean
    Public ImageTvShowFanart As Boolean
    Public ImageTvShowPoster As Boolean
    Public ImageTvShowBanner As Boolean
    Public ImageTvShowEpisode As Boolean
    Public ImageTvShowSeasonPoster As Boolean
    Public ImageResize As Boolean
    Public ImageResize_Backdrop As Size
    Public ImageResize_Poster As Size
    Public ImageResize_Thumb As Size
    Public ImageTimeout As Integer
    Public LanguageWordsToIdentifyEnglish() As String
    Public LanguageIdentifyMinimumDifferentWords As Integer
    Public SeriesIgnoreEpisodeNames() As String
    Public ImageResizeQuality As Integer
    Public MKVToolNixPath As String
    Public TaggingKeepFileDate As Boolean
    Public TaggingUseSeasonPoster As Boolean
    Public TaggingUseSeasonBanner As Boolean
    Public TaggingSaveImages As Boolean
    Public TaggingSaveNFO As Boolean
    Public TaggingSaveTAG As Boolean
    Public TaggingCollection_Summary As Boolean
    Public TaggingWaitAfterTag_MS As Integer
    Public ChapterGrabChapter As Boolean
    Public ChapterMaxDifferenceSeconds As Integer
    Public FileIgnoreStrings As String
    Public FileExtensions() As String
    Public Download_Images As Boolean
    Public Language As String
End Class
