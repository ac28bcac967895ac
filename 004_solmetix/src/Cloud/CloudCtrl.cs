/*
 * Wraps the HTTP calls this client makes to its cloud backend. An EnvData object holds connection
 * settings, login credentials and the profile filled in after login. Each public wrapper builds an
 * Api query object from that data, sends it through Send2CloudAsync, parses the reply with an
 * ApiResult type, and logs the outcome. Send2CloudAsync picks the base URL from the API kind,
 * attaches a JSON or other body, and adds headers with either a bearer token or encoded account
 * credentials. Proxy methods rebuild the shared HttpClient, and LoginVerify stores the access
 * token that later calls send as their Authorization.
 */
namespace solmetix.Cloud;

using solmetix.Common;
using Iris;
using Log;
using Sessions;
using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using System.Net;
using System.Net.Http;
using System.Text;
using System.Text.Json;
using System.Web;
using Utilities;
using ViewModel;
using Cloud.APIs;

/// <summary>
/// Logs under ModuleName. Nearly every wrapper returns (HTTP status, backend result code, body),
/// where status 0 means no response was received. The backend result code falls back to 0 when the
/// reply carries none.
/// </summary>
public class CloudCtrl : ILogSource
{
    /// <summary>
    /// Mutable settings bag read on every request, so a change takes effect on the next call
    /// without rebuilding the controller. String members default to empty, so length checks
    /// elsewhere need no null test.
    /// </summary>
    public class EnvData
    {
        // network info
        public string Host { get; set; } = string.Empty;
        /// <summary>
        /// Used only by FullHostUrl; ImportClientBaseSettings does not set it.
        /// </summary>
        public int Port { get; set; }
        /// <summary>
        /// Base URL for all APIs other than global echo and lookup. ApplyFqdn rewrites it from a
        /// lookup result.
        /// </summary>
        public string ApiServerUrl { get; set; } = string.Empty;
        public string FullHostUrl { get { return string.Format("{0}{1}:{2}", "https://", Host, Port); } }
        public string Region { get; set; } = string.Empty;
        public string AppVersion { get; set; } = string.Empty;
        public string DeviceUUID { get; set; } = string.Empty;
        public string DeviceName { get; set; } = string.Empty;
        public string CapabilityHex { get; set; } = string.Empty;
        public string HostTrackingCas { get; set; } = string.Empty;
        /// <summary>
        /// Sent as the User-Agent header on every Send2CloudAsync request. LookupRegion and
        /// InquireRegionInfo also copy it into their query objects.
        /// </summary>
        public string UserAgent { get; set; } = string.Empty;
        public string OEM { get; set; } = "selrono"; //default
        // login info
        public string Account { get; set; } = string.Empty;
        /// <summary>
        /// Combined with Account in AuthInfo to form basic credentials when no access token is
        /// present.
        /// </summary>
        public string Password { get; set; } = string.Empty;
        public string TeamDisplayName { get; set; } = string.Empty;
        /// <summary>
        /// A non-empty token outranks Account and Password in GetAuthInfo. LoginVerify fills it on
        /// a successful verify.
        /// </summary>
        public string AccessToken { get; set; } = string.Empty;
        // more info (computed after login)
        public string Name { get; set; } = string.Empty;
        /// <summary>
        /// The profile aliases below are written by LoginVerify from the verify response.
        /// ImportClientBaseSettings sets only NameSTB among them.
        /// </summary>
        public string NameSTA { get; set; } = string.Empty;
        public string NameSTB { get; set; } = string.Empty;
        public string NameSOS { get; set; } = string.Empty;
        // global lookup
        public bool EnableGlobalLookup { get; set; } = true;
        /// <summary>
        /// Default -1; copied from the client flags by ImportClientBaseSettings.
        /// </summary>
        public int ForceInfraGen { get; set; } = -1;

        /// <summary>
        /// Builds a one-field-per-line text for logging. Password and AccessToken print as "***"
        /// when set and as empty when not, so secrets never reach the log. ApiServerUrl and Port
        /// are not part of the output.
        /// </summary>
        public string Dump()
        {
            // The positional arguments must stay in the same order as the 19 placeholders
            // {0}..{18}. Adding a field means adding both a line and an argument.
            return string.Format(
                "Host:{0}\n" +
                "Region:{1}\n" +
                "AppVersion:{2}\n" +
                "DeviceUUID:{3}\n" +
                "DeviceName:{4}\n" +
                "CapabilityHex:{5}\n" +
                "HostTrackingCas:{6}\n" +
                "UserAgent:{7}\n" +
                "OEM:{8}\n" +
                "Account:{9}\n" +
                "Password:{10}\n" +
                "TeamDisplayName:{11}\n" +
                "AccessToken:{12}\n" +
                "Name:{13}\n" +
                "NameSTA:{14}\n" +
                "NameSTB:{15}\n" +
                "NameSOS:{16}\n" +
                "EnableGlobalLookup:{17}\n" +
                "ForceInfraGen:{18}",
                Host, Region, AppVersion, DeviceUUID, DeviceName, CapabilityHex, HostTrackingCas, UserAgent, OEM, Account,
                string.IsNullOrEmpty(Password) ? string.Empty : "***", TeamDisplayName,
                string.IsNullOrEmpty(AccessToken) ? string.Empty : "***", Name, NameSTA, NameSTB, NameSOS, EnableGlobalLookup, ForceInfraGen);
        }

        /// <summary>
        /// Copies stored client settings into this object, field by field. Port, OEM, NameSTA and
        /// NameSOS are not touched and keep their current values. Host comes from the cloud
        /// information, while ApiServerUrl and Region come from the login information.
        /// </summary>
        public void ImportClientBaseSettings(ClientBaseSetting clientBaseSetting)
        {
            // Host is taken as a full server URL here; FullHostUrl still adds a scheme and port
            // around it.
            this.Host = clientBaseSetting.CloudInformation.FullCloudServerUrl;
            this.ApiServerUrl = clientBaseSetting.LoginInformation.Host;
            this.Region = clientBaseSetting.LoginInformation.Region;
            this.AppVersion = clientBaseSetting.AppInformation.Version;
            this.DeviceUUID = clientBaseSetting.AppInformation.UUID;
            this.DeviceName = clientBaseSetting.SystemInformation.ComputerName;
            this.CapabilityHex = clientBaseSetting.LoginInformation.CloudCapabilityHex;
            this.HostTrackingCas = clientBaseSetting.LoginInformation.HostTrackingCas;
            this.UserAgent = clientBaseSetting.AppInformation.UserAgent;
            this.Account = clientBaseSetting.LoginInformation.Account;
            this.Password = clientBaseSetting.LoginInformation.Password;
            this.TeamDisplayName = clientBaseSetting.TeamDispName;
            this.AccessToken = clientBaseSetting.LoginInformation.AccessToken;
            this.Name = clientBaseSetting.DispName;
            // The client's own display name goes to NameSTB. Name takes the general display name.
            this.NameSTB = clientBaseSetting.MyDispName;
            this.EnableGlobalLookup = clientBaseSetting.ClientFlagsObj.IsGlobalLookupEnabled;
            this.ForceInfraGen = clientBaseSetting.ClientFlagsObj.ForceInfraGen;
        }
    }

