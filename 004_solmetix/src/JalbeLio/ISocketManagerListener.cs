/*
 * Callbacks the socket layer makes to its consumer. Raw tagged payloads arrive through
 * OnDispatchData, and a lost connection arrives through OnDisconnected with an integer error code.
 * Decoded media and channel traffic goes to the OnReceive and OnHandle methods as byte buffers,
 * strings or parsed format objects.
 */
using solmetix.Common;
using solmetix.Iris;
using solmetix.SrDataCh;

namespace solmetix.JalbeLio
{
    public interface ISocketManagerListener
    {
        void OnDispatchData(JalbeLio.JalbeLioConn obj, JalbeLio.TLV_TYPE tag /*SR_TLV_XX, SOCKET_TYPE_W*/, byte[] payload);
        void OnDisconnected(int tcpErr /*TCP_ERR_TYPE*/);

        void OnReceiveVideo(byte[] data, int len, uint timestamp, uint displayID, int multiVideType/*VIDEO_RENDERER_TYPE*/);
        void OnReceiveAudio(byte[] data, int len, int timestamp);
        void OnReceiveAudioSample(AudioFormat format);
        void OnReceiveAudioQualityFmt(AudioQualityFmt audioQualityFmt);
        void OnReceiveAudioQualityMenuChange(bool isEnable);
        void OnReceiveRemoteMicFormat(AudioFormat format);
        /// <summary>
        /// filePath has a default of the empty string, so callers may leave it out.
        /// </summary>
        void OnHandleFileManagerInfo(DataPacket pkg, int fileType, byte[] data, int len, string filePath = "");
        void OnHandleCursorInfo(byte[] data);
        void OnHandleClipboardInfo(byte[] data);
        void OnHandlePrintInfo(byte[] data, string fileName);
        void OnHandleTerminalSessionInfo(string data);
        void OnHandleMultiMonitorInfo(string data);

        void OnHandleSrsSettingInfo(string data);
        void OnHandleFTCFileRequest( string data);
        void OnHandleFileDrag(string data);
        void OnHandleFileCP(string data);
        void OnHandleDataChCommand(string data);
        void OnHandleDataChCmpt(string data);
        void OnReceiveFTC(FTCInfo info);

        void OnHandleChatData(string data);

    }
}
