/*
 * Wraps a policy JSON document and exposes each of its top-level sections as a typed object. Both
 * constructors let the base class parse or adopt the node, then CreateNodes builds the section
 * wrappers from it, so the wrappers exist as soon as construction ends. ToJsonString copies five
 * of the wrappers back into the node before the base class serializes it, and that is how edits
 * made through those wrappers reach the output. PackDefaultPolicyInfo is a separate static helper
 * that builds a default policy object from scratch.
 */
using System;
using System.Net.NetworkInformation;
using System.Text.Json.Nodes;
using solmetix.Utilities;

namespace solmetix.Iris {
    public class PolicySrcInfo : JsonInfoExt {
        public PolicySrcInfo(JsonNode jNode) : base(jNode) { CreateNodes(); }

        public PolicySrcInfo(string? jstr = null) : base(jstr) { CreateNodes(); }

        /// <summary>
        /// Most sections are handed over as a serialized string, which is null when the key is
        /// absent; network_control alone is passed as the node itself.
        /// </summary>
        private void CreateNodes()
        {
            FeatureControl = new PolicyFeatureControl(_jsonNode["feature_control"]?.ToJsonString());
            Policy = new PolicyPolicy(_jsonNode["policy"]?.ToJsonString());
            SecurityControl = new PolicySecurityControl(_jsonNode["security_control"]?.ToJsonString());
            UIControl = new PolicyUIControl(_jsonNode["ui_control"]?.ToJsonString());
            WaterfallControl = new PolicyWaterfallControl(_jsonNode["waterfall_control"]?.ToJsonString());
            WebSocket = new PolicyWebSocket(_jsonNode["websocket"]?.ToJsonString());
            Experiments = new PolicyExperiments(_jsonNode["experiments"]?.ToJsonString());
            NetworkControl = new PolicyNetworkControl(_jsonNode["network_control"]);
        }

        public PolicyFeatureControl FeatureControl { get; private set; }
        public PolicyPolicy Policy { get; private set; }
        public PolicySecurityControl SecurityControl { get; private set; }
        public PolicyUIControl UIControl { get; private set; }
        public PolicyWaterfallControl WaterfallControl { get; private set; }
        public PolicyWebSocket WebSocket { get; private set; }
        public PolicyExperiments Experiments { get; private set; }
        public PolicyNetworkControl NetworkControl { get; private set; }

        /// <summary>
        /// Only feature_control, security_control, ui_control, waterfall_control and websocket are
        /// reassigned here; policy, experiments and network_control keep whatever the node already
        /// held.
        /// </summary>
        public override string ToJsonString()
        {
            _jsonNode["feature_control"] = FeatureControl.GetRoot();
            // The security section writes its own session-recording edits back as it serializes.
            _jsonNode["security_control"] = JsonNode.Parse(SecurityControl.ToJsonString());
            _jsonNode["ui_control"] = UIControl.GetRoot();
            _jsonNode["waterfall_control"] = WaterfallControl.GetRoot();
            _jsonNode["websocket"] = WebSocket.GetRoot();
            return base.ToJsonString();
        }

        /// <summary>
        /// With policyDataOnly true, the result is an empty object; otherwise it is an envelope
        /// with dev_uuid, a policy object and readonly set to false.
        /// </summary>
        public static JsonObject PackDefaultPolicyInfo(string srcUuid, bool policyDataOnly)
        {
            JsonObject json_policy = null;

            if (policyDataOnly)
            {
                json_policy = new JsonObject();
            }
            else
            {
                json_policy = new JsonObject()
                {
                    ["dev_uuid"] = srcUuid,
                    ["policy"] = new JsonObject()
                };
                // The default policy holds feature_control, security_control, ui_control and
                // websocket sections and has no waterfall_control entry.
                json_policy["policy"]["feature_control"] = new JsonObject();
                // Stamped with the local time at the moment of the call, formatted as
                // year-month-day followed by 24-hour time.
                json_policy["policy"]["feature_control"]["notification"] =
                    DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss");
                json_policy["policy"]["feature_control"]["remote_stylus"] = true;
                json_policy["policy"]["feature_control"]["share_screen"] = true;
                json_policy["policy"]["feature_control"]["sos_share_screen"] = true;

                json_policy["policy"]["security_control"] = new JsonObject();
                json_policy["policy"]["security_control"]["anti_screen_capture"] = false;
                json_policy["policy"]["security_control"]["save_credential"] = true;
                json_policy["policy"]["security_control"]["save_security_code"] = false;

                json_policy["policy"]["ui_control"] = new JsonObject();
                json_policy["policy"]["ui_control"]["conn_bubble"] = new JsonObject();
                json_policy["policy"]["ui_control"]["conn_bubble"]["show_cmpt_bubble"] = true;
                json_policy["policy"]["ui_control"]["conn_bubble"]["show_file_bubble"] = true;
                json_policy["policy"]["ui_control"]["conn_bubble"]["show_remote_bubble"] = true;
                json_policy["policy"]["ui_control"]["show_os_logon"] = true;

                json_policy["policy"]["websocket"] = new JsonObject();
                // api_gateway and subscribable are written as explicit JSON nulls, so both keys
                // are present in the output.
                json_policy["policy"]["websocket"]["api_gateway"] = null;
                json_policy["policy"]["websocket"]["ping_pong"] = 0;
                json_policy["policy"]["websocket"]["subscribable"] = null;

                json_policy["readonly"] = false;
            }

            return json_policy;
        }
    }
}
