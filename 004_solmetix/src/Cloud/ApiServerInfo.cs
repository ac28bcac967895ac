/*
 * Wraps a device's server-information JSON object, with its scalar properties reading and writing
 * single keys on the root node held by JsonInfoExt, and nested objects handed to small wrapper
 * classes of the same kind. Getters use null-conditional access, so a missing key or a missing
 * root yields null, while setters index the root directly and need it to exist. Both constructors
 * pass the JSON to the base and then run CreateNodes, which builds QuicInfo and loads the 64-bit
 * capability bitmap from the hex string. List and object getters build fresh lists or wrappers on
 * every call, and list setters replace the whole JSON array.
 */
using System;
using System.Collections.Generic;
using System.Text.Json.Nodes;
using solmetix.Iris;
using solmetix.Utilities;

/// <summary>
/// API Server 'ServerInformation'
/// </summary>
namespace solmetix.Cloud
{
    /// <summary>
    /// Extends JsonInfoExt, whose _jsonNode root every property below reads and writes.
    /// </summary>
    public class ApiServerInfo : JsonInfoExt
    {
        /// <summary>
        /// Parsing the string is left to the base; CreateNodes then works on whatever root that
        /// produced.
        /// </summary>
        public ApiServerInfo(string jstr) : base(jstr)
        {
            CreateNodes();
        }

        public ApiServerInfo(JsonNode jnode) : base(jnode)
        {
            CreateNodes();
        }

        /// <summary>
        /// Runs in the constructor body, after the base constructor has stored the JSON, so
        /// _jsonNode is ready. QuicInfo is created even when "quic" is absent, over a null node.
        /// </summary>
        private void CreateNodes()
        {
            QuicInfo = new Quic(_jsonNode?["quic"]);

            // Going through the getter rather than the setter loads the bitmap without writing the
            // key back into the JSON; when the key is absent the bitmap keeps the state the field
            // initializer gave it.
            var hex = CapabilityHex;
            if (hex is not null)
                CapabilityHexObj.FromHexString(hex);
        }

        #region Properties

        /// <summary>
        /// A missing key returns null, and GetValue throws InvalidOperationException when the
        /// stored JSON value has another type, such as a number here; the setter's null-forgiving
        /// index throws NullReferenceException when there is no root.
        /// </summary>
        public string Name { get { return _jsonNode?["name"]?.GetValue<string>(); } set { _jsonNode!["name"] = value; } }

        public string HostName { get { return _jsonNode?["host_name"]?.GetValue<string>(); } set { _jsonNode!["host_name"] = value; } }

        public string DevUUID { get { return _jsonNode?["dev_uuid"]?.GetValue<string>(); } set { _jsonNode!["dev_uuid"] = value; } }

        /// <summary>
        /// Nullable so callers can tell an absent "online" key, which reads as null, from an
        /// explicit false.
        /// </summary>
        public bool? Online { get { return _jsonNode?["online"]?.GetValue<bool>(); } set { _jsonNode!["online"] = value; } }

        public bool? Connected { get { return _jsonNode?["connected"]?.GetValue<bool>(); } set { _jsonNode!["connected"] = value; } }

        public int? OS { get { return _jsonNode?["os"]?.GetValue<int>(); } set { _jsonNode!["os"] = value; } }

        public List<int> TagIds
        {
            // Returns null when "tag_ids" is missing and an empty list for an empty array; the
            // list is a copy, so changing it does not touch the JSON until it is assigned back.
            // Each element goes through JsonNode's explicit int conversion, which throws for
            // non-numeric items.
            get
            {
                List<int> result = null;
                var array = _jsonNode?["tag_ids"]?.AsArray();

                if(array is not null)
                {
                    result = new List<int>();
                    foreach (var item in array!)
                        result.Add((int)item!);
                }
                
                return result;
            }

            // Assigning null is ignored and leaves any existing array in place; any other list
            // replaces the array entirely, so [3, 7] becomes "tag_ids": [3,7].
            set
            {
                if (value is not null)
                {
                    var array = new JsonArray();
                    foreach (var item in value)
                        array.Add(item);

                    _jsonNode!["tag_ids"] = array;
                }
            }
        }

