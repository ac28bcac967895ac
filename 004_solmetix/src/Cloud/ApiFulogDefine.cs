namespace solmetix.Cloud
{
    /// <summary>
    /// Names of the fulong (and global lookup) cloud APIs; each request's path is in its GetPath.
    /// </summary>
    public enum ApiFulogDefine
    {
        API_NONE = 0,
        // global lookup: /api/v1/echo/{tick}, /api/v1/lookup, region info
        API_GL_ECHO,
        API_GL_LOOKUP,
        API_GL_REGION_INFO,
        // /api/fulong/v3/user/...
        API_VERIFY,
        API_XAUTH,
        API_PREFERENCE_GET,
        API_PREFERENCE_UPDATE,
        // /api/fulong/v3/servers/{id}
        API_SRS_DETAILS,
        // /api/fulong/v3/src_action
        API_SRC_DELETE_SRS,
        API_SRC_DISCONN_SRS,
        API_SRC_NOTE_SRS,
        API_SRC_REBOOT_SRS,
        API_SRC_RENAME_SRS,
        API_SRC_UPGRADE_SRS,
        API_SRC_WAKEUP_SRS,
        API_TAGS,
        API_ASSIGN_TAG,
        API_TEAM_LIST,
        API_UPGRADE_TRIAL,
        API_PREMIUM_SESSION,
        API_SOS_INVITE_TEMPLATE_GET,
        API_SOS_INVITE_TEMPLATE_CREATE,
        API_SOS_INVITE_TEMPLATE_UPDATE,
        API_SOS_INVITE_TEMPLATE_DELETE,
        API_NOTE_SESSION,
        API_SESSION_UPDATE,
        API_CHECK_UPDATE,
        API_FORCE_DISCONNECT_SRC,
        API_RUN_SCRIPT_TASK,
    }

    /// <summary>
    /// Names of the obbero service APIs (/api/obbero/v3/...).
    /// </summary>
    public enum ApiDortenixDefine
    {
        API_NONE = 0,
        API_SERVICE_GET,
        API_SERVICE_CREATE,
        API_GET_SCRIPT_TASK_LIST,
    }
}
