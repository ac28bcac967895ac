/*
 * Wraps session JSON messages in typed classes built on JsonInfoExt. Each property reads its key
 * from the shared _jsonNode through null-conditional chains, so a missing node or key yields null,
 * while each setter writes straight into the node. CommandAuthInfoJson and RemoteAuthInfoJson fill
 * preset fields in their constructors. CommandAuthAckInfoJson hands its nested relay_info and
 * quic_info objects to RelayInfo and QuicInfo. Display geometry lives outside the node in a
 * DisplayDataList, which RemoteAuthInfoJson.ToJsonString splices back into the serialized text,
 * and ToRectangleList turns those entries into rectangles.
 */
using System;
using System.Collections.Generic;
using System.Text.Json.Nodes;
using solmetix.Utilities;
using System.Drawing;

namespace solmetix.JalbeLio
{
    /// <summary>
    /// Several constants share one string. Error and OscError are both "error", Message and
    /// OscErrorMsg are both "message", and QuicInfoVersion and Version are both "version", so
    /// properties using either name of a pair read and write the same key.
    /// </summary>
    public class SessionJsonDef
    {
        public const string Command = "command";
        public const string Type = "type";
        public const string PremiumRelay = "premiumRelay";
        public const string QuicVersion = "quicVersion";
        public const string QuicInfo = "quic_info";
        public const string QuicInfoVersion = "version";
        public const string QuicInfoHost = "server_host";
        public const string QuicInfoPort = "server_port";
        public const string FQDN = "fqdn";
        public const string IPAddress = "ip_addr";
        public const string RelayKeySrc = "relay_key_src";
        public const string Port = "port";
        public const string EnforceSrcRelayUrl = "enforce_src_relay_url";
        public const string RelayInfo = "relay_info";
        public const string Message = "message";
        public const string Error = "error";
        public const string OscError = "error";
        public const string OscErrorMsg = "message";
        public const string UUID = "uuid";
        public const string DispName = "dispName";
        public const string SPID = "spid";
        public const string File64 = "file64";
        public const string AckWithJson = "ackWithJson";
        public const string MultiSession = "multiSession";
        public const string EnableWHA = "enableWHA";
        public const string FileCP = "fileCP";
        public const string FileDrag = "fileDrag";
        public const string MultiVideoStream = "multiVideoStream";
        public const string DisplayCount = "displayCount";
        public const string ActiveDisplayID = "activeDisplayID";
        public const string MultiVideoType = "multiVideoType";
        public const string ShowSolidBackground = "showSolidBackground";
        public const string HideBubble = "hideBubble";
        public const string OsDomain = "osDomain";
        public const string OsAcct = "osAcct";
        public const string OsPwd = "osPwd";
        public const string OsNewPwd = "osNewPwd";
        public const string OsIP = "osIP";
        public const string PCode = "pCode";
        public const string PermissionToken = "permissionToken";
        public const string SosAskUserToElevate = "sosAskUserToElevate";
        public const string RemotePrint = "remotePrint";
        public const string PenMode = "penMode";
        public const string KbdInput2 = "kbdInput2";
        public const string RemoteUSB = "remoteUSB";
        public const string PpConfig = "ppConfig";
        public const string EncoderProfile = "encoderProfile";
        public const string SessionPermission = "sessionPermission";
        public const string FeatureOp = "featureOp";
        public const string SessionNotification = "session_notification";
        public const string FeatureVersion = "featureVersion";
        public const string Version = "version";
        public const string SosPrivilegeState = "sosPrivilegeState";
        public const string SessionKey = "sessionKey";
        public const string FileSessionID = "fileSessionID";
        public const string RemoteSessionID = "remoteSessionID";
        public const string NewSession = "newSession";
        public const string FileOp = "fileOp";
        public const string Heartbeat = "heartbeat";
        public const string UsbOp = "usbOp";
        public const string Request = "request";
        public const string AskUserForCredentials = "askUserForCredentials";
        public const string AutoLogin = "autoLogin";
        public const string LanguageCode = "langCode";
        public const string FeatureAR = "featureAR";
        public const string CommandTier = "tier";
        public const string DeviceName = "deviceName";
        public const string DeviceType = "deviceType";
        public const string Clipboard2Op = "clipboard2op";
        public const string SkipOSC = "skipOSC";
        public const string Mode = "mode";
        public const string Destination = "destination";
        public const string Host = "host";
        public const string Index = "index";
        public const string Name = "name";
        public const string DisplayName = "displayName";
        public const string User = "user";
        public const string Code = "code";
        public const string Displays = "displays";
        /// <summary>
        /// The display id uses the short key "id", read by DisplayData.ID.
        /// </summary>
        public const string DisplayId = "id";
        public const string Main = "main";
        public const string X = "x";
        public const string Y = "y";
        public const string Width = "width";
        public const string Height = "height";
        public const string CmdBufX = "cmdBufX";
        public const string CmdBufY = "cmdBufY";
        public const string CmdType = "cmdType";
        public const string Dpi = "dpi";
    }