        public int? SrsType { get { return _jsonNode?["srs_type"]?.GetValue<int>(); } set { _jsonNode!["srs_type"] = value; } }

        public string RdsUUID { get { return _jsonNode?["rds_uuid"]?.GetValue<string>(); } set { _jsonNode!["rds_uuid"] = value; } }

        /// <summary>
        /// Never returns null itself: each read builds a new ExtraInfo over the "extra_info" node,
        /// or over null when the key is absent. The setter stores the wrapper's root, so assigning
        /// null throws at value.GetRoot().
        /// </summary>
        public ExtraInfo Extra_Info { get { var node = _jsonNode?["extra_info"]; if (node is null) node = null; return new ExtraInfo(node); } set { _jsonNode!["extra_info"] = value.GetRoot(); } }

        public bool? OS_Login { get { return _jsonNode?["os_logon"]?.GetValue<bool>(); } set { _jsonNode!["os_logon"] = value; } }

        /// <summary>
        /// Built the same way as Extra_Info, over the "os_logon_info" node or null, so a missing
        /// key still gives a wrapper whose fields read as absent.
        /// </summary>
        public Common.OsLogonInfo OS_LoginInfo { get { return new Common.OsLogonInfo(_jsonNode?["os_logon_info"]); } set { _jsonNode!["os_logon_info"] = value.GetRoot(); } }

        /// <summary>
        /// permission on this dev for current user, usually with permission enum CC_Access
        /// </summary>
        public long AccessPermission { get { return GetInt64Value(_jsonNode?["access_permission"], 0); } set { _jsonNode!["access_permission"] = value; } }

        public string SharedToken { get { return _jsonNode?["share_token"]?.GetValue<string>(); } set { _jsonNode!["share_token"] = value; } }

        public string OSVersion { get { return _jsonNode?["os_version"]?.GetValue<string>(); } set { _jsonNode!["os_version"] = value; } }

        /// <summary>
        /// dev capabilities bitmap, usually with permission enum CC_Capability 
        /// </summary>
        public int? Capability { get { return _jsonNode?["capability"]?.GetValue<int>(); } set { _jsonNode!["capability"] = value; } }

        /// <summary>
        /// Setting the hex string also loads the 64-bit CapabilityHexObj; the constructor loads it
        /// from the JSON when "capability_hex" is present.
        /// </summary>
        public string CapabilityHex
        {
            get
            {
                return _jsonNode?["capability_hex"]?.GetValue<string>();
            }
            // Writes the key first, then reloads CapabilityHexObj from the same string so the
            // bitmap follows the JSON after a successful parse.
            set
            {
                _jsonNode!["capability_hex"] = value;
                CapabilityHexObj.FromHexString(value);
            }
        }
        /// <summary>
        /// Created with 64 bits by the field initializer, which runs before the base constructor,
        /// so CreateNodes and the CapabilityHex setter always have an instance to load into; with
        /// no setter exposed, the same object is reloaded rather than replaced.
        /// </summary>
        private BitFlags _capabilityHexObj = new BitFlags(64);
        public BitFlags CapabilityHexObj { get { return _capabilityHexObj; } }

        public string Version { get { return _jsonNode?["version"]?.GetValue<string>(); } set { _jsonNode!["version"] = value; } }

        public string PublicIP { get { return _jsonNode?["pub_ip"]?.GetValue<string>(); } set { _jsonNode!["pub_ip"] = value; } }

        /// <summary>
        /// Unlike the nullable ints, a missing "port" yields the fallback 0 given to GetInt64Value,
        /// and the 64-bit result is narrowed to int.
        /// </summary>
        public int Port { get { return (int)GetInt64Value(_jsonNode?["port"], 0); } set { _jsonNode!["port"] = value; } }

        public string SPID { get { return _jsonNode?["spid"]?.GetValue<string>(); } set { _jsonNode!["spid"] = value; } }

        public bool? Superuser { get { return _jsonNode?["superuser"]?.GetValue<bool>(); } set { _jsonNode!["superuser"] = value; } }

        public bool? Meeting { get { return _jsonNode?["meeting"]?.GetValue<bool>(); } set { _jsonNode!["meeting"] = value; } }