    /// <summary>
    /// Gives out the same instance the controller uses, so edits made through it change later
    /// requests. Assigning replaces the object that every wrapper reads.
    /// </summary>
    public CloudCtrl.EnvData EnvironmentData 
    { 
        get { return _envData; }
        set { _envData = value; }
    }
    /// <summary>
    /// Yields "account:password" only when both parts are non-empty. For example, Account "a" with
    /// Password "b" gives "a:b". If either part is empty the result is "", and GetAuthInfo then
    /// sends no credentials.
    /// </summary>
    private string AuthInfo 
    {
        get {
            if (_envData.Account.Length > 0 && _envData.Password.Length > 0)
                return _envData.Account + ":" + _envData.Password;
            else
                return "";
        }
    }

    /// <summary>
    /// Virtual so a subclass can log under its own module name.
    /// </summary>
    public virtual string ModuleName
    {
        get { return "CloudCtrl"; }
    }

    /// <summary>
    /// The handler and client are replaced together whenever a proxy setting changes. Callers must
    /// not keep a reference to an old client, because later requests go through the newest pair.
    /// </summary>
    private HttpClientHandler _httpClientHandler;
    private HttpClient _httpClient;

    /// <summary>
    /// Kept from the last manual SetProxy call; these fields are written but not read back anywhere
    /// else in this class.
    /// </summary>
    private IWebProxy? _proxy;
    private NetworkCredential? _credential;

    private ProxySetting _proxySetting;

    private CloudCtrl.EnvData _envData = new CloudCtrl.EnvData();

    /// <summary>
    /// Not referenced by any member of this class.
    /// </summary>
    private readonly object _lock = new object();

    /// <summary>
    /// Creates a direct (no proxy) client first, then loads the saved proxy configuration. For Auto
    /// or Manual it replaces that client with a proxied one. Any other proxy type keeps the direct
    /// client. The envData object is kept as given, not copied.
    /// </summary>
    public CloudCtrl(CloudCtrl.EnvData envData)
    {

        _httpClientHandler = new HttpClientHandler();
        _httpClient = new HttpClient(_httpClientHandler);
        _envData = envData;

        // initial proxy setting
        _proxySetting = new ProxySetting();
        // Must run before reading Type and the user, password and address getters, because the
        // switch below depends on the loaded values.
        _proxySetting.LoadProxyConfig();

        switch (_proxySetting.Type)
        {
            case ProxyType.Auto:
                SetAutoProxy(_proxySetting.GetProxyUser(), _proxySetting.GetProxyPwd());
                break;
            case ProxyType.Manual:
                SetProxy(_proxySetting.GetProxyAddress(), _proxySetting.GetProxyUser(), _proxySetting.GetProxyPwd());
                break;
        }
    }

    /// <summary>
    /// True only when a token of at least one character is present. That is the same test
    /// GetAuthInfo uses to choose bearer auth.
    /// </summary>
    public bool IsAccessTokenEixst()
    {
        return (_envData.AccessToken.Length > 0);
    }

    #region proxy setting

    /// <summary>
    /// Builds a WebProxy for the given address with bypass-on-local set and an empty bypass list.
    /// It then swaps in a new handler and client that use it. Returns true when construction
    /// succeeds. If the address is rejected, the exception is logged, false is returned, and the
    /// previous client stays in use.
    /// </summary>
    public bool SetProxy(string address, string account, string password)
    {
        bool bRet = false;

        try
        {
            _credential = new NetworkCredential(account, password);
            // The true argument sends local addresses around the proxy; the empty array adds no
            // other bypass entries.
            _proxy = new WebProxy(address, true, new string[0], _credential);
            _httpClientHandler = new HttpClientHandler
            {
                Proxy = _proxy
            };
            _httpClient = new HttpClient(_httpClientHandler);

            bRet = true;
        }
        catch (Exception e)
        {
            CLogger.LOG_ERR(ModuleName, "Set proxy error : " + e.Message);
        }

        return bRet;

    }

    /// <summary>
    /// Uses the system default proxy and attaches the given credentials to it when one exists. With
    /// no system proxy, the new handler has a null proxy. The method then always returns true.
    /// </summary>
    public bool SetAutoProxy(string account, string password)
    {
        bool bRet = false;
        _httpClientHandler = new HttpClientHandler();
        _httpClientHandler.Proxy = WebRequest.DefaultWebProxy;
        // WebRequest.DefaultWebProxy can be null, and setting Credentials on null would throw, so
        // credentials are only applied when a proxy exists.
        if (_httpClientHandler.Proxy != null)
        {
            _httpClientHandler.Proxy.Credentials = new NetworkCredential(account, password);
        }

        _httpClient = new HttpClient(_httpClientHandler);
        bRet = true;

        return bRet;
    }
    #endregion // proxy setting

    #region environment

    public bool ApplyFqdn(ApiResultLookup lookupResult)
    {
        bool bRet = false;
        if(EnvironmentData != null) {
            if (lookupResult?.Data != null)
            {
                EnvironmentData.Region = lookupResult.Data.RecommendedRegion;
                // The first matching entry wins; later entries with the same code are ignored
                // because of the break.
                foreach(var regionFqdn in lookupResult.Data.RegionFqdns)
                {
                    if (regionFqdn.RegionCode.Equals(EnvironmentData.Region, StringComparison.OrdinalIgnoreCase))
                    {
                        EnvironmentData.ApiServerUrl = "https://" + regionFqdn.API;
                        EnvironmentData.HostTrackingCas = "https://" + regionFqdn.TrackingCas;
                        bRet = true;
                        break;
                    }
                }
                
            }
        }
        return bRet;
    }

    /// <summary>
    /// Replaces the client with one whose handler has no proxy. The return value is false on every
    /// path.
    /// </summary>
    public bool CloseProxy()
    {
        bool bRet = false;
        
        _httpClientHandler = new HttpClientHandler
        {
            Proxy = null
        };
        _httpClient = new HttpClient(_httpClientHandler);

        return bRet;
    }

    #endregion // environment
    #region api private
    /// <summary>
    /// Global echo and lookup APIs are sent to Host. Every other API uses ApiServerUrl, so
    /// ApiServerUrl must be set, for example through ApplyFqdn or ImportClientBaseSettings, before
    /// any other wrapper is called.
    /// </summary>
    private string GetHost(ApiBase query)
    {
        string hostUrl = this._envData.Host;
        // The initial assignment above is overwritten in every branch; the default case covers all
        // non-lookup APIs.
        switch(query.Api)
        {
            case ApiFulogDefine.API_GL_ECHO:
            case ApiFulogDefine.API_GL_LOOKUP:
                hostUrl = this._envData.Host;
                break;

            default:
                hostUrl = this._envData.ApiServerUrl;
                break;
        }
        return hostUrl;
    }

