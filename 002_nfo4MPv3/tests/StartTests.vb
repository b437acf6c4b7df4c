Public Class StartTests
    <Fact>
    Public Sub EmptyFolderEndsCleanlyAndStaysEmpty()
        Dim dir As String = Directory.CreateTempSubdirectory("nfo").FullName
        Try
            Dim output As String = Run("--type:movies ""--folder:" & dir & """")
            Assert.Contains("0 file(s) found", output)
            Assert.DoesNotContain("Exception", output)
            Assert.Empty(Directory.GetFileSystemEntries(dir))
        Finally
            Directory.Delete(dir, True)
        End Try
    End Sub
End Class
