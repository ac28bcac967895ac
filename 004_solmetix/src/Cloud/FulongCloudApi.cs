/*
 * Maps the backend's JSON replies for invitation templates and SOS invitations onto typed
 * properties, and builds the requests for device actions and server lookups. The result wrappers
 * read and write the underlying JsonNode directly, so they share one tree with the base result
 * object. Nested template arrays are the exception: they are copied into wrapper lists once, at
 * construction. Each device-action request is a PUT whose form-style content travels in the query
 * string. Subclasses put an action_code and their own fields first, then append the base dev_uuid
 * pair. ApiServer instead issues a GET with the server UUID in the path.
 */
using System;
using System.Collections.Generic;
using System.Net.Http;
using System.Text.Json.Nodes;
using solmetix.Utilities;

namespace solmetix.Cloud
{
    /// <summary>
    /// Wraps one template object. The getters tolerate a missing node and return null, while the
    /// setters write into the node and so need one to exist.
    /// </summary>
    public class ApiResultInvitationTemplate : JsonInfoExt
    {
        public ApiResultInvitationTemplate(JsonNode jnode) : base(jnode)
        { 
        }

        public int? ID
        { 
            get => _jsonNode?["id"]?.GetValue<int>();
            set => _jsonNode["id"] = value;
        }

        public string Name
        { 
            get => _jsonNode?["name"]?.GetValue<string>();
            set => _jsonNode["name"] = value;
        }

        public string Subject
        {
            get => _jsonNode?["subject"]?.GetValue<string>();
            set => _jsonNode["subject"] = value;
        }

        public string Text 
        { 
            get => _jsonNode?["text"]?.GetValue<string>();
            set => _jsonNode["text"] = value;
        }

        public DateTime? UpdatedAt
        { 
            get
            {
                // When "updated_at" is absent or does not parse, the getter returns null. A
                // successful parse is treated as UTC, whatever kind the parser gave it.
                if (Time.FromDateTimeString(_jsonNode?["updated_at"]?.GetValue<string>(), out DateTime dt))
                {
                    // The stored UTC value is converted to local time, daylight saving included;
                    // the setter converts back to UTC.
                    dt = DateTime.SpecifyKind(dt, DateTimeKind.Utc).ToLocalTime();
                    return dt;
                }

                return default;
            }
            set
            {
                // Writes to seconds precision in UTC, so any sub-second part is dropped. Null
                // stores a JSON null under the key rather than removing it.
                if (value != null)
                    _jsonNode["updated_at"] = value.Value.ToUniversalTime().ToString("yyyy-MM-dd HH:mm:ss");
                else
                    _jsonNode["updated_at"] = null;
            }
        }
    }


    /// <summary>
    /// Reads the "data" object two ways: as the team and customized template listing, and as the
    /// single template the backend saved. Both wrappers sit over the same node.
    /// </summary>
    public class ApiResultSosInvitation : ApiResultBase
    {
        private ApiResultSosInvitationData? _data;
        private ApiResultInvitationTemplate? _updatedOrNewTemplate;


        public ApiResultSosInvitation(string jstr) : base(jstr)
        { 
        }

        public ApiResultSosInvitationData? Data
        { 
            // Built lazily on first access and then cached. A missing "data" yields a wrapper over
            // null whose lists are empty.
            get => _data ??= new ApiResultSosInvitationData(_jsonNode?["data"]);
            set
            {
                // Compares references, so assigning the same wrapper again skips rewriting the
                // JSON. Assigning null stores a JSON null under "data".
                if (_data != value)
                {
                    _data = value;
                    _jsonNode["data"] = value?.GetRoot();
                }
            }
        }

        public ApiResultInvitationTemplate? UpdatedOrNewTemplate
        {
            get => _updatedOrNewTemplate ??= new ApiResultInvitationTemplate(_jsonNode?["data"]);
        }

        /// <summary>
        /// Not backed by the JSON; it holds only what the caller sets.
        /// </summary>
        public int? DeletedId { get; set; }

        /// <summary>
        /// The id of the template the backend saved (the template it answers with); 0 when it
        /// gives none, -1 when the call failed.
        /// </summary>
        public int TemplateId => Result == (int)Flows.ServerResponseCode.BE_SUCCESS ? (UpdatedOrNewTemplate?.ID ?? 0) : -1;

        public class ApiResultSosInvitationData : JsonInfoExt
        {
            public ApiResultSosInvitationData(JsonNode? jnode) : base(jnode)
            {
                // The lists are filled once here, so later edits to the JSON arrays do not show up
                // in TeamTemplates or CustomizedTemplates, and edits to the lists do not reach the
                // JSON.
                CreateNodes();
            }

