/*
 * Wraps the JSON returned by the verify request: a "data" object holding a "user" with its auth
 * tokens, and a "backend_info" block. Unlike ApiResultServer, nothing is built up front. Each
 * object property constructs a fresh wrapper over the current child node on every read, and each
 * setter stores the given wrapper's root node back under its key. Scalar properties read and write
 * the JSON directly and give null when a key is missing.
 */
using System;
using System.Text.Json.Nodes;
using solmetix.Common;
using solmetix.Utilities;

namespace solmetix.Cloud
{
    public class ApiResultVerify : ApiResultBase
    {
        public ApiResultVerify(string jstr) : base(jstr)
        {
        }

        public ApiResultVerifyData Data
        {
            // A new ApiResultVerifyData is constructed on each read from whatever "data" holds at
            // that moment, including null when the key is missing.
            get { return new ApiResultVerifyData(_jsonNode?["data"]); }
            // Stores the given wrapper's root under "data". Because of the null-forgiving
            // operator, a null _jsonNode throws NullReferenceException here.
            set { _jsonNode!["data"] = value.GetRoot(); }
        }

        public class ApiResultVerifyData : JsonInfoExt
        {
            public ApiResultVerifyData(JsonNode jnode) : base(jnode)
            {
            }

            public ApiResultVerifyUser User
            {
                // Same on-read construction as Data, using the "user" child.
                get { return new ApiResultVerifyUser(_jsonNode?["user"]); }
                set { _jsonNode!["user"] = value.GetRoot(); }
            }

            public ApiResultVerifyBackendInfo BackendInfo
            {
                get {return new ApiResultVerifyBackendInfo(_jsonNode?["backend_info"]);}
                set { _jsonNode!["backend_info"] = value.GetRoot(); }
            }

            public class ApiResultVerifyUser : JsonInfoExt
            {
                public ApiResultVerifyUser(JsonNode jnode) : base(jnode)
                { 
                }

                public string? Name
                {
                    get { return _jsonNode?["name"]?.GetValue<string>(); }
                    set { _jsonNode!["name"] = value; }
                }

                public ApiResultVerifyAuthTokens AuthTokens
                {
                    // Tokens are wrapped on each read, like the other object properties.
                    get { return new ApiResultVerifyAuthTokens(_jsonNode?["auth_tokens"]); }
                    set { _jsonNode!["auth_tokens"] = value.GetRoot(); }
                }

                public string? STA_Alias
                {
                    get { return _jsonNode?["sta_alias"]?.GetValue<string>(); }
                    set { _jsonNode!["sta_alias"] = value; }
                }

                public string? STB_Alias
                {
                    get { return _jsonNode?["stb_alias"]?.GetValue<string>(); }
                    set { _jsonNode!["stb_alias"] = value; }
                }

                public string? SOS_Alias
                {
                    get { return _jsonNode?["sos_alias"]?.GetValue<string>(); }
                    set { _jsonNode!["sos_alias"] = value; }
                }

                /// <summary>
                /// Nullable, so a missing "activated" key reads as null, distinct from false.
                /// GetValue&lt;bool&gt; throws if the value is not a JSON boolean.
                /// </summary>
                public bool? Activated
                {
                    get { return _jsonNode?["activated"]?.GetValue<bool>(); }
                    set { _jsonNode!["activated"] = value; }
                }

                /// <summary>
                /// Returned as the raw server string, with no parsing or local-time shift, unlike
                /// the time properties in ApiResultServer.
                /// </summary>
                public string? CreatedAt
                {
                    get { return _jsonNode?["created_at"]?.GetValue<string>(); }
                    set { _jsonNode!["created_at"] = value;  }
                }

                public bool? StayLogin
                {
                    get { return _jsonNode?["stay_login"]?.GetValue<bool>(); }
                    set { _jsonNode!["stay_login"] = value; }
                }

                public int? idle_logout
                {
                    get { return _jsonNode?["idle_logout"]?.GetValue<int>(); }
                    set { _jsonNode!["idle_logout"] = value; }
                }

                public class ApiResultVerifyAuthTokens : JsonInfoExt
                {
                    public ApiResultVerifyAuthTokens(JsonNode jnode) : base(jnode)
                    {
                    }

                    public string? AccessToken
                    {
                        get { return _jsonNode?["access_token"]?.GetValue<string>(); }
                        set { _jsonNode!["access_token"] = value; }
                    }

                    /// <summary>
                    /// Token lifetimes are passed through as the integers the server sends, with no
                    /// conversion applied here.
                    /// </summary>
                    public int? AccessTokenTTL
                    {
                        get { return _jsonNode?["access_token_ttl"]?.GetValue<int>(); }
                        set { _jsonNode!["access_token_ttl"] = value; }
                    }

                    public string? RefreshToken
                    {
                        get { return _jsonNode?["refresh_token"]?.GetValue<string>(); }
                        set { _jsonNode!["refresh_token"] = value; }
                    }

                    public int? RefreshTokenTTL
                    {
                        get { return _jsonNode?["refresh_token_ttl"]?.GetValue<int>(); }
                        set { _jsonNode!["refresh_token_ttl"] = value; }
                    }
                }
            }

            public class ApiResultVerifyBackendInfo : JsonInfoExt
            {
                public ApiResultVerifyBackendInfo(JsonNode jnode) : base(jnode)
                {
                }

                public string? Type
                {
                    get { return _jsonNode?["type"]?.GetValue<string>(); }
                    set { _jsonNode!["type"] = value; }
                }

                public string? Version
                {
                    get { return _jsonNode?["version"]?.GetValue<string>(); }
                    set { _jsonNode!["version"] = value; }
                }

                /// <summary>
                /// Capability values are kept as the server's text, and no hex parsing is done
                /// here.
                /// </summary>
                public string? SRCCapabilityHex
                {
                    get { return _jsonNode?["src_capability_hex"]?.GetValue<string>(); }
                    set { _jsonNode!["src_capability_hex"] = value; }
                }

                public string? SRSCapabilityHex
                {
                    get { return _jsonNode?["srs_capability_hex"]?.GetValue<string>(); }
                    set { _jsonNode!["srs_capability_hex"] = value; }
                }
            }
        }
    }
}
