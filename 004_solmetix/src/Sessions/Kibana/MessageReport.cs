/*
 * Holds one message event for a user and flattens it into a single comma-separated key=value line,
 * led by the message report type code, with every enum written as its integer value. The dbg flag
 * picks between two renderings that differ only in the uid field: the debug one writes UserId as
 * is, the other writes what KibanaReportHelper.UtilSha1 returns for it.
 */
using System;

namespace solmetix.Sessions.Kibana
{
    public class MessageReport : IKibanaReport
    {
        public string UserId { get; set; } = string.Empty;
        public UInt64 MessageId { get; set; }
        public KIBANA_MESSAGE_TYPE MessageType { get; set; }
        public Int64 RetrievedTime { get; set; }
        public Int32 ReadFlag { get; set; }
        public Int32 ClickFlag { get; set; }
        public Int32 PageOfMessage { get; set; }
        public MessageKind Kind { get; set; }
        public LaunchEntry Entry { get; set; }
        public Placement Placement { get; set; }

        /// <summary>
        /// PageOfMessage is not a constructor argument, so it stays 0 in the packed pg field unless
        /// it is set afterwards.
        /// </summary>
        public MessageReport(string userId, UInt64 messageId, KIBANA_MESSAGE_TYPE messageType, Int64 retrievedTime, Int32 readFlag, Int32 clickFlag, MessageKind kind, LaunchEntry entry, Placement placement)
        {
            UserId = userId;
            MessageId = messageId;
            MessageType = messageType;
            RetrievedTime = retrievedTime;
            ReadFlag = readFlag;
            ClickFlag = clickFlag;
            Kind = kind;
            Entry = entry;
            Placement = placement;
        }

        public string PackReport(bool dbg = false)
        {
            if (dbg)
            {
                // Example with dbg: user "u1" and message 7 give t=..,uid=u1,mid=7,pg=0,... ending
                // with rf and cf; no field is URL-encoded in either branch.
                return $"t={(int)KIBANA_REPORT_TYPE.MESSAGE_REPORT}," +
                       $"uid={UserId}," +
                       $"mid={MessageId}," +
                       $"pg={PageOfMessage}," +
                       $"mk={(int)Kind}," +
                       $"mt={(int)MessageType}," +
                       $"le={(int)Entry}," +
                       $"pl={(int)Placement}," +
                       $"rt={RetrievedTime}," +
                       $"rf={ReadFlag}," +
                       $"cf={ClickFlag}";
            }
            else
            {
                // Same keys and order as the debug branch; only uid differs, so the raw UserId
                // never appears in this output.
                return $"t={(int)KIBANA_REPORT_TYPE.MESSAGE_REPORT}," +
                       $"uid={KibanaReportHelper.UtilSha1(UserId)}," +
                       $"mid={MessageId}," +
                       $"pg={PageOfMessage}," +
                       $"mk={(int)Kind}," +
                       $"mt={(int)MessageType}," +
                       $"le={(int)Entry}," +
                       $"pl={(int)Placement}," +
                       $"rt={RetrievedTime}," +
                       $"rf={ReadFlag}," +
                       $"cf={ClickFlag}";
            }
        }
    }
}