            private void CreateNodes()
            {
                TeamTemplates = new List<ApiResultInvitationTemplate>();
                // An absent or empty array leaves the list empty, never null. A value that is not
                // an array makes AsArray throw.
                if (_jsonNode?["team_templates"] != null)
                {
                    var ja = _jsonNode["team_templates"].AsArray();
                    if (ja?.Count > 0)
                    {
                        foreach(var e in ja)
                            TeamTemplates.Add(new ApiResultInvitationTemplate(e));
                    }
                }

                CustomizedTemplates = new List<ApiResultInvitationTemplate>();
                if (_jsonNode?["customized_templates"] != null)
                {
                    var ja = _jsonNode["customized_templates"].AsArray();
                    if (ja?.Count > 0)
                    {
                        foreach (var e in ja)
                            CustomizedTemplates.Add(new ApiResultInvitationTemplate(e));
                    }
                }
            }

            public int? TeamId
            {
                get => _jsonNode?["team_id"]?.GetValue<int>();
                set => _jsonNode["team_id"] = value;
            }

            public bool AllowCustomization
            {
                get => GetBooleanValue(_jsonNode?["allow_customization"], false);
                set => _jsonNode["allow_customization"] = value;
            }

            public int MaxCustomizationCount
            {
                // A missing key reads as 0.
                get => _jsonNode?["max_customization_count"]?.GetValue<int>() ?? default;
                set => _jsonNode["max_customization_count"] = value;
            }

            public string? SelronoTemplateSubject
            {
                get => _jsonNode?["selrono_template"]?["subject"]?.GetValue<string>();
                // Throws if "selrono_template" is absent, since no intermediate object is created.
                set => _jsonNode["selrono_template"]["subject"] = value;
            }

            public string? SelronoTemplateBody
            {
                // Reads the "text" key of "selrono_template"; the setter has the same requirement
                // as the subject setter.
                get => _jsonNode?["selrono_template"]?["text"]?.GetValue<string>();
                set => _jsonNode["selrono_template"]["text"] = value;
            }

            public List<ApiResultInvitationTemplate> TeamTemplates { get; set; }

            public List<ApiResultInvitationTemplate> CustomizedTemplates { get; set; }
        }
    }

    /// <summary>
    /// Base for device actions: a PUT to one fixed endpoint, where only dev_uuid is sent unless a
    /// subclass adds fields.
    /// </summary>
    public class ApiSrcAction : ApiBase
    {
        public string SessionKey { get; set; } = string.Empty;

        public ServiceCategoryDefines Category { get; set; } = ServiceCategoryDefines.SERVICE_ID_REMOTE_DESKTOP;

        public string SessionType { get; set; } = "remote";

        public ApiSrcAction(ApiFulogDefine api) : base(api, HttpMethod.Put)
        { }

        public override string GetPath()
        {
            return "/api/fulong/v3/src_action";
        }

        public override string GetContent()
        {
            // UrlEncode turns spaces into '+' and escapes reserved characters, so the value stays
            // a single query parameter.
            return "dev_uuid=" + System.Web.HttpUtility.UrlEncode(DeviceUUID);
        }

        public override string GetUri(string host)
        {
            // Content goes into the query string, not the request body. Subclasses that override
            // only GetContent still get this layout through the virtual call.
            return host + GetPath() + "?" + GetContent();
        }
    }

    public class ApiResultSrcAction : ApiResultBase
    {
        private SrcActionResultData? info;

        public ApiResultSrcAction(string jstr) : base(jstr)
        {
            // The wrapper is created eagerly, even when "data" is missing, so Data is not null
            // after construction unless it is later set to null.
            info = new(_jsonNode?["data"]);
        }

        public SrcActionResultData Data
        {
            get => info;
            // The setter replaces both the JSON and the wrapper returned by the getter.
            set
            {
                // Passing null throws here, because GetRoot is called on the value.
                _jsonNode["data"] = value.GetRoot();
                info = value;
            }
        }

        public class SrcActionResultData : JsonInfoExt
        {
            public SrcActionResultData(JsonNode? jnode) : base(jnode)
            { }
        }
    }

    public class ApiSrcActionDeleteSrs : ApiSrcAction
    {
        public ApiSrcActionDeleteSrs() : base(ApiFulogDefine.API_SRC_DELETE_SRS)
        { }

        public override string GetContent()
        {
            // Yields "action_code=delete_srs&dev_uuid=<encoded uuid>". In this and every subclass
            // below, the action code comes first and dev_uuid last.
            return "action_code=delete_srs" + "&" + base.GetContent();
        }
    }

