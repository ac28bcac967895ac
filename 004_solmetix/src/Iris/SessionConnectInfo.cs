/*
 * Maps a session launch document onto typed properties spread over three nested objects: "auth"
 * for credentials and cloud details, "session" for server and task identifiers, and "settings" for
 * flags and options. Getters walk root, section and key with null-conditional access, so a missing
 * section or key yields null for strings and int? values and false for the integer-encoded flags.
 * Setters share one pattern: they compare with the current value, then either create the section
 * as a new object holding only this key or write the key into the existing section. The first
 * setter to reach a section creates it, and later ones add keys beside it, so calls can come in
 * any order.
 */
using System.Text.Json;
using System.Text.Json.Nodes;
using solmetix.Utilities;

namespace solmetix.Iris
{
    /// <summary>
    /// Session connect info
    /// </summary>
    public class SessionConnectInfo : JsonInfoExt
    {
        public SessionConnectInfo(JsonNode jNode) : base(jNode)
        {

        }

        public SessionConnectInfo(string jstr) : base(jstr)
        {

        }
        /// <summary>
        /// Auth tokens
        /// </summary>
        public string AuthToken
        {
            // The chain returns null when the root, the "auth" object or the "auth_token" key is
            // absent. A key present with a non-string JSON value still makes GetValue<string>
            // throw.
            get
            {
                return _jsonNode?["auth"]?["auth_token"]?.GetValue<string>();
            }
            set
            {
              
                // The null test only adds the case where both the stored and the new value are
                // null. The write is therefore skipped solely when a value is already stored and
                // equals the new one. Unlike the getter, this path indexes _jsonNode directly and
                // needs a non-null root.
                if (AuthToken == null || AuthToken != value)
                {
                    // With no "auth" section yet, a fresh object carrying only this key becomes
                    // the section and the setter returns. Any later auth setter then takes the
                    // branch below and adds its key beside this one.
                    if (_jsonNode["auth"] == null)
                    {
                        _jsonNode["auth"] = new JsonObject
                        {
                            { "auth_token", value }
                        };
                        return;
                    }
                    _jsonNode["auth"]["auth_token"] = value;
                }
            }
        }

        public string AccessToken
        {
            get
            {
                return _jsonNode?["auth"]?["access_token"]?.GetValue<string>();
            }
            set
            {
                // Shares the "auth" section with AuthToken. For example, setting AccessToken and
                // then AuthToken on an empty document creates the section once and leaves both
                // keys in that one object.
                if (AccessToken == null || AccessToken != value)
                {
                    if (_jsonNode["auth"] == null)
                    {
                        _jsonNode["auth"] = new JsonObject
                        {
                            { "access_token", value }
                        };
                        return;
                    }

                    _jsonNode["auth"]["access_token"] = value;
                }
            }
        }
        public string CloudUrl
        {
            get
            {
                // The URL is returned as the raw string stored under auth.cloud_url. Nothing here
                // validates or normalises it.
                return _jsonNode?["auth"]?["cloud_url"]?.GetValue<string>();
            }
            set
            {
                if (CloudUrl == null || CloudUrl != value)
                {
                    if (_jsonNode["auth"] == null)
                    {
                        _jsonNode["auth"] = new JsonObject
                        {
                            { "cloud_url", value }
                        };
                        return;
                    }

                    _jsonNode["auth"]["cloud_url"] = value;
                }
            }
        }
        public string CloudCapabilityHex
        {
            get
            {
                return _jsonNode?["auth"]?["capability_hex"]?.GetValue<string>();
            }
            set
            {
                // The value under "capability_hex" is kept and compared as plain text. Nothing in
                // this class parses its content.
                if (CloudCapabilityHex == null || CloudCapabilityHex != value)
                {
                    if (_jsonNode["auth"] == null)
                    {
                        _jsonNode["auth"] = new JsonObject
                        {
                            { "capability_hex", value }
                        };
                        return;
                    }

                    _jsonNode["auth"]["capability_hex"] = value;
                }
            }
        }

