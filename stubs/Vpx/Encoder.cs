// Stand-in for the VP8/VP9 encoder (libvpx wrapper, namespace Vpx) that 004's session recording
// (AlbeNix/Recording.cs) encodes frames with. The native encoder is not to be had here: this plain
// stand-in holds only the members Recording calls, and Init reports that no encoder is available,
// so Recording takes its own "failed to init encoder" path.
using System;

namespace Vpx
{
    public enum TYPE
    {
        VP8,
        VP9,
    }

    public enum RC_TYPE
    {
        VBR,
        CBR,
    }

    public enum ERR_RESILIENT_MASK
    {
        DEFAULT,
    }

    public class EncodeConfig
    {
        public TYPE Type { get; set; }
        public ushort Width { get; set; }
        public ushort Height { get; set; }
        public RC_TYPE RateControlType { get; set; }
        public uint EncodeThreads { get; set; }
        public uint Bitrate { get; set; }
        public uint FPS { get; set; }
        public uint MinQuantizer { get; set; }
        public uint MaxQuantizer { get; set; }
        public ERR_RESILIENT_MASK ErrResilientMask { get; set; }
    }

    public class Encoder : IDisposable
    {
        private readonly Action<string> _cbLog;

        public uint Width { get; private set; }
        public uint Height { get; private set; }
        public IntPtr InputBuffer { get; private set; } = IntPtr.Zero;
        public IntPtr OutputBuffer { get; private set; } = IntPtr.Zero;
        public uint OutputFrameSize { get; private set; }

        public Encoder(Action<string> cbLog)
        {
            _cbLog = cbLog;
        }

        public bool Init(EncodeConfig config)
        {
            Width = config.Width;
            Height = config.Height;
            _cbLog?.Invoke($"[Vpx] no {config.Type} encoder available");
            return false;
        }

        public bool Encode(bool key)
        {
            return false;
        }

        public void Dispose()
        {
        }
    }
}
