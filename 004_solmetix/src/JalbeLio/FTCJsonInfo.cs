/*
 * Parses a JSON message into a node held by the base class and exposes its fields as properties
 * that read and write that node on each access. The one exception is the destination list, which
 * the constructor builds once from the "destination" array into nested Destination wrappers. The
 * sub-objects relay_info and quic_info come back as fresh wrapper objects on each get. relayInfo
 * is null when its key is absent, while quicInfo always gets a wrapper.
 */
using solmetix.Utilities;
using System;
using System.Text.Json;
using System.Text.Json.Nodes;
using System.Collections.Generic;

namespace solmetix.JalbeLio
{
    public class FTCJsonInfo : JsonInfoExt
    {
        public FTCJsonInfo(string jstr) : base(jstr)
        {
            // Built only here, so destination entries added to the node later never appear in this
            // collection.
            DestinationCollection = new Destinations(_jsonNode?["destination"]);
        }
        public string Request { get { if (_jsonNode?["request"] != null) return _jsonNode?["request"].GetValue<string>(); else return ""; } set { _jsonNode["request"] = value; } }
        /// <summary>
        /// Returns null when relay_info is missing. The setter needs a non-null value because it
        /// calls GetRoot on it.
        /// </summary>
        public RelayInfo relayInfo { get { RelayInfo info = null; if (_jsonNode?["relay_info"] != null) info = new RelayInfo(_jsonNode?["relay_info"]); return info; } set { _jsonNode["relay_info"] = value.GetRoot(); } }
        /// <summary>
        /// Unlike relayInfo, this never returns null: a missing key yields a QuicInfo over a null
        /// node.
        /// </summary>
        public QuicInfo quicInfo { get { return new QuicInfo(_jsonNode?["quic_info"] ?? null); } set { _jsonNode["quic_info"] = value.GetRoot(); } }
        /// <summary>
        /// These int? getters return null when the key is missing or holds JSON null, rather than a
        /// default number.
        /// </summary>
        public int? Mode { get { return _jsonNode?["mode"]?.GetValue<int>(); } set { _jsonNode["mode"] = value; } }
        public int? Code { get { return _jsonNode?["code"]?.GetValue<int>(); } set { _jsonNode["code"] = value; } }
        public int? Type { get { return _jsonNode?["type"]?.GetValue<int>(); } set { _jsonNode["type"] = value; } }
        public string Message { get { if (_jsonNode?["message"] != null) return _jsonNode?["message"].GetValue<string>(); else return ""; } set { _jsonNode["message"] = value; } }
        /// <summary>
        /// Unlike Request and Message, a missing fingerprint reads as null, not an empty string.
        /// </summary>
        public string FingerPrint { get { return _jsonNode?["fingerprint"]?.GetValue<string>(); } set { _jsonNode["fingerprint"] = value; } }
        public int? Approve { get { return _jsonNode?["approve"]?.GetValue<int>(); } set { _jsonNode["approve"] = value; } }
        public Destinations DestinationCollection { get; set; }
        public class Destinations : JsonInfoExt
        {
            public List<Destination> Collection;
            public Destinations(JsonNode jnode) : base(jnode)
            {
                Collection = new List<Destination>();
                JsonArray array = null;
                // Only a JSON array is walked. A missing key or any non-array value leaves
                // Collection empty.
                if (_jsonNode is JsonArray) array = _jsonNode.AsArray();
                if (array != null)
                {
                    foreach (var item in array)
                    {
                        // A JSON null element becomes a Destination over a null node, whose
                        // getters then all return null.
                        Destination temp = new Destination(item);
                        Collection.Add(temp);
                    }
                }
            }
            public class Destination : JsonInfoExt
            {
                public Destination(string jstr) : base(jstr) { }
                public Destination(JsonNode jNode) : base(jNode) { }
                public string Host { get { return _jsonNode?["host"]?.GetValue<string>(); } set { _jsonNode["host"] = value; } }
                public int? Index { get { return _jsonNode?["index"]?.GetValue<int>(); } set { _jsonNode["index"] = value; } }
                public string Name { get { return _jsonNode?["name"]?.GetValue<string>(); } set { _jsonNode["name"] = value; } }
                public int? Type { get { return _jsonNode?["type"]?.GetValue<int>(); } set { _jsonNode["type"] = value; } }
                public string User { get { return _jsonNode?["user"]?.GetValue<string>(); } set { _jsonNode["user"] = value; } }
            }
        }
    }
}
