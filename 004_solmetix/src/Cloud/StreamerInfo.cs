/*
 * Gathers what a client needs to reach one device: its key, optional sharing credentials, the
 * ApiServerInfo record, and session and relay control objects. From these it derives a SHA-1 probe
 * payload, a relay host, port and path that an enforced relay URL in RelayControl overrides, and
 * the IsSkipOSC decision. The two-argument constructor leaves SessionControl and RelayControl
 * null, so the relay properties need RelayControl assigned first, and they read Info as well.
 */
using System;
using System.Security.Cryptography;
using System.Text;
using solmetix.Log;
using solmetix.Utilities;

namespace solmetix.Cloud
{
    public class StreamerInfo
    {
        public string Key { get; set; } = string.Empty;

        public string SharedToken { get; set; } = string.Empty;

        public string SharedSpid { get; set; } = string.Empty;

        public string SharedCredential { get; set; } = string.Empty;

        public string Name { get { return Info.Name ?? ""; } }

        private string _aggregatePermissionHex = string.Empty;

        public BitFlags AggregatePermissionObj { get; set; } = new BitFlags(64);

        public string AggregatePermission { 
            get
            {
                return _aggregatePermissionHex;
            }

            // Only a string that AggregatePermissionObj accepts is kept; a rejected value leaves
            // the previous hex string in place. This value is separate from
            // Info.AggregatePermission, which IsSkipOSC reads.
            set
            {
                if(AggregatePermissionObj.FromHexString(value))
                {
                    _aggregatePermissionHex = value;
                }

            }
        }

        public ApiServerInfo Info { get; set; }

        public SessionControl SessionControl { get; set; }

        public RelayControl RelayControl { get; set; }

        #region methods

        public StreamerInfo(string key, ApiServerInfo info)
        {
            Key = key;
            Info = info;
        }

        public StreamerInfo(string key, string sharedToken, string sharedSpid, string sharedCredential, ApiServerInfo info, string aggreagtePermission, SessionControl sessionControl, RelayControl relayControl)
        {
            Key = key;
            SharedToken = sharedToken;
            SharedSpid = sharedSpid;
            SharedCredential = sharedCredential;
            // Runs the setter above, so an unparseable string leaves the property empty.
            AggregatePermission = aggreagtePermission;

            // update capability
            Info = info;
            // Assigning the property to itself runs its setter, which writes the key back and
            // reloads Info's capability bitmap from it.
            Info.CapabilityHex = info.CapabilityHex;

            SessionControl = sessionControl;
            RelayControl = relayControl;
            // Environment.TickCount counts milliseconds since system start; the uint cast keeps
            // the stamp unsigned after it wraps negative. sessionControl must not be null here.
            SessionControl.LastUpdated = (uint)Environment.TickCount;
        }

        public byte[] GetProbePayload(string defaultID)
        {
            // Only an empty ID reaches this check; a null one throws NullReferenceException at
            // Length.
            if (defaultID.Length <= 0)
                throw new ArgumentNullException("invalid parameter with probe id.");

            var probeID = GetProbeID(defaultID);

            // The payload is the 20-byte SHA-1 digest of the UTF-8 bytes of the lowercased probe
            // ID, so "ABC" and "abc" give the same bytes.
            using (SHA1 Sha1Hash = SHA1.Create())
            {
                // 将输入字符串转换为字节数组并计算哈希数据
                byte[] data = Sha1Hash.ComputeHash(Encoding.UTF8.GetBytes(probeID));

                // 返回哈希值
                return data;
            }
        }

        public string GetProbeID(string defaultID)
        {
            string probeID = defaultID;

            // check if they invite by share spid, then use shared spid instead
            if (SharedSpid != null && SharedSpid.Length > 0)
                probeID = SharedSpid;

            // Lowercasing uses the current culture: with SharedSpid "Xy9" and default "ABC" the
            // result is "xy9", with an empty SharedSpid it is "abc".
            return probeID.ToLower();
        }

        /// <summary>
        /// from 'bool StreamerInfo::IsRDPPassThroughType()'
        /// </summary>
        public bool IsRDPPassThroughType
        {
            get
            {
                if (Info?.SrsType is null)
                    return false;

                return 
                (
                    Info.SrsType == (int)ServerRelayServiceType.SERVER_RELAY_SERVICE_TYPE_RDP
                || Info.SrsType == (int)ServerRelayServiceType.SERVER_RELAY_SERVICE_TYPE_PASSTHROUGH_VPN
                );
            }
        }

