using System;
using System.Collections.Concurrent;
using System.Runtime.InteropServices;
using AlbeNix;
using PelreRia;
using solmetix.Iris;
using solmetix.Log;

namespace solmetix.Flows
{
    /// <summary>
    /// Receives the microphone data that RemoteMicMgr captured for the remote computer.
    /// </summary>
    public interface IRemoteMicMgr
    {
        void OnRemoteMicMgrError();
        void OnRemoteMicMgrSendData(IntPtr data, uint len);
    }

    /// <summary>
    /// Receives the local side of a voice call that VoiceChatMgr captured.
    /// </summary>
    public interface IVoiceChatMgr
    {
        void OnVoiceChatMgrSendData(IntPtr data, uint len);
    }

    /// <summary>
    /// Plays the session's audio through the audio module (PelreRia player).
    /// </summary>
    public class AudioPlayer : IDisposable
    {
        const string ModuleName = "AudioPlayer";
        private readonly object _owner;
        private PelreRia.Player _player;
        private AudioQualityFmt _qualityFmt;
        private long _bytes = 0;
        private long _bpsTick = Environment.TickCount;
        private uint _lastBps = 0;

        public AudioPlayer(object owner)
        {
            _owner = owner;
        }

        public bool IsAudio2 => _qualityFmt != null;
        public bool AVSyncEnabled { get; private set; }
        public int AVSyncDiffTime { get; private set; }

        public void EnableAVSync(bool enable, int diffTime)
        {
            AVSyncEnabled = enable;
            AVSyncDiffTime = diffTime;
        }

        public bool IsAudioQualityFormatDifferent(AudioQualityFmt fmt)
        {
            return _qualityFmt == null || fmt.sampleRate != _qualityFmt.sampleRate || fmt.bitsPerChannel != _qualityFmt.bitsPerChannel ||
                fmt.channels != _qualityFmt.channels || fmt.frames != _qualityFmt.frames || fmt.codec != _qualityFmt.codec || fmt.bitrate != _qualityFmt.bitrate;
        }

        public bool Init(AudioFormat format, AudioQualityFmt qualityFmt)
        {
            _qualityFmt = qualityFmt;
            _player = new PelreRia.Player(null, null, null, null, null, null, msg => CLogger.LOG_INFO(ModuleName, msg));
            var param = new AudioPlayerParam
            {
                RendererType = RENDERER_TYPE.CORE_AUDIO,
                DeviceId = string.Empty,
                SampleRate = (SAMPLE_RATE_TYPE)(qualityFmt?.sampleRate ?? format?.sample ?? 0),
                Channel = (qualityFmt?.channels ?? 2) == 1 ? CHANNEL_TYPE.MONO : CHANNEL_TYPE.STEREO,
                Codec = CODEC_TYPE.OPUS,
            };
            return _player.Start(param) == PelreRia.RESULT.OK;
        }

        public void CacheAudioData(byte[] data, int len, long timestamp)
        {
            if (_player == null || data == null)
                return;
            _bytes += len;
            int now = Environment.TickCount;
            if (now - _bpsTick >= 1000)
            {
                _lastBps = (uint)(_bytes * 8 * 1000 / Math.Max(1, now - _bpsTick));
                _bytes = 0;
                _bpsTick = now;
            }
            GCHandle h = GCHandle.Alloc(data, GCHandleType.Pinned);
            try
            {
                _player.Present(h.AddrOfPinnedObject(), (uint)len);
            }
            finally
            {
                h.Free();
            }
        }

        public uint GetLastBps() => _lastBps;

        public void Stop()
        {
            _player?.Dispose();
            _player = null;
        }

        public void Dispose()
        {
            Stop();
        }
    }

    /// <summary>
    /// Captures the local microphone for the remote computer (PelreRia source); the encoded frames
    /// go to the listener.
    /// </summary>
    public class RemoteMicMgr : IDisposable
    {
        const string ModuleName = "RemoteMicMgr";
        private readonly IRemoteMicMgr _listener;
        private PelreRia.Source _source;
        private bool _mute = false;

        public RemoteMicMgr(IRemoteMicMgr listener)
        {
            _listener = listener;
        }

        public int Channel { get; set; } = 1;
        public int SampleRate { get; set; } = 48000;
        public int FrameSize { get; set; }

        public bool Mute
        {
            get => _mute;
            set
            {
                _mute = value;
                _source?.Mute(value);
            }
        }

        public bool Init()
        {
            _source = new PelreRia.Source(null, null, null, null, null,
                (data, len, t1, t2) => _listener?.OnRemoteMicMgrSendData(data, len),
                rt => _listener?.OnRemoteMicMgrError(),
                msg => CLogger.LOG_INFO(ModuleName, msg));
            var param = new AudioSourceParam
            {
                CaptorType = CAPTOR_TYPE.CORE,
                DeviceId = string.Empty,
                SampleRate = (SAMPLE_RATE_TYPE)SampleRate,
                Channel = Channel == 1 ? CHANNEL_TYPE.MONO : CHANNEL_TYPE.STEREO,
                Codec = CODEC_TYPE.OPUS,
            };
            if (_source.Start(param) != PelreRia.RESULT.OK)
                return false;
            _source.Mute(_mute);
            return true;
        }

