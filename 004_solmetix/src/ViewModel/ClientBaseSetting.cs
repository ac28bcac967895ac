/*
 * Holds a client's runtime settings in one object: nested holders for app, login, system, team,
 * cloud and clipboard-progress data, plus session-level properties. Init fills them in two steps
 * under a lock. InitBaseInfoAndFlags reads version, OS, monitor and device-UUID data and resets
 * the cloud holder. InitSPID then reads the saved account, password, auth method, region and team
 * numbers from the current-user registry key and picks the login host. The save and delete methods
 * write or remove the same SPT-prefixed registry values that InitSPID reads, so their value names
 * must stay in step.
 */
using System;
using System.Collections.Generic;
using System.Reflection;
using System.Text;

using solmetix.Common;
using solmetix.Cloud;
using solmetix.Iris;
using solmetix.definitions;
using solmetix.Utilities;
using solmetix.JalbeLio;
using SRWebview.Prefrence;

namespace solmetix.ViewModel
{
    public class ClientBaseSetting
    {
        #region Definition
        public class AppInfo
        {
            public string Version { get; set; } = string.Empty;
            public string UUID { get; set; } = string.Empty;
            public string UserAgent { get; set; } = string.Empty;

            public AppInfo() { }
        }
        /// <summary>
        /// Credentials and server details for the signed-in account; the capability text and its
        /// parsed BitFlags are kept in step through the CloudCapabilityHex setter.
        /// </summary>
        public class LoginInfo
        {
            /// <summary>
            /// Used as bit flags by DeleteCredentialFromRegistry: Both equals Account | Password,
            /// so passing Both removes both values.
            /// </summary>
            [Flags]
            public enum CredentialData
            {
                Account 	= 1,
                Password	= 2,
                Both		= 3
            }

            public string Host { get; set; } = string.Empty;
            public string Account { get; set; } = string.Empty;
            public string Password { get; set; } = string.Empty;
            public string AccessToken { get; set; } = string.Empty;
            public string Region { get; set; } = string.Empty;
            /// <summary>
            /// Backing text for CloudCapabilityHex; it changes only when CloudCapabilityObj accepts
            /// the new text.
            /// </summary>
            private string _cloudCapabilityHex = string.Empty;
            /// <summary>
            /// Flag set of 64 bits parsed from CloudCapabilityHex; each LoginInfo gets its own
            /// instance.
            /// </summary>
            public BitFlags CloudCapabilityObj { get; set; } = new BitFlags(64);
            public string HostTrackingCas { get; set; } = string.Empty;

            public LoginInfo() { }
            /// <summary>
            /// Copies field by field. The capability flags are rebuilt by assigning
            /// CloudCapabilityHex, not by sharing the source's BitFlags object. TwoFAVerified is
            /// not copied, so it starts false.
            /// </summary>
            public LoginInfo(LoginInfo info)
            {
                Host = info.Host;
                Account = info.Account;
                Password = info.Password;
                AuthMethod = info.AuthMethod;
                AccessToken = info.AccessToken;
                Region = info.Region;
                CloudServerType = info.CloudServerType;
                CloudCapabilityHex = info.CloudCapabilityHex;
                HostTrackingCas = info.HostTrackingCas;
            }
            public CloudAuthMethod AuthMethod { get; set; }
            public bool IsSSO { get { return AuthMethod == CloudAuthMethod.SSO; } }
            public uint CloudServerType { get; set; }
            public string CloudCapabilityHex
            {
                get { return _cloudCapabilityHex; }
                set
                {
                    // Text that FromHexString rejects is not stored, so the stored text stays at
                    // the last value the flags accepted.
                    if (CloudCapabilityObj.FromHexString(value))
                        _cloudCapabilityHex = value;
                }
            }
            public bool TwoFAVerified { get; set; }


            /// <summary>
            /// Clears credentials and server data; CloudCapabilityHex goes through its parsing
            /// setter with "0". TwoFAVerified is not reset here.
            /// </summary>
            public void Reset()
            {
                this.Host					= string.Empty;
                this.Account				= string.Empty;
                this.Password				= string.Empty;
                this.AuthMethod				= CloudAuthMethod.Unknown;
                this.AccessToken			= string.Empty;
                this.Region					= string.Empty;
                this.CloudServerType		= 0;
                this.CloudCapabilityHex		= "0";
                this.HostTrackingCas        = string.Empty;
            }

