// Stands in for AxSyncClientLib, the ActiveX wrapper (aximp output) of the native RAClient
// file-sync control (SyncClientLib.RAClientClass, CLSID E5E29379-81A1-4AD0-9842-5E0B84670394),
// which cannot be had here. The control sits on the form as a plain AxHost and creates no COM
// object; Push, Pull and SendFile do their transfers over HTTP with the local TransferServer
// (stubs/TransferServer, paths /sync/...) and raise Progress as the native control does.
//
// Folders, as the callers use them: every Push sets SyncDirectory and PullDirectory to the same
// folder, and the firm's comments name SyncDirectory "Directory that will be used to push" and
// PullDirectory "Directory used to pull & store updates in". So Push sends the files of
// SyncDirectory (filtered by FileFilters, without ArchiveName); Pull writes into PullDirectory,
// taking SyncDirectory as the compare basis: a file whose copy there has the same checksum is
// copied from it instead of being downloaded (Skip Compare points it at an empty folder).
//
// Address: the appSettings key "LocalServer" of the program's config file (for example
// http://127.0.0.1:8085/) points every call at that server; without it the calls go to
// https://ServerName:ServerPort/.
using System;
using System.Collections.Generic;
using System.Configuration;
using System.IO;
using System.Net;
using System.Security.Cryptography;
using System.Text;
using System.Threading;
using System.Windows.Forms;
using SyncClientLib;
using SyncState = SyncClientLib.State;

namespace AxSyncClientLib
{
    public delegate void _IRAClientEvents_ProgressEventHandler(object sender, _IRAClientEvents_ProgressEvent e);

    public class _IRAClientEvents_ProgressEvent
    {
        public SyncState state;
        public string progressMessage;
        public string filename;
        public int bytesTransferred;
        public int totalBytes;

        public _IRAClientEvents_ProgressEvent(SyncState state, string progressMessage, string filename, int bytesTransferred, int totalBytes)
        {
            this.state = state;
            this.progressMessage = progressMessage;
            this.filename = filename;
            this.bytesTransferred = bytesTransferred;
            this.totalBytes = totalBytes;
        }
    }

    [AxHost.Clsid("{e5e29379-81a1-4ad0-9842-5e0b84670394}")]
    public class AxRAClient : AxHost
    {
        public AxRAClient() : base("e5e29379-81a1-4ad0-9842-5e0b84670394")
        {
        }

        public event _IRAClientEvents_ProgressEventHandler Progress;

        public string ServerName { get; set; }
        public int ServerPort { get; set; }
        public string CertificateName { get; set; }
        public string Username { get; set; }
        public string Password { get; set; }
        public int BlockSize { get; set; }
        public StrongAlgorithm Algorithm { get; set; }
        public int ReceiveTimeout { get; set; }
        public string SyncDirectory { get; set; }
        public string PullDirectory { get; set; }
        public string ArchiveName { get; set; }
        public string FileFilters { get; set; }
        public bool Recurse { get; set; }

        // The saved state of the native control; kept as given (or Nothing), never applied.
        public new AxHost.State OcxState { get; set; }

        // No native control: no window or COM object is made (AxHost's own code throws outside
        // Windows), and showing or hiding does nothing.
        protected override void CreateHandle()
        {
        }

        protected override void SetVisibleCore(bool value)
        {
        }

        // Sends the files of SyncDirectory under the op code (SRD, SWD, FSTC, FSTO).
        public void Push(string opCode)
        {
            string folder = SyncDirectory;
            string filters = FileFilters;
            string archive = ArchiveName;
            bool recurse = Recurse;
            Run((link, raise) =>
            {
                link.Text("POST", "sync/begin/" + opCode);
                List<string> files = ListFiles(folder, filters, recurse, archive);
                raise(SyncState.stateGenerating, "Building file list", "", 0, files.Count);
                foreach (string file in files)
                {
                    string name = RelativeName(folder, file);
                    link.Upload("sync/put/" + opCode + "/" + Escape(name), file, raise);
                    raise(SyncState.stateUpdatesSent, "File sent", file, 0, 0);
                }
                link.Text("POST", "sync/commit/" + opCode);
            });
        }

