/*
 * Wraps JSON documents in typed accessors for the remote-screen and cloud sides of the program,
 * and packs a fixed four-byte tag, flag and length header through the Stream interface. The JSON
 * classes read and write straight through the node held by JsonInfoExt, so nested wrappers such as
 * clipboard file entries and command blocks edit the same tree their parent serializes. Request
 * classes derived from ApiBase each supply a path, a content string and a URI built from a host.
 * The matching result classes parse the reply and expose its "result", "messages", "commands" and
 * "data" parts. TLVHeader turns its fields into bytes with Read and parses them back with Write.
 */
using System;
using System.Collections.Generic;
using System.Net.Http;
using System.Text.Json.Nodes;
using solmetix.Utilities;

namespace solmetix.Iris
{
    
    #region Session Clipboard File Data

    /// <summary>
    /// Clipboard file payload: a "request" string plus a "files" array whose entries are CPFileInfo
    /// wrappers, each of which may carry a "windowsAttr" array of WindowFileAttr.
    /// </summary>
    public class SessionClipboardFileData : JsonInfoExt
    {
        public SessionClipboardFileData(string jstr) : base(jstr) { }

        /// <summary>
        /// System.Text.Json will not add a node that already has a parent to another container, so
        /// the list setters call this first to pull each node out of its current array. A node with
        /// no parent, or whose parent is an object rather than an array, comes back unchanged.
        /// </summary>
        private static JsonNode? Detach(JsonNode? node)
        {
            if (node?.Parent is JsonArray parent) { parent.Remove(node); }
            return node;
        }

        public List<CPFileInfo>? Files
        {
            get
            {
                // Returns null, not an empty list, when "files" is absent, so callers can tell a
                // missing array from an empty one. Each entry wraps the existing element node, so
                // edits through a CPFileInfo change this document without reassigning Files.
                List<CPFileInfo>? value = null;
                JsonArray? jarray = _jsonNode?["files"]?.AsArray();
                if (jarray != null)
                {
                    value = new List<CPFileInfo>();
                    foreach (JsonNode? jnode in jarray)
                    {
                        value.Add(new CPFileInfo(jnode));
                    }
                }

                return value;
            }
            // A null list is ignored and leaves "files" as it was. Otherwise a new array is built.
            // For example, reading Files, removing one entry and assigning the list back detaches
            // each remaining node from the old array and adds it to the new one. It then replaces
            // "files", so the removed entry is dropped.
            set
            {
                if (value != null)
                {
                    JsonArray jarray = new JsonArray();
                    foreach (CPFileInfo finfo in value)
                    {
                        jarray.Add(Detach(finfo.GetRoot()));
                    }
                    _jsonNode["files"] = jarray;
                }
            }
        }

        public string? Request
        {
            // An absent key reads as "" rather than null. The setter compares against this getter,
            // so assigning "" to an absent key does nothing and the key stays absent.
            get => _jsonNode["request"] != null ? _jsonNode["request"].GetValue<string>() : "";
            set { if (Request != value) { _jsonNode["request"] = value; } }
        }

        /// <summary>
        /// One entry of the "files" array; every string field follows the same rule as Request,
        /// reading "" when absent and writing only when the value changes.
        /// </summary>
        public class CPFileInfo : JsonInfoExt
        {
            public CPFileInfo(JsonNode jnode) : base(jnode) { }

            public string? AccessDate
            {
                get => _jsonNode["accessDate"] != null ? _jsonNode["accessDate"].GetValue<string>() : "";
                set { if (AccessDate != value) { _jsonNode["accessDate"] = value; } }
            }

            public string? CopyPath
            {
                get => _jsonNode["copyPath"] != null ? _jsonNode["copyPath"].GetValue<string>() : "";
                set { if (CopyPath != value) { _jsonNode["copyPath"] = value; } }
            }

            public string? CreateDate
            {
                get => _jsonNode["createDate"] != null ? _jsonNode["createDate"].GetValue<string>() : "";
                set { if (CreateDate != value) { _jsonNode["createDate"] = value; } }
            }

            public string? FileName
            {
                get => _jsonNode["fileName"] != null ? _jsonNode["fileName"].GetValue<string>() : "";
                set { if (FileName != value) { _jsonNode["fileName"] = value; } }
            }

