''' <summary>
''' Builds Matroska tag data and embeds it, with images and NFO files, into MKV files through the
''' MKVToolNix command-line tools. Generate_MKVTag gathers a folder's image files and makes resized
''' cover copies; SetMKVTag turns one NFO into a Tag XML fragment for a given target level.
''' SetMKVTagFile wraps the fragments from a cMKVTag in a Tags document and writes it as a temporary
''' XML file. It then runs mkvpropedit twice, first deleting the attachments that SetMKVTag_Identify
''' found through mkvmerge, then adding files, chapters and global tags. Progress goes through the
''' shared Stat object, and options come from Einst.
''' </summary>
Module mTagging
    Enum eType
        Movies = 0
        Season = 1
        Episode = 2
    End Enum
    ''' <summary>
    ''' The numbers are Matroska TargetTypeValue levels, written unchanged into the Targets element,
    ''' so 50 marks an episode or movie and 70 a whole collection.
    ''' </summary>
    Enum eTarget_types
        COLLECTION = 70
        SEASON_SEQUEL_VOLUME = 60
        MOVIE_EPISODE_CONCERT = 50
        PART_SESSION = 40
        CHAPTER = 30
        SCENE = 20
        SHOT = 10
    End Enum

    ''' <summary>
    ''' Set to True while SetMKVTag builds a tag and back to False just before it returns.
    ''' </summary>
    Public bolSetMKVTag As Boolean = False
    Enum eSegment
        TITLE = 0
        TVDB = 1
        DATE_RELEASED = 2
        NETWORK = 3
        LAW_RATING = 4
        SUMMARY = 5
        TMDB = 6
        PART_NUMBER = 7
        IMDB = 8
    End Enum

    ''' <summary>
    ''' Returns full paths of the cover set and of every existing image named after a cMedia_Images
    ''' property; entries may name files that do not exist, so callers must check before use.
    ''' </summary>
    Public Function Generate_MKVTag(ByVal strFolder As String, Optional isMovie As Boolean = False) As List(Of String)
        Generate_MKVTag = New List(Of String)
        Dim strCover As String = IO.Path.Combine(strFolder, Einst.FileCover)
        Dim strCoverT As String = IO.Path.Combine(strFolder, "cover.jpg")
        ' Movies take the configured cover name; any other media uses poster.jpg as the source
        ' cover.
        If isMovie = False Then strCover = IO.Path.Combine(strFolder, "poster.jpg")
        ' Opening the file as a Bitmap checks that it decodes; if it does not, the file is deleted
        ' so the steps below skip it.
        Try
            If IO.File.Exists(strCover) = True Then
                Using newImg = New Bitmap(strCover)
                End Using
            End If
        Catch ex As Exception
            IO.File.Delete(strCover)
        End Try
        If IO.File.Exists(strCover) = True Then
            ' The untouched source is kept as cover_org.jpg only while no cover.jpg exists yet,
            ' because the next line overwrites cover.jpg with a resized copy.
            If IO.File.Exists(strCoverT) = False Then
                IO.File.Copy(strCover, strCoverT.Replace("cover.", "cover_org."), True)
            End If
            ' Two JPEGs are written at the configured quality, widths 600 and 120, with 0 passed
            ' as the height.
            SaveJpgWithCompressionSetting(ResizeImage(New Bitmap(strCover), New Size(600, 0)), IO.Path.Combine(strFolder, "cover.jpg"), Einst.ImageResizeQuality)
            SaveJpgWithCompressionSetting(ResizeImage(New Bitmap(strCover), New Size(120, 0)), IO.Path.Combine(strFolder, "small_cover.jpg"), Einst.ImageResizeQuality)
            Generate_MKVTag.Add(IO.Path.Combine(strFolder, "cover.jpg"))
            Generate_MKVTag.Add(IO.Path.Combine(strFolder, "small_cover.jpg"))
            ' cover_org.jpg is listed even when no copy was made this time; SetMKVTagFile drops
            ' paths whose file is missing.
            Generate_MKVTag.Add(IO.Path.Combine(strFolder, "cover_org.jpg"))
        End If
        ' Each property name, lower-cased, is taken as a base file name; three names are mapped to
        ' configured files. For example "fanart" with FileBackdrop "backdrop.jpg" checks
        ' backdrop.jpg and then backdrop.png, and both are listed if both exist.
        For Each pi In GetType(cMedia_Images).GetProperties
            Dim s As String = pi.Name.ToLower
            Select Case pi.Name.ToLower
                Case "fanart"
                    s = IO.Path.GetFileNameWithoutExtension(Einst.FileBackdrop)
                Case "movieset_poster"
                    s = IO.Path.GetFileNameWithoutExtension(Einst.FileMovieSetPoster)
                Case "movieset_fanart"
                    s = IO.Path.GetFileNameWithoutExtension(Einst.FileMovieSetFanart)
            End Select
            If IO.File.Exists(IO.Path.Combine(strFolder, s & ".jpg")) = True Then
                Generate_MKVTag.Add(IO.Path.Combine(strFolder, s & ".jpg"))
            End If
            If IO.File.Exists(IO.Path.Combine(strFolder, s & ".png")) = True Then
                Generate_MKVTag.Add(IO.Path.Combine(strFolder, s & ".png"))
            End If
        Next
        Return Generate_MKVTag
    End Function
    ''' <summary>
    ''' Returns the Tag element as an XML string with no declaration; SetMKVTagFile puts fragments
    ''' like this inside a Tags root.
    ''' </summary>
    Public Function SetMKVTag(ByVal nfoFile As String, ByVal Collection_Summary As String, ByVal Premiered As String, ByVal typ As eType, ByVal TT As eTarget_types) As String
        Dim docNFO As New Xml.XmlDocument
        docNFO.Load(nfoFile)
        Dim xmlNFO_Node As System.Xml.XmlNode = Nothing
        bolSetMKVTag = True
        Dim docTAG As New Xml.XmlDocument
        Dim addMKVToXMLElement As Xml.XmlElement = docTAG.CreateElement("Tag")
        Dim addToXMLElement As Xml.XmlElement = docTAG.CreateElement("Targets")
        docTAG.AppendChild(addMKVToXMLElement)
        addMKVToXMLElement.AppendChild(addToXMLElement)

        xmlElement(addToXMLElement, "TargetTypeValue", CInt(TT).ToString)
        ' Only episode-level tags on episodes get a ChapterUID. Rnd gives a value from 0 up to
        ' just under 1, so CInt of 65535 times that lies between 0 and 65535.
        If TT = eTarget_types.MOVIE_EPISODE_CONCERT And typ = eType.Episode Then
            Randomize()
            xmlElement(addToXMLElement, "ChapterUID", CInt(65535 * Rnd()).ToString)
        End If
        ' Target types other than the three below produce a Tag holding only its Targets element.
        Select Case TT
            ' The season level takes its number from the episode NFO's season field.
            Case eTarget_types.SEASON_SEQUEL_VOLUME
                xmlNFO_Node = docNFO.SelectSingleNode("episodedetails")
                CreateSimpleElement(addMKVToXMLElement, "PART_NUMBER", Node2Text(xmlNFO_Node, "season"))
            ' Show-wide values are read from the episode NFO; the release date comes from the
            ' caller, and the summary is written only when the TaggingCollection_Summary setting
            ' is on.
            Case eTarget_types.COLLECTION
                xmlNFO_Node = docNFO.SelectSingleNode("episodedetails")
                CreateSimpleElement(addMKVToXMLElement, "TITLE", Node2Text(xmlNFO_Node, "showtitle"))
                CreateSimpleElement(addMKVToXMLElement, "TVDB", Node2Text(xmlNFO_Node, "tvdbid"))
                CreateSimpleElement(addMKVToXMLElement, "DATE_RELEASED", Premiered)
                CreateSimpleElement(addMKVToXMLElement, "NETWORK", Node2Text(xmlNFO_Node, "studio"))
                CreateSimpleElement(addMKVToXMLElement, "LAW_RATING", Node2Text(xmlNFO_Node, "mpaa"))
                If Einst.TaggingCollection_Summary = True Then
                    CreateSimpleElement(addMKVToXMLElement, "SUMMARY", Collection_Summary)
                End If
            ' Episodes read the episodedetails root and take their date from the caller; movies
            ' read the movie root and take the date from its aired field.
            Case eTarget_types.MOVIE_EPISODE_CONCERT
                If typ = eType.Episode Then
                    xmlNFO_Node = docNFO.SelectSingleNode("episodedetails")
                    CreateSimpleElement(addMKVToXMLElement, "PART_NUMBER", Node2Text(xmlNFO_Node, "episode"))
                    CreateSimpleElement(addMKVToXMLElement, "SUMMARY", Node2Text(xmlNFO_Node, "plot"))
                    CreateSimpleElement(addMKVToXMLElement, "DATE_RELEASED", Premiered)
                Else
                    xmlNFO_Node = docNFO.SelectSingleNode("movie")
                    CreateSimpleElement(addMKVToXMLElement, "SUMMARY", Node2Text(xmlNFO_Node, "plot"))
                    CreateSimpleElement(addMKVToXMLElement, "DATE_RELEASED", Node2Text(xmlNFO_Node, "aired"))
                End If
                ' These four fields are read from whichever root node the branch above selected.
                CreateSimpleElement(addMKVToXMLElement, "TITLE", Node2Text(xmlNFO_Node, "title"))
                CreateSimpleElement(addMKVToXMLElement, "IMDB", Node2Text(xmlNFO_Node, "imdbid"))
                CreateSimpleElement(addMKVToXMLElement, "TMDB", Node2Text(xmlNFO_Node, "tmdbid"))
                CreateSimpleElement(addMKVToXMLElement, "LAW_RATING", Node2Text(xmlNFO_Node, "mpaa"))

        End Select
        bolSetMKVTag = False
        Return docTAG.InnerXml
    End Function
    ''' <summary>
    ''' Appends a Simple element holding Name, String, TagLanguage "und" (the ISO 639 code for an
    ''' undetermined language) and DefaultLanguage 1. Each node is created through the target's
    ''' OwnerDocument because AppendChild rejects nodes from another document.
    ''' </summary>
    Private Sub CreateSimpleElement(ByRef AddtoXMLElement As Xml.XmlElement, ByVal strName As String, ByVal strString As String)
        Dim addMKVToXMLElement As Xml.XmlElement = AddtoXMLElement.OwnerDocument.CreateElement("Simple")
        AddtoXMLElement.AppendChild(addMKVToXMLElement)

        Dim addToXMLElement1 As Xml.XmlElement = AddtoXMLElement.OwnerDocument.CreateElement("Name")
        Dim addToXMLTextNode As Xml.XmlText = AddtoXMLElement.OwnerDocument.CreateTextNode(strName)
        Dim addToXMLElement2 As Xml.XmlElement = AddtoXMLElement.OwnerDocument.CreateElement("String")
        Dim addToXMLTextNode2 As Xml.XmlText = AddtoXMLElement.OwnerDocument.CreateTextNode(strString)
        Dim addToXMLElementTagLanguage As Xml.XmlElement = AddtoXMLElement.OwnerDocument.CreateElement("TagLanguage")
        Dim addToXMLElementTagLanguageText As Xml.XmlText = AddtoXMLElement.OwnerDocument.CreateTextNode("und")
        Dim addToXMLElementTagDefaultLanguage As Xml.XmlElement = AddtoXMLElement.OwnerDocument.CreateElement("DefaultLanguage")
        Dim addToXMLElementTagDefaultLanguageText As Xml.XmlText = AddtoXMLElement.OwnerDocument.CreateTextNode("1")

        addMKVToXMLElement.AppendChild(addToXMLElement1)
        addToXMLElement1.AppendChild(addToXMLTextNode)
        addMKVToXMLElement.AppendChild(addToXMLElement2)
        addToXMLElement2.AppendChild(addToXMLTextNode2)
        addMKVToXMLElement.AppendChild(addToXMLElementTagLanguage)
        addToXMLElementTagLanguage.AppendChild(addToXMLElementTagLanguageText)
        addMKVToXMLElement.AppendChild(addToXMLElementTagDefaultLanguage)
        addToXMLElementTagDefaultLanguage.AppendChild(addToXMLElementTagDefaultLanguageText)
    End Sub
    ''' <summary>
    ''' Appends one child element holding plain text, used for the Targets entries.
    ''' </summary>
    Private Sub xmlElement(ByRef AddtoXMLElement As Xml.XmlElement, ByVal strTag As String, ByVal strValue As String)
        Dim addTOXMLElement1 As Xml.XmlElement = AddtoXMLElement.OwnerDocument.CreateElement(strTag)
        Dim addTOXMLTextNode As Xml.XmlText = AddtoXMLElement.OwnerDocument.CreateTextNode(strValue)
        AddtoXMLElement.AppendChild(addTOXMLElement1)
        addTOXMLElement1.AppendChild(addTOXMLTextNode)
    End Sub
    ''' <summary>
    ''' Only .mkv and .mk3d files are handled; other extensions are ignored without notice. Tags
    ''' must be a cMKVTag at run time for the call to work.
    ''' </summary>
    Public Sub SetTag_File(ByVal strFile As String, ByVal Tags As Object)
        'TAG direkt in Mediendateien einbetten
        Select Case IO.Path.GetExtension(strFile).ToLower
            Case ".mkv", ".mk3d"
                SetMKVTagFile(strFile, Tags)
        End Select
    End Sub
    Public Sub SetMKVTagFile(ByVal strMKVFile As String, ByVal MKVTag As cMKVTag)
        ' Nothing happens unless mkvpropedit exists in the configured MKVToolNix folder.
        If IO.File.Exists(IO.Path.Combine(Einst.MKVToolNixPath, "MKVPropEdit.exe")) = True Then
            Dim old_Typ As String = Stat.Typ
            Stat.Typ = "TAGGING"
            ' Existing attachments are listed before any edit so their IDs match the file as it is
            ' now.
            Dim ex_Attachment As List(Of String) = SetMKVTag_Identify(strMKVFile)
            'Create Date's bewahren
            Dim FileCreationTime As Date = IO.File.GetCreationTime(strMKVFile)
            Dim FileLastAccessTime As Date = IO.File.GetLastAccessTime(strMKVFile)
            Dim FileLastWriteTime As Date = IO.File.GetLastWriteTime(strMKVFile)
            'XML erstellen
            Dim src As String = ""
            ' Season and episode fragments are used only as a pair; a movie fragment, if set,
            ' replaces them.
            If MKVTag.Season <> "" AndAlso MKVTag.Episode <> "" Then src = MKVTag.Season & vbCrLf & MKVTag.Episode
            If MKVTag.Movie <> "" Then src = MKVTag.Movie
            If src <> "" Then
                src = "<?xml version=""1.0""?>" & vbCrLf &
                "<!-- <!DOCTYPE Tags SYSTEM ""matroskatags.dtd""> -->" & vbCrLf &
                "<Tags>" & vbCrLf &
                src & "</Tags>"
                ' Drops the last three characters and appends xml, so "a.mkv" becomes "a.xml" and
                ' "a.mk3d" becomes "a.mxml".
                Dim strNewXML = strMKVFile.Substring(0, strMKVFile.Length - 3) & "xml"
                My.Computer.FileSystem.WriteAllText(strNewXML, src, False, System.Text.Encoding.UTF8)
                ' The path is quoted so that spaces in it stay part of one argument.
                Dim tmp_newFile As String = """" & strMKVFile & """"
                'alte Attachments löschen
                If ex_Attachment.Count > 0 Then
                    Stat.ToDo = "REMOVE IMAGES & NFO"
                    Status("Remove MKV-Tags...", True)
                    ' mkvpropedit numbers attachments from 1, so list entry i is deleted as
                    ' attachment i + 1. Entries look like "\cover.jpg|12345" and are chosen by the
                    ' extension text they contain.
                    For i As Integer = 0 To ex_Attachment.Count - 1
                        If Einst.TaggingSaveNFO = True Then
                            If ex_Attachment(i).Contains(".nfo") = True Then tmp_newFile &= " --delete-attachment " & CStr(i + 1)
                        End If
                        If Einst.TaggingSaveImages = True Then
                            If ex_Attachment(i).Contains(".png") = True Then tmp_newFile &= " --delete-attachment " & CStr(i + 1)
                            If ex_Attachment(i).Contains(".jpg") = True Then tmp_newFile &= " --delete-attachment " & CStr(i + 1)
                            If ex_Attachment(i).Contains(".jpeg") = True Then tmp_newFile &= " --delete-attachment " & CStr(i + 1)
                        End If
                    Next
                    ' Deletions run in their own mkvpropedit call before anything is added.
                    SetMKVTag_Process(IO.Path.Combine(Einst.MKVToolNixPath, "MKVPropEdit.exe"), tmp_newFile)
                End If
                'neue Attachments hinzufügen
                tmp_newFile = """" & strMKVFile & """"
                ' Season files need only the images switch and an existing file; their extension
                ' is not checked.
                If MKVTag.Files_Season.Count > 0 Then
                    For Each ff In MKVTag.Files_Season
                        If Einst.TaggingSaveImages = True AndAlso IO.File.Exists(ff) = True Then
                            tmp_newFile &= " --add-attachment """ & ff & """"
                        End If
                    Next
                End If
                ' Episode and movie files are sorted by extension into NFO and image groups; any
                ' other extension is skipped.
                If MKVTag.Files_Episode.Count > 0 Then
                    For Each ff In MKVTag.Files_Episode
                        Select Case IO.Path.GetExtension(ff).ToLower
                            Case ".nfo"
                                If Einst.TaggingSaveNFO = True AndAlso IO.File.Exists(ff) = True Then
                                    tmp_newFile &= " --add-attachment """ & ff & """"
                                End If
                            Case ".png", ".jpg", ".jpeg"
                                If Einst.TaggingSaveImages = True AndAlso IO.File.Exists(ff) = True Then
                                    tmp_newFile &= " --add-attachment """ & ff & """"
                                End If
                        End Select
                    Next
                End If
                If MKVTag.Files_Movie.Count > 0 Then
                    For Each ff In MKVTag.Files_Movie
                        Select Case IO.Path.GetExtension(ff).ToLower
                            Case ".nfo"
                                If Einst.TaggingSaveNFO = True AndAlso IO.File.Exists(ff) = True Then
                                    tmp_newFile &= " --add-attachment """ & ff & """"
                                End If
                            Case ".png", ".jpg", ".jpeg"
                                If Einst.TaggingSaveImages = True AndAlso IO.File.Exists(ff) = True Then
                                    tmp_newFile &= " --add-attachment """ & ff & """"
                                End If
                        End Select
                    Next
                End If
                ' A Nothing chapter path compares equal to "" in VB, so it is skipped as well.
                If MKVTag.File_Movie_Chapter <> "" AndAlso IO.File.Exists(MKVTag.File_Movie_Chapter) = True Then
                    tmp_newFile &= " --chapters """ & MKVTag.File_Movie_Chapter & """"
                End If
                ' The tag XML is applied as global tags only when that switch is on; the file is
                ' deleted afterwards in either case.
                If Einst.TaggingSaveTAG = True Then tmp_newFile &= " --tags global:""" & strNewXML & """"
                Stat.ToDo = "WRITE IMAGES & NFO"
                SetMKVTag_Process(IO.Path.Combine(Einst.MKVToolNixPath, "MKVPropEdit.exe"), tmp_newFile)
                ' After a short pause the saved times are written back; any error in doing so is
                ' ignored.
                If Einst.TaggingKeepFileDate = True Then
                    Threading.Thread.Sleep(100)
                    Try
                        IO.File.SetCreationTime(strMKVFile, FileCreationTime)
                        IO.File.SetLastAccessTime(strMKVFile, FileLastAccessTime)
                        IO.File.SetLastWriteTime(strMKVFile, FileLastWriteTime)
                    Catch ex As Exception
                    End Try
                End If
                IO.File.Delete(strNewXML)
            End If
            ' Restores the status type saved on entry, even when no tag fragment was present.
            Stat.Typ = old_Typ
        End If
    End Sub

    ''' <summary>
    ''' Runs a tool hidden with both output streams redirected and read asynchronously so their
    ''' buffers are drained while it runs. It then blocks until exit, waits the configured
    ''' milliseconds and pumps UI messages.
    ''' </summary>
    Private Sub SetMKVTag_Process(ByVal strFilename As String, ByVal strAttachment As String)
        Dim toolProcess As New Process
        With toolProcess.StartInfo
            .UseShellExecute = False
            .RedirectStandardOutput = True
            .RedirectStandardError = True
            .FileName = strFilename
            .Arguments = strAttachment
            .CreateNoWindow = True
            .WindowStyle = ProcessWindowStyle.Hidden
        End With
        toolProcess.Start()
        ' The handlers must be attached before BeginOutputReadLine and BeginErrorReadLine start
        ' raising events.
        AddHandler toolProcess.ErrorDataReceived, AddressOf TrueImageStdOutputHandler
        AddHandler toolProcess.OutputDataReceived, AddressOf TrueImageStdOutputHandler
        toolProcess.BeginOutputReadLine()
        toolProcess.BeginErrorReadLine()
        toolProcess.WaitForExit()
        If toolProcess.HasExited = True Then
            toolProcess.CancelErrorRead()
            toolProcess.CancelOutputRead()
            toolProcess.Close()
        End If
        Threading.Thread.Sleep(Einst.TaggingWaitAfterTag_MS)
        Application.DoEvents()
    End Sub
    ''' <summary>
    ''' Discards the tool's output lines and only lets the UI process pending messages.
    ''' </summary>
    Private Sub TrueImageStdOutputHandler(ByVal sender As Object, ByVal e As System.Diagnostics.DataReceivedEventArgs)
        Application.DoEvents()
    End Sub
    ''' <summary>
    ''' Returns an empty list for anything but .mkv and .mk3d, when MKVmerge.exe is missing, or when
    ''' it fails to start.
    ''' </summary>
    Public Function SetMKVTag_Identify(ByVal strMKVFile As String) As List(Of String)
        SetMKVTag_Identify = New List(Of String)
        Dim tmp_extension As String = IO.Path.GetExtension(strMKVFile).ToLower
        If tmp_extension <> ".mkv" AndAlso tmp_extension <> ".mk3d" Then Exit Function
        If IO.File.Exists(IO.Path.Combine(Einst.MKVToolNixPath, "MKVmerge.exe")) = True Then
            Dim toolProcess As New Process
            toolProcess.StartInfo.UseShellExecute = False
            toolProcess.StartInfo.RedirectStandardOutput = True
            toolProcess.StartInfo.RedirectStandardError = True
            toolProcess.StartInfo.StandardOutputEncoding = System.Text.Encoding.UTF8
            toolProcess.StartInfo.StandardErrorEncoding = System.Text.Encoding.UTF8
            toolProcess.StartInfo.CreateNoWindow = True
            toolProcess.StartInfo.FileName = IO.Path.Combine(Einst.MKVToolNixPath, "MKVmerge.exe")
            ' The UI language is forced to English because the lines are matched against fixed
            ' English phrases below.
            toolProcess.StartInfo.Arguments = "--identify --ui-language en """ & strMKVFile & """"
            Try
                toolProcess.Start()
            Catch ex As Exception
                Exit Function
            End Try
            ' All output is read before WaitForExit, then carriage returns are removed and text is
            ' lower-cased before splitting on line feeds; this also lower-cases file names.
            Dim outputLines As String() = toolProcess.StandardOutput.ReadToEnd().Replace(vbCr, "").ToLower.Split(Chr(10))
            For i As Integer = 0 To outputLines.Length - 1
                Dim strLine As String = outputLines(i)
                Select Case True
                    Case strLine.ToLower.StartsWith("attachment id")
                        Dim tmp_size As Integer = 0
                        ' 7 is the length of ", size " and 13 of ", file name '". A line such as
                        ' "attachment id 1: type 'image/jpeg', size 12345 bytes, file name
                        ' 'cover.jpg'" gives size 12345 and name cover.jpg, stored as
                        ' "\cover.jpg|12345".
                        strLine = strLine.Substring(strLine.IndexOf(", size ") + 7)
                        tmp_size = CInt(strLine.Substring(0, strLine.IndexOf(" ")).Trim)
                        strLine = strLine.Substring(strLine.IndexOf(", file name '") + 13)
                        strLine = strLine.Substring(0, strLine.IndexOf("'"))
                        SetMKVTag_Identify.Add("\" & strLine & "|" & tmp_size.ToString)
                    ' Global tag lines are kept whole, lower-cased.
                    Case strLine.ToLower.StartsWith("global tags")
                        SetMKVTag_Identify.Add(strLine)
                End Select
            Next
            toolProcess.WaitForExit()
            toolProcess.Close()
        End If
    End Function

End Module

#Region "XML"
''' <summary>
''' SetMKVTagFile input: Season, Episode and Movie hold Tag XML fragments, and the lists hold files
''' to attach.
''' </summary>
Class cMKVTag
    Public Property Episode As String
    Public Property Season As String
    Public Property Movie As String

    ''' <summary>
    ''' The lists start empty, so the Count checks in SetMKVTagFile never meet Nothing.
    ''' </summary>
    Public Property Files_Season As New List(Of String)
    Public Property Files_Episode As New List(Of String)
    Public Property Files_Movie As New List(Of String)
    Public Property File_Movie_Chapter As String
End Class
#End Region