        public string Pwd
        {
            get
            {
                // Reads auth.pwd verbatim as a string, with null when the section or key is
                // missing.
                return _jsonNode?["auth"]?["pwd"]?.GetValue<string>();
            }
            set
            {
                if (Pwd == null || Pwd != value)
                {
                    if (_jsonNode["auth"] == null)
                    {
                        _jsonNode["auth"] = new JsonObject
                        {
                            { "pwd", value }
                        };
                        return;
                    }

                    _jsonNode["auth"]["pwd"] = value;
                }
            }
        }
        public string CloudRegion
        {
            get
            {
                // The JSON key is "region", while the property is named CloudRegion.
                return _jsonNode?["auth"]?["region"]?.GetValue<string>();
            }
            set
            {
                if (CloudRegion == null || CloudRegion != value)
                {
                    if (_jsonNode["auth"] == null)
                    {
                        _jsonNode["auth"] = new JsonObject
                        {
                            { "region", value }
                        };
                        return;
                    }

                    _jsonNode["auth"]["region"] = value;
                }
            }
        }
        public string SPID
        {
            get
            {
                // Reads auth.spid. It is null under the same missing-section or missing-key rules
                // as the other auth strings.
                return _jsonNode?["auth"]?["spid"]?.GetValue<string>();
            }
            set
            {
                if (SPID == null || SPID != value)
                {
                    if (_jsonNode["auth"] == null)
                    {
                        _jsonNode["auth"] = new JsonObject
                        {
                            { "spid", value }
                        };
                        return;
                    }

                    _jsonNode["auth"]["spid"] = value;
                }
            }
        }
        public string HostTrackingCas
        {
            get
            {
                // Reads auth.host_tracking_cas as an opaque string.
                return _jsonNode?["auth"]?["host_tracking_cas"]?.GetValue<string>();
            }
            set
            {
                if (HostTrackingCas == null || HostTrackingCas != value)
                {
                    if (_jsonNode["auth"] == null)
                    {
                        _jsonNode["auth"] = new JsonObject
                        {
                            { "host_tracking_cas", value }
                        };
                        return;
                    }

                    _jsonNode["auth"]["host_tracking_cas"] = value;
                }
            }
        }
        public int? TwoFAVerified
        {
            get
            {
                // Returns an int? that is null when the section or key is missing. A present value
                // is returned as whatever integer is stored. Nothing restricts it to 0 or 1.
                return _jsonNode?["auth"]?["2FA_verified"]?.GetValue<int>();
            }
            set
            {
                if (TwoFAVerified == null || TwoFAVerified != value)
                {
                    if (_jsonNode["auth"] == null)
                    {
                        // Assigning null here creates the section with "2FA_verified" set to JSON
                        // null, and the getter then reads that back as null.
                        _jsonNode["auth"] = new JsonObject
                        {
                            { "2FA_verified", value }
                        };
                        return;
                    }

                    _jsonNode["auth"]["2FA_verified"] = value;
                }
            }
        }
        public int? DeviceType
        {
            get
            {
                // From this property on, keys live under "session". The same create-or-add pattern
                // applies there, independently of the "auth" section.
                return _jsonNode?["session"]?["dev_type"]?.GetValue<int>();
            }
            set
            {
                if (DeviceType == null || DeviceType != value)
                {
                    if (_jsonNode["session"] == null)
                    {
                        _jsonNode["session"] = new JsonObject
                        {
                            { "dev_type", value }
                        };
                        return;
                    }
                    _jsonNode["session"]["dev_type"] = value;                    
                }
            }
        }
        // Session
        public string ServerKey
        {
            get
            {
                // This is session.server_key, nested one level down, whereas SessionClipboardData
                // and SessionStatusInfo keep server_key at their root.
                return _jsonNode?["session"]?["server_key"]?.GetValue<string>();
            }
            set
            {
                if (ServerKey == null || ServerKey != value)
                {
                    if (_jsonNode["session"] == null)
                    {
                        _jsonNode["session"] = new JsonObject
                        {
                            { "server_key", value }
                        };
                        return;
                    }

                    _jsonNode["session"]["server_key"] = value;
                }
            }
        }
        public string ServerName
        {
            get
            {
                // Reads session.server_name as a string, or null when it is absent.
                return _jsonNode?["session"]?["server_name"]?.GetValue<string>();
            }
            set
            {
                if (ServerName == null || ServerName != value)
                {
                    if (_jsonNode["session"] == null)
                    {
                        _jsonNode["session"] = new JsonObject
                        {
                            { "server_name", value }
                        };
                        return;
                    }

                    _jsonNode["session"]["server_name"] = value;
                }
            }
        }
        public int? ServerType
        {
            get
            {
                // Numeric session fields are read with GetValue<int> and are returned as null
                // rather than 0 when missing, so callers can tell an absent value from a stored 0.
                return _jsonNode?["session"]?["server_type"]?.GetValue<int>();
            }
            set
            {
                if (ServerType == null || ServerType != value)
                {
                    if (_jsonNode["session"] == null)
                    {
                        _jsonNode["session"] = new JsonObject
                        {
                            { "server_type", value }
                        };
                        return;
                    }
                    _jsonNode["session"]["server_type"] = value;
                }
            }
        }
        public int? SrsType
        {
            get
            {
                // Reads session.srs_type as an int?, following the same null-when-missing rule as
                // ServerType.
                return _jsonNode?["session"]?["srs_type"]?.GetValue<int>();
            }
            set
            {
                if (SrsType == null || SrsType != value)
                {
                    if (_jsonNode["session"] == null)
                    {
                        _jsonNode["session"] = new JsonObject
                        {
                            { "srs_type", value }
                        };
                        return;
                    }
                    _jsonNode["session"]["srs_type"] = value;
                }
            }
        }
        public string RdsUUID
        {
            get
            {
                // Reads session.rds_uuid as a plain string. No GUID parsing happens here.
                return _jsonNode?["session"]?["rds_uuid"]?.GetValue<string>();
            }
            set
            {
                // The guard compares against the stored RdsUUID, so "rds_uuid" is written
                // whenever it is missing or differs.
                if (RdsUUID == null || RdsUUID != value)
                {
                    if (_jsonNode["session"] == null)
                    {
                        _jsonNode["session"] = new JsonObject
                        {
                            { "rds_uuid", value }
                        };
                        return;
                    }

                    _jsonNode["session"]["rds_uuid"] = value;
                }
            }
        }
        public int? SessionCategory
        {
            get
            {
                // Reads session.session_category as an int?.
                return _jsonNode?["session"]?["session_category"]?.GetValue<int>();
            }
            set
            {
                if (SessionCategory == null || SessionCategory != value)
                {
                    if (_jsonNode["session"] == null)
                    {
                        _jsonNode["session"] = new JsonObject
                        {
                            { "session_category", value }
                        };
                        return;
                    }
                    _jsonNode["session"]["session_category"] = value;
                }
            }
        }
        public int? SessionType
        {
            get
            {
                // The JSON key is plain "type" inside "session", not "session_type" as in
                // SessionStatusInfo.
                return _jsonNode?["session"]?["type"]?.GetValue<int>();
            }
            set
            {
                if (SessionType == null || SessionType != value)
                {
                    if (_jsonNode["session"] == null)
                    {
                        _jsonNode["session"] = new JsonObject
                        {
                            { "type", value }
                        };
                        return;
                    }
                    _jsonNode["session"]["type"] = value;
                }
            }
        }
        public int? ScriptTaskId
        {
            get
            {
                // Backed by session.task_id, while the property name is ScriptTaskId.
                return _jsonNode?["session"]?["task_id"]?.GetValue<int>();
            }
            set
            {
                if (ScriptTaskId == null || ScriptTaskId != value)
                {
                    if (_jsonNode["session"] == null)
                    {
                        _jsonNode["session"] = new JsonObject
                        {
                            { "task_id", value }
                        };
                        return;
                    }
                    _jsonNode["session"]["task_id"] = value;
                }
            }
        }