            /// <summary>
            /// Writes account, password, region and auth method under the given current-user path.
            /// The password is stored as DPAPI-encrypted UTF-8 bytes in SPTPWEX, the value InitSPID
            /// tries first when reading it back. AuthMethod is stored as its integer value in
            /// SPTAM.
            /// </summary>
            public void SaveAccount2Registry(string path)
            {
                using (CRegistry reg = new CRegistry(Microsoft.Win32.RegistryHive.CurrentUser, path))
                {
                    reg.SetStringValue("SPTName", Account);
                    byte[] dt = IRISUtil.DpapiEncryptData(System.Text.Encoding.UTF8.GetBytes(Password), IRISUtil.VerKey.Ver.DEFAULT, 1);
                    reg.SetBinaryValue("SPTPWEX", dt);

                    reg.SetStringValue("SPTRegion", Region);
                    reg.SetDWordValue("SPTAM", (int)AuthMethod);
                }
            }

            /// <summary>
            /// Removes the account name, the password or both. Global works on the base key.
            /// AccountBased then moves the same registry object to a subkey named after Account, so
            /// Account must still hold the name when this is called. With both path flags set, the
            /// base key is handled first.
            /// </summary>
            public void DeleteCredentialFromRegistry(ClientRegKeys.RegKeyPathType pathType, CredentialData dataType)
            {
                string REG_PATH = Consts.REG_KEY_PATH;
                using (CRegistry reg = new CRegistry(Microsoft.Win32.RegistryHive.CurrentUser, REG_PATH))
                {
                    if ((pathType & ClientRegKeys.RegKeyPathType.Global) != 0)
                    {
                        if ((dataType & CredentialData.Account) != 0)
                            reg.DeleteValue("SPTName");
                        if ((dataType & CredentialData.Password) != 0)
                            reg.DeleteValue("SPTPWEX");
                    }

                    if ((pathType & ClientRegKeys.RegKeyPathType.AccountBased) != 0)
                    {
                        reg.SetRootPath(REG_PATH + "\\" + Account);
                        if ((dataType & CredentialData.Account) != 0)
                            reg.DeleteValue("SPTName");
                        if ((dataType & CredentialData.Password) != 0)
                            reg.DeleteValue("SPTPWEX");
                    }
                }

                return;
            }
        }
        public class SystemInfo
        {
            public string ComputerName { get; set; } = string.Empty;
            public string Platform { get; set; } = string.Empty;
            public string MacAddress { get; set; } = string.Empty;
            public double DPIScale { get; set; } = 1.0;

            public SystemInfo() { }
        }
        /// <summary>
        /// Team numbers where -1 means no value saved; InitSPID sets -1 for any team value missing
        /// from the registry.
        /// </summary>
        public class TeamListInfo
        {
            public int STBTeam { get; set; } = -1;
            public int SOSTeam { get; set; } = -1;
            public int STATeam { get; set; } = -1;