    public class ApiResultSrcActionDeleteSrs : ApiResultSrcAction
    {
        public ApiResultSrcActionDeleteSrs(string jstr) : base(jstr)
        { }
    }


    public class ApiSrcActionForceDisconnectSrs : ApiSrcAction
    {
        public ApiSrcActionForceDisconnectSrs() : base(ApiFulogDefine.API_SRC_DISCONN_SRS)
        { }

        public override string GetContent()
        {
            return "action_code=disconn_srs" +
                string.Format("&{0}", base.GetContent());
        }
    }

    public class ApiSrcActionRenameSrs : ApiSrcAction
    {
        public ApiSrcActionRenameSrs() : base(ApiFulogDefine.API_SRC_RENAME_SRS)
        { }

        public override string GetContent()
        {
            // Example: a DeviceName of "Lab PC" gives
            // "action_code=rename_srs&name=Lab+PC&dev_uuid=...".
            return "action_code=rename_srs" +
                string.Format("&name={0}", System.Web.HttpUtility.UrlEncode(DeviceName)) +
                string.Format("&{0}", base.GetContent());
        }
    }

    public class ApiSrcActionRestartSrs : ApiSrcAction
    {
        /// <summary>
        /// Each member is sent as its integer value, so renumbering a member changes the request.
        /// </summary>
        public enum RestartMode
        {
            RestartSrs = 1,
            NormalReboot = 2,
            RebootToSafeMode = 3,
            ShutdownComputer = 4,
            OSLogOff = 5,
        }

        public RestartMode Mode { get; set; } = RestartMode.RestartSrs;

        public ApiSrcActionRestartSrs() : base(ApiFulogDefine.API_SRC_REBOOT_SRS)
        { }

        public override string GetContent()
        {
            // Example: Mode NormalReboot gives "action_code=reboot_srs&mode=2&dev_uuid=...".
            return "action_code=reboot_srs" +
                string.Format("&mode={0}", (int)Mode) +
                string.Format("&{0}", base.GetContent());
        }
    }

    public class ApiResultSrcActionRestartSrs : ApiResultSrcAction
    {
        public ApiResultSrcActionRestartSrs(string jstr) : base(jstr)
        { }
    }

    public class ApiSrcActionUpdateSrsNote : ApiSrcAction
    {
        public ApiSrcActionUpdateSrsNote() : base(ApiFulogDefine.API_SRC_NOTE_SRS)
        { }

        /// <summary>
        /// Encoded with UrlEncode before sending, so line breaks and '&amp;' in the note cannot
        /// split the query.
        /// </summary>
        public string Note { get; set; }

        public override string GetContent()
        {
            return "action_code=note_srs" +
                string.Format("&note={0}", System.Web.HttpUtility.UrlEncode(Note)) +
                string.Format("&{0}", base.GetContent());
        }
    }

    public class ApiSrcActionUpgradeSrs : ApiSrcAction
    {
        public ApiSrcActionUpgradeSrs() : base(ApiFulogDefine.API_SRC_UPGRADE_SRS)
        { }

        public override string GetContent()
        {
            return "action_code=upgrade_srs" + "&" + base.GetContent();
        }

        public override string GetUri(string host)
        {
            // Builds the same query-string URI as ApiSrcAction.GetUri.
            return host + GetPath() + "?" + GetContent();
        }
    }

    public class ApiSrcActionWakeupSrs: ApiSrcAction
    {
        public ApiSrcActionWakeupSrs() : base(ApiFulogDefine.API_SRC_WAKEUP_SRS)
        { }

        public override string GetContent()
        {
            return "action_code=wakeup_srs" + "&" + base.GetContent();
        }

        public override string GetUri(string host)
        {
            return host + GetPath() + "?" + GetContent();
        }
    }

    /// <summary>
    /// Looks up one server by its UUID with a GET.
    /// </summary>
    public class ApiServer: ApiBase
    {
        public string ServerUUID { get; set; } = string.Empty;

        public ApiServer(ApiFulogDefine api) : base(api, HttpMethod.Get)
        { }

        public override string GetPath()
        {
            // The UUID is encoded into the path. An empty ServerUUID leaves the path ending in
            // "servers/".
            return string.Format("/api/fulong/v3/servers/{0}", System.Web.HttpUtility.UrlEncode(ServerUUID));
        }

        public override string GetContent()
        {
            return string.Empty;
        }

        public override string GetUri(string host)
        {
            string content = GetContent();
            string uri = host + GetPath();
            // GetContent here returns an empty string, so no '?' is appended and the URI is just
            // host plus path.
            if (!string.IsNullOrEmpty(content))
                uri += "?" + GetContent();

            return uri;
        }
    }

}
