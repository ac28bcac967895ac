namespace solmetix.Common
{
    /// <summary>
    /// The backend's "srs_type" of a server. SSH is 7 (DashboardTask.CloudAndSessions.cs); the other numbers can't be
    /// read from the callers and are numbered plainly.
    /// </summary>
    public enum BackendSrsType
    {
        SPID = 0,
        CSRS = 1,
        RDP = 2,
        RDS = 3,
        VNC = 4,
        SOS = 5,
        Meeting = 6,
        SSH = 7,
        CloudGateway = 8,
        CloudGatewayX64 = 9,
        Intermediate = 10,
        // The callers' name for an SOS session on a Mac; its number is not in the tree.
        MacSOS,
    }

    /// <summary>
    /// The other version's names for the backend's server types.
    /// </summary>
    public static class CommonDefinitions
    {
        public static class SrsType
        {
            public const int MacSOS = (int)BackendSrsType.MacSOS;
        }
    }
}
