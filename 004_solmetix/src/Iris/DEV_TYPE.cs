namespace solmetix.Iris
{
    public enum DEV_TYPE
    {
        /// <summary>
        /// Values are implicit from 0, so DEV_TYPE_UNKNOWN is 16. Adding a member before it
        /// renumbers the members that follow.
        /// </summary>
        DEV_TYPE_IPAD,
        DEV_TYPE_IPHONE,
        DEV_TYPE_ANDROID,
        DEV_TYPE_MAC,
        DEV_TYPE_LINUX,
        DEV_TYPE_WINDOWS,
        DEV_TYPE_IPODTOUCH,
        DEV_TYPE_WEBOS,
        DEV_TYPE_HTML5,
        DEV_TYPE_MDS_GATEWAY,
        DEV_TYPE_WINDOWS_METRO,
        DEV_TYPE_WINDOWS_RDP,
        DEV_TYPE_IOS_AR,
        DEV_TYPE_ANDROID_AR,
        DEV_TYPE_VNC,
        DEV_TYPE_REMOTE_SSH_CONNECTOR,
        DEV_TYPE_UNKNOWN,

        /// <summary>
        /// Device kinds the toolbar and video code name besides the list above; their numbers
        /// are not in the tree, so they follow DEV_TYPE_UNKNOWN in the callers' order.
        /// </summary>
        DEV_TYPE_IOS,
        DEV_TYPE_PS5,
        DEV_TYPE_MDS,
        DEV_TYPE_RDS,
        DEV_TYPE_RDS_SESSION,
        DEV_TYPE_RASP,
        DEV_TYPE_PC,
    }
}
