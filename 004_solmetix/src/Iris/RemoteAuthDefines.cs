namespace solmetix.Iris
{
    /// <summary>
    /// Feature bits of LITE_AUTH_JSON_ACK.serv_feat (tested with IsFeatureOptionOn). The bits are
    /// the host's and not in the tree: one bit each, in the order SessionCtrl reads them.
    /// </summary>
    [System.Flags]
    public enum RemoteAuthAckFeatureOption : uint
    {
        SUPPORT_AV_SYNC = 0x1,
        SUPPORT_DYNAMIC_RESOLUTION = 0x2,
        SUPPORT_CLIPBOARD_SYNC = 0x4,
        SUPPORT_CHAT = 0x8,
        NEED_PERMISTION_EXT = 0x10,
        SUPPORT_FILE_TRANSFER_V2 = 0x20,
        SUPPORT_REMOTE_PRINT = 0x40,
        SUPPORT_FILE = 0x80,
        SUPPORT_VOICE_CALL = 0x100,
    }

    /// <summary>
    /// The kind of device a client announces in LITE_AUTH_JSON.dev_id (a field the host keeps for
    /// later use); the number is not in the tree.
    /// </summary>
    public enum DeviceType : ushort
    {
        Desktop,
    }
}
