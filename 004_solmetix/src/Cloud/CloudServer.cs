/*
 * Chooses and tracks the cloud server host. Settings come from the Reset defaults and the registry
 * (LoadInfo), and GetInfo turns the selected server type into a host prefixed with https and an
 * infrastructure-generation suffix. Four generation bytes live in InfraGenFlag, are packed into
 * one 32-bit value for the registry and the listener, and change through UpdateInfraGenStatus,
 * UpdateCurrentInfraGen and SetForceInfraGen. DetectInfraGen starts the base thread, whose Run
 * probes candidate hosts from the highest generation down, keeps the first that echoes HTTP 200,
 * saves it and reports to the registered listener.
 */
using Microsoft.Win32;
using System;
using System.Collections.Generic;
using System.Reflection;
using solmetix.Common;
using solmetix.definitions;
using solmetix.Log;
using solmetix.Utilities;

namespace solmetix.Cloud
{
    public class CloudServer : BaseThread, ILogSource
    {
        #region DN Server Url Format
        /// <summary>
        /// Formats holding "{0}" get it filled with the generation suffix by PackInfraGenHost. FQDN
        /// formats take company, agent, version digits and a kept "{0}". Custom formats take the
        /// custom domain, and for the non-lookup ones also the agent name and top-level domain,
        /// leaving no suffix slot.
        /// </summary>
        public const string SERVER_URL_FMT_GL_INTERNAL = "st-lookup-v1-internal{0}.api.selrono.com";
        public const string SERVER_URL_FMT_GL_BE_QA = "st-lookup.api.aws-rd{0}.selrono.com";
        public const string SERVER_URL_FMT_GL_DEV = "st-lookup.api.aws-rd{0}.selrono.com";
        public const string SERVER_URL_FMT_GL_FQDN = "{0}-lookup-v1-{1}-src-win-{2}{3}.api.selrono.com";

        // Global Lookup Custom API URL
        public const string SERVER_URL_FMT_GL_CUSTOM = "cus-{0}-lookup-v1-stb-src.api.selrono.com";
        public const string SERVER_URL_FMT_GL_CUSTOM_BE_QA = "cus-{0}-lookup-v1-stb-src.api.aws-rd.selrono.com";

        public const string SERVER_URL_V2_ST = "st2.api.selrono.com";
        public const string SERVER_URL_DEF_ST_INTERNAL = "st-v3-internal.api.selrono.com";
        public const string SERVER_URL_FMT_ST_INTERNAL = "st-v3-internal{0}.api.selrono.com";
        public const string SERVER_URL_FMT_ST_BE_QA = "be-qa{0}.api.selrono.com";
        public const string SERVER_URL_FMT_ST_DEV = "be-dev{0}.internal.example";
        public const string SERVER_URL_FMT_ST_BE_QA2 = "be-qa-aws{0}.api.selrono.com";
        public const string SERVER_URL_FMT_ST_FQDN = "{0}-v3-{1}-src-win-{2}{3}.api.selrono.com";

        public const string SERVER_URL_FMT_ST_CUSTOM = "cus-{0}-v3-{1}-src.api.selrono.{2}";
        public const string SERVER_URL_FMT_ST_CUSTOM_BE_QA = "cus-{0}-v3-{1}-src.api.aws-rd.selrono.{2}";

        #endregion

        #region DN DEF Encrypt Capability
        // "0x101" for plain password string
        public const string ENC_CAP_DEBUGDISABLE = "0x101";
        // "0x707" for AES encrypted password string
        public const string ENC_CAP_DEFAULT = "0x707";
        #endregion

        #region Server Http Constant
        public const int HTTP_PORT_443 = 443;
        public const int HTTP_PORT_80 = 80;
        public const string SERVER_HTTP_SCHEME_HTTP = "http://";
        public const string SERVER_HTTP_SCHEME_HTTPS = "https://";
        /// <summary>
        /// These values are in seconds; Reset and LoadInfo multiply them by 1000, so the properties
        /// hold milliseconds, e.g. 30 becomes 30000.
        /// </summary>
        public const int SERVER_HTTP_TIMEOUT = 30;          // second
        public const int SERVER_HTTP_TIMEOUT_CONNECT = 10;  // second
        public const int SERVER_HTTP_TIMEOUT_UPLOAD = 60;  // second
        public const int SERVER_HTTP_TIMEOUT_SERVERS = 60;
        #endregion