            public TeamListInfo() { }
            /// <summary>
            /// Writes all three numbers, -1 included, so a later InitSPID finds them as existing
            /// values rather than falling back to -1 itself.
            /// </summary>
            public void SaveTeamInfo2Registry(string path)
            {
                using (CRegistry reg = new CRegistry(Microsoft.Win32.RegistryHive.CurrentUser, path))
                {
                    reg.SetDWordValue("SPTSTBTeam", STBTeam);
                    reg.SetDWordValue("SPTSOSTeam", SOSTeam);
                    reg.SetDWordValue("SPTSTATeam", STATeam);
                }
            }
            public void Reset()
            {
                this.STBTeam	= -1;
                this.SOSTeam	= -1;
                this.STATeam	= -1;
            }
            /// <summary>
            /// Deletes the three team values from the base key only; the in-memory numbers keep
            /// their values until Reset.
            /// </summary>
            public void DeleteGlobalTeamInfo()
            {
                string REG_PATH = Consts.REG_KEY_PATH;
                using (CRegistry reg = new CRegistry(Microsoft.Win32.RegistryHive.CurrentUser, REG_PATH))
                {
                    reg.DeleteValue("SPTSTBTeam");
                    reg.DeleteValue("SPTSOSTeam");
                    reg.DeleteValue("SPTSTATeam");
                }
            }
        }
        /// <summary>
        /// Cloud server connection settings. The property initialisers and Reset give different
        /// defaults, for example port 443 against 0 and GLInternalMode true against false.
        /// InitBaseInfoAndFlags calls Reset, so after Init the Reset values apply.
        /// </summary>
        public class CloudInfo
        {
            public bool GLInternalMode { get; set; } = true;
            public string EncryptCap { get; set; } = string.Empty;
            public string PrivateKey { get; set; } = string.Empty;
            public string PublicKey { get; set; } = string.Empty;
            public string TrackingAPI { get; set; } = string.Empty;
            public string TrackingCas { get; set; } = string.Empty;
            public bool EnableGlobalLookup { get; set; } = true;
            public int ForceInfraGen { get; set; } = -1;
            public string UserAgent { get; set; } = string.Empty;
            public string CloudServerUrl { get; set; } = string.Empty;
            public int CloudServerPort { get; set; } = 443;

            public CloudInfo() { }
            public CloudServerType ServerType { get; set; }
            public uint InfraGenStatus { get; set; }
            public int BackendTimeout { get; set; }
            public int BackendTimeoutConnect { get; set; }
            public int BackendTimeoutServers { get; set; }
            public byte[] ByAesKey { get; set; }
            /// <summary>
            /// Built on each read from the HTTPS_SCHEMA prefix, host and port; e.g. CloudServerUrl
            /// "svc.host" with port 443 gives the prefix followed by "svc.host:443". After Reset
            /// the port is 0 and the host empty until set.
            /// </summary>
            public string FullCloudServerUrl
            {
                get { return $"{Consts.HTTPS_SCHEMA}{CloudServerUrl}:{CloudServerPort}"; }
            }
            public string DeviceUUID { get; set; }

            /// <summary>
            /// Also clears UserAgent and DeviceUUID, which is why InitBaseInfoAndFlags copies them
            /// in only after calling this. ByAesKey becomes null, so readers must allow for null.
            /// </summary>
            public void Reset()
            {
                CloudServerUrl 			= string.Empty;
                CloudServerPort 		= 0;
                DeviceUUID 				= string.Empty;
                BackendTimeout 			= 30000;
                BackendTimeoutConnect 	= 10000;
                BackendTimeoutServers 	= 60000;

                GLInternalMode 			= false;
                ServerType 				= CloudServerType.FQDN;
                InfraGenStatus			= 0;
                TrackingAPI             = string.Empty;
                TrackingCas             = string.Empty;
                UserAgent 				= string.Empty;
                EncryptCap 				= "0x707";
                PrivateKey 				= string.Empty;
                PublicKey 				= string.Empty;
                ByAesKey 				= null;
            }
        }
        public class ClipboardProgress
        {
            public int TotalPackets { get; set; }
            public int PacketIndex { get; set; }
            public bool IsDownload { get; set; }
            /// <summary>
            /// PacketIndex is zero-based: with TotalPackets 5, IsFinished is true at index 4. After
            /// Reset both are 0, so IsFinished is false, since 0 + 1 is not 0.
            /// </summary>
            public bool IsFinished { get { return (PacketIndex + 1 == TotalPackets); } }
            public ClipboardProgress() { }
            public void Reset() { TotalPackets = 0; PacketIndex = 0; }
        }
        #endregion

        /// <summary>
        /// Serialises Init and SetAccountRegion; the other members read and write state without
        /// taking it.
        /// </summary>
        private readonly object _lockObj = new object();