            public long FileSize
            {
                // fileSize is parsed from a JSON string, and the setter stores the value as a
                // string too. Unparsable text reads as 0.
                get => _jsonNode?["fileSize"] != null ? long.TryParse(_jsonNode["fileSize"].GetValue<string>(), out long fs) ? fs : 0 : 0;
                // The comparison uses the parsed value, so when the stored text cannot be parsed
                // and reads as 0, assigning 0 does nothing and the old text stays; assigning 2048
                // stores the string "2048".
                set { if (FileSize != value) { _jsonNode["fileSize"] = value.ToString(); } }
            }

            public bool IsFolder
            {
                // Same pattern as FileSize: the getter expects "true" or "false" as a string,
                // and the setter writes one.
                get => _jsonNode["isFolder"] != null ? bool.TryParse(_jsonNode["isFolder"].GetValue<string>(), out bool a) ? a : false : false;
                // bool.TryParse ignores case, so "True" and "true" both read as true, while other
                // text such as "1" reads as false; the setter writes lowercase.
                set { if (IsFolder != value) { _jsonNode["isFolder"] = value ? "true" : "false"; } }
            }

            public string? ModifyDate
            {
                get => _jsonNode["modifyDate"] != null ? _jsonNode["modifyDate"].GetValue<string>() : "";
                set { if (ModifyDate != value) { _jsonNode["modifyDate"] = value; } }
            }

            /// <summary>
            /// Follows the same rules as Files under the key "windowsAttr": null when absent,
            /// shared element nodes on read, and detach-and-replace on set.
            /// </summary>
            public List<WindowFileAttr>? WinAttrList
            {
                get
                {
                    JsonArray? jarray = _jsonNode["windowsAttr"]?.AsArray();
                    if (jarray == null) { return null; }

                    List<WindowFileAttr> value = new List<WindowFileAttr>();
                    foreach (JsonNode? jnode in jarray)
                    {
                        value.Add(new WindowFileAttr(jnode));
                    }

                    return value;
                }
                set
                {
                    if (value != null)
                    {
                        JsonArray jarray = new JsonArray();
                        foreach (WindowFileAttr fattr in value)
                        {
                            jarray.Add(Detach(fattr.GetRoot()));
                        }
                        _jsonNode["windowsAttr"] = jarray;
                    }
                }
            }
        }

        /// <summary>
        /// Per-file attribute flags. Unlike IsFolder, these are written as JSON booleans rather
        /// than strings, and an absent key reads as false.
        /// </summary>
        public class WindowFileAttr : JsonInfoExt
        {
            public WindowFileAttr(JsonNode jnode) : base(jnode) { }

            public bool IsHidden
            {
                get => _jsonNode["isHidden"] != null ? GetBooleanValue(_jsonNode["isHidden"], false) : false;
                set { if (IsHidden != value) { _jsonNode["isHidden"] = value; } }
            }

            public bool IsReadonly
            {
                get => _jsonNode["isReadonly"] != null ? GetBooleanValue(_jsonNode["isReadonly"], false) : false;
                set { if (IsReadonly != value) { _jsonNode["isReadonly"] = value; } }
            }

            public bool IsSystem
            {
                get => _jsonNode["isSystem"] != null ? GetBooleanValue(_jsonNode["isSystem"], false) : false;
                set { if (IsSystem != value) { _jsonNode["isSystem"] = value; } }
            }
        }
    }

    #endregion

    #region Cursor State

    /// <summary>
    /// Per-session cursor capabilities; only "support_blend_cursor" is exposed, and it reads false
    /// when absent.
    /// </summary>
    public class CursorStatesInSession : JsonInfoExt
    {
        public CursorStatesInSession(string? jstr = null) : base(jstr) { }
        public CursorStatesInSession(JsonNode jnode) : base(jnode) { }

        public bool SupportBlendCursor
        {
            get => GetBooleanValue(_jsonNode?["support_blend_cursor"], false);
            set { if (SupportBlendCursor != value) { _jsonNode["support_blend_cursor"] = value; } }
        }
    }

    #endregion
}

namespace solmetix.Cloud
{
    #region /api/fulong/v3/assign_tag

    /// <summary>
    /// POST request that assigns a tag id to a list of device UUIDs. The body reuses the reply's
    /// data class, so the request and the reply's "data" share one JSON shape.
    /// </summary>
    public class ApiAssignTag : ApiBase
    {

        public List<string> SrsUuids { get; set; } = new List<string>();
        public const int DEFAULT_TAG_ID = 0;

        public ApiAssignTag() : base(ApiFulogDefine.API_ASSIGN_TAG, HttpMethod.Post) { }

        public int TagId { get; set; }

        public override string GetPath() { return "/api/fulong/v3/assign_tag"; }

