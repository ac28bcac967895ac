/*
 * Holds one interval's connection statistics together with the endpoint's identity, and turns them
 * into a key=value string. Reset(true) clears only the four statistics: duration, ping, frame rate
 * and bandwidth. It keeps the identity fields, so one instance can be refilled interval after
 * interval. Reset(false) clears everything. The non-debug PackReport uses invariant culture and
 * URL-encodes the string fields; the debug form does neither.
 */
using solmetix.Log;

namespace solmetix.Sessions.Kibana
{
    public class HeartbeatReport : IKibanaReport
    {
        public KIBANA_OS SrsPlatform { get; set; } = KIBANA_OS.UNDEFINED;
        public string SrsVersion { get; set; } = string.Empty;
        public string SrsId { get; set; } = string.Empty;
        public string SrsPublicIP { get; set; } = string.Empty;
        public KIBANA_CONNECTION_TYPE ConnectionType { get; set; } = KIBANA_CONNECTION_TYPE.UNDEFINED;
        /// <summary>
        /// The initial 300 lasts only until the first Reset, which sets Duration to 0 in both
        /// modes.
        /// </summary>
        public int Duration { get; set; } = 300;
        public int AveragePing { get; set; } = 0;
        public double AverageFPS { get; set; } = 0;
        public double Bandwidth { get; set; } = 0;
        public string RelayIP { get; set; } = string.Empty;

        public void Reset(bool onlyStatistics = true)
        {
            // reset statistics data.
            Duration = 0;
            AveragePing = 0;
            AverageFPS = 0;
            Bandwidth = 0;

            // The default path returns here, leaving platform, version, ids, connection type and
            // relay untouched.
            if (onlyStatistics == true) return;

            SrsPlatform = KIBANA_OS.UNDEFINED;
            SrsVersion = string.Empty;
            SrsId = string.Empty;
            SrsPublicIP = string.Empty;
            ConnectionType = KIBANA_CONNECTION_TYPE.UNDEFINED;
            RelayIP = string.Empty;
        }

        public string PackReport(bool dbg = false)
        {
            // Frame rate is printed with one decimal and bandwidth with three: 29.97 becomes
            // "30.0", and 1.23456 becomes "1.235". The debug branch formats with the current
            // culture, so its decimal separator follows the machine's settings.
            return (dbg == true) ?
                string.Format("t={0},sp={1},sv={2},sid={3},sip={4},ct={5},d={6},ping={7},fps={8:f1},bw={9:f3},r={10}",
                            (int)KIBANA_REPORT_TYPE.HEARTBEAT_DATA,
                            (int)SrsPlatform,
                            SrsVersion,
                            SrsId,
                            SrsPublicIP,
                            (int)ConnectionType,
                            Duration,
                            AveragePing,
                            AverageFPS,
                            Bandwidth,
                            RelayIP)
                :
                string.Format(System.Globalization.CultureInfo.InvariantCulture,
                            "t={0},sp={1},sv={2},sid={3},sip={4},ct={5},d={6},ping={7},fps={8:f1},bw={9:f3},r={10}",
                            (int)KIBANA_REPORT_TYPE.HEARTBEAT_DATA,
                            (int)SrsPlatform,
                            System.Web.HttpUtility.UrlEncode(SrsVersion),
                            System.Web.HttpUtility.UrlEncode(SrsId),
                            System.Web.HttpUtility.UrlEncode(SrsPublicIP),
                            (int)ConnectionType,
                            Duration,
                            AveragePing,
                            AverageFPS,
                            Bandwidth,
                            System.Web.HttpUtility.UrlEncode(RelayIP));
        }
    }
}
