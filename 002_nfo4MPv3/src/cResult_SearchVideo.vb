''' <summary>
''' Holds one search hit: name, alternate name, source database and ID, defaulting to empty or NONE.
''' </summary>
Class cResult_SearchVideo
    Public Property Name() As String = ""

    Public Property OriginalName() As String = ""

    Public Property Database() As eDatabases = eDatabases.NONE

    Public Property ID() As String = ""
End Class