    #endregion
    #region api service
    // operations for sending http post to server
    private async Task<(int, string)> Send2CloudAsync(ApiBase query)
    {
        try
        {
            var uri = new Uri(query.GetUri(this.GetHost(query)));

            var request = new HttpRequestMessage(query.Method, uri);

            // Only POST and PUT carry a body. GET and other methods send nothing, even if
            // GetContent would return data.
            if (query.Method == HttpMethod.Post || query.Method == HttpMethod.Put)
            {
                // json content is sent as "application/json"
                var postData = query.GetContent();
                // A body that looks like a JSON object changes HeaderMediaType on the query
                // itself. Because AddHeader reads that same value, the Accept header also becomes
                // application/json. Bodies that do not start with "{" and end with "}" keep the
                // query's own media type.
                if (postData.StartsWith("{") && postData.EndsWith("}"))
                {
                    query.HeaderMediaType = "application/json";
                }
                request.Content = new StringContent(postData, Encoding.UTF8, query.HeaderMediaType);
            }

            bool isLookup = false;
            // Echo and lookup requests are flagged so AddHeader skips the Authorization header for
            // them, matching GetHost's routing to Host.
            if (query.Api == ApiFulogDefine.API_GL_ECHO || query.Api == ApiFulogDefine.API_GL_LOOKUP)
            {
                isLookup = true;
            }

            AddHeader(request, query.HeaderMediaType, isLookup);

            // Uses whatever client the last proxy method built. A proxy change during a request
            // affects only later calls.
            var response = await _httpClient.SendAsync(request);

            if (response.IsSuccessStatusCode)
            {
                // Logging happens only on success; error statuses return without logging here, so
                // each wrapper logs its own failure.
                CLogger.LOG_DEBUG(ModuleName, string.Format("Request Message Information:- \n\n{0} {1}\n", response.RequestMessage?.Method, response.RequestMessage?.RequestUri));
                CLogger.LOG_DEBUG(ModuleName, string.Format("Response Message Header \n\n{0}\n", response.Content.Headers));

                var statusCode = (int)response.StatusCode;
                var content = await response.Content.ReadAsStringAsync();
                return (statusCode, content);
            }
            else
            {
                // The body of an error response is discarded; callers get just the status code.
                return ((int)response.StatusCode, string.Empty);
            }
        } catch (Exception ex)
        {
            CLogger.LOG_ERR(ModuleName, "Send to cloud error: " + ex.Message);
            return (0, string.Empty);
        }
    }

    // update http request header
    private bool AddHeader(HttpRequestMessage request, string mediaType, bool lookup = false)
    {
        request.Headers.Accept.Add(new System.Net.Http.Headers.MediaTypeWithQualityHeaderValue(mediaType));
        request.Headers.Add("Connection", "Close");

        request.Headers.Add("Accept-Language", System.Threading.Thread.CurrentThread.CurrentUICulture.IetfLanguageTag);
        request.Headers.Add("User-Agent", this._envData.UserAgent);

        if(!lookup)
        {
            // GetAuthInfo can return an empty string when no token and no full credentials are
            // set.
            request.Headers.Add("Authorization", GetAuthInfo());
        }


        request.Headers.Add("X-SP-DevUUID", this._envData.DeviceUUID);

        //add date header due to windows app will not send date as standard header
        string sDate = DateTime.UtcNow.ToString("ddd, dd MMM yyyy HH:mm:ss", System.Globalization.CultureInfo.GetCultureInfo("en-US"));
        sDate += " GMT";
        request.Headers.Add("Date", sDate);

        // The Region set by ApplyFqdn or import is sent on every request, including lookups.
        request.Headers.Add("X-SP-Region", this._envData.Region);
        return true;
    }

    /// <summary>
    /// Picks credentials in order of precedence. A non-empty AccessToken wins and gives "Bearer
    /// &lt;token&gt;". Otherwise, if Account and Password are both set, "account:password" is UTF-8
    /// Base64 encoded, e.g. "a:b" becomes "YTpi". That raw token goes to IRISUtil.EncodeCredential.
    /// If it returns a non-empty custom domain, a URL-encoded "type:port domain" string is used;
    /// otherwise "Basic " plus the raw token. With neither token nor credentials the result is
    /// empty.
    /// </summary>
    private string GetAuthInfo()
    {
        var strAuth = string.Empty;
        if (_envData.AccessToken.Length > 0)
        {
            strAuth = "Bearer " + _envData.AccessToken;
            CLogger.LOG_DEBUG(ModuleName, "T2 ..");
        }
        else if (AuthInfo.Length > 0)
        {
            var rawToken = Convert.ToBase64String(Encoding.UTF8.GetBytes(AuthInfo));
            var (domainType, customDomainPort, customDomain) = IRISUtil.EncodeCredential(1, rawToken);
            if (customDomain.Length > 0)
            {
                // The whole "domainType:customDomainPort customDomain" text is URL-encoded, so the
                // space between port and domain is encoded as well.
                strAuth = HttpUtility.UrlEncode($"{domainType}:{customDomainPort} {customDomain}");
            }
            else
            {
                strAuth = "Basic " + rawToken;
            }
        }
        return strAuth;
    }

    #endregion // api service

    // change from old source session source type to server id
    public uint ConvertSTypeToServerID(SERVER_TYPE SrvType, bool IsShortcut = false)
    {
        if (IsShortcut)
        {
            return 33;
        }
        ServiceCategoryDefines nRetSrvID = ServiceCategoryDefines.SERVICE_ID_REMOTE_DESKTOP;
        switch (SrvType)
        {
            case SERVER_TYPE.SERVER_SHARED:
                nRetSrvID = ServiceCategoryDefines.SERVICE_ID_SHARING;
                break;
            case SERVER_TYPE.SERVER_SOS:
                nRetSrvID = ServiceCategoryDefines.SERVICE_ID_SOS;
                break;
            case SERVER_TYPE.SERVER_REGULAR:
            case SERVER_TYPE.SERVER_GROUP:
                nRetSrvID = ServiceCategoryDefines.SERVICE_ID_REMOTE_DESKTOP;
                break;
            case SERVER_TYPE.SERVER_SHORTCUT_TOKEN:
                nRetSrvID = ServiceCategoryDefines.SERVICE_ID_SHORTCUT_TOKEN;
                break;
        }

        return (uint)nRetSrvID;
    }

    // change form old cnn type to session option, just because mobile backend won't accept old cnn type anymore ..
    public uint ConvertCnnTypeToSessionOpt(SRS_CONNECT_TYPE CntType, BackendSrsType SrsType)
    {
        SESSION_OPTION nRetSrvOpt = SESSION_OPTION.UNKNOWN;
        if (SrsType == BackendSrsType.RDP)
        {
            nRetSrvOpt = SESSION_OPTION.RDP;
        }
        else
        {
            // selrono
            switch (CntType)
            {
                case SRS_CONNECT_TYPE.LAN_IP:
                    nRetSrvOpt = SESSION_OPTION.LAN;
                    break;
                case SRS_CONNECT_TYPE.LAN_SSL:
                    nRetSrvOpt = SESSION_OPTION.LAN_SSL;
                    break;
                case SRS_CONNECT_TYPE.WAN_RELAY:
                    nRetSrvOpt = SESSION_OPTION.WAN_SSL;
                    break;            
            }
        }

        return (uint)nRetSrvOpt;
    }

