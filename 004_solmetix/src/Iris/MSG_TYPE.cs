namespace solmetix.Iris
{
    public enum MSG_TYPE
    {
        /// <summary>
        /// Values 0 to 5 are the base message types. From 11 on, an ACK is usually its request plus
        /// one, as with 25/26 and 45/46.
        /// </summary>
        MSG_TYPE_ACK = 0,
        MSG_TYPE_PROBE = 1,
        MSG_TYPE_AUTH = 2,
        MSG_TYPE_KEY = 3,
        MSG_TYPE_MOUSE = 4,
        MSG_TYPE_ENC = 5,

        MSG_TYPE_ST2_PROBE = 11,
        MSG_TYPE_ST2_PROBE_ACK = 12,
        MSG_TYPE_ST2_AUTH = 13,
        MSG_TYPE_ST2_AUTH_ACK = 14,

        MSG_TYPE_HELLO = 15,
        MSG_TYPE_HELLO_ACK = 16,
        /// <summary>
        /// 17 has no matching ACK value. The ACK for HELLO is 16.
        /// </summary>
        MSG_TYPE_ST2_OSC_AUTH = 17,

        MSG_TYPE_LITE_AUTH_JSON = 18,	// 2021.02.19 json認証
        MSG_TYPE_LITE_AUTH_JSON_ACK = 19,	// 2021.02.19 json認証Ack

        MSG_TYPE_WAKE_AGENT = 21,
        MSG_TYPE_WAKE_AGENT_ACK = 22,

        MSG_TYPE_COMMAND_AUTH = 25,
        MSG_TYPE_COMMAND_AUTH_ACK = 26,

        MSG_TYPE_CHAT_AUTH = 27,
        MSG_TYPE_CHAT_AUTH_ACK = 28,

        MSG_TYPE_FILE_AUTH = 29,
        MSG_TYPE_FILE_AUTH_ACK = 30,

        MSG_TYPE_CMPT_AUTH = 31,
        MSG_TYPE_CMPT_AUTH_ACK = 32,

        MSG_TYPE_FTC_AUTH = 33,
        MSG_TYPE_FTC_AUTH_ACK = 34,

        MSG_TYPE_DIAG_AUTH = 35,
        MSG_TYPE_DIAG_AUTH_ACK = 36,

        MSG_TYPE_DIAGOP_AUTH = 37,
        MSG_TYPE_DIAGOP_AUTH_ACK = 38,

        MSG_TYPE_USBOP_AUTH = 39,
        MSG_TYPE_USBOP_AUTH_ACK = 40,

        MSG_TYPE_EVREMEX_AUTH = 41,
        MSG_TYPE_EVREMEX_AUTH_ACK = 42,

        MSG_TYPE_CLIPBOARD2_AUTH = 43,
        MSG_TYPE_CLIPBOARD2_AUTH_ACK = 44,

        /// <summary>
        /// SshServerからの認証依頼/依頼応答
        /// </summary>
        MSG_TYPE_SSH_AUTH = 45,
        MSG_TYPE_SSH_AUTH_ACK = 46,

        /// <summary>
        /// The keep-alive pair is set apart at 240 and 241.
        /// </summary>
        MSG_TYPE_KEEP_ALIVE = 240,
        MSG_TYPE_KEEP_ALIVE_ACK = 241,

        /// <summary>
        /// The types a LITE_AUTH_JSON_ACK comes back with. Their numbers are not in the tree: the
        /// callers' names in their order, after the keep-alive pair.
        /// </summary>
        TYPE_AUTH_WAIT_PERMISSION,
        TYPE_AUTH_REJECT,
        TYPE_AUTH_ACCEPT,

        /**
         * 穴開け時
         * Client ----Auth---->Remote
         *        <---Ack----
         * 
         * リレー経由
         * Client ----Auth---->Relay
         *                     Remote
         *                    <------Auth-
         *                    --------Ack->
         *        <---Ack----
         */
    };
}