    public class QUIC
    {
        /// <summary>
        /// Members take the default values 0 to 3, so DISABLE casts to 0 and V3 to 3.
        /// </summary>
        public enum VERSION
        {
            DISABLE,
            V1,
            V2,
            V3,
        };
        /// <summary>
        /// This is a static field rather than a const, so it can be reassigned at runtime; it
        /// starts at V3.
        /// </summary>
        public static VERSION CURRENT_VERSION = VERSION.V3;
    }

    /// <summary>
    /// Typed view of an auth command message; every property maps one key from SessionJsonDef onto
    /// the node.
    /// </summary>
    public class CommandAuthInfoJson : JsonInfoExt
    {
        // CTOR - Constructs object with default values
        public CommandAuthInfoJson(string jstr) : base(jstr)
        {
            // This replaces any command parsed from jstr with an empty string, so a caller must
            // assign Command after construction.
            this.Command = "";
        }

        public string? Command
        {
            // Gives null when the node or key is absent. A present value that is not a JSON string
            // makes GetValue throw instead of converting.
            get { return _jsonNode?[SessionJsonDef.Command]?.GetValue<string>(); }
            set
            {
                // Assigning null stores a JSON null, which the getter reads back as null and
                // serialization writes as "command":null. The indexer needs _jsonNode to be a JSON
                // object.
                _jsonNode[SessionJsonDef.Command] = value;
            }
        }

        public string? Type
        {
            get { return _jsonNode?[SessionJsonDef.Type]?.GetValue<string>(); }
            set
            {
                _jsonNode[SessionJsonDef.Type] = value;
            }
        }

        public string? PremiumRelay
        {
            get { return _jsonNode?[SessionJsonDef.PremiumRelay]?.GetValue<string>(); }
            set
            {
                _jsonNode[SessionJsonDef.PremiumRelay] = value;
            }
        }

        public string? QuicVersion
        {
            get { return _jsonNode?[SessionJsonDef.QuicVersion]?.GetValue<string>(); }
            set
            {
                _jsonNode[SessionJsonDef.QuicVersion] = value;
            }
        }

        public string? SessionPermission
        {
            get { return _jsonNode?[SessionJsonDef.SessionPermission]?.GetValue<string>(); }
            set
            {
                _jsonNode[SessionJsonDef.SessionPermission] = value;
            }
        }

        public string? SPID
        {
            get { return _jsonNode?[SessionJsonDef.SPID]?.GetValue<string>(); }
            set
            {
                _jsonNode[SessionJsonDef.SPID] = value;
            }
        }

        public string? UUID
        {
            get { return _jsonNode?[SessionJsonDef.UUID]?.GetValue<string>(); }
            set
            {
                _jsonNode[SessionJsonDef.UUID] = value;
            }
        }
    }

    /// <summary>
    /// Reads the "error" and "message" keys of an error reply; these are the same strings as
    /// SessionJsonDef.Error and Message.
    /// </summary>
    public class OscAuthError : JsonInfoExt
    {
        public OscAuthError(JsonNode jnode) : base(jnode) { }

        public int Error
        {
            // Falls back to 0 when the key is missing or null, so a code of 0 cannot be told apart
            // from no code.
            get { return _jsonNode?[SessionJsonDef.OscError]?.GetValue<int>() ?? 0; }
            set { _jsonNode[SessionJsonDef.OscError] = value; }
        }

        public string ErrorMsg
        {
            // Falls back to an empty string, so callers never receive null here.
            get { return _jsonNode?[SessionJsonDef.OscErrorMsg]?.GetValue<string>() ?? ""; }
            set { _jsonNode[SessionJsonDef.OscErrorMsg] = value; }
        }
    }