    #region spos api wrapper
    
    // send report
    public async Task<int> SendReport(string report)
    {
        try
        {
            var uri = new Uri(this._envData.HostTrackingCas);
            var request = new HttpRequestMessage(HttpMethod.Get, uri);

            request.Headers.Add("Connection", "Close");
            request.Headers.Add("Referer", report);

            var response = await _httpClient.SendAsync(request);
            CLogger.LOG_DEBUG(ModuleName, $"Send report result: {response.StatusCode},{report}");
            return (int)response.StatusCode;
        }
        catch (Exception ex)
        {
            CLogger.LOG_ERR(ModuleName, "Send to cloud error: " + ex.Message);
            return 0;
        }
    }
    
    /// <summary>
    /// Stores the account and password in EnvData before sending, so they remain there even when
    /// verification fails. On a successful result it copies the access token, name and the three
    /// aliases from the response, using "" for any missing part. From then on GetAuthInfo sends the
    /// bearer token. It returns the HTTP status, the backend result code (0 if absent) and the raw
    /// JSON.
    /// </summary>
    public async Task<(int, int, string)> LoginVerify(string account, string password)
    {
        string jsonResult;
        int statusCode = 0;
        int resultCode = 0;
        this._envData.Account = account;
        this._envData.Password = password;

        ApiQueryVerify query = new ApiQueryVerify { DeviceUUID = this._envData.DeviceUUID, DeviceName = this._envData.DeviceName, Account = account, Password = password, CapabilityHex = this._envData.CapabilityHex };
        (statusCode, jsonResult) = await Send2CloudAsync(query);

        // A status of 0 means no response arrived, so nothing is parsed and the result code stays
        // 0. Any other status, including errors with an empty body, is parsed.
        if (statusCode != 0)
        {
            CLogger.LOG_DEBUG(ModuleName, "Response content length: " + (jsonResult?.Length ?? 0));

            // login success, update env data
            var result = new ApiResultVerify(jsonResult);

            resultCode = result.Result ?? 0;
            // A successful result with no token sets AccessToken to "". GetAuthInfo then falls
            // back to the stored account and password.
            if (result.IsSuccess())
            {
                this._envData.AccessToken = result.Data?.User?.AuthTokens?.AccessToken ?? "";
                this._envData.Name = result.Data?.User?.Name ?? "";
                this._envData.NameSTA = result.Data?.User?.STA_Alias ?? "";
                this._envData.NameSTB = result.Data?.User?.STB_Alias ?? "";
                this._envData.NameSOS = result.Data?.User?.SOS_Alias ?? "";
            }
        }

        return (statusCode, resultCode, jsonResult);
    }

    /// <summary>
    /// General service query; the specific Get wrappers below only fix the category, session type
    /// and which argument is the key. targetId and tagId default to empty strings and are passed to
    /// the query as given.
    /// </summary>
    public async Task<(int, int, string)> ServiceGet(
        string queryKey,
        ServiceCategoryDefines category = ServiceCategoryDefines.SERVICE_ID_REMOTE_DESKTOP,
        string sessionType = "remote",
        string targetId = "",
        string tagId = "")
    {
        string content;
        int statusCode = 0;
        int resultCode = 0;
        ApiQueryServiceGet query = new ApiQueryServiceGet { DeviceUUID = this._envData.DeviceUUID, DeviceName = this._envData.DeviceName, QueryKey = queryKey, Category = category, SessionType = sessionType, TargetId = targetId, TagId = tagId };
        (statusCode, content) = await Send2CloudAsync(query);
        // A failed backend result is logged, but the content is still returned so the caller can
        // read the details.
        if(statusCode != 0)
        {
            CLogger.LOG_DEBUG(ModuleName, "Response content:- \n\n" + content + "\n");
            var result = new ApiResultBase(content);
            resultCode = result.Result ?? 0;
            if(!result.IsSuccess())
            {
                CLogger.LOG_ERR(ModuleName, $"Failed to get service info, error : {resultCode}");
            }
        }

        return (statusCode, resultCode, content); 
    }

    /// <summary>
    /// Uses the shortcut token as the query key. The session type enum is converted to the string
    /// form the query expects.
    /// </summary>
    public async Task<(int, int, string)> ServiceGetShortcut(string token, Iris.SessionTypeDefs sessionType)
    {
        string strTarget = MultiSessionType.FromSessionTypeDefs(sessionType);
        return await ServiceGet(token, ServiceCategoryDefines.SERVICE_ID_SHORTCUT_TOKEN, strTarget, "", "");
    }

    /// <summary>
    /// The group id serves as the query key. The session type is fixed to "remote" and there is no
    /// tag.
    /// </summary>
    public async Task<(int, int, string)> ServiceGetConnectionPool(string groupId, string targetId = "")
    {
        return await ServiceGet(groupId, ServiceCategoryDefines.SERVICE_ID_CONNECTION_POOL_GROUP, "remote", targetId, "");
    }
    public async Task<(int, int, string)> ServiceGetScheduleAccessConnectionPool(string groupId, string targetId = "")
    {
        return await ServiceGet(groupId, ServiceCategoryDefines.SERVICE_ID_CONNECTION_POOL_SCHEDULE, "remote", targetId, "");
    }

    /// <summary>
    /// The RDS UUID is the query key, and groupId travels in the tagId slot of ServiceGet.
    /// </summary>
    public async Task<(int, int, string)> ServiceGetRdsPool(string rdsUuid, string groupId = "", string targetId = "")
    {
        return await ServiceGet(rdsUuid, ServiceCategoryDefines.SERVICE_ID_CONNECTION_POOL_RDS, "remote", targetId, groupId);
    }

    /// <summary>
    /// Returns the triple with the raw content. The error log reports the category the query object
    /// carries, since this wrapper does not set one.
    /// </summary>
    public async Task<(int, int, string)> ServiceCreate(string targetId)
    {
        string content;
        int statusCode = 0;
        int resultCode = 0;
        ApiServiceCreate query = new ApiServiceCreate { DeviceUUID = this._envData.DeviceUUID, DeviceName = this._envData.DeviceName, TargetId = targetId};
        (statusCode, content) = await Send2CloudAsync(query);
        if (statusCode != 0)
        {
            CLogger.LOG_DEBUG(ModuleName, "Response content:- \n\n" + content + "\n");
            var result = new ApiResultBase(content);
            resultCode = result.Result ?? 0;
            if (!result.IsSuccess())
            {
                CLogger.LOG_ERR(ModuleName, $"Failed to do service create, cat:{(int)query.Category}, error:{resultCode}");
            }
        }

        return (statusCode, resultCode, content);
    }

