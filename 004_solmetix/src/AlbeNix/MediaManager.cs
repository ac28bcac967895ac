/*
 * Keeps one VideoPlay per UI key in a concurrent dictionary and routes UI calls to it, either by
 * that key or by the display id each player was created with. AddVideo builds a player, registers
 * it with the shared IVideoSource and starts it on a window. The Remove methods and Dispose stop
 * players and unregister them, and ReassignVideo moves a registration to another display id.
 * Display-id queries fall back to the first stored player and then to fixed defaults, so they
 * return a value even with no match. A resolution change reaches a player as a PlayerCommandPacket
 * that packs width and height into one word.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using solmetix.Iris;
using solmetix.Log;
using solmetix.Sessions;

namespace AlbeNix
{
    public class MediaManager : ILogSource, IDisposable
    {
        public string ModuleName => "MediaMgr";
        public IVideoSource VideoSource { get; private set; }
        public int PlayerCount => _playerDict.Count;
        /// <summary>
        /// When true, a UI key with no player of its own is served by the first stored player (see
        /// the string GetPlayer).
        /// </summary>
        public bool SingleStreamMultiMonitorMode { get; set; } = false;

        private SessionCtrl _sessionCtrl;
        /// <summary>
        /// Keyed by UI key; each VideoPlay also carries its own DisplayId, which the uint lookups
        /// scan for.
        /// </summary>
        private ConcurrentDictionary<string, VideoPlay> _playerDict = new ConcurrentDictionary<string, VideoPlay>();
        public MediaManager(IVideoSource videoSource)
        {
            VideoSource = videoSource;
        }

        /// <summary>
        /// Linear scan for the first player whose DisplayId matches; Enumerable.First throws when
        /// none does, and that is caught and turned into null. 0xFFFFFFF0, the id every
        /// UnregisterVideoListener call here passes, is rejected before the scan.
        /// </summary>
        private KeyValuePair<string, VideoPlay>? GetPlayer(uint displayId)
        {
            if (0xFFFFFFF0 == displayId)
                return null;
            KeyValuePair<string, VideoPlay>? player = null;
            try
            {
                player = _playerDict.First(pair => pair.Value.DisplayId == displayId);
            }
            catch (Exception)
            {
                CLogger.LOG_DEBUG(ModuleName, $" did {displayId} not found");
            }

            return player;
        }
        private KeyValuePair<string, VideoPlay>? GetPlayer(string uiKey)
        {
            // An empty key or empty dictionary returns null at once; the count check also
            // guarantees that the fallback First() in the catch below has an entry to return.
            if (uiKey == string.Empty || _playerDict.Count == 0)
                return null;
            KeyValuePair<string, VideoPlay>? player = null;
            try
            {
                player = _playerDict.First(pair => pair.Key == uiKey);
            }
            catch (Exception)
            {
                CLogger.LOG_DEBUG(ModuleName, $" did for ui {uiKey} not found");
                // With no exact key match, single-stream mode hands back whichever entry the
                // dictionary enumerates first, so every UI key drives the same player.
                if (SingleStreamMultiMonitorMode)
                {
                    player = _playerDict.First();
                }
            }

            return player;
        }

        public void AssignSessionCtrl(SessionCtrl sessionCtrl)
        {
            _sessionCtrl = sessionCtrl;
        }

        /// <summary>
        /// Does nothing if the key already has a player and returns true in every case, so the
        /// result can't tell a new player from an existing one. Settings go in through the
        /// initializer before the player is registered or initialized.
        /// </summary>
        public bool AddVideo(uint displayId, IntPtr hWnd, List<Rectangle> monitorLayoutList, bool forceSoftwareMode, string uiKey, DEV_TYPE devType
            , bool enableH265, bool enableColorSpaceConversion, bool enableCustomColorSpace, IntPtr hWndSpare = default)
        {
            if (!_playerDict.ContainsKey(uiKey))
            {
                var player = new VideoPlay(displayId, uiKey, VideoSource)
                {
                    ForceSoftwareMode = forceSoftwareMode,
                    EnableH265 = enableH265,
                    SpareTarget = hWndSpare,
                    EnableColorSpaceConversion = enableColorSpaceConversion,
                    EnableCustomColorSpace = enableCustomColorSpace,
                };

                _playerDict.TryAdd(uiKey, player);
                if (VideoSource != null)
                {
                    // The listener is removed from 0xFFFFFFF0 before it is registered for the
                    // given display id; with no video source the player is still stored and
                    // initialized.
                    VideoSource.UnregisterVideoListener(player, 0xFFFFFFF0);
                    VideoSource.RegisterVideoListener(player, displayId);
                }
                // Initialization runs with monitor index 0, after the player is already stored and
                // registered.
                player.InitVideo(hWnd, monitorLayoutList, devType, 0);
                VideoSource?.ShowWatermark(uiKey);
            }

            return true;
        }

        /// <summary>
        /// Finds the player by display id, removes it by its key and stops it. If another caller
        /// removed that key first, TryRemove fails and nothing is stopped or unregistered. Here the
        /// player is stopped before it is unregistered, the reverse of the uiKey overload.
        /// </summary>
        public bool RemoveVideo(uint displayId)
        {
            bool ret = false;
            VideoPlay player = null;
            var playerPair = GetPlayer(displayId);
            if( playerPair != null)
                if (_playerDict.TryRemove(playerPair.Value.Key, out player))
                {
                    player.Stop();
                    ret = true;
                }

            if(ret && VideoSource != null)
            {
                VideoSource.UnregisterVideoListener(player, 0xFFFFFFF0);
            }
            return ret;
        }

        /// <summary>
        /// Unregisters from the video source first, then stops the player; returns false when the
        /// key has no player.
        /// </summary>
        public bool RemoveVideo(string uiKey)
        {
            bool ret = false;
            VideoPlay player = null;
            if (_playerDict.ContainsKey(uiKey))
                if (_playerDict.TryRemove(uiKey, out player))
                {
                    if (VideoSource != null)
                    {
                        VideoSource.UnregisterVideoListener(player, 0xFFFFFFF0);
                    }
                    player.Stop();
                    ret = true;
                }

            return ret;
        }

        /// <summary>
        /// Returns false with no video source or when the key has no player; only the missing-key
        /// case is logged.
        /// </summary>
        public bool ReassignVideo(string uiKey, uint displayIdNew)
        {
            bool ret = false;
            if(VideoSource != null)
            {
                if (_playerDict.ContainsKey(uiKey))
                {
                    var player = _playerDict[uiKey];
                    VideoSource.UnregisterVideoListener(player, 0xFFFFFFF0);
                    VideoSource.RegisterVideoListener(player, displayIdNew);
                    ret = true;
                }
                else
                {
                    CLogger.LOG_DEBUG(ModuleName, " failed to reassign to {0}({1})", displayIdNew, uiKey);
                }
            }
            return ret;
        }

        public void Dispose()
        {
            // ConcurrentDictionary.Keys returns a snapshot, so removing entries inside the loop is
            // allowed; each player is unregistered and stopped.
            foreach (var key in _playerDict.Keys)
            {
                RemoveVideo(key);
            }
        }

        public void UpdateVideoSize(string uiKey)
        {
            var player = GetPlayer(uiKey);
            player?.Value.UpdateSize();
        }

        public void CallbackRawData(string uiKey, bool start)
        {
            var player = GetPlayer(uiKey);
            player?.Value.CallbackVideoRaw(start);
        }

        /// <summary>
        /// Builds a throwaway Player whose log callback forwards messages at info level and whose
        /// frame and error callbacks do nothing. It asks that player about H.265 support on the
        /// given adapter and then disposes it. With withYUV444 the question goes through
        /// IsYUV444Supported for H.265, and its out value is discarded.
        /// </summary>
        public bool IsH265Supported(uint adapterIdx = 0xFFFE, bool withYUV444 = false)
        {
            var player = new Player(withYUV444, (string msg) => {
                CLogger.LOG_INFO(ModuleName, msg ?? "");
            }, (IntPtr obj, VIDEO_DATA_FORMAT_TYPE format, uint monitorIdx, IntPtr data, uint pitch,
                uint width, uint height) => {

            }, (IntPtr obj, RESULT err)
            => {
            });

            bool ret = false;
            if (withYUV444)
            {
                ret = player.IsYUV444Supported(VIDEO_CODEC_TYPE.H265, adapterIdx, out var _);
            }
            else
            {
                ret = player.IsH265Supported(adapterIdx);
            }
            player.Dispose();
            return ret;
        }

        /// <summary>
        /// This getter and the four below look up with fallback to the first player. They return
        /// their default (UNKNOWN, H264, (false, YUV420) or a 0x0 size) only when no player exists
        /// at all.
        /// </summary>
        public VIDEO_RENDERER_TYPE GetVideoRenderingOption(uint displayId)
        {
            VIDEO_RENDERER_TYPE ty = FindByDisplayId(displayId, true)?.GetRenderingOption(0) ?? VIDEO_RENDERER_TYPE.UNKNOWN;
            return ty;
        }

        public VIDEO_CODEC_TYPE GetVideoCodec(uint displayId)
        {
            VIDEO_CODEC_TYPE ty = FindByDisplayId(displayId, true)?.GetVideoCodec() ?? VIDEO_CODEC_TYPE.H264;
            return ty;
        }

        public VIDEO_DECODER_TYPE GetVideoDecoderType(uint displayId)
        {
            VIDEO_DECODER_TYPE ty = FindByDisplayId(displayId, true)?.GetDecoderType() ?? VIDEO_DECODER_TYPE.UNKNOWN;
            return ty;
        }

        public (bool, VIDEO_COLOR_FORMAT_TYPE) GetVideoColorFormat(uint displayId)
        {
            (bool, VIDEO_COLOR_FORMAT_TYPE) ty = FindByDisplayId(displayId, true)?.GetVideoColorFormat() ?? (false, VIDEO_COLOR_FORMAT_TYPE.YUV420);
            return ty;
        }

        public Size GetVideoSize(uint displayId)
        {
            var ty = FindByDisplayId(displayId, true)?.GetVideoSize() ?? new Size(0, 0);
            return ty;
        }

        /// <summary>
        /// An exact display-id match comes first. With returnFirstOneIfNotFound and at least one
        /// player, an unmatched id, including 0xFFFFFFF0, yields the first enumerated player
        /// instead of null.
        /// </summary>
        private VideoPlay FindByDisplayId(uint displayId, bool returnFirstOneIfNotFound = false)
        {
            VideoPlay p = null;
            var player = GetPlayer(displayId);
            if (player != null)
            {
                p = player.Value.Value;
            }
            if(p == null && returnFirstOneIfNotFound) 
                if(_playerDict.Count > 0)
            {
                p = _playerDict.First().Value;
            }

            return p;
        }

        public void PauseVideo(string uiKey)
        {
            var player = GetPlayer(uiKey);
            player?.Value.Pause();

            // Logged even when no player was found for the key.
            CLogger.LOG_DEBUG(ModuleName, "Pause UIKey:" + uiKey);
        }

        public void ResumeVideo(string uiKey)
        {
            var player = GetPlayer(uiKey);
            player?.Value.Resume();

            CLogger.LOG_DEBUG(ModuleName, "Resume UIKey:" + uiKey);
        }

        public void LimitFPS(string uiKey, bool enable, int fps = 0)
        {
            var player = GetPlayer(uiKey);
            player?.Value.LimitFPS(enable, fps);
        }

        public void RotateVideo(string uiKey, int angle)
        {
            var player = GetPlayer(uiKey);
            player?.Value.RotateVideo(angle, 0);
        }

        /// <summary>
        /// Static on VideoPlay, so the data goes to the pool without any player lookup in this
        /// class.
        /// </summary>
        public void PushToPool(byte[] data, int len, uint timestamp = 0, uint displayId = 0, uint multiVideoType = 0)
        {
            VideoPlay.PushToPool(data, len, timestamp, displayId, multiVideoType);
        }

        /// <summary>
        /// An empty uiKey picks the first player, while any other key needs an exact match, without
        /// the single-stream fallback that GetPlayer applies. An empty key with no players does
        /// nothing.
        /// </summary>
        public void PullFromPool(uint displayId, string uiKey = "")
        {
            VideoPlay player = null;
            if (uiKey == "" && _playerDict.Count > 0)
            {
                player = _playerDict.First().Value;
            }
            else
            {
                if (_playerDict.ContainsKey(uiKey))
                    player = _playerDict[uiKey];
            }

            if (player != null)
                VideoPlay.PullFromPool(displayId, player);
        }

        public void AttachRenderTarget(string uiKey, IntPtr hWnd, uint monitorIdx = 0)
        {
            // A zero handle is rejected and logged before the lookup.
            if (hWnd == IntPtr.Zero)
            {
                CLogger.LOG_ERR(ModuleName, "Failed to attach target because target is null");
                return;
            }
            // GetPlayer applies the single-stream fallback, so in that mode an unknown key
            // attaches to the first player.
            var player = GetPlayer(uiKey);
            if (player == null)
            {
                CLogger.LOG_ERR(ModuleName, "[Tab:{0}] Failed to attach target because player not found.", uiKey);
                return;
            }
            player.Value.Value.AttachRenderTarget(uiKey, hWnd, monitorIdx);
        }

        public void DetachRenderTarget(string uiKey, uint monitorIdx = 0)
        {
            var player = GetPlayer(uiKey);
            if (player == null)
            {
                CLogger.LOG_ERR(ModuleName, "[Tab:{0}] Failed to detach target because player not found.", uiKey);
                return;
            }
            player.Value.Value.DetachRenderTarget(monitorIdx);
        }

        public void SetSpareVideoWnd(string uiKey, IntPtr hWnd)
        {
            var player = GetPlayer(uiKey);
            // Silently does nothing when no player is found.
            if (player.HasValue)
            {
                player.Value.Value.SpareTarget = hWnd;
            }
        }

        /// <summary>
        /// Only players present at this moment get the flag; AddVideo doesn't set it on players
        /// created later.
        /// </summary>
        public void StartVideoPerformance(bool start)
        {
            foreach (var pair in _playerDict)
            {
                pair.Value.IsWritingVideoPerformance = start;
            }
        }

        public void ResizeResolution(string uiKey, int w, int h)
        {
            var player = GetPlayer(uiKey);
            // Width and height are cast to uint, packed by PlayerCommandPacket and queued on the
            // player rather than applied directly.
            player?.Value.Enqueue(new PlayerCommandPacket(PlayerCommand.RDPResolutionChange, (uint)w, (uint)h));
        }
    }

    /// <summary>
    /// Command queued to a player, with two word-sized parameters.
    /// </summary>
    public class PlayerCommandPacket
    {
        public PlayerCommandPacket()
        {
            Cmd = PlayerCommand.RDPResolutionChange;
            // Without arguments the packet is a resolution change with both parameters zero.
            wParam = lParam = 0;
        }


        public PlayerCommandPacket(PlayerCommand cmd, uint w, uint h)
        {
            Cmd = cmd;
            // & binds tighter than |, so width fills the high 16 bits and height the low 16. For
            // example, w=1920 (0x780) and h=1080 (0x438) give 0x07800438. Values above 65535 lose
            // their upper bits.
            wParam = (w << 16) & 0xFFFF0000 | (h & 0x0000FFFF);
            lParam = 0;
        }

        public PlayerCommand Cmd { get; set; }
        public uint wParam { get; set; }
        public uint lParam { get; set; }
    }
}
