/*
 * Gathers the outcome of a connection attempt (Srs type, platform and identity, NAT types on both
 * sides, connect and round-trip timings, result and disconnect codes, and the QUIC and relay
 * server addresses) and packs it into a key=value line under the STUN report type code. The report
 * string is built step by step, each step adding one pair and its trailing comma. dbg chooses raw
 * strings; otherwise the five free-text fields are URL-encoded.
 */
using System.Web;

namespace solmetix.Sessions.Kibana
{
    public class SessionStunReport : IKibanaReport
    {
        public KIBANA_SRS_TYPE SrsType { get; set; }
        public KIBANA_OS SrsPlatform { get; set; }
        public KIBANA_CONNECTION_TYPE ConnectionType { get; set; }
        public KIBANA_STUN_NAT_TYPE SrcNatType { get; set; }
        public KIBANA_STUN_NAT_TYPE SrsNatType { get; set; }
        public long PeerConnTime { get; set; }
        public long UdpRttAvg { get; set; }
        public long UdpRttMin { get; set; }
        public long TcpRttAvg { get; set; }
        public long TcpRttMin { get; set; }
        public long ServerConnTime { get; set; }
        public long PeerRecvConnInfoTime { get; set; }
        public int ResultCode { get; set; }
        public int DisconnectCode { get; set; }
        public string SrsID { get; set; } = string.Empty;
        public string SrsPublicIP { get; set; } = string.Empty;
        public string SrsVersion { get; set; } = string.Empty;
        public string QuicServerAddr { get; set; } = string.Empty;
        public string RelayServerAddr { get; set; } = string.Empty;
        public long RelayEstablishTime { get; set; }

        public string PackReport(bool dbg = false)
        {
            string report = "";

            report += $"t={(int)KIBANA_REPORT_TYPE.SESSION_STUN_REPORT},";
            report += $"st={(int)SrsType},";
            report += $"sp={(int)SrsPlatform},";
            // The identity strings follow the type fields, and the encoding chosen here decides
            // whether a comma inside SrsID would split the line.
            if (dbg)
            {
                report += "sid=" + SrsID + ",";
                report += "sip=" + SrsPublicIP + ",";
                report += "sv=" + SrsVersion + ",";
            }
            else
            {
                report += "sid=" + System.Web.HttpUtility.UrlEncode(SrsID) + ",";
                report += "sip=" + System.Web.HttpUtility.UrlEncode(SrsPublicIP) + ",";
                report += "sv=" + System.Web.HttpUtility.UrlEncode(SrsVersion) + ",";
            }
            report += "tv=2.0,";
            report += $"ct={(int)ConnectionType},";
            report += $"n1={(int)SrcNatType},";
            report += $"n2={(int)SrsNatType},";
            // Timings are numbered t0 to t7 in output order, and t0 is RelayEstablishTime even
            // though that property is declared last; the values are written unscaled.
            report += $"t0={RelayEstablishTime},";
            report += $"t1={PeerConnTime},";
            report += $"t2={UdpRttAvg},";
            report += $"t3={UdpRttMin},";
            report += $"t4={TcpRttAvg},";
            report += $"t5={TcpRttMin},";
            report += $"t6={ServerConnTime},";
            report += $"t7={PeerRecvConnInfoTime},";
            report += $"ec={ResultCode},";
            report += $"dc={DisconnectCode},";
            if (dbg)
            {
                report += "qip=" + QuicServerAddr + ",";
                // The last pair has no trailing comma, so the string ends on the relay address, or
                // on r= when it is empty.
                report += "r=" + RelayServerAddr;
            }
            else
            {
                report += "qip=" + System.Web.HttpUtility.UrlEncode(QuicServerAddr) + ",";
                report += "r=" + System.Web.HttpUtility.UrlEncode(RelayServerAddr);
            }

            return report;
        }
    }
}
