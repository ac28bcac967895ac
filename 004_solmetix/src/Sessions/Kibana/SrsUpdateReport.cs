/*
 * Turns an SRS upgrade event into a short key=value string. Type, action and trigger are always
 * written. An err field is appended only for the Failure, DpNotFound and Offline reason codes, so
 * the default NullData adds none. SrsPlatform is not part of the output.
 */
using System;

namespace solmetix.Sessions.Kibana
{
    public class SrsUpdateReport : IKibanaReport
    {
        public KIBANA_OS SrsPlatform { get; set; }

        public ActionType Action { get; set; } = ActionType.Notify;
        public TriggerSource TriggeredBy { get; set; } = TriggerSource.SRC;
        public Cloud.SrsUpgradeReasonCode Error { get; set; } = Cloud.SrsUpgradeReasonCode.NullData;


        public string PackReport(bool dbg = false)
        {
            string report = string.Format("t={0},at={1},tb={2}", (int)KIBANA_REPORT_TYPE.SRSUPGRADE, (int)Action, (int)TriggeredBy);

            if (Error == Cloud.SrsUpgradeReasonCode.Failure || Error == Cloud.SrsUpgradeReasonCode.DpNotFound || Error == Cloud.SrsUpgradeReasonCode.Offline)
                report += string.Format(",err={0}", (int)Error);
            return report;
        }
    }

}