        // Brings the files kept under the op code (RWD, FRRD, FRWD) into PullDirectory.
        public void Pull(string opCode)
        {
            string basis = SyncDirectory;
            string folder = PullDirectory;
            Run((link, raise) =>
            {
                string[] lines = link.Text("GET", "sync/list/" + opCode).Split(new[] { '\n' }, StringSplitOptions.RemoveEmptyEntries);
                raise(SyncState.stateGenerating, "Building file list", "", 0, lines.Length);
                foreach (string line in lines)
                {
                    string[] parts = line.TrimEnd('\r').Split('\t');
                    string name = parts[0];
                    long size = long.Parse(parts[1]);
                    string target = Join(folder, name);
                    string copy = string.IsNullOrEmpty(basis) ? null : Join(basis, name);
                    Directory.CreateDirectory(Path.GetDirectoryName(target));
                    if (File.Exists(target)) File.SetAttributes(target, FileAttributes.Normal);
                    if (copy != null && File.Exists(copy) && Checksum(copy) == parts[2])
                    {
                        if (Path.GetFullPath(copy) != Path.GetFullPath(target)) File.Copy(copy, target, true);
                        raise(SyncState.stateReceiving, "Matched basis file", target, Clamp(size), Clamp(Math.Max(size, 1)));
                    }
                    else
                    {
                        link.Download("sync/get/" + opCode + "/" + Escape(name), target, size, raise);
                    }
                    raise(SyncState.stateUpdatesSent, "File received", target, Clamp(size), 0);
                }
            });
        }

        // Uploads one file (logs, diagnostics) for the user named by Username.
        public void SendFile(string Filename)
        {
            Run((link, raise) =>
            {
                raise(SyncState.stateGenerating, "Building file list", "", 0, 1);
                link.Upload("sync/file/" + Escape(Path.GetFileName(Filename.Replace('\\', '/'))), Filename, raise);
                raise(SyncState.stateUpdatesSent, "File sent", Filename, 0, 0);
            });
        }

        protected virtual void OnProgress(_IRAClientEvents_ProgressEvent e)
        {
            Progress?.Invoke(this, e);
        }

        // Runs one call on a worker thread. Events go to the caller's (UI) thread in order, and
        // the call always ends with exactly one Complete, also after an Error.
        private void Run(Action<Link, Action<SyncState, string, string, int, int>> work)
        {
            SynchronizationContext ui = SynchronizationContext.Current;
            Action<SyncState, string, string, int, int> raise = (s, m, f, b, t) =>
            {
                var e = new _IRAClientEvents_ProgressEvent(s, m, f, b, t);
                if (ui != null) ui.Post(_ => OnProgress(e), null); else OnProgress(e);
            };
            string local = ConfigurationManager.AppSettings["LocalServer"];
            string baseUrl = !string.IsNullOrEmpty(local) ? local.TrimEnd('/') + "/" : "https://" + ServerName + ":" + ServerPort + "/";
            var link = new Link(baseUrl, Username ?? "", Password ?? "", ReceiveTimeout);
            var thread = new Thread(() =>
            {
                try
                {
                    raise(SyncState.stateStart, "Connecting to " + baseUrl, "", 0, 0);
                    work(link, raise);
                }
                catch (Exception ex)
                {
                    raise(SyncState.stateError, ErrorText(ex), "", 0, 0);
                }
                raise(SyncState.stateComplete, "Done", "", 0, 0);
            });
            thread.IsBackground = true;
            thread.Start();
        }

        private static string ErrorText(Exception ex)
        {
            var web = ex as WebException;
            if (web == null) return ex.Message;
            if (web.Response != null)
            {
                using (var reader = new StreamReader(web.Response.GetResponseStream()))
                {
                    string body = reader.ReadToEnd();
                    return body != "" ? body : web.Message;
                }
            }
            if (web.Status == WebExceptionStatus.ConnectFailure || web.Status == WebExceptionStatus.NameResolutionFailure)
                return "Connect method failed: " + web.Message;
            return "The connection has been dropped: " + web.Message;
        }

