/*
 * Starts, finds and kills processes by type code, name or window title, and opens the default mail
 * client with a prepared message. Launch finds executables relative to the entry assembly's
 * folder, except Explorer, which comes from the Windows directory. Name and title lookups scan
 * every running process and match by substring, so a short name can match unrelated processes.
 */
using System;
using System.Diagnostics;
using System.Reflection;

namespace solmetix.Utilities
{
    public class SRProcess
    {
        /// <summary>
        /// Process type codes for Launch; any other value makes Launch return null without starting
        /// anything.
        /// </summary>
        public const uint SR_UI = 0;
        public const uint SR_REMOTE = 1;
        public const uint SR_DIAGNOSTIC_TOOL = 2;
        public const uint SR_EXPLORER = 3;
        public const uint SR_WEBVIEW = 4;

        /// <summary>
        /// The other version's name for the diagnostic tool.
        /// </summary>
        public static class APP_WINNETDIAG
        {
            public const uint PROC_ID = SR_DIAGNOSTIC_TOOL;
        }

        public static string SRCExe
        {
            // Current process name plus ".exe", so SR_UI and SR_REMOTE start another copy of the
            // running executable.
            get { return Process.GetCurrentProcess().ProcessName + ".exe"; }
        }

        public static string SRCV3ProcessName
        {
            get { return "strwinclt"; }
        }

        public static string SRCV3OOBEName
        {
            get { return "clientoobe"; }
        }

        public const string SRDiagnosticExe = "strwinsession.exe";

        public static Process Launch(uint nProcessType, string args = "")
        {
            string path = System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetEntryAssembly().Location);
            Process ret = null;
            switch (nProcessType)
            {
                case SR_UI:
                    // Both UI modes pass "-i" first, and SR_REMOTE adds "-session=1" before the
                    // caller's arguments.
                    ret = Process.Start(path + "\\" + SRCExe, "-i " + args);
                    break;
                case SR_REMOTE:
                    {
                        ret = Process.Start(path + "\\" + SRCExe, "-i -session=1 " + args);
                        break;
                    }
                case SR_DIAGNOSTIC_TOOL:
                    // The diagnostic tool is looked for one folder above the entry assembly.
                    ret = Process.Start(path + "\\..\\" + SRDiagnosticExe, "--type=diagnostic " + args);
                    break;
                case SR_EXPLORER:
                    {
                        var location = Environment.GetFolderPath(Environment.SpecialFolder.Windows) + "\\explorer.exe";
                        ret = Process.Start(location, args);
                        break;
                    }

                case SR_WEBVIEW:
                    {
                        // Every "V4" in the folder path becomes "Webview", so "C:\App\V4" turns
                        // into "C:\App\Webview". A path without "V4" is left unchanged, and
                        // SRWebview.exe is then looked for beside the entry assembly.
                        var location = path.Replace("V4", "Webview") + "\\SRWebview.exe";
                        ret = Process.Start(location, args);
                        break;
                    }
            }

            return ret;
        }

        public static bool KillProcess(string processName)
        {
            // Matching is a case-insensitive substring test on process names, which lack the
            // extension, so "note" hits every process whose name contains it. Returns true when at
            // least one Kill was issued. A Kill that throws ends the loop and the exception
            // reaches the caller.
            processName = processName.ToLower();
            Process[] processes = Process.GetProcesses();
            int n = 0;
            foreach (var p in processes)
            {
                if (p.ProcessName.ToLower().Contains(processName))
                {
                    p.Kill();
                    ++n;
                }
            }

            return n > 0;
        }

        public static bool Exists(string processName)
        {
            // True when any running process name contains the argument, ignoring case.
            return FindProcessByProcessName(processName) != null;
        }

        public static void Mailto(string recipient, string subject, string body)
        {
            // The subject follows "?", and the body follows "&" if a subject came first or "?"
            // otherwise. A body alone gives "mailto:a?body=...". Both are encoded with
            // StringOperation.SimpleMailToUrlEncode.
            string mailto = string.Format("mailto:{0}", recipient);
            int nCnditionals = 0;
            if (!string.IsNullOrEmpty(subject))
            {
                mailto += string.Format("?subject={0}", StringOperation.SimpleMailToUrlEncode(subject));
                ++nCnditionals;
            }
            if (!string.IsNullOrEmpty(body))
            {
                mailto += string.Format("{0}body={1}", (nCnditionals > 0) ? "&" : "?", StringOperation.SimpleMailToUrlEncode(body));
                ++nCnditionals;
            }
            try
            {
                // UseShellExecute hands the mailto URI to the registered handler. Failures are
                // printed with HResult and message, not thrown.
                Process.Start(new ProcessStartInfo(mailto)
                {
                    UseShellExecute = true,
                });
            }
            catch (Exception ex)
            {
                Console.WriteLine(string.Format("Failed to open mail client: {0},{1}", ex.HResult, ex.Message));
            }
        }

        public static Process FindProcessByProcessName(string processName)
        {
            // Returns the first process, in GetProcesses order, whose lowercased name contains the
            // lowercased argument, or null if none does.
            processName = processName.ToLower();
            Process[] processes = Process.GetProcesses();
            Process ret = null;
            foreach (var p in processes)
            {
                if (p.ProcessName.ToLower().Contains(processName))
                {
                    ret = p;
                    break;
                }
            }

            return ret;
        }

        public static Process FindProcessByTitle(string title)
        {
            Process ret = null;
            Process[] processes = Process.GetProcesses();
            foreach (Process p in processes)
            {
                // Processes with blank or whitespace-only titles are skipped. The title match
                // itself is case-sensitive.
                string mwt = p.MainWindowTitle.Trim();

                if (!String.IsNullOrEmpty(mwt) && p.MainWindowTitle.Contains(title))
                {
                    ret = p;
                    break;
                }
            }
            return ret;
        }
    

        /// <summary>
        /// AdProcess shares the SR_WEBVIEW code.
        /// </summary>
        public enum ProcessId : uint
        {
            AdProcess = SR_WEBVIEW,
        }
}
}
