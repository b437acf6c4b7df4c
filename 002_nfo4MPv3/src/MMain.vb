''' <summary>
''' Start of the program: reads the command line in the "--name:value" manner, loads the settings
''' beside the program and collects the films or series in the given folder.
''' </summary>
Module MMain
    Public Stat As New cStatus
    Public Einst As Einstellungen
    Public doRefresh As New cRefresh
    Public SCli As New cCli

    Private ReadOnly Cli As ObjectModel.ReadOnlyCollection(Of String) = My.Application.CommandLineArgs

    <STAThread>
    Public Sub Main()
        AddHandler AppDomain.CurrentDomain.UnhandledException, AddressOf MError.Fehlerbehandlung
        Console.WriteLine(My.Application.Info.Title & " v" & GetVersion(True))

        GetCli("--type:", SCli.Type)
        GetCli("--folder:", SCli.Folder)
        Dim strRefresh As String = ""
        GetCli("--refresh:", strRefresh)
        doRefresh.Images = {"images", "all"}.Contains(strRefresh.ToLower)
        doRefresh.NFO = {"nfo", "all"}.Contains(strRefresh.ToLower)
        If GetCli("--debug", "") Then SCli.Debug = "debug"

        Dim Reader As New Xml.Serialization.XmlSerializer(GetType(Einstellungen))
        Using file As IO.FileStream = IO.File.OpenRead(IO.Path.Combine(My.Application.Info.DirectoryPath, "Einstellungen.xml"))
            Einst = Reader.Deserialize(file)
        End Using

        Select Case SCli.Type.ToLower
            Case "movies"
                mMovies.CollectMovies(SCli.Folder, Einst.Language)
            Case "series"
                mSeries.CollectSeries(SCli.Folder, Einst.Language)
            Case Else
                Console.WriteLine("Usage: --type:movies|series --folder:<folder> [--refresh:images|nfo|all] [--debug]")
        End Select
    End Sub

    ''' <summary>
    ''' Only the first argument starting with strFind counts, compared without case. A flag such as
    ''' "--debug" returns True with an empty value.
    ''' </summary>
    Private Function GetCli(ByVal strFind As String, ByRef strValue As String) As Boolean
        For Each strArg As String In Cli
            If strArg.ToLower.StartsWith(strFind.ToLower) Then
                strValue = strArg.Substring(strFind.Length).Trim
                Return True
            End If
        Next
        Return False
    End Function

    Public Sub Status(ByVal strText As String, ByVal bolNewLine As Boolean)
        Stat.Text = strText
        If bolNewLine Then
            Console.WriteLine(strText)
        Else
            Console.Write(strText)
        End If
    End Sub

    ''' <summary>
    ''' Saves the answer of strURL in strFile, waiting at most Einst.ImageTimeout ms for it. Returns
    ''' False when the request fails; no file is written then.
    ''' </summary>
    Public Function Download(ByVal strURL As String, ByVal strFile As String) As Boolean
        Try
            Dim request As Net.WebRequest = Net.WebRequest.Create(strURL)
            request.Timeout = Einst.ImageTimeout
            Using response As Net.WebResponse = request.GetResponse, stream As IO.Stream = response.GetResponseStream, file As IO.FileStream = IO.File.Create(strFile)
                stream.CopyTo(file)
            End Using
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns the answer of strURL as text, or "" when the request fails.
    ''' </summary>
    Public Function Download(ByVal strURL As String) As String
        Using webClient As New Net.WebClient With {.Encoding = Text.Encoding.UTF8}
            Try
                Return webClient.DownloadString(strURL)
            Catch ex As Exception
                Return ""
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Deletes the file if it exists; a failure leaves it in place.
    ''' </summary>
    Public Sub DeleteFile(ByVal strFile As String)
        Try
            If IO.File.Exists(strFile) Then IO.File.Delete(strFile)
        Catch ex As Exception
        End Try
    End Sub
End Module

''' <summary>
''' The command line: Type is "movies" or "series", Debug is "" when off.
''' </summary>
Class cCli
    Public Type As String = ""
    Public Folder As String = ""
    Public Debug As String = ""
End Class

Enum eDatabases
    NONE
    TMDB
    TVDB
End Enum

Public Enum eVideo_Mediainfo_Layout
    Half_Top_and_Bottom
    Top_and_Bottom
    Half_Side_by_Side
    Side_by_Side
End Enum
