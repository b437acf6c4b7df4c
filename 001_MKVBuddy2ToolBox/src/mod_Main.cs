/*
 * Runs a command-line tool named by --filename with --arguments, reads its standard output and
 * error line by line, and turns the progress lines of known tools into one-line status records
 * prefixed with "#". Main reads and rewrites the arguments, then StartProcess launches the tool,
 * writes its process id to a .pid file and blocks until it exits. Each output line goes through
 * TrueImageStdOutputHandler, which picks a parser by the tool's file name, adds the runtime and
 * estimated total time, and prints the record only when it differs from the last one. State shared
 * across these calls, such as the start time, the ffmpeg duration and the last printed record,
 * lives in static fields.
 */
using System;
using System.Collections;
using System.Collections.ObjectModel;
using System.Linq;
using System.Diagnostics;
using System.Security.Principal;
using System.IO;
using System.Runtime.CompilerServices;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using MKV_Buddy2___ToolBox.My;

namespace MKV_Buddy2___ToolBox
{
    internal static class mod_Main
    {
        /// <summary>
        /// Set just before the tool starts; each status record measures its runtime from here.
        /// </summary>
        private static DateTime dtStartTime;
        /// <summary>
        /// Total size read from meteorite's "segment size:" line; later cluster byte positions are
        /// divided by it.
        /// </summary>
        private static long lngMeteorite_SegmentSize;
        private static readonly ReadOnlyCollection<string> Cli = MyProject.Application.CommandLineArgs;
        /// <summary>
        /// -1 means no duration seen yet; it is set once from the first matching ffmpeg line and
        /// never overwritten.
        /// </summary>
        private static double dblFFMPEG_Duration = -1;
        private static cls_CLI cCLI = new cls_CLI();
        /// <summary>
        /// Last status record printed, used to drop repeated identical records.
        /// </summary>
        private static string strLine = "";
        private static string strPID_File = "";
        private static bool bolDebug = false;
        private static Process p = new Process();

        [STAThread]
        public static void Main()
        {
            AppDomain.CurrentDomain.UnhandledException += Fehlerbehandlung;
            Console.WriteLine("MKV-Buddy 2 - ToolBox, © by garsaren");

            // GetCli leaves the target unchanged when the switch is absent.
            GetCli("--filename:", ref cCLI.Filename);
            GetCli("--arguments:", ref cCLI.Arguments);
            GetCli("--inputfile:", ref cCLI.Inputfile);
            string strCLI;
            string strArguments = "";
            // --debug only matters as a prefix; any text after it is read into strArguments and
            // not used.
            bolDebug = GetCli("--debug", ref strArguments);
            strCLI = "Vorher\r\nFilename : " + cCLI.Filename + "\r\nArguments: " + cCLI.Arguments + "\r\nInputfile: " + cCLI.Inputfile + "\r\n-------------------------------\r\n" + "Nachher\r\n";

            // Quotes are passed as single quotes; this turns them into double quotes while keeping
            // escaped ones. þ is a temporary marker, so -i 'a b.mkv' becomes -i "a b.mkv" and \'
            // becomes a plain '.
            cCLI.Arguments = cCLI.Arguments.Replace("\\'", "þ");
            cCLI.Arguments = cCLI.Arguments.Replace("'", "\"");
            cCLI.Arguments = cCLI.Arguments.Replace("þ", "'");

            // If the tool file does not exist nothing is started and the program just ends.
            if (File.Exists(cCLI.Filename))
            {
                string strfileName = Path.GetFileName(cCLI.Filename).ToLower();
                // Appends a fixed option for some tools unless its text already appears anywhere
                // in the lower-cased arguments.
                switch (strfileName)
                {
                    case "mkvmerge.exe":
                    case "mkvextract.exe":
                        if (cCLI.Arguments.ToLower().IndexOf("--ui-language en") == -1)
                            cCLI.Arguments += " --ui-language en";
                        break;
                    case "ffmpeg.exe":
                        if (cCLI.Arguments.ToLower().IndexOf("-y") == -1)
                            cCLI.Arguments += " -y";
                        break;
                    case "nfo4mpv2.exe":
                        if (cCLI.Arguments.ToLower().IndexOf("--toolbox:true") == -1)
                            cCLI.Arguments += " --toolbox:true";
                        break;
                }

                strCLI += "Filename : " + cCLI.Filename + "\r\nArguments: " + cCLI.Arguments + "\r\nInputfile: " + cCLI.Inputfile + "\r\n-------------------------------\r\n" + "\r\n";
                // Append is false, so each run starts a fresh debug file with the before and after
                // argument text.
                DebugFile(strCLI, false);

                StartProcess(cCLI.Filename, cCLI.Arguments, cCLI.Inputfile);
            }
        }

