// Stands in for LORVIROLibrary.dll (also called RASLibrary by the tool), the Secure Send / Secure
// Retrieve document library that the setup ships with its .config. Its service cannot be had
// here: every call goes over HTTP to the document service of the local TransferServer
// (stubs/TransferServer, paths /docs/...). Prefix SS_ is client to firm, SR_ is firm to client.
//
// Address: the appSettings key "LocalServer" of the program's config file (for example
// http://127.0.0.1:8085/) points the calls at that server; without it they go to the service's
// own host, https://ssapi.provider.example/.
using System;
using System.Collections.Generic;
using System.Configuration;
using System.IO;
using System.Net;
using System.Text;
using Newtonsoft.Json;

namespace LORVIROLibrary
{
    public class loginData
    {
        public string token { get; set; }
        public List<clientData> client_uploads { get; set; }
    }

    public class clientData
    {
        public string ras_name { get; set; }
        public string org_name { get; set; }
    }

    public class clientRefreshData
    {
        public List<clientData> client_uploads { get; set; }
    }

    public class uploadFilesData
    {
        public string s3path { get; set; }
        public string s3url { get; set; }
    }

    public class downloadFilesData
    {
        public string s3file { get; set; }
        public string s3path { get; set; }
        public string s3url { get; set; }
    }

    public class Client
    {
        public string ID { get; set; }
        public string CompanyName { get; set; }
    }

    public class Governance
    {
        // userType is "client" or "firm". Throws with the service's message on failure
        // ("User not authorized" when the user does not have that role).
        public loginData login(string username, string password, string userType)
        {
            return Service.Call<loginData>("POST", "docs/login", null, new { username, password, userType });
        }
    }

    public class Documents
    {
        public List<uploadFilesData> SS_secureUploadUrls(string token, string[] paths)
        {
            return Service.Call<List<uploadFilesData>>("POST", "docs/ss/uploadurls", token, paths);
        }

        public List<uploadFilesData> SR_secureUploadUrls(string token, string[] paths, string clientId)
        {
            return Service.Call<List<uploadFilesData>>("POST", "docs/sr/uploadurls/" + Uri.EscapeDataString(clientId), token, paths);
        }

        // Sends the file to an upload URL handed out above.
        public string upload(string url, string filePath)
        {
            using (var client = new WebClient())
                return Service.Send(() => Encoding.UTF8.GetString(client.UploadData(url, "PUT", File.ReadAllBytes(filePath))));
        }

        // Saves a download URL handed out below to filePath.
        public void download(string url, string filePath)
        {
            using (var client = new WebClient())
                Service.Send(() => { client.DownloadFile(url, filePath); return ""; });
        }

        public void SS_sendRasNotification(string id)
        {
            Service.Call<string>("POST", "docs/ss/notify/" + Uri.EscapeDataString(id), null, null);
        }

        public void SR_sendLorviroNotification(string clientId)
        {
            Service.Call<string>("POST", "docs/sr/notify/" + Uri.EscapeDataString(clientId), null, null);
        }

        public bool SR_IsIDReady(string token)
        {
            return Service.Call<bool>("GET", "docs/sr/ready", token, null);
        }

        public List<downloadFilesData> SR_secureDownloadUrls(string token, string id)
        {
            return Service.Call<List<downloadFilesData>>("GET", "docs/sr/downloadurls/" + Uri.EscapeDataString(id), token, null);
        }

        public List<downloadFilesData> SS_secureDownloadUrls(string token, string clientId)
        {
            return Service.Call<List<downloadFilesData>>("GET", "docs/ss/downloadurls/" + Uri.EscapeDataString(clientId), token, null);
        }

        public void SR_deleteFile(string token, string id, downloadFilesData file)
        {
            Service.Call<string>("POST", "docs/sr/delete/" + Uri.EscapeDataString(id), token, file);
        }

        public void SS_deleteFile(string token, string clientId, downloadFilesData file)
        {
            Service.Call<string>("POST", "docs/ss/delete/" + Uri.EscapeDataString(clientId), token, file);
        }

        public void SR_DeleteFromQ(string token, string id)
        {
            Service.Call<string>("POST", "docs/sr/dequeue/" + Uri.EscapeDataString(id), token, null);
        }

        public void SS_DeleteFromQ(string token, string clientId)
        {
            Service.Call<string>("POST", "docs/ss/dequeue/" + Uri.EscapeDataString(clientId), token, null);
        }

        // The firm's clients that have Secure Send uploads waiting.
        public clientRefreshData SS_clientsUploadsRefresh(string token)
        {
            return Service.Call<clientRefreshData>("GET", "docs/ss/uploads", token, null);
        }

        // Every client of the firm, for Secure Send to a client.
        public List<Client> SR_ListofClients(string token)
        {
            return Service.Call<List<Client>>("GET", "docs/sr/clients", token, null);
        }
    }

    internal static class Service
    {
        private static string BaseUrl()
        {
            string local = ConfigurationManager.AppSettings["LocalServer"];
            return (string.IsNullOrEmpty(local) ? "https://ssapi.provider.example" : local.TrimEnd('/')) + "/";
        }

        // Sends body as JSON with the session token and reads the JSON answer.
        public static T Call<T>(string method, string path, string token, object body)
        {
            using (var client = new WebClient())
            {
                client.Encoding = Encoding.UTF8;
                if (token != null) client.Headers["Token"] = token;
                string url = BaseUrl() + path;
                string answer = Send(() => method == "GET" ? client.DownloadString(url) : client.UploadString(url, method, JsonConvert.SerializeObject(body)));
                return JsonConvert.DeserializeObject<T>(answer);
            }
        }

        // Runs a request; a refusal from the service becomes an exception with its message.
        public static string Send(Func<string> request)
        {
            try
            {
                return request();
            }
            catch (WebException ex) when (ex.Response != null)
            {
                using (var reader = new StreamReader(ex.Response.GetResponseStream()))
                    throw new Exception(reader.ReadToEnd(), ex);
            }
        }
    }
}
