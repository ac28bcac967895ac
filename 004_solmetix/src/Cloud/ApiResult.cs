/*
 * Wraps the JSON reply of a service query and turns its 'data' object into typed views over a
 * service token and a list of clients with their sessions. ApiResultServiceGet builds its Data
 * view once, in the constructor. The views beneath it rebuild their children from the shared
 * JsonNode on each property read. ApiResultClientsWithSessions copies the client array into lists
 * of ClientWithSession and Session wrappers when it is constructed.
 * GetClientWithLongestSessionPeriod then searches those lists for the client whose session began
 * earliest. Scalar setters write back into the same tree the getters read.
 */
using System.Collections.Generic;
using System.Text.Json.Nodes;
using solmetix.Utilities;

namespace solmetix.Cloud
{
    /// <summary>
    /// Reply wrapper whose Data is set once. CreateNodes runs in the constructor body, after the
    /// base constructor, so _jsonNode is already in place when it reads 'data'.
    /// </summary>
    public class ApiResultServiceGet : ApiResultBase

    {
        public ApiResultServiceGet(string jstr) : base(jstr)
        {
            CreateNodes();
        }

        void CreateNodes()
        {
            // A missing 'data' key or a null _jsonNode gives a view over null rather than a null
            // Data.
            Data = new ApiResultServiceGet.ServiceGetResultData(_jsonNode?["data"]);
        }

        /// <summary>
        /// Assigning Data swaps only this wrapper. Unlike ApiResultSessionNote.Data, it leaves the
        /// 'data' entry of _jsonNode unchanged.
        /// </summary>
        public ServiceGetResultData Data { get; set; }

        #region Classes
    /// <summary>
    /// View over 'data'. Its child wrappers are created on each read, not stored.
    /// </summary>
    public class ServiceGetResultData : JsonInfoExt
    {
        public ServiceGetResultData(JsonNode jnode) : base(jnode)
        {
        }

        public ApiResultServiceToken ServiceToken
        {
            get
            {
                // Wraps 'service_token' anew on every read, so its getters see the current tree.
                JsonNode jsonServiceToken = _jsonNode?["service_token"];
                return new ApiResultServiceToken(jsonServiceToken);
            }

            set
            {
                _jsonNode["service_token"] = value.GetRoot();
            }
        }

        public ApiResultClientsWithSessions ClientsWithSessions
        {
            get
            {
               // A new ApiResultClientsWithSessions is built on every read and walks the array
               // again. Items added to or removed from one instance's Clients list are therefore
               // gone on the next read unless that instance is kept.
               return new ApiResultClientsWithSessions(_jsonNode?["clients_with_sessions"]);
            }
            set
            {
                _jsonNode["clients_with_sessions"] = value.GetRoot();
            }
        }

        #region Class
        /// <summary>
        /// Same key layout as the service token in ApiResultSessionNote, plus 'relay_control'.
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
                    return _jsonNode?["token"]?.GetValue<string>();
                }

                set
                {
                    _jsonNode["token"] = value;
                }
            }

            public int? Category
            {
                get
                {
                    return _jsonNode?["category"]?.GetValue<int>();
                }

                set
                {
                    _jsonNode["category"] = value;
                }
            }

            public bool? Status
            {
                get
                {
                    return _jsonNode?["status"]?.GetValue<bool>();
                }

                set
                {
                    _jsonNode["status"] = value;
                }
            }

            public int? Kind
            {
                get
                {
                    return _jsonNode?["kind"]?.GetValue<int>();
                }

                set
                {
                    _jsonNode["kind"] = value;
                }
            }

            public ApiResultServiceTokenInfo Info
            {
                get
                {
                    JsonNode jsonInfo = _jsonNode?["info"];
                    return new ApiResultServiceTokenInfo(jsonInfo);
                }

                set
                {
                    _jsonNode["info"] = value.GetRoot();
                }
            }

            public ApiServerInfo Server
            {
                get
                {
                    JsonNode jsonServer = _jsonNode?["server"];
                    // The 'aggregate_permission' value lives beside 'server', so it is assigned
                    // into each new server view. Setting Server stores only the server node.
                    return new ApiServerInfo(jsonServer)
                    {
                        AggregatePermission = this.AggregatePermission
                    };
                }

                set
                {
                    _jsonNode["server"] = value.GetRoot();
                }
            }

            public SessionControl SessionControl
            {
                get
                {
                    JsonNode jsonSessionControl = _jsonNode?["session_control"];
                    return new SessionControl(jsonSessionControl);
                }

                set
                {
                    _jsonNode["session_control"] = value.GetRoot();
                }
            }

            /// <summary>
            /// Wrapped anew on each read, like the other object-valued keys of the token.
            /// </summary>
            public RelayControl RelayControl
            {
                get
                {
                    JsonNode jsonRelayControl = _jsonNode?["relay_control"];
                    return new RelayControl(jsonRelayControl);
                }

                set
                {
                    _jsonNode["relay_control"] = value.GetRoot();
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
                    _jsonNode["watermark"] = value.GetRoot();
                }
            }

            public string AggregatePermission
            {
                get
                {
                    return _jsonNode?["aggregate_permission"]?.GetValue<string>();
                }

                set
                {
                    _jsonNode["aggregate_permission"] = value;
                }
            }

