/*
 * Turns the service-create response into nested views over its JSON. The outer result takes the
 * "data" member, and that is split into three views: service token, support session and mobile
 * device customization. Each view reads and writes its own node key by key. A missing node or key
 * reads as null, and setters write into the same node. Date fields are parsed from strings and
 * shifted from UTC to local time when read, and are formatted back into strings when set.
 */
using System;
using System.Text.Json.Nodes;
using solmetix.Utilities;

namespace solmetix.Cloud
{
    public class ApiResultServiceCreate : ApiResultBase
    {
        public ApiResultServiceCreate(string jstr) : base(jstr)
        {
            CreateNodes();
        }

        private void CreateNodes()
        {
            // When the base parsed nothing or "data" is missing, null is passed on to the wrapper.
            Data = new ServiceCreateResultData(_jsonNode?["data"]);
        }

        public ServiceCreateResultData Data
        {
            get;
            set;
        }



        /// <summary>
        /// Wraps the "data" object and builds its three sub-views once, at construction.
        /// </summary>
        public class ServiceCreateResultData : JsonInfoExt
        {
            public ServiceCreateResultData(JsonNode jnode) : base(jnode)
            {
                CreateNodes();
            }

            public ApiResultServiceToken ServiceToken
            {
                get;
                set;
            }
            public ApiResultServiceSupportSession SupportSession
            {
                get;
                set;
            }
            public ApiResultMobileDeviceCustomization DeviceCustomization
            {
                get;
                set;
            }
            
            private void CreateNodes()
            {
                // Each sub-view gets the child node under its key, or null when that key is
                // absent. In that case all of its getters return null.
                ServiceToken = new ApiResultServiceToken(_jsonNode?["service_token"]);
                SupportSession = new ApiResultServiceSupportSession(_jsonNode?["support_session"]);
                DeviceCustomization = new ApiResultMobileDeviceCustomization(_jsonNode?["mobile_device_customization"]);

            }

            public class ApiResultServiceToken : JsonInfoExt
            {
                public ApiResultServiceToken(JsonNode jnode) : base(jnode)
                {
                }

                public string? Token
                {
                    // The ?. chain returns null for a missing node or key. A value of another JSON
                    // type, such as a number under "token", makes GetValue throw instead of
                    // returning null.
                    get => _jsonNode?["token"]?.GetValue<string>();
                    // Setters index _jsonNode directly, so they need a non-null node. Setting a
                    // key adds it or replaces its current value.
                    set => _jsonNode["token"] = value;
                }
                public int? Category
                {
                    get => _jsonNode?["category"]?.GetValue<int>();
                    set => _jsonNode["category"] = value;
                }
                public bool? Status
                {
                    get => _jsonNode?["status"]?.GetValue<bool>();
                    set => _jsonNode["status"] = value;
                }
                public int? Kind
                {
                    get => _jsonNode?["kind"]?.GetValue<int>();
                    set => _jsonNode["kind"] = value;
                }
            }

            public class ApiResultServiceSupportSession : JsonInfoExt
            {
                /// <summary>
                /// Unlike the token view, this constructor is declared to take a nullable node.
                /// </summary>
                public ApiResultServiceSupportSession(JsonNode? jnode) : base(jnode)
                {
                }