        private static List<string> ListFiles(string folder, string filters, bool recurse, string archive)
        {
            var files = new List<string>();
            foreach (string filter in (string.IsNullOrEmpty(filters) ? "*" : filters).Split(';', '|'))
                foreach (string file in Directory.GetFiles(folder, filter.Trim(), recurse ? SearchOption.AllDirectories : SearchOption.TopDirectoryOnly))
                    if (!files.Contains(file) && !string.Equals(Path.GetFileName(file), archive, StringComparison.OrdinalIgnoreCase)) files.Add(file);
            files.Sort(StringComparer.Ordinal);
            return files;
        }

        // Directory.GetFiles returns the folder as given followed by the name.
        private static string RelativeName(string folder, string file)
        {
            return file.Substring(folder.TrimEnd('\\', '/').Length).Replace('\\', '/').TrimStart('/');
        }

        private static string Join(string folder, string name)
        {
            return folder.TrimEnd('\\', '/') + Path.DirectorySeparatorChar + name.Replace('/', Path.DirectorySeparatorChar);
        }

        private static string Escape(string name)
        {
            return string.Join("/", Array.ConvertAll(name.Split('/'), Uri.EscapeDataString));
        }

        internal static string Checksum(string file)
        {
            using (var md5 = MD5.Create())
            using (var stream = File.OpenRead(file))
                return BitConverter.ToString(md5.ComputeHash(stream)).Replace("-", "").ToLowerInvariant();
        }

        private static int Clamp(long value)
        {
            return (int)Math.Min(value, int.MaxValue);
        }

        // The HTTP side of one call: the server address and the user's credentials.
        private sealed class Link
        {
            private readonly string baseUrl;
            private readonly string auth;
            private readonly int timeout;

            public Link(string baseUrl, string user, string password, int timeout)
            {
                this.baseUrl = baseUrl;
                auth = "Basic " + Convert.ToBase64String(Encoding.UTF8.GetBytes(user + ":" + password));
                this.timeout = timeout;
            }

            private HttpWebRequest Open(string method, string path)
            {
                var request = (HttpWebRequest)WebRequest.Create(baseUrl + path);
                request.Method = method;
                request.Headers["Authorization"] = auth;
                if (timeout > 0)
                {
                    request.Timeout = timeout;
                    request.ReadWriteTimeout = timeout;
                }
                return request;
            }

            public string Text(string method, string path)
            {
                HttpWebRequest request = Open(method, path);
                if (method != "GET") request.ContentLength = 0;
                using (var response = request.GetResponse())
                using (var reader = new StreamReader(response.GetResponseStream()))
                    return reader.ReadToEnd();
            }

            public void Upload(string path, string file, Action<SyncState, string, string, int, int> raise)
            {
                // The tool appends to the log it sends (FileOpen, PrintLine, FileClose, holding the file
                // alone for that moment): read with sharing, and wait out such a hold.
                FileStream input = null;
                for (int tries = 0; input == null; tries++)
                {
                    try
                    {
                        input = new FileStream(file, FileMode.Open, FileAccess.Read, FileShare.ReadWrite);
                    }
                    catch (IOException) when (tries < 50 && File.Exists(file))
                    {
                        Thread.Sleep(20);
                    }
                    catch (Exception ex)
                    {
                        throw new IOException("Error opening file for reading: " + file + ". " + ex.Message);
                    }
                }
                using (input)
                {
                    HttpWebRequest request = Open("PUT", path);
                    request.ContentLength = input.Length;
                    request.AllowWriteStreamBuffering = false;
                    using (Stream output = request.GetRequestStream())
                        Copy(input, output, input.Length, SyncState.stateSendingCopy, file, raise);
                    request.GetResponse().Close();
                }
            }

            public void Download(string path, string file, long size, Action<SyncState, string, string, int, int> raise)
            {
                using (var response = Open("GET", path).GetResponse())
                using (Stream input = response.GetResponseStream())
                using (FileStream output = File.Create(file))
                    Copy(input, output, size, SyncState.stateReceiving, file, raise);
            }

            private static void Copy(Stream input, Stream output, long size, SyncState state, string file, Action<SyncState, string, string, int, int> raise)
            {
                var buffer = new byte[65536];
                long done = 0;
                int read;
                while ((read = input.Read(buffer, 0, buffer.Length)) > 0)
                {
                    output.Write(buffer, 0, read);
                    done += read;
                    raise(state, "", file, Clamp(Math.Min(done, size)), Clamp(Math.Max(size, 1)));
                }
            }
        }
    }
}