        public void Dispose()
        {
            _source?.Dispose();
            _source = null;
        }
    }

    /// <summary>
    /// Both ends of a voice call: the local microphone goes to the listener, the remote voice is
    /// played here.
    /// </summary>
    public class VoiceChatMgr : IDisposable
    {
        const string ModuleName = "VoiceChatMgr";
        private readonly IVoiceChatMgr _listener;
        private IRISCommand.VOICE_CHAT_EVENT _state;
        private PelreRia.Source _source;
        private PelreRia.Player _player;
        private bool _sourceMute = false;
        private bool _playerMute = false;

        public VoiceChatMgr(IVoiceChatMgr listener)
        {
            _listener = listener;
        }

        public void SetState(IRISCommand.VOICE_CHAT_EVENT state) { _state = state; }
        public IRISCommand.VOICE_CHAT_EVENT GetState() => _state;

        public void Init()
        {
            Action<string> log = msg => CLogger.LOG_INFO(ModuleName, msg);
            _source = new PelreRia.Source(null, null, null, null, null,
                (data, len, t1, t2) => { if (!_sourceMute) _listener?.OnVoiceChatMgrSendData(data, len); },
                rt => CLogger.LOG_ERR(ModuleName, "source error {0}", rt), log);
            _player = new PelreRia.Player(null, null, null, null, null, null, log);
        }

        public void Start()
        {
            if (_source != null && _source.Start(new AudioSourceParam { CaptorType = CAPTOR_TYPE.AEC, DeviceId = string.Empty, SampleRate = SAMPLE_RATE_TYPE.RATE_48000, Channel = CHANNEL_TYPE.MONO, Codec = CODEC_TYPE.OPUS }) != PelreRia.RESULT.OK)
            {
                _source.Dispose();
                _source = null;
            }
            if (_player != null && _player.Start(new AudioPlayerParam { RendererType = RENDERER_TYPE.CORE_AUDIO, DeviceId = string.Empty, SampleRate = SAMPLE_RATE_TYPE.RATE_48000, Channel = CHANNEL_TYPE.MONO, Codec = CODEC_TYPE.OPUS }) != PelreRia.RESULT.OK)
            {
                _player.Dispose();
                _player = null;
            }
        }

        public void CachePlayerData(byte[] data)
        {
            if (_player == null || _playerMute || data == null)
                return;
            GCHandle h = GCHandle.Alloc(data, GCHandleType.Pinned);
            try
            {
                _player.Present(h.AddrOfPinnedObject(), (uint)data.Length);
            }
            finally
            {
                h.Free();
            }
        }

        public bool IsEnableSource() => _source != null;
        public bool IsEnablePlayer() => _player != null;
        public bool IsSourceMute() => _sourceMute;
        public bool IsPlayerMute() => _playerMute;

        public void MuteSource(bool mute)
        {
            _sourceMute = mute;
            _source?.Mute(mute);
        }

        public void MutePlayer(bool mute)
        {
            _playerMute = mute;
        }

        public void Dispose()
        {
            _source?.Dispose();
            _player?.Dispose();
            _source = null;
            _player = null;
        }
    }

    /// <summary>
    /// The local webcam shown to the remote computer as its camera. The state follows the
    /// streamer's status reports; capture needs the video module's webcam source.
    /// </summary>
    public class RemoteCameraMgr
    {
        const string ModuleName = "RemoteCameraMgr";
        private readonly ICameraSourceListener _listener;

        public RemoteCameraMgr(ICameraSourceListener listener)
        {
            _listener = listener;
        }

        public string PreferredCamera { get; set; } = string.Empty;
        public bool IsInitialized { get; private set; } = false;
        public bool CapturingInProgress { get; private set; } = false;
        public RemoteCameraStateType RemoteCameraState { get; set; } = RemoteCameraStateType.NotSupport;
        public System.Drawing.Size OutputSize { get; set; } = new System.Drawing.Size(1280, 720);

        /// <summary>
        /// Capturing the webcam for the remote side needs the video module's camera encoder, which
        /// this build does not hold: false, and the caller shows InitLocalWebCamFailed.
        /// </summary>
        public bool Init()
        {
            CLogger.LOG_ERR(ModuleName, "No camera encoder is available");
            return IsInitialized;
        }

        public void SetStatus(uint wParam, uint lParam)
        {
            CLogger.LOG_INFO(ModuleName, "status {0}:{1}", wParam, lParam);
            if (wParam == 1)
                RemoteCameraState = RemoteCameraStateType.NotSupport;
        }

        public void StopCapture()
        {
            CapturingInProgress = false;
        }
    }
}