            /// <summary>
            /// The underscore is needed because the nested SessionNotification type is declared in
            /// this same class.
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
                    _jsonNode["session_notification"] = value.GetRoot();
                }
            }

            #region Class
            /// <summary>
            /// Fields of 'info'. StartTime stays text and Duration a nullable int, so any time
            /// arithmetic is up to the caller.
            /// </summary>
            public class ApiResultServiceTokenInfo : JsonInfoExt
            {
                public ApiResultServiceTokenInfo(JsonNode jnode) : base(jnode)
                {
                }

                public string Name {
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
            /// Watermark settings read as strings. The 'srs_' keys are separate from the 'src_'
            /// keys.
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
            /// Banner options. Bool getters give null for both a missing key and a JSON null.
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

        /// <summary>
        /// Turns the 'clients_with_sessions' array into a list when constructed. Anything other
        /// than a JSON array, including null or an object, leaves Clients empty.
        /// </summary>
        public class ApiResultClientsWithSessions : JsonInfoExt
        {
            /// <summary>
            /// Filled once by the constructor and not kept in step with the JSON afterwards.
            /// </summary>
            public List<ClientWithSession> Clients;
            public ApiResultClientsWithSessions(JsonNode jnode) : base(jnode)
            {
                Clients = new List<ClientWithSession>();
                JsonArray jarray = null;

                // The type test comes first because AsArray throws for any node that is not a
                // JsonArray.
                if (_jsonNode is JsonArray)
                {
                    jarray = _jsonNode.AsArray();
                }
                if (jarray != null)
                {
                    foreach (JsonNode jclient in jarray)
                    {
                        // Wraps elements in array order, one ClientWithSession each. Each element
                        // is expected to be a JSON object, since the ClientWithSession constructor
                        // indexes it by key.
                        ClientWithSession session = new ClientWithSession(jclient);
                        Clients.Add(session);
                    }
                }
            }

            /// <summary>
            /// Finds the client whose earliest parsed session start is the earliest overall and
            /// also before now. It returns true with that client, or false with client set to null.
            /// dt starts at DateTime.Now and then holds the best start seen so far. For example, at
            /// 12:00 client A with starts 10:00 and 11:00 moves dt to 10:00. Client B with 09:30
            /// then wins. Client C with 10:00 cannot beat 09:30. Clients with no sessions, or only
            /// unparsed or later times, are never picked.
            /// </summary>
            public bool GetClientWithLongestSessionPeriod(out ClientWithSession client)
            {
                System.DateTime dt = System.DateTime.Now;
                client = null;
                foreach (var item in Clients)
                {
                    // Seeding each client's scan with the running best, not with now, means a
                    // client's times count only if they beat every earlier client.
                    System.DateTime dd = dt;
                    foreach (var session in item.Sessions)
                    {
                        System.DateTime time;
                        // Start times that Time.FromDateTimeString reports as unparsed are skipped
                        // rather than ending the search.
                        if (Time.FromDateTimeString(session.StartTime, out time))
                        {
                            if (time < dd)
                            {
                                dd = time;
                            }
                        }
                    }

                    // The strict '<' keeps the first client when two starts are equal. It also
                    // passes over a client whose scan found nothing earlier.
                    if (dd < dt)
                    {
                        dt = dd;
                        client = item;
                    }
                }

                return client != null;
            }

            #region Class
            /// <summary>
            /// One client entry. Its 'sessions' array is copied into Sessions at construction and
            /// not re-read later.
            /// </summary>
            public class ClientWithSession : JsonInfoExt
            {
                public List<Session> Sessions;
                public ClientWithSession(JsonNode jnode) : base(jnode)
                {
                    this.Sessions = new List<Session>();
                    JsonArray jarray = null;

                    // Indexes _jsonNode without '?.', so the node must be a JSON object. When
                    // 'sessions' is present it must be an array, because AsArray throws otherwise.
                    // A missing key or a JSON null leaves Sessions empty.
                    if (_jsonNode["sessions"] != null)
                    {
                        jarray = _jsonNode["sessions"].AsArray();
                    }

                    if (jarray != null)
                    {
                        foreach (JsonNode jclient in jarray)
                        {
                            Session session = new Session(jclient);
                            this.Sessions.Add(session);
                        }
                    }
                }

                public string SrcDevUUID
                {
                    get
                    {
                        return GetStringValue(_jsonNode?["src_dev_uuid"]);
                    }
                    set
                    {
                        this._jsonNode["src_dev_uuid"] = value;
                    }
                }

                public string SrcName
                {
                    get
                    {
                        return GetStringValue(_jsonNode?["src_name"]);
                    }
                    set
                    {
                        this._jsonNode["src_name"] = value;
                    }
                }

                #region Class
                /// <summary>
                /// One session of a client. Its getters return long, int and string through the
                /// JsonInfoExt helpers rather than the nullable GetValue results used by the token
                /// views.
                /// </summary>
                public class Session : JsonInfoExt
                {
                    public Session(JsonNode jnode) : base(jnode)
                    {
                    }

                    public long ID
                    {
                        get
                        {
                            return GetInt64Value(_jsonNode?["id"]);
                        }
                        set
                        {
                            _jsonNode["id"] = value;
                        }
                    }

                    public int Category
                    {
                        get
                        {
                            // The long from GetInt64Value is cast to int. Unless checked
                            // arithmetic is enabled, a value outside the int range keeps only its
                            // low 32 bits.
                            return (int)GetInt64Value(_jsonNode?["category"]);
                        }
                        set
                        {
                            _jsonNode["category"] = value;
                        }
                    }

                    public string SrsName
                    {
                        get
                        {
                            return GetStringValue(_jsonNode?["srs_name"]);
                        }
                        set
                        {
                            _jsonNode["srs_name"] = value;
                        }
                    }

                    public string StartTime
                    {
                        get
                        {
                            // Kept as text; GetClientWithLongestSessionPeriod parses it through
                            // Time.FromDateTimeString.
                            return GetStringValue(_jsonNode?["start_time"]);
                        }
                        set
                        {
                            _jsonNode["start_time"] = value;
                        }
                    }
                }
                #endregion Class
            }

            

            #endregion Class

        }
        #endregion
    }
        #endregion // Classes


    }
}
