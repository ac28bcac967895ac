/*
 * Enumerations used by notification handling: category, cooldown type and timespan, kind, link
 * style, placement, read state and severity, most of them stored as 16-bit integers.
 */
using System;
using System.Text.Json;
using solmetix.PageControls;

namespace solmetix.Notifications
{
    /// <summary>
    /// Each nonzero value is a distinct power of two, so several categories fit in one Int16 as a
    /// bitwise OR.
    /// </summary>
    public enum NotificationCategory : System.Int16
    {
        None = 0,
        SystemMaintenance = 1,
        Announcement = 2,
        News = 4,
        Promotion = 8,
        SecurityAlert = 16,
    }

    public enum NotificationCooldownType : System.Int16
    {
        /// <summary>
        /// Min refers forward to Banner, so it equals 0; Max is one past Popup, so the range from
        /// Min to Max minus one covers both types.
        /// </summary>
        Min = Banner,
        Banner = 0,
        Popup = 1,
        Max = 2
    };

    public enum NotificationCooldownTimespan
    {
        Default = 86400000
    };

    public enum NotificationKind : System.Int16
    {
        Undefined = 0,
        ScheduledNotification = 1,
        InstantMessage = 2,
        EventTriggeredMessage = 3,
        PopupMessage = 4,
        Banner = 5,
        Max = 6
    }

    public enum NotificationLinkStyle : System.Int16
    {
        Text = 0,
        Button = 1
    }

    public enum NotificationPlacement
    {
        Undefined = 0,
        Inbox = 1,
        ComputerList = 2,
        ServiceDesk = 4,
        /// <summary>
        /// These are 1 &lt;&lt; 16 and 1 &lt;&lt; 17, bits far above the lower placements.
        /// </summary>
        UnattendedRemoteSession = 65536,
        AttendedRemoteSession = 131072,
    }

    public enum NotificationReadFlag : System.Int16
    {
        Unread = 0,
        MarkAsRead = 1,
        Read = 2
    }

    public enum NotificationSeverity : System.Int16
    {
        Undefined = 0,
        Lowest = 1,
        Low = 2,
        Normal = 3,
        High = 4,
        Highest = 5,
    }
}