        /// <summary>
        /// The body is built anew on each call. A data object is created from a null node, TagId is
        /// copied in, then each UUID from SrsUuids is appended to DevUuids in order. ToJsonString
        /// then writes DevUuids out as "dev_uuid", because the new object has no such key yet. For
        /// TagId 5 and two UUIDs, the node holds tag_id 5 and a two-element dev_uuid array before
        /// it is serialized.
        /// </summary>
        public override string GetContent()
        {
            ApiResultAssignTag.AssignTagResultData jsoninfo = new ApiResultAssignTag.AssignTagResultData(null);
            jsoninfo.TagId = TagId;
            foreach (string g in SrsUuids)
            {
                jsoninfo.DevUuids.Add(g);
            }
            return jsoninfo.ToJsonString();
        }

        /// <summary>
        /// The host is joined to the path as is, so a host ending in "/" produces a double slash.
        /// </summary>
        public override string GetUri(string host) { return host + GetPath(); }
    }

    /// <summary>
    /// Reply to assign_tag. The constructor always builds Data, even when "data" is absent.
    /// </summary>
    public class ApiResultAssignTag : ApiResultBase
    {
        private AssignTagResultData? info = null;
        public ApiResultAssignTag(string jstr) : base(jstr)
        {
            // Built eagerly from "data". Setting Data later replaces both the JSON node and this
            // cached object.
            info = new AssignTagResultData(_jsonNode?["data"]);
        }

        public AssignTagResultData Data
        {
            get => info!;
            // Keeps the JSON "data" key and the cached object in step, so later reads of Data and
            // serialization agree.
            set { _jsonNode["data"] = value.GetRoot(); info = value; }
        }

        public class AssignTagResultData : JsonInfoExt
        {
            public AssignTagResultData(JsonNode? jnode) : base(jnode) { CreateNodes(); }

            /// <summary>
            /// DevUuids is rebuilt from "dev_uuid" only here, at construction, and each element is
            /// read as a JSON string. When the key is absent the list is empty rather than null.
            /// </summary>
            private void CreateNodes()
            {
                DevUuids = new List<string>();
                JsonNode? unode = _jsonNode?["dev_uuid"];
                if (unode != null)
                {
                    JsonArray? jarray = unode?.AsArray();
                    if (jarray != null)
                    {
                        foreach (JsonNode? jnode in jarray)
                        {
                            DevUuids.Add(jnode!.GetValue<string>());
                        }
                    }
                }
            }

            /// <summary>
            /// Reads null when "tag_id" is absent; assigning null stores a JSON null.
            /// </summary>
            public int? TagId
            {
                get => _jsonNode?["tag_id"]?.GetValue<int>();
                set { _jsonNode["tag_id"] = value; }
            }

            public List<string> DevUuids { get; set; }

            /// <summary>
            /// The "dev_uuid" array is written from DevUuids only when the node has no such key.
            /// Once the key exists, as in a parsed reply or after an earlier call, the existing
            /// array is serialized and later changes to DevUuids are not written out.
            /// </summary>
            public override string ToJsonString()
            {
                JsonNode? jnode = _jsonNode?["dev_uuid"];
                if (jnode == null)
                {
                    JsonArray? jarray = new JsonArray();
                    foreach (string uuid in DevUuids) { jarray.Add(uuid); }
                    _jsonNode["dev_uuid"] = jarray;
                }

                return base.ToJsonString();
            }
        }
    }
    #endregion

    #region SRC Cloud API - Common Results

    /// <summary>
    /// Common envelope for cloud replies: a numeric "result", an optional "messages" array and a
    /// "commands" object; subclasses add their own "data".
    /// </summary>
    public class ApiResultBase : JsonInfoExt
    {
        public ApiResultBase(string jstr) : base(jstr) { }
        public int? Result
        {
            get => _jsonNode?["result"]?.GetValue<int>();
            set { _jsonNode["result"] = value; }
        }
        public ApiResultCommands? Commands
        {
            // A new ApiResultCommands is built on every read, so two reads never return the same
            // object. Hold the returned wrapper when its cached children such as Popup are needed
            // more than once.
            get => new ApiResultCommands(_jsonNode?["commands"]);
            set { _jsonNode["commands"] = value!.GetRoot(); }
        }
        public string? Messages
        {
            get
            {
                // Only the first element of "messages" is returned, and an absent or empty array
                // reads as null. The setter replaces the whole array with one entry, and assigning
                // null leaves the existing array in place.
                JsonArray? msg = _jsonNode?["messages"]?.AsArray();
                return msg != null && msg.Count > 0 ? msg[0]?.GetValue<string>() : null;
            }
            set
            {
                if (value != null)
                {
                    JsonArray msg = new JsonArray();
                    msg.Add(value);
                    _jsonNode["messages"] = msg;
                }
            }
        }

