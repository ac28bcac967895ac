/*
 * Callback taking a JSON string, a byte buffer and a size, returning bool, with string and size
 * passed by reference.
 */
namespace solmetix.Clipboard2
{
    public interface IClipboard2Listener
    {
        bool OnSendClipboard2DataPackage(ref string strJSON, byte[] pData, ref uint dataSize);
    }
}