        public const int SERVER_RELAYSTREAM_MAX_RETRY = 5;
        /// <summary>
        /// Applied by PackInfraGenHost only for generations above Min, e.g. generation 3 gives
        /// "-g3" while generation 2 gives no suffix.
        /// </summary>
        public const string INFRA_GEN_SUFFIX_FMT = "-g{0}";

        /// <summary>
        /// Max and Min alias V3 and V2 and set the default probe range of 2 to 3 used by Reset and
        /// GetGLInfraGenList; a larger Highest read from the registry or server widens that range.
        /// </summary>
        public enum InfrastructureGeneration : byte
        {
            V2 = 2,
            V3 = 3,
            V4 = 4,
            Max = V3,
            Min = V2,
        }

        /// <summary>
        /// Holds the four generation bytes in the order they are packed into "CloudInfraGen":
        /// Highest in the top byte, then Lowest and Forced, with Current in the low byte. A Forced
        /// or Current of 0 adds no suffix and no forced floor.
        /// </summary>
        public class InfraGenStatus
        {
            public InfraGenStatus()
            {
                Reset();
            }
            public byte Highest { get; set; }
            public byte Lowest { get; set; }
            public byte Forced { get; set; }
            public byte Current { get; set; }

            public void Reset()
            {
                Highest = (byte)InfrastructureGeneration.Max;
                Lowest = (byte)InfrastructureGeneration.Min;
                Forced = 0;
                Current = 0;
            }
        }

        public InfraGenStatus InfraGenFlag { get; set; } = new InfraGenStatus();

        public CloudServerUrlInfo RegistryUrl { get; private set; } = new CloudServerUrlInfo();

        /// <summary>
        /// The flags are assigned before Reset because Reset reads UseRegistryUrl and IsRTM to pick
        /// the initial ServerType. The custom domain is read once here from the local-machine hive,
        /// while LoadInfo reads the other settings from the current-user hive.
        /// </summary>
        public CloudServer(bool useRegistryUrl, bool globalLookup, bool isRTM)
        {
            UseRegistryUrl = useRegistryUrl;
            GlobalLookup = globalLookup;
            IsRTM = isRTM;

            CustomApiFQDN = LoadCustomApiFQDN();

            _appForceInfraGen = -1;
            _listener = null;

            Reset();
        }

        /// <summary>
        /// Return code of the last detection run, stored as uint; it is 0 after Reset or
        /// ResetResult.
        /// </summary>
        private uint _lastResult = 0;
        /// <summary>
        /// Generation forced by the application through SetForceInfraGen; -1 means none, and
        /// GetForceGenVal combines it with the stored Forced byte.
        /// </summary>
        private Int32 _appForceInfraGen = -1;
        /// <summary>
        /// The single listener told of each detection run that is not aborted; each
        /// RegisterListener call replaces it.
        /// </summary>
        private ICloudServerListener _listener;

        public bool UseRegistryUrl { get; set; }
        public CloudServerType ServerType { get; set; }
        public bool IsRTM { get; set; }
        public bool GlobalLookup { get; set; }

        public string HttpUserAgent { get; set; }
        public int HttpTimeout { get; set; }
        public int HttpConnectTimeout { get; set; }
        public int HttpServersTimeout { get; set; }

        public int RelayStreamConnectRetryCount { get; set; }
        public string EncryptCap { get; set; }
        public string CustomApiFQDN { get; set; }

        #region ILogSource interface
        public string ModuleName
        {
            get
            {
                return "CloudServer";
            }
        }
        #endregion