        public bool? MDSGateway { get { return _jsonNode?["mds_gateway"]?.GetValue<bool>(); } set { _jsonNode!["mds_gateway"] = value; } }

        public string MDSClientName { get { return _jsonNode?["mds_client_name"]?.GetValue<string>(); } set { _jsonNode!["mds_client_name"] = value; } }

        /// <summary>
        /// _RelayInterface
        /// 'RelayInterface'
        /// </summary>
        public RelayInterface _RelayInterface { get { var node = _jsonNode?["relay_interface"]; if (node is null) node = null; return new RelayInterface(node); } set { _jsonNode!["relay_interface"] = value.GetRoot(); } }

        /// <summary>
        /// _NetworkInterface
        ///  'NetworkInterfaces'
        /// </summary>
        public List<Common.NetworkInterface> _NetworkInterface
        {
            // Builds one NetworkInterface wrapper per array element, in array order, on every
            // read; a missing key gives null and an empty array an empty list.
            get { 
                List<Common.NetworkInterface> result = null;
                var array = _jsonNode?["network_interfaces"]?.AsArray();
                if(array is not null)
                {
                    result = new List<Common.NetworkInterface>();
                    foreach (var item in array!)
                        result.Add(new Common.NetworkInterface(item));
                }

                return result;
            }

            // A null list is ignored; otherwise the whole "network_interfaces" array is rebuilt
            // from the list.
            set
            {
                if (value is not null)
                {
                    var array = new JsonArray();
                    // Each root is deep-cloned because a System.Text.Json node may have only one
                    // parent and these roots can already belong to another tree; a wrapper with a
                    // null root adds a JSON null element.
                    foreach (var item in value)
                        array.Add(item.GetRoot()?.DeepClone());

                    _jsonNode!["network_interfaces"] = array;
                }

            }
        }

        /// <summary>
        /// _SessionControl 
        /// </summary>
        public SessionControl _SessionControl { get { var node = _jsonNode?["session_control"]; if (node is null) node = null; return new SessionControl(node); } set { _jsonNode!["session_control"] = value.GetRoot(); } }

        /// <summary>
        /// _Watermark
        /// 'WatermarkInfo'
        /// </summary>
        public WatermarkInfo Watermark { get { var node = _jsonNode?["watermark"]; if (node is null) node = null; return new WatermarkInfo(node); } set { _jsonNode!["watermark"] = value.GetRoot(); } }

        /// <summary>
        /// Access permission control aggregation - hex string
        /// </summary>
        public string AggregatePermission { get { return _jsonNode?["aggregate_permission"]?.GetValue<string>(); } set { _jsonNode!["aggregate_permission"] = value; } }

        /// <summary>
        /// _SessionNotification
        /// contents are following 'SessionNotificationInfo'
        /// </summary>
        public SessionNotification _SessionNotification { get { var node = _jsonNode?["session_notification"]; if (node is null) node = null; return new SessionNotification(node); } set { _jsonNode!["session_notification"] = value.GetRoot(); } }

        /// <summary>
        /// Set once by CreateNodes; as an auto-property it is not tied to the "quic" key, so
        /// assigning another Quic does not change the JSON and JSON changes do not reach it.
        /// </summary>
        public Quic QuicInfo { get; set; }

        #endregion

        #region Nested Class

        /// <summary>
        /// Wraps the "extra_info" object; its "force_auth" number doubles as the bitmask that
        /// IsReqPwd tests.
        /// </summary>
        public class ExtraInfo : JsonInfoExt
        {
            public ExtraInfo(JsonNode jnode) : base(jnode)
            {
            }

            public int? ForceAuth { get { return _jsonNode?["force_auth"]?.GetValue<int>(); } set { _jsonNode!["force_auth"] = value; } }

            /// <summary>
            /// 'capability'
            /// </summary>
            public int? Capability { get { return _jsonNode?["capability"]?.GetValue<int>(); } set { _jsonNode!["capability"] = value; } }

