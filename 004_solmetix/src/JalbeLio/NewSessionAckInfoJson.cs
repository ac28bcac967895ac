/*
 * Reads an acknowledgement JSON text and exposes its request string (empty when absent) plus
 * relay_info and quic_info sub-objects, each wrapped anew on every get. relayInfo is null when its
 * key is missing, while quicInfo never is.
 */
using solmetix.Utilities;
using System.Text.Json;
using System.Text.Json.Nodes;

namespace solmetix.JalbeLio
{
    public class NewSessionAckInfoJson : JsonInfoExt
    {
        public NewSessionAckInfoJson(string jstr) : base(jstr) { }
        public string Request { get { if (_jsonNode?["request"] != null) return _jsonNode?["request"].GetValue<string>(); else return ""; } set { _jsonNode["request"] = value; } }
        public RelayInfo relayInfo { get { RelayInfo info = null; if (_jsonNode?["relay_info"] != null) info = new RelayInfo(_jsonNode?["relay_info"]); return info; } set { _jsonNode["relay_info"] = value.GetRoot(); } }
        public QuicInfo quicInfo { get { return new QuicInfo(_jsonNode?["quic_info"] ?? null); } set { _jsonNode["quic_info"] = value.GetRoot(); } }
    }
}
