/*
 * Keeps the client's cloud settings in step with a backend-probing server object and with a
 * control object that makes API calls. The constructor runs Init, which rebuilds the server
 * object, fills CloudSettings from it, resets the tracking endpoints and then starts infra-gen
 * detection. OnUpdateInfraGenResult records the detection status and passes the reported URL to
 * UpdateBEServerUrl. That method splits the URL into host and port, writes them into BaseSettings
 * and pushes the settings into CloudControl through SetBaseSettings, which creates CloudControl on
 * first use. LookupRegion calls through CloudControl and applies the FQDN from a successful reply.
 */
using System.Threading.Tasks;
using solmetix.Log;
using solmetix.definitions;
using solmetix.Utilities;
using solmetix.ViewModel;

namespace solmetix.Cloud
{
    public class CloudManager : ILogSource, ICloudServerListener
    {
        public enum ApiServerType
        {
            Fulong = 0,
            Lookup = 1,
        }
        /// <summary>
        /// Replaced on every CreateCloudServerObject; _lock guards only the tracking endpoint
        /// update.
        /// </summary>
        CloudServer _cloudServer = null;
        readonly object _lock = new object();
        /// <summary>
        /// With null settings a fresh CloudInfo is used and BaseSettings stays null, so
        /// UpdateBEServerUrl returns false and never creates CloudControl.
        /// </summary>
        public CloudManager(ClientBaseSetting baseSettings)
        {
            if (baseSettings != null)
            {
                BaseSettings = baseSettings;
                CloudSettings = baseSettings.CloudInformation;
            }
            else
            {
                CloudSettings = new ClientBaseSetting.CloudInfo();
            }

            Init();
        }

        public ClientBaseSetting BaseSettings { get; set; }
        public ClientBaseSetting.CloudInfo CloudSettings { get; set; }
        public CloudCtrl CloudControl { get; set; }
        public int CloudServerStatus { get; set; }
        public string ModuleName
        {
            get { return "CloudMgr"; }
        }
        public void OnUpdateInfraGenResult(int result, uint infraGenStatus, string url)
        {
            if (result == 2 || result == 1)
            {
                CLogger.LOG_INFO(ModuleName, "Update infra gen rc({0}) status [{1:X8}]>>[{2:X8}] backend[{3}]", result, CloudSettings.InfraGenStatus, infraGenStatus, string.IsNullOrEmpty(url) ? "-" : url);
                CloudSettings.InfraGenStatus = infraGenStatus;
                CloudServerStatus = 1; // update the cloud server is ready
                UpdateBEServerUrl(ApiServerType.Lookup, url, false);
                return;
            }
            CloudServerStatus = result;
        }

        public bool IsProbing()
        {
            if (_cloudServer == null) return false;
            return _cloudServer.IsRunning();
        }

        #region public function
        public void Init()
        {
            // The order matters: DetectInfraGen needs the server object that ReloadServerInfo
            // creates.
            ReloadServerInfo();
            _cloudServer.DetectInfraGen();
        }

        public void ReloadServerInfo()
        {
            CreateCloudServerObject();
            // Empty strings select the built-in defaults, so a reload discards any tracking
            // endpoints set earlier through this method.
            UpdateTrackingServer("", "");
        }

        public void UpdateTrackingServer(string trackingAPI, string trackingCas)
        {
            lock (_lock)
            {
                // Only the survey endpoint depends on whether the build is RTM.
                string tracking_api = "https://tracking-api.example/api/fulong",
                        tracking_cas = Consts.IsRTM ? "https://cas.example/survey" : "https://cas-test.example/survey";

                CloudSettings.TrackingAPI = string.IsNullOrEmpty(trackingAPI) ? tracking_api : trackingAPI;
                CloudSettings.TrackingCas = string.IsNullOrEmpty(trackingCas) ? tracking_cas : trackingCas;
                // Normalizing after the choice applies the same scheme rule to caller values and
                // to defaults.
                CloudSettings.TrackingAPI = VerifyServerProtocol(CloudSettings.TrackingAPI);
                CloudSettings.TrackingCas = VerifyServerProtocol(CloudSettings.TrackingCas);
            }
        }

        public string VerifyServerProtocol(string url)
        {
            // if no protocol, default use https
            if (!url.StartsWith("http://") && !url.StartsWith("https://"))
            {
                return "https://" + url;
            }

            // otherwise, http->https
            return url.Replace("http://", "https://");
        }
        #endregion

