using System.Collections.Generic;
using System.Linq;
using System.Text.Json.Nodes;
using solmetix.Utilities;

namespace solmetix.Sessions.Info
{
    // Session information the streamer sends as JSON on the data channel (SessionCtrl keeps the
    // latest of each and hands out copies). The streamer's key names are not in the tree: the keys
    // below are this build's, one per member its readers use.

    /// <summary>
    /// The streamer's own settings: frame rate and its cap, audio, blank screen, input lock, and
    /// how it captures and encodes.
    /// </summary>
    public partial class SrsSetting : JsonInfoExt
    {
        public SrsSetting(string jstr) : base(jstr) { }

        public int? FPS { get { return _jsonNode?["fps"]?.GetValue<int>(); } set { _jsonNode["fps"] = value; } }
        public int? MaxFPS { get { return _jsonNode?["max_fps"]?.GetValue<int>(); } }
        public int? MaxAudio { get { return _jsonNode?["max_audio"]?.GetValue<int>(); } }
        public int? AudioOutput { get { return _jsonNode?["audio_output"]?.GetValue<int>(); } }
        public int? Annotation { get { return _jsonNode?["annotation"]?.GetValue<int>(); } }
        public int? BlankScreen { get { return _jsonNode?["blank_screen"]?.GetValue<int>(); } }
        public int? CanEnableBlankScreen { get { return _jsonNode?["can_enable_blank_screen"]?.GetValue<int>(); } }
        public int? PrefBlankScreen { get { return _jsonNode?["pref_blank_screen"]?.GetValue<int>(); } }
        public bool? LockInput { get { return _jsonNode?["lock_input"]?.GetValue<bool>(); } }
        public int? EncoderProfile { get { return _jsonNode?["encoder_profile"]?.GetValue<int>(); } }
        public string Captor { get { return _jsonNode?["captor"]?.GetValue<string>(); } }
        public string HwAcceleration { get { return _jsonNode?["hw_acceleration"]?.GetValue<string>(); } }
    }

    /// <summary>
    /// The streamer's monitors, the one shown, and the monitor layouts of the tabbed multi-monitor
    /// mode (TMM).
    /// </summary>
    public partial class MultiMonitorInfo : JsonInfoExt
    {
        /// <summary>
        /// Display ids that stand for no monitor or for a layout of all of them: a tab's DisplayId
        /// starts at 0xFFFFFFF0 (no display yet), and all monitors are 0xFFFFFFFF in one window and
        /// 0xFFFFFFFE in their own windows (iSrsConst's RDP modes).
        /// </summary>
        public enum Reserved : uint
        {
            ALL_MONITOR_CONFINED_TO_ONE_WINDOW = 0xFFFFFFFF,
            ALL_MONITOR_WINDOWS = 0xFFFFFFFE,
            NONE_DID = 0xFFFFFFF0,
        }

        /// <summary>
        /// Index of the RDP pass-through permission among the aggregate session permissions; not in
        /// the tree (this build takes the first unused index).
        /// </summary>
        public const uint SUPPORT_RDP_THRU_PASS = 23;

        public class MonitorInfo
        {
            /// <summary>
            /// Null when the streamer's entry gives no id.
            /// </summary>
            public uint? ID { get; set; }
            public string Name { get; set; }
            public bool Active { get; set; }
        }

        public MultiMonitorInfo(string jstr) : base(jstr)
        {
            foreach (JsonNode node in _jsonNode?["monitors"]?.AsArray() ?? new JsonArray())
            {
                Monitors.Add(new MonitorInfo
                {
                    ID = node?["id"]?.GetValue<uint>(),
                    Name = node?["name"]?.GetValue<string>() ?? "",
                    Active = node?["active"]?.GetValue<bool>() ?? false,
                });
            }
        }

        public List<MonitorInfo> Monitors { get; } = new List<MonitorInfo>();
        public uint ActiveID { get { return _jsonNode?["active_id"]?.GetValue<uint>() ?? (uint)Reserved.NONE_DID; } }
        public uint PrimaryID { get { return _jsonNode?["primary_id"]?.GetValue<uint>() ?? (uint)Reserved.NONE_DID; } }

        /// <summary>
        /// Position of the active monitor in Monitors, -1 when none is.
        /// </summary>
        public int ActiveIndex { get { return Monitors.FindIndex(m => m.ID == ActiveID); } }

        /// <summary>
        /// The display ids of the TMM layouts; false when the streamer offers none.
        /// </summary>
        public bool GetTMMModeList(out List<uint> list)
        {
            list = (_jsonNode?["tmm_list"]?.AsArray() ?? new JsonArray()).Select(n => n.GetValue<uint>()).ToList();
            return list.Count > 0;
        }

        /// <summary>
        /// The tab (UI index) that shows a display: its position in Monitors, the first tab for an id
        /// not listed.
        /// </summary>
        public int GetUIIdxByDisplayId(uint displayId)
        {
            return System.Math.Max(0, Monitors.FindIndex(m => m.ID == displayId));
        }
    }

    /// <summary>
    /// The Windows sessions of the streamer's computer (console and RDP), one of them shown.
    /// </summary>
    public partial class TerminalSessionList : JsonInfoExt
    {
        public class TerminalSession
        {
            public uint ID { get; set; }
            public string Name { get; set; }
            public string DisplayName { get; set; }
            public bool Checked { get; set; }
            public bool Console { get; set; }
        }

        public TerminalSessionList(string jstr) : base(jstr)
        {
            foreach (JsonNode node in _jsonNode?["sessions"]?.AsArray() ?? new JsonArray())
            {
                TerminalSessions.Add(new TerminalSession
                {
                    ID = node?["id"]?.GetValue<uint>() ?? 0,
                    Name = node?["name"]?.GetValue<string>() ?? "",
                    DisplayName = node?["display_name"]?.GetValue<string>() ?? "",
                    Checked = node?["checked"]?.GetValue<bool>() ?? false,
                    Console = node?["console"]?.GetValue<bool>() ?? false,
                });
            }
        }

        public List<TerminalSession> TerminalSessions { get; } = new List<TerminalSession>();
    }
}
