namespace solmetix.Cloud
{
    /// <summary>
    /// The "os" value of a server in the cloud API replies (ApiServerInfo.OS).
    /// </summary>
    public enum OsType
    {
        UNDEFINED = 0,
        WINDOWS,
        MAC,
        LINUX,
        IOS,
        ANDROID,
        CHROME,
        BLACKBERRY,
    }
}
