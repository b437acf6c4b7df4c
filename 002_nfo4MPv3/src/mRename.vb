Imports System.Text.RegularExpressions

Module mRename
  ''' <summary>
  ''' Renames the video and every file sharing its base name after the pattern, filling {column}
  ''' placeholders from the .nfo file. It returns the new video path, or strFile unchanged when
  ''' renaming is off, no .nfo exists, the pattern yields nothing or the video cannot be moved.
  ''' </summary>
  Friend Function Rename(ByVal strFile As String, ByVal strSchema As String) As String

    'Umbenennen nach Schema, falls aktiviert
    Dim strResult As String = strFile
    Dim bol_LogBefore As Boolean = False

    If Not MMain.Einst.RenameFiles Then Return strFile

    Dim strPath As String = IO.Path.GetDirectoryName(strFile)
    ' The info file is looked up with a fixed .nfo extension next to the video.
    Dim strNFO As String = System.IO.Path.Combine(strPath, System.IO.Path.GetFileNameWithoutExtension(strFile) & ".nfo")
    If Not IO.File.Exists(strNFO) Then Return strFile

    Dim ds As System.Data.DataSet = Xml2Ds(My.Computer.FileSystem.ReadAllText(strNFO))
    Dim strFolder As String = ""

    ' Only the first matching table is used, with movie checked before episodedetails.
    Select Case True
      Case DsCheck(ds, "movie", "")
        strFolder = strSchema
        For inti As Integer = 0 To ds.Tables("movie").Columns.Count - 1
          Dim strColumn As String = ds.Tables("movie").Columns.Item(inti).ColumnName
          Dim strValue As String = ds.Tables("movie").Rows(0).Item(strColumn)
          strFolder = Regex.Replace(strFolder, "{" & strColumn & "}", strValue.Replace("$", "$$"), RegexOptions.IgnoreCase)
        Next
        strFolder = CheckFileFolder(strFolder)

      Case DsCheck(ds, "episodedetails", "")

        strFolder = strSchema
        For inti As Integer = 0 To ds.Tables("episodedetails").Columns.Count - 1
          Dim strColumn As String = ds.Tables("episodedetails").Columns.Item(inti).ColumnName
          Dim strValue As String = ""
          If Not IsDBNull(ds.Tables("episodedetails").Rows(0).Item(strColumn)) Then strValue = ds.Tables("episodedetails").Rows(0).Item(strColumn)

          ' Season is padded to two digits, e.g. 3 becomes "03".
          If strColumn.ToLower = "season" Then strValue = Format(CInt(strValue), "00")
          Dim strValFormat As String = "00"

          ' A file holding several episodes gets all numbers joined by the episode character. With
          ' "E" and episodes 1 and 2 this gives "01E02", after the leading character is cut off.
          If strColumn.ToLower = "episode" AndAlso ds.Tables("episodedetails").Rows.Count > 1 Then
            strValue = ""
            For Each row As DataRow In ds.Tables("episodedetails").Rows
              If CStr(row(strColumn)).Length > 2 Then strValFormat = New String("0", CStr(row(strColumn)).Length)
              strValue &= MMain.Einst.RenameTvShowEpisodeChar & Format(CInt(row(strColumn)), strValFormat)
            Next
            strValue = strValue.Substring(1)
          Else
            ' A single episode gets at least two digits and longer numbers keep their width, e.g.
            ' 5 gives "05" and 123 stays "123".
            If strValue.Length > 2 Then strValFormat = New String("0", strValue.Length)
            If strColumn.ToLower = "episode" Then strValue = Format(CInt(strValue), strValFormat)
          End If

          strFolder = Regex.Replace(strFolder, "{" & strColumn & "}", strValue.Replace("$", "$$"), RegexOptions.IgnoreCase)
        Next

        strFolder = Regex.Replace(strFolder, "{Folder_Season}", MMain.Einst.FolderSeason, RegexOptions.IgnoreCase)
        strFolder = CheckFileFolder(strFolder)

    End Select

    If strFolder = "" Then Return strFile

    strFolder = strFolder.Replace("&amp;", "&")

    Dim strFolderSub As String = ""
    ' A directory separator splits the pattern: the part before the first one renames the folder
    ' beside the current one, and the part after the last one names the files, e.g. "{title}
    ' ({year})/{title}".
    If strFolder.IndexOf(IO.Path.DirectorySeparatorChar) > -1 Then
      'Storreihenfolge in Bereiche trennen
      strFolderSub = strFolder.Substring(0, strFolder.IndexOf(IO.Path.DirectorySeparatorChar))
      strFolderSub = IO.Path.Combine(strPath.Substring(0, strPath.LastIndexOf(IO.Path.DirectorySeparatorChar)), CheckFileFolder(strFolderSub))
      strFolder = CheckFileFolder(strFolder.Substring(strFolder.LastIndexOf(IO.Path.DirectorySeparatorChar) + 1))
    End If

    ' für video/info-Dateien
    strResult = IO.Path.Combine(strPath, strFolder & System.IO.Path.GetExtension(strFile))

    ' Dateien umbenennen / verschieben
    For Each strFileName As String In IO.Directory.GetFiles(strPath, IO.Path.GetFileNameWithoutExtension(strFile) & ".*")
      ' Everything after the base name is kept, e.g. ".de.srt".
      Dim strSuffix As String = IO.Path.GetFileName(strFileName).Substring(IO.Path.GetFileNameWithoutExtension(strFile).Length)
      ' A file whose target name already exists is skipped. When the video itself cannot be
      ' moved, its old path is returned.
      If Not IO.File.Exists(IO.Path.Combine(strPath, strFolder & strSuffix)) Then
        If Not bol_LogBefore Then
          MMain.Stat.ToDo = "RENAMING"
          MMain.Status("Renaming files...", True)
          bol_LogBefore = True
        End If
        Try

                    Dim strNew As String = IO.Path.Combine(strPath, CheckFileFolder(strFolder & strSuffix))
                    IO.File.Move(strFileName, strNew)
        Catch ex As Exception
          If strFileName = strFile Then strResult = strFile
        End Try
      End If
    Next

    ' The folder is moved only after the files, and only when the target folder does not exist. If
    ' the move fails, the returned path stays in the old folder.
    If Not strFolderSub = "" Then
      If Not IO.Directory.Exists(strFolderSub) Then
        Try
          IO.Directory.Move(strPath, strFolderSub)
          strResult = IO.Path.Combine(strFolderSub, IO.Path.GetFileName(strResult))
        Catch ex As Exception
        End Try
      End If
    End If

    Return strResult
  End Function

End Module