        /// <summary>
        /// Restores the defaults. ServerType is RegistryUrl when UseRegistryUrl is set, otherwise
        /// Production when IsRTM and Slave1 when not.
        /// </summary>
        public void Reset()
        {
            ServerType = UseRegistryUrl ? CloudServerType.RegistryUrl : (IsRTM ? CloudServerType.Production : CloudServerType.Slave1);
            HttpTimeout = SERVER_HTTP_TIMEOUT * 1000;
            HttpConnectTimeout = SERVER_HTTP_TIMEOUT_CONNECT * 1000;
            HttpServersTimeout = SERVER_HTTP_TIMEOUT_SERVERS * 1000;
            RelayStreamConnectRetryCount = (int)SERVER_RELAYSTREAM_MAX_RETRY;
            EncryptCap = CloudServer.ENC_CAP_DEFAULT;
            InfraGenFlag.Reset();
            RegistryUrl.Reset();
            _lastResult = 0;
        }

        /// <summary>
        /// Overrides the defaults with values under the current-user key. Each missing value falls
        /// back to the constant default, and the timeouts stored in seconds are scaled to
        /// milliseconds.
        /// </summary>
        public void LoadInfo()
        {
            CRegistry r = new CRegistry(RegistryHive.CurrentUser, Consts.REG_KEY_PATH);

            // infra gen
            Int32 infraGenVal = r.GetDWordValue("CloudInfraGen", 0);
            // A stored 0 means nothing was saved, so the Reset bytes stay; e.g. 0x03020003 gives
            // Highest 3, Lowest 2, Forced 0 and Current 3.
            if (infraGenVal != 0)
            {
                InfraGenFlag.Highest = (byte)((infraGenVal >> 24) & 0xFF);
                InfraGenFlag.Lowest = (byte)((infraGenVal >> 16) & 0xFF);
                InfraGenFlag.Forced = (byte)((infraGenVal >> 8) & 0xFF);
                InfraGenFlag.Current = (byte)((infraGenVal) & 0xFF);
                CLogger.LOG_INFO(ModuleName, "[InfraGen] Init infra gen [{0}:{1}:{2}:{3}]", InfraGenFlag.Highest, InfraGenFlag.Lowest, InfraGenFlag.Forced, InfraGenFlag.Current);
            }

            // The default here follows Consts.IsRTM, not the IsRTM property used by Reset and
            // IsCloudServerTypeChanged.
            ServerType = (CloudServerType)r.GetDWordValue("CloudServerID", Consts.IsRTM ? (Int32)CloudServerType.Production : (Int32)CloudServerType.Slave1);
            HttpTimeout = r.GetDWordValue("CloudHttpTimeout", SERVER_HTTP_TIMEOUT) * 1000;
            HttpConnectTimeout = r.GetDWordValue("CloudHttpTimeoutConnect", SERVER_HTTP_TIMEOUT_CONNECT) * 1000;
            HttpServersTimeout = r.GetDWordValue("CloudHttpTimeoutServers", SERVER_HTTP_TIMEOUT_SERVERS) * 1000;
            RelayStreamConnectRetryCount = r.GetDWordValue("RelayStreamConnectRetryCnt", (Int32)SERVER_RELAYSTREAM_MAX_RETRY);

            // Any positive DebugDisableEncrypt switches to the plain-password capability;
            // otherwise EncryptCap keeps the value Reset set.
            if (r.GetDWordValue("DebugDisableEncrypt", 0) > 0)
            {
                EncryptCap = CloudServer.ENC_CAP_DEBUGDISABLE;
            }

            // With UseRegistryUrl only the host is read, from "SPTURL", and Secure and Port are
            // left as they were. The RegistryUrl server type instead reads "CloudServer" with a
            // fallback host, SSL defaulting to on, and a port defaulting to 443 or 80 to match.
            if (UseRegistryUrl)
            {
                RegistryUrl.Host = r.GetStringValue("SPTURL");
            }
            else if (ServerType == CloudServerType.RegistryUrl)
            {
                RegistryUrl.Host = r.GetStringValue("CloudServer");
                if (string.IsNullOrEmpty(RegistryUrl.Host))
                {
                    RegistryUrl.Host = SERVER_URL_DEF_ST_INTERNAL;
                }

                RegistryUrl.Secure = r.GetDWordValue("CloudSSL", 1) != 0;
                RegistryUrl.Port = (uint)r.GetDWordValue("CloudPort", RegistryUrl.Secure ? HTTP_PORT_443 : HTTP_PORT_80);
            }
        }

