using System;
using System.Diagnostics;
using System.Globalization;
using System.Runtime.InteropServices.ComTypes;

namespace solmetix.Utilities
{
    /// <summary>
    /// Conversions between DateTime and the Windows FILETIME (100 ns ticks since 1601, UTC).
    /// </summary>
    public class Time
    {
        public static FILETIME FromDateTime(DateTime time)
        {
            long fileTime = time.ToFileTime();
            FILETIME ft;
            ft.dwLowDateTime = (int)(fileTime & 0xFFFFFFFF);
            ft.dwHighDateTime = (int)(fileTime >> 32);
            return ft;
        }

        /// <summary>
        /// The local time of a FILETIME, the inverse of FromDateTime.
        /// </summary>
        public static DateTime FromFILETIME(FILETIME ft)
        {
            long fileTime = ((long)ft.dwHighDateTime << 32) | (uint)ft.dwLowDateTime;
            return DateTime.FromFileTime(fileTime);
        }

        /// <summary>
        /// A file date as the file lists show it, e.g. "2024/03/05 14:07".
        /// </summary>
        public static string PackDateTimeString(DateTime time)
        {
            return time.ToString("yyyy/MM/dd HH:mm", CultureInfo.InvariantCulture);
        }

        /// <summary>
        /// A time stamp that tells requests apart: milliseconds since the system started.
        /// </summary>
        public static uint GetTimeStamp()
        {
            return (uint)Environment.TickCount;
        }

        /// <summary>
        /// Reads the backend's "yyyy-MM-dd HH:mm:ss" text as UTC; false when it is not such a time.
        /// </summary>
        public static bool FromDateTimeString(string text, out DateTime time)
        {
            return DateTime.TryParseExact(text, "yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture,
                DateTimeStyles.AdjustToUniversal | DateTimeStyles.AssumeUniversal, out time);
        }

        /// <summary>
        /// Milliseconds on a steady clock, for measuring spans.
        /// </summary>
        public static long GetTickCount()
        {
            return Stopwatch.GetTimestamp() * 1000 / Stopwatch.Frequency;
        }
    }
}
