using System.Text.Json.Nodes;
using solmetix.Utilities;

namespace solmetix.Cloud
{
    /// <summary>
    /// Class to hold the different data entries of the relay settings.
    /// </summary>
    public class RelayControl : JsonInfoExt
    {
        /// <summary>
        /// Constructor to translate a JsonNode into the settings.
        /// </summary>
        public RelayControl(JsonNode jnode) : base(jnode) { }

        /// <summary>
        /// An entry of the enforced relay url that is obtained from the json node via a string.
        /// </summary>
        public string EnforceTelbelorRelayUrl
        {
            // Unlike the session getters, a null node throws here; only a missing key yields null.
            get => this._jsonNode["enforce_telbelor_relay_url"]?.GetValue<string>();
            // Null is written as a JSON null, keeping the key.
            set => this._jsonNode["enforce_telbelor_relay_url"] = value;
        }

        /// <summary>
        /// The enforced relay url for the source side (key as in SessionJsonDef.EnforceSrcRelayUrl).
        /// </summary>
        public string EnforceSrcRelayUrl
        {
            get => this._jsonNode["enforce_src_relay_url"]?.GetValue<string>();
            set => this._jsonNode["enforce_src_relay_url"] = value;
        }
    }
}