        /// <summary>
        /// Only the exact code 20200 counts as success; a missing "result" (null) or any other
        /// number returns false.
        /// </summary>
        public bool IsSuccess() { return Result == 20200; }
    }

    /// <summary>
    /// Results for Common Commands 
    /// </summary>
    public class ApiResultPopup : JsonInfoExt
    {
        public ApiResultPopup(string jstr) : base(jstr) { }
        public ApiResultPopup(JsonNode jnode) : base(jnode) { }

        public string? LinkUrl
        {
            get => _jsonNode?["link_url"]?.GetValue<string>();
            set { _jsonNode["link_url"] = value; }
        }

        public string? DisplaySize
        {
            get => _jsonNode?["display_size"]?.GetValue<string>();
            set { _jsonNode["display_size"] = value; }
        }

        /// <summary>
        /// Reads null when "browser" is absent; GetValue&lt;bool&gt; expects a JSON boolean there,
        /// not a string.
        /// </summary>
        public bool? Browser
        {
            get => _jsonNode?["browser"]?.GetValue<bool>();
            set { _jsonNode["browser"] = value; }
        }
    }


    /// <summary>
    /// Results for Common Commands 
    /// </summary>
    public class ApiResultResetPwd : JsonInfoExt
    {
        public ApiResultResetPwd(string jstr) : base(jstr) { }
        public ApiResultResetPwd(JsonNode jnode) : base(jnode) { }
        public string? Message
        {
            get => _jsonNode?["message"]?.GetValue<string>();
            set { _jsonNode["message"] = value; }
        }

        public string? ResetUrl
        {
            get => _jsonNode?["reset_url"]?.GetValue<string>();
            set { _jsonNode["reset_url"] = value; }
        }
    }

    /// <summary>
    /// Results for update_posture_check_src command
    /// </summary>
    public class ApiResultPostureCheck : JsonInfoExt
    {
        public ApiResultPostureCheck(string jstr) : base(jstr) { }
        public ApiResultPostureCheck(JsonNode jnode) : base(jnode) { }

        /// <summary>
        /// Both ids are read as unsigned 64-bit numbers and are null when their keys are absent.
        /// </summary>
        public ulong? StbTeamId
        {
            get => _jsonNode?["stb_team_id"]?.GetValue<ulong>();
            set { _jsonNode["stb_team_id"] = value; }
        }
        public ulong? ProfileId
        {
            get => _jsonNode?["profile_id"]?.GetValue<ulong>();
            set { _jsonNode["profile_id"] = value; }
        }
        public string? ProfileVersion
        {
            get => _jsonNode?["profile_version"]?.GetValue<string>();
            set { _jsonNode["profile_version"] = value; }
        }
    }

    /// <summary>
    /// Results for Common Commands 
    /// </summary>
    public class ApiResultCommands : JsonInfoExt
    {
        public ApiResultCommands(string jstr) : base(jstr) { CreateNodes(); }
        public ApiResultCommands(JsonNode jnode) : base(jnode) { CreateNodes(); }
        /// <summary>
        /// Child wrappers are created once, at construction, and only for keys that are present; an
        /// absent key leaves its cached field null. Popup, ResetPwd and PostureCheck then return
        /// these cached objects without re-reading the node, so later direct edits to those JSON
        /// keys are not seen through them.
        /// </summary>
        private void CreateNodes()
        {
            _popup = _jsonNode?["pop_up"] != null ? new ApiResultPopup(_jsonNode?["pop_up"]!) : null;
            _resetPwd = _jsonNode?["reset_password"] != null ? new ApiResultResetPwd(_jsonNode?["reset_password"]!) : null;
            _postureCheck = _jsonNode?["update_posture_check_src"] != null ? new ApiResultPostureCheck(_jsonNode?["update_posture_check_src"]!) : null;
        }