        /// <summary>
        /// Builds empty holders and initialises the flag object; nothing is read from the registry
        /// until Init is called.
        /// </summary>
        public ClientBaseSetting()
        {
            AppInformation 		= new AppInfo();
            LoginInformation 	= new LoginInfo();
            SystemInformation 	= new SystemInfo();
            TeamListInformation = new TeamListInfo();

            CloudInformation 	= new CloudInfo();

            ClientFlagsObj 		= new ClientFlags();
            ClientFlagsObj.Init();

            AppInformation.UUID				= string.Empty;
            LoginInformation.Password		= string.Empty;

            SrsUUID							= string.Empty;
            LoginInformation.CloudCapabilityHex	= string.Empty;
        }
        public AppInfo AppInformation { get; private set; }
        public LoginInfo LoginInformation { get; private set; }
        public SystemInfo SystemInformation { get; private set; }
        public TeamListInfo TeamListInformation { get; private set; }
        public CloudInfo CloudInformation { get; private set; }

        public int SrsType { get; set; }
        public BackendSrsType BeSrsType { get; set; }
        /// <summary>
        /// Both RDP and RDS backend types count as pass-through.
        /// </summary>
        public bool IsRDPPassThroughType { get { return BeSrsType == BackendSrsType.RDP || BeSrsType == BackendSrsType.RDS; } }
        public bool InRdpSession { get; set; }
        public string DispName { get; set; } = string.Empty;
        public string MyDispName { get; set; } = string.Empty;
        public string TeamDispName { get; set; } = string.Empty;
        public string LocalSrsUUID { get; set; } = string.Empty;
        public string SrsUUID { get; set; } = string.Empty;
        public string RdsUUID { get; set; } = string.Empty;
        public string ServerName { get; set; } = string.Empty;
        public solmetix.Sessions.SESSION_OPTION ConnMode { get; set; } = solmetix.Sessions.SESSION_OPTION.UNKNOWN;
        public uint FeatureVer { get; set; }
        public int SessionCategory { get; set; } = -1;

        public ulong SessionLogId { get; set; }
        public DEV_TYPE SrsDevType { get; set; } = DEV_TYPE.DEV_TYPE_UNKNOWN;
        public bool? IsSOSPrivileged { get; set; }
        public int? SosAutoLoginState { get; set; }
        /// <summary>
        /// Tests SrsType, not BeSrsType, against the SOS backend value.
        /// </summary>
        public bool IsSos { get { return SrsType == (int)BackendSrsType.SOS; } }
        public int MonitorsOriginX { get; set; }
        public int MonitorsOriginY { get; set; }
        public List<DisplayData> MonitorLayout { get; set; } = new List<DisplayData>();
        public ThemeMode Theme { get; set; }
        public string TaskName { get; set; } = string.Empty;
        public int ExtraCmd { get; set; }
        public int TaskId { get; set; }
        public ClientFlags ClientFlagsObj { get; }
        public ApiServerInfo.SessionNotification SessionNotificationInfo { get; set; }
        public SessionControl SessionControl { get; set; }
        public ClipboardProgress Clipboard2Progress { get; set; } = new ClipboardProgress();
        public void Reset()
        {
        }
        public void Init()
        {
            // Runs both loading steps inside one lock, so a concurrent SetAccountRegion cannot
            // write Region between them.
            lock (_lockObj)
            {
                InitBaseInfoAndFlags();

                InitSPID();
            }
        }