    /// <summary>
    /// Typed view of the relay_info object found in an auth ack.
    /// </summary>
    public class RelayInfo : JsonInfoExt
    {
        public RelayInfo(JsonNode jnode) : base(jnode) { }

        public string? Type
        {
            get { return _jsonNode?[SessionJsonDef.Type]?.GetValue<string>(); }
            set { _jsonNode[SessionJsonDef.Type] = value; }
        }

        public string? FQDN
        {
            get { return _jsonNode?[SessionJsonDef.FQDN]?.GetValue<string>(); }
            set { _jsonNode[SessionJsonDef.FQDN] = value; }
        }

        public string? IPAddress
        {
            get { return _jsonNode?[SessionJsonDef.IPAddress]?.GetValue<string>(); }
            set { _jsonNode[SessionJsonDef.IPAddress] = value; }
        }

        public string? RelayKeySrc
        {
            get { return _jsonNode?[SessionJsonDef.RelayKeySrc]?.GetValue<string>(); }
            set { _jsonNode[SessionJsonDef.RelayKeySrc] = value; }
        }

        public int? Port
        {
            // GetValue<int> needs a JSON number, so a port sent as a quoted string throws rather
            // than parsing.
            get { return _jsonNode?[SessionJsonDef.Port]?.GetValue<int>(); }
            set { _jsonNode[SessionJsonDef.Port] = value; }
        }

        public string? EnforceSrcRelayUrl
        {
            get { return _jsonNode?[SessionJsonDef.EnforceSrcRelayUrl]?.GetValue<string>(); }
            set { _jsonNode[SessionJsonDef.EnforceSrcRelayUrl] = value; }
        }

        /// <summary>
        /// Prefers FQDN, then IPAddress, then an empty string. An empty fqdn is not null, so it
        /// still wins over a present ip_addr.
        /// </summary>
        public string? GetAddress()
        {
            return FQDN ?? IPAddress ?? "";
        }
    }

    /// <summary>
    /// Typed view of the quic_info object: protocol version plus server host and port.
    /// </summary>
    public class QuicInfo : JsonInfoExt
    {
        public QuicInfo(JsonNode jnode) : base(jnode) { }

        public int? Version
        {
            // Uses SessionJsonDef.Version, which is the same "version" string as QuicInfoVersion.
            get { return _jsonNode?[SessionJsonDef.Version]?.GetValue<int>(); }
            set { _jsonNode[SessionJsonDef.Version] = value; }
        }

        public string? ServerHost
        {
            get { return _jsonNode?[SessionJsonDef.QuicInfoHost]?.GetValue<string>(); }
            set { _jsonNode[SessionJsonDef.QuicInfoHost] = value; }
        }

        public int? ServerPort
        {
            get { return _jsonNode?[SessionJsonDef.QuicInfoPort]?.GetValue<int>(); }
            set { _jsonNode[SessionJsonDef.QuicInfoPort] = value; }
        }
    }

    /// <summary>
    /// Typed view of the auth acknowledgement; its nested objects are exposed through wrapper
    /// classes.
    /// </summary>
    public class CommandAuthAckInfoJson : JsonInfoExt
    {
        public CommandAuthAckInfoJson(string jstr) : base(jstr) { }

        public RelayInfo _RelayInfo
        {
            // Each read builds a new RelayInfo over the nested node instead of returning null,
            // even when relay_info is absent, so test the wrapper's fields for null.
            get { return new RelayInfo(_jsonNode?[SessionJsonDef.RelayInfo]); }
            // Stores the wrapper's root node under relay_info; assigning null throws, because
            // GetRoot is called on the value.
            set { _jsonNode[SessionJsonDef.RelayInfo] = value.GetRoot(); }
        }

        public string? PremiumRelay
        {
            get { return _jsonNode?[SessionJsonDef.PremiumRelay]?.GetValue<string>(); }
            set { _jsonNode[SessionJsonDef.PremiumRelay] = value; }
        }

        public string? Message
        {
            get { return _jsonNode?[SessionJsonDef.Message]?.GetValue<string>(); }
            set { _jsonNode[SessionJsonDef.Message] = value; }
        }