        public bool? UpdatePolicy
        { get => _jsonNode?["update_policy"]?.GetValue<bool>(); set { _jsonNode["update_policy"] = value; } }
        public bool? ForceLogoff
        { get => _jsonNode?["force_logoff"]?.GetValue<bool>(); set { _jsonNode["force_logoff"] = value; } }
        public bool? ForceDisconnect
        { get => _jsonNode?["force_disconn"]?.GetValue<bool>(); set { _jsonNode["force_disconn"] = value; } }
        public int? Reboot
        { get => _jsonNode?["reboot"]?.GetValue<int>(); set { _jsonNode["reboot"] = value; } }
        public bool? APITracking
        { get => _jsonNode?["api_tracking"]?.GetValue<bool>(); set { _jsonNode["api_tracking"] = value; } }
        public int? TwoSV
        { get => _jsonNode?["two_step_verification"]?.GetValue<int>(); set { _jsonNode["two_step_verification"] = value; } }
        public bool? DeviceAuth
        { get => _jsonNode?["device_auth"]?.GetValue<bool>(); set { _jsonNode["device_auth"] = value; } }
        public bool? GatewayRelay
        { get => _jsonNode?["gateway_relay"]?.GetValue<bool>(); set { _jsonNode["gateway_relay"] = value; } }
        public bool? UploadLog
        { get => _jsonNode?["upload_log"]?.GetValue<bool>(); set { _jsonNode["upload_log"] = value; } }
        /// <summary>
        /// Unlike its neighbours, this reads as a non-nullable bool that is false for an absent
        /// key, so callers cannot tell absent from false.
        /// </summary>
        public bool ResetRegion
        { get => GetBooleanValue(_jsonNode?["reset_region"], false); set { _jsonNode["reset_region"] = value; } }
        public ulong? UpdatePreference
        { get => _jsonNode?["update_preference"]?.GetValue<ulong>(); set { _jsonNode["update_preference"] = value; } }
        public uint? UpdateInfraGen
        { get => _jsonNode?["update_infra_gen"]?.GetValue<uint>(); set { _jsonNode["update_infra_gen"] = value; } }
        public ulong? QuestionNaireId
        { get => _jsonNode?["questionnaire"]?.GetValue<ulong>(); set { _jsonNode["questionnaire"] = value; } }
        private ApiResultPopup? _popup;
        /// <summary>
        /// The setter keeps the cache and the node in step. Assigning null writes a JSON null under
        /// "pop_up", which a freshly built wrapper treats as absent because the indexer returns
        /// null for a JSON null.
        /// </summary>
        public ApiResultPopup? Popup
        { get => _popup; set { _popup = value; _jsonNode["pop_up"] = value?.GetRoot(); } }
        public uint? UpdateNotification
        { get => _jsonNode?["update_notification"]?.GetValue<uint>(); set { _jsonNode["update_notification"] = value; } }
        private ApiResultResetPwd? _resetPwd;
        public ApiResultResetPwd? ResetPwd
        { get => _resetPwd; set { _resetPwd = value; _jsonNode["reset_password"] = value?.GetRoot(); } }
        private ApiResultPostureCheck? _postureCheck;
        public ApiResultPostureCheck? PostureCheck
        { get => _postureCheck; set { _postureCheck = value; _jsonNode["update_posture_check_src"] = value?.GetRoot(); } }
        public uint? Reconnect
        { get => _jsonNode?["reconnect"]?.GetValue<uint>(); set { _jsonNode["reconnect"] = value; } }
    }

    /// <summary>
    /// Standalone reply type for the upgrade-trial call. It repeats ApiResultBase's result,
    /// commands and messages handling, including success only on 20200, without deriving from it.
    /// </summary>
    public class ApiResultUpgradeTrial : JsonInfoExt
    {
        public ApiResultUpgradeTrial(string jstr) : base(jstr) { }
        public int? Result
        {
            get => _jsonNode?["result"]?.GetValue<int>();
            set { _jsonNode["result"] = value; }
        }
        public ApiResultCommands? Commands
        {
            get => new ApiResultCommands(_jsonNode?["commands"]);
            set { _jsonNode["commands"] = value!.GetRoot(); }
        }
        public string? Messages
        {
            get
            {
                JsonArray? msg = _jsonNode?["messages"]?.AsArray();
                return msg != null && msg.Count > 0 ? msg[0]?.GetValue<string>() : null;
            }
            set
            {
                if (value != null)
                {
                    JsonArray msg = new JsonArray();
                    msg.Add(value);
                    _jsonNode["messages"] = msg;
                }
            }
        }

        public bool IsSuccess() { return Result == 20200; }
    }
    #endregion

    #region CheckForUpdate

    /// <summary>
    /// GET request for update information. The ApiFulogDefine value comes from the caller, and the
    /// device UUID travels URL-encoded in the query string.
    /// </summary>
    public class ApiCheckForUpdate : ApiBase
    {
        public string ProductCode { get; set; } = string.Empty;
        public ApiCheckForUpdate(ApiFulogDefine api) : base(api, HttpMethod.Get) { }

