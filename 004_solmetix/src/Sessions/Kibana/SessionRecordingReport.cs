/*
 * Packs one recording result (Srs platform plus codec, result code, resolution and monitor index
 * from a Param) into a key=value line under the session recording report type code, always tagged
 * with the SRC session side.
 */
using System;

namespace solmetix.Sessions.Kibana
{
    public class SessionRecordingReport : IKibanaReport
    {
        public class Param
        {
            public int VideoCodec { get; set; }
            public int ResultCode { get; set; }
            public int ResolutionW { get; set; }
            public int ResolutionH { get; set; }
            public UInt32 MonitorIndex { get; set; }
        }

        public KIBANA_OS SrsPlatform { get; set; }
        private Param _param = new Param();

        public SessionRecordingReport(KIBANA_OS srsPlatform, Param param)
        {
            SrsPlatform = srsPlatform;
            // Replaces the default Param; passing null makes PackReport throw
            // NullReferenceException.
            _param = param;
        }

        public string PackReport(bool dbg = false)
        {
            // mm, tf and tt are fixed zeros; sid carries VideoCodec and ft carries MonitorIndex.
            return $"t={(int)KIBANA_REPORT_TYPE.SESSION_RECORDING_REPORT}," +
                $"sk={(int)KIBANA_SESSION_SIDE.SRC}," +
                $"sid={_param.VideoCodec}," +
                $"sp={(int)SrsPlatform}," +
                "mm=0," +
                $"ec={_param.ResultCode}," +
                $"w={_param.ResolutionW}," +
                $"h={_param.ResolutionH}," +
                "tf=0,tt=0," +
                $"ft={_param.MonitorIndex}";
        }
    }
}
