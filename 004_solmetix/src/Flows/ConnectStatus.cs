/*
 * Connection states numbered 0 to 4; Unknown is the zero default.
 */
namespace solmetix.Flows
{
    public enum ConnectStatus
    {
        Unknown = 0,
        Offline,
        Connecting,
        Online,
        Shutdown,
    }


}
