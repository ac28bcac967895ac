namespace solmetix.Sessions.Kibana
{
    /// <summary>
    /// The record type sent first in each report ("t=..."). The numbers can't be read from the
    /// tree; they are numbered plainly after their names.
    /// </summary>
    public enum KIBANA_REPORT_TYPE
    {
        UNDEFINED = 0,
        PERFORMANCE_REPORT = 1,
        SATISFACTION_TRACKING_REPORT = 2,
        FEATURE = 3,
        HEARTBEAT_DATA = 4,
        CLIPBOARD2 = 5,
        SRSUPGRADE = 6,
        MESSAGE_REPORT = 7,
        QUALITY_INDICATOR_REPORT = 8,
        REMOTE_USB_REPORT = 9,
        SESSION_STUN_REPORT = 10,
        SESSION_RECORDING_REPORT = 11,
    }

    /// <summary>
    /// Which side of the session a report comes from ("sk=").
    /// </summary>
    public enum KIBANA_SESSION_SIDE
    {
        UNDEFINED = 0,
        SRC = 1,
        SRS = 2,
    }

    /// <summary>
    /// The header that starts every packed report: who sends it (endpoint, OEM, team) and for
    /// which session. Outside debug mode the endpoint id is sent only as a hash, as MessageReport
    /// does with the user id.
    /// </summary>
    public class CommonHeader : IKibanaReport
    {
        public string EndpointVersion { get; set; } = string.Empty;
        public KIBANA_ENDPOINT_TYPE EndpointType { get; set; } = KIBANA_ENDPOINT_TYPE.STB;
        public string EndpointID { get; set; } = string.Empty;
        public string OEM { get; set; } = string.Empty;
        public int TeamId { get; set; }
        public int TeamType { get; set; } = (int)KIBANA_TEAM_TYPE.UNDEFINED;
        public ComputerListVersion ListVersion { get; set; }
        public ulong SessionID { get; set; }

        public string PackReport(bool dbg = false)
        {
            return $"ev={EndpointVersion}," +
                   $"et={(int)EndpointType}," +
                   $"eid={(dbg ? EndpointID : KibanaReportHelper.UtilSha1(EndpointID))}," +
                   $"oem={OEM}," +
                   $"tid={TeamId}," +
                   $"tt={TeamType}," +
                   $"lv={(int)ListVersion}," +
                   $"sid={SessionID}";
        }
    }
}
