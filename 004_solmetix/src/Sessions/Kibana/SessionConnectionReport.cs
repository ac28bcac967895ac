/*
 * Times three connection sections by recording a start tick and an end tick per section through
 * UpdateConnectTime, then reports each section's duration together with the raw ticks and a result
 * code. A zero tick means unset. Reset zeroes all six ticks and the result code, and the
 * constructor calls it.
 */
using System;

using solmetix.Utilities;

namespace solmetix.Sessions.Kibana
{
    public class SessionConnectionReport : IKibanaReport
    {
        public int ResultCode { get; set; }

        private long[] _timeStart { get; set; } = new long[3];
        private long[] _timeEnd { get; set; } = new long[3];

        public SessionConnectionReport()
        {
            Reset();
        }

        private long CalcDuration(CONNECTION_SECT sect)
        {
            long duration = 0;

            long start = _timeStart[(int)sect];
            long end = _timeEnd[(int)sect];

            // End time is not set (call it now)
            if (start > 0)
            {
                // An end earlier than the start, including an unset end of 0, counts as still
                // running: start 1000, end 0 and a current tick of 1500 give 500.
                if (end < start)
                {
                    end = Time.GetTickCount();
                }
                duration = end - start;
            }
            return duration;
        }

        public void UpdateConnectTime(CONNECTION_SECT sect, bool isEnd = false)
        {
            // Each call overwrites the earlier tick for that section, so only the latest start or
            // end is kept.
            if (isEnd)
            {
                _timeEnd[(int)sect] = Time.GetTickCount();
            }
            else
            {
                _timeStart[(int)sect] = Time.GetTickCount();
            }
        }

        public bool IsConnectTimeValid(CONNECTION_SECT sect, bool isEnd)
        {
            return (isEnd ? _timeEnd[(int)sect] : _timeStart[(int)sect]) > 0;
        }


        public void Reset()
        {
            Array.Clear(_timeStart, 0, _timeStart.Length);

            Array.Clear(_timeEnd, 0, _timeEnd.Length);

            ResultCode = 0;
        }

        public string PackReport(bool dbg = false)
        {
            return
                $"d1={CalcDuration(CONNECTION_SECT.D1)}," +
                $"ts1={_timeStart[0]}," +
                $"te1={_timeEnd[0]}," +
                $"d2={CalcDuration(CONNECTION_SECT.D2)}," +
                $"ts2={_timeStart[1]}," +
                $"te2={_timeEnd[1]}," +
                $"d3={CalcDuration(CONNECTION_SECT.D3)}," +
                $"ts3={_timeStart[2]}," +
                $"te3={_timeEnd[2]}," +
                $"rtc={ResultCode}";
        }
    }
}