            /// <summary>
            /// A missing "os" falls back to DEV_TYPE_UNKNOWN, which is also passed to Util.ToEnum
            /// as its default; the setter stores the enum's integer value.
            /// </summary>
            public DEV_TYPE OS { get { var val = _jsonNode?["os"]?.GetValue<int>(); return Utilities.Util.ToEnum(val ?? (int)DEV_TYPE.DEV_TYPE_UNKNOWN, DEV_TYPE.DEV_TYPE_UNKNOWN); } set { _jsonNode!["os"] = (int)value; } }

            public string HardwareInfo { get { return _jsonNode?["hw_info"]?.GetValue<string>(); } set { _jsonNode!["hw_info"] = value; } }

            public string SRSState { get { return _jsonNode?["srs_state"]?.GetValue<string>(); } set { _jsonNode!["srs_state"] = value; } }

            public List<string> Domain
            {
                // Same null-versus-empty and copy rules as TagIds, with each item read through
                // JsonNode's explicit string conversion.
                get {
                    List<string> result = null;
                    var array = _jsonNode?["domain"]?.AsArray();
                    if(array is not null)
                    {
                        result = new List<string>();
                        foreach (var item in array!)
                            result.Add((string)item!);
                    }
                    
                    return result;
                }

                // A null list leaves "domain" unchanged; any other list replaces the array.
                set
                {
                    if (value is not null)
                    {
                        var array = new JsonArray();
                        foreach (var item in value)
                            array.Add(item);

                        _jsonNode!["domain"] = array;
                    }
                }
            }
            /// <summary>
            /// check whether password is required
            /// </summary>
            /// <param name="type">use ENUM 'Preference_PWD_REQ'</param>
            /// <returns></returns>
            public bool IsReqPwd(uint type)
            {
                // Requires every bit of type to be set in "force_auth": with ForceAuth 6 (binary
                // 110), type 2 gives 6 & 2 = 2 and true, while type 3 gives 6 & 3 = 2, not 3, and
                // false. Both sides are widened to long so the int and uint compare in one type; a
                // type of 0 matches any present value.
                if (ForceAuth is int nForceAuth)
                    return (((long)nForceAuth) & ((long)type)) == ((long)type);

                // A missing "force_auth" means no password requirement is reported.
                return false;
            }

        }

        /// <summary>
        /// Relay endpoint data that StreamerInfo reads for its default relay host and port when no
        /// enforced relay URL applies.
        /// </summary>
        public class RelayInterface : JsonInfoExt
        {
            public RelayInterface(JsonNode jnode) : base(jnode)
            {
            }

            // marked for Relay_Host
            public string FQDN { get { return _jsonNode?["fqdn"]?.GetValue<string>(); } set { _jsonNode!["fqdn"] = value; } }
            // marked for Relay_Host_v4
            public string IPAddress { get { return _jsonNode?["ip_addr"]?.GetValue<string>(); } set { _jsonNode!["ip_addr"] = value; } }
            public int? Port { get { return _jsonNode?["port"]?.GetValue<int>(); } set { _jsonNode!["port"] = value; } }
            public string RelayKeySrc {  get { return _jsonNode?["relay_key_src"]?.GetValue<string>(); } set { _jsonNode!["relay_key_src"] = value; } }

            /// <summary>
            /// Prefers the host name: a null or empty FQDN falls back to IPAddress, which may
            /// itself be null and which StreamerInfo turns into an empty string.
            /// </summary>
            public string GetAddress()
            {
                if(!string.IsNullOrEmpty(FQDN))
                    return FQDN;

                return IPAddress;
            }
        }

        public class WatermarkInfo : JsonInfoExt
        {
            public WatermarkInfo(JsonNode jnode) : base(jnode)
            {
            }

            public string Text { get { return _jsonNode?["text"]?.GetValue<string>(); } set { _jsonNode!["text"] = value; } }

            public string SrcName { get { return _jsonNode?["src_name"]?.GetValue<string>(); } set { _jsonNode!["src_name"] = value; } }

            public string SrcPublicIP { get { return _jsonNode?["src_public_ip"]?.GetValue<string>(); } set { _jsonNode!["src_public_ip"] = value; } }

            public string SrcUser { get { return _jsonNode?["src_user"]?.GetValue<string>(); } set { _jsonNode!["src_user"] = value; } }