        public QuicInfo? QuicInfo
        {
            // As with _RelayInfo, this returns a fresh wrapper rather than null despite the
            // nullable type.
            get { return new QuicInfo(_jsonNode?[SessionJsonDef.QuicInfo]); }
            set { _jsonNode[SessionJsonDef.QuicInfo] = value.GetRoot(); }
        }
    }

    /// <summary>
    /// Typed view of the remote auth request, with display geometry kept in a separate list.
    /// </summary>
    public class RemoteAuthInfoJson : JsonInfoExt
    {
        // CTOR - Constructs object with default values
        public RemoteAuthInfoJson(string jstr = null, bool bOffsession=false) : base(jstr)
        {
            // Outside off-session mode, these four flags are forced to "1" and overwrite any
            // values parsed from jstr.
            if (!bOffsession)
            {
                this.File64 = "1";
                this.AckWithJson = "1";
                this.EnableWHA = "1";
                this.KbdInput2 = "1";
            }
            // The displays key is read as a JSON string holding array text. From here on, Displays
            // is kept apart from _jsonNode, so later edits to the node's displays key do not reach
            // the list.
            this.Displays = new DisplayDataList(_jsonNode?[SessionJsonDef.Displays]?.GetValue<string>());
        }

        public string? UUID
        {
            get { return _jsonNode?[SessionJsonDef.UUID]?.GetValue<string>(); }
            set
            {
                _jsonNode[SessionJsonDef.UUID] = value;
            }
        }

        public string? DispName
        {
            get { return _jsonNode?[SessionJsonDef.DispName]?.GetValue<string>(); }
            set
            {
                _jsonNode[SessionJsonDef.DispName] = value;
            }
        }

        public string? DisplayName
        {
            get { return _jsonNode?[SessionJsonDef.DisplayName]?.GetValue<string>(); }
            set
            {
                _jsonNode[SessionJsonDef.DisplayName] = value;
            }
        }

        public string? SPID
        {
            get { return _jsonNode?[SessionJsonDef.SPID]?.GetValue<string>(); }
            set
            {
                _jsonNode[SessionJsonDef.SPID] = value;
            }
        }

        public string? File64
        {
            get { return _jsonNode?[SessionJsonDef.File64]?.GetValue<string>(); }
            set
            {
                _jsonNode[SessionJsonDef.File64] = value;
            }
        }

        public string? AckWithJson
        {
            get { return _jsonNode?[SessionJsonDef.AckWithJson]?.GetValue<string>(); }
            set
            {
                _jsonNode[SessionJsonDef.AckWithJson] = value;
            }
        }

        public string? MultiSession
        {
            get { return _jsonNode?[SessionJsonDef.MultiSession]?.GetValue<string>(); }
            set
            {
                _jsonNode[SessionJsonDef.MultiSession] = value;
            }
        }

        public string? EnableWHA
        {
            get { return _jsonNode?[SessionJsonDef.EnableWHA]?.GetValue<string>(); }
            set
            {
                _jsonNode[SessionJsonDef.EnableWHA] = value;
            }
        }

        public string? FileCP
        {
            get { return _jsonNode?[SessionJsonDef.FileCP]?.GetValue<string>(); }
            set
            {
                _jsonNode[SessionJsonDef.FileCP] = value;
            }
        }

        public string? FileDrag
        {
            get { return _jsonNode?[SessionJsonDef.FileDrag]?.GetValue<string>(); }
            set
            {
                _jsonNode[SessionJsonDef.FileDrag] = value;
            }
        }

        public string? MultiVideoStream
        {
            get { return _jsonNode?[SessionJsonDef.MultiVideoStream]?.GetValue<string>(); }
            set
            {
                _jsonNode[SessionJsonDef.MultiVideoStream] = value;
            }
        }
        public string? MultiVideoType
        {
            get { return _jsonNode?[SessionJsonDef.MultiVideoType]?.GetValue<string>(); }
            set
            {
                _jsonNode[SessionJsonDef.MultiVideoType] = value;
            }
        }

        public string? ShowSolidBackground
        {
            get { return _jsonNode?[SessionJsonDef.ShowSolidBackground]?.GetValue<string>(); }
            set
            {
                _jsonNode[SessionJsonDef.ShowSolidBackground] = value;
            }
        }

        public string? HideBubble
        {
            get { return _jsonNode?[SessionJsonDef.HideBubble]?.GetValue<string>(); }
            set
            {
                _jsonNode[SessionJsonDef.HideBubble] = value;
            }
        }

