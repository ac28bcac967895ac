namespace solmetix.Sessions.FTC
{
    public static class ProtocolDefinesFTC
    {
        /// <summary>
        /// compressedOption of an FTC request and compressedType of its answer; the same numbers as
        /// FTC_COMPRESS_TYPE.
        /// </summary>
        public enum REQUEST_OPTION_COMPRESSED : uint
        {
            NONE = (uint)FTC_COMPRESS_TYPE.UNSUPPORT,
            ZLIB = (uint)FTC_COMPRESS_TYPE.ZLIB,
        }
    }
}

namespace solmetix.Sessions.FTC
{
    /// <summary>
    /// accept of the streamer's answer to a file or chat session's auth: 0 accepts, these reject.
    /// The values cross to the streamer and can't be read from the tree: the callers' names, in order.
    /// </summary>
    public enum AUTH_RESULT : byte
    {
        E_AUTH_MULTI_SESSIONS_COMMAND_NOT_ACCEPT = 1,
        E_ACCEPT_FAIL_CHATPRELOGIN,
    }
}
