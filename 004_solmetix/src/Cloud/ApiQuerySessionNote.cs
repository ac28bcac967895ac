/*
 * Builds a request that attaches a subject and note text to a session, tagged with the device
 * UUID, and wraps the JSON reply so its fields can be read and written by name.
 * ApiQuerySessionNote gives ApiBase a path, a form-encoded body and a URI. ApiResultSessionNote
 * takes the reply text and exposes its 'data' object. Each nested result type is a thin view over
 * one JsonNode: getters look their key up on every call and setters write straight into that same
 * tree, so an edit made through any view shows in the shared document. Missing scalar keys read as
 * null rather than throwing.
 */
using System.Net.Http;
using System.Text.Json.Nodes;
using System.Web;
using solmetix.Utilities;


namespace solmetix.Cloud
{
    /// <summary>
    /// Request for the note-session call. Callers fill SessionId, Subject and Notes before
    /// GetContent runs, because it reads them at that moment.
    /// </summary>
    public class ApiQuerySessionNote : ApiBase
    {
        /// <summary>
        /// Registers the API identifier and the GET method with ApiBase. GetPath supplies the URL
        /// path separately from that identifier.
        /// </summary>
        public ApiQuerySessionNote() : base(ApiFulogDefine.API_NOTE_SESSION, HttpMethod.Get)
        {
        }

        /// <summary>
        /// The three text fields default to empty rather than null, so an unset field still yields
        /// its key with an empty value, for example 'session_id=&amp;subject=...'.
        /// </summary>
        public string SessionId { get; set; } = string.Empty;
        public string Subject { get; set; } = string.Empty;
        public string Notes { get; set; } = string.Empty;

        /// <summary>
        /// Fixed path; GetUri puts the host in front of it.
        /// </summary>
        public override string GetPath()
        {
            return "/api/fulong/v3/note_session";
        }

        public override string GetContent()
        {
            string content = string.Empty;

            // Joins four form fields in a fixed order and URL-encodes each value, turning spaces
            // into '+' and escaping reserved characters. For example, SessionId '7', Subject 'a b'
            // and Notes 'x&y' give 'dev_uuid=...&session_id=7&subject=a+b&note=x%26y'. The notes
            // go out under the key 'note'.
            content = "dev_uuid=" + HttpUtility.UrlEncode(DeviceUUID) + "&session_id=" + HttpUtility.UrlEncode(SessionId) +
                "&subject=" + HttpUtility.UrlEncode(Subject) + "&note=" + HttpUtility.UrlEncode(Notes);

            return content;
        }

        /// <summary>
        /// Returns only host plus path. Unlike ApiSosInvitation.GetUri for GET requests, this never
        /// appends the GetContent text, so the form fields are not part of this URI.
        /// </summary>
        public override string GetUri(string host)
        {
            // A host of 'x' yields 'x/api/fulong/v3/note_session'. A host ending in '/' would give
            // a doubled slash, so host is expected without one.
            string uri = host + GetPath();
            return uri;
        }

    }

    /// <summary>
    /// Exposes the 'data' object of the _jsonNode held by ApiResultBase.
    /// </summary>
    public class ApiResultSessionNote : ApiResultBase
    {
        public ApiResultSessionNote(string jstr) : base(jstr)
        {
        }


        /// <summary>
        /// Every read builds a fresh SessionNoteResultData over the current 'data' node, so nothing
        /// is cached. If _jsonNode or 'data' is absent, the wrapper holds null and its scalar
        /// getters return null.
        /// </summary>
        public SessionNoteResultData Data { get {
                JsonNode jsondata = _jsonNode?["data"];
                return new SessionNoteResultData(jsondata);
            } 
            set
            {
                // Puts the node from value.GetRoot() under 'data'. This needs a non-null
                // _jsonNode, and System.Text.Json refuses to attach a node that already has
                // another parent.
                _jsonNode["data"] = value.GetRoot();

            }
        }

        #region SessionNoteInfo

