/*
 * Request tags, connection kinds, window states and closing types for UI requests, each numbered
 * from 0 in declaration order unless set.
 */
namespace solmetix.Communication
{
    public enum UIReqTag
    {
        UIOps,
        Control,
        TabWinEvent,
        Log,
        Relay,
        JSON,
    };

    public enum V4_CONN_TYPE
    {
        None = 0,
        CLIPBOARD_V1,
        CLIPBOARD_V2,
        REMOTEUSB,
    };

    public enum WinState
    {
        /// <summary>
        /// Implicit values run from BringToFront (0) to MinimizeAndInvisible (10). Minimized is an
        /// alias of Minimize (1), so the two compare equal.
        /// </summary>
        BringToFront,
        Minimize,
        RestoreToNormal,
        Maximize,

        Activated,
        Deactivated,
        Selected,
        UnSelected,

        TabHwndChanged,

        LocationChanged,
        MinimizeAndInvisible,

        // The other version's name for Minimize.
        Minimized = Minimize,
    };

    public enum UIClosingType
    {
        ByTab = 0,
        ByWindow = 1,
    };
}