        /// <summary>
        /// Start the tool as process and give back console messages
        /// </summary>
        /// <param name="strFilename">Filename as full path</param>
        /// <param name="strArguments">Arguments to start</param>
        /// <param name="strInputFile">Current inputfile</param>
        private static void StartProcess(string strFilename, string strArguments, string strInputFile = "")
        {
            p.StartInfo.UseShellExecute = false;
            p.StartInfo.RedirectStandardOutput = true;
            p.StartInfo.RedirectStandardError = true;
            p.StartInfo.CreateNoWindow = true;
            // The tool runs in its own folder, while the .pid and debug files go to the current
            // directory.
            p.StartInfo.WorkingDirectory = Path.GetDirectoryName(strFilename);
            p.StartInfo.FileName = strFilename;
            p.StartInfo.Arguments = strArguments;
            dtStartTime = DateAndTime.Now;
            p.Start();

            // Named after the tool, such as ffmpeg.pid, and deleted again after the tool exits.
            strPID_File = Path.GetFileNameWithoutExtension(cCLI.Filename).ToLower() + ".pid";
            MyProject.Computer.FileSystem.WriteAllText(strPID_File, p.Id.ToString(), false);

            Console.WriteLine("Waiting for response");
            // Both streams share one handler; the handlers are attached before reading begins so
            // no early line is missed.
            p.ErrorDataReceived += (sender, e) => TrueImageStdOutputHandler(sender, e);
            p.OutputDataReceived += (sender, e) => TrueImageStdOutputHandler(sender, e);
            p.BeginOutputReadLine();
            p.BeginErrorReadLine();
            // Blocks Main until the tool ends; the handler runs on other threads meanwhile.
            p.WaitForExit();

            if (p.HasExited)
            {
                p.CancelErrorRead();
                p.CancelOutputRead();
                p.Close();
            }

            if (File.Exists(strPID_File))
            {
                File.Delete(strPID_File);
            }
        }

