/*
 * Server connection kinds numbered 0 to 5, with UNAVAILABLE as 0.
 */
namespace solmetix.Sessions
{
    public enum SRS_CONNECT_TYPE
    {
        UNAVAILABLE = 0,
        LAN_IP,
        LAN_SSL,
        WAN_RELAY,
        LAN_INACTIVE,
        LAN_BOOTING,
    }
}
