/*
 * Holds two JSON wrappers nested in Common, both built on JsonInfoExt and reached through
 * ApiServerInfo: NetworkInterface for each "network_interfaces" element and OsLogonInfo for
 * "os_logon_info". Their properties read and write single keys on the wrapped node and return null
 * for missing keys, except LogonNow.
 */
namespace solmetix.Cloud
{
    public class Common
    {
        /// <summary>
        /// from 'class NetworkInterface'
        /// </summary>
        public class NetworkInterface : Utilities.JsonInfoExt
        {
            public NetworkInterface(System.Text.Json.Nodes.JsonNode? jnode) : base(jnode)
            {
            }

            public string? Kind { get { return _jsonNode?["kind"]?.GetValue<string>(); } set { _jsonNode!["kind"] = value; } }

            public string? Name { get { return _jsonNode?["name"]?.GetValue<string>(); } set { _jsonNode!["name"] = value; } }

            public string? IPAddress { get { return _jsonNode?["ip_addr"]?.GetValue<string>(); } set { _jsonNode!["ip_addr"] = value; } }

            /// <summary>
            /// Nullable, so a missing "port" can be told apart from a port of 0.
            /// </summary>
            public int? Port { get { return _jsonNode?["port"]?.GetValue<int>(); } set { _jsonNode!["port"] = value; } }

            public string? MACAddress { get { return _jsonNode?["mac_addr"]?.GetValue<string>(); } set { _jsonNode!["mac_addr"] = value; } }

            public string? Key { get { return _jsonNode?["key"]?.GetValue<string>(); } set { _jsonNode!["key"] = value; } }
        }

        /// <summary>
        /// from 'class ApiServerInfo::OsLogonInfo'
        /// </summary>
        public class OsLogonInfo : Utilities.JsonInfoExt
        {
            public OsLogonInfo(System.Text.Json.Nodes.JsonNode? jnode) : base(jnode)
            {
            }

            public string? Domain { get { return _jsonNode?["domain"]?.GetValue<string>(); } set { _jsonNode!["domain"] = value; } }

            public string? User { get { return _jsonNode?["user"]?.GetValue<string>(); } set { _jsonNode!["user"] = value; } }

            /// <summary>
            /// Reports a missing "logon_now" as false, through the fallback passed to
            /// GetBooleanValue, rather than as null.
            /// </summary>
            public bool LogonNow { get { return GetBooleanValue(_jsonNode?["logon_now"], false); } set { _jsonNode!["logon_now"] = value; } }
        }
    }

}
