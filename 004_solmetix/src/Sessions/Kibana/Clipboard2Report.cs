/*
 * Collects clipboard-sync statistics for one remote endpoint and turns them into a comma-separated
 * key=value string. Callers fill the public properties directly. Reset puts every field back to
 * its initial value, and the constructor runs it. PackReport writes the same eleven fields in both
 * modes. Only the non-debug form URL-encodes the three string identifiers, which turns any commas
 * or equals signs in them into percent escapes.
 */
using solmetix.Log;

namespace solmetix.Sessions.Kibana
{
    public class Clipboard2Report : IKibanaReport
    {
        public KIBANA_OS SrsPlatform { get; set; } = KIBANA_OS.UNDEFINED;
        public string SrsVersion { get; set; } = string.Empty;
        public string SrsId { get; set; } = string.Empty;
        public string SrsOSVersion { get; set; } = string.Empty;

        public int SyncReqCountLtoR { get; set; } = 0;
        public int SyncReqCountRtoL { get; set; } = 0;
        public double SendTotalDataSize { get; set; } = 0;
        public double RecvTotalDataSize { get; set; } = 0;
        public int HitHardLimitCount { get; set; } = 0;
        public int HitSoftLimitCount { get; set; } = 0;

        /// <summary>
        /// Calls Reset so a new instance starts from the same state as a reset one.
        /// </summary>
        public Clipboard2Report()
        {
            Reset();
        }

        // reset all items by default.
        public void Reset()
        {
            SyncReqCountLtoR = 0;
            SyncReqCountRtoL = 0;
            SendTotalDataSize = 0;
            RecvTotalDataSize = 0;
            HitHardLimitCount = 0;
            HitSoftLimitCount = 0;
            SrsPlatform = KIBANA_OS.UNDEFINED;
            SrsVersion = string.Empty;
            SrsId = string.Empty;
            SrsOSVersion = string.Empty;
        }
        /// <summary>
        /// Numbers use invariant culture in both branches, so the decimal separator is always a
        /// dot. The two totals use two decimals: 1234.5 becomes "1234.50". The debug form copies
        /// SrsId, SrsVersion and SrsOSVersion verbatim; the other form passes them through
        /// UrlEncode. The report type, then the platform as an integer, always lead the fields.
        /// </summary>
        public string PackReport(bool dbg = false)
        {
            return (dbg == true) ?
                string.Format(System.Globalization.CultureInfo.InvariantCulture, "t={0},sp={1},sid={2},sv={3},so={4},csr1={5},csr2={6},tds1={7:f2},tds2={8:f2},hhl={9},hsl={10}",
                            (int)KIBANA_REPORT_TYPE.CLIPBOARD2,
                            (int)SrsPlatform,
                            SrsId,
                            SrsVersion,
                            SrsOSVersion,
                            SyncReqCountLtoR,
                            SyncReqCountRtoL,
                            SendTotalDataSize,
                            RecvTotalDataSize,
                            HitHardLimitCount,
                            HitSoftLimitCount)
                :
                string.Format(System.Globalization.CultureInfo.InvariantCulture, "t={0},sp={1},sid={2},sv={3},so={4},csr1={5},csr2={6},tds1={7:f2},tds2={8:f2},hhl={9},hsl={10}",
                            (int)KIBANA_REPORT_TYPE.CLIPBOARD2,
                            (int)SrsPlatform,
                            System.Web.HttpUtility.UrlEncode(SrsId),
                            System.Web.HttpUtility.UrlEncode(SrsVersion),
                            System.Web.HttpUtility.UrlEncode(SrsOSVersion),
                            SyncReqCountLtoR,
                            SyncReqCountRtoL,
                            SendTotalDataSize,
                            RecvTotalDataSize,
                            HitHardLimitCount,
                            HitSoftLimitCount);
        }
    }
}