        /// <summary>
        /// View over the reply's 'data' object; its only member is the service token.
        /// </summary>
        public class SessionNoteResultData : JsonInfoExt
        {
            public SessionNoteResultData(JsonNode jnode) : base(jnode)
            {
            }

            public ApiResultServiceToken ServiceToken
            {
                get
                {
                    // Wraps 'service_token' anew on every read, so its properties always reflect
                    // the live tree.
                    JsonNode jsonServiceToken = _jsonNode?["service_token"];
                    return new ApiResultServiceToken(jsonServiceToken);
                }

                set
                {
                    // Needs _jsonNode to be non-null, even though the getter tolerates null.
                    _jsonNode["service_token"] = value.GetRoot();
                }
            }

            #region Class
            /// <summary>
            /// Same key layout as the service token read by ApiResultServiceGet, without
            /// 'relay_control'. Scalar getters return null both for a missing key and for a JSON
            /// null.
            /// </summary>
            public class ApiResultServiceToken : JsonInfoExt
            {
                public ApiResultServiceToken(JsonNode jnode) : base(jnode)
                {
                }

                public string Token
                {
                    get
                    {
                        // GetValue<string> throws if 'token' holds a number or an object rather
                        // than text.
                        return this._jsonNode?["token"]?.GetValue<string>();
                    }

                    set
                    {
                        this._jsonNode["token"] = value;

                    }
                }

                public int? Category
                {
                    get
                    {
                        // GetValue<int> throws if 'category' holds a string or a number that does
                        // not fit an int, so only absence or JSON null yields null.
                        return this._jsonNode?["category"]?.GetValue<int>();
                    }

                    set
                    {
                        // Assigning null stores an explicit JSON null under 'category' instead of
                        // removing the key.
                        this._jsonNode["category"] = value;

                    }
                }

                public bool? Status
                {
                    get
                    {
                        // Follows the same null rule as Category. A JSON string such as 'true' is
                        // not accepted as a bool and throws.
                        return this._jsonNode?["status"]?.GetValue<bool>();
                    }

                    set
                    {
                        this._jsonNode["status"] = value;

                    }
                }

                public int? Kind
                {
                    get
                    {
                        return this._jsonNode?["kind"]?.GetValue<int>();
                    }

                    set
                    {
                        this._jsonNode["kind"] = value;

                    }
                }

                public ApiResultServiceTokenInfo Info
                {
                    get
                    {
                        // Like the other object getters, this returns a wrapper even when 'info'
                        // is missing, so callers must test its fields for null, not the wrapper.
                        JsonNode jsonInfo = _jsonNode?["info"];
                        return new ApiResultServiceTokenInfo(jsonInfo);
                    }

                    set
                    {
                        this._jsonNode["info"] = value.GetRoot();

                    }
                }

                public ApiServerInfo Server
                {
                    get
                    {
                        JsonNode jsonServer = _jsonNode?["server"];
                        // The 'aggregate_permission' string sits beside 'server' rather than
                        // inside it, so it is assigned into the server view each time the view is
                        // built.
                        return new ApiServerInfo(jsonServer)
                        {
                            AggregatePermission = this.AggregatePermission
                        };
                    }

                    set
                    {
                        // Stores only the server node. The permission string given to the getter's
                        // view is not written back here.
                        this._jsonNode["server"] = value.GetRoot();

                    }
                }

                /// <summary>
                /// The underscore is needed because a property cannot share its name with the
                /// nested SessionControl type declared in this same class.
                /// </summary>
                public SessionControl _SessionControl
                {
                    get
                    {
                        JsonNode jsonSessionControl = _jsonNode?["session_control"];
                        return new SessionControl(jsonSessionControl);
                    }

                    set
                    {
                        this._jsonNode["session_control"] = value.GetRoot();

                    }
                }

                public WatermarkInfo Watermark
                {
                    get
                    {
                        JsonNode jsonWatermark = _jsonNode?["watermark"];
                        return new WatermarkInfo(jsonWatermark);
                    }

                    set
                    {
                        this._jsonNode["watermark"] = value.GetRoot();

                    }
                }