    /// <summary>
    /// Reports session progress for one connection. The category is sent as its uint value, and
    /// Option comes from ConvertCnnTypeToSessionOpt. The returned bool is true whenever any HTTP
    /// status came back, even when the backend result is a failure. The ulong is the questionnaire
    /// id from the reply's commands, or 0 if absent.
    /// </summary>
    public async Task<(bool, ulong)> SessionUpdate(
        string SrcUuid, string SrsUuid, ServiceCategoryDefines Category, 
        SRS_CONNECT_TYPE CntType, BackendSrsType SrsType, 
        string SessionId, string FirstSessionId, SESSION_PROGRESS Progress, SESSION_RESULT Result, string KibanaHeader)
    {
        bool bRet = false;
        ulong questionNaireId = 0;

        string content;
        int statusCode = 0;
        int resultCode = 0;
        ApiQuerySessionUpdate query = new ApiQuerySessionUpdate
        {
            DeviceUUID = this._envData.DeviceUUID,
            DeviceName = this._envData.DeviceName,
            Category = (uint)Category,
            Option = ConvertCnnTypeToSessionOpt(CntType, SrsType),
            Progress = (int)Progress,
            Result = (int)Result,
            SessionId = SessionId,
            SrcUuid = SrcUuid,
            SrsUuid = SrsUuid
        };
        (statusCode, content) = await Send2CloudAsync(query);

        if (statusCode != 0)
        {
            CLogger.LOG_DEBUG(ModuleName, "Response content:- \n\n" + content + "\n");

            var result = new ApiResultBase(content);
            resultCode = result.Result ?? 0;
            if (!result.IsSuccess())
            {
                CLogger.LOG_ERR(ModuleName, $"Failed to do session update, error : {resultCode}");
            }
            // Read regardless of success, so a failed update can still return a questionnaire id
            // if the reply includes one.
            questionNaireId = result.Commands.QuestionNaireId ?? 0UL;
            bRet = true;
        }

        return (bRet, questionNaireId);
    }

    /// <summary>
    /// Sends the subject and notes for a session as a POST. The method is set here on the query
    /// object, so Send2CloudAsync attaches the body.
    /// </summary>
    public async Task<(int, int, string)> SendSessionNote(string sessionId, string subject, string notes)
    {
        string content;
        int statusCode = 0;
        int resultCode = 0;
        ApiQuerySessionNote query = new ApiQuerySessionNote
        {
            DeviceUUID = this._envData.DeviceUUID,
            DeviceName = this._envData.DeviceName,
            SessionId = sessionId,
            Subject = subject,
            Notes = notes,
            Method = HttpMethod.Post
        };
        (statusCode, content) = await Send2CloudAsync(query);
        if (statusCode != 0)
        {
            CLogger.LOG_DEBUG(ModuleName, "Response content:- \n\n" + content + "\n");
            var result = new ApiResultBase(content);
            resultCode = result.Result ?? 0;
            if (!result.IsSuccess())
            {
                CLogger.LOG_ERR(ModuleName, $"Failed to send session notes, error : {resultCode}");
            }
        }

        return (statusCode, resultCode, content);
    }

    /// <summary>
    /// The DoSrcAction wrappers put the target server's UUID in DeviceUUID instead of this device's
    /// UUID, and set no DeviceName unless the action needs one.
    /// </summary>
    public async Task<(int, int, string)> DoSrcActionWakeup(string srsUuid)
    {
        string content;
        int statusCode = 0;
        int resultCode = 0;
        ApiSrcActionWakeupSrs query = new ApiSrcActionWakeupSrs
        {
            DeviceUUID = srsUuid,
        };
        (statusCode, content) = await Send2CloudAsync(query);
        if (statusCode != 0)
        {
            CLogger.LOG_DEBUG(ModuleName, "Response content:- \n\n" + content + "\n");
            var result = new ApiResultBase(content);
            resultCode = result.Result ?? 0;
            if (!result.IsSuccess())
            {
                CLogger.LOG_ERR(ModuleName, $"Failed to do src action wakeup srs, error : {resultCode}");
            }
        }

        return (statusCode, resultCode, content);
    }

    /// <summary>
    /// Parses the reply with ApiResultSrcAction rather than ApiResultBase, as do the restart,
    /// disconnect, note and rename actions below.
    /// </summary>
    public async Task<(int, int, string)> DoSrcActionDeleteSrs(string srsUuid)
    {
        string content;
        int statusCode = 0;
        int resultCode = 0;
        ApiSrcActionDeleteSrs query = new ApiSrcActionDeleteSrs
        {
            DeviceUUID = srsUuid,
        };
        (statusCode, content) = await Send2CloudAsync(query);
        if (statusCode != 0)
        {
            CLogger.LOG_DEBUG(ModuleName, "Response content:- \n\n" + content + "\n");
            var result = new ApiResultSrcAction(content);
            resultCode = result.Result ?? 0;
            if (!result.IsSuccess())
            {
                CLogger.LOG_ERR(ModuleName, $"Failed to do src action del srs, error : {resultCode}");
            }
        }

        return (statusCode, resultCode, content);
    }

    // mode : ApiSrcActionRestartSrs.RestartMode
    public async Task<(int, int, string)> DoSrcActionRestartSrs(string srsUuid, int mode)
    {
        string content;
        int statusCode = 0;
        int resultCode = 0;
        ApiSrcActionRestartSrs query = new ApiSrcActionRestartSrs
        {
            DeviceUUID = srsUuid,
            Mode = (ApiSrcActionRestartSrs.RestartMode)mode
        };
        (statusCode, content) = await Send2CloudAsync(query);
        if (statusCode != 0)
        {
            CLogger.LOG_DEBUG(ModuleName, "Response content:- \n\n" + content + "\n");
            var result = new ApiResultSrcAction(content);
            resultCode = result.Result ?? 0;
            if (!result.IsSuccess())
            {
                CLogger.LOG_ERR(ModuleName, "Failed to do src action restart srs mode:{0}, error:{1}", mode, resultCode);
            }
        }

        return (statusCode, resultCode, content);
    }

    public async Task<(int, int, string)> DoSrcActionForceDisconnectSrs(string srsUuid)
    {
        string content;
        int statusCode = 0;
        int resultCode = 0;
        ApiSrcActionForceDisconnectSrs query = new ApiSrcActionForceDisconnectSrs
        {
            DeviceUUID = srsUuid,
        };
        (statusCode, content) = await Send2CloudAsync(query);
        if (statusCode != 0)
        {
            CLogger.LOG_DEBUG(ModuleName, "Response content:- \n\n" + content + "\n");
            var result = new ApiResultSrcAction(content);
            resultCode = result.Result ?? 0;
            if (!result.IsSuccess())
            {
                CLogger.LOG_ERR(ModuleName, "Failed to do src action force disconnect srs , error:{0}", resultCode);
            }
        }

        return (statusCode, resultCode, content);
    }