        /// <summary>
        /// Output handler for the started tool
        /// </summary>
        /// <param name="sender">Sender of the event</param>
        /// <param name="e">Message arguments</param>
        // Output and error lines arrive on two threads; one at a time keeps every line in the
        // debug log and the last printed line consistent.
        [MethodImpl(MethodImplOptions.Synchronized)]
        private static void TrueImageStdOutputHandler(object sender, DataReceivedEventArgs e)
        {
            // Data is null when a stream closes; it is handled as an empty line.
            string strData = e.Data;
            var cOP = new cls_OutPut();
            cOP.Type = "";
            cOP.File = cCLI.Inputfile;

            if (strData == null)
            {
                strData = "";
            }

            // Every line, progress or not, goes to the debug file when --debug is set.
            DebugFile(strData, true);
            string strFilename = Path.GetFileName(cCLI.Filename).ToLower();
            switch (strFilename)
            {
                case "handbrakecli.exe":
                    {
                        // For these tools the input name is taken from the -i option instead of
                        // --inputfile.
                        cOP = cli_Handbrake(strData, cOP);
                        cOP.File = cli_FindArguments(cCLI.Arguments, "-i ");
                        break;
                    }

                case "mkvmerge.exe":
                    {
                        cOP = cli_MKVmerge(strData, cOP);
                        break;
                    }

                case "mkvextract.exe":
                    {
                        cOP = cli_MKVExtract(strData, cOP);
                        break;
                    }

                case "ffmpeg.exe":
                    {
                        cOP = cli_ffmpeg(strData, cOP);
                        cOP.File = cli_FindArguments(cCLI.Arguments, "-i ");
                        break;
                    }

                case "meteorite.exe":
                    {
                        cOP = cli_meteorite(strData, cOP);
                        cOP.File = cli_FindArguments(cCLI.Arguments, "-i ");
                        break;
                    }

                default:
                    {
                        // Unknown tools have their lines echoed unchanged; Type stays empty, so no
                        // status record follows.
                        Console.WriteLine(strData);
                        break;
                    }
            }

            // Known tools always set Type, so any of their lines can produce a record; the
            // duplicate check below keeps it from repeating.
            if (cOP.Type != "")
            {
                long lngRuntime = DateAndTime.DateDiff(DateInterval.Second, dtStartTime, DateAndTime.Now);
                cOP.Runtime = FormatSeconds(lngRuntime);
                if (cOP.Percent_Value > 0)
                {
                    // Estimates the total duration from progress so far: 60 s at 25 percent gives
                    // 60 / 25 * 100 = 240 s, shown as 00:04:00.
                    cOP.Endtime = FormatSeconds(((lngRuntime / cOP.Percent_Value) * 100.0));
                }

                var objArray = new ArrayList();
                objArray.Add(cOP.Type);
                objArray.Add(Path.GetFileNameWithoutExtension(cOP.File));
                objArray.Add(cOP.Percent);
                objArray.Add(cOP.Runtime);
                objArray.Add(cOP.Endtime);
                objArray.Add(cOP.FPS);
                // Record fields are type, file name without extension, percent, runtime, end time
                // and fps, as in #|REMUX|movie|42|00:01:10|00:02:47|.
                if (strLine != string.Join(cOP.Seperator, (string[])objArray.ToArray(typeof(string))))
                {
                    strLine = string.Join(cOP.Seperator, (string[])objArray.ToArray(typeof(string)));
                    Console.WriteLine("#" + cOP.Seperator + strLine);
                }
            }
        }

        /// <summary>
        /// For a line like "Encoding: task 1 of 1, 45.67 % (30.12 fps, ...)" the percent is the
        /// text after the first comma up to a space, 45.67, and the fps is the text between "(" and
        /// " fps,", 30.12.
        /// </summary>
        private static cls_OutPut cli_Handbrake(string strLine, cls_OutPut cOP)
        {
            cOP.Type = "ENCODING";
            if (strLine.ToLower().StartsWith("encoding: task"))
            {
                // The displayed percent uses a comma as decimal mark; the numeric value converts
                // it back to a dot and parses it culture-independently.
                cOP.Percent = GetIndexOf(strLine, ",", " ").Replace(".", ",");
                if (Information.IsNumeric(cOP.Percent))
                {
                    cOP.Percent_Value = double.Parse(cOP.Percent.Replace(",", "."), System.Globalization.CultureInfo.InvariantCulture);
                }

                cOP.FPS = GetIndexOf(strLine, "(", " fps,");
            }

            return cOP;
        }

        /// <summary>
        /// A line "Progress: 42%" has its label, which is 10 characters, cut off, leaving 42 as
        /// percent.
        /// </summary>
        private static cls_OutPut cli_MKVmerge(string strLine, cls_OutPut cOP)
        {
            cOP.Type = "REMUX";
            if (strLine.ToLower().StartsWith("progress"))
            {
                cOP.Percent = strLine.Substring(10).Replace("%", "").Trim();
                if (Information.IsNumeric(cOP.Percent))
                {
                    cOP.Percent_Value = Conversions.ToDouble(cOP.Percent);
                }
            }

            return cOP;
        }

        private static cls_OutPut cli_MKVExtract(string strLine, cls_OutPut cOP)
        {
            cOP.Type = "EXTRACT";
            if (strLine.ToLower().StartsWith("progress"))
            {
                cOP.Percent = strLine.Substring(10).Replace("%", "").Trim();
                if (Information.IsNumeric(cOP.Percent))
                {
                    cOP.Percent_Value = Conversions.ToDouble(cOP.Percent);
                }
            }

            return cOP;
        }

