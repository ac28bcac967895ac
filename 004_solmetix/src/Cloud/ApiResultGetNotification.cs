/*
 * Parses a notification reply into nested wrappers: a data object, its list of notifications and
 * each notification's list of subpages. Data is built lazily, on first read, from the "data"
 * member, and each wrapper fills its list once when it is constructed. Scalar properties read and
 * write their own key on the wrapped node on each access, and their getters return null when the
 * key is absent. Since and Until accept either a stored DateTime value or a date string.
 */
using System;
using System.Collections.Generic;
using System.Text.Json.Nodes;

using solmetix.Utilities;

namespace solmetix.Cloud
{
    public class ApiResultGetNotification : ApiResultBase
    {
        /// <summary>
        /// Unlike the other result types here, the constructor does not build Data; the Data getter
        /// does that on first use.
        /// </summary>
        public ApiResultGetNotification(string jstr) : base(jstr) { }

        public class ApiResultNotificationData : JsonInfoExt
        {
            public ApiResultNotificationData(JsonNode jnode) : base(jnode) { CreateNodes(); }

            /// <summary>
            /// Notifications is empty, never null, when "notifications" is missing. It is not
            /// refreshed when the JSON changes later.
            /// </summary>
            void CreateNodes()
            {
                Notifications = new List<ApiResultNotification>();
                if (_jsonNode?["notifications"] != null)
                {
                    JsonArray jar = _jsonNode?["notifications"].AsArray();
                    if (jar != null)
                    {

                        foreach (JsonNode jn in jar)
                        {
                            Notifications.Add(new ApiResultNotification(jn));
                        }

                    }
                }
            }

            public string MsgVersion
            {
                get { return _jsonNode?["msg_version"]?.GetValue<string?>(); }
                set { _jsonNode["msg_version"] = value; }
            }

            public int? SubscribedCategories
            {
                get { return _jsonNode?["subscribed_categories"]?.GetValue<int?>(); }
                set { _jsonNode["subscribed_categories"] = value; }
            }

            public List<ApiResultNotification> Notifications { get; set; }

            /// <summary>
            /// Wraps one notification. Its list of Subpage items is copied at construction, while
            /// every other property reads the node on access.
            /// </summary>
            public class ApiResultNotification : JsonInfoExt
            {
                public ApiResultNotification(JsonNode jnode) : base(jnode) { CreateNodes(); }

                /// <summary>
                /// Follows the same pattern as the parent: Subpages starts empty and takes one
                /// Subpage per array entry, in array order.
                /// </summary>
                void CreateNodes()
                {
                    Subpages = new List<Subpage>();
                    if (_jsonNode?["subpages"] != null)
                    {
                        JsonArray jar = _jsonNode?["subpages"].AsArray();
                        if (jar != null)
                        {

                            foreach (JsonNode jn in jar)
                            {
                                Subpages.Add(new Subpage(jn));
                            }

                        }
                    }
                }

                public int? ID
                {
                    get { return _jsonNode?["id"]?.GetValue<int?>(); }
                    set { _jsonNode["id"] = value; }
                }

                public int? Kind
                {
                    get { return _jsonNode?["kind"]?.GetValue<int?>(); }
                    set { _jsonNode["kind"] = value; }
                }

                /// <summary>
                /// Nullable, so a missing "revoked" gives null, which callers must not read as
                /// false.
                /// </summary>
                public bool? Revoked
                {
                    get { return _jsonNode?["revoked"]?.GetValue<bool?>(); }
                    set { _jsonNode["revoked"] = value; }
                }

                public int? Category
                {
                    get { return _jsonNode?["category"]?.GetValue<int?>(); }
                    set { _jsonNode["category"] = value; }
                }

                public int? Severity
                {
                    get { return _jsonNode?["severity"]?.GetValue<int?>(); }
                    set { _jsonNode["severity"] = value; }
                }

                public bool? KibanaTracking
                {
                    get { return _jsonNode?["kibana_tracking"]?.GetValue<bool?>(); }
                    set { _jsonNode["kibana_tracking"] = value; }
                }

                /// <summary>
                /// A non-string JSON value that reads as a DateTime, such as one stored by the
                /// setter, is returned directly. Anything else, including a missing key, is read as
                /// a string and passed to Time.FromDateTimeString, and the result is null when that
                /// call reports failure.
                /// </summary>
                public DateTime? Since
                {
                    get
                    {
                        JsonNode node = _jsonNode?["since"];
                        // The TryGetValue<string> check comes first, so a string that could itself
                        // be read as a DateTime still goes through Time.FromDateTimeString and its
                        // format.
                        if (node is JsonValue jv && !jv.TryGetValue<string>(out _) && jv.TryGetValue(out DateTime stored))
                        {
                            return stored;
                        }
                        if (Time.FromDateTimeString(node?.GetValue<string?>(), out DateTime since))
                        {
                            return since;
                        }
                        return null;
                    }
                    // The setter stores a DateTime node, which the getter returns as it is; only a
                    // string value goes through Time.FromDateTimeString.
                    set { _jsonNode["since"] = value; }
                }