        public string ScriptTaskName
        {
            get
            {
                // Backed by session.task_name, which pairs with task_id in the same section.
                return _jsonNode?["session"]?["task_name"]?.GetValue<string>();
            }
            set
            {
                if (ScriptTaskName == null || ScriptTaskName != value)
                {
                    if (_jsonNode["session"] == null)
                    {
                        _jsonNode["session"] = new JsonObject
                        {
                            { "task_name", value }
                        };
                        return;
                    }

                    _jsonNode["session"]["task_name"] = value;
                }
            }
        }
        public int? ExtraCmd
        {
            get
            {
                // The key is camel-case "extraCmd", unlike the snake-case keys beside it, and must
                // be matched exactly.
                return _jsonNode?["session"]?["extraCmd"]?.GetValue<int>();
            }
            set
            {
                if (ExtraCmd == null || ExtraCmd != value)
                {
                    if (_jsonNode["session"] == null)
                    {
                        _jsonNode["session"] = new JsonObject
                        {
                            { "extraCmd", value }
                        };
                        return;
                    }

                    _jsonNode["session"]["extraCmd"] = value;
                }
            }
        }
        /// <summary>
        /// Settings
        /// </summary>
        public bool Quic
        {
            get
            {
                // Flags are stored as integers. Only exactly 1 reads as true, so a missing key, 0,
                // or any other number such as 2 reads as false.
                return _jsonNode?["settings"]?["QUIC"]?.GetValue<int>() == 1;
            }
            set
            {
                // The comparison uses the decoded bool. Assigning false to a missing key therefore
                // writes nothing, and assigning false over a stored 2 also writes nothing and
                // leaves the 2 in place. Assigning true where the flag does not already read true
                // stores 1.
                if (Quic != value)
                {
                    if (_jsonNode["settings"] == null)
                    {
                        _jsonNode["settings"] = new JsonObject
                        {
                            { "QUIC", value ? 1 : 0 }
                        };
                        return;
                    }

                    _jsonNode["settings"]["QUIC"] = value ? 1 : 0;
                }
            }
        }
        public string AutotestScriptFile
        {
            get
            {
                // Reads settings.autotest_script_file as a string, or null when it is absent.
                return _jsonNode?["settings"]?["autotest_script_file"]?.GetValue<string>();
            }
            set
            {
                if (AutotestScriptFile == null || AutotestScriptFile != value)
                {
                    if (_jsonNode["settings"] == null)
                    {
                        _jsonNode["settings"] = new JsonObject
                        {
                            { "autotest_script_file", value }
                        };
                        return;
                    }

                    _jsonNode["settings"]["autotest_script_file"] = value;
                }
            }
        }
        public string DisplayName
        {
            get
            {
                // Unlike the other string getters, this one reads through the base GetStringValue
                // helper and passes "" as its fallback argument, instead of returning the raw
                // null-propagated value.
                return GetStringValue(_jsonNode?["settings"]?["display_name"], "");
            }
            set
            {
                if (DisplayName == null || DisplayName != value)
                {
                    if (_jsonNode["settings"] == null)
                    {
                        _jsonNode["settings"] = new JsonObject
                        {
                            { "display_name", value }
                        };
                        return;
                    }

                    _jsonNode["settings"]["display_name"] = value;
                }
            }
        }