        /// <summary>
        /// The total length comes from the first "Duration:" or "DURATION-eng" line. For "Duration:
        /// 00:42:10.50, ..." GetIndexOf takes the text after the first colon up to the first dot,
        /// 00:42:10, which is 42.1667 minutes.
        /// </summary>
        private static cls_OutPut cli_ffmpeg(string strLine, cls_OutPut cOP)
        {
            cOP.Type = "REMUX";
            if (strLine.Trim().StartsWith("DURATION-eng    :"))
            {
                if (dblFFMPEG_Duration == -1.0d)
                {
                    dblFFMPEG_Duration = GetMinutes(GetIndexOf(strLine, ":", "."));
                }
            }
            else if (strLine.Trim().StartsWith("Duration:"))
            {
                if (dblFFMPEG_Duration == -1.0d)
                {
                    dblFFMPEG_Duration = GetMinutes(GetIndexOf(strLine, ":", "."));
                }
            }
            else if (strLine.ToLower().StartsWith("frame="))
            {
                if (dblFFMPEG_Duration > -1.0d)
                {
                    // A line with time=00:10:32.04 gives 10.5333 minutes, so the percent is 100 /
                    // 42.1667 * 10.5333 = 24.98.
                    string strTime = GetIndexOf(strLine, "time=", ".");
                    cOP.Percent = Strings.Format(100.0d / dblFFMPEG_Duration * GetMinutes(strTime), "##0.00");
                }
                else
                {
                    // Before any duration is known progress reads 0, so no end time is estimated.
                    cOP.Percent = "0";
                }

                cOP.Percent_Value = Conversions.ToDouble(cOP.Percent);
            }

            return cOP;
        }

        private static cls_OutPut cli_meteorite(string strLine, cls_OutPut cOP)
        {
            cOP.Type = "REPAIR";
            if (strLine.ToLower().StartsWith("segment size:"))
            {
                // "Segment size:" is 13 characters, so the number follows directly.
                lngMeteorite_SegmentSize = Conversions.ToLong(strLine.Substring(13));
            }
            else if (strLine.ToLower().StartsWith("cluster "))
            {
                string strNow = GetIndexOf(strLine, "on byte ", " ");
                if (Information.IsNumeric(strNow))
                {
                    // Position as a share of the segment: byte 61728 of 123456 gives 50.00.
                    cOP.Percent = Strings.Format(100.0d / lngMeteorite_SegmentSize * Conversions.ToDouble(strNow), "##0.00");
                    cOP.Percent_Value = Conversions.ToDouble(cOP.Percent);
                }
            }

            return cOP;
        }

        /// <summary>
        /// Returns true for the first argument that starts with strFind, ignoring case, and stores
        /// the rest trimmed; "--filename:C:\x.exe" gives C:\x.exe.
        /// </summary>
        private static bool GetCli(string strFind, ref string strValue)
        {
            foreach (string strCli1 in Cli.Where(strCli1 => strCli1.ToLower().StartsWith(strFind.ToLower())))
            {
                strValue = strCli1.Substring(strFind.Length).Trim();
                return true;
            }

            return false;
        }

        /// <summary>
        /// Returns the trimmed text after strStart up to strEnde. When strStart is missing the
        /// whole string comes back unchanged; when strEnde is missing the rest after strStart is
        /// returned. With includeStartLength false the start token is kept.
        /// </summary>
        private static string GetIndexOf(string strChain, string strStart, string strEnde, bool includeStartLength = true)
        {
            string strVal = strChain;
            int intIndex = strVal.IndexOf(strStart);
            if (intIndex > -1)
            {
                if (includeStartLength)
                    intIndex += strStart.Length;
                strVal = strVal.Substring(intIndex).Trim();
                if (strVal.IndexOf(strEnde) > -1)
                {
                    strVal = strVal.Substring(0, strVal.IndexOf(strEnde)).Trim();
                }
            }

            return strVal;
        }

        /// <summary>
        /// Seconds become a fraction of a day as an OLE date, so 3725 gives 01:02:05. Only the time
        /// of day is formatted, so 90000 s shows as 01:00:00. Values the conversion rejects give an
        /// empty string.
        /// </summary>
        private static string FormatSeconds(double nSeconds, string sFormat = "HH:mm:ss")
        {
            try
            {
                return DateTime.FromOADate(nSeconds / 86400.0d).ToString(sFormat);
            }
            catch (Exception)
            {
                return "";
            }
        }