    public async Task<(int, int, string)> DoSrcActionNoteSrs(string srsUuid, string note)
    {
        string content;
        int statusCode = 0;
        int resultCode = 0;
        ApiSrcActionUpdateSrsNote query = new ApiSrcActionUpdateSrsNote
        {
            DeviceUUID = srsUuid,
            Note = note
        };
        (statusCode, content) = await Send2CloudAsync(query);
        if (statusCode != 0)
        {
            CLogger.LOG_DEBUG(ModuleName, "Response content:- \n\n" + content + "\n");
            var result = new ApiResultSrcAction(content);
            resultCode = result.Result ?? 0;
            if (!result.IsSuccess())
            {
                CLogger.LOG_ERR(ModuleName, "Failed to do src action update srs note, error:{0}", resultCode);
            }
        }

        return (statusCode, resultCode, content);
    }

    public async Task<(int, int, string)> DoSrcActionRenameSrs(string srsUuid, string newName)
    {
        string content;
        int statusCode = 0;
        int resultCode = 0;
        // DeviceName carries the new name for the target server, not this device's name.
        ApiSrcActionRenameSrs query = new ApiSrcActionRenameSrs
        {
            DeviceUUID = srsUuid,
            DeviceName = newName
        };
        (statusCode, content) = await Send2CloudAsync(query);
        if (statusCode != 0)
        {
            CLogger.LOG_DEBUG(ModuleName, "Response content:- \n\n" + content + "\n");
            var result = new ApiResultSrcAction(content);
            resultCode = result.Result ?? 0;
            if (!result.IsSuccess())
            {
                CLogger.LOG_ERR(ModuleName, "Failed to do src action rename srs note, error:{0}", resultCode);
            }
        }

        return (statusCode, resultCode, content);
    }

    public async Task<(int, int, string)> DoSrcActionUpgradeSrs(string srsUuid)
    {
        string content;
        int statusCode = 0;
        int resultCode = 0;
        ApiSrcActionUpgradeSrs query = new ApiSrcActionUpgradeSrs
        {
            DeviceUUID = srsUuid
        };
        (statusCode, content) = await Send2CloudAsync(query);
        if (statusCode != 0)
        {
            CLogger.LOG_DEBUG(ModuleName, "Response content:- \n\n" + content + "\n");
            var result = new ApiResultBase(content);
            resultCode = result.Result ?? 0;
            if (!result.IsSuccess())
            {
                CLogger.LOG_ERR(ModuleName, $"Failed to do src action upgrade srs, error : {resultCode}");
            }
        }

        return (statusCode, resultCode, content);
    }

    public async Task<(int, int, string)> SendUpgradeTrial(string team)
    {
        int resultCode = 0;
        ApiUpgradeTrial query = new ApiUpgradeTrial { DeviceUUID = this._envData.DeviceUUID, DeviceName = this._envData.DeviceName, QueryID = team};
        (int statusCode, string resp) = await Send2CloudAsync(query);
        if (statusCode != 0)
        {
            CLogger.LOG_DEBUG(ModuleName, "Response content:- \n\n" + resp + "\n");
            var result = new ApiResultUpgradeTrial(resp);
            resultCode = result.Result ?? 0;
            if (!result.IsSuccess())
            {
                CLogger.LOG_ERR(ModuleName, $"Failed to send upgrade trial, error : {resultCode}");
            }
        }

        return (statusCode, resultCode, resp);
    }

    /// <summary>
    /// Returns only the raw HTTP status and body; unlike the other wrappers, it does not parse or
    /// log the reply.
    /// </summary>
    public async Task<(int, string)> SendUpgradeSRS(string srsUuid)
    {
        ApiUpgradeSRS query = new ApiUpgradeSRS { DeviceUUID = srsUuid };
        (int statusCode, string resp) = await Send2CloudAsync(query);
        return (statusCode, resp);
    }

    /// <summary>
    /// Logs the result code at info level whether or not the backend reports success.
    /// </summary>
    public async Task<(int, int, string)> ForceDisconnectSrc(string targetSrcUUID)
    {
        string content;
        int statusCode = 0;
        int resultCode = 0;
        ApiForceDisconnectSrc query = new ApiForceDisconnectSrc
        {
            DeviceUUID = this._envData.DeviceUUID,
            DeviceName = this._envData.DeviceName,
            TargetSrcUUID = targetSrcUUID
        };
        (statusCode, content) = await Send2CloudAsync(query);
        if (statusCode != 0)
        {
            CLogger.LOG_DEBUG(ModuleName, "Response content:- \n\n" + content + "\n");
            var result = new ApiResultBase(content);
            resultCode = result.Result ?? 0;
            CLogger.LOG_INFO(ModuleName, "Force disconnect src:{0}, error:{1}", targetSrcUUID, resultCode);
        }

        return (statusCode, resultCode, content);
    }
    /// <summary>
    /// A non-empty list makes this an update. The UUIDs are added, and the call is sent as a PUT to
    /// the update API with the given remove flag. A null or empty list makes it a plain GET of the
    /// current preferences with remove forced to false.
    /// </summary>
    public async Task<(int, int, string)> Preference(List<string>? listTargetSrsUUID, bool remove)
    {
        string content;
        int statusCode = 0;
        int resultCode = 0;
        ApiPreference query = new ApiPreference
        {
            DeviceUUID = this._envData.DeviceUUID,
            DeviceName = this._envData.DeviceName,
        };
        if(listTargetSrsUUID != null && listTargetSrsUUID.Count > 0)
        {
            // add or remove
            foreach(string srsUuid in listTargetSrsUUID)
            {
                query.SrsUuidList.Add(srsUuid);
            }
            query.Api = ApiFulogDefine.API_PREFERENCE_UPDATE;
            query.Remove = remove;
            query.Method = HttpMethod.Put;
        }
        else
        {
            // get only
            query.Api = ApiFulogDefine.API_PREFERENCE_GET;
            query.Remove = false;
            query.Method = HttpMethod.Get;
        }
        (statusCode, content) = await Send2CloudAsync(query);
        if (statusCode != 0)
        {
            CLogger.LOG_DEBUG(ModuleName, "Response content:- \n\n" + content + "\n");
            var result = new ApiResultPreference(content);
            resultCode = result.Result ?? 0;
            // Logs the input count, the remove flag as 1 or 0, the result code, and the sizes of
            // the favorite, updated and failed lists from the parsed reply.
            CLogger.LOG_INFO(ModuleName, "User preference in:{0}, rm:{1}, error:{2}, out:{3},{4},{5}",
                listTargetSrsUUID?.Count ?? 0, remove ? 1 : 0, resultCode, result.Data.FavoriteComputers.Count, result.Data.UpdatedComputers.Count, result.Data.FailedComputers.Count);
        }

        return (statusCode, resultCode, content);
    }
    

