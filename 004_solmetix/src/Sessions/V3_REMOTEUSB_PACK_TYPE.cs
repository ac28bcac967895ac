/*
 * Remote USB packet kinds, numbered 0 (UNKNOWN) through 4 (PING).
 */
namespace solmetix.Sessions
{
    public enum V3_REMOTEUSB_PACK_TYPE
    {
        UNKNOWN = 0,
        HELLO = 1,
        CMD = 2,
        DEVICE_DATA = 3,
        PING = 4
    }
}