            public string SrsName { get { return _jsonNode?["srs_name"]?.GetValue<string>(); } set { _jsonNode!["srs_name"] = value; } }

            public string SrsPublicIP { get { return _jsonNode?["srs_public_ip"]?.GetValue<string>(); } set { _jsonNode!["srs_public_ip"] = value; } }

            /// <summary>
            /// True only when all six fields are null or empty, which is also what a wrapper over a
            /// node lacking all these keys reports.
            /// </summary>
            public bool Empty()
            {
                return (string.IsNullOrEmpty(SrcPublicIP) && string.IsNullOrEmpty(SrcName) && string.IsNullOrEmpty(SrcUser) && string.IsNullOrEmpty(SrsPublicIP) && string.IsNullOrEmpty(SrsName) && string.IsNullOrEmpty(Text));
            }

        }

        /// <summary>
        /// SessionNotificationInfo
        /// </summary>
        public class SessionNotification : JsonInfoExt
        {
            public SessionNotification(JsonNode jnode) : base(jnode)
            {
            }

            public SessionNotification(string jstr) : base(jstr)
            {
            }

            /// <summary>
            /// existing features shown to user
            ///     '1' - Remote Camera
            ///     '2' - Remote Microphone
            /// </summary>
            public string Mode { get { return _jsonNode?["mode"]?.GetValue<string>(); } set { _jsonNode!["mode"] = value; } }
            /// <summary>
            /// close for automatic 
            /// </summary>
            public bool? AllowCloseBanner { get { return _jsonNode?["allow_close_banner"]?.GetValue<bool>(); } set { _jsonNode!["allow_close_banner"] = value; } }
            /// <summary>
            /// no watermardk if trial by team member
            /// </summary>
            public bool? TrialTeam { get { return _jsonNode?["trial_team"]?.GetValue<bool>(); } set { _jsonNode!["trial_team"] = value; } }
            public string SrcPublicIP { get { return _jsonNode?["src_public_ip"]?.GetValue<string>(); } set { _jsonNode!["src_public_ip"] = value; } }

            /// <summary>
            /// output the formated bitrate 'uInt'
            /// ENUM 'SessionnNotificationUInt'
            /// </summary>
            /// <returns></returns>
            public uint OutputUInt()
            {
                // Builds the bitmask in two stages: the team and banner flags from the two
                // booleans, where null counts as false, then the camera and microphone flags from
                // the bits of the numeric Mode string.
                uint res = 0;

                if (TrialTeam == true)
                    res |= (int)SessionnNotificationUInt.TEAM_PLAN;

                if (AllowCloseBanner == true)
                    res |= (int)SessionnNotificationUInt.CLOSEABLE;


                // A Mode that is not an integer, such as "", "abc" or a value beyond int range,
                // makes int.Parse throw; the error is logged and the team and banner bits already
                // set are still returned.
                try
                {
                    // A missing Mode is treated as "0", which adds neither media flag.
                    int modeParse = int.Parse(Mode ?? "0");

                    if ((modeParse & (int)Preference_CC_Mode.CC_MODE_CAMERA) != 0)
                        res |= (int)SessionnNotificationUInt.CAMERA;

                    if ((modeParse & (int)Preference_CC_Mode.CC_MODE_MIC) != 0)
                        res |= (int)SessionnNotificationUInt.MIC;

                }
                catch (Exception ex)
                {
                    Log.CLogger.LOG_ERR("SessionNotification", "{0}({1})", ex.Message, ex.HResult);
                }

                return res;
            }
        }

        /// <summary>
        /// Quic structured data
        /// </summary>
        public class Quic : JsonInfoExt
        {
            public Quic(JsonNode jNode) : base(jNode)
            {
            }

            public Quic(string jStr) : base(jStr)
            {
            }

            public string FQDN { get { return _jsonNode?["fqdn"]?.GetValue<string>(); } set { _jsonNode!["fqdn"] = value; } }
            /// <summary>
            /// Falls back to 0 when "port" is missing, like ApiServerInfo.Port.
            /// </summary>
            public int Port { get { return (int)GetInt64Value(_jsonNode?["port"], 0); } set { _jsonNode!["port"] = value; } }
        }

        #endregion



    }
}
