/*
 * Builds the GET request for the lookup endpoint used at sign-up or sign-in, and parses its reply
 * into typed wrappers over the JSON. ApiLookup turns its properties into a URL query.
 * ApiResultLookup builds Data from the "data" member once, in its constructor, and Data builds one
 * ApiResultLookupRegionFqdn per entry of "region_fqdns". Every scalar property reads and writes
 * its own key on the wrapped node, and its getter returns null when the key is absent.
 */
using System.Collections.Generic;
using System.Net.Http;
using System.Web;
using solmetix.Utilities;

namespace solmetix.Cloud
{
    public class ApiLookup : ApiBase
    {
        public string QueryID { get; set; } = string.Empty;
        public string UserAgent { get; set; } = string.Empty;

        public ApiLookup() : base(ApiFulogDefine.API_GL_LOOKUP, HttpMethod.Get) { }

        public LookupPurpose QueryPurpose { get; set; }
        public LookupBuildMode LookupBuild { get; set; }

        /// <summary>
        /// This is the same path as ApiInquireRegionInfo; the two requests differ only in their
        /// query parameters.
        /// </summary>
        public override string GetPath()
        {
            return string.Format("/api/v1/lookup");
        }

        public override string GetContent()
        {
            return string.Format("purpose={0}&email={1}&dev_uuid={2}&version={3}&build_mode={4}",
                HttpUtility.UrlEncode((QueryPurpose == LookupPurpose.Signup) ? "signup" : "signin"),
                HttpUtility.UrlEncode(QueryID),
                HttpUtility.UrlEncode(DeviceUUID),
                HttpUtility.UrlEncode(UserAgent),
                (LookupBuild == LookupBuildMode.Internal) ? "internal" : "official");
        }

        /// <summary>
        /// The request is GET, so the full query goes on the URI as host +
        /// "/api/v1/lookup?purpose=...". host is joined as given, so a trailing slash in it gives
        /// "//api/v1/lookup".
        /// </summary>
        public override string GetUri(string host)
        {
            return host + GetPath() + "?" + GetContent();
        }
    }

    public class ApiResultLookup : ApiResultBase
    {
        public ApiResultLookup(string jstr) : base(jstr) { CreateNodes(); }

        /// <summary>
        /// Wraps one entry of "region_fqdns", with one string property per key of that entry.
        /// </summary>
        public class ApiResultLookupRegionFqdn : JsonInfoExt
        {
            public ApiResultLookupRegionFqdn(System.Text.Json.Nodes.JsonNode jNode) : base(jNode)
            {
            }

            public ApiResultLookupRegionFqdn(string jstr) : base(jstr)
            {
            }

            public string API
            {
                get { return _jsonNode?["api"]?.GetValue<string?>(); }
                set { _jsonNode["api"] = value; }
            }

            public string Log
            {
                get { return _jsonNode?["log"]?.GetValue<string?>(); }
                set { _jsonNode["log"] = value; }
            }

            public string APIWebSocket
            {
                get { return _jsonNode?["api_websocket"]?.GetValue<string?>(); }
                set { _jsonNode["api_websocket"] = value; }
            }

            public string Web
            {
                get { return _jsonNode?["web"]?.GetValue<string?>(); }
                set { _jsonNode["web"] = value; }
            }

            public string WebSos
            {
                get { return _jsonNode?["web_sos"]?.GetValue<string?>(); }
                set { _jsonNode["web_sos"] = value; }
            }

            public string TrackingAPI
            {
                get { return _jsonNode?["tracking_api"]?.GetValue<string?>(); }
                set { _jsonNode["tracking_api"] = value; }
            }

            public string TrackingCas
            {
                get { return _jsonNode?["tracking_cas"]?.GetValue<string?>(); }
                set { _jsonNode["tracking_cas"] = value; }
            }

            public string RegionCode
            {
                get { return _jsonNode?["region_code"]?.GetValue<string?>(); }
                set { _jsonNode["region_code"] = value; }
            }

            public string RegionName
            {
                get { return _jsonNode?["region_name"]?.GetValue<string?>(); }
                set { _jsonNode["region_name"] = value; }
            }
        }

        /// <summary>
        /// Wraps the "data" object of a lookup reply. RegionFqdns is the only member copied into a
        /// list; all the others read the node on each access.
        /// </summary>
        public class ApiResultLookupData : JsonInfoExt
        {
            public ApiResultLookupData(System.Text.Json.Nodes.JsonNode jNode) : base(jNode) { CreateNodes(); }

            public ApiResultLookupData(string jstr) : base(jstr) { CreateNodes(); }

            /// <summary>
            /// Runs from both constructors, so RegionFqdns is never null and is empty when
            /// "region_fqdns" is absent. The list is filled only here, so adding to it or removing
            /// from it later does not change the JSON.
            /// </summary>
            void CreateNodes()
            {
                RegionFqdns = new List<ApiResultLookupRegionFqdn>();
                if (_jsonNode?["region_fqdns"] != null)
                {
                    foreach (var jn in _jsonNode?["region_fqdns"].AsArray())
                    {
                        RegionFqdns.Add(new ApiResultLookupRegionFqdn(jn));
                    }
                }
            }

            public string ServiceSource
            {
                get { return _jsonNode?["service_source"]?.GetValue<string?>(); }
                set { _jsonNode["service_source"] = value; }
            }

            public string PublicIP
            {
                get { return _jsonNode?["public_ip"]?.GetValue<string?>(); }
                set { _jsonNode["public_ip"] = value; }
            }

            /// <summary>
            /// Read as a nullable int, so an absent "port" gives null rather than 0.
            /// </summary>
            public int? Port
            {
                get { return _jsonNode?["port"]?.GetValue<int?>(); }
                set { _jsonNode["port"] = value; }
            }

            public string ContinentCode
            {
                get { return _jsonNode?["continent_code"]?.GetValue<string?>(); }
                set { _jsonNode["continent_code"] = value; }
            }

            public string CountryCode
            {
                get { return _jsonNode?["country_code"]?.GetValue<string?>(); }
                set { _jsonNode["country_code"] = value; }
            }

            public List<ApiResultLookupRegionFqdn> RegionFqdns { get; set; }

            public string RecommendedRegion
            {
                get { return _jsonNode?["recommended_region"]?.GetValue<string?>(); }
                set { _jsonNode["recommended_region"] = value; }
            }

            public string RegionCode
            {
                get { return _jsonNode?["region_code"]?.GetValue<string?>(); }
                set { _jsonNode["region_code"] = value; }
            }

            public string RegionName
            {
                get { return _jsonNode?["region_name"]?.GetValue<string?>(); }
                set { _jsonNode["region_name"] = value; }
            }

            public int? InfraGeneration
            {
                get { return _jsonNode?["infra_generation"]?.GetValue<int?>(); }
                set { _jsonNode["infra_generation"] = value; }
            }

        }

        /// <summary>
        /// Data is created even when the reply has no "data" member, so callers get a wrapper
        /// rather than null.
        /// </summary>
        void CreateNodes()
        {
            Data = new ApiResultLookupData(_jsonNode?["data"]);
        }

        public ApiResultLookupData Data { get; set; }
    }
}
