namespace solmetix.Cloud
{
    /// <summary>
    /// Service (session) categories of the cloud API, sent as "category" and kept as the session
    /// category. The shortcut token is 33 (CloudCtrl.ConvertSTypeToServerID); the other numbers
    /// can't be read from the callers and are numbered plainly.
    /// </summary>
    public enum ServiceCategoryDefines : uint
    {
        SERVICE_ID_NONE = 0,
        SERVICE_ID_REMOTE_DESKTOP = 1,
        SERVICE_ID_REMOTE = SERVICE_ID_REMOTE_DESKTOP,
        SERVICE_ID_SHARING = 2,
        SERVICE_ID_SOS = 3,
        SERVICE_ID_CONNECTION_POOL_GROUP = 4,
        SERVICE_ID_CONNECTION_POOL_RDS = 5,
        SERVICE_ID_CONNECTION_POOL_SCHEDULE = 6,
        SERVICE_ID_MSTSC_BY_ASSIGNED_TOKEN = 7,
        SERVICE_ID_BROWSER_BY_ASSIGNED_TOKEN = 8,
        SERVICE_ID_SUPPORT_SESSION = 9,
        SERVICE_ID_SERVICE_DESK_SOS_CALL = 10,
        SERVICE_ID_SERVICE_DESK_PSA_SESSION = 11,
        SERVICE_ID_SERVICE_DESK_SUPPORT_FORM = 12,
        SERVICE_ID_SHORTCUT_TOKEN = 33,
    }
}