        private static string cli_FindArguments(string strArguments, string strSearchPart)
        {
            string strNow = "";
            // The leading space lets an option at the very start match " -i " and keeps "-i " from
            // matching inside a longer word.
            strArguments = " " + strArguments;
            if (strArguments.ToLower().IndexOf(" " + strSearchPart.ToLower()) > -1)
            {
                // Skips the space, the option and its trailing space; a value like "C:\a b.mkv"
                // with quotes is cut at the closing quote, and an unquoted one at the next space.
                // A missing option gives "".
                strNow = strArguments.Substring(strArguments.ToLower().IndexOf(" " + strSearchPart.ToLower()) + strSearchPart.Length + 1).Trim();
                if (strNow.StartsWith("\""))
                {
                    strNow = strNow.TrimStart('"');
                    strNow = strNow.Substring(0, strNow.IndexOf("\""));
                }
                else
                {
                    int intEnd = strNow.IndexOf(" ");
                    if (intEnd > -1)
                        strNow = strNow.Substring(0, intEnd);
                }
            }

            return strNow;
        }

        /// <summary>
        /// Parses a time like 00:42:10 as a date and keeps hours, minutes, seconds and
        /// milliseconds, so any day part is ignored.
        /// </summary>
        private static double GetMinutes(string strTime)
        {
            var clsTime = Convert.ToDateTime(strTime);
            var clsNow = new TimeSpan(0, clsTime.Hour, clsTime.Minute, clsTime.Second, clsTime.Millisecond);
            return clsNow.TotalMinutes;
        }

        /// <summary>
        /// Writes to "&lt;tool&gt;.cli.txt" only in debug mode; write errors are swallowed so
        /// logging never stops output handling.
        /// </summary>
        private static void DebugFile(string strText, bool Append = true, bool toConsole = false)
        {
            if (toConsole)
            {
                Console.WriteLine(strText);
            }

            if (bolDebug)
            {
                try
                {
                    MyProject.Computer.FileSystem.WriteAllText(Path.GetFileNameWithoutExtension(cCLI.Filename).ToLower() + ".cli.txt", strText + "\r\n", Append);
                }
                catch (Exception)
                {
                }
            }
        }

        /// <summary>
        /// Hooked to AppDomain.UnhandledException in Main, so any crash is logged before the
        /// process ends.
        /// </summary>
        public static void Fehlerbehandlung(object sender, UnhandledExceptionEventArgs e)
        {
            Fehlerbehandlung_Msg((Exception)e.ExceptionObject);
        }

        public static void Fehlerbehandlung_ex(Exception ex)
        {
            Fehlerbehandlung_Msg(ex);
        }

        private static void Fehlerbehandlung_Msg(Exception ex)
        {
            // The top frame gives the failing line number when debug symbols are present.
            var frame = new StackTrace(ex, true).GetFrame(0);
            var wp = new WindowsPrincipal(WindowsIdentity.GetCurrent());
            // Keeps only the part of the account name after the backslash.
            string user = wp.Identity.Name.Substring(wp.Identity.Name.IndexOf("\\", StringComparison.Ordinal) + 1);
            string msg = DateAndTime.Now.ToLongDateString() + ", " + DateAndTime.Now.ToLongTimeString() + "\r\n" + "Computer:   " + MyProject.Computer.Name + @"\" + user + "\r\n" + "Source:     " + ex.Source + "\r\n" + "TargetSite: " + ex.TargetSite + "\r\n" + "Message:    " + ex.Message + "\r\n" + "StackTrace: " + "\r\n" + ex.StackTrace + "\r\n" + "ErrorLine:  " + frame.GetFileLineNumber() + "\r\n" + Strings.StrDup(80, "-") + "\r\n" + "\r\n";
            // Appends to Fehlerprotokoll.log in the current directory, so earlier entries are
            // kept.
            MyProject.Computer.FileSystem.WriteAllText("Fehlerprotokoll.log", msg, true);
        }
    }
}
