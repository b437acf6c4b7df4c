Imports System.Net.Sockets

''' <summary>
''' Starts the built program under Xvfb and Mono as the README does, from a copy of its build folder
''' whose settings point at the tool stand-ins by full path, so each test has its own folder.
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

    Public Function Exec(file As String, args As String, Optional cwd As String = Nothing, Optional proxyPort As Integer = 0) As String
        Dim info As New Diagnostics.ProcessStartInfo(file, args) With {.WorkingDirectory = If(cwd, Root), .RedirectStandardOutput = True, .RedirectStandardError = True}
        If proxyPort > 0 Then info.Environment("http_proxy") = "http://127.0.0.1:" & proxyPort
        Using p = Diagnostics.Process.Start(info)
            Dim err = p.StandardError.ReadToEndAsync
            Dim output = p.StandardOutput.ReadToEndAsync
            ' A program that hangs is stopped, so that its test fails instead of waiting for ever.
            If Not p.WaitForExit(120000) Then p.Kill(True)
            p.WaitForExit()
            Return output.Result & err.Result
        End Using
    End Function

    Public Function TempDir() As String
        Return Directory.CreateTempSubdirectory("nfo").FullName
    End Function

    ''' <summary>
    ''' A copy of the built program with the given settings changes; returns its .exe.
    ''' </summary>
    Public Function Install(Optional language As String = "en", Optional settings As String = Nothing) As String
        Dim source As String = Path.GetDirectoryName(Built("002_nfo4MPv3/src", "nfo4MPv3.exe"))
        Dim target As String = TempDir()
        For Each f In Directory.GetFiles(source)
            File.Copy(f, Path.Combine(target, Path.GetFileName(f)))
        Next
        Dim xml As String = File.ReadAllText(Path.Combine(target, "Einstellungen.xml"))
        xml = xml.Replace("<MKVToolNixPath>stubs/tools<", "<MKVToolNixPath>" & Path.Combine(Root, "stubs", "tools") & "<").Replace("<Language>en<", "<Language>" & language & "<")
        File.WriteAllText(Path.Combine(target, "Einstellungen.xml"), If(settings, xml))
        Return Path.Combine(target, "nfo4MPv3.exe")
    End Function

    Public Function Run(exe As String, args As String, Optional proxyPort As Integer = 0, Optional cwd As String = Nothing) As String
        Return Exec("xvfb-run", "-a mono """ & exe & """ " & args, If(cwd, Path.GetDirectoryName(exe)), proxyPort)
    End Function

    ''' <summary>
    ''' A Matroska video of the given length with one audio track per language.
    ''' </summary>
    Public Sub Video(file As String, seconds As Integer, ParamArray languages As String())
        Directory.CreateDirectory(Path.GetDirectoryName(file))
        Dim args As String = "-loglevel error -y -f lavfi -i testsrc=duration=" & seconds & ":size=64x48:rate=5"
        Dim maps As String = " -map 0"
        For i As Integer = 0 To languages.Length - 1
            args &= " -f lavfi -i sine=duration=" & seconds
            maps &= " -map " & (i + 1) & " -metadata:s:a:" & i & " language=" & languages(i)
        Next
        Exec("ffmpeg", args & maps & " -c:v libx264 -c:a aac -b:a 16k """ & file & """")
    End Sub

    Public Function Identify(file As String) As String
        Return Exec("mkvmerge", "--identify """ & file & """")
    End Function

    Public Function Extract(file As String, what As String) As String
        Return Exec("mkvextract", """" & file & """ " & what)
    End Function
End Module

''' <summary>
''' The web-service stand-in on a free port, for all tests that reach the services.
''' </summary>
Public Class WebServices
    Implements IDisposable
    Public ReadOnly Port As Integer
    Private ReadOnly Server As Diagnostics.Process

    Public Sub New()
        Dim probe As New TcpListener(Net.IPAddress.Loopback, 0)
        probe.Start()
        Port = DirectCast(probe.LocalEndpoint, Net.IPEndPoint).Port
        probe.Stop()
        Server = Diagnostics.Process.Start(New Diagnostics.ProcessStartInfo("mono", """" & Built("stubs/WebServices", "WebServices.exe") & """ " & Port) With {.RedirectStandardOutput = True})
        Server.BeginOutputReadLine()
        For i As Integer = 1 To 100
            Try
                Using client As New TcpClient("127.0.0.1", Port)
                    Exit For
                End Using
            Catch ex As SocketException
                Threading.Thread.Sleep(100)
            End Try
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Server.Kill()
    End Sub
End Class

<CollectionDefinition("web")>
Public Class WebCollection
    Implements ICollectionFixture(Of WebServices)
End Class
