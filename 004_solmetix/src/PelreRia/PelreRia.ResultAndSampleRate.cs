/*
 * Defines status codes and sample rates as enums whose integer values carry the meaning.
 */
namespace PelreRia
{
    /// <summary>
    /// Negative values are errors; OK_NO_DATA is 1, so a non-negative check treats it as success.
    /// </summary>
    public enum RESULT
    {
        OK_NO_DATA = (1),
        OK = 0,
        SUCCESS = OK,

        ERROR = -1,
        ERROR_DLL = -2,
        ERROR_INVALID_PARAM = -3,
        ERROR_NOT_INIT = -4,
        ERROR_INIT_TWICE = -5,
        ERROR_INIT = -6,
        ERROR_MORE_DATA = -7,
        ERROR_AEC_MIC = -8,
        ERROR_AEC_SPEAKER = -9,
        ERROR_RESAMPLE = -10,

        ERROR_CAPTURE = -100,
        ERROR_CAPTURE_GET_PACK = -101,
        ERROR_CAPTURE_READ_BUFFER = -102,

        ERROR_ENCODE = -200,
        ERROR_DECODE = -300,

        ERROR_RENDER = -400,
        ERROR_RENDER_GET_PADDING = -401,
        ERROR_RENDER_WRITE_BUFFER = -402,

        ERROR_INTERNAL = (-999),
    }

    /// <summary>
    /// Values equal the rate in hertz: (int)RATE_44100 is 44100, and UNKNOWN is the default zero.
    /// </summary>
    public enum SAMPLE_RATE_TYPE
    {
        UNKNOWN = 0,
        RATE_8000 = 8000,
        RATE_12000 = 12000,
        RATE_16000 = 16000,
        RATE_24000 = 24000,
        RATE_44100 = 44100,
        RATE_48000 = 48000,
        RATE_88200 = 88200,
        RATE_96000 = 96000,
    }
}