        /// <summary>
        /// Fills version, system, device UUID, cloud defaults and monitor layout. The order
        /// matters: UserAgent is formatted from AppInformation.Version, and the cloud UserAgent and
        /// DeviceUUID are copied only after CloudInformation.Reset clears them.
        /// </summary>
        public void InitBaseInfoAndFlags()
        {
            // ----- application.  --------
            if (StringOperation.ParseVersionString("3.5.0.2", out uint featureVer))
                FeatureVer = featureVer;

            // FeatureVer above keeps its previous value if the fixed string fails to parse. The
            // app version comes from the entry assembly's assembly version.
            Version ver = System.Reflection.Assembly.GetEntryAssembly().GetName().Version;
            AppInformation.Version = ver.ToString();

            // ----- system. -----
            SystemInformation.ComputerName = Win32.GetComputerName();
            // E.g. OS version 10.0 with build 19045 gives "windows/10.0 (19045)".
            SystemInformation.Platform = string.Format("windows/{0}.{1} ({2})", Environment.OSVersion.Version.Major,
            Environment.OSVersion.Version.Minor,
            Environment.OSVersion.Version.Build);

            // read UUID
            using (CRegistry reg = new CRegistry(Microsoft.Win32.RegistryHive.LocalMachine, Consts.REG_KEY_SERVER_PATH))
            {
                // Read from the local-machine server key, not the user's key.
                LocalSrsUUID = reg.GetStringValue("SUUID");
            }
            AppInformation.UserAgent = string.Format(Consts.FORMAT_USER_AGENT, AppInformation.Version);

            // uuid
            using (CRegistry reg = new CRegistry(Microsoft.Win32.RegistryHive.CurrentUser, Consts.REG_KEY_PATH))
            {
                object bin = null;
                // A missing value, or one the decryptor turns into null, leaves
                // AppInformation.UUID as the constructor set it.
                if (reg.GetValue("CUUID", out bin) && bin != null)
                {
                    byte[] dec = AesApiCrypto.AesApiDecrypt(bin as byte[], IRISUtil.VerKey.GetKey(IRISUtil.VerKey.Ver.UUID));
                    if (dec != null)
                    {
                        string uuid = System.Text.Encoding.UTF8.GetString(dec);
                        // The last four characters of the decrypted text are dropped; e.g. 40
                        // characters keep the first 36.
                        AppInformation.UUID = uuid.Substring(0, uuid.Length - 4);
                    }
                }
            }

            // ----- cloud.  --------

            CloudInformation.Reset();
            CloudInformation.UserAgent = AppInformation.UserAgent;
            CloudInformation.DeviceUUID = AppInformation.UUID;

            // ----- monitors. ------
            int x = 0, y = 0;
            // ToDisplays fills the list and returns the origin coordinates through x and y.
            Screens.ToDisplays(out List<DisplayData> monitors, ref x, ref y);
            MonitorsOriginX = x;
            MonitorsOriginY = y;
            // Each display is copied through a JSON round trip into a new DisplayData and
            // appended. The list is not cleared first, so a second Init adds another full set.
            foreach (var s in monitors)
            {
                var d = new DisplayData(s.ToJsonString());
                MonitorLayout.Add(d);
            }
        }

        /// <summary>
        /// Loads saved credentials, region and team numbers from the current-user key, or from
        /// subKey under it when one is given. If that subkey cannot be opened, nothing is changed.
        /// </summary>
        private void InitSPID(string subKey = "")
        {
            using (CRegistry r = new CRegistry(Microsoft.Win32.RegistryHive.CurrentUser, Consts.REG_KEY_PATH))
            {
                if (subKey != "" && !r.SetSubKey(subKey))
                    return;

                // account
                object v = null;
                bool ret = r.GetValue("SPTName", out v);
                // Only a string value is accepted; a missing, null or non-string value gives an
                // empty account.
                LoginInformation.Account = (!ret || v == null) ? "" : (v.GetType() == typeof(string) ? (string)v : "");

                // password
                ret = r.GetValue("SPTPWEX", out v);
                // SPTPWEX, the DPAPI form written by SaveAccount2Registry, is tried first. SPTPW
                // with the AES key is read only when SPTPWEX is absent. If neither gives bytes,
                // Password keeps its current value.
                byte[] pw = null;
                if (ret && v != null)
                {
                    pw = IRISUtil.DpapiDecryptData(v as byte[], IRISUtil.VerKey.Ver.DEFAULT, 1);
                }
                else
                {
                    ret = r.GetValue("SPTPW", out v);
                    if (ret && v != null)
                    {
                        pw = AesApiCrypto.AesApiDecrypt(v as byte[], IRISUtil.VerKey.GetKey(IRISUtil.VerKey.Ver.DEFAULT));
                    }
                }
                if (pw != null)
                    LoginInformation.Password = System.Text.Encoding.UTF8.GetString(pw);

                // A missing SPTAM falls back to EmailOrAccount.
                LoginInformation.AuthMethod = (CloudAuthMethod)(r.GetDWordValue("SPTAM", (int)CloudAuthMethod.EmailOrAccount));
                ClientFlagsObj.LoginMode = r.GetDWordValue("LoginMode", 0);

                LoginInformation.Region = r.GetStringValue("SPTRegion");

                // ExistValue chooses between the stored number and -1, so an absent value gives -1
                // rather than the 0 default.
                TeamListInformation.STBTeam = (r.ExistValue("SPTSTBTeam")) ? r.GetDWordValue("SPTSTBTeam", 0) : -1;
                TeamListInformation.SOSTeam = (r.ExistValue("SPTSOSTeam")) ? r.GetDWordValue("SPTSOSTeam", 0) : -1;
                TeamListInformation.STATeam = (r.ExistValue("SPTSTATeam")) ? r.GetDWordValue("SPTSTATeam", 0) : -1;

                // CloudServerID picks one of two host pairs. 241 selects the first pair and
                // returns early. Any other value, including the 0 used when it is absent, falls
                // through to the second pair.
                if (r.GetDWordValue("CloudServerID", 0) == 241)
                {
                    LoginInformation.Host = "https://beta.api.example";
                    LoginInformation.HostTrackingCas = "https://cas-test.example/survey";
                    return;
                }
                LoginInformation.Host = "https://internal.api.example";
                LoginInformation.HostTrackingCas = "https://cas.example/survey";
            }
        }

