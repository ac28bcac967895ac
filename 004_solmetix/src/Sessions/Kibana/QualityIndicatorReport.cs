/*
 * Packs a quality-indicator event (platform, Srs identity strings, average ping, Wi-Fi signal, the
 * warning-bar close reason, relay host, session id and connection type) into one comma-separated
 * key=value line headed by its report type code. In the non-debug rendering the free-text fields
 * are URL-encoded so that embedded commas cannot break the field list; enums go out as integers.
 */
using System;
using System.Web;

namespace solmetix.Sessions.Kibana
{
    public class QualityIndicatorReport : IKibanaReport
    {
        public KIBANA_OS SrsPlatform { get; set; }

        public string SrsId { get; set; } = string.Empty;
        public string SrsPublicIP { get; set; } = string.Empty;
        public string SrsVersion { get; set; } = string.Empty;
        public UInt32 PingAvg { get; set; }
        public Int32 WifiSignal { get; set; }
        public KIBANA_QUALITY_INDICATOR_WARNINGBAR_CLOSE_REASON WarningBarAction { get; set; }
        
        private string _relayHost = string.Empty;
        public string RelayHost { 
            get => _relayHost; 
            // Stores what ParseFQDNToIPAddress returns for the value, so the r field carries that
            // result and not the string that was assigned.
            set => _relayHost = solmetix.Utilities.StringOperation.ParseFQDNToIPAddress(value); 
        }

        public UInt64 SessionId { get; set; }
        public KIBANA_CONNECTION_TYPE ConnectionType { get; set; }

        public string PackReport(bool dbg = false)
        {
            if (dbg)
            {
                return $"t={(int)KIBANA_REPORT_TYPE.QUALITY_INDICATOR_REPORT}," +
                    $"sp={(int)SrsPlatform}," +
                    $"sid={SrsId},sip={SrsPublicIP},sv={SrsVersion}," +
                    $"pi={PingAvg}," +
                    $"wf={WifiSignal}," +
                    $"wb={(int)WarningBarAction}," +
                    $"r={RelayHost}," +
                    $"ssi={SessionId}," +
                    $"ct={(int)ConnectionType}";
            }
            else
            {
                // Same keys and order as the debug branch; PingAvg, WifiSignal and SessionId are
                // numeric and are written unencoded.
                return $"t={(int)KIBANA_REPORT_TYPE.QUALITY_INDICATOR_REPORT}," +
                    $"sp={(int)SrsPlatform}," +
                    $"sid={HttpUtility.UrlEncode(SrsId)},sip={HttpUtility.UrlEncode(SrsPublicIP)},sv={HttpUtility.UrlEncode(SrsVersion)}," +
                    $"pi={PingAvg}," +
                    $"wf={WifiSignal}," +
                    $"wb={(int)WarningBarAction}," +
                    $"r={HttpUtility.UrlEncode(RelayHost)}," +
                    $"ssi={SessionId}," +
                    $"ct={(int)ConnectionType}";
            }
        }
    }
}