        public override string GetPath() { return "/api/fulong/v3/check_update"; }
        /// <summary>
        /// DeviceUUID comes from ApiBase; HttpUtility.UrlEncode turns a space into "+" and reserved
        /// characters into %XX escapes.
        /// </summary>
        public override string GetContent() { return $"dev_uuid={System.Web.HttpUtility.UrlEncode(DeviceUUID)}"; }
        public override string GetUri(string host)
        {
            // The "?" is always appended, so the URI is the host, the path, "?" and the dev_uuid
            // pair.
            return host + GetPath() + "?" + GetContent();
        }
    }

    /// <summary>
    /// Reply to check_update. Data is created at construction from "data" and is a plain settable
    /// property, so assigning it does not change the JSON.
    /// </summary>
    public class ApiResultCheckForUpdate : ApiResultBase
    {
        public ApiResultCheckForUpdate(string jstr) : base(jstr) { CreateNodes(); }
        private void CreateNodes()
        {
            Data = new ApiResultCheck4UpdateData(_jsonNode?["data"]);
        }
        public ApiResultCheck4UpdateData Data { get; set; }

        public class ApiResultCheck4UpdateData : JsonInfoExt
        {
            private ApiResultCheck4UpdateBackendInfo? _backendInfo = null;
            public ApiResultCheck4UpdateData(JsonNode? jnode) : base(jnode) { }

            public string? Version
            {
                get => _jsonNode?["version"]?.GetValue<string>();
                set { _jsonNode["version"] = value; }
            }

            public string? ProductCode
            {
                get => _jsonNode?["product_code"]?.GetValue<string>();
                set { _jsonNode["product_code"] = value; }
            }

            public string? PackageName
            {
                get => _jsonNode?["package_name"]?.GetValue<string>();
                set { _jsonNode["package_name"] = value; }
            }

            public string? URL
            {
                get => _jsonNode?["url"]?.GetValue<string>();
                set { _jsonNode["url"] = value; }
            }

            public int? Size
            {
                get => _jsonNode?["size"]?.GetValue<int>();
                set { _jsonNode["size"] = value; }
            }

            public string? SHA256
            {
                get => _jsonNode?["sha256"]?.GetValue<string>();
                set { _jsonNode["sha256"] = value; }
            }

            public string? NotesUrl
            {
                get => _jsonNode?["notes_url"]?.GetValue<string>();
                set { _jsonNode["notes_url"] = value; }
            }

            public int? NotesSize
            {
                get => _jsonNode?["notes_size"]?.GetValue<int>();
                set { _jsonNode["notes_size"] = value; }
            }

            public string? NotesSHA256
            {
                get => _jsonNode?["notes_sha256"]?.GetValue<string>();
                set { _jsonNode["notes_sha256"] = value; }
            }

            /// <summary>
            /// The wrapper is created from "backend_info" on first read and reused afterwards. The
            /// setter compares by reference, so assigning the same object again does nothing, while
            /// a different object replaces both the cache and the JSON key.
            /// </summary>
            public ApiResultCheck4UpdateBackendInfo BackendInfo
            {
                get
                {
                    if (_backendInfo == null)
                    {
                        _backendInfo = new ApiResultCheck4UpdateBackendInfo(_jsonNode?["backend_info"]!);
                    }

                    return _backendInfo!;
                }
                set
                {
                    if (_backendInfo != value)
                    {
                        _backendInfo = value;
                        _jsonNode["backend_info"] = value?.GetRoot();
                    }
                }
            }
        }

        /// <summary>
        /// Backend type and version plus two capability masks. Each mask is kept both as hex text
        /// in the JSON and as a BitFlags object built on first use.
        /// </summary>
        public class ApiResultCheck4UpdateBackendInfo : JsonInfoExt
        {
            private BitFlags _srcCapability;
            private BitFlags _srsCapability;
            public ApiResultCheck4UpdateBackendInfo(JsonNode jnode) : base(jnode) { }

