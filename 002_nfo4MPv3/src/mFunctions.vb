''' <summary>
''' Helpers shared by the films, series, tagging and renaming parts.
''' </summary>
Module mFunctions

    ''' <summary>
    ''' The program's version, "3.0.0.0" in full or "3.0" in short.
    ''' </summary>
    Public Function GetVersion(ByVal bolFull As Boolean) As String
        Dim v As Version = My.Application.Info.Version
        Return If(bolFull, v.ToString, v.Major & "." & v.Minor)
    End Function

    ''' <summary>
    ''' Scales the image in proportion: a width or height of 0 follows the other one, with both given
    ''' the image fits inside. The source image is disposed, so its file may be overwritten.
    ''' </summary>
    Public Function ResizeImage(ByVal img As Image, ByVal size As Size) As Image
        Dim dblScale As Double
        If size.Height <= 0 Then
            dblScale = size.Width / img.Width
        ElseIf size.Width <= 0 Then
            dblScale = size.Height / img.Height
        Else
            dblScale = Math.Min(size.Width / img.Width, size.Height / img.Height)
        End If
        Dim newImage As New Bitmap(Math.Max(1, CInt(img.Width * dblScale)), Math.Max(1, CInt(img.Height * dblScale)))
        Using g As Graphics = Graphics.FromImage(newImage)
            g.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
            g.DrawImage(img, 0, 0, newImage.Width, newImage.Height)
        End Using
        img.Dispose()
        Return newImage
    End Function

    ''' <summary>
    ''' Saves the image as JPEG with the quality from 0 to 100.
    ''' </summary>
    Public Sub SaveJpgWithCompressionSetting(ByVal img As Image, ByVal strFile As String, ByVal lngQuality As Long)
        Dim codec As Imaging.ImageCodecInfo = Imaging.ImageCodecInfo.GetImageEncoders.First(Function(c) c.FormatID = Imaging.ImageFormat.Jpeg.Guid)
        Using parameters As New Imaging.EncoderParameters(1)
            parameters.Param(0) = New Imaging.EncoderParameter(Imaging.Encoder.Quality, lngQuality)
            img.Save(strFile, codec, parameters)
        End Using
        img.Dispose()
    End Sub

    ''' <summary>
    ''' Drops the characters that no file or folder name may hold on Windows, keeping the directory
    ''' separator that a rename pattern is split on.
    ''' </summary>
    Public Function CheckFileFolder(ByVal strName As String) As String
        For Each c As Char In "<>:""|?*\/".Replace(IO.Path.DirectorySeparatorChar, "")
            strName = strName.Replace(c, "")
        Next
        Return String.Concat(strName.Where(Function(c) Not Char.IsControl(c))).Trim
    End Function

    ''' <summary>
    ''' An info file may hold several documents, one per episode of the file, so they are read
    ''' inside one root: each document element becomes a row of its table.
    ''' </summary>
    Public Function Xml2DS(ByVal strXML As String) As DataSet
        Dim ds As New DataSet
        ds.ReadXml(New IO.StringReader("<root>" & Text.RegularExpressions.Regex.Replace(strXML, "<\?xml[^>]*\?>", "") & "</root>"))
        Return ds
    End Function

    ''' <summary>
    ''' True when the table exists and, with a column given, holds that column.
    ''' </summary>
    Public Function DsCheck(ByVal ds As DataSet, ByVal strTable As String, ByVal strColumn As String) As Boolean
        If Not ds.Tables.Contains(strTable) Then Return False
        Return strColumn = "" OrElse ds.Tables(strTable).Columns.Contains(strColumn)
    End Function

    ''' <summary>
    ''' The cell's text, or "" when the table, column or row is missing or the cell is empty.
    ''' </summary>
    Public Function DsGetValue(ByVal ds As DataSet, ByVal strTable As String, ByVal strColumn As String, ByVal intRow As Integer) As String
        If Not DsCheck(ds, strTable, strColumn) OrElse ds.Tables(strTable).Rows.Count <= intRow Then Return ""
        Dim value As Object = ds.Tables(strTable).Rows(intRow).Item(strColumn)
        Return If(IsDBNull(value), "", value.ToString)
    End Function

    ''' <summary>
    ''' True when the folder's name matches one of the "|"-separated patterns in Einst.FolderIgnore,
    ''' compared without case ("*" and "?" as wildcards).
    ''' </summary>
    Public Function IgnoreFolder(ByVal strFolder As String) As Boolean
        Dim strName As String = IO.Path.GetFileName(strFolder.TrimEnd(IO.Path.DirectorySeparatorChar)).ToLower
        Return Einst.FolderIgnore.Split("|"c).Any(Function(s) s <> "" AndAlso strName Like s.ToLower)
    End Function
End Module