                /// <summary>
                /// Read the same way as Since: a stored DateTime is returned directly, a string
                /// goes through Time.FromDateTimeString, and otherwise the result is null.
                /// </summary>
                public DateTime? Until
                {
                    get
                    {
                        JsonNode node = _jsonNode?["until"];
                        if (node is JsonValue jv && !jv.TryGetValue<string>(out _) && jv.TryGetValue(out DateTime stored))
                        {
                            return stored;
                        }
                        if (Time.FromDateTimeString(node?.GetValue<string?>(), out DateTime until))
                        {
                            return until;
                        }
                        return null;
                    }
                    // Writes a DateTime node, not a string, which the getter's first branch
                    // returns unchanged.
                    set { _jsonNode["until"] = value; }
                }

                public string Title
                {
                    get { return _jsonNode?["title"]?.GetValue<string?>(); }
                    set { _jsonNode["title"] = value; }
                }

                public string ImageUrl
                {
                    get { return _jsonNode?["image_url"]?.GetValue<string?>(); }
                    set { _jsonNode["image_url"] = value; }
                }

                public string Text
                {
                    get { return _jsonNode?["text"]?.GetValue<string?>(); }
                    set { _jsonNode["text"] = value; }
                }

                public int? LinkStyle
                {
                    get { return _jsonNode?["link_style"]?.GetValue<int?>(); }
                    set { _jsonNode["link_style"] = value; }
                }

                public string LinkText
                {
                    get { return _jsonNode?["link_text"]?.GetValue<string?>(); }
                    set { _jsonNode["link_text"] = value; }
                }

                public string LinkUrl
                {
                    get { return _jsonNode?["link_url"]?.GetValue<string?>(); }
                    set { _jsonNode["link_url"] = value; }
                }

                /// <summary>
                /// The property name is singular, but it reads and writes the "placements" key.
                /// </summary>
                public int? Placement
                {
                    get { return _jsonNode?["placements"]?.GetValue<int?>(); }
                    set { _jsonNode["placements"] = value; }
                }

                public string DisplaySize
                {
                    get { return _jsonNode?["display_size"]?.GetValue<string?>(); }
                    set { _jsonNode["display_size"] = value; }
                }

                public List<Subpage> Subpages { get; set; }

                /// <summary>
                /// One page of a notification with its own title, image, text and link fields; it
                /// has no child lists.
                /// </summary>
                public class Subpage : JsonInfoExt
                {
                    public Subpage(JsonNode jnode) : base(jnode) { }

                    public int? PageNo
                    {
                        get { return _jsonNode?["page_no"]?.GetValue<int?>(); }
                        set { _jsonNode["page_no"] = value; }
                    }

                    public string Title
                    {
                        get { return _jsonNode?["title"]?.GetValue<string?>(); }
                        set { _jsonNode["title"] = value; }
                    }

                    public string ImageUrl
                    {
                        get { return _jsonNode?["image_url"]?.GetValue<string?>(); }
                        set { _jsonNode["image_url"] = value; }
                    }

                    public string Text
                    {
                        get { return _jsonNode?["text"]?.GetValue<string?>(); }
                        set { _jsonNode["text"] = value; }
                    }

                    public int? LinkStyle
                    {
                        get { return _jsonNode?["link_style"]?.GetValue<int?>(); }
                        set { _jsonNode["link_style"] = value; }
                    }

                    public string LinkText
                    {
                        get { return _jsonNode?["link_text"]?.GetValue<string?>(); }
                        set { _jsonNode["link_text"] = value; }
                    }

                    public string LinkUrl
                    {
                        get { return _jsonNode?["link_url"]?.GetValue<string?>(); }
                        set { _jsonNode["link_url"] = value; }
                    }
                }

            }
        }

        /// <summary>
        /// Null until the first read of Data, or until a value is assigned.
        /// </summary>
        ApiResultNotificationData _data = null;

        /// <summary>
        /// Once built, the wrapper is kept, even if the "data" member is later replaced on the node
        /// directly.
        /// </summary>
        public ApiResultNotificationData Data
        {
            get
            {
                if (_data == null)
                {
                    _data = new ApiResultNotificationData(_jsonNode?["data"]);
                }
                return _data;
            }
            set
            {
                // Assigning the same instance does nothing. Assigning null clears _data and sets
                // "data" to null, and the next read then builds a new wrapper from that null
                // member.
                if (_data != value)
                {
                    _data = value;
                    _jsonNode["data"] = value?.GetRoot();
                }
            }
        }
    }
}
