namespace solmetix.Cloud
{
    // Flag and type values of the cloud API replies that ApiServerInfo and StreamerInfo test. The
    // numbers can't be read from the callers; they are numbered plainly after their names.

    /// <summary>
    /// Bits of ApiServerInfo.SessionNotification.OutputUInt.
    /// </summary>
    public enum SessionnNotificationUInt : uint
    {
        TEAM_PLAN = 0x1,
        CLOSEABLE = 0x2,
        CAMERA = 0x4,
        MIC = 0x8,
    }

    /// <summary>
    /// Bits of the notification "mode" string.
    /// </summary>
    public enum Preference_CC_Mode
    {
        CC_MODE_CAMERA = 0x1,
        CC_MODE_MIC = 0x2,
    }

    /// <summary>
    /// Server types that are reached through a relay service rather than a streamer.
    /// </summary>
    public enum ServerRelayServiceType
    {
        SERVER_RELAY_SERVICE_TYPE_RDP = 1,
        SERVER_RELAY_SERVICE_TYPE_PASSTHROUGH_VPN = 2,
    }

    /// <summary>
    /// Bit indexes of the server's capability hex.
    /// </summary>
    public enum CloudCapabilityFlag
    {
        CAP_CAC2_PERM_NO_SCRNSHOT_SCRNCAP_SPICE = 0,
    }

    /// <summary>
    /// Bit indexes of the aggregate session permission.
    /// </summary>
    public enum CC_Access
    {
        P_OSC = 0,
    }

    /// <summary>
    /// Bits of the server's password requirement (ExtraInfo.IsReqPwd).
    /// </summary>
    public enum Preference_PWD_REQ : uint
    {
        PWD_REQ_GRPPOLICY = 0x1,
    }
}
