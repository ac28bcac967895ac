using System;

namespace AlbeNix
{
    /// <summary>
    /// Requests a VideoPlay hands to its source through OnVideoPlayerRequest.
    /// </summary>
    public enum MEDIA_PLAYER_REQ : uint
    {
        VIDEO_READY_TO_PLAY,
        VIDEO_RESOLUTION_CHANGE,
        VIDEO_TARGET_CHANGE,
    }

    public enum PlayerState
    {
        Stopped,
        Playing,
        Pause,
    }

    /// <summary>
    /// Commands queued to a VideoPlay's render thread (PlayerCommandPacket).
    /// </summary>
    public enum PlayerCommand
    {
        RDPResolutionChange,
    }

    /// <summary>
    /// Receives the encoded video of one display.
    /// </summary>
    public interface IVideoDataListener
    {
        void OnVideoDataReceived(byte[] data, int len, uint timestamp, uint displayID, int multiVideoType);
    }

    /// <summary>
    /// The session side of the video players: it feeds them data and takes their events.
    /// </summary>
    public interface IVideoSource
    {
        void RegisterVideoListener(IVideoDataListener listener, uint displayId);
        void UnregisterVideoListener(IVideoDataListener listener, uint displayId = 0xFFFFFFF0);
        void OnVideoBenchmark(uint dispId, uint timestamp, uint dataSize, uint frameTime);
        void OnVideoBenchmarkFPS(uint displayId, bool isFirstFrame);
        void OnVideoPlayerRequest(string uiKey, uint displayId, uint request, object param);
        void OnVideoDecodedData(string uiKey, VIDEO_DATA_FORMAT_TYPE format, uint monitorIdx, IntPtr data, uint pitch, uint width, uint height);
        bool IsSessionRecording(string uiKey);
        int GetVideoFPS();
        void OnVideoResolutionChanged(string uiKey, int width, int height);
        void SendVideoAck(uint displayId, bool newFrame = false);
        void OnSetVideoPerformanceFrameInfo(uint timestamp, long diff);
        void ShowWatermark(string uiKey);
    }

    /// <summary>
    /// The owner of a RecordingManager, told when a recording stops on an error.
    /// </summary>
    public interface IVideoRecord
    {
        void OnRecordingError(string uiKey);
    }
}