        /// <summary>
        /// GetServerHostByType picks the format and PackInfraGenHost fills its slot with the
        /// Current generation; e.g. Internal without lookup and Current 3 gives the internal host
        /// with "-g3" and an https prefix.
        /// </summary>
        public string GetInfo()
        {
            string serverHost = this.GetServerHostByType(ServerType, GlobalLookup);
            return this.PackInfraGenHost(serverHost, this.InfraGenFlag.Current);
        }

        /// <summary>
        /// Compares the in-memory ServerType with "CloudServerID" in the registry, whose default
        /// follows the IsRTM property; it always returns false under UseRegistryUrl.
        /// </summary>
        public bool IsCloudServerTypeChanged()
        {
            if( UseRegistryUrl )
            {
                return false;
            }

            using (CRegistry r = new CRegistry(RegistryHive.CurrentUser, Consts.REG_KEY_PATH))
            {
                Int32 regType = (Int32)r.GetDWordValue("CloudServerID", IsRTM ? (Int32)CloudServerType.Production : (Int32)CloudServerType.Slave1);
                return (ServerType != (CloudServerType)regType) ? true : false;
            }
        }

        /// <summary>
        /// Returns a host format that usually still holds the "{0}" generation slot. A custom
        /// domain is used only by the Internal and Beqa types and by the default branch, and
        /// UseRegistryUrl overrides every type.
        /// </summary>
        private string GetServerHostByType(CloudServerType type, bool globalLookup, string customApiFQDN = "", string customApiFQDNRegionDomain = "com")
        {
            if (UseRegistryUrl)
            {
                return RegistryUrl.Host;
            }

            string szHost = string.Empty;
            switch (type)
            {
                case CloudServerType.Internal:
                    if (string.IsNullOrEmpty(customApiFQDN))
                    {
                        szHost = globalLookup ? SERVER_URL_FMT_GL_INTERNAL : SERVER_URL_FMT_ST_INTERNAL;
                    }
                    else
                    {
                        if (globalLookup)
                        {
                            szHost = string.Format(SERVER_URL_FMT_GL_CUSTOM, customApiFQDN);
                        }
                        else
                        {
                            szHost = string.Format(SERVER_URL_FMT_ST_CUSTOM, customApiFQDN, Consts.API_PRODUCT_AGENT, customApiFQDNRegionDomain);
                        }
                    }
                    break;
                case CloudServerType.Beqa:
                    if (string.IsNullOrEmpty(customApiFQDN))
                    {
                        szHost = globalLookup ? SERVER_URL_FMT_GL_BE_QA : SERVER_URL_FMT_ST_BE_QA;
                        // Removing the slot means Beqa hosts never get a generation suffix.
                        szHost = szHost.Replace("{0}", "");
                    }
                    else
                    {
                        if (globalLookup)
                        {
                            szHost = string.Format(SERVER_URL_FMT_GL_CUSTOM_BE_QA, customApiFQDN);
                        }
                        else
                        {
                            szHost = string.Format(SERVER_URL_FMT_ST_CUSTOM_BE_QA, customApiFQDN, Consts.API_PRODUCT_AGENT, customApiFQDNRegionDomain);
                        }
                    }
                    break;
                case CloudServerType.Dev:
                    szHost = globalLookup ? SERVER_URL_FMT_GL_DEV : SERVER_URL_FMT_ST_DEV;
                    break;
                case CloudServerType.Beqa2:
                    szHost = SERVER_URL_FMT_ST_BE_QA2;
                    break;
                case CloudServerType.RegistryUrl:
                    szHost = RegistryUrl.Host;
                    break;
                // Any other type, including Production and Slave1, is built by PackFQDNHost.
                default:
                    szHost = PackFQDNHost(globalLookup, customApiFQDN, customApiFQDNRegionDomain);
                    break;
            }

            return szHost;
        }