        public string? OsDomain
        {
            get { return _jsonNode?[SessionJsonDef.OsDomain]?.GetValue<string>(); }
            set
            {
                _jsonNode[SessionJsonDef.OsDomain] = value;
            }
        }

        public string? OsAcct
        {
            get { return _jsonNode?[SessionJsonDef.OsAcct]?.GetValue<string>(); }
            set
            {
                _jsonNode[SessionJsonDef.OsAcct] = value;
            }
        }

        public string? OsPwd
        {
            get { return _jsonNode?[SessionJsonDef.OsPwd]?.GetValue<string>(); }
            set
            {
                _jsonNode[SessionJsonDef.OsPwd] = value;
            }
        }

        public string? OsNewPwd
        {
            get { return _jsonNode?[SessionJsonDef.OsNewPwd]?.GetValue<string>(); }
            set
            {
                _jsonNode[SessionJsonDef.OsNewPwd] = value;
            }
        }

        public string? OsIP
        {
            get { return _jsonNode?[SessionJsonDef.OsIP]?.GetValue<string>(); }
            set
            {
                _jsonNode[SessionJsonDef.OsIP] = value;
            }
        }

        public string? PCode
        {
            get { return _jsonNode?[SessionJsonDef.PCode]?.GetValue<string>(); }
            set
            {
                _jsonNode[SessionJsonDef.PCode] = value;
            }
        }

        public string? PermissionToken
        {
            get { return _jsonNode?[SessionJsonDef.PermissionToken]?.GetValue<string>(); }
            set
            {
                _jsonNode[SessionJsonDef.PermissionToken] = value;
            }
        }

        public string? SosAskUserToElevate
        {
            get { return _jsonNode?[SessionJsonDef.SosAskUserToElevate]?.GetValue<string>(); }
            set
            {
                _jsonNode[SessionJsonDef.SosAskUserToElevate] = value;
            }
        }

        public string? RemotePrint
        {
            get { return _jsonNode?[SessionJsonDef.RemotePrint]?.GetValue<string>(); }
            set
            {
                _jsonNode[SessionJsonDef.RemotePrint] = value;
            }
        }

        public string? PenMode
        {
            get { return _jsonNode?[SessionJsonDef.PenMode]?.GetValue<string>(); }
            set
            {
                _jsonNode[SessionJsonDef.PenMode] = value;
            }
        }

        public string? KbdInput2
        {
            get { return _jsonNode?[SessionJsonDef.KbdInput2]?.GetValue<string>(); }
            set
            {
                _jsonNode[SessionJsonDef.KbdInput2] = value;
            }
        }
        
        public string? RemoteUSB
        {
            get { return _jsonNode?[SessionJsonDef.RemoteUSB]?.GetValue<string>(); }
            set
            {
                _jsonNode[SessionJsonDef.RemoteUSB] = value;
            }
        }

        public string? UsbOp
        {
            get { return _jsonNode?[SessionJsonDef.UsbOp]?.GetValue<string>(); }
            set
            {
                _jsonNode[SessionJsonDef.UsbOp] = value;
            }
        }

        public string? PpConfig
        {
            get { return _jsonNode?[SessionJsonDef.PpConfig]?.GetValue<string>(); }
            set
            {
                _jsonNode[SessionJsonDef.PpConfig] = value;
            }
        }

        public string? EncoderProfile
        {
            get { return _jsonNode?[SessionJsonDef.EncoderProfile]?.GetValue<string>(); }
            set
            {
                _jsonNode[SessionJsonDef.EncoderProfile] = value;
            }
        }

        public string? SessionPermission
        {
            get { return _jsonNode?[SessionJsonDef.SessionPermission]?.GetValue<string>(); }
            set
            {
                _jsonNode[SessionJsonDef.SessionPermission] = value;
            }
        }

        public string? FeatureOp
        {
            get { return _jsonNode?[SessionJsonDef.FeatureOp]?.GetValue<string>(); }
            set
            {
                _jsonNode[SessionJsonDef.FeatureOp] = value;
            }
        }

        public string? SessionNotification
        {
            get { return _jsonNode?[SessionJsonDef.SessionNotification]?.GetValue<string>(); }
            set
            {
                _jsonNode[SessionJsonDef.SessionNotification] = value;
            }
        }

