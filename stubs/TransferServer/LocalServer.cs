// Stands in for the three outside services of 005_TransferTool, which cannot be had here, as one
// small HTTP server bound to 127.0.0.1:
//   /sync/...  the sync server behind the RAClient control (stubs/AxSyncClientLib): keeps what is
//              pushed per client ID and op code for the matching pull, receives SendFile uploads;
//   /app/api/..., /mgmtAPI/api/...  the portal API that the tool's Transport calls
//              (RASAPIInteract.vb): login, client lists, transfer flags, last transfer dates;
//   /docs/...  the Secure Send / Secure Retrieve document service behind LORVIROLibrary
//              (stubs/LORVIROLibrary).
// Its users, passwords and data live in the data folder given to Start (see Main for the layout).
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Security.Cryptography;
using System.Text;
using System.Threading;
using Newtonsoft.Json;

namespace TransferServer
{
    // One request at a time, on the server's own thread.
    public class LocalServer
    {
        // Pushes go to the slot their receiver pulls from.
        private static readonly Dictionary<string, string> PushSlots = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase)
        {
            { "SRD", "FRRD" }, { "SWD", "FRWD" }, { "FSTO", "FRWD" }, { "FSTC", "RWD" }
        };

        // Each push is recorded as a transfer in one direction, read by LastDateTimeofDirection.
        private static readonly Dictionary<string, string> PushDirections = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase)
        {
            { "SRD", "ClientTo" }, { "SWD", "ClientTo" }, { "FSTO", "FirmTo" }, { "FSTC", "FirmTo" }
        };

        private const string BadLogin = "The Username and/or Password is invalid.";

        private HttpListener listener;
        private Thread loop;
        private string data;
        private readonly Dictionary<string, string> tokens = new Dictionary<string, string>();
        private readonly Dictionary<string, string[]> links = new Dictionary<string, string[]>();

        // Command line: TransferServer.exe <data folder> [port]. The data folder holds:
        //   users.txt      one user a line: id<TAB>password[<TAB>company name<TAB>firm id]; a line with
        //                  a firm id is a client of that firm, a line without one is a firm
        //   flags/<id>.txt the client's transfer flags and last transfer dates (name=value)
        //   sync/<id>/<FRRD|FRWD|RWD>/  what was pushed for the client, by the pull that takes it
        //   received/<id>/ the files sent with SendFile
        //   docs/ss/<id>/, docs/sr/<id>/  Secure Send documents client to firm, firm to client
        //   docs/queue/    one empty file per queue entry (ss-<id>, sr-<id>)
        //   notifications.txt  the notifications sent, one a line
        public static void Main(string[] args)
        {
            if (args.Length < 1)
            {
                Console.WriteLine("usage: TransferServer.exe <data folder> [port]");
                return;
            }
            int port = args.Length > 1 ? int.Parse(args[1]) : 8085;
            new LocalServer().Start(args[0], port);
            Console.WriteLine("Listening on http://127.0.0.1:" + port + "/ with data in " + Path.GetFullPath(args[0]));
            Thread.Sleep(Timeout.Infinite);
        }

        public void Start(string dataFolder, int port)
        {
            data = Path.GetFullPath(dataFolder);
            Directory.CreateDirectory(data);
            listener = new HttpListener();
            listener.Prefixes.Add("http://127.0.0.1:" + port + "/");
            listener.Start();
            loop = new Thread(Serve) { IsBackground = true };
            loop.Start();
        }

        public void Stop()
        {
            listener.Close();
            loop.Join(5000);
        }

        private void Serve()
        {
            while (true)
            {
                HttpListenerContext context;
                try
                {
                    context = listener.GetContext();
                }
                catch (Exception)
                {
                    return;
                }
                try
                {
                    Handle(context);
                }
                catch (Refusal ex)
                {
                    Reply(context, ex.Code, ex.Message);
                }
                catch (Exception ex)
                {
                    Reply(context, 500, ex.Message);
                }
            }
        }

        private sealed class Refusal : Exception
        {
            public readonly int Code;

            public Refusal(int code, string message) : base(message)
            {
                Code = code;
            }
        }

        private sealed class User
        {
            public string Id, Password, Company, Firm;
        }

        private void Handle(HttpListenerContext context)
        {
            HttpListenerRequest request = context.Request;
            string[] parts = request.Url.AbsolutePath.Trim('/').Split('/').Select(Uri.UnescapeDataString).ToArray();
            string route = request.HttpMethod + " " + string.Join("/", parts.Take(parts[0] == "docs" || parts[0] == "sync" ? 2 : 4)).ToLowerInvariant();
            switch (route)
            {
                // The sync server.
                case "POST sync/begin":
                    DeleteFolder(Staging(context, parts[2]));
                    Directory.CreateDirectory(Staging(context, parts[2]));
                    Reply(context, 200, "OK");
                    break;
                case "PUT sync/put":
                    Save(request, Path.Combine(Staging(context, parts[2]), Safe(parts.Skip(3))));
                    Reply(context, 200, "OK");
                    break;
                case "POST sync/commit":
                    {
                        string staging = Staging(context, parts[2]);
                        string slot = Path.Combine(data, "sync", SyncUser(context).Id, PushSlots[parts[2]]);
                        DeleteFolder(slot);
                        Directory.Move(staging, slot);
                        SetValue(SyncUser(context).Id, "Last" + PushDirections[parts[2]], DateTime.Now.ToString("o"));
                        Reply(context, 200, "OK");
                        break;
                    }
                case "GET sync/list":
                    {
                        string slot = PullSlot(context, parts[2]);
                        var lines = new StringBuilder();
                        foreach (string file in Files(slot))
                            lines.Append(Relative(slot, file) + "\t" + new FileInfo(file).Length + "\t" + Checksum(file) + "\n");
                        Reply(context, 200, lines.ToString());
                        break;
                    }
                case "GET sync/get":
                    SendFileBody(context, Path.Combine(PullSlot(context, parts[2]), Safe(parts.Skip(3))));
                    break;
                case "PUT sync/file":
                    // Support uploads are filed under the Username given, without a password: the
                    // callers switch Username to a client ID whose password they do not hold.
                    Save(request, Path.Combine(data, "received", Safe(new[] { Credentials(context)[0] }), Safe(parts.Skip(2))));
                    Reply(context, 200, "OK");
                    break;

                // The portal API.
                case "POST app/api/auth/login":
                    {
                        var body = JsonConvert.DeserializeAnonymousType(ReadBody(request), new { strUsername = "", strPassword = "" });
                        User user = CheckLogin(body.strUsername, body.strPassword);
                        if (user == null) throw new Refusal(401, "Invalid username or password");
                        Json(context, new { tokenString = NewToken(user) });
                        break;
                    }
                case "GET app/api/toolflags/retrieves":
                    Json(context, FirmClients(TokenUser(context)).Where(c => Flag(c.Id, "SendOnly") == 1 || Flag(c.Id, "ClientTo") == 1 || Flag(c.Id, "FirmToOffice") == 1).Select(PortalClient));
                    break;
                case "GET app/api/toolflags/sends":
                    Json(context, FirmClients(TokenUser(context)).Where(c => Flag(c.Id, "FirmFrom") == 1).Select(PortalClient));
                    break;
                case "GET app/api/toolflags/getflag":
                    Json(context, Flag(parts[5], parts[4]));
                    break;
                case "GET app/api/toolflags/setflag":
                    SetValue(parts[5], parts[4], int.Parse(parts[6]).ToString());
                    Json(context, int.Parse(parts[6]));
                    break;
                case "GET mgmtapi/api/db/transfers":
                    {
                        // .../Transfers/LastDateTimeofDirection/{clientID}/{flag}
                        string date;
                        Values(parts[5]).TryGetValue("Last" + parts[6], out date);
                        Json(context, date == null ? DateTime.MinValue : DateTime.Parse(date, null, System.Globalization.DateTimeStyles.RoundtripKind));
                        break;
                    }

                // The document service.
                case "POST docs/login":
                    {
                        var body = JsonConvert.DeserializeAnonymousType(ReadBody(request), new { username = "", password = "", userType = "" });
                        User user = CheckLogin(body.username, body.password);
                        if (user == null) throw new Refusal(401, "Invalid username or password");
                        bool isFirm = user.Firm == "";
                        if (isFirm != (body.userType == "firm")) throw new Refusal(403, "User not authorized");
                        Json(context, new { token = NewToken(user), client_uploads = isFirm ? Uploads(user) : new List<object>() });
                        break;
                    }
                case "POST docs/ss":
                case "POST docs/sr":
                case "GET docs/ss":
                case "GET docs/sr":
                    Documents(context, parts);
                    break;
                case "PUT docs/put":
                    {
                        string[] link = TakeLink(parts[2], true);
                        Save(request, link[0]);
                        File.WriteAllText(link[1], "");
                        Reply(context, 200, "Uploaded " + Path.GetFileName(link[0]));
                        break;
                    }
                case "GET docs/get":
                    SendFileBody(context, TakeLink(parts[2], false)[0]);
                    break;
                default:
                    throw new Refusal(404, "No such call: " + request.HttpMethod + " " + request.Url.AbsolutePath);
            }
        }

        // The /docs/ss/... (client to firm) and /docs/sr/... (firm to client) calls.
        private void Documents(HttpListenerContext context, string[] parts)
        {
            string box = parts[1];
            string call = parts[2].ToLowerInvariant();
            if (call == "notify")
            {
                File.AppendAllText(Path.Combine(data, "notifications.txt"), DateTime.Now.ToString("o") + "\t" + box.ToUpperInvariant() + "\t" + parts[3] + Environment.NewLine);
                Json(context, "Notification sent");
                return;
            }
            User user = TokenUser(context);
            if (call == "uploads")
            {
                Json(context, new { client_uploads = Uploads(user) });
                return;
            }
            if (call == "clients")
            {
                Json(context, FirmClients(user).Select(c => new { ID = c.Id, CompanyName = c.Company }));
                return;
            }
            if (call == "ready")
            {
                Json(context, File.Exists(QueueEntry("sr", user.Id)) && Files(Path.Combine(data, "docs", "sr", user.Id)).Any());
                return;
            }
            // The rest name a client: its own ID for a client, one of its clients for a firm.
            string clientId = call == "uploadurls" && box == "ss" ? user.Id : parts[3];
            if (user.Id != clientId && FirmClients(user).All(c => c.Id != clientId)) throw new Refusal(403, "User not authorized");
            string folder = Path.Combine(data, "docs", box, clientId);
            switch (call)
            {
                case "uploadurls":
                    var paths = JsonConvert.DeserializeObject<string[]>(ReadBody(context.Request));
                    Json(context, paths.Select(p => new { s3path = p, s3url = NewLink(context, Path.Combine(folder, Safe(p.Split('/', '\\'))), QueueEntry(box, clientId)) }).ToList());
                    break;
                case "downloadurls":
                    Json(context, Files(folder).Select(f => new
                    {
                        s3path = "/" + (Path.GetDirectoryName(Relative(folder, f).Replace('/', Path.DirectorySeparatorChar)).Replace('\\', '/') + "/").TrimStart('/'),
                        s3file = Path.GetFileName(f),
                        s3url = NewLink(context, f, null)
                    }).ToList());
                    break;
                case "delete":
                    var file = JsonConvert.DeserializeAnonymousType(ReadBody(context.Request), new { s3path = "", s3file = "" });
                    File.Delete(Path.Combine(folder, Safe((file.s3path + "/" + file.s3file).Split('/', '\\'))));
                    Json(context, "Deleted");
                    break;
                case "dequeue":
                    File.Delete(QueueEntry(box, clientId));
                    Json(context, "Removed from queue");
                    break;
                default:
                    throw new Refusal(404, "No such call: " + context.Request.Url.AbsolutePath);
            }
        }

        private Dictionary<string, User> Users()
        {
            var users = new Dictionary<string, User>(StringComparer.OrdinalIgnoreCase);
            string file = Path.Combine(data, "users.txt");
            if (!File.Exists(file)) return users;
            foreach (string line in File.ReadAllLines(file))
            {
                string[] f = line.Split('\t');
                if (f.Length < 2 || line.StartsWith("#")) continue;
                users[f[0]] = new User { Id = f[0], Password = f[1], Company = f.Length > 2 ? f[2] : "", Firm = f.Length > 3 ? f[3] : "" };
            }
            return users;
        }

        private User CheckLogin(string id, string password)
        {
            User user;
            return Users().TryGetValue(id ?? "", out user) && user.Password == password ? user : null;
        }

        // The sync calls carry the client's ID and password as HTTP Basic credentials.
        private static string[] Credentials(HttpListenerContext context)
        {
            string header = context.Request.Headers["Authorization"] ?? "";
            return header.StartsWith("Basic ") ? Encoding.UTF8.GetString(Convert.FromBase64String(header.Substring(6))).Split(new[] { ':' }, 2) : new[] { "" };
        }

        private User SyncUser(HttpListenerContext context)
        {
            string[] pair = Credentials(context);
            User user = pair.Length == 2 ? CheckLogin(pair[0], pair[1]) : null;
            if (user == null) throw new Refusal(401, BadLogin);
            return user;
        }

        private string Staging(HttpListenerContext context, string opCode)
        {
            if (!PushSlots.ContainsKey(opCode)) throw new Refusal(400, "Unknown operation code: " + opCode);
            return Path.Combine(data, "sync", SyncUser(context).Id, ".push-" + opCode.ToUpperInvariant());
        }

        private string PullSlot(HttpListenerContext context, string opCode)
        {
            if (!PushSlots.ContainsValue(opCode.ToUpperInvariant())) throw new Refusal(400, "Unknown operation code: " + opCode);
            return Path.Combine(data, "sync", SyncUser(context).Id, opCode.ToUpperInvariant());
        }

        // The portal and document calls carry the session token from a login.
        private string NewToken(User user)
        {
            string token = Guid.NewGuid().ToString("N");
            tokens[token] = user.Id;
            return token;
        }

        private User TokenUser(HttpListenerContext context)
        {
            string token = (context.Request.Headers["Token"] ?? context.Request.Headers["Authorization"] ?? "").Replace("Bearer ", "").Trim();
            string id;
            User user;
            if (tokens.TryGetValue(token, out id) && Users().TryGetValue(id, out user)) return user;
            throw new Refusal(401, "Invalid or expired token");
        }

        private IEnumerable<User> FirmClients(User firm)
        {
            return Users().Values.Where(u => u.Firm != "" && string.Equals(u.Firm, firm.Id, StringComparison.OrdinalIgnoreCase)).OrderBy(u => u.Id);
        }

        private static object PortalClient(User c)
        {
            int firmId;
            int.TryParse(c.Firm, out firmId);
            return new { id = c.Id, companyName = c.Company, firmID = firmId, password = c.Password, rsyncEnabled = 1 };
        }

        private List<object> Uploads(User firm)
        {
            return FirmClients(firm).Where(c => File.Exists(QueueEntry("ss", c.Id))).Select(c => (object)new { ras_name = c.Id, org_name = c.Company }).ToList();
        }

        private string QueueEntry(string box, string clientId)
        {
            string folder = Path.Combine(data, "docs", "queue");
            Directory.CreateDirectory(folder);
            return Path.Combine(folder, box + "-" + clientId);
        }

        // An upload or download URL stands for one file; an upload URL serves once and puts the
        // client in its queue.
        private string NewLink(HttpListenerContext context, string file, string queueEntry)
        {
            string key = Guid.NewGuid().ToString("N");
            links[key] = new[] { file, queueEntry };
            return "http://" + context.Request.Url.Authority + "/docs/" + (queueEntry != null ? "put/" : "get/") + key;
        }

        private string[] TakeLink(string key, bool upload)
        {
            string[] link;
            if (!links.TryGetValue(key, out link) || (link[1] != null) != upload) throw new Refusal(403, "Invalid or expired URL");
            if (upload) links.Remove(key);
            return link;
        }

        // Flags and transfer dates of one client: flags/<id>.txt, name=value lines.
        private Dictionary<string, string> Values(string clientId)
        {
            var values = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
            string file = Path.Combine(data, "flags", Safe(new[] { clientId }) + ".txt");
            if (File.Exists(file))
                foreach (string line in File.ReadAllLines(file))
                    if (line.Contains("=")) values[line.Substring(0, line.IndexOf('='))] = line.Substring(line.IndexOf('=') + 1);
            return values;
        }

        private void SetValue(string clientId, string name, string value)
        {
            Dictionary<string, string> values = Values(clientId);
            values[name] = value;
            Directory.CreateDirectory(Path.Combine(data, "flags"));
            File.WriteAllLines(Path.Combine(data, "flags", Safe(new[] { clientId }) + ".txt"), values.Select(v => v.Key + "=" + v.Value));
        }

        private int Flag(string clientId, string name)
        {
            string value;
            return Values(clientId).TryGetValue(name, out value) ? int.Parse(value) : 0;
        }

        // A relative path from a request, kept inside the folder it is joined to.
        private static string Safe(IEnumerable<string> segments)
        {
            string[] kept = segments.Where(s => s != "" && s != ".").ToArray();
            if (kept.Length == 0 || kept.Any(s => s == ".." || s.Contains("\\") || s.Contains("/"))) throw new Refusal(400, "Invalid path");
            return Path.Combine(kept);
        }

        private static IEnumerable<string> Files(string folder)
        {
            return Directory.Exists(folder) ? Directory.GetFiles(folder, "*", SearchOption.AllDirectories).OrderBy(f => f, StringComparer.Ordinal) : Enumerable.Empty<string>();
        }

        private static string Relative(string folder, string file)
        {
            return file.Substring(folder.Length + 1).Replace(Path.DirectorySeparatorChar, '/');
        }

        private static string Checksum(string file)
        {
            using (var md5 = MD5.Create())
            using (var stream = File.OpenRead(file))
                return BitConverter.ToString(md5.ComputeHash(stream)).Replace("-", "").ToLowerInvariant();
        }

        private static void DeleteFolder(string folder)
        {
            if (!Directory.Exists(folder)) return;
            foreach (string file in Directory.GetFiles(folder, "*", SearchOption.AllDirectories))
                File.SetAttributes(file, FileAttributes.Normal);
            Directory.Delete(folder, true);
        }

        private static string ReadBody(HttpListenerRequest request)
        {
            using (var reader = new StreamReader(request.InputStream, Encoding.UTF8))
                return reader.ReadToEnd();
        }

        private static void Save(HttpListenerRequest request, string file)
        {
            Directory.CreateDirectory(Path.GetDirectoryName(file));
            using (FileStream output = File.Create(file))
                request.InputStream.CopyTo(output);
        }

        private static void SendFileBody(HttpListenerContext context, string file)
        {
            if (!File.Exists(file)) throw new Refusal(404, "Error opening file for reading: " + Path.GetFileName(file));
            using (FileStream input = File.OpenRead(file))
            {
                context.Response.ContentLength64 = input.Length;
                input.CopyTo(context.Response.OutputStream);
            }
            context.Response.Close();
        }

        private static void Json(HttpListenerContext context, object value)
        {
            context.Response.ContentType = "application/json";
            Reply(context, 200, JsonConvert.SerializeObject(value));
        }

        private static void Reply(HttpListenerContext context, int code, string text)
        {
            try
            {
                byte[] body = Encoding.UTF8.GetBytes(text);
                context.Response.StatusCode = code;
                context.Response.ContentLength64 = body.Length;
                context.Response.OutputStream.Write(body, 0, body.Length);
                context.Response.Close();
            }
            catch (Exception)
            {
            }
        }
    }
}
