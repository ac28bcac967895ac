namespace solmetix.Sessions
{
    public enum TCP_CONN_TYPE : uint
    {
        UNKNOWN = 0,
        SRCV4_CB2 = 100,//video,audio
        SRCV4_CB1 = 101,//cmd,data
        SRCV4_REMOTEUSB = 102,
    }

    public enum TCP_TAG //it used same as TLV_TYPE of java
    {
        CMD = 0,
        PING = 1,
        DATA = 2,
    }

    /// <summary>
    /// Backed by byte, so values must stay within 0 to 255. HELLO through PING share their numbers
    /// with V3_REMOTEUSB_PACK_TYPE.
    /// </summary>
    public enum TCP_PACKET_TYPE : byte
    {
        TCP_PACKET_TYPE_UNKNOWN = 0,
        TCP_PACKET_TYPE_HELLO = 1,
        TCP_PACKET_TYPE_CMD = 2,

        TCP_PACKET_TYPE_DEVICE = 3,
        TCP_PACKET_TYPE_PING = 4,
        TCP_PACKET_TYPE_DATA = 5,
        TCP_PACKET_TYPE_V1_DATA = 6,
        /// <summary>
        /// The other version's names for the clipboard's data packet.
        /// </summary>
        TPK_CP2_REQUEST = TCP_PACKET_TYPE_DATA,
        PACKET_TYPE_CB2 = TCP_PACKET_TYPE_DATA
    }
}