        private string PackInfraGenHost(string fmtHost, uint infraGen)
        {
            if (string.IsNullOrEmpty(fmtHost) || fmtHost.IndexOf("{0}") == 0 || this.UseRegistryUrl)
            {
                return fmtHost;
            }
            string scheme = SERVER_HTTP_SCHEME_HTTPS;
            string genSuffix = string.Empty;
            if (infraGen > (uint)InfrastructureGeneration.Min)
            {
                genSuffix = string.Format(INFRA_GEN_SUFFIX_FMT, infraGen);
            }

            return scheme + string.Format(fmtHost, genSuffix);
        }

        private string PackFQDNHost(bool globalLookup, string customApiFQDN = "", string customApiFQDNRegionDomain = "com")
        {
            if (Consts.API_PRODUCT_AGENT.Length <= 0)
            {
                return SERVER_URL_V2_ST;
            }

            if (!string.IsNullOrEmpty(customApiFQDN))
            {
                string hostname = string.Empty;
                if (globalLookup)
                {
                    hostname = string.Format(SERVER_URL_FMT_GL_CUSTOM, customApiFQDN);
                }
                else
                {
                    hostname = string.Format(SERVER_URL_FMT_ST_CUSTOM, customApiFQDN, Consts.API_PRODUCT_AGENT, customApiFQDNRegionDomain);
                }
                return hostname;
            }

            if (IsRTM == false) // DEV
            {
                return globalLookup ? SERVER_URL_FMT_GL_INTERNAL : SERVER_URL_FMT_ST_INTERNAL;
            }

            string szVer = Assembly.GetEntryAssembly().GetName().Version.ToString().Replace(".", "");
            return string.Format(globalLookup ? SERVER_URL_FMT_GL_FQDN : SERVER_URL_FMT_ST_FQDN,
                                    Consts.API_PRODUCT_COMPANY, Consts.API_PRODUCT_AGENT, szVer, "{0}");
        }

        /// <summary>
        /// Sets Current and, when toSave is set, zeroes the last result and writes the packed
        /// status, with 0 requesting a clear. Without toSave it always returns true and the change
        /// stays in memory only.
        /// </summary>
        public bool UpdateCurrentInfraGen(byte infraGen, bool toSave)
        {
            bool toClear = (infraGen == 0);
            InfraGenFlag.Current = infraGen;
            if (toSave)
            {
                ResetResult();
                return SaveInfraGen(toClear);
            }

            return true;
        }

        /// <summary>
        /// On clear the value is deleted first, and the packed status is written only if that
        /// delete reports success; the return value is the result of the last registry call made.
        /// </summary>
        private bool SaveInfraGen(bool toClear = false)
        {
            bool bValid = true;
            using (CRegistry r = new CRegistry(RegistryHive.CurrentUser, Consts.REG_KEY_PATH))
            {
                if (toClear)
                {
                    bValid = r.DeleteValue("CloudInfraGen");
                }
                if (bValid)
                {
                    bValid = r.SetDWordValue("CloudInfraGen", (Int32)GetInfraGenStatus());
                }
            }

            return bValid;
        }

