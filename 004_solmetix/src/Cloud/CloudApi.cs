/*
 * Builds the cross-authentication (xauth) request and wraps its JSON reply. ApiQueryXAuth puts a
 * URL-encoded query made from Account and the inherited DeviceUUID after a fixed path, so GetUri
 * carries the data in the URL and not in a body. ApiResultXAuth exposes the reply's "data" object
 * as typed properties that read from and write to that JSON node.
 */
using System.Net.Http;
using System.Web;
using solmetix.definitions;
using solmetix.Utilities;

namespace solmetix.Cloud
{
    #region xauth api
    public class ApiQueryXAuth : ApiBase
    {

        public ApiQueryXAuth() : base(ApiFulogDefine.API_XAUTH, HttpMethod.Post) { }

        public string Account { get; set; }
        public override string GetPath()
        {
            return "/api/fulong/v3/user/xauth";
        }

        public override string GetContent()
        {
            string account = HttpUtility.UrlEncode(Account);
            string deviceUUID = HttpUtility.UrlEncode(DeviceUUID);

            // get user XAUTH
            string query = string.Format("method=sso&email={0}", account);

            query += string.Format("&dev_uuid={0}", deviceUUID);

            return query;
        }

        public override string GetUri(string host)
        {
            // host is joined as given, so it must include the scheme and must not end in a slash,
            // because the path already starts with '/'.
            return host + GetPath() + @"?" + GetContent();
        }
    }

    public class ApiResultXAuth : ApiResultBase
    {
        public ApiResultXAuth(string jstr) : base(jstr) { }

        public ApiResultXAuthData Data
        {
            // Each read builds a fresh wrapper around the current "data" node; when the reply has
            // no JSON, null is passed to the wrapper.
            get { return new ApiResultXAuthData(_jsonNode?["data"]); }
            // The setter stores value.GetRoot(), so value must not be null.
            set { _jsonNode["data"] = value.GetRoot(); }
        }

        public class ApiResultXAuthData : JsonInfoExt
        {
            public ApiResultXAuthData(System.Text.Json.Nodes.JsonNode jnode) : base(jnode)
            { }

            public string XAuthUrl
            {
                get { return _jsonNode?["xauth_url"]?.GetValue<string>(); }
                set { _jsonNode["xauth_url"] = value; }
            }

            public string XAuthSessionId
            {
                get { return _jsonNode?["xauth_session_id"]?.GetValue<string>(); }
                set { _jsonNode["xauth_session_id"] = value; }
            }

            public string XAuthProtocol
            {
                get { return _jsonNode?["xauth_protocol"]?.GetValue<string>(); }
                set { _jsonNode["xauth_protocol"] = value; }
            }

            public const int DEFAULT_POLLING_INTERVAL = 5;
            public int PollingInterval
            {
                get
                {

                    // When the reply omits "polling_interval" or sets it to JSON null, the getter
                    // returns DEFAULT_POLLING_INTERVAL (5).
                    if (_jsonNode?["polling_interval"] == null)
                        return DEFAULT_POLLING_INTERVAL;

                    return (int)_jsonNode?["polling_interval"].GetValue<int>();
                }
                set { _jsonNode["polling_interval"] = value; }
            }

            public string Resolution
            {
                get { return _jsonNode?["resolution"]?.GetValue<string>(); }
                set { _jsonNode["resolution"] = value; }
            }

        }
    }

    #endregion
}
