/*
 * Message kinds numbered 0 to 3: hello, data, and an acknowledgment of each.
 */
namespace solmetix.Clipboard2
{
    public enum CLIPBOARD2_JSONTYPE
    {
        CLIPBOARD2_JSONTYPE_HELLO = 0,
        CLIPBOARD2_JSONTYPE_HELLO_ACK,
        CLIPBOARD2_JSONTYPE_DATA,
        CLIPBOARD2_JSONTYPE_DATA_ACK
    }
}