        public bool DoReconnect
        {
            get
            {
                // Uses the same 1/0 integer encoding as Quic, under the key "do_reconnect".
                return _jsonNode?["settings"]?["do_reconnect"]?.GetValue<int>() == 1;
            }
            set
            {
                if (DoReconnect != value)
                {
                    if (_jsonNode["settings"] == null)
                    {
                        _jsonNode["settings"] = new JsonObject
                        {
                            { "do_reconnect", value ? 1 : 0 }
                        };
                        return;
                    }

                    _jsonNode["settings"]["do_reconnect"] = value ? 1 : 0;
                }
            }
        }

        public string PolicySrc
        {
            get
            {
                // Reads settings.policy_src as a string, or null when it is absent.
                return _jsonNode?["settings"]?["policy_src"]?.GetValue<string>();
            }
            set
            {
                if (PolicySrc == null || PolicySrc != value)
                {
                    if (_jsonNode["settings"] == null)
                    {
                        _jsonNode["settings"] = new JsonObject
                        {
                            { "policy_src", value }
                        };
                        return;
                    }

                    _jsonNode["settings"]["policy_src"] = value;
                }
            }
        }
        public bool PremiumRelay
        {
            get
            {
                // The key is camel-case "premiumRelay". As with the other flags, only a stored 1
                // reads as true.
                return _jsonNode?["settings"]?["premiumRelay"]?.GetValue<int>() == 1;
            }
            set
            {
                if (PremiumRelay != value)
                {
                    if (_jsonNode["settings"] == null)
                    {
                        _jsonNode["settings"] = new JsonObject
                        {
                            { "premiumRelay", value ? 1 : 0 }
                        };
                        return;
                    }

                    _jsonNode["settings"]["premiumRelay"] = value ? 1 : 0;
                }
            }
        }
        public string Features
        {
            get
            {
                // Features is kept as one string under settings.features. Nothing in this class
                // splits or interprets it.
                return _jsonNode?["settings"]?["features"]?.GetValue<string>();
            }
            set
            {
                if (Features == null || Features != value)
                {
                    if (_jsonNode["settings"] == null)
                    {
                        _jsonNode["settings"] = new JsonObject
                        {
                            { "features", value }
                        };
                        return;
                    }

                    _jsonNode["settings"]["features"] = value;
                }
            }
        }


    }
}