            public string? Type
            {
                get => _jsonNode?["type"]?.GetValue<string>();
                set { _jsonNode["type"] = value; }
            }
            public string? Version
            {
                get => _jsonNode?["version"]?.GetValue<string>();
                set { _jsonNode["version"] = value; }
            }
            public string? SrcCapabilityHex
            {
                get => _jsonNode?["src_capability_hex"]?.GetValue<string>();
                // Any BitFlags already built by SrcCapabilityObj is refreshed through
                // FromHexString. Before the first read there is nothing to refresh, and the object
                // is later built from the stored hex.
                set { _jsonNode["src_capability_hex"] = value; _srcCapability?.FromHexString(value); }
            }
            public BitFlags SrcCapabilityObj
            {
                get
                {
                    if (_srcCapability == null)
                    {
                        // A missing or empty hex value becomes "", so BitFlags is not constructed
                        // from null on this path.
                        string hexStr = string.IsNullOrEmpty(SrcCapabilityHex) ? "" : SrcCapabilityHex;
                        _srcCapability = new BitFlags(hexStr);
                    }

                    return _srcCapability;
                }
            }
            public string? SrsCapabilityHex
            {
                get => _jsonNode?["srs_capability_hex"]?.GetValue<string>();
                // Same pattern as SrcCapabilityHex: the JSON key is written, and any BitFlags
                // already built is refreshed.
                set { _jsonNode["srs_capability_hex"] = value; _srsCapability?.FromHexString(value); }
            }
            public BitFlags SrsCapabilityObj
            {
                get
                {
                    if (_srsCapability == null)
                    {
                        string hexStr = string.IsNullOrEmpty(SrsCapabilityHex) ? "" : SrsCapabilityHex;
                        _srsCapability = new BitFlags(hexStr);
                    }

                    return _srsCapability;
                }
            }
        }
    }

    #endregion

    #region GlobalLookup )API

    /// <summary>
    /// Echo request to the global lookup service, sent as a GET with no body or query.
    /// </summary>
    public class ApiGlobalLookupEcho : ApiBase
    {
        public ApiGlobalLookupEcho() : base(ApiFulogDefine.API_GL_ECHO, HttpMethod.Get) { }

        /// <summary>
        /// Environment.TickCount is milliseconds since system start as an int, so the path segment
        /// changes between calls and turns negative once the counter wraps after about 24.9 days.
        /// </summary>
        public override string GetPath() { return $"/api/v1/echo/{System.Environment.TickCount}"; }

        public override string GetContent() { return string.Empty; }

        public override string GetUri(string host)
        {
            // The "?" is added only when GetContent is not empty; with this class's empty content,
            // the URI is the host plus the path.
            string uri = host + GetPath();
            string content = GetContent();
            if (!string.IsNullOrEmpty(content))
            {
                uri += "?" + content;
            }

            return uri;
        }

    }

    public class ApiResultEcho :  ApiResultBase
    {
        public ApiResultEcho(string jstr) : base(jstr) { CreateNodes(); }

        private void CreateNodes()
        {

        }

        /// <summary>
        /// A plain auto-property; it is not read from or written to the JSON node.
        /// </summary>
        public string? JsonData { get; set; }
    }
    #endregion


    /// <summary>
    /// Forces a disconnect of one source device by UUID. Although the method is POST, the parameter
    /// travels in the query string, and GetContent returns that same text.
    /// </summary>
    public class ApiForceDisconnectSrc : ApiBase
    {

        public string TargetSrcUUID { get; set; } = string.Empty;

        public ApiForceDisconnectSrc() : base(ApiFulogDefine.API_FORCE_DISCONNECT_SRC, HttpMethod.Post) { }

        public override string GetPath() { return "/api/fulong/v3/force_disconn_src"; }

        public override string GetContent()
        {
            string rcontent = string.Empty;
            // With TargetSrcUUID "a b" the content is "src_dev_uuid=a+b"; an empty UUID yields
            // "src_dev_uuid=".
            return rcontent + "src_dev_uuid=" + System.Web.HttpUtility.UrlEncode(TargetSrcUUID);
        }

        public override string GetUri(string host)
        {
            return host + GetPath() + "?" + GetContent(); ;
        }
    }
}

namespace solmetix.Iris
{
    /// <summary>
    /// Four-byte header of a tag, a packed flag byte and a 16-bit length, exposed as a fixed-size
    /// Stream.
    /// </summary>
    public class TLVHeader : System.IO.Stream
    {
        #region 
        /// <summary>
        /// SIZE counts the tag (1 byte), the flag byte (1) and len (2).
        /// </summary>
        public const int SIZE = (1 + 1 + 2);
        public Byte tag;
        /// <summary>
        /// Packs version in bits 0-3, reserved in bits 4-6 and sequence_control in bit 7; for
        /// example, 0xA3 reads as version 3, reserved 2 and sequence_control 1.
        /// </summary>
        private byte Data;
        public ushort len;

        // b[1]
        public Byte version
        {
            // The setter masks its input so it cannot reach other fields: setting 0x15 stores 5
            // and leaves bits 4-7 as they were.
            get { return Convert.ToByte(Data & 0x0F); }
            set { Data = Convert.ToByte((Data & ~0x0F) | (value & 0x0F)); }
        }

