/*
 * Plays one display's compressed video stream. Frames arrive through Enqueue or the static pool
 * and wait in a locked linked list. A background thread started by InitVideo takes them one at a
 * time, parses the header, hands the frame to the native Player and disposes it. When a frame's
 * flags, SPS size, codec, chroma format or color space no longer fit the player, or rendering has
 * left D3D11, the thread puts the frame back at the head, releases the handle and calls InitVideo
 * again, which starts the next thread. StopVideo ends playback: first the thread, then the handle,
 * then the queued buffers.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Drawing;
using System.Runtime.InteropServices;
using System.Threading;
using solmetix.Iris;
using solmetix.Log;
using solmetix.Utilities;
using static solmetix.Utilities.Screens;

namespace AlbeNix
{
    /// <summary>
    /// Implements IVideoDataListener so that incoming frames land in Enqueue.
    /// </summary>
    public class VideoPlay : ILogSource, IVideoDataListener
    {
        #region Private Members
        /// <summary>
        /// Optional sink for decoded frames, benchmarks, acks and UI requests. Run and the RDP
        /// branch of AttachRenderTarget call it without a null check, so a render thread needs a
        /// source.
        /// </summary>
        private IVideoSource _videoSource;
        /// <summary>
        /// Native player wrapper. InitVideo creates it and keeps it across re-initialisation unless
        /// the alpha-channel mode changes.
        /// </summary>
        private Player _videoPlayer;
        /// <summary>
        /// Renderer type seen at the start of the previous render thread. Run compares it with the
        /// current one to detect a drop out of D3D11.
        /// </summary>
        private VIDEO_RENDERER_TYPE _lastRenderType;
        /// <summary>
        /// Set by StopRenderThread, or by Run itself, to end the render loop. InitVideo clears it
        /// before starting a thread.
        /// </summary>
        private bool _stopRenderThread;
        private Thread _renderThread;
        /// <summary>
        /// While set, Run sleeps in 1 ms steps without taking frames, and queued data stays in the
        /// list.
        /// </summary>
        private bool _pauseVideo;
        private bool _limitFPS;
        /// <summary>
        /// Environment.TickCount value at which the next frame may be taken while limiting. A value
        /// of 0 holds the loop.
        /// </summary>
        private long _limitFPSTickNext;
        private long _limitFPSTickInterval;
        /// <summary>
        /// Window the render thread draws into. ReinitRenderParam and ReinitPlayer reuse it, and it
        /// is swapped for SpareTarget on software fallback.
        /// </summary>
        private nint _renderTarget = IntPtr.Zero;
        /// <summary>
        /// Per-monitor rectangles from the last InitVideo. AttachRenderTarget indexes them by
        /// monitor index minus one, and Run rewrites entry 0 on an SPS resolution change.
        /// </summary>
        private List<Rectangle> _monitorLayoutList = new List<Rectangle>();
        #endregion

        #region Public Members

        /// <summary>
        /// Native handle from Player.Init, where zero means no player is ready. The decoded-data
        /// callback ignores calls whose object differs from it.
        /// </summary>
        private nint PlayerHandle { get; set; } = IntPtr.Zero;
        public string UIKey { get; private set; } = "";

        // in general, the display ID should be consecutive and zero base integer.
        public uint DisplayId { get; private set; } = 0xFFFFFFF0;

        public PlayerState State { get; private set; } = PlayerState.Stopped;

        /// <summary>
        /// Window handed over as the new render target when Run finds the renderer is no longer
        /// D3D11. It is cleared once taken.
        /// </summary>
        public nint SpareTarget { get; set; } = IntPtr.Zero;

        #endregion

        #region Implementation of IVideoDataListener and BenchMark
        /// <summary>
        /// Signalled after each Enqueue so an idle render loop wakes within its 1 ms wait. Run
        /// resets it by hand.
        /// </summary>
        ManualResetEvent _videoDataEvent = new ManualResetEvent(false);
        /// <summary>
        /// Pending compressed frames in play order, guarded by _lockVideoData. The list owns each
        /// DataBuf until Run or ResetVideoBuffer disposes it.
        /// </summary>
        LinkedList<DataBuf> _videoDataList = new LinkedList<DataBuf>();
        readonly object _lockVideoData = new object();
        /// <summary>
        /// Control packets for the render loop. Run removes at most one per iteration.
        /// </summary>
        ConcurrentQueue<PlayerCommandPacket> _queuePlayerCommands = new ConcurrentQueue<PlayerCommandPacket>();
        readonly object _lockPlayerCommand = new object();

        static readonly object _lockPool = new object();
        /// <summary>
        /// Frames for display ids that have no VideoPlay yet, keyed by display id and shared by
        /// every instance. All reads and writes go through _lockPool.
        /// </summary>
        static ConcurrentDictionary<uint, List<DataBuf>> _poolUnhandledData =
            new ConcurrentDictionary<uint, List<DataBuf>>();

        #endregion

        #region Data buffer structures
        /// <summary>
        /// Unmanaged copy of one compressed frame with its timestamp and flag bits. Whoever takes
        /// it out of a queue or the pool must call Dispose to free the HGlobal memory.
        /// </summary>
        public class DataBuf : IDisposable
        {
            public IntPtr _dataPtr = IntPtr.Zero;
            /// <summary>
            /// Count of valid bytes. Run sets it to 0 after presenting the frame.
            /// </summary>
            public uint _dataLen = 0;
            public uint _timestamp = 0;
            /// <summary>
            /// Flag bits as read by InitVideo and Run: 1 requests re-initialisation, 2 marks H265,
            /// 16 marks 444.
            /// </summary>
            public uint _multiVideoType = 0;

            /// <summary>
            /// Allocates bufSize bytes but leaves _dataLen at zero, so callers set the length after
            /// copying data in. The default is 1920 * 200 = 384,000 bytes.
            /// </summary>
            public DataBuf(int bufSize = 1920 * 200)
            {
                _dataPtr = Marshal.AllocHGlobal(bufSize);
            }

            /// <summary>
            /// Deep copy: a new buffer of exactly the source length receives the source bytes
            /// through a managed array, so the copy can be disposed on its own. A null source gives
            /// an empty buffer of the default size.
            /// </summary>
            public DataBuf(DataBuf dataBuf)
            {
                if (dataBuf == null)
                {
                    _dataPtr = Marshal.AllocHGlobal(1920 * 200);
                    return;
                }
                _dataLen = dataBuf._dataLen;
                _timestamp = dataBuf._timestamp;
                _multiVideoType = dataBuf._multiVideoType;

                _dataPtr = Marshal.AllocHGlobal((int)_dataLen);
                byte[] data = new byte[_dataLen];
                Marshal.Copy(dataBuf._dataPtr, data, 0, (int)_dataLen);
                Marshal.Copy(data, 0, _dataPtr, (int)_dataLen);
            }

            public void Dispose()
            {
                Marshal.FreeHGlobal(_dataPtr);
            }
        }
        #endregion

        #region Public Methods

        // In general, the display ID should be consecutive and zero base integer.
        public VideoPlay(uint displayId, string uiKey, IVideoSource videoSource = null)
        {
            // Only stores identity and source; InitVideo creates the player and the thread.
            UIKey = uiKey;
            DisplayId = displayId;
            _videoSource = videoSource;
        }

        /// <summary>
        /// Tag on every log line of this class. The static pool methods pass the same text
        /// directly.
        /// </summary>
        public string ModuleName { get { return "VdoPlay"; } }

        #region Video Decoding and Rendering
        #region Public Video Decode & Rendering Options
        private PlayerParam PlayerParam { get; set; } = null;
        // Disable DXVA, force software video decode, must be set before InitVideo().
        public bool ForceSoftwareMode { get; set; } = false;

        public bool EnableH265 { get; set; } = false;
        public bool EnableColorSpaceConversion { get; set; } = false;
        public bool EnableCustomColorSpace { get; set; } = false;
        public VIDEO_COLOR_SPACE_TYPE DefaultVideoColorSpaceType { get; set; } = VIDEO_COLOR_SPACE_TYPE.BT601;
        public VIDEO_COLOR_SPACE_TYPE VideoColorSpaceType { get; set; } = VIDEO_COLOR_SPACE_TYPE.BT601;

        #endregion
        #region RDP Compatible Mode
        /// <summary>
        /// Set from bit 4 of multiVideoType in InitVideo. In this mode the codec is RDP, Run skips
        /// SPS size checks, and attach calls report layout changes.
        /// </summary>
        public bool IsRDPPassthrough { get; private set; } = false;
        #endregion
        #region WinDL Mode
        public bool IsWritingVideoPerformance { get; set; } = false;
        #endregion

        /// <summary>
        /// Listener entry point that forwards to Enqueue, casting the flag word to unsigned.
        /// </summary>
        public void OnVideoDataReceived(byte[] data, int len, uint timestamp, uint displayID, int multiVideoType)
        {
            Enqueue(data, len, timestamp, displayID, (uint)multiVideoType, false);
        }
        /// <summary>
        /// Builds PlayerParam from the flag word and monitor layout, creates or reuses the Player,
        /// and initialises a native handle. Only when that succeeds with a non-zero handle does it
        /// start a background render thread sized to the union rectangle. Returns true when
        /// Player.Init reports OK. Flag bits: 2 selects H265, 4 RDP passthrough and 16 the
        /// alpha-channel YUV444 path; only Run reads bit 1.
        /// </summary>
        public bool InitVideo(
            IntPtr hWnd,
            List<Rectangle> monitorLayoutList,
            DEV_TYPE devType,
            uint multiVideoType = 0)
        {
            RESULT ret = RESULT.ERROR;

            // An existing configuration means a player may still be running, so it is stopped
            // first, which also drops every queued frame.
            if (PlayerParam != null)
            {
                StopVideo();
            }
            // this is all about codec type and codec feature
            IsRDPPassthrough = ((multiVideoType & 4u) != 0);
            bool isH265 = (multiVideoType & 2u) != 0;
            bool isAlphaChannel = (multiVideoType & 16u) != 0;

            PlayerParam = new PlayerParam();
            PlayerParam.AdapterIndex = 0xFFFE;
            if (ForceSoftwareMode == true)
            {
                CLogger.LOG_INFO(ModuleName, "Index[{0,2:D2}] - force software mode", DisplayId);
                PlayerParam.AdapterIndex = 0xFFFD;
            }

            PlayerParam.CodecType = VIDEO_CODEC_TYPE.H264;

            // using RDP 8.1 bitmap codec
            if (IsRDPPassthrough)
            {
                // RDP takes precedence over the H265 bit, so a word with both bits set still gives
                // the RDP codec.
                PlayerParam.CodecType = VIDEO_CODEC_TYPE.RDP;
                CLogger.LOG_INFO(ModuleName, "Index[{0,2:D2}] - rdp, force software mode", DisplayId);
                PlayerParam.AdapterIndex = 0xFFFD;
            }
            else if (isH265)
            {
                PlayerParam.CodecType = VIDEO_CODEC_TYPE.H265;
            }
            if (isAlphaChannel)
            {
                // Alpha-channel streams decode as YUV444; otherwise ColorFormatType keeps
                // PlayerParam's default.
                PlayerParam.ColorFormatType = VIDEO_COLOR_FORMAT_TYPE.YUV444;
            }
            // Uses the current VideoColorSpaceType, which Run may have changed after reading an
            // I-frame's color description.
            PlayerParam.ColorSpaceType = VideoColorSpaceType;

            GetUnionRectangle(true, monitorLayoutList, out List<Rectangle> rectList, out Rectangle unionRect);

            // Example: a 1921 x 1081 union becomes 1922 x 1082. Rounding happens only for YUV420.
            if (PlayerParam.ColorFormatType == VIDEO_COLOR_FORMAT_TYPE.YUV420)
            {
                // 420 format requires source size should be multiple of 2
                if (unionRect.Width % 2 != 0) unionRect.Width++;
                if (unionRect.Height % 2 != 0) unionRect.Height++;
            }

            PlayerParam.Width = (uint)unionRect.Width;
            PlayerParam.Height = (uint)unionRect.Height;
            // Slot 0 always covers the whole union on hWnd, and slots 1 onward map to rectList
            // entries 0 onward.
            PlayerParam.RenderParam[0].Target = hWnd;
            PlayerParam.RenderParam[0].Range.SetPos(0, 0, (uint)unionRect.Width, (uint)unionRect.Height);
            _monitorLayoutList.Clear();
            // Slots beyond the monitor count are left as they are. Non-RDP streams leave the slot
            // ranges unset but still record each monitor rectangle for later AttachRenderTarget
            // calls.
            for (int i = 1; i < PlayerParam.RenderParam.Length; i++)
            {
                if (i - 1 < rectList.Count)
                {
                    // RDP is a merged streaming. It renders to the primary monitor as one whole bitmap
                    if (IsRDPPassthrough)
                    {
                        PlayerParam.RenderParam[i].Range.SetPos(
                            (uint)rectList[i - 1].X, (uint)rectList[i - 1].Y,
                            (uint)rectList[i - 1].Width, (uint)rectList[i - 1].Height);
                    }

                    _monitorLayoutList.Add(new Rectangle(rectList[i - 1].X, rectList[i - 1].Y, rectList[i - 1].Width, rectList[i - 1].Height));
                }
            }
            PlayerParam.Test4K = 1;

            // 540P 60FPS does not need this.
            PlayerParam.LowLatencyMode = 1;

            // Low-latency mode is turned off only for a source above 70 FPS with an area of at
            // least 3840 * 2160 = 8,294,400 pixels. 3840 x 2160 at 120 FPS turns it off, while 60
            // FPS keeps it on. Without a source it stays on.
            if (_videoSource != null && (_videoSource.GetVideoFPS() > 70) && ((PlayerParam.Width * PlayerParam.Height) >= (3840 * 2160)))
            {
                PlayerParam.LowLatencyMode = 0;
            }

            _renderTarget = hWnd;

            // A player built for the other alpha mode can't be reused, so a new one replaces it;
            // otherwise the same Player serves each re-initialisation.
            if (_videoPlayer == null || isAlphaChannel != _videoPlayer.ExMode)
            {
                _videoPlayer =
                    new Player(isAlphaChannel,
                        (string msg) =>
                        {
                            CLogger.LOG_INFO(ModuleName, $"[{UIKey}-{DisplayId}]{msg}");
                        },
                        (nint obj, VIDEO_DATA_FORMAT_TYPE format, uint monitorIdx, nint data, uint pitch, uint width, uint height) =>
                        {
                            // Decoded frames from any handle other than the current one, such as a
                            // released one, are ignored.
                            if (PlayerHandle != obj)
                                return;
                            if (_videoSource == null)
                                return;
                            _videoSource.OnVideoDecodedData(UIKey, format, monitorIdx, data, pitch, width, height);
                        },
                        (nint obj, RESULT err) =>
                        {
                            CLogger.LOG_INFO(ModuleName, $"[{UIKey}-{DisplayId}]{err}");
                        });
            }
            // for Linux and MAC, use the default REC709
            if (EnableCustomColorSpace)
            {
                // The PlayerParam above already took VideoColorSpaceType. This only changes the
                // fallback that CheckVideoFrameColorSpace returns for later frames.
                switch (devType)
                {
                    case DEV_TYPE.DEV_TYPE_RASP:
                    case DEV_TYPE.DEV_TYPE_PC:
                    case DEV_TYPE.DEV_TYPE_ANDROID:
                    case DEV_TYPE.DEV_TYPE_LINUX:
                    case DEV_TYPE.DEV_TYPE_MAC:
                        DefaultVideoColorSpaceType = VIDEO_COLOR_SPACE_TYPE.BT709;
                        break;
                    default:
                        break;
                }
            }

            IntPtr playerHandle = IntPtr.Zero;
            ushort supportedCodecs = 0xFFFF; // underlying support H264, H265, RDP, 444

            // disable H265 for MAC
            if (devType == DEV_TYPE.DEV_TYPE_MAC && EnableH265 == false)
            {
                // The mask starts with every bit set. The XOR clears bit 0x0004 only on MAC, with
                // EnableH265 off and a non-H265 stream.
                if (!isH265)
                {
                    supportedCodecs ^= 0x0004;
                }
            }

            ret = _videoPlayer.Init(PlayerParam, out playerHandle, supportedCodecs);

            CLogger.LOG_INFO(ModuleName, "Index[{0,2:D2}] - target: {2,8:X8}, Init Player Result : {1}", DisplayId, ret, (uint)hWnd);

            // A failed init or a zero handle leaves PlayerHandle at zero and starts no render
            // thread, but PlayerParam and _monitorLayoutList keep their new values.
            if (ret == RESULT.OK && playerHandle != IntPtr.Zero)
            {
                PlayerHandle = playerHandle;

                _stopRenderThread = false;
                // The thread captures the union size after even rounding as the baseline Run
                // compares SPS sizes against. It also captures the flag word and device type it
                // needs to re-initialise.
                _renderThread = new Thread(() => Run((uint)unionRect.Width, (uint)unionRect.Height, devType, multiVideoType));
                _renderThread.IsBackground = true;
                _renderThread.Start();
            }
            return ret == RESULT.OK;
        }
        /// <summary>
        /// Order matters. The render thread stops before the native handle is released, so no frame
        /// is presented on a freed handle. Queued buffers are freed last, when no thread can still
        /// take one.
        /// </summary>
        public void StopVideo()
        {
            State = PlayerState.Stopped;

            StopRenderThread();

            ReleasePlayerHandle();

            ResetVideoBuffer();
        }
        /// <summary>
        /// Copies len bytes from data into a new unmanaged buffer of exactly that size and appends
        /// it. The incoming display id replaces DisplayId, which later pool pulls and log lines
        /// use.
        /// </summary>
        public void Enqueue(byte[] data, int len, uint timestamp = 0, uint displayId = 0, uint multiVideoType = 0, bool forceOverwrite = false)
        {
            if (DisplayId != displayId)
            {
                DisplayId = displayId;
            }

            DataBuf dataBuf = new DataBuf(len);
            Marshal.Copy(data, 0, dataBuf._dataPtr, len);
            dataBuf._dataLen = (uint)len;
            dataBuf._timestamp = timestamp;
            dataBuf._multiVideoType = multiVideoType;
            lock (_lockVideoData)
            {
                _videoDataList.AddLast(dataBuf);
                _videoDataEvent.Set();
            }
        }
        /// <summary>
        /// Takes ownership of an existing buffer, such as one pulled from the pool, without copying
        /// it.
        /// </summary>
        public void Enqueue(DataBuf data)
        {
            lock (_lockVideoData)
            {
                _videoDataList.AddLast(data);
                _videoDataEvent.Set();
            }
        }
        /// <summary>
        /// Queues a control packet for Run, which acts on RDPResolutionChange.
        /// </summary>
        public void Enqueue(PlayerCommandPacket pkt)
        {
            lock (_lockPlayerCommand)
            {
                _queuePlayerCommands.Enqueue(pkt);
            }
        }
        /// <summary>
        /// Puts a buffer at the head so it is the next one Run takes; Run uses this to hand the
        /// frame that triggered re-initialisation to the next thread. It does not signal
        /// _videoDataEvent, so the next loop finds the frame by polling the list.
        /// </summary>
        public void EnqueueWithPriority(DataBuf data)
        {
            lock (_lockVideoData)
            {
                _videoDataList.AddFirst(data);
            }
        }
        /// <summary>
        /// Turns native delivery of decoded NV12 frames on or off; these frames reach
        /// _videoSource.OnVideoDecodedData through the Player callback. It fails when no handle
        /// exists and is tied to one handle, which is why Run repeats it after re-initialisation.
        /// </summary>
        public bool CallbackVideoRaw(bool start)
        {
            if (PlayerHandle == IntPtr.Zero)
            {
                CLogger.LOG_INFO(ModuleName, $"failed to set-{start} recording, no player");
                return false;
            }

            RESULT ret = _videoPlayer.CallbackDecodedRawData(
                PlayerHandle, start, VIDEO_DATA_FORMAT_TYPE.NV12);
            if (ret != RESULT.OK)
            {
                CLogger.LOG_INFO(ModuleName, $"failed to set-{start} recording, {ret}");
                return false;
            }

            return true;
        }
        public void Stop()
        {
            StopVideo();
        }
        /// <summary>
        /// Returns the configured player size, or 0 x 0 when no configuration exists.
        /// </summary>
        public void GetVideoRect(ref uint w, ref uint h)
        {
            if (PlayerParam != null)
            {
                w = PlayerParam.Width;
                h = PlayerParam.Height;

                return;
            }
            w = h = 0;
        }
        public void UpdateSize()
        {
            if (_videoPlayer != null && PlayerHandle != IntPtr.Zero)
            {
                _videoPlayer.UpdateSize(PlayerHandle);
            }
        }
        /// <summary>
        /// Reports each presented frame's timestamp, size and current tick, plus whether it is the
        /// first frame since the thread started.
        /// </summary>
        private void UpdateBenchmark(bool isFirstFrame, uint timestamp, uint dataLen)
        {
            if (_videoSource != null)
            {
                _videoSource.OnVideoBenchmark(DisplayId, timestamp, dataLen, (uint)Environment.TickCount);
                _videoSource.OnVideoBenchmarkFPS(DisplayId, isFirstFrame);
            }
        }
        private void SetVideoPerformanceFrameInfo(uint timestamp, long diff)
        {
            if (_videoSource != null)
            {
                _videoSource.OnSetVideoPerformanceFrameInfo(timestamp, diff);
            }
        }
        /// <summary>
        /// An empty uiKey falls back to this instance's UIKey. With no source, the request goes
        /// nowhere.
        /// </summary>
        private void PlayerRequest(MEDIA_PLAYER_REQ req, object param = null, string uiKey = "")
        {
            if (string.IsNullOrEmpty(uiKey))
            {
                uiKey = this.UIKey;
            }
            if(_videoSource != null)
            {
                _videoSource.OnVideoPlayerRequest(uiKey, DisplayId, (uint)req, param);
            }
        }
        /// <summary>
        /// Applies a size change without a new native handle. When w or h differs from PlayerParam,
        /// every slot up to the first one without a target gets the range 0,0,w,h and the current
        /// render target re-attached, then the view is told it may play. Equal sizes do nothing.
        /// Example: going from 1920 x 1080 to 1280 x 720 sets each used range to 0,0,1280,720.
        /// </summary>
        private void ReinitRenderParam(uint w, uint h)
        {
            if (w != PlayerParam.Width || h != PlayerParam.Height)
            {
                PlayerParam.Width = w;
                PlayerParam.Height = h;
                for (int i = 0; i < PlayerParam.RenderParam.Length; i++)
                {
                    if (PlayerParam.RenderParam[i].Target == IntPtr.Zero)
                        break;
                    PlayerParam.RenderParam[i].Range.Left = 0;
                    PlayerParam.RenderParam[i].Range.Top = 0;
                    PlayerParam.RenderParam[i].Range.Right = w;
                    PlayerParam.RenderParam[i].Range.Buttom = h;
                    SetRenderRange((uint)i, PlayerParam.RenderParam[i].Range);
                    AttachRenderTarget(_renderTarget, (uint)i);
                }
                PlayerRequest(MEDIA_PLAYER_REQ.VIDEO_READY_TO_PLAY);
            }
        }
        /// <summary>
        /// Replaces the native handle in place, keeping queued frames. For an RDP resolution change
        /// the layout becomes one rectangle of the new size; otherwise the saved monitor layout is
        /// reused. It runs on the render thread, and its InitVideo call starts the next thread.
        /// </summary>
        private void ReinitPlayer(IntPtr hWnd, uint resolutionWidth, uint resolutionHeight, uint multiVideoType, DEV_TYPE devType, bool rdpResolutionChange = false)
        {
            CLogger.LOG_INFO(ModuleName, "Reinit player, hWnd={0:X8}, w={1}, h={2}, multiVideoType={3}, rdp res change:{4}",
                (uint)hWnd, resolutionWidth, resolutionHeight, multiVideoType, rdpResolutionChange ? 1 : 0);

            // Releasing first leaves PlayerParam null, so InitVideo skips StopVideo. StopVideo
            // would join the render thread, which is the thread running this code.
            ReleasePlayerHandle();

            // Use the new rect after the resolution change
            if (rdpResolutionChange)
            {
                // RDP feature - dynamic resolution
                var rectList2 = new List<Rectangle>();
                rectList2.Add(new Rectangle(0, 0, (int)resolutionWidth, (int)resolutionHeight));
                InitVideo(hWnd, rectList2, devType, multiVideoType);
            }
            else
            {
                InitVideo(hWnd, _monitorLayoutList, devType, multiVideoType);
            }

            // Notify the session view the resolution is changed, let it make changes accordingly
            var rect = new System.Drawing.Rectangle(0, 0, (int)resolutionWidth, (int)resolutionHeight);
            // Sent whether or not InitVideo succeeded.
            PlayerRequest(MEDIA_PLAYER_REQ.VIDEO_RESOLUTION_CHANGE, rect);
        }
        private void StopRenderThread()
        {
            // A thread that re-initialises the player starts a new render thread before it
            // exits, so the loop repeats until no render thread is left.
            while (_renderThread != null)
            {
                Thread thread = _renderThread;
                _stopRenderThread = true;
                thread.Join();
                // Only a thread that was not replaced is cleared; a replaced one leaves its
                // successor for the next pass.
                if (_renderThread == thread)
                    _renderThread = null;
            }
        }
        /// <summary>
        /// Clears PlayerParam only together with a live handle. After a failed InitVideo the
        /// configuration therefore stays until a later successful handle is released.
        /// </summary>
        private void ReleasePlayerHandle()
        {
            if (PlayerHandle != IntPtr.Zero)
            {
                _videoPlayer?.Release(PlayerHandle);
                PlayerHandle = IntPtr.Zero;
                PlayerParam = null;
            }
        }
        /// <summary>
        /// Disposes and removes every queued frame under the lock. Pooled frames are not touched.
        /// </summary>
        private void ResetVideoBuffer()
        {
            lock (_lockVideoData)
            {
                while (_videoDataList.Count != 0)
                {
                    DataBuf data = _videoDataList.First.Value;
                    if (data != null) data.Dispose();
                    _videoDataList.RemoveFirst();
                }
            }
        }
        /// <summary>
        /// Requires _videoPlayer to exist. Run calls it at the start of every render thread.
        /// </summary>
        public VIDEO_RENDERER_TYPE GetRenderingOption(uint monitorIdx = 0)
        {
            return _videoPlayer.GetRendererType(PlayerHandle, monitorIdx);
        }
        public VIDEO_CODEC_TYPE GetVideoCodec()
        {
            // Defaults to H264 when no configuration exists.
            return PlayerParam != null ? PlayerParam.CodecType : VIDEO_CODEC_TYPE.H264;
        }
        public VIDEO_DECODER_TYPE GetDecoderType()
        {
            if (_videoPlayer == null || PlayerHandle == IntPtr.Zero)
                return VIDEO_DECODER_TYPE.UNKNOWN;
            return _videoPlayer.GetDecoderType(PlayerHandle);
        }
        public (bool bValid, VIDEO_COLOR_FORMAT_TYPE format) GetVideoColorFormat()
        {
            // The flag is false when no player handle exists, and the returned format then carries
            // no meaning.
            if (_videoPlayer == null || PlayerHandle == IntPtr.Zero)
                return (false, VIDEO_COLOR_FORMAT_TYPE.YUV420);
            return (true, PlayerParam.ColorFormatType);
        }
        public Size GetVideoSize()
        {
            if (PlayerParam == null)
                return new Size(0, 0);
            return new Size((int)PlayerParam.Width, (int)PlayerParam.Height);
        }
        public void Pause()
        {
            _pauseVideo = true;
        }
        public void Resume()
        {
            _pauseVideo = false;
        }
        /// <summary>
        /// The interval is in whole milliseconds: 30 FPS gives 1000 / 30 = 33 ms. fps 0 sets the
        /// next tick to 0, which Run treats as hold, so no frame is taken while the limit stays on.
        /// Disabling only clears the flag.
        /// </summary>
        public void LimitFPS(bool enable, int fps)
        {
            CLogger.LOG_INFO(ModuleName, "Limit FPS: {0},{1},{2}", enable ? 1 : 0, UIKey, fps);

            _limitFPS = enable;
            if (enable)
            {
                if (fps == 0)
                {
                    _limitFPSTickInterval = 0;
                    _limitFPSTickNext = 0;
                }
                else
                {
                    _limitFPSTickInterval = 1000 / fps;
                    _limitFPSTickNext = Environment.TickCount + _limitFPSTickInterval;
                }
            }
        }
        /// <summary>
        /// Attaches hWnd to one render slot. With no player, no handle or a zero window it logs an
        /// error instead.
        /// </summary>
        public void AttachRenderTarget(IntPtr hWnd, uint monitorIdx = 0)
        {
            if (_videoPlayer != null && PlayerHandle != IntPtr.Zero && hWnd != IntPtr.Zero)
            {
                _videoPlayer.AttachRenderTarget(PlayerHandle, monitorIdx, hWnd);

                CLogger.LOG_INFO(ModuleName, " dispID {0}, mID {2}, hwnd(0x{1,8:X8}) attached", DisplayId, (uint)hWnd, monitorIdx);
            }
            else
            {
                CLogger.LOG_ERR(ModuleName, " Failed to attach. vplayer:{0}, handle:{1,8:X8}, target:{2,8:X8}", _videoPlayer == null, PlayerHandle, hWnd);
            }
        }
        /// <summary>
        /// Same attach. For RDP passthrough it also tells the view the new target, the size for the
        /// slot and that it may play. Slot 0 gets the union size and slot n the matching monitor
        /// rectangle.
        /// </summary>
        public void AttachRenderTarget(string uiKey, IntPtr hWnd, uint monitorIdx = 0)
        {
            if (_videoPlayer != null && PlayerHandle != IntPtr.Zero && hWnd != IntPtr.Zero)
            {
                _videoPlayer.AttachRenderTarget(PlayerHandle, monitorIdx, hWnd);

                CLogger.LOG_INFO(ModuleName, " dispID {0}, mID {1}, hwnd(0x{2,8:X8}) attached, tab:{3}, rdp:{4}", DisplayId, monitorIdx, (uint)hWnd, uiKey, IsRDPPassthrough ? 1 : 0);

                if (IsRDPPassthrough)
                {
                    // Inform the latest render target and its resolution
                    // Useful only for RDP resolution change notifiation
                    PlayerRequest(MEDIA_PLAYER_REQ.VIDEO_TARGET_CHANGE, hWnd, uiKey);

                    // Inform the session view to change its layout.
                    if (monitorIdx <= 0)
                    {
                        // monitorIdx is unsigned, so this branch is slot 0 only. The union is
                        // recomputed from the saved layout.
                        GetUnionRectangle(true, _monitorLayoutList, out List<Rectangle> rectList, out Rectangle unionRect);
                        var rect = new Rectangle(unionRect.X, unionRect.Y, unionRect.Width, unionRect.Height);
                        PlayerRequest(MEDIA_PLAYER_REQ.VIDEO_RESOLUTION_CHANGE, rect, uiKey);
                        _videoSource.OnVideoResolutionChanged(uiKey, rect.Width, rect.Height);
                    }
                    else if ((monitorIdx - 1) < _monitorLayoutList.Count)
                    {
                        // Slot n reads monitor n - 1. An index past the layout sends no size but
                        // still sends ready-to-play.
                        var rectMonitor = new Rectangle(_monitorLayoutList[(int)monitorIdx - 1].Left, _monitorLayoutList[(int)monitorIdx - 1].Top, _monitorLayoutList[(int)monitorIdx - 1].Width, _monitorLayoutList[(int)monitorIdx - 1].Height);
                        PlayerRequest(MEDIA_PLAYER_REQ.VIDEO_RESOLUTION_CHANGE, rectMonitor, uiKey);
                        _videoSource.OnVideoResolutionChanged(uiKey, rectMonitor.Width, rectMonitor.Height);
                    }

                    PlayerRequest(MEDIA_PLAYER_REQ.VIDEO_READY_TO_PLAY, null, uiKey);
                }
            }
            else
            {
                CLogger.LOG_ERR(ModuleName, " Failed to attach. vplayer:{0}, handle:{1,8:X8}, target:{2,8:X8}", _videoPlayer == null, PlayerHandle, hWnd);
            }
        }
        public void DetachRenderTarget(uint monitorIdx = 0)
        {
            // Only _videoPlayer is checked, and the native result is only logged.
            if (_videoPlayer != null)
            {
                RESULT ret = _videoPlayer.DetachRenderTarget(PlayerHandle, monitorIdx);

                CLogger.LOG_INFO(ModuleName, " dispID {0}, monitor {1} detached, result:{2}", DisplayId, monitorIdx, (int)ret);
            }
        }
        public void RotateVideo(int angle, uint monitorIdx = 0)
        {
            if (_videoPlayer != null)
            {
                RESULT ret = RESULT.ERROR;
                // Only 0, 90, 180 and 270 are mapped. Any other angle makes no call and logs
                // ERROR.
                if (angle == 0)
                    ret = _videoPlayer.Rotate(PlayerHandle, monitorIdx, VIDEO_ROTATE_ANGLE.DEGREE_0);
                else if (angle == 90)
                    ret = _videoPlayer.Rotate(PlayerHandle, monitorIdx, VIDEO_ROTATE_ANGLE.DEGREE_90);
                else if (angle == 180)
                    ret = _videoPlayer.Rotate(PlayerHandle, monitorIdx, VIDEO_ROTATE_ANGLE.DEGREE_180);
                else if (angle == 270)
                    ret = _videoPlayer.Rotate(PlayerHandle, monitorIdx, VIDEO_ROTATE_ANGLE.DEGREE_270);

                CLogger.LOG_INFO(ModuleName, $" dispID {DisplayId}, rotate {angle}, result {ret}");
            }
        }
        public RESULT SetRenderRange(uint monitorIdx, VideoRect rect)
        {
            // Returns ERROR_UNINIT when no player exists; otherwise returns the player's own
            // result.
            if (_videoPlayer == null)
                return RESULT.ERROR_UNINIT;

            return _videoPlayer.SetRenderRange(PlayerHandle, monitorIdx, rect);
        }
        #endregion

        #region Pool
        // enqueue the data from the un-instanciate display id, it's the default that a display
        // waits for the session negotiation done then its UI view created.
        public static void PushToPool(byte[] data, int len, uint timestamp = 0, uint displayId = 0, uint multiVideoType = 0)
        {
            // The whole push runs under _lockPool, so PullFromPool can't remove a display's list
            // while a buffer is being added to it.
            lock (_lockPool)
            {
                DataBuf dataBuf = new DataBuf(len);
                Marshal.Copy(data, 0, dataBuf._dataPtr, len);
                dataBuf._dataLen = (uint)len;
                dataBuf._timestamp = timestamp;
                dataBuf._multiVideoType = multiVideoType;
                if (_poolUnhandledData.ContainsKey(displayId))
                {
                    _poolUnhandledData[displayId].Add(dataBuf);
                }
                else
                {
                    var dataBufs = new List<DataBuf>();
                    dataBufs.Add(dataBuf);
                    _poolUnhandledData.TryAdd(displayId, dataBufs);
                }
            }
        }
        /// <summary>
        /// Removes pooled frames for one display id, or for every id when displayId is 0xFFFFFFF0,
        /// the default DisplayId. It frees them when videoPlay is null, or else appends them to
        /// videoPlay's queue, which then owns them. Returns the buffer count over all pulled ids:
        /// id 0 with 3 buffers and id 1 with 2 return 5.
        /// </summary>
        public static int PullFromPool(uint displayId, VideoPlay videoPlay = null)
        {
            int totalStreamSize = 0;
            lock (_lockPool)
            {
                List<uint> ids = new List<uint>();
                if (displayId == 0xFFFFFFF0)
                {
                    foreach (uint id in _poolUnhandledData.Keys)
                    {
                        ids.Add(id);
                    }
                }
                else
                {
                    if (_poolUnhandledData.ContainsKey(displayId))
                    {
                        ids.Add(displayId);
                    }
                }

                CLogger.LOG_DEBUG($"VdoPlay", " number of video streams({0}) in pool", ids.Count);

                foreach (uint id in ids)
                {
                    CLogger.LOG_DEBUG($"VdoPlay", " try to pull did:{0}", id);

                    if (_poolUnhandledData.TryRemove(id, out List<DataBuf> dataBufs))
                    {
                        // totalStreamSize is a running total, so the log shows the count so far
                        // rather than a per-id count.
                        totalStreamSize += dataBufs.Count;

                        CLogger.LOG_INFO($"VdoPlay", " pull display {0} from pool, {1} records, player:{2}", id, totalStreamSize, videoPlay?.UIKey);

                        if (videoPlay == null)
                        {
                            foreach (DataBuf dataBuf in dataBufs)
                            {
                                dataBuf.Dispose();
                            }
                        }
                        else
                        {
                            foreach (DataBuf dataBuf in dataBufs)
                            {
                                videoPlay.Enqueue(dataBuf);
                            }
                        }
                    }
                }
            }
            return totalStreamSize;
        }
        #endregion

        #endregion

        #region Private Methods
        /// <summary>
        /// Render thread body. It drains the pool for this display, then loops through the pause
        /// and FPS gates, one control packet and one frame. A frame either triggers
        /// re-initialisation, in which case it is put back and the loop ends, or is presented and
        /// disposed. After the loop, re-initialisation runs on this thread and starts the next one;
        /// otherwise the state becomes Stopped.
        /// </summary>
        private void Run(uint resolutionWidth, uint resolutionHeight, DEV_TYPE devType, uint multiVideoType = 0)
        {
            int reservedFrames = PullFromPool(DisplayId, this);
            CLogger.LOG_DEBUG(ModuleName, "{0} frames reserved for did:{1}", reservedFrames, DisplayId);

            bool isFirstFrame = true;
            long presentTick;
            VideoFrameInfo frameInfo = null;
            bool reinit = false;
            bool fallbackToSoftware = false;
            bool resolutionChanged = false;
            uint newMultiVideoType = 0;
            bool wasPaused = false;

            // If the previous thread rendered with D3D11 and this one does not, the loop is
            // skipped. The current H265 and 444 flags are rebuilt into newMultiVideoType, and the
            // player is re-initialised on SpareTarget. frameInfo stays null, so the thread's
            // starting size is reused.
            VIDEO_RENDERER_TYPE renderType = GetRenderingOption();
            if (_lastRenderType == VIDEO_RENDERER_TYPE.D3D11 && renderType != _lastRenderType)
            {
                if (PlayerParam?.CodecType == VIDEO_CODEC_TYPE.H265)
                    newMultiVideoType |= 2u;
                if (PlayerParam?.ColorFormatType == VIDEO_COLOR_FORMAT_TYPE.YUV444)
                    newMultiVideoType |= 16u;
                _renderTarget = SpareTarget;
                SpareTarget = IntPtr.Zero;
                reinit = true;
                fallbackToSoftware = true;
                CLogger.LOG_DEBUG(ModuleName, "HW rending falls back to SW.");
            }
            _lastRenderType = renderType;

            RESULT ret = RESULT.OK;
            while (!_stopRenderThread)
            {
                if (fallbackToSoftware)
                    break;

                if (_pauseVideo)
                {
                    wasPaused = true;
                    Thread.Sleep(1);
                    continue;
                }

                // After a pause, frames pooled in the meantime are pulled again. wasPaused stays
                // set until the next frame's ack reports it.
                if (wasPaused)
                {
                    PullFromPool(DisplayId, this);
                }

                if (_limitFPS)
                {
                    // The next tick advances from its previous value rather than from now, so a
                    // late loop takes frames back to back until it catches up.
                    if (_limitFPSTickNext == 0 || Environment.TickCount < _limitFPSTickNext)
                    {
                        Thread.Sleep(1);
                        continue;
                    }
                    _limitFPSTickNext += _limitFPSTickInterval;
                }

                lock (_lockPlayerCommand)
                {
                    // Only RDPResolutionChange is acted on, with the width from the high word and
                    // the height from the low word of wParam. Any other packet is removed without
                    // effect.
                    if (_queuePlayerCommands.TryDequeue(out PlayerCommandPacket pkt) && pkt.Cmd == PlayerCommand.RDPResolutionChange)
                    {
                        ReinitRenderParam(Win32.HiWord(pkt.wParam), Win32.LoWord(pkt.wParam));
                        continue;
                    }
                }

                DataBuf dataBuf = null;
                lock (_lockVideoData)
                {
                    if (_videoDataList.Count > 0)
                    {
                        dataBuf = _videoDataList.First.Value;
                        _videoDataList.RemoveFirst();
                    }
                }

                if (dataBuf == null)
                {
                    // The 1 ms wait keeps the loop responsive to stop and pause. The manual event
                    // is reset here after it wakes.
                    if (_videoDataEvent.WaitOne(1))
                        _videoDataEvent.Reset();
                    continue;
                }

                // Bit 1 is the sender's request for re-initialisation.
                if ((dataBuf._multiVideoType & 1u) != 0)
                {
                    _stopRenderThread = true;
                    reinit = true;
                    CLogger.LOG_DEBUG(ModuleName, " video reinit, did:{0}, ts={1}", DisplayId, dataBuf._timestamp);
                }

                // Each taken frame is acknowledged, even one that will be put back for
                // re-initialisation.
                _videoSource.SendVideoAck(DisplayId, wasPaused);
                wasPaused = false;

                bool isH265 = (dataBuf._multiVideoType & 2u) != 0;
                // Only the H265 bit selects the parser, so any other stream, RDP included, is
                // parsed as H264.
                _videoPlayer.ParseFrameInfo(isH265 ? VIDEO_CODEC_TYPE.H265 : VIDEO_CODEC_TYPE.H264, dataBuf._dataPtr, dataBuf._dataLen, out frameInfo);
                if (frameInfo.IsIFrame > 0)
                {
                    if (frameInfo.GotSPS > 0 && !IsRDPPassthrough)
                    {
                        // Example: an SPS of 1280 x 720 on a thread started at 1920 x 1080 stops
                        // the loop and re-initialises at 1280 x 720.
                        if (frameInfo.Width != resolutionWidth || frameInfo.Height != resolutionHeight)
                        {
                            CLogger.LOG_DEBUG(ModuleName, "resolution:{0}x{1}>{2}x{3}", resolutionWidth, resolutionHeight, frameInfo.Width, frameInfo.Height);
                            _stopRenderThread = true;
                            reinit = true;
                            resolutionChanged = true;
                        }
                    }
                    if (frameInfo.VideoSignalTypePresentFlag > 0)
                    {
                        VIDEO_COLOR_SPACE_TYPE colorSpaceType = CheckVideoFrameColorSpace(frameInfo);
                        if (colorSpaceType != VideoColorSpaceType)
                        {
                            CLogger.LOG_INFO(ModuleName, "Color space changed, from {0} to {1}",
                                VideoColorSpaceType == VIDEO_COLOR_SPACE_TYPE.BT601 ? "601" : "709",
                                colorSpaceType == VIDEO_COLOR_SPACE_TYPE.BT601 ? "601" : "709");
                            VideoColorSpaceType = colorSpaceType;
                            reinit = true;
                        }
                    }
                }

                bool isPlayerH265 = PlayerParam?.CodecType == VIDEO_CODEC_TYPE.H265;
                bool is444 = (dataBuf._multiVideoType & 16u) != 0;
                bool isPlayer444 = PlayerParam?.ColorFormatType == VIDEO_COLOR_FORMAT_TYPE.YUV444;
                // Checked on every frame, not only on I-frames: a switch between H264 and H265, or
                // between 420 and 444, needs a new player.
                if (isH265 != isPlayerH265 || is444 != isPlayer444)
                {
                    CLogger.LOG_DEBUG(ModuleName, "265:{0}>{1},444:{2}>{3}", isPlayerH265, isH265, isPlayer444, is444);
                    _stopRenderThread = true;
                    reinit = true;
                }

                if (reinit)
                {
                    // keep the frame for the re-initialized player
                    dataBuf._multiVideoType &= 0xFFFFFFFE;
                    newMultiVideoType = dataBuf._multiVideoType;
                    EnqueueWithPriority(dataBuf);
                    break;
                }

                UpdateBenchmark(isFirstFrame, dataBuf._timestamp, dataBuf._dataLen);

                if (IsWritingVideoPerformance)
                {
                    long startTick = 0;
                    Win32.QueryPerformanceCounter(ref startTick);
                    _videoPlayer.PresentVideo(PlayerHandle, dataBuf._dataPtr, dataBuf._dataLen, out presentTick);
                    dataBuf._dataLen = 0;
                    long diff = presentTick - startTick;
                    // Converts counter ticks to microseconds. With a 10,000,000 Hz frequency,
                    // 50,000 ticks give 5,000 us.
                    diff = diff * 1000000 / PerformanceCounter.Frequency;
                    SetVideoPerformanceFrameInfo(dataBuf._timestamp, diff);
                }
                else
                {
                    ret = _videoPlayer.PresentVideo(PlayerHandle, dataBuf._dataPtr, dataBuf._dataLen, out presentTick);
                    if (ret != RESULT.OK)
                    {
                        CLogger.LOG_ERR(ModuleName, " present video error:{0}", (int)ret);
                    }
                    // On a decoder size change the native handle is kept and only the render
                    // ranges change, and the first-frame step is skipped for this frame. If the
                    // new size can't be read, the frame falls through and is disposed normally.
                    if (ret == RESULT.ERROR_DECODER_SIZE_CHANGED)
                    {
                        if (_videoPlayer.GetChangedSize(PlayerHandle, out uint changedWidth, out uint changedHeight) == RESULT.OK)
                        {
                            ReinitRenderParam(changedWidth, changedHeight);
                            dataBuf.Dispose();
                            continue;
                        }
                    }
                    else
                    {
                        dataBuf._dataLen = 0;
                    }
                }

                // Runs once per render thread, so each re-initialisation reports Playing and
                // ready-to-play again.
                if (isFirstFrame)
                {
                    CLogger.LOG_INFO(ModuleName, "Decode 1st frame did:{0}, ts:{1}", DisplayId, dataBuf._timestamp);
                    State = PlayerState.Playing;
                    PlayerRequest(MEDIA_PLAYER_REQ.VIDEO_READY_TO_PLAY);
                    isFirstFrame = false;
                }
                dataBuf.Dispose();
            }

            if (reinit)
            {
                if (frameInfo != null && !IsRDPPassthrough)
                {
                    var rect = new Rectangle(0, 0, frameInfo.Width, frameInfo.Height);
                    PlayerRequest(MEDIA_PLAYER_REQ.VIDEO_RESOLUTION_CHANGE, rect);
                }
                State = PlayerState.Pause;

                // Recording state is read before the handle is replaced, so raw-frame delivery can
                // be turned on again for the new handle.
                bool isRecording = _videoSource.IsSessionRecording(UIKey);
                if (!IsRDPPassthrough && resolutionChanged && frameInfo != null)
                {
                    _videoSource.OnVideoResolutionChanged(UIKey, frameInfo.Width, frameInfo.Height);
                    if (_monitorLayoutList.Count > 0)
                    {
                        // The first monitor rectangle takes the new size so that the ReinitPlayer
                        // call below builds its layout from it.
                        _monitorLayoutList[0] = new Rectangle(_monitorLayoutList[0].X, _monitorLayoutList[0].Y, frameInfo.Width, frameInfo.Height);
                    }
                    ReinitPlayer(_renderTarget, (uint)frameInfo.Width, (uint)frameInfo.Height, newMultiVideoType, devType);
                }
                else
                {
                    // Without an SPS size change, the thread's starting size is reused.
                    _videoSource.OnVideoResolutionChanged(UIKey, (int)resolutionWidth, (int)resolutionHeight);
                    ReinitPlayer(_renderTarget, resolutionWidth, resolutionHeight, newMultiVideoType, devType);
                }

                if (isRecording)
                {
                    CallbackVideoRaw(true);
                }
                if (fallbackToSoftware)
                {
                    PlayerRequest(MEDIA_PLAYER_REQ.VIDEO_TARGET_CHANGE, _renderTarget);
                }
            }
            else
            {
                State = PlayerState.Stopped;
            }
        }
        /// <summary>
        /// Returns BT709 only when conversion is enabled and the frame carries a color description
        /// with matrix coefficients equal to 1. Otherwise it returns DefaultVideoColorSpaceType,
        /// which InitVideo may have set to BT709 for some device types.
        /// </summary>
        VIDEO_COLOR_SPACE_TYPE CheckVideoFrameColorSpace(VideoFrameInfo frameInfo)
        {
            var retColorSpaceType = DefaultVideoColorSpaceType;
            if (EnableColorSpaceConversion &&
                frameInfo.VideoSignalTypePresentFlag > 0 &&
                frameInfo.ColourDescriptionPresentFlag > 0 &&
                frameInfo.MatrixCoefficients == 1)
            {
                retColorSpaceType = VIDEO_COLOR_SPACE_TYPE.BT709;
            }
            return retColorSpaceType;
        }
        #endregion
    }
}
