/*
 * Probe and capability bits, though not marked Flags; HAS_EXTENDED with SSL_LAN_ST1 makes 0x05.
 */
namespace solmetix.Iris
{
    public enum IRIS_PROBE
    {
        IRIS_PROBE_HAS_EXTENDED	=	0x00000001,
        IRIS_PROBE_HAS_XDISPLAY_V2	=	0x00000002, // 旧XDISPLAY_CMD
        IRIS_CAPABILITY_SSL_LAN_ST1 = 0x00000004, // LAN 接続時SSLを利用するフラグ
    };
}