        /// <summary>
        /// Takes a packed status from the server and ignores its low byte. It returns true only
        /// with GlobalLookup, when the status announces a Highest above the stored one or a Lowest
        /// or Forced above Current, and Current is not already the new Highest. E.g. with stored
        /// Highest 3 and Current 3, status 0x04020000 gives 4 &gt; 3 and 3 != 4, so true.
        /// </summary>
        public bool UpdateInfraGenStatus(uint status)
        {
            if (status == 0)
            {
                CLogger.LOG_INFO(ModuleName, "[InfraGen] Invalid infra gen status 0.");
                return false;
            }

            bool bValid = false;
            byte gen_highest = (byte)((status >> 24) & 0xFF);
            byte gen_lowest = (byte)((status >> 16) & 0xFF);
            byte gen_forced = (byte)((status >> 8) & 0xFF);

            if (GlobalLookup)
            {
                if (gen_highest > InfraGenFlag.Highest)
                {
                    bValid = true;
                }
                else if (gen_lowest > InfraGenFlag.Current || gen_forced > InfraGenFlag.Current)
                {
                    bValid = true;
                }
            }

            if (bValid && InfraGenFlag.Current == gen_highest)
            {
                bValid = false;
            }

            CLogger.LOG_INFO(ModuleName, "[InfraGen] Infra gen status [{0}:{1}:{2}:{3}] >> [{4}:{5}:{6}:{3}]",
                InfraGenFlag.Highest, InfraGenFlag.Lowest, InfraGenFlag.Forced, InfraGenFlag.Current, gen_highest, gen_lowest, gen_forced);
            CLogger.LOG_INFO(ModuleName, "[InfraGen]     - AppForceGen({0}) rc({1}):gl({2})", _appForceInfraGen, bValid ? 1 : 0, GlobalLookup ? 1 : 0);

            // Copies the announced bytes into InfraGenFlag and saves them in any case.
            InfraGenFlag.Highest = gen_highest;
            InfraGenFlag.Lowest = gen_lowest;
            InfraGenFlag.Forced = gen_forced;
            SaveInfraGen();
            ResetResult();
            return bValid;
        }

        /// <summary>
        /// Accepts only values above the application's current forced generation, which starts at
        /// -1; from that start a 0 resets it to -1 and returns false. Otherwise it stores the value
        /// and returns true when it exceeds the stored Forced byte. E.g. from -1 with Forced 0, a 3
        /// is stored and returns true, and a second 3 returns false.
        /// </summary>
        public bool SetForceInfraGen(Int32 infraGen)
        {
            bool bValid = (infraGen > _appForceInfraGen);
            if (!bValid)
                return false;

            CLogger.LOG_DEBUG(ModuleName, "[InfraGen] Set force infra gen ({0} >> {1})", _appForceInfraGen, infraGen);
            if (infraGen <= 0)
            {
                CLogger.LOG_INFO(ModuleName, "[InfraGen] Reset force infra gen ({0})", infraGen);
                _appForceInfraGen = -1;
                return false;
            }

            _appForceInfraGen = infraGen;
            return (bValid && _appForceInfraGen > InfraGenFlag.Forced);
        }

        /// <summary>
        /// Builds candidate hosts from ceiling down to floor. Floor starts at Min and takes Lowest
        /// only when Lowest lies in [Min, Max); ceiling takes Highest only when it is above floor;
        /// and a forced generation inside (floor, ceiling] raises floor. E.g. Highest 4, Lowest 2
        /// and forced 3 give hosts for generations 4 and 3. Floor is at least 2, so the unsigned
        /// decrement cannot wrap.
        /// </summary>
        private bool GetGLInfraGenList(ref List<KeyValuePair<string, uint>> infraGenList)
        {
            infraGenList.Clear();
            uint floor = (uint)InfrastructureGeneration.Min;
            uint ceiling = (uint)InfrastructureGeneration.Max;

            byte forcedGen = this.GetForceGenVal();
            floor = (InfraGenFlag.Lowest >= floor && InfraGenFlag.Lowest < ceiling) ? InfraGenFlag.Lowest : floor;
            ceiling = (InfraGenFlag.Highest <= floor) ? ceiling : InfraGenFlag.Highest;
            if (forcedGen > 0 && forcedGen > floor && forcedGen <= ceiling)
            {
                floor = forcedGen;
            }

            CLogger.LOG_INFO(ModuleName, "[InfraGen] GetGLInfraGenList, AppForceGen({0}), [{1}:{2}:{3}], Ret ({4}~{5})",
                _appForceInfraGen, InfraGenFlag.Highest, InfraGenFlag.Lowest, forcedGen, ceiling, floor);

            while (ceiling >= floor)
            {
                // Each pass computes the same lookup host format; only the generation suffix
                // differs.
                string hostName = this.GetServerHostByType(this.ServerType, true);
                infraGenList.Add(new KeyValuePair<string, uint>(this.PackInfraGenHost(hostName, ceiling), ceiling));
                ceiling--;
            }

            return (infraGenList.Count > 0);
        }