                public int? Id
                {
                    get => _jsonNode?["id"]?.GetValue<int>();
                    set => _jsonNode["id"] = value;
                }
                public int? Category
                {
                    get => _jsonNode?["category"]?.GetValue<int>();
                    set => _jsonNode["category"] = value;
                }
                public int? TeamId
                {
                    get => _jsonNode?["team_id"]?.GetValue<int>();
                    set => _jsonNode["team_id"] = value;
                }
                public int? AcquiredPermission
                {
                    get => _jsonNode?["acquired_permission"]?.GetValue<int>();
                    set => _jsonNode["acquired_permission"] = value;
                }
                /// <summary>
                /// The getter adds the local offset in effect at that time, daylight saving
                /// included; for example, at UTC+9 a stored 00:00 reads as 09:00.
                /// </summary>
                public DateTime? UnattendedUtil
                {
                    get
                    {
                        // When FromDateTimeString reports failure, including for a missing key,
                        // the getter returns null rather than throwing.
                        if (Time.FromDateTimeString(_jsonNode?["unattended_util"]?.GetValue<string>(), out DateTime dtm))
                        {
                            // SpecifyKind marks the value as UTC only to look up the offset for
                            // that instant. The sum keeps whatever Kind the parser returned.
                            dtm += TimeZoneInfo.Local.GetUtcOffset(DateTime.SpecifyKind(dtm, DateTimeKind.Utc));
                            return dtm;
                        }
                        return null;
                    }
                    set
                    {
                        if (value.HasValue)
                        {
                            // Writes the value exactly as given in the "yyyy-MM-dd HH:mm:ss"
                            // pattern, so any fraction of a second is dropped.
                            _jsonNode["unattended_util"] = value.Value.ToString("yyyy-MM-dd HH:mm:ss");
                        }
                        else
                        {
                            // A null value stores a JSON null under the key rather than removing
                            // the key, and the getter then returns null.
                            _jsonNode["unattended_util"] = null;
                        }
                    }
                }
                public int? RequestingPermissionId
                {
                    get => _jsonNode?["requesting_permission_id"]?.GetValue<int>();
                    set => _jsonNode["requesting_permission_id"] = value;
                }
                public DateTime? CreatedAt
                {
                    get
                    {
                        if (Time.FromDateTimeString(_jsonNode?["created_at"]?.GetValue<string>(), out DateTime dtm))
                        {
                            // Uses the same UTC-to-local shift as UnattendedUtil. For example, at
                            // UTC+9 a stored "2000-01-01 00:00:00" reads as 09:00.
                            dtm += TimeZoneInfo.Local.GetUtcOffset(DateTime.SpecifyKind(dtm, DateTimeKind.Utc));
                            return dtm;
                        }
                        return null;
                    }
                    set
                    {
                        if (value.HasValue)
                        {
                            // The value is formatted as given, with no offset taken off.
                            _jsonNode["created_at"] = value.Value.ToString("yyyy-MM-dd HH:mm:ss");
                        }
                        else
                        {
                            _jsonNode["created_at"] = null;
                        }
                    }
                }
                public string? CustomerName
                {
                    get => _jsonNode?["customer_name"]?.GetValue<string>();
                    set => _jsonNode["customer_name"] = value;
                }
                public string? CustomerIssue
                {
                    get => _jsonNode?["customer_issue"]?.GetValue<string>();
                    set => _jsonNode["customer_issue"] = value;
                }
                public string? LogApiToken
                {
                    get => _jsonNode?["log_api_token"]?.GetValue<string>();
                    set => _jsonNode["log_api_token"] = value;
                }
                public int? LogApiTokenTtl
                {
                    get => _jsonNode?["log_api_token_ttl"]?.GetValue<int>();
                    set => _jsonNode["log_api_token_ttl"] = value;
                }
            }

            /// <summary>
            /// Holds package code, theme and logo entries as plain strings, each URL paired with a
            /// SHA-256 string. No hashing or downloading happens here.
            /// </summary>
            public class ApiResultMobileDeviceCustomization : JsonInfoExt
            {
                public ApiResultMobileDeviceCustomization(JsonNode? jnode) : base(jnode)
                {
                }

                public string? PackageCode
                {
                    get => _jsonNode?["package_code"]?.GetValue<string>();
                    set => _jsonNode["package_code"] = value;
                }

                public string? ThemeUrl
                {
                    get => _jsonNode?["theme_url"]?.GetValue<string>();
                    set => _jsonNode["theme_url"] = value;
                }
                public string? ThemeSha256
                {
                    get => _jsonNode?["theme_sha256"]?.GetValue<string>();
                    set => _jsonNode["theme_sha256"] = value;
                }

                public string? LogoUrl
                {
                    get => _jsonNode?["logo_url"]?.GetValue<string>();
                    set => _jsonNode["logo_url"] = value;
                }
                public string? LogoSha256
                {
                    get => _jsonNode?["logo_sha256"]?.GetValue<string>();
                    set => _jsonNode["logo_sha256"] = value;
                }
            }
        }
    }
}
