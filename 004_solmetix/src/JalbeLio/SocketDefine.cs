/*
 * Socket-layer constants: buffer sizes in bytes for each channel, the TLV tag numbers that label
 * each stream, and the kinds of socket a session opens.
 */
namespace solmetix.JalbeLio
{
    public enum SOCKET_BUFFER_SIZE
    {
        BUFFER_SIZE_DEFAULT = 1024 * 1024,
        BUFFER_SIZE_DATA    = 1024 * 1024,
        BUFFER_SIZE_AUDIO   = 1024 * 1024,
        /// <summary>
        /// Video gets 2 MiB (2097152 bytes), and every other channel gets 1 MiB (1048576).
        /// </summary>
        BUFFER_SIZE_VIDEO   = 1024 * 1024 * 2,
        BUFFER_SIZE_FTC     = 1024 * 1024,
    }
    public enum SRTCP_TLV_TYPE
    {
        /// <summary>
        /// Members are numbered from 0 in order, so SR_TLV_EX_AUTH is 0 and SR_TLV_MAX is 12.
        /// Inserting a member shifts every later value.
        /// </summary>
        SR_TLV_EX_AUTH,
        SR_TLV_CONTROL,
        SR_TLV_VIDEO,
        SR_TLV_AUDIO,

        SR_TLV_COMMAND_WRITE,	//Client -> Server
        SR_TLV_COMMAND_READ,	//Server -> Client

        SR_TLV_DATA_WRITE,		//Client -> Server
        SR_TLV_DATA_READ,		//Server -> Client

        SR_TLV_FTC,
        SR_TLV_MIC,		//Client -> Server
        SR_TLV_VOICE,

        SR_TLV_CONTROL_PEN,

        SR_TLV_MAX,
    }

    public enum SOCKET_TYPE_R
    {
        CONTROL,
        AUDIO,
        VIDEO,
        COMMAND_READ,
        COMMAND_WRITE,
        DATA_READ,
        DATA_WRITE,
        FTC_READ,
        FTC_WRITE,
        CONTROL_PEN,
        MIC,
        VOICE,
        AUDIO2, //This type of socket for audio recieving during voice call
        MAX,
        /// <summary>
        /// EX_AUTH comes after MAX (13), so its value is 14, above MAX.
        /// </summary>
        EX_AUTH
    }
}