                /// <summary>
                /// Read here directly and also by the Server getter, which passes it into each
                /// ApiServerInfo it builds.
                /// </summary>
                public string AggregatePermission
                {
                    get
                    {
                        return this._jsonNode?["aggregate_permission"]?.GetValue<string>();
                    }

                    set
                    {
                        this._jsonNode["aggregate_permission"] = value;

                    }
                }

                /// <summary>
                /// The underscore is needed because the nested SessionNotification type is declared
                /// in this same class.
                /// </summary>
                public SessionNotification _SessionNotification
                {
                    get
                    {
                        JsonNode jsonSessionNotification = _jsonNode?["session_notification"];
                        return new SessionNotification(jsonSessionNotification);
                    }

                    set
                    {
                        this._jsonNode["session_notification"] = value.GetRoot();

                    }
                }

                #region Class
                /// <summary>
                /// Fields of 'info'. StartTime stays a raw string and Duration a nullable int, with
                /// no parsing or unit conversion here.
                /// </summary>
                public class ApiResultServiceTokenInfo : JsonInfoExt
                {
                    public ApiResultServiceTokenInfo(JsonNode jnode) : base(jnode)
                    {
                    }

                    public string Name
                    {
                        get
                        {
                            return this._jsonNode?["name"]?.GetValue<string>();
                        }
                        set
                        {
                            this._jsonNode["name"] = value;

                        }
                    }

                    public string Desc
                    {
                        get
                        {
                            return this._jsonNode?["desc"]?.GetValue<string>();
                        }
                        set
                        {
                            this._jsonNode["desc"] = value;

                        }
                    }

                    public string StartTime
                    {
                        get
                        {
                            return this._jsonNode?["start_time"]?.GetValue<string>();
                        }
                        set
                        {
                            this._jsonNode["start_time"] = value;

                        }
                    }

                    public int? Duration
                    {
                        get
                        {
                            return this._jsonNode?["duration"]?.GetValue<int>();
                        }
                        set
                        {
                            this._jsonNode["duration"] = value;

                        }
                    }

                    public string HostName
                    {
                        get
                        {
                            return this._jsonNode?["host_name"]?.GetValue<string>();
                        }
                        set
                        {
                            this._jsonNode["host_name"] = value;

                        }
                    }

                    public string Credential
                    {
                        get
                        {
                            return this._jsonNode?["credential"]?.GetValue<string>();
                        }
                        set
                        {
                            this._jsonNode["credential"] = value;

                        }
                    }
                }

                /// <summary>
                /// Timing and message settings from 'session_control'. MaxDuration and WarnTimeLeft
                /// are plain ints in whatever units the reply carries.
                /// </summary>
                public class SessionControl : JsonInfoExt
                {
                    public SessionControl(JsonNode jnode) : base(jnode)
                    {
                    }

                    public int? MaxDuration
                    {
                        get
                        {
                            return this._jsonNode?["max_duration"]?.GetValue<int>();
                        }
                        set
                        {
                            this._jsonNode["max_duration"] = value;

                        }
                    }

                    public string InitialMessage
                    {
                        get
                        {
                            return this._jsonNode?["initial_message"]?.GetValue<string>();
                        }
                        set
                        {
                            this._jsonNode["initial_message"] = value;

                        }
                    }

                    public int? WarnTimeLeft
                    {
                        get
                        {
                            return this._jsonNode?["warn_time_left"]?.GetValue<int>();
                        }
                        set
                        {
                            this._jsonNode["warn_time_left"] = value;

                        }
                    }

                    public string WarningMessage
                    {
                        get
                        {
                            return this._jsonNode?["warning_message"]?.GetValue<string>();
                        }
                        set
                        {
                            this._jsonNode["warning_message"] = value;

                        }
                    }
                }

                /// <summary>
                /// Watermark settings. FontSize and LayoutDensity are read as strings, not numbers,
                /// so any numeric use needs parsing by the caller.
                /// </summary>
                public class WatermarkInfo : JsonInfoExt
                {
                    public WatermarkInfo(JsonNode jnode) : base(jnode)
                    {
                    }