        public string? FeatureVersion
        {
            get { return _jsonNode?[SessionJsonDef.FeatureVersion]?.GetValue<string>(); }
            set
            {
                _jsonNode[SessionJsonDef.FeatureVersion] = value;
            }
        }

        public string? Version
        {
            get { return _jsonNode?[SessionJsonDef.Version]?.GetValue<string>(); }
            set
            {
                _jsonNode[SessionJsonDef.Version] = value;
            }
        }

        public string? LanguageCode
        {
            get { return _jsonNode?[SessionJsonDef.LanguageCode]?.GetValue<string>(); }
            set
            {
                _jsonNode[SessionJsonDef.LanguageCode] = value;
            }
        }

        public string? DeviceName
        {
            // Passes "" as the fallback to the base helper, unlike the plain properties, which
            // give null.
            get { return GetStringValue(_jsonNode?[SessionJsonDef.DeviceName], ""); }
            set
            {
                _jsonNode[SessionJsonDef.DeviceName] = value;
            }
        }

        public int? DeviceType
        {
            // Passes 5 as the fallback and casts the long to int, so the getter never yields null.
            // In the default unchecked context, a value above int.MaxValue wraps: 4294967301
            // becomes 5.
            get { return (int)GetInt64Value(_jsonNode?[SessionJsonDef.DeviceType], 5L); }
            set
            {
                _jsonNode[SessionJsonDef.DeviceType] = value;
            }
        }

        public string? SkipOSC
        {
            // Passes "0" as the fallback, so the getter gives "0" rather than null when the key is
            // missing.
            get { return GetStringValue(_jsonNode?[SessionJsonDef.SkipOSC], "0"); }
            set
            {
                _jsonNode[SessionJsonDef.SkipOSC] = value;
            }
        }

        /// <summary>
        /// This list is not stored in the node; it reaches the output only through the ToJsonString
        /// override.
        /// </summary>
        public DisplayDataList Displays { get; set; }

        public int? CmdBufX
        {
            // Like the other int properties, this needs a JSON number; a quoted value makes
            // GetValue throw.
            get { return _jsonNode?[SessionJsonDef.CmdBufX]?.GetValue<int>(); }
            set
            {
                _jsonNode[SessionJsonDef.CmdBufX] = value;
            }
        }

        public int? CmdBufY
        {
            get { return _jsonNode?[SessionJsonDef.CmdBufY]?.GetValue<int>(); }
            set
            {
                _jsonNode[SessionJsonDef.CmdBufY] = value;
            }
        }

        public int? CmdType
        {
            get { return _jsonNode?[SessionJsonDef.CmdType]?.GetValue<int>(); }
            set
            {
                _jsonNode[SessionJsonDef.CmdType] = value;
            }
        }

        public int? DPI
        {
            get { return _jsonNode?[SessionJsonDef.Dpi]?.GetValue<int>(); }
            set
            {
                _jsonNode[SessionJsonDef.Dpi] = value;
            }
        }

        public override string ToJsonString()
        {
            // The list is written from Displays below, so any stored "displays" value is dropped first.
            if (Displays != null && Displays.Items.Count > 0)
                (_jsonNode as JsonObject)?.Remove(SessionJsonDef.Displays);
            // The removal above edits the node itself, so the displays key stays gone from
            // _jsonNode after this call returns.
            string result = base.ToJsonString();

            // The list is inserted just before the last closing brace, which closes the root
            // object.
            int pos = result.LastIndexOf('}');
            // With no closing brace, or no list at all, the base text is returned unchanged.
            if (pos < 0 || Displays == null)
                return result;

            string strAdd = "";
            // An empty list adds nothing. Because the removal only ran for a non-empty list, a
            // stored displays key then remains in the output.
            if (Displays.Items.Count > 0)
                strAdd = string.Format(",\"{0}\":{1}", SessionJsonDef.Displays, Displays.ToJsonString());
            // Example: with base text {"uuid":"a"} and one display, the result is
            // {"uuid":"a","displays":[{"id":0}]}.
            result = result.Insert(pos, strAdd);

            return result;
        }
    }

    /// <summary>
    /// One display entry: id, primary flag under "main", position, and size; width and height are
    /// read as long.
    /// </summary>
    public class DisplayData : JsonInfoExt
    {
        public DisplayData(string jstr) : base(jstr) { }

