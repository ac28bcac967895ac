namespace solmetix.Common
{
    /// <summary>
    /// The backend's "srs_type" of a server. SSH is 7 (DashboardTask.6); the other numbers can't be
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
    }
}
