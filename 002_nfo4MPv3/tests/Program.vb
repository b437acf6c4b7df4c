''' <summary>
''' Starts the built program under Xvfb and Mono from the project's root, as the README does.
''' </summary>
Public Module Program
    Public ReadOnly Root As String = FindRoot()

    Private Function FindRoot() As String
        Dim d As New DirectoryInfo(AppContext.BaseDirectory)
        Do Until Directory.Exists(Path.Combine(d.FullName, "stubs"))
            d = d.Parent
        Loop
        Return d.FullName
    End Function

    Public Function Built(project As String, exe As String) As String
        Return Directory.GetFiles(Path.Combine(Root, project, "bin"), exe, SearchOption.AllDirectories).OrderByDescending(Function(f) File.GetLastWriteTimeUtc(f)).First
    End Function

    Public Function Exec(file As String, args As String, Optional proxyPort As Integer = 0) As String
        Dim info As New Diagnostics.ProcessStartInfo(file, args) With {.WorkingDirectory = Root, .RedirectStandardOutput = True, .RedirectStandardError = True}
        If proxyPort > 0 Then info.Environment("http_proxy") = "http://127.0.0.1:" & proxyPort
        Using p = Diagnostics.Process.Start(info)
            Dim err = p.StandardError.ReadToEndAsync
            Dim output = p.StandardOutput.ReadToEnd
            p.WaitForExit()
            Return output & err.Result
        End Using
    End Function

    Public Function Run(args As String, Optional proxyPort As Integer = 0) As String
        Return Exec("xvfb-run", "-a mono """ & Built("002_nfo4MPv3/src", "nfo4MPv3.exe") & """ " & args, proxyPort)
    End Function
End Module
