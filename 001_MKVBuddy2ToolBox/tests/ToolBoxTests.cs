/*
 * Runs the built toolbox through mono with a tool path, an argument string and an input file, then
 * checks its combined stdout and stderr, mainly the progress lines shaped like
 * #|TYPE|name|percent|. Each test instance gets a fresh temporary directory. It is the working
 * directory for every process and is deleted in Dispose, so pid files, debug logs and error logs
 * land there and can be read afterwards. Video builds real clips with ffmpeg, Script writes
 * executable shell scripts named like the tools, and Percents pulls the percent field back out.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using Xunit;

// Runs the built toolbox under mono as a user does, on small videos made with ffmpeg.
public class ToolBoxTests : IDisposable
{
    static readonly string Root = FindRoot();
    static readonly string Tools = Path.Combine(Root, "stubs", "tools");
    readonly string dir = Directory.CreateTempSubdirectory("toolbox").FullName;

    public void Dispose() => Directory.Delete(dir, true);

    static string FindRoot()
    {
        var d = new DirectoryInfo(AppContext.BaseDirectory);
        while (!Directory.Exists(Path.Combine(d.FullName, "stubs")))
            d = d.Parent;
        return d.FullName;
    }

    /// <summary>
    /// Searches every subfolder of bin and takes the most recently written match, so the last built
    /// configuration wins; First throws when nothing has been built.
    /// </summary>
    static string Built(string project, string exe) =>
        Directory.GetFiles(Path.Combine(Root, project, "bin"), exe, SearchOption.AllDirectories)
            .OrderByDescending(File.GetLastWriteTimeUtc).First();

    static string Exec(string file, string args, string cwd, string lang = null)
    {
        var info = new ProcessStartInfo(file, args) { WorkingDirectory = cwd, RedirectStandardOutput = true, RedirectStandardError = true };
        if (lang != null)
            info.Environment["LANG"] = lang;
        using var p = Process.Start(info);
        // Reading stderr asynchronously while stdout is read to the end keeps either pipe from
        // filling and stalling the child. The result is all of stdout followed by all of stderr,
        // not interleaved.
        var err = p.StandardError.ReadToEndAsync();
        string output = p.StandardOutput.ReadToEnd();
        p.WaitForExit();
        return output + err.Result;
    }

    /// <summary>
    /// Each option is passed as one quoted argument, such as "--arguments:-o x.mkv". The extra
    /// text, for example --debug, is appended unquoted.
    /// </summary>
    string ToolBox(string tool, string arguments, string inputfile = "", string extra = "", string lang = null) =>
        Exec("mono", $"\"{Built("001_MKVBuddy2ToolBox/src", "MKVBuddy2ToolBox.exe")}\" \"--filename:{tool}\" \"--arguments:{arguments}\" \"--inputfile:{inputfile}\" {extra}", dir, lang);

    string Video(string name, int seconds = 3)
    {
        string file = Path.Combine(dir, name);
        Exec("ffmpeg", $"-loglevel error -y -f lavfi -i testsrc=duration={seconds}:size=320x240:rate=25 -f lavfi -i sine=duration={seconds} -c:v libx264 -c:a aac \"{file}\"", dir);
        return file;
    }

    string Script(string name, string body)
    {
        string file = Path.Combine(dir, name);
        File.WriteAllText(file, "#!/bin/sh\n" + body + "\n");
        File.SetUnixFileMode(file, UnixFileMode.UserRead | UnixFileMode.UserWrite | UnixFileMode.UserExecute);
        return file;
    }

    /// <summary>
    /// The percent is the fourth pipe field, with a comma read as a decimal point. For example,
    /// "#|ENCODING|clip|12,50|" gives 12.5, while lines whose field is empty are skipped.
    /// </summary>
    static double[] Percents(string output, string type) =>
        output.Split('\n').Where(l => l.StartsWith("#|" + type + "|")).Select(l => l.Split('|')[3])
            .Where(p => p != "").Select(p => double.Parse(p.Replace(',', '.'), System.Globalization.CultureInfo.InvariantCulture)).ToArray();

    [Fact]
    public void MkvmergeRemuxPrintsProgressToHundred()
    {
        string input = Video("film.mkv");
        string output = ToolBox(Path.Combine(Tools, "mkvmerge.exe"), $"-o '{dir}/out.mkv' '{input}'", input);
        Assert.Matches(@"#\|REMUX\|film\|100\|\d\d:\d\d:\d\d\|\d\d:\d\d:\d\d\|", output);
        Assert.True(File.Exists(Path.Combine(dir, "out.mkv")));
    }

    [Fact]
    public void MkvextractPrintsExtractProgress()
    {
        string input = Video("film.mkv");
        string output = ToolBox(Path.Combine(Tools, "mkvextract.exe"), $"tracks '{input}' '0:{dir}/video.h264'", input);
        Assert.Equal(100, Percents(output, "EXTRACT").Last());
        Assert.True(File.Exists(Path.Combine(dir, "video.h264")));
    }

    [Fact]
    public void FfmpegPercentFollowsTimeOverDurationAndOverwrites()
    {
        string input = Video("source.mkv", 6);
        File.WriteAllText(Path.Combine(dir, "out.mkv"), "old");
        // The input file option names other.mkv, yet the name in the progress lines must come from
        // the -i argument instead. The old 3-byte out.mkv must be overwritten by a real encode.
        string output = ToolBox(Path.Combine(Tools, "ffmpeg.exe"), $"-i '{input}' -c:v mpeg4 -c:a copy '{dir}/out.mkv'", "other.mkv");
        double[] percents = Percents(output, "REMUX");
        Assert.Contains(percents, p => p > 50 && p <= 100);
        Assert.DoesNotContain("#|REMUX|other|", output);
        Assert.True(new FileInfo(Path.Combine(dir, "out.mkv")).Length > 1000);
    }

    [Fact]
    public void HandBrakePrintsEncodingPercent()
    {
        string input = Video("clip.mkv", 8);
        // Under the German locale, the percent is expected with a comma and two decimals.
        string output = ToolBox(Path.Combine(Tools, "HandBrakeCLI.exe"), $"-i '{input}' -o '{dir}/hb.mkv'", "", "", "de_DE.UTF-8");
        Assert.Matches(@"#\|ENCODING\|clip\|\d+,\d\d\|", output);
        Assert.Contains(Percents(output, "ENCODING"), p => p > 0);
    }

    [Fact]
    public void MeteoritePercentIsClusterPositionOverSegmentSize()
    {
        string input = Video("broken.mkv", 12);
        string meteorite = Built("stubs/meteorite", "meteorite.exe");
        string report = Exec("mono", $"\"{meteorite}\" -i \"{input}\"", dir);
        // Substring(14) skips "Segment size: ". Each expected value is round(100 / size *
        // position, 2); for size 200000 and a cluster at byte 50000 that is 25.
        long size = long.Parse(report.Split('\n').First(l => l.StartsWith("Segment size: ")).Substring(14));
        var expected = report.Split('\n').Where(l => l.StartsWith("Cluster "))
            .Select(l => Math.Round(100.0 / size * long.Parse(l.Split(' ')[4]), 2)).ToArray();
        Assert.True(expected.Length > 1);
        string output = ToolBox(meteorite, $"-i '{input}'");
        Assert.Equal(expected, Percents(output, "REPAIR"));
        Assert.Contains("#|REPAIR|broken|", output);
    }

    [Fact]
    public void OtherToolOutputPassesThroughAndNfo4mpv2GetsToolboxFlag()
    {
        // The script echoes its own arguments, so the output shows what the toolbox appended. No
        // #| line may appear, because this tool's output is passed through unchanged.
        string output = ToolBox(Script("nfo4mpv2.exe", "echo \"got: $*\"; echo 'Progress: 5%'"), "--x");
        Assert.Contains("got: --x --toolbox:true\n", output);
        Assert.Contains("\nProgress: 5%\n", output);
        Assert.DoesNotContain("#|", output);
    }

    [Fact]
    public void DebugWritesCommandBeforeAndAfterAndEveryLine()
    {
        // The debug log is named after the tool and uses CRLF lines. It holds the command before
        // and after the toolbox edits it, then every output line.
        ToolBox(Script("mkvmerge.exe", "echo first line; echo 'Progress: 40%'"), "-o x.mkv", "", "--debug");
        string log = File.ReadAllText(Path.Combine(dir, "mkvmerge.cli.txt"));
        Assert.Contains("Vorher\r\nFilename : ", log);
        Assert.Contains("Arguments: -o x.mkv\r\n", log);
        Assert.Contains("Nachher\r\n", log);
        Assert.Contains("Arguments: -o x.mkv --ui-language en\r\n", log);
        Assert.Contains("\r\nfirst line\r\n", log);
        Assert.Contains("\r\nProgress: 40%\r\n", log);
    }

    [Fact]
    public void PidFileHoldsToolProcessIdWhileRunning()
    {
        // After half a second the script prints the pid file content and its own pid ($$). Trim
        // removes a byte-order mark that may lead the file. The file must be gone once the tool
        // exits.
        string output = ToolBox(Script("waiter.exe", "sleep 0.5; echo \"pid $(cat waiter.pid) self $$\""), "");
        var words = output.Split('\n').First(l => l.StartsWith("pid ")).Split(' ');
        Assert.Equal(words[3], words[1].Trim('\uFEFF'));
        Assert.False(File.Exists(Path.Combine(dir, "waiter.pid")));
    }

    [Fact]
    public void SingleQuotesBecomeDoubleAndEscapedQuotesStay()
    {
        // 'a b' must arrive as one argument, while the escaped quote in it\'s must stay a literal
        // apostrophe.
        string output = ToolBox(Script("echoargs.exe", "for a in \"$@\"; do echo \"[$a]\"; done"), "'a b' 'it\\'s'");
        Assert.Contains("[a b]\n", output);
        Assert.Contains("[it's]\n", output);
    }

    [Fact]
    public void UnhandledExceptionIsAppendedToErrorLog()
    {
        // "lots" cannot be converted to a number, so the toolbox fails. Running it twice and
        // counting two messages shows the log is appended to, not replaced.
        string tool = Script("meteorite.exe", "echo 'Segment size: lots'");
        ToolBox(tool, "-i a.mkv");
        ToolBox(tool, "-i a.mkv");
        string log = File.ReadAllText(Path.Combine(dir, "Fehlerprotokoll.log"));
        Assert.Equal(2, log.Split("Message:    Conversion from string \" lots\"").Length - 1);
    }

    [Fact]
    public void MissingToolStartsNothing()
    {
        // The tool path does not exist, so even with --debug no log or other file may appear.
        string output = ToolBox(Path.Combine(dir, "mkvmerge.exe"), "-o x.mkv", "", "--debug");
        Assert.DoesNotContain("Waiting for response", output);
        Assert.Empty(Directory.GetFiles(dir));
    }

    [Fact]
    public void GivenOptionIsNotAppendedAgain()
    {
        // Both argument strings already contain the option the toolbox would add. The check is
        // that it is not added again after the output name.
        ToolBox(Script("ffmpeg.exe", "true"), "-i a.mkv -y b.mkv", "", "--debug");
        ToolBox(Script("mkvmerge.exe", "true"), "--ui-language en -o b.mkv", "", "--debug");
        Assert.DoesNotContain("b.mkv -y", File.ReadAllText(Path.Combine(dir, "ffmpeg.cli.txt")));
        Assert.DoesNotContain("b.mkv --ui-language", File.ReadAllText(Path.Combine(dir, "mkvmerge.cli.txt")));
    }

    [Fact]
    public void QuotedInputNameWithSpacesIsTakenWhole()
    {
        string output = ToolBox(Script("ffmpeg.exe", "echo 'frame=1'"), "-i '/some where/my film.mkv' out.mkv");
        Assert.Contains("#|REMUX|my film|0|", output);
    }

    [Fact]
    public void IdenticalProgressLineIsPrintedOnce()
    {
        // With no input file the name field is empty. The repeated 50% line must show up once,
        // while the changed 60% line shows up too.
        string output = ToolBox(Script("mkvmerge.exe", "exec 2>&-; sleep 0.3; echo 'Progress: 50%'; echo 'Progress: 50%'; echo 'Progress: 60%'"), "");
        Assert.Single(output.Split('\n'), l => l.StartsWith("#|REMUX||50|"));
        Assert.Single(output.Split('\n'), l => l.StartsWith("#|REMUX||60|"));
    }
}
