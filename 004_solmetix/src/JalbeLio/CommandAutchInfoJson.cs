/*
 * Wraps a JSON command text and exposes its request, tier and type fields as strings, each read as
 * an empty string when its key is absent, and its quicVersion through the base class's integer
 * helper with 0 as the fallback, cast to int. Every setter writes straight into the node the base
 * class holds.
 */
using solmetix.Utilities;
using System;
using System.Text.Json;
using System.Text.Json.Nodes;

namespace solmetix.JalbeLio
{
    public class CommandAutchInfoJson : JsonInfoExt
    {
        public CommandAutchInfoJson(string jstr) : base(jstr) { }
        public string Request { get { if (_jsonNode?["request"] != null) return _jsonNode?["request"].GetValue<string>(); else return ""; } set { _jsonNode["request"] = value; } }
        public string Tier { get { if (_jsonNode?["tier"] != null) return _jsonNode?["tier"].GetValue<string>(); else return ""; } set { _jsonNode["tier"] = value; } }
        public string Type { get { if (_jsonNode?["type"] != null) return _jsonNode?["type"].GetValue<string>(); else return ""; } set { _jsonNode["type"] = value; } }
        public int? QuicVersion { get { return (int)GetInt64Value(_jsonNode?["quicVersion"], 0); } set { _jsonNode["quicVersion"] = value; } }
    }
}
