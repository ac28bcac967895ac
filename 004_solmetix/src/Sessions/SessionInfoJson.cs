using solmetix.Utilities;

namespace solmetix.Sessions.Info
{
    // Session information the streamer sends as JSON on the data channel (SessionCtrl keeps the
    // latest of each and hands out copies). The members its readers use come with them.

    public partial class SrsSetting : JsonInfoExt
    {
        public SrsSetting(string jstr) : base(jstr) { }

        public int? FPS { get { return _jsonNode?["fps"]?.GetValue<int>(); } set { _jsonNode["fps"] = value; } }
    }

    public partial class MultiMonitorInfo : JsonInfoExt
    {
        public MultiMonitorInfo(string jstr) : base(jstr) { }
    }

    public partial class TerminalSessionList : JsonInfoExt
    {
        public TerminalSessionList(string jstr) : base(jstr) { }
    }
}
