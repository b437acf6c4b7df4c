' Searches the chapterdb.org API for a title, turns each returned chapterInfo element into a
' ChapterSet of named, timed chapters, and can render one set as numbered CHAPTER lines. GetXml
' fetches the raw response, GrabChapters parses it, and GenerateChapter formats one of its
' results.
Imports System.Net
Imports System.Web
Imports System.Xml

Public Module mChapterDB

    Public Function GrabChapters(ByVal searchString As String) As List(Of ChapterSet)
        Dim chapters As New List(Of ChapterSet)

        ' The title is URL-encoded; a failed download yields an empty string, which then fails to
        ' parse below.
        Dim xml As String = GetXml(($"http://chapterdb.org/chapters/search?title={HttpUtility.UrlEncode(searchString)}&chapterCount=0"))

        Dim doc As New XmlDocument()
        ' With no resolver, DTDs or external entities named in the response are not fetched.
        doc.XmlResolver = Nothing
        Try
            doc.LoadXml(xml)
        Catch e As Exception
            Return chapters
        End Try

        Dim chapterNodes As XmlNodeList = doc.GetElementsByTagName("chapterInfo")
        ' An unparseable response returns an empty list, but a valid response with no matches
        ' returns Nothing, so callers must handle both.
        If chapterNodes.Count = 0 Then
            Return Nothing
        End If
        For Each singleNode As XmlNode In chapterNodes
            Dim chapter As New ChapterSet
            Dim singleDoc As New XmlDocument
            ' Reloading each node as its own document confines the tag lookups to that set; a
            ' missing element leaves index (0) Nothing, and reading InnerText then throws.
            singleDoc.LoadXml(singleNode.OuterXml)
            chapter.Name = singleDoc.GetElementsByTagName("title")(0).InnerText
            ' The text is converted implicitly to the Integer field; non-numeric text throws.
            chapter.ChapterSetID = singleDoc.GetElementsByTagName("chapterSetId")(0).InnerText
            chapter.Duration = singleDoc.GetElementsByTagName("duration")(0).InnerText
            chapter.Hash = singleDoc.GetElementsByTagName("hash")(0).InnerText
            chapter.Type = singleDoc.GetElementsByTagName("type")(0).InnerText

            For Each chapterNode As XmlNode In singleDoc.GetElementsByTagName("chapter")
                Dim c As New Chapter
                c.Name = chapterNode.Attributes("name").Value
                ' The time attribute must be in a form TimeSpan.Parse accepts, such as
                ' 00:05:12.345.
                c.Time = TimeSpan.Parse(chapterNode.Attributes("time").Value)
                chapter.Chapters.Add(c)
            Next

            chapters.Add(chapter)
        Next

        Return chapters
    End Function

    Private Function GetXml(ByVal url As String) As String
        Using webClient As New WebClient
            webClient.Headers("ApiKey") = "YOUR_CHAPTERDB_API_KEY"

            Try
                Return webClient.DownloadString(url)
            Catch ex As Exception
                ' Any network or HTTP error becomes an empty string instead of an exception.
                Return ""
            End Try
        End Using
    End Function

    Public Function GenerateChapter(ByVal Chapter As ChapterSet) As String
        Dim out As String = ""
        For i As Integer = 0 To Chapter.Chapters.Count - 1
            Dim t As TimeSpan = Chapter.Chapters(i).Time

            ' Numbering is 1-based and two digits, so index 0 at 1 min 5.25 s gives
            ' CHAPTER01=00:01:05.250; only the Hours component is used, so whole days are dropped.
            out &= "CHAPTER" & (i + 1).ToString("00") & "=" & $"{t.Hours:D2}:{t.Minutes:D2}:{t.Seconds:D2}.{t.Milliseconds:D3}" & vbNewLine
            out &= "CHAPTER" & (i + 1).ToString("00") & "NAME=" & Chapter.Chapters(i).Name & vbNewLine
        Next

        Return out
    End Function

End Module

Public Class ChapterSet

    Public Name As String
    Public Chapters As List(Of Chapter)
    Public Confirmations As Integer
    Public Type As String
    Public Duration As String
    Public Hash As String
    Public ChapterSetID As Integer

    ''' <summary>
    ''' Chapters starts as an empty list, so GrabChapters can add to it directly.
    ''' </summary>
    Public Sub New()
        Chapters = New List(Of Chapter)
    End Sub

End Class

Public Class Chapter

    Public Name As String
    Public Time As TimeSpan

End Class