        /// <summary>
        /// Returns true without starting when a custom domain is set, or when the base thread
        /// reports it is running and not stopping; it returns false only when Start fails.
        /// </summary>
        public bool DetectInfraGen()
        {
            if (!string.IsNullOrEmpty(CustomApiFQDN))
            {
                CLogger.LOG_INFO(ModuleName, "[InfraGen] Ignored to detect infra gen for custom FQDN...");
                return true;
            }

            if (IsRunning() && !IsStopRunning())
            {
                CLogger.LOG_INFO(ModuleName, "[InfraGen] GL infra gen is detecting...");
                return true;
            }
            if (!Start())
            {
                CLogger.LOG_INFO(ModuleName, "[InfraGen] Failed to start detect thread, err:{0} ...", Win32.GetLastError());
                return false;
            }

            return true;
        }

        /// <summary>
        /// Runs on the base thread and probes each candidate in list order, highest generation
        /// first, stopping at the first that answers.
        /// </summary>
        protected override void Run()
        {
            CLogger.LOG_INFO(ModuleName, "[InfraGen] GL infra gen detect ++");

            List<KeyValuePair<string, uint>> glInfraGenList = new List<KeyValuePair<string, uint>>();
            if (!GetGLInfraGenList(ref glInfraGenList))
            {
                CLogger.LOG_ERR(ModuleName, "[InfraGen] Failed to get infrastructure generation list.");
                return;
            }

            CloudServerReturnCode ret = CloudServerReturnCode.Failed;
            string szHost = string.Empty;
            uint foundGen = 0;
            foreach (var entry in glInfraGenList)
            {
                CLogger.LOG_INFO(ModuleName, "[InfraGen] Check infra gen ({0})[{1}].", entry.Value, entry.Key);

                if (VerifyServerUrl(this.HttpUserAgent, entry.Key))
                {
                    szHost = entry.Key;
                    foundGen = entry.Value;
                    ret = CloudServerReturnCode.Success;
                    break;
                }
            }
            // A stop request marks the run Aborted and skips both the save and the listener call.
            if( IsStopRunning() )
            {
                ret = CloudServerReturnCode.Aborted;
            }
            else
            {
                // A found generation that differs from Current is saved (which also zeroes
                // _lastResult) and reported as Updated. If no host answers, ret stays Failed and
                // szHost stays empty.
                if (foundGen > 0 && InfraGenFlag.Current != foundGen)
                {
                    UpdateCurrentInfraGen((byte)foundGen, true);
                    ret = CloudServerReturnCode.Updated;
                }

                CLogger.LOG_INFO(ModuleName, "[InfraGen] Result infra gen rc({0})({1})[{2}].", (Int32)ret, foundGen, szHost);
                // Copied into a local so the null check and the call use the same reference even
                // if UnregisterListener runs meanwhile.
                ICloudServerListener listener = _listener;
                if (listener != null)
                {
                    listener.OnUpdateInfraGenResult((int)ret, GetInfraGenStatus(), szHost);
                }
            }
            // Checked again because a stop can arrive during the listener call; the stored result
            // then becomes Aborted although the listener already received another code.
            if( IsStopRunning() )
            {
                CLogger.LOG_INFO(ModuleName, "[InfraGen] Aborting detect due to thread stopping... ");
                ret = CloudServerReturnCode.Aborted;
            }
            _lastResult = (uint)ret;
            CLogger.LOG_INFO(ModuleName, "[InfraGen] GL infra gen detect --");
        }

        /// <summary>
        /// Blocks on the async echo call; only a status of 200 in the first item counts as
        /// reachable.
        /// </summary>
        private bool VerifyServerUrl(string userAgent, string url)
        {
            CloudCtrl ctrl = new CloudCtrl(
                new CloudCtrl.EnvData() {
                    UserAgent = userAgent,
                    Host = url
                });
            int nRet = 0;
            var result = ctrl.GlobalLookupEcho().GetAwaiter().GetResult();
            nRet = result.Item1;

            if (nRet == 200)
            {
                return true;
            }

            return false;
        }