        public int? ID
        {
            get { return _jsonNode?[SessionJsonDef.DisplayId]?.GetValue<int>(); }
            set { _jsonNode[SessionJsonDef.DisplayId] = value; }
        }

        public int? IsPrimary
        {
            get { return _jsonNode?[SessionJsonDef.Main]?.GetValue<int>(); }
            set { _jsonNode[SessionJsonDef.Main] = value; }
        }

        public int? X
        {
            get { return _jsonNode?[SessionJsonDef.X]?.GetValue<int>(); }
            set { _jsonNode[SessionJsonDef.X] = value; }
        }

        public int? Y
        {
            get { return _jsonNode?[SessionJsonDef.Y]?.GetValue<int>(); }
            set { _jsonNode[SessionJsonDef.Y] = value; }
        }

        public long? Width
        {
            get { return _jsonNode?[SessionJsonDef.Width]?.GetValue<long>(); }
            set { _jsonNode[SessionJsonDef.Width] = value; }
        }

        public long? Height
        {
            get { return _jsonNode?[SessionJsonDef.Height]?.GetValue<long>(); }
            set { _jsonNode[SessionJsonDef.Height] = value; }
        }

    }

    /// <summary>
    /// Parses a JSON array of displays into DisplayData items and serializes them back from Items.
    /// </summary>
    public class DisplayDataList : JsonInfoExt
    {
        /// <summary>
        /// Public and mutable. ToJsonString reads this list rather than the parsed array, so edits
        /// made here show up in the output.
        /// </summary>
        public List<DisplayData> Items;

        public DisplayDataList(string jstr) : base(jstr)
        {
            this.Items = new List<DisplayData>();
            JsonArray? jArray = null;
            // A root that is not an array, including a missing one, leaves Items empty.
            if (_jsonNode is JsonArray)
            {
                jArray = _jsonNode.AsArray();
            }

            if (jArray != null)
            {
                foreach 
                    (JsonNode? jNode in jArray)
                {
                    // Each element is written back to text and parsed again, so every DisplayData
                    // is built from its own text, not from a node of the list's array.
                    string s = jNode.ToJsonString();
                    DisplayData data = new DisplayData(s);
                    Items.Add(data);
                }
            }
        }

        /// <summary>
        /// Joins each item's JSON with commas inside brackets: no items give "[]", and two items
        /// give "[{...},{...}]".
        /// </summary>
        public override string ToJsonString()
        {
            string str = "[";

            foreach (DisplayData data in Items)
            {
                // A length above 1 means at least one item follows the opening bracket, so a
                // separator is needed.
                if (str.Length > 1)
                    str += ",";
                str += string.Format("{0}", data.ToJsonString());
            }

            str += "]";

            return str;
        }

        /// <summary>
        /// Static helper that turns display entries into rectangles, adding the shifts to X and Y
        /// only.
        /// </summary>
        public static List<System.Drawing.Rectangle> ToRectangleList(List<DisplayData> displayDataList, int shiftX = 0, int shiftY = 0)
        {
            List<System.Drawing.Rectangle> resultList = new List<System.Drawing.Rectangle>();
            // A null list yields an empty result rather than null.
            if (displayDataList != null)
            {
                foreach(DisplayData data in displayDataList)
                {
                    // Each item is rebuilt from its serialized text, and that copy is the one
                    // read.
                    DisplayData displayData = new DisplayData(data.ToJsonString());
                    System.Drawing.Rectangle result = new System.Drawing.Rectangle();

                    // The first item missing x, y, width or height ends the loop, so it and every
                    // entry after it are left out of the result.
                    if (displayData.X == null)
                        break;
                    if (displayData.Y == null)
                        break;
                    if (displayData.Width == null)
                        break;
                    if (displayData.Height == null)
                        break;

                    // Example: x=-1920, y=0, width=1920, height=1080 with shiftX=1920 gives a
                    // rectangle at 0,0 sized 1920 by 1080.
                    result.X = displayData.X.Value + shiftX;
                    result.Y = displayData.Y.Value + shiftY;
                    // Width and height are stored as long and cast to the int that Rectangle
                    // needs.
                    result.Width = (int)displayData.Width.Value;
                    result.Height = (int)displayData.Height.Value;

                    resultList.Add(result);
                }
            }

            return resultList;
        }

    }
}