        /// <summary>
        /// from 'std::string StreamerInfo::GetRelayEndpoint(bool bIpv6) const'
        /// </summary>
        public string RelayHost
        {
            get
            {
                string result = Info._RelayInterface.GetAddress() ?? "";

                if (RelayControl.EnforceSrcRelayUrl is not null)
                {
                    try
                    {
                        Uri uri = new Uri(RelayControl.EnforceSrcRelayUrl);
                        result = uri.Host;
                    }
                    catch (UriFormatException ex)
                    {
                    }
                }

                return result;
            }
        }

        /// <summary>
        /// from 'uint16_t StreamerInfo::GetWebSocketPort(bool bIpv6) const'
        /// </summary>
        public ushort RelayPort
        {
            get
            {
                // Defaults to the relay interface port or 0; for an enforced URL with no explicit
                // port, Uri.Port supplies the scheme's default, and the int is narrowed to ushort.
                int result = Info._RelayInterface.Port ?? 0;

                if (RelayControl.EnforceSrcRelayUrl is not null)
                {
                    try
                    {
                        Uri uri = new Uri(RelayControl.EnforceSrcRelayUrl);
                        result = uri.Port;
                    }
                    catch (UriFormatException ex)
                    {
                    }
                }

                return (ushort)result;
            }
        }

        /// <summary>
        /// from 'std::string StreamerInfo::GetWebSocketPath(bool bIpv6) const'
        /// </summary>
        public string WebSocketPath
        {
            get
            {
                // Without an enforced URL that parses, this returns the relay address, the same
                // string as RelayHost's default, rather than a path.
                string result = Info._RelayInterface.GetAddress() ?? "";

                if (RelayControl.EnforceSrcRelayUrl is not null)
                {
                    try
                    {
                        Uri uri = new Uri(RelayControl.EnforceSrcRelayUrl);
                        result = uri.PathAndQuery;
                    }
                    catch (UriFormatException ex)
                    {
                    }
                }

                return result;
            }
        }

        public bool EnableWebSocket
        {
            get
            {
                // True only when an enforced URL parses and its scheme is wss; ws, https or no
                // enforced URL give false.
                bool result = false;
                if (RelayControl.EnforceSrcRelayUrl is not null)
                {
                    try
                    {
                        Uri uri = new Uri(RelayControl.EnforceSrcRelayUrl);
                        result = uri.Scheme.ToLower() == "wss";

                    }
                    catch (UriFormatException ex)
                    {
                    }
                }

                return result;
            }
        }

        /// <summary>
        /// from 'bool StreamerInfo::IsSkipOSC(bool twoFAVerified) const'
        /// </summary>
        /// <param name="twoFAVerified">OTP is passed or not</param>
        /// <returns></returns>
        public bool IsSkipOSC(bool twoFAVerified)
        {
            // All four must hold: 2FA passed, the capability bitmap has the no-screenshot SPICE
            // flag, the aggregate permission lacks P_OSC, and the group-policy password
            // requirement is not set. A null Info fails the capability test, while a null password
            // result counts as not required.
            bool result = false;

            // Parsed from Info's "aggregate_permission" hex string, not from this object's
            // AggregatePermission property.
            var asp = new BitFlags(Info?.AggregatePermission);

            CLogger.LOG_DEBUG
                (
                "StreamerInfo",
                " isSkipOSC - 2FA({0}), srs cap({1}), asp({2}), reqPwd({3})",
                twoFAVerified,
                Info?.CapabilityHexObj.IsFlagOn((ulong)CloudCapabilityFlag.CAP_CAC2_PERM_NO_SCRNSHOT_SCRNCAP_SPICE),
                asp.IsFlagOn((ulong)CC_Access.P_OSC),
                Info?.Extra_Info?.IsReqPwd((uint)Preference_PWD_REQ.PWD_REQ_GRPPOLICY)
                );


            if (twoFAVerified)
            {
                if
                (
                    Info?.CapabilityHexObj.IsFlagOn((ulong)CloudCapabilityFlag.CAP_CAC2_PERM_NO_SCRNSHOT_SCRNCAP_SPICE) == true
                    && asp.IsFlagOn((ulong)CC_Access.P_OSC) != true
                    && Info?.Extra_Info?.IsReqPwd((uint)Preference_PWD_REQ.PWD_REQ_GRPPOLICY) != true
                )
                {
                    result = true;
                }
            }

            return result;
        }

        #endregion
    }
}
