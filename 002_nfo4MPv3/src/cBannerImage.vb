''' <summary>
''' Simple data holders for a split movie title with extra info and year, and for a banner image's
''' remote path and language.
''' </summary>
Class cSplitMovie
    Public Property Name() As String

    Public Property Extrainfos() As String

    Public Property Year() As Int32
End Class

Class cBannerImage
    Public Property RemotePath As String

    Public Property Language As String
End Class
