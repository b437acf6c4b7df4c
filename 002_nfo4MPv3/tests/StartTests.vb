''' <summary>
''' Runs the built program itself, without a copied install or the web port, on an empty folder; it
''' must report zero files, print no exception and leave the folder empty.
''' </summary>
<Collection("web")>
Public Class StartTests
    <Fact>
    Public Sub EmptyFolderEndsCleanlyAndStaysEmpty()
        Dim dir As String = TempDir()
        Dim output As String = Exec("xvfb-run", "-a mono """ & Built("002_nfo4MPv3/src", "nfo4MPv3.exe") & """ --type:movies ""--folder:" & dir & """")
        Assert.Contains("0 file(s) found", output)
        Assert.DoesNotContain("Exception", output)
        Assert.Empty(Directory.GetFileSystemEntries(dir))
    End Sub
End Class
