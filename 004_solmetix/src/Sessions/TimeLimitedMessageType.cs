/*
 * Kinds of time-limited session messages stored in a byte. Unknown is 0, then Init, Warning,
 * bad-ping, weak-Wi-Fi and annotation notices take 1 through 10.
 */
using System;

namespace solmetix.Sessions
{
    [Flags]
    public enum TimeLimitedMessageType : byte
    {
        Unknown = 0,
        Init = 1,
        Warning = 2,
        BadPing = 3,
        WeakWifi = 4,
        AnnoPenOffDueToUnavailable = 5,
        AnnoLaserPointerOffDueToUnavailable = 6,
        AnnoNoSubscriptionForPen = 7,
        AnnoNoSubscriptionForLaserPointer = 8,
        AnnoRecommendSrsUpdateForPen = 9,
        AnnoRecommendSrsUpdateForLaserPointer = 10,
    }
}