    public async Task<(int, int, string)> StreamerDetails(string srsUuid)
    {
        string content;
        int statusCode = 0;
        int resultCode = 0;
        // ApiServer takes the API id in its constructor. The target server is passed as
        // ServerUUID, while DeviceUUID stays this device.
        ApiServer query = new ApiServer(ApiFulogDefine.API_SRS_DETAILS)
        {
            DeviceUUID = this._envData.DeviceUUID,
            DeviceName = this._envData.DeviceName,
            ServerUUID = srsUuid,
        };
        (statusCode, content) = await Send2CloudAsync(query);
        if (statusCode != 0)
        {
            CLogger.LOG_DEBUG(ModuleName, "Response content:- \n\n{0}\n", content);
            var result = new ApiResultBase(content);
            resultCode = result.Result ?? 0;
            CLogger.LOG_INFO(ModuleName, "Streamer details error:{0}", resultCode);
        }

        return (statusCode, resultCode, content);
    }

    public async Task<(int, int, string)> CheckForUpdate()
    {
        string content;
        int statusCode = 0;
        int resultCode = 0;
        // Only the device UUID is set; DeviceName is left at the query's default.
        ApiCheckForUpdate query = new ApiCheckForUpdate(ApiFulogDefine.API_CHECK_UPDATE)
        {
            DeviceUUID = this._envData.DeviceUUID,
        };
        (statusCode, content) = await Send2CloudAsync(query);
        if (statusCode != 0)
        {
            CLogger.LOG_DEBUG(ModuleName, "Response content:- \n\n{0}\n", content);
            var result = new ApiResultBase(content);
            resultCode = result.Result ?? 0;
            CLogger.LOG_INFO(ModuleName, "Check for update error:{0}", resultCode);
        }

        return (statusCode, resultCode, content);
    }

    /// <summary>
    /// Sent as a POST carrying the target server UUID, the requested function and a window name
    /// taken from serverName.
    /// </summary>
    public async Task<(int, int, string)> PremiumSession(string srsUuid, ApiPremiumSession.Function func, string serverName)
    {
        string content;
        int statusCode = 0;
        int resultCode = 0;
        ApiPremiumSession query = new ApiPremiumSession(ApiFulogDefine.API_PREMIUM_SESSION)
        {
            DeviceUUID = this._envData.DeviceUUID,
            DeviceName = this._envData.DeviceName,
            Method = HttpMethod.Post,
            ServerUUID = srsUuid,
            Func = func,
            WindowName = serverName
            
        };
        (statusCode, content) = await Send2CloudAsync(query);
        if (statusCode != 0)
        {
            CLogger.LOG_DEBUG(ModuleName, "Response content:- \n\n" + content + "\n");
            var result = new ApiResultBase(content);
            resultCode = result.Result ?? 0;
            if (!result.IsSuccess())
            {
                CLogger.LOG_ERR(ModuleName, $"Failed to create premium session, error : {resultCode}");
            }
        }

        return (statusCode, resultCode, content);
    }

    /// <summary>
    /// A null template is allowed only for List; any other function with a null template logs and
    /// returns (0, 0, ""), the same as a transport failure. Write is resolved to Update when the
    /// template has a positive Id and to Create otherwise. The request method is always set to GET.
    /// </summary>
    public async Task<(int, int, string)> SosInvitationTemplate(ApiSosInvitation.Function func, SosInviteTemplate? template)
    {
        if (template == null && func != ApiSosInvitation.Function.List)
        {
            CLogger.LOG_ERR(ModuleName, "Arg error!!");
            return (0, 0, string.Empty);
        }
        if (func == ApiSosInvitation.Function.Write)
        {
            // Reached only when template is non-null, because the earlier check returns for a null
            // template with any function except List.
            func = template.Id > 0 ? ApiSosInvitation.Function.Update : ApiSosInvitation.Function.Create;
        }

        string content = string.Empty;
        int statusCode = 0;
        int resultCode = 0;
        var query = new ApiSosInvitation
        {
            DeviceUUID = this._envData.DeviceUUID,
            DeviceName = this._envData.DeviceName,
            Method = HttpMethod.Get,
            Func = func,
            Id = template?.Id ?? 0,
            Name = template?.Name,
            Subject = template?.Subject,
            Body = template?.Body,
        };
        (statusCode, content) = await Send2CloudAsync(query);
        if (statusCode != 0)
        {
            CLogger.LOG_DEBUG(ModuleName, $"Response content:- \n\n{content}\n");
            var result = new ApiResultBase(content);
            resultCode = result.Result ?? 0;
            if (!result.IsSuccess())
            {
                CLogger.LOG_ERR(ModuleName, "{0}, error:{1}", query.FuncDescription, resultCode);
            }
        }

        return (statusCode, resultCode, content);
    }

    /// <summary>
    /// No device fields are set; the API id alone is passed to the constructor.
    /// </summary>
    public async Task<(int, int, string)> TeamList()
    {
        string content;
        int statusCode = 0;
        int resultCode = 0;
        ApiGetTeamList query = new ApiGetTeamList(ApiFulogDefine.API_TEAM_LIST);
        (statusCode, content) = await Send2CloudAsync(query);
        if (statusCode != 0)
        {
            CLogger.LOG_DEBUG(ModuleName, "Response content:- \n\n{0}\n", content);
            var result = new ApiResultBase(content);
            resultCode = result.Result ?? 0;
            CLogger.LOG_INFO(ModuleName, "get team list error:{0}", resultCode);
        }

        return (statusCode, resultCode, content);
    }
    /// <summary>
    /// A null list is rejected with (0, 0, ""). An empty list is still sent, with no UUIDs
    /// attached. Each UUID is added in order, and duplicates are kept.
    /// </summary>
    public async Task<(int, int, string)> AssignTag(int tagId, List<string>? srsUuids)
    {
        string content = string.Empty;
        int statusCode = 0;
        int resultCode = 0;
        if(srsUuids == null)
        {
            CLogger.LOG_ERR(ModuleName, "[AssignTag] Arg error!!");
            return (0, 0, string.Empty);
        }
        var query = new ApiAssignTag
        {
            DeviceUUID = this._envData.DeviceUUID,
            DeviceName = this._envData.DeviceName,
            TagId = tagId
        };
        foreach(string srsUuid in srsUuids)
        {
            query.SrsUuids.Add(srsUuid);
        }
        (statusCode, content) = await Send2CloudAsync(query);
        if (statusCode != 0)
        {
            CLogger.LOG_DEBUG(ModuleName, "Response content:- \n\n" + content + "\n");
            var result = new ApiResultBase(content);
            resultCode = result.Result ?? 0;
            if (!result.IsSuccess())
            {
                CLogger.LOG_ERR(ModuleName, "error:{0}", resultCode);
            }
        }

        return (statusCode, resultCode, content);
    }

