/*
 * Wraps a flat JSON object that holds clipboard fields and exposes server_key, data and type as
 * typed properties over the node held by the JsonInfoExt base. Each getter returns a default when
 * its key is absent. Each setter reads through its getter first and writes only when the value
 * differs.
 */
using System.Text.Json.Nodes;
using solmetix.Utilities;

namespace solmetix.Iris
{
    /// <summary>
    /// Session clipboard data
    /// </summary>
    public class SessionClipboardData : JsonInfoExt
    {
        public SessionClipboardData(string jstr = null) : base(jstr)
        {                
        }

        public SessionClipboardData(JsonNode jnode) : base(jnode)
        {
            
        }

        public string ServerKey
        {
            get
            {
                if (_jsonNode["server_key"] == null) return "";

                return _jsonNode["server_key"].GetValue<string>();
            }
            set
            {
                // The getter maps an absent key to "", so assigning "" to a missing key writes
                // nothing and leaves the key absent. Assigning null writes a JSON null, which
                // still reads back as "".
                if (ServerKey != value)
                {
                    _jsonNode["server_key"] = value;
                }
            }

        }
        public string Data
        {
            get
            {              
              

                if (_jsonNode["data"] == null) return "";

                return _jsonNode["data"].GetValue<string>();
            }
            set
            {
                if (Data != value)
                {
                    _jsonNode["data"] = value;
                }
            }

        }
        public int Type
        {
            get
            {
                if (_jsonNode["type"] == null) return 0;

                return _jsonNode["type"].GetValue<int>();
            }
            set
            {
                // For the same reason, 0 is never written to a document that lacks "type", because
                // the getter already reports 0.
                if (Type != value)
                {
                    _jsonNode["type"] = value;
                }
            }
        }
    }
}
