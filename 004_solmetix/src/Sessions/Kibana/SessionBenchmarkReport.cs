/*
 * Packs session-level benchmark averages, duration, result code, session id and cross-firewall
 * kind into a comma-separated key=value string with no report type code; dbg is ignored because
 * every field is numeric.
 */
using System;

namespace solmetix.Sessions.Kibana
{
    public class SessionBenchmarkReport : IKibanaReport
    {
        public double FPS { get; set; }
        public double RTT { get; set; }
        public double PING { get; set; }
        public double Bandwidth { get; set; }
        public long Duration { get; set; }
        public int ResultCode { get; set; }
        public UInt64 SessionId { get; set; }
        public KIBANA_CROSS_FIREWALL CrossFirewall { get; set; }

        public string PackReport(bool dbg = false)
        {
            return
                FormattableString.Invariant($"fps={FPS:0.00},") +
                FormattableString.Invariant($"rt={RTT:0.00},") +
                FormattableString.Invariant($"ping={PING:0.00},") +
                FormattableString.Invariant($"bw={Bandwidth:0.00},") +
                $"d={Duration}," +
                $"rtc={ResultCode}," +
                $"ssi={SessionId}," +
                $"xf={(int)CrossFirewall}";
        }
    }
}