    /// <summary>
    /// One entry point for tag operations. The operation, id, name and kind all go to the query,
    /// and name and kind default to "" and Computer.
    /// </summary>
    public async Task<(int, int, string)> TagsOp(ApiTags.TagOp op, int tagId, string name = "", StbGroupKind kind = StbGroupKind.Computer)
    {
        string content = string.Empty;
        int statusCode = 0;
        int resultCode = 0;
        
        var query = new ApiTags
        {
            DeviceUUID = this._envData.DeviceUUID,
            DeviceName = this._envData.DeviceName,
            Operation = op,
            TagId = tagId,
            TagName = name,
            TagKind = kind
        };
      
        (statusCode, content) = await Send2CloudAsync(query);
        if (statusCode != 0)
        {
            CLogger.LOG_DEBUG(ModuleName, "Response content:- \n\n" + content + "\n");
            var result = new ApiResultBase(content);
            resultCode = result.Result ?? 0;
            if (!result.IsSuccess())
            {
                CLogger.LOG_ERR(ModuleName, "error:{0}", resultCode);
            }
        }

        return (statusCode, resultCode, content);
    }

    /// <summary>
    /// A null serverIds sends the query with an empty server list rather than rejecting the call.
    /// </summary>
    public async Task<(int, int, string)> ScriptTaskList(int stbTeamId, List<int>? serverIds)
    {
        string content = string.Empty;
        int statusCode = 0;
        int resultCode = 0;

        var query = new ApiScriptTaskList
        {
            DeviceUUID = this._envData.DeviceUUID,
            DeviceName = this._envData.DeviceName,
            StbTeamId = stbTeamId,
        };

        if(serverIds != null)
        {
            foreach(int serverId in serverIds)
            {
                query.ServerIds.Add(serverId);
            }
        }
        (statusCode, content) = await Send2CloudAsync(query);
        if (statusCode != 0)
        {
            CLogger.LOG_DEBUG(ModuleName, "Response content:- \n\n" + content + "\n");
            var result = new ApiResultBase(content);
            resultCode = result.Result ?? 0;
            if (!result.IsSuccess())
            {
                CLogger.LOG_ERR(ModuleName, "error:{0}", resultCode);
            }
        }

        return (statusCode, resultCode, content);
    }
    
    /// <summary>
    /// Same shape as ScriptTaskList, plus the id of the script task to run. A null serverIds again
    /// means no servers are attached.
    /// </summary>
    public async Task<(int, int, string)> RunScriptTask(int stbTeamId, List<int>? serverIds, int scriptTaskId)
    {
        string content = string.Empty;
        int statusCode = 0;
        int resultCode = 0;

        var query = new ApiRunScriptTask
        {
            DeviceUUID = this._envData.DeviceUUID,
            DeviceName = this._envData.DeviceName,
            StbTeamId = stbTeamId,
            ScriptTaskId = scriptTaskId,
        };

        if (serverIds != null)
        {
            foreach (int serverId in serverIds)
            {
                query.ServerIds.Add(serverId);
            }
        }
        (statusCode, content) = await Send2CloudAsync(query);
        if (statusCode != 0)
        {
            CLogger.LOG_DEBUG(ModuleName, "Response content:- \n\n" + content + "\n");
            var result = new ApiResultBase(content);
            resultCode = result.Result ?? 0;
            if (!result.IsSuccess())
            {
                CLogger.LOG_ERR(ModuleName, "error:{0}", resultCode);
            }
        }

        return (statusCode, resultCode, content);
    }

    /// <summary>
    /// If the query's API id is the echo API, GetHost routes it to Host and AddHeader leaves out
    /// Authorization, so it works before login.
    /// </summary>
    public async Task<(int, int, string)> GlobalLookupEcho()
    {
        string content = string.Empty;
        int statusCode = 0;
        int resultCode = 0;

        var query = new ApiGlobalLookupEcho
        {
            DeviceUUID = this._envData.DeviceUUID,
            DeviceName = this._envData.DeviceName,
        };

        (statusCode, content) = await Send2CloudAsync(query);
        if (statusCode != 0)
        {
            CLogger.LOG_DEBUG(ModuleName, "Response content:- \n\n" + content + "\n");
            var result = new ApiResultBase(content);
            resultCode = result.Result ?? 0;
            if (!result.IsSuccess())
            {
                CLogger.LOG_ERR(ModuleName, "error:{0}", resultCode);
            }
        }

        return (statusCode, resultCode, content);
    }
    /// <summary>
    /// Carries the purpose, query id and build mode along with the user agent. The raw reply is
    /// returned for the caller, which can pass the parsed lookup result to ApplyFqdn.
    /// </summary>
    public async Task<(int, int, string)> LookupRegion(LookupPurpose purpose, string queryId, LookupBuildMode buildMode)
    {
        string content = string.Empty;
        int statusCode = 0;
        int resultCode = 0;

        var query = new ApiLookup
        {
            DeviceUUID = this._envData.DeviceUUID,
            DeviceName = this._envData.DeviceName,
            UserAgent = this._envData.UserAgent,
            QueryPurpose = purpose,
            QueryID = queryId,
            LookupBuild = buildMode,
        };
        (statusCode, content) = await Send2CloudAsync(query);
        if (statusCode != 0)
        {
            CLogger.LOG_DEBUG(ModuleName, "Response content:- \n\n" + content + "\n");
            var result = new ApiResultBase(content);
            resultCode = result.Result ?? 0;
            if (!result.IsSuccess())
            {
                CLogger.LOG_ERR(ModuleName, "error:{0}", resultCode);
            }
        }

        return (statusCode, resultCode, content);
    }
    /// <summary>
    /// Asks about one region code with the build mode fixed to Internal.
    /// </summary>
    public async Task<(int, int, string)> InquireRegionInfo(string regionCode)
    {
        string content = string.Empty;
        int statusCode = 0;
        int resultCode = 0;

        var query = new ApiInquireRegionInfo
        {
            DeviceUUID = this._envData.DeviceUUID,
            DeviceName = this._envData.DeviceName,
            RegionCode = regionCode,
            UserAgent = this._envData.UserAgent,
            LookupBuild = LookupBuildMode.Internal,
        };
        (statusCode, content) = await Send2CloudAsync(query);
        if (statusCode != 0)
        {
            CLogger.LOG_DEBUG(ModuleName, "Response content:- \n\n" + content + "\n");
            var result = new ApiResultBase(content);
            resultCode = result.Result ?? 0;
            if (!result.IsSuccess())
            {
                CLogger.LOG_ERR(ModuleName, "error:{0}", resultCode);
            }
        }

        return (statusCode, resultCode, content);
    }
    
    #endregion // spos api wrapper

    /// <summary>
    /// Maps a backend result code to a local error. Only 43409 has an explicit mapping, to the
    /// insufficient concurrent license error. Every other code, including 0, returns defaultCode,
    /// which defaults to ERROR_UNKNOWN.
    /// </summary>
    public static ERROR_RESULT FromBackendError(int resultCode, ERROR_RESULT defaultCode = ERROR_RESULT.ERROR_UNKNOWN) 
    {
        switch (resultCode)
        {
            case 43409:
                return ERROR_RESULT.ERROR_BEAPI_INSUFFICIENT_CONCURRENT_LICENSE;
            default:
                break;
        }
        return defaultCode;
    }
}