        public void RegisterListener(ICloudServerListener listener)
        {
            _listener = listener;
        }

        /// <summary>
        /// Clears only when the given listener is the current one, so unregistering an old listener
        /// does not drop a newer one.
        /// </summary>
        public void UnregisterListener(ICloudServerListener listener)
        {
            if (_listener == listener)
            {
                _listener = null;
            }
        }

        /// <summary>
        /// Packs Highest, Lowest, the effective forced value and Current into one value, highest
        /// byte first; e.g. 3, 2, 0, 3 gives 0x03020003. The forced byte comes from GetForceGenVal,
        /// not from the stored Forced alone.
        /// </summary>
        public UInt32 GetInfraGenStatus()
        {
            UInt32 infraGen = (UInt32)InfraGenFlag.Highest << 24;
            infraGen += (UInt32)InfraGenFlag.Lowest << 16;
            byte gen_forced = GetForceGenVal();
            infraGen += (UInt32)gen_forced << 8;
            infraGen += InfraGenFlag.Current;
            CLogger.LOG_INFO(ModuleName, "[InfraGen] Get infra gen [{0}:{1}:{2}:{3}]", InfraGenFlag.Highest, InfraGenFlag.Lowest, gen_forced, InfraGenFlag.Current);
            return infraGen;
        }

        /// <summary>
        /// With no application force (-1) this uses the stored Forced; otherwise it takes the
        /// larger of the two, e.g. app 4 and stored 3 give 4.
        /// </summary>
        private byte GetForceGenVal()
        {
            byte gen_forced = 0;
            if (_appForceInfraGen == -1)
            {
                gen_forced = InfraGenFlag.Forced;
            }
            else
            {
                gen_forced = Math.Max((byte)_appForceInfraGen, InfraGenFlag.Forced);
            }

            return gen_forced;
        }

        public void ResetResult()
        {
            _lastResult = 0;
        }

        /// <summary>
        /// A non-empty result makes DetectInfraGen skip detection and lets ReplacedCustomApiFQDN
        /// replace hosts.
        /// </summary>
        private string LoadCustomApiFQDN()
        {
            string customApiFQDN = string.Empty;
            using (CRegistry r = new CRegistry(RegistryHive.LocalMachine, Consts.REG_KEY_PATH))
            {
                customApiFQDN = r.GetStringValue("CustomFQDN");
            }
            
            CLogger.LOG_INFO(ModuleName, "Custom FQDN:{0}", customApiFQDN);

            return customApiFQDN;
        }

        /// <summary>
        /// Replaces the given host with one built on the custom domain, keeping its top-level
        /// domain. For example "x.api.selrono.cn" keeps "cn", and a host with no usable dot uses
        /// "com".
        /// </summary>
        public bool ReplacedCustomApiFQDN(ref string originalApiFQDN)
        {
            bool is_replaced = false;
            if( !string.IsNullOrEmpty(this.CustomApiFQDN) )
            {
                string customApiFQDNRegionDomain = "com";
                // A dot at index 0 or at the end leaves "com", e.g. both "host." and ".cn" use
                // "com".
                int nLastIndexOfDot = originalApiFQDN.LastIndexOf('.');
                if (nLastIndexOfDot > 0 && (nLastIndexOfDot + 1) < originalApiFQDN.Length)
                {
                    customApiFQDNRegionDomain = originalApiFQDN.Substring(nLastIndexOfDot + 1);
                }

                // The result is a bare host without scheme or generation suffix, since
                // PackInfraGenHost is not applied. Under UseRegistryUrl it is the registry host,
                // and the Dev and Beqa2 types ignore the custom domain.
                string szHost = this.GetServerHostByType(this.ServerType, this.GlobalLookup, this.CustomApiFQDN, customApiFQDNRegionDomain);
                originalApiFQDN = szHost;
                is_replaced = true;
            }

            return is_replaced;
        }
    }
}
