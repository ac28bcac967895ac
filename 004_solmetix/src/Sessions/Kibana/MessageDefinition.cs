/*
 * Enums for connection sections, message actions, questionnaire numbers and types, message
 * placement and kind, launch entry, trigger source and a team-type factor.
 */
using System;

namespace solmetix.Sessions.Kibana
{
    public enum CONNECTION_SECT
    {
        D1 = 0,
        D2 = 1,
        D3 = 2,
        /// <summary>
        /// MAX is 3, the count of D1 to D3.
        /// </summary>
        MAX = 3,
    }

    public enum ActionType
    {
        Unknown = 0,
        Notify = 1,
        Update = 2
    }

    public enum QuestionNo
    {
        None = 0,
        Rating = 1,
        Comment = 2,
        VideoQuality = 3,
        OtherRemoteDesktopTools = 4,
        BackToV3 = 5, // <5.8.2
    }

    public enum QuestionType
    {
        Undefined = 0,
        SingleChoice = 1,
        MultipleChoice = 2,
        String = 3,
    }

    [Flags]
    public enum Placement
    {
        Inbox = 0x00001,
        ComputerList = 0x00002,
        ServiceDesk = 0x00004,
        /// <summary>
        /// These two are not single bits. 0x20000 - 1 is 0x1FFFF and 0x40000 - 1 is 0x3FFFF, so
        /// each also contains Inbox, ComputerList and ServiceDesk.
        /// </summary>
        UnattendedRemoteSession = 0x20000 - 1,
        AttendedRemoteSession = 0x40000 - 1
    }

    public enum MessageKind
    {
        Standard = 0,
        Popup = 1,
        Banner = 2,
        FullPage = 3
    }

    public enum LaunchEntry
    {
        Src = 1,
        Pcp = 2
    }

    public enum TriggerSource
    {
        Unknown = 0,

        SRC = 1,
        SRS = 2,
        PCP = 3,
        Installer = 4,

        ACP = 5,
        InSessionPopup = 6,
    }

    public enum TEAM_TYPE_FACTOR
    {
        NORMAL = 0,
        SOS = 100,
    }
}
