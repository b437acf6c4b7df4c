' Builds the .nfo XML documents for movies, shows and episodes, and reads text back from XML
' nodes. ErzeugeNFO creates the document, names its root after the eXML_Typ value, and adds each
' field through AddElement. AddElement lower-cases element names and skips empty values, so the
' roots match the "movie" and "episodedetails" tables that Rename reads back.
Imports System.Xml


Module mXML

	''' <summary>
	''' The member names become the root element name. episodedetails takes the value 3.
	''' </summary>
	Enum eXML_Typ
		movie = 1
		tvshow = 2
		episodedetails
	End Enum

  ''' <summary>
  ''' Unless bolAppend is set, the document starts with an XML declaration and a comment stamped
  ''' with dtDateCreated, or with the current time when none is given. The method changes Video: a
  ''' movie's Studio is overwritten, and an episode with a date-like Aired sets Video.Year. Season
  ''' and Episode are read unchecked for episodedetails.
  ''' </summary>
  Public Function ErzeugeNFO(ByVal Video As cVideo, ByVal Typ As eXML_Typ, Optional ByVal Season As cVideo_Season = Nothing, Optional ByVal Episode As cVideo_Season_Episode = Nothing, Optional ByVal bolAppend As Boolean = False, Optional ByVal dtDateCreated As Nullable(Of Date) = Nothing) As XmlDocument

	Dim xmlSave As New XmlDocument
	Dim root As XmlElement, declaration As XmlDeclaration, comment As XmlComment

	If bolAppend = False Then
		declaration = xmlSave.CreateXmlDeclaration("1.0", "UTF-8", "yes")
		If IsNothing(dtDateCreated) Then dtDateCreated = Now
		comment = xmlSave.CreateComment(String.Format("created on {0} - {1} v{2}", dtDateCreated.Value.ToString("yyyy-MM-dd HH:mm:ss"), My.Application.Info.Title, GetVersion(True)))
		' InsertBefore with a Nothing DocumentElement appends, so the declaration and then the
		' comment come before the root added below.
		xmlSave.InsertBefore(declaration, xmlSave.DocumentElement)
		xmlSave.InsertBefore(comment, xmlSave.DocumentElement)
	End If

	root = xmlSave.CreateElement(Typ.ToString)
	xmlSave.AppendChild(root)

	Select Case Typ

		Case eXML_Typ.movie
			'Common
			xmlSave = AddElement(xmlSave, "ID", Video.idIMDB)
			xmlSave = AddElement(xmlSave, "tmdbId", Video.idTMDB)
			xmlSave = AddElement(xmlSave, "Title", Video.Name)
			xmlSave = AddElement(xmlSave, "SortTitle", Video.SortTitle)
			xmlSave = AddElement(xmlSave, "originaltitle", Video.OriginalName)
			xmlSave = AddElement(xmlSave, "Plot", Video.Plot)
			xmlSave = AddElement(xmlSave, "Premiered", Video.Aired)
      xmlSave = AddElement(xmlSave, "Aired", Video.Aired)
      ' Studio is rebuilt from ProductionCompanies only for movies; other types keep the Studio
      ' they already have. It is split on "|" further down.
      Video.Studio = String.Join("|", Video.ProductionCompanies)

    Case eXML_Typ.tvshow
      'Common
      xmlSave = AddElement(xmlSave, "ID", Video.idTVDB)
      xmlSave = AddElement(xmlSave, "Title", Video.Name)
      xmlSave = AddElement(xmlSave, "SortTitle", Video.Name)
      xmlSave = AddElement(xmlSave, "Plot", Video.Plot)
      xmlSave = AddElement(xmlSave, "Premiered", Video.Aired)

    Case eXML_Typ.episodedetails
      xmlSave = AddElement(xmlSave, "ID", Video.idTVDB)
      xmlSave = AddElement(xmlSave, "Title", Episode.EpisodeName)
      xmlSave = AddElement(xmlSave, "ShowTitle", Video.Name)
      xmlSave = AddElement(xmlSave, "Plot", Episode.Plot)
      xmlSave = AddElement(xmlSave, "Aired", Episode.Aired)
      xmlSave = AddElement(xmlSave, "Season", Season.SeasonNumber.ToString)
      xmlSave = AddElement(xmlSave, "Episode", Episode.EpisodeNumber.ToString)
      xmlSave = AddElement(xmlSave, "DVD_Season", Episode.DVD_Season)
      xmlSave = AddElement(xmlSave, "DVD_Episode", Episode.DVD_Episode)
      xmlSave = AddElement(xmlSave, "Thumb", Episode.Images.Thumb)
      If IsDate(Episode.Aired) Then Video.Year = CDate(Episode.Aired).Year.ToString
  End Select

	xmlSave = AddElement(xmlSave, "set", Video.Collection)
	xmlSave = AddElement(xmlSave, "Tagline", Video.Tagline)

	xmlSave = AddElement(xmlSave, "Year", Video.Year)
	' Rating always gets one decimal, e.g. 7 becomes "7.0", using the decimal separator of the
	' current culture.
	xmlSave = AddElement(xmlSave, "Rating", Video.Rating.ToString("0.0"))
	xmlSave = AddElement(xmlSave, "Votes", Video.Votes.ToString)

	xmlSave = AddElement(xmlSave, "tvdbid", Video.idTVDB)
	xmlSave = AddElement(xmlSave, "tmdbid", Video.idTMDB)
	xmlSave = AddElement(xmlSave, "imdbid", Video.idIMDB)
	xmlSave = AddElement(xmlSave, "ChapterId", Video.idChapter)

	xmlSave = AddElement(xmlSave, "MPAA", Video.Certification)
	' Runtime is written only when above 0, whereas language is written whenever its text is
	' non-empty.
	If Video.MediaInfo.Runtime > 0 Then xmlSave = AddElement(xmlSave, "runtime", Video.MediaInfo.Runtime.ToString)
	xmlSave = AddElement(xmlSave, "language", Video.MediaInfo.Language.ToString)

	xmlSave = AddElement(xmlSave, "Status", Video.Status)

	For Each s As String In Video.Genres
		xmlSave = AddElement(xmlSave, "Genre", s)
	Next

    ' An empty Studio splits into one empty entry, which AddElement drops, so no studio element
    ' appears.
    For Each strContent As String In Video.Studio.Split("|")
        xmlSave = AddElement(xmlSave, "Studio", strContent)
    Next
    For Each strContent As String In Video.ProductionCountries
        xmlSave = AddElement(xmlSave, "country", strContent)
    Next

        ' Every cast member gets an actor element, even when its name, role and thumb are all
        ' empty; only the non-empty children are added.
        If Not IsNothing(Video.Credits.Cast) AndAlso Video.Credits.Cast.Count > 0 Then
            For Each credit_cast As cVideo_Credits_Cast In Video.Credits.Cast
                Dim actor As XmlElement = xmlSave.CreateElement("actor")
                Dim name As XmlElement = xmlSave.CreateElement("name")
                Dim role As XmlElement = xmlSave.CreateElement("role")
                Dim thumb As XmlElement = xmlSave.CreateElement("thumb")

                Dim text_name As XmlText = xmlSave.CreateTextNode(credit_cast.Name)
                Dim text_role As XmlText = xmlSave.CreateTextNode(credit_cast.Character)
                Dim text_thumb As XmlText = xmlSave.CreateTextNode(credit_cast.Thumb)

                xmlSave.DocumentElement.AppendChild(actor)
                If Not credit_cast.Name = "" Then
                    actor.AppendChild(name)
                    name.AppendChild(text_name)
                End If

                If Not credit_cast.Character = "" Then
                    actor.AppendChild(role)
                    role.AppendChild(text_role)
                End If

                If Not credit_cast.Thumb = "" Then
                    actor.AppendChild(thumb)
                    thumb.AppendChild(text_thumb)
                End If
            Next
        End If

        Return xmlSave

  End Function

  ''' <summary>
  ''' Appends a lower-cased child with trimmed text to the existing root and returns the same
  ''' document, which callers reassign. Empty values add nothing, except Plot: its " " placeholder
  ''' trims to empty, so an empty plot element is still written.
  ''' </summary>
  Public Function AddElement(ByVal xmlDoc As XmlDocument, ByVal strElement As String, ByVal strValue As String) As XmlDocument
    If strElement.ToLower = "plot" And strValue = "" Then strValue = " "

    If Not strValue = "" Then
      Dim child As XmlElement = xmlDoc.CreateElement(strElement.ToLower)
      Dim text As XmlText = xmlDoc.CreateTextNode(strValue.Trim)
      xmlDoc.DocumentElement.AppendChild(child)
      child.AppendChild(text)
    End If
    Return xmlDoc
  End Function

  ''' <summary>
  ''' Returns the trimmed text of the first child named strElement, with each CR LF turned into a
  ''' space, or "" when there is no such child.
  ''' </summary>
  Public Function Node2Text(ByVal nd As XmlNode, ByVal strElement As String) As String
    If Not IsNothing(nd.Item(strElement)) Then
      Return nd.Item(strElement).InnerText.Replace(vbNewLine, " ").Trim
    Else
      Return ""
    End If

  End Function

End Module