                    public string Text
                    {
                        get
                        {
                            return this._jsonNode?["text"]?.GetValue<string>();
                        }
                        set
                        {
                            this._jsonNode["text"] = value;

                        }
                    }

                    public string SrcName
                    {
                        get
                        {
                            return this._jsonNode?["src_name"]?.GetValue<string>();
                        }
                        set
                        {
                            this._jsonNode["src_name"] = value;

                        }
                    }

                    public string SrcPublicIP
                    {
                        get
                        {
                            return this._jsonNode?["src_public_ip"]?.GetValue<string>();
                        }
                        set
                        {
                            this._jsonNode["src_public_ip"] = value;

                        }
                    }

                    public string SrcUser
                    {
                        get
                        {
                            return this._jsonNode?["src_user"]?.GetValue<string>();
                        }
                        set
                        {
                            this._jsonNode["src_user"] = value;

                        }
                    }

                    /// <summary>
                    /// The 'srs_' keys are separate from the 'src_' keys above; SrsName reads
                    /// 'srs_name', not 'src_name'.
                    /// </summary>
                    public string SrsName
                    {
                        get
                        {
                            return this._jsonNode?["srs_name"]?.GetValue<string>();
                        }
                        set
                        {
                            this._jsonNode["srs_name"] = value;

                        }
                    }

                    public string SrsPublicIP
                    {
                        get
                        {
                            return this._jsonNode?["srs_public_ip"]?.GetValue<string>();
                        }
                        set
                        {
                            this._jsonNode["srs_public_ip"] = value;

                        }
                    }

                    public string FontSize
                    {
                        get
                        {
                            return this._jsonNode?["font_size"]?.GetValue<string>();
                        }
                        set
                        {
                            this._jsonNode["font_size"] = value;

                        }
                    }

                    public string FontColor
                    {
                        get
                        {
                            return this._jsonNode?["font_color"]?.GetValue<string>();
                        }
                        set
                        {
                            this._jsonNode["font_color"] = value;

                        }
                    }

                    public string FontBorderColor
                    {
                        get
                        {
                            return this._jsonNode?["font_border_color"]?.GetValue<string>();
                        }
                        set
                        {
                            this._jsonNode["font_border_color"] = value;

                        }
                    }

                    public string LayoutDensity
                    {
                        get
                        {
                            return this._jsonNode?["layout_density"]?.GetValue<string>();
                        }
                        set
                        {
                            this._jsonNode["layout_density"] = value;

                        }
                    }
                }

                /// <summary>
                /// Banner options. SrcPublicIP here reads the notification's own 'src_public_ip',
                /// independent of the watermark key of the same name.
                /// </summary>
                public class SessionNotification : JsonInfoExt
                {
                    public SessionNotification(JsonNode jnode) : base(jnode)
                    {
                    }

                    public string Mode
                    {
                        get
                        {
                            return this._jsonNode?["mode"]?.GetValue<string>();
                        }
                        set
                        {
                            this._jsonNode["mode"] = value;

                        }
                    }

                    public bool? AllowCloseBanner
                    {
                        get
                        {
                            // Returns null both when the key is absent and when it holds a JSON
                            // null, so callers pick a fallback with '??'.
                            return this._jsonNode?["allow_close_banner"]?.GetValue<bool>();
                        }
                        set
                        {
                            this._jsonNode["allow_close_banner"] = value;

                        }
                    }

                    public bool? TrialTeam
                    {
                        get
                        {
                            return this._jsonNode?["trial_team"]?.GetValue<bool>();
                        }
                        set
                        {
                            this._jsonNode["trial_team"] = value;

                        }
                    }

                    public string SrcPublicIP
                    {
                        get
                        {
                            return this._jsonNode?["src_public_ip"]?.GetValue<string>();
                        }
                        set
                        {
                            this._jsonNode["src_public_ip"] = value;

                        }
                    }
                }
                #endregion Class

            }



            #endregion

        }
        #endregion
    }
}