        #region private function
        private void CreateCloudServerObject()
        {
            // destroy
            DestroyCloudServerObject();

            // isEP is true only for the two enterprise product lines.
            bool isEP = false;
            switch (Consts.PRODUCT_LINE)
            {
                case Consts.ProductLine.Enterprose:
                case Consts.ProductLine.EnterpriseOnPremise:
                    {
                        isEP = true;
                    }
                    break;
                default:
                    {
                        isEP = false;
                    }
                    break;
            }

            // create
            _cloudServer = new CloudServer(isEP, CloudSettings.EnableGlobalLookup, Consts.IsRTM);
            // update http user agent
            _cloudServer.HttpUserAgent = CloudSettings.UserAgent;
            // update infragen pendding
            _cloudServer.SetForceInfraGen(CloudSettings.ForceInfraGen);

            // register listener for GL query
            _cloudServer.RegisterListener(this);

            // load and converge info
            _cloudServer.LoadInfo();

            // These values are copied after LoadInfo, so they reflect what the server object
            // settled on.
            CloudSettings.BackendTimeout = _cloudServer.HttpTimeout;
            CloudSettings.BackendTimeoutConnect = _cloudServer.HttpConnectTimeout;
            CloudSettings.BackendTimeoutServers = _cloudServer.HttpServersTimeout;

            // Global lookup internal mode is on in every non-RTM build.
            CloudSettings.GLInternalMode = Consts.IsRTM ? false : true;

            CloudSettings.EncryptCap = _cloudServer.EncryptCap;
            CloudSettings.ServerType = _cloudServer.ServerType;
            CloudSettings.InfraGenStatus = _cloudServer.GetInfraGenStatus();


            // On failure the previous PrivateKey and PublicKey in CloudSettings are kept, and only
            // the error is logged.
            if (common.SensitiveDataEndec.GenerateKeyPair(common.SensitiveDataEndec.SensitiveDataType.Credential, CloudSettings.DeviceUUID, out string privateKey, out string publicKey))
            {
                CloudSettings.PrivateKey = privateKey;
                CloudSettings.PublicKey = publicKey;
            }
            else
            {
                CLogger.LOG_ERR(ModuleName, "Failed to gen key({0})", Win32.GetLastError());
            }

            // The per-session AES key is a hash of the current UTC time and 32 random bytes. For
            // example, 1700000000 s and 42 ms give "1700000000-42-" followed by the random bytes in
            // base64, whose hash becomes ByAesKey. A new key is made each time the server object is
            // rebuilt.
            var cur = System.DateTimeOffset.UtcNow;
            long unix_seconds = cur.ToUnixTimeSeconds();
            long millisecond = cur.Millisecond;
            var rnd = new byte[32];
            using (var rng = System.Security.Cryptography.RandomNumberGenerator.Create())
            {
                rng.GetBytes(rnd);
            }
            var src = string.Format("{0}-{1}-{2}", unix_seconds, millisecond, System.Convert.ToBase64String(rnd));
            common.SensitiveDataEndec.MySha(System.Text.Encoding.UTF8.GetBytes(src), out byte[] aesKey);
            CloudSettings.ByAesKey = aesKey;

            // verify server import is correct!
            var info = _cloudServer.GetInfo();
            // The loaded backend address is applied as the lookup server without a registry write;
            // if BaseSettings is null, nothing changes.
            UpdateBEServerUrl(ApiServerType.Lookup, info, false);
            CLogger.LOG_INFO(ModuleName, "Backend [{0}]", info);
            CLogger.LOG_INFO(ModuleName, "Backend RTM({0})GL({1}/1-Mode:{2}) type({3:X02}) timeout({4}/c:{5}/s:{6})", Consts.IsRTM ? 1 : 0,
                                                CloudSettings.EnableGlobalLookup ? 1 : 0, CloudSettings.GLInternalMode ? 1 : 0, (uint)CloudSettings.ServerType,
                                                CloudSettings.BackendTimeout, CloudSettings.BackendTimeoutConnect, CloudSettings.BackendTimeoutServers);

            CheckAutoIgnoredSSLCertFlag(CloudSettings.FullCloudServerUrl);
        }

        private void DestroyCloudServerObject()
        {
            if (_cloudServer != null)
            {
                _cloudServer.UnregisterListener(this);
                _cloudServer = null;
            }
        }