        private bool ChangeRegionFQDN(string regionCode)
        {
            bool success = false;
            return success;
        }

        /// <summary>
        /// Sets Region under the lock. A non-empty apiServer also updates LoginInformation.Host
        /// through UpdateBEServerURL without saving to the registry; an empty one leaves the host
        /// as it was.
        /// </summary>
        private void SetAccountRegion(string region, string apiServer, bool reloadDefault = true)
        {
            lock (_lockObj)
            {
                LoginInformation.Region = region;

                if (string.IsNullOrEmpty(apiServer))
                {
                    if (reloadDefault == true)
                        return;
                }
                else {
                    UpdateBEServerURL(apiServer, false);
                }
            }
        }
        private void ReloadServerInfo()
        {
            if (string.IsNullOrEmpty(LoginInformation.Region))
            {
            }
        }
        #region Backend server related
        private bool UpdateBEServerURL(string url, bool saveReg)
        {
            // Remove any 'http://' or 'https://' prefix from url, include https:// without :port case
            if (string.IsNullOrEmpty(url))
            {
                return false;
            }
            url = url.Replace("http://", "");
            url = url.Replace("https://", "");

            if (url.Length <= 0) // This is to prevent registry URL to be empty.
            {
                return false;
            }

            LoginInformation.Host = String.Format("{0}{1}", Consts.HTTPS_SCHEMA, url);
            if (url.IndexOf(':') < 0)
            {
                int nPort = 443;
                LoginInformation.Host += ":" + nPort.ToString();
            }
            if (saveReg)
            {
                CRegistry reg = new CRegistry(Microsoft.Win32.RegistryHive.CurrentUser, Consts.REG_KEY_PATH);
                // With saveReg set, the full host with scheme and port is written to SPTURL.
                reg.SetVaue("SPTURL", LoginInformation.Host);
            }

            return true;
        }
        #endregion
        /// <summary>
        /// True when the 2 bit of SosAutoLoginState is set; e.g. 2 or 3 give true, while 1 or null
        /// give false.
        /// </summary>
        public bool IsSosAutoLoginSet()
        {
            if (!SosAutoLoginState.HasValue)
                return false;
            return (SosAutoLoginState & 2) == 2 || (SosAutoLoginState & 3) == 3;
        }

        /// <summary>
        /// Removes the saved region from the base key and then the three global team values. The
        /// in-memory Region and team numbers are left as they are, and the result is true in every
        /// case.
        /// </summary>
        public bool DeleteRegionAndTeam()
        {
            using (CRegistry reg = new CRegistry(Microsoft.Win32.RegistryHive.CurrentUser, Consts.REG_KEY_PATH))
            {
                reg.DeleteValue("SPTRegion");
            }
            TeamListInformation.DeleteGlobalTeamInfo();
            return true;
        }
    }
}
