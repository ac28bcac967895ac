// Stand-in for the WebM muxer (libwebm wrapper, namespace Webm) that 004's session recording
// (AlbeNix/Recording.cs) writes its .webm files with. The native muxer is not to be had here: this
// plain stand-in holds only the members Recording calls and opens no file, so Recording takes its
// own "failed to init recorder" path.
using System;

namespace Webm
{
    public enum TRACK_TYPE
    {
        VIDEO_VP8,
        VIDEO_VP9,
    }

    public class VideoConfig
    {
        public TRACK_TYPE Type { get; set; }
        public string TrackName { get; set; }
        public int Width { get; set; }
        public int Height { get; set; }
    }

    public class Muxer : IDisposable
    {
        private readonly Action<string> _cbLog;

        public Muxer(Action<string> cbLog)
        {
            _cbLog = cbLog;
        }

        public bool IsOpened()
        {
            return false;
        }

        public bool Open(string path, string writingApp)
        {
            _cbLog?.Invoke($"[Webm] no muxer available for {path}");
            return false;
        }

        // 0 means no track was added.
        public ulong AddVideoTrack(VideoConfig config)
        {
            return 0;
        }

        public bool AddFrame(ulong trackIndex, IntPtr data, uint size, ulong time, bool key, int flags)
        {
            return false;
        }

        public void Dispose()
        {
        }
    }
}