        public Byte reserved
        {
            get { return Convert.ToByte((Data & 0x70) >> 4); }
            // Only the low three bits of the value are kept, so setting 9 stores 1.
            set { Data = Convert.ToByte((Data & ~0x70) | (((value & 0x07) << 4) & 0x70)); }
        }

        public Byte sequence_control
        {
            get { return Convert.ToByte((Data & 0x80) >> 7); }
            // Only bit 0 of the value is used, so any odd value sets the flag and any even value
            // clears it.
            set { Data = Convert.ToByte((Data & ~0x80) | (((value & 0x01) << 7) & 0x80)); }
        }
        #endregion
        public TLVHeader()
        {
            m_nPosition = 0;
        }

        public override long Length { get { return TLVHeader.SIZE; } }
        /// <summary>
        /// Position is clamped to the range 0 to Length-1, so setting 10 gives 3 and setting -2
        /// gives 0.
        /// </summary>
        public override long Position
        {
            get { return m_nPosition; }
            set
            {
                if (value < 0) { m_nPosition = 0; }
                else if (value >= this.Length) { m_nPosition = this.Length - 1; }
                else { m_nPosition = value; }
            }
        }
        public override bool CanSeek { get { return false; } }
        public override bool CanRead { get { return true; } }
        public override bool CanWrite { get { return true; } }

        /// <summary>
        /// Fields are copied in the order tag, flag byte, len, starting at nOffset, and copying
        /// stops at the first field that does not fit whole within nCount. With nCount 3, it copies
        /// the tag and flag byte and returns 2; with 4 or more, it returns 4. BitConverter writes
        /// len in the platform's byte order, which is little-endian on common hardware.
        /// </summary>
        public override int Read(byte[] buffer, int nOffset, int nCount)
        {
            int startpos = nOffset;
            int nCur = startpos;
            int nMax = nCur + nCount;

            byte[]? value = null;
            for (int i = 0; i < 3; i++)
            {
                switch (i)
                {
                    case 0:
                        value = new byte[1];
                        value[0] = tag;
                        break;
                    case 1:
                        value = new byte[1];
                        value[0] = Data;
                        break;
                    case 2:
                        value = System.BitConverter.GetBytes(len);
                        break;
                }

                if (nCur + value!.Length > nMax)
                {
                    break;
                }

                Array.Copy(value, 0, buffer, nCur, value.Length);
                nCur += value.Length;
            }

            return (nCur - startpos);
        }

        /// <summary>
        /// Mirrors Read: the tag, flag byte and len are parsed in that order from nOffset. The
        /// first field that does not fit within nCount, and every field after it, keep their
        /// previous values, so with nCount 2 only the tag and flag byte change. len is decoded with
        /// BitConverter, so writer and reader must share byte order.
        /// </summary>
        public override void Write(byte[] buffer, int nOffset, int nCount)
        {
            int startpos = nOffset;
            int nCur = startpos;
            int nMax = nCur + nCount;

            int nRead = 0;
            byte[]? value = null;
            for (int i = 0; i < 3; i++)
            {
                if (i == 0 || i == 1)
                {
                    nRead = 1;
                }
                else if (i == 2)
                {
                    nRead = 2;
                }

                if (nCur + nRead > nMax)
                {
                    break;
                }

                value = new byte[nRead];
                Array.Copy(buffer, nCur, value, 0, nRead);
                nCur += nRead;

                switch (i)
                {
                    case 0:
                        tag = value[0];
                        break;
                    case 1:
                        Data = value[0];
                        break;
                    case 2:
                        len = System.BitConverter.ToUInt16(value, 0);
                        break;
                }
            }
        }

        public override void SetLength(long nLength)
        {
            // The length is fixed at SIZE, so resizing is refused with NotSupportedException.
            throw new NotSupportedException("This method is not supported on a fix-size stream.");
        }

        public override long Seek(long nOffset, System.IO.SeekOrigin origin)
        {
            switch (origin)
            {
                case System.IO.SeekOrigin.Begin: this.Position = nOffset; break;
                case System.IO.SeekOrigin.Current: this.Position += nOffset; break;
                // From the end, offset 0 lands on position 3 (Length - 1). Every branch passes
                // through the Position setter's clamp, so Current +5 from position 1 ends at 3.
                case System.IO.SeekOrigin.End: this.Position = this.Length - nOffset - 1; break;
            }

            return this.Position;
        }

        public override void Flush() { }

        private long m_nPosition;
        protected long m_nInternalPos;
    }
}
