/*
 * Provides shared constants and small helpers: frame-rate presets, a resolution list,
 * index-to-text tables for team roles and plans, a relay ping latency accumulator, and a base
 * class whose logging helpers tag each message with the subclass's ModuleName. The tables are
 * static arrays read by position, so reordering an entry changes what every index refers to.
 * QuicRelayPingStatus is fed one tick value per ping reply and keeps a running total, count and
 * minimum from which the average is derived.
 */
using System.Windows;
using System.Windows.Controls;

using solmetix;
using solmetix.Cloud;
using solmetix.Common;
using solmetix.Iris;
using solmetix.Utilities;

using solmetix.Log;

namespace solmetix.Common
{
    public class FpsDefinition
    {
        public const int Low = 8;
        public const int Medium = 15;
        public const int High = 30;
        public const int UltraHigh = 60;
        public const int Optimized = 61;
        public const int Trubo = 240;
    }

    public class ResolutionInfo
    {
        public string ResolutionString = "";
        public long Width;
        public long Height;
        public bool TryFit;
    }

    public class FixedResolutionInfoTable
    {
        /// <summary>
        /// The first six entries carry pixel sizes that match their text; the last four are named
        /// modes that all hold 1024*768 in Width and Height, so Width and Height alone cannot tell
        /// them apart from each other or from the 1024*768 entry.
        /// </summary>
        public static readonly ResolutionInfo[] Table = {
         new ResolutionInfo() {ResolutionString = "800*600", Width = 800, Height = 600, TryFit=false },
         new ResolutionInfo() { ResolutionString = "1024*768", Width = 1024, Height = 768, TryFit = false },
         new ResolutionInfo() { ResolutionString = "1280*800", Width = 1280, Height = 800, TryFit = true },
         new ResolutionInfo() { ResolutionString = "1366*768", Width = 1366, Height = 768, TryFit = true },
         new ResolutionInfo() { ResolutionString = "1600*900", Width = 1600, Height = 900, TryFit = true },
         new ResolutionInfo() { ResolutionString = "1920*1080", Width = 1920, Height = 1080, TryFit = true },

         new ResolutionInfo() { ResolutionString = "Server native resolution", Width = 1024, Height = 768, TryFit = false },
         new ResolutionInfo() { ResolutionString = "Best fit to client screen", Width = 1024, Height = 768, TryFit = true },
         new ResolutionInfo() { ResolutionString = "Use my all monitors", Width = 1024, Height = 768, TryFit = true },
         new ResolutionInfo() { ResolutionString = "Adaptive to Window size", Width = 1024, Height = 768, TryFit = true }
        };
    }

    public class TeamRoleTable
    {
      /// <summary>
      /// There are six slots, and indexes 0, 4 and 5 hold empty strings, so Table[1] gives "owner"
      /// while Table[4] gives "" rather than failing; indexes above 5 throw.
      /// </summary>
      public static readonly string[] Table = { "", "owner", "admin", "member", "" , ""};
    }

    public class StbTeamPlanTable
    {
         /// <summary>
         /// There are fifteen plan names read by position, with "--" at indexes 5, 9 and 11; an
         /// index of 15 or more throws IndexOutOfRangeException.
         /// </summary>
         public static readonly string[] Table = { "Selrono Business Access (Legacy)", "Selrono Business Access (Legacy)", 
            "Selrono Remote Support (Legacy)", "Selrono Remote Support (Legacy)", "Selrono Remote Support (Legacy)",
            "--", "Selrono Business Access Solo", "Selrono Business Access Pro", "Selrono Remote Support Premium", 
            "--", "Selrono Enterprise", "--", "Selrono Business Access Performance", "SOS", "SOS Plus"};
    }

    public class QuicRelayPingStatus
    {
        public ulong RelayPingLatencyTotal { get; private set; }
        public ulong RelayPingCount { get; private set; }
        public ulong RelayPingMin { get; private set; }
        /// <summary>
        /// The average uses integer division, so a total of 25 over 2 samples gives 12; with no
        /// samples it returns 0 instead of dividing by zero.
        /// </summary>
        public ulong RelayPingAvg
        { 
            get
            {
                if (RelayPingCount != 0)
                    return RelayPingLatencyTotal / RelayPingCount;
                else
                    return 0;
            }
        }

        public int RelayPingDropDataCount { get; private set; } = 3;
        public int RelayPingDropped { get; private set; }

        public void HandlePing(uint tick)
        {
            // The first RelayPingDropDataCount calls (3 by default) are only counted as dropped
            // and add no sample.
            if (RelayPingDropped < RelayPingDropDataCount)
            {
                ++RelayPingDropped;
                return;
            }

            uint now = Win32.GetTickCount();

            // A sample whose tick is not earlier than now is discarded, so every kept latency is
            // at least 1 and RelayPingMin can use 0 to mean no sample yet.
            if (now <= tick)
                return;

            // Example: tick 1000 and now 1042 add 42 to the total and raise the count by one.
            var lat = now - tick;

            RelayPingLatencyTotal += lat;
            ++RelayPingCount;
            if (RelayPingMin == 0 || lat < RelayPingMin)
                RelayPingMin = lat;
        }
    }

    public class BaseClass : ILogSource
    {
       public virtual string ModuleName => "BaseClass";

        /// <summary>
        /// Subclasses override ModuleName so that each of these wrappers, including LogKDB which
        /// routes to CLogger.DEBUG_KBD, passes the subclass's own name as the log source.
        /// </summary>
        protected void LogDebug(string fmt, params object[] arg)
        {
            CLogger.LOG_DEBUG(ModuleName, fmt, arg);
        }

        protected void LogInfo(string fmt, params object[] arg)
        {
            CLogger.LOG_INFO(ModuleName, fmt, arg);
        }

        protected void LogWarn(string fmt, params object[] arg)
        {
            CLogger.LOG_WARN(ModuleName, fmt, arg);
        }

        protected void LogError(string fmt, params object[] arg)
        {
            CLogger.LOG_ERR(ModuleName, fmt, arg);
        }

        protected void LogKDB(string fmt, params object[] arg)
        {
            CLogger.DEBUG_KBD(ModuleName, fmt, arg);
        }
    }
}
