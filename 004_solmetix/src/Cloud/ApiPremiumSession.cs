/*
 * Requests a session for a remote tool on one device, using a POST whose JSON body names the
 * device, the tool and a window name, and parses the reply. The HTTP method is fixed, but the
 * ApiFulogDefine value comes from the caller. ApiResultPremiumSession wraps "data" in its
 * constructor. Setting Data swaps the wrapper and writes its root back under "data".
 */
using System.Net.Http;
using System.Text.Json.Nodes;
using solmetix.Utilities;

namespace solmetix.Cloud
{
    public class ApiPremiumSession : ApiBase
    {
        public string ServerUUID { get; set; } = string.Empty;
        public string WindowName { get; set; } = string.Empty;
        /// <summary>
        /// Indexed by the position of Func in the Function enum, so its order has to match the
        /// order of the enum members.
        /// </summary>
        private string[] FunctionStrings = { "task_manager", "service_manager", "registry_editor", "device_manager" };

        public ApiPremiumSession(ApiFulogDefine api) : base(api, HttpMethod.Post)
        {

        }

        public enum Function
        {
            TaskManager,
            ServiceManager,
            RegistryEditor,
            DeviceManager,
            RunScriptTask
        }

        public Function Func { get; set; }

        public override string GetPath()
        {
            return "/api/fulong/v3/premium_session";
        }

        /// <summary>
        /// Builds the body as JSON; for example, Func TaskManager gives
        /// {"dev_uuid":"...","premium_tool":"task_manager","web_window_name":"..."}.
        /// </summary>
        public override string GetContent()
        {
            JsonNode docNode = new JsonObject();

            docNode["dev_uuid"] = ServerUUID;
            docNode["premium_tool"] = FunctionStrings[(int)Func];
            docNode["web_window_name"] = WindowName;

            return docNode.ToJsonString();
        }

        /// <summary>
        /// The body carries all the data, so the URI is just host plus path, with no query.
        /// </summary>
        public override string GetUri(string host)
        {
            return host + GetPath();
        }
    }

    public class ApiResultPremiumSession : ApiResultBase
    {
        public ApiResultPremiumSession(string jstr) : base(jstr) { info = new PremiumSessionResultData(_jsonNode?["data"]); }

        public class PremiumSessionResultData : JsonInfoExt
        {
            public PremiumSessionResultData(System.Text.Json.Nodes.JsonNode jnode) : base(jnode) { }

            public string SessionUrl
            {
                get { return _jsonNode?["session_url"]?.GetValue<string?>(); }
                set { _jsonNode["session_url"] = value; }
            }

            public int? SessionUrlTtl
            {
                get { return _jsonNode?["session_url_ttl"]?.GetValue<int?>(); }
                set { _jsonNode["session_url_ttl"] = value; }
            }

            public string WebWindowName
            {
                get { return _jsonNode?["web_window_name"]?.GetValue<string?>(); }
                set { _jsonNode["web_window_name"] = value; }
            }
        }

        private PremiumSessionResultData info = null;

        public PremiumSessionResultData Data
        {
            get { return info; }
            set { info = value; _jsonNode["data"] = value.GetRoot(); }
        }
    }
}