        /// <summary>
        /// header the original server fqdn and port, the env data CloudInformation::CloudServerUrl will replace with new fqdn
        /// </summary>
        public bool UpdateBEServerUrl(ApiServerType type, string url, bool toSave = true)
        {
            if (string.IsNullOrEmpty(url) || BaseSettings == null)
                return false;

            // convert url to CloudServerUrl type format
            string cloudSrvUrl = url;
            // When no port parses, 443 is used.
            int port = 443;
            bool bSplit = true;

            // format: http(s)://[fqdn][:port]
            cloudSrvUrl = cloudSrvUrl.Replace("http://", "").Replace("https://", "");

            if (cloudSrvUrl.Length <= 0)
                return false;

            // there is port setting
            int findColon = cloudSrvUrl.IndexOf(':');
            // Only the text after the first colon is parsed as the port. For example, "h:9000"
            // gives host "h" and port 9000, while "h:8443/" fails to parse and keeps 443 with host
            // "h". A colon at index 0 is not treated as a separator, so ":80" stays whole as the
            // host.
            if (findColon > 0)
            {
                int portVal = 0;
                // check parser port is reasonable
                if ((findColon + 1) < cloudSrvUrl.Length && int.TryParse(cloudSrvUrl.Substring(findColon + 1), out portVal))
                {
                    port = portVal;
                }

                cloudSrvUrl = cloudSrvUrl.Substring(0, findColon);
                if (cloudSrvUrl.Length <= 0)
                {
                    bSplit = false;
                }
            }

            // meet conditions
            if (bSplit)
            {
                // When a custom API FQDN is configured, the server object may swap the host, and
                // the swap is logged.
                if (!string.IsNullOrEmpty(_cloudServer.CustomApiFQDN))
                {
                    string newCloudSrv = cloudSrvUrl;
                    if (_cloudServer.ReplacedCustomApiFQDN(ref newCloudSrv))
                    {
                        CLogger.LOG_INFO(ModuleName, "applied custom fqdn:{0}->{1},api server type:{2}", cloudSrvUrl, newCloudSrv, (int)type);
                        cloudSrvUrl = newCloudSrv;
                    }
                }

                // Fulong sets the login host with an https scheme and drops the port; Lookup sets
                // the cloud server host and port separately.
                if (type == ApiServerType.Fulong)
                {
                    BaseSettings.LoginInformation.Host = "https://" + cloudSrvUrl;
                }
                else
                {
                    BaseSettings.CloudInformation.CloudServerUrl = cloudSrvUrl;
                    BaseSettings.CloudInformation.CloudServerPort = port;
                }

                // Inside this class both callers pass false, so only outside callers that use the
                // default write the full URL to the current user's registry key.
                if (toSave)
                {
                    var regObject = new CRegistry(Microsoft.Win32.RegistryHive.CurrentUser, Consts.REG_KEY_PATH);
                    regObject.SetStringValue("SPTURL", CloudSettings.FullCloudServerUrl);
                }
                // update to settings
                SetBaseSettings(BaseSettings);
            }
            return bSplit;
        }

        private bool CheckAutoIgnoredSSLCertFlag(string gw)
        {
            return false;
 
        }
        #endregion 

        /// <summary>
        /// On the first call CloudControl is built from the settings; later calls re-import them
        /// into the existing environment data, so references to CloudControl held elsewhere stay
        /// valid.
        /// </summary>
        public void SetBaseSettings(ClientBaseSetting baseSetting)
        {
            BaseSettings = baseSetting;
            if (CloudControl == null)
            {
                CloudCtrl.EnvData envData = new CloudCtrl.EnvData();
                envData.ImportClientBaseSettings(BaseSettings);
                CloudControl = new CloudCtrl(envData);
            }
            else
            {
                // for main -> viewer/session
                CloudControl.EnvironmentData.ImportClientBaseSettings(BaseSettings);
            }
        }
        /// <summary>
        /// Does nothing when no server object exists.
        /// </summary>
        public void ProbeInfraGen()
        {
            if (_cloudServer == null)
                return;

            _cloudServer.DetectInfraGen();
        }

        /// <summary>
        /// Returns the response code, the success value and the raw JSON. Without CloudControl it
        /// returns (410, -1, "") and makes no call. The build mode is RTM or GL depending on
        /// Consts.IsRTM.
        /// </summary>
        public async Task<(int, int, string)> LookupRegion(string id, LookupPurpose purpose)
        {
            int rCode = 410;
            if (CloudControl == null)
            {
                return (rCode, -1, "");
            }

            var res = await CloudControl.LookupRegion(purpose, id, Consts.IsRTM ? LookupBuildMode.RTM : LookupBuildMode.GL);

            rCode = res.Item1;
            var bOK = res.Item2;
            var jsonString = res.Item3;

            ApiResultLookup lookupResult = new ApiResultLookup(jsonString);
            // CloudControl is checked again after the await, and the FQDN is applied only for a
            // valid, successful reply; the code and JSON are returned either way.
            if (lookupResult.IsDataValid && lookupResult.IsSuccess() && CloudControl != null)
            {
                CloudControl.ApplyFqdn(lookupResult);
            }

            return (rCode, bOK, jsonString);
        }

    }

}
