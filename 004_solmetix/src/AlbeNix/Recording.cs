/*
 * Records screen video sessions to WebM files, with one RecordingTask per UI key held by
 * RecordingManager under a single lock. Callers start a task and then push raw NV12 frames through
 * AddVideo. Each task copies frames into a small queue, and its own worker thread converts them to
 * I420, encodes them with a VP8 or VP9 encoder and writes them through one muxer per monitor
 * index. Pause and Resume shift the timestamp base so paused time is left out, and a resize on
 * resume rebuilds the encoder and inserts a black key frame. When a worker stops on its own, its
 * key reaches IVideoRecord.OnRecordingError; disposing the manager stops every task and then trims
 * old recordings to the MaxSize budget.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics.Eventing.Reader;
using System.Drawing;
using System.IO;
using System.Runtime.InteropServices;
using System.Runtime.Remoting.Metadata.W3cXsd2001;
using System.Text;
using System.Threading;
using solmetix.definitions;
using solmetix.Log;
using solmetix.Sessions.Kibana;
using solmetix.Utilities;

namespace AlbeNix
{
    /// <summary>
    /// Display names ordered by position, starting with the placeholder "--".
    /// </summary>
    static class VideoDecoderTypeString
    {
        public static List<String> Table = new List<String> { "--", "NVIDIA", "AMD", "INTEL", "Software", "Dummy" };
    }
    
    /// <summary>
    /// Display names ordered by position, starting with the placeholder "--".
    /// </summary>
    static class VideoRenderTypeString
    {
        public static List<String> Table = new List<String> { "--", "D3D_YUV-2", "D3D9_YUV", "D3D9_RGB", "Software" };
    }

    public class RecordingManager : IDisposable, ILogSource
    {
        /// <summary>
        /// Guards _tasks. Each public method that reads or changes the dictionary takes it, and
        /// Dispose holds it through the whole cleanup, including the file trimming.
        /// </summary>
        private readonly object _lock = new object();
        /// <summary>
        /// Active tasks keyed by uiKey; Start refuses a key already present, so there is at most
        /// one task per key.
        /// </summary>
        private Dictionary<string, RecordingTask> _tasks = new Dictionary<string, RecordingTask>();
        /// <summary>
        /// Receives the uiKey of any task whose worker thread ended without being asked to stop.
        /// </summary>
        private IVideoRecord _videoRecord;

        // ILogSource
        public virtual string ModuleName { get { return "RecMgr"; } }

        // properties
        public string Path { get; set; } = string.Empty;
        /// <summary>
        /// Sanitized the same way in Dispose and in each task, so the file names that tasks write
        /// can be matched again when trimming.
        /// </summary>
        public string SPID { get; set; } = string.Empty;
        /// <summary>
        /// Disk budget in megabytes for kept recordings matching SPID; zero or less turns trimming
        /// off in Dispose.
        /// </summary>
        public int MaxSize { get; set; }
        /// <summary>
        /// Chooses VP9 over VP8, for both the encoder and the WebM track, in tasks started after it
        /// is set.
        /// </summary>
        public bool VP9 { get; set; }

        // private class
        private class RecordingFileInfo
        {
            public string PathName { get; set; } = string.Empty;
            /// <summary>
            /// Length in bytes, read when the file is found; Dispose adds these up to decide which
            /// files to keep.
            /// </summary>
            public long Size { get; set; }
        }

        public RecordingManager(IVideoRecord videoRecord)
        {
            _videoRecord = videoRecord;
        }

        // IDisposable
        public void Dispose()
        {
            // Holding the lock keeps Start from adding a new task while the tasks are disposed and
            // the files removed.
            lock (_lock)
            {
                foreach (var task in _tasks)
                {
                    // Each task sets its stop flag and joins its worker here, then disposes its
                    // muxers, before the folder scan below runs.
                    task.Value.Dispose();
                }
                _tasks.Clear();

                if(MaxSize > 0)
                {
                    List<RecordingFileInfo> fileList = new List<RecordingFileInfo>();
                    // The pattern turns path-unsafe characters, '@' and '.' into '_', which
                    // matches how RecordingTask builds the SPID part of each file name.
                    SearchWebM(Path, fileList, StringOperation.ReplacePattern(SPID, "[\\\\/:*?\"<>|@.\"]", "_"), "webm");
                    // Sorts in reverse order of full path. Task file names start with the SPID and
                    // then the yyyyMMdd_HHmmss start time, so recordings in the same folder sort
                    // newest first and the oldest are the ones deleted.
                    fileList.Sort((RecordingFileInfo x, RecordingFileInfo y) => -x.PathName.CompareTo(y.PathName));

                    // Megabytes to bytes, done in long so large budgets don't overflow: MaxSize
                    // 100 gives 104,857,600.
                    var sizeAll = MaxSize * 1024L * 1024L;
                    long sizeDelAccumulate = 0;
                    foreach (var file in fileList)
                    {
                        // The check comes before the current file is added, so the file that
                        // crosses the budget is still kept. With a 100 MB budget and files of 60,
                        // 50 and 30 MB in sorted order, 60 is kept (total 60) and 50 is kept
                        // (total 110). Only then does 110 exceed 100, so the 30 MB file is
                        // deleted.
                        if (sizeDelAccumulate > sizeAll)
                        {
                            try
                            {
                                // A file that can't be deleted, for example one still open
                                // elsewhere, is skipped and the loop continues with the next.
                                File.Delete(file.PathName);
                            }
                            catch (Exception e)
                            {

                            }
                        }
                        else
                        {
                            sizeDelAccumulate += file.Size;
                        }
                    }
                }

            }
        }
        /// <summary>
        /// Depth-first search from path that adds each file whose full path contains spid and whose
        /// lowercased extension contains ext. Listing files and listing subfolders sit in separate
        /// try blocks, so a folder whose files can't be read is still descended into, and an
        /// unreadable branch is left out.
        /// </summary>
        private void SearchWebM(string path, List<RecordingFileInfo> fileList, string spid, string ext)
        {
            try
            {
                var files = Directory.GetFiles(path);
                foreach(var pathFile in files)
                {
                    // The match is on the whole path, so a folder whose name contains spid makes
                    // all of its webm files match.
                    if(pathFile.Contains(spid) && System.IO.Path.GetExtension(pathFile).ToLower().Contains(ext))
                    {
                        RecordingFileInfo fileInfo = new RecordingFileInfo();
                        fileInfo.PathName = pathFile;
                        // If a file vanishes between listing and this read, the exception ends the
                        // listing of the rest of this folder's files, but subfolders are still
                        // searched.
                        fileInfo.Size = new FileInfo(pathFile).Length;
                        fileList.Add(fileInfo);
                    }
                }
            }
            catch
            {

            }
            try
            {
                var paths = Directory.GetDirectories(path);
                foreach (var pathFile in paths)
                {
                    SearchWebM(pathFile, fileList, spid, ext);
                }
            }
            catch
            {

            }
        }

        // public
        public bool Start(string streamerName, uint displayID, string uiKey, int width, int height)
        {
            lock (_lock)
            {
                try
                {
                    // If the folder can't be created, the exception text is logged and Start
                    // returns false without creating a task.
                    if (!Directory.Exists(Path))
                    {
                        Directory.CreateDirectory(Path);
                    }
                }
                catch (Exception e)
                {
                    CLogger.LOG_INFO(ModuleName, $"start recording - {uiKey}, failed to create folder '{Path}', " + e.ToString());
                    return false;
                }
                // A duplicate key is refused rather than replacing the stored task, which would
                // leave the old task's thread and files with no owner.
                if (_tasks.ContainsKey(uiKey))
                {
                    CLogger.LOG_INFO(ModuleName, $"start recording - {uiKey}, id exists");
                    return false;
                }

                // The task starts its worker thread inside its constructor. The log callback tags
                // messages with this manager's module name, and the error callback, run on the
                // worker thread, passes the task's uiKey to _videoRecord.
                var task = new RecordingTask(Path, VP9, SPID, streamerName, displayID, uiKey, width, height,
                    msg =>
                    {
                        CLogger.LOG_INFO(ModuleName, msg);
                    },
                    key =>
                    {
                        _videoRecord.OnRecordingError(key);
                    }
                );
                // IsReady is false when the encoder couldn't be set up. Such a task has no worker
                // thread and is disposed here instead of being stored.
                if(task.IsReady)
                {
                    CLogger.LOG_INFO(ModuleName, $"start recording - {uiKey}");
                    _tasks[uiKey] = task;
                    return true;
                }
                else
                {
                    CLogger.LOG_INFO(ModuleName, $"start recording - {uiKey}, task error");
                    task.Dispose();
                    return false;
                }    
            }
        }
        /// <summary>
        /// Returns false for an unknown key. Otherwise the task copies the frame before it returns,
        /// so the caller may reuse data. A frame time of 0 makes the task stamp the frame from its
        /// own counter, and a width or height of 0 means the task's current size.
        /// </summary>
        public bool AddVideo(string uiKey, VIDEO_DATA_FORMAT_TYPE format, IntPtr data, uint pitch, uint width = 0, uint height = 0, uint monitorIdx = 0)
        {
            lock (_lock)
            {
                if (!_tasks.ContainsKey(uiKey))
                {
                    return false;
                }
                return _tasks[uiKey].AddFrame(format, data, pitch, 0, width, height, monitorIdx);
            }
        }
        public void Pause(string uiKey)
        {
            lock (_lock)
            {
                if (!_tasks.ContainsKey(uiKey))
                {
                    return;
                }
                // Only records the pause time; frames passed to AddVideo while paused are still
                // queued and encoded.
                _tasks[uiKey].Pause();
            }
        }
        public bool Resume(string uiKey, int width, int height)
        {
            lock (_lock)
            {
                if (!_tasks.ContainsKey(uiKey))
                {
                    return false;
                }
                // A changed size rebuilds the task's encoder, and the paused interval is removed
                // from later timestamps.
                return _tasks[uiKey].Restart(width, height);
            }
        }
        public bool IsRunning(string uiKey)
        {
            lock (_lock)
            {
                if (!_tasks.ContainsKey(uiKey))
                {
                    return false;
                }
                // True unless paused; a task whose worker has stopped with an error still reports
                // true here.
                return _tasks[uiKey].IsRunning();
            }
        }
        public bool Exist(string uiKey)
        {
            lock (_lock)
            {
                return _tasks.ContainsKey(uiKey);
            }
        }
        public void CheckDiskCapacity()
        {

        }
        /// <summary>
        /// Clears the caller's list, then adds one report per task while holding the lock, and
        /// returns whether any task exists.
        /// </summary>
        public bool GetKibanaReports(ref List<SessionRecordingReport.Param> reports)
        {
            reports.Clear();
            lock (_lock)
            {
                foreach(var task in _tasks)
                {
                    reports.Add(task.Value.GetKibanaReportParam());
                }
            }
            return (reports.Count>0);
        }

        // private class
        private class RecordingTask : IDisposable
        {
            /// <summary>
            /// Guards the frame queue and the timing fields, which callers and the worker thread
            /// share.
            /// </summary>
            private readonly object _lock = new object();
            /// <summary>
            /// Held by the worker around each check, convert and encode step, and by Restart while
            /// it rebuilds the encoder, so the two never touch the encoder at the same time.
            /// </summary>
            private readonly object _encoderLock = new object();

            private string _savePath;
            private bool _vp9;
            private string _spid;
            private string _streamerName;
            private uint _displayID;
            private string _uiKey;
            private int _width;
            private int _height;
            private Action<string> _cbLog;
            private Action<string> _cbError;
            /// <summary>
            /// Sent as ResultCode in the task's report.
            /// </summary>
            private int _internalError = 0;

            /// <summary>
            /// Taken when the task is created. Every file this task opens carries this time in its
            /// name, so files for all monitors of one task share it.
            /// </summary>
            private DateTime _startTime = System.DateTime.Now;
            private Thread _thread;
            /// <summary>
            /// Set only by Dispose. After its loop ends, the worker checks it to tell a requested
            /// stop from an exit on error.
            /// </summary>
            private bool _stopThread;

            /// <summary>
            /// One muxer for each monitor index from 0 to 15. Each opens its file lazily, when the
            /// first frame for that index arrives.
            /// </summary>
            private List<Webm.Muxer> _muxer = new List<Webm.Muxer>();
            /// <summary>
            /// Track number for each monitor, as returned by AddVideoTrack; 0 marks a failure.
            /// </summary>
            private UInt64[] _videoTrackIndex = new UInt64[16];
            private Vpx.Encoder _encoder;
            /// <summary>
            /// Starts true so the first queued frame is a key frame; Restart and AddBlackFrame set
            /// it again after a resize.
            /// </summary>
            private bool _forceKeyFrame = true;
            private int _frameCount = 0;
            private Queue<VpxFrame> _frameQueue = new Queue<VpxFrame>();
            /// <summary>
            /// Cap on queued frames. AddFrame drops frames beyond it unless a key frame is pending.
            /// </summary>
            private int _frameQueueMaxSize = 5;
            private PerformanceCounter _timeCounter = new PerformanceCounter();
            /// <summary>
            /// Counter time recorded by Pause; 0 means the task is not paused, which IsRunning
            /// relies on.
            /// </summary>
            private UInt64 _timePause = 0;
            /// <summary>
            /// Total paused milliseconds, subtracted from counter-based frame times.
            /// </summary>
            private UInt64 _timeBase = 0;
            /// <summary>
            /// Time of the last queued frame; AddBlackFrame stamps the black frame with it.
            /// </summary>
            private UInt64 _timeLast = 0;

            /// <summary>
            /// Set true at the end of the constructor, once the worker has started. It is set false
            /// by the worker's error exit, or by Restart when the encoder can't be rebuilt.
            /// </summary>
            public bool IsReady { get; private set; } = false;

            /// <summary>
            /// Queued frame that holds its own unmanaged copy of the caller's pixels, so the
            /// caller's buffer can change once AddFrame returns.
            /// </summary>
            private class VpxFrame : IDisposable
            {
                public IntPtr Data { get; private set; } = IntPtr.Zero;
                public uint Length { get; private set; }
                public bool Key { get; private set; }
                public UInt64 Time { get; private set; }
                public uint Width { get; private set; }
                public uint Height { get; private set; }
                public uint Pitch { get; private set; }
                public uint MonitorIdx { get; set; }

                public VpxFrame(IntPtr data, uint length, bool key, UInt64 time, uint width, uint height, uint pitch, uint monitroIdx = 0)
                {
                    Length = length;
                    if (Length > 0)
                    {
                        // Freed by Dispose. Every path through the worker loop disposes the frame
                        // it took, and RecordingTask.Dispose frees any left in the queue.
                        Data = Marshal.AllocHGlobal((int)Length);
                        Win32.CopyMemory(Data, data, Length);
                    }

                    Key = key;
                    Time = time;
                    Width = width;
                    Height = height;
                    Pitch = pitch;
                    MonitorIdx = monitroIdx;
                }
                public void Dispose()
                {
                    if (Data != IntPtr.Zero)
                    {
                        Marshal.FreeHGlobal(Data);
                    }
                }
            }

            /// <summary>
            /// Sanitizes the names used in file paths, creates 16 muxers and the encoder, then
            /// starts the worker. If the encoder fails, the constructor returns early, leaving
            /// IsReady false and _thread null, and Dispose handles both.
            /// </summary>
            public RecordingTask(string savePath, bool vp9, string spid, string streamerName, uint displayID, string uiKey, int width, int height, Action<string> cbLog, Action<string> cbError)
            {
                // Trailing backslashes are removed because file paths are later joined with a
                // single backslash.
                _savePath = savePath.TrimEnd('\\');
                _vp9 = vp9;
                _spid = StringOperation.ReplacePattern(spid, "[\\\\/:*?\"<>|@.\"]", "_");
                _streamerName = StringOperation.ReplacePattern(streamerName, "[\\\\/:*?\"<>|@.\"]", "_");
                _displayID = displayID;
                _uiKey = uiKey;
                _width = width;
                _height = height;
                _cbLog = cbLog;
                _cbError = cbError;

                // init
                for (int i = 0; i < 16; i++)
                {
                    _videoTrackIndex[i] = 0;
                }

                for (int i = 0; i < 16; i++)
                {
                    _muxer.Add(new Webm.Muxer(cbLog));
                }

                // Init video encoder
                if (!InitEncoder(false))
                {
                    _cbLog($"[{_uiKey}-{_displayID}] Failed to init encoder");
                    return;
                }
                _cbLog($"[{_uiKey}-{_displayID}] Encoder inited");

                // Worker loop: it takes one frame at a time from the queue, opens that monitor's
                // file if needed, then converts, encodes and muxes the frame. Any encode, track or
                // write failure breaks the loop and leads to the error exit below.
                _thread = new Thread(() =>
                {
                    // status
                    Player player = new Player(false);
                    // I420 needs width*height luma bytes plus two quarter-size chroma planes;
                    // 1920x1080 gives 3,110,400 bytes.
                    uint bufferSize = _encoder.Width * _encoder.Height * 3 / 2;
                    IntPtr buffer = Marshal.AllocHGlobal((int)bufferSize);

                    while (!_stopThread)
                    {
                        VpxFrame frame = null;
                        lock (_lock)
                        {
                            if (_frameQueue.Count > 0)
                            {
                                frame = _frameQueue.Dequeue();
                            }
                        }

                        if (frame == null)
                        {
                            // With nothing queued, it polls again after sleeping 1 ms.
                            Thread.Sleep(1);
                        }
                        else
                        {
                            // monitor handle
                            var monitorIdx = (int)frame.MonitorIdx;
                            // Frames for an index beyond the 16 muxers are dropped.
                            if (monitorIdx >= 16)
                            {
                                frame.Dispose();
                                continue;
                            }

                            // muxer
                            if (!_muxer[monitorIdx].IsOpened())
                            {
                                // The display ID and monitor index are zero-padded to two digits,
                                // so display 1, monitor 0 ends in "_01-00.webm".
                                string path = $"{_savePath}\\{_spid}_Selrono_Recording_{_startTime.ToString("yyyyMMdd_HHmmss")}_{_streamerName}_{_displayID:D2}-{frame.MonitorIdx:D2}.webm";
                                // Picks a name that no existing file uses, so an earlier recording
                                // is not overwritten.
                                string finalPath = CheckFilePathName(path);
                                if(!path.Equals(finalPath))
                                {
                                    _cbLog($"[{_uiKey}-{_displayID}-{frame.MonitorIdx}] Changed default recording file name!");
                                }

                                // On failure only this frame is dropped, and the next frame for
                                // the same index tries to open the file again.
                                if (!_muxer[monitorIdx].Open(finalPath, "Selrono WebM Writer"))
                                {
                                    _cbLog($"[{_uiKey}-{_displayID}-{frame.MonitorIdx}] Error, failed to init recorder");
                                    frame.Dispose();
                                    continue;
                                }

                                // track
                                Webm.VideoConfig config = new Webm.VideoConfig();
                                // Track size comes from _width and _height at the time the file
                                // opens, so a later resize doesn't change the track of a muxer
                                // that is already open.
                                config.Type = _vp9 ? Webm.TRACK_TYPE.VIDEO_VP9 : Webm.TRACK_TYPE.VIDEO_VP8;
                                config.TrackName = "Video";
                                config.Width = _width;
                                config.Height = _height;
                                _videoTrackIndex[frame.MonitorIdx] = _muxer[monitorIdx].AddVideoTrack(config);
                                if (_videoTrackIndex[frame.MonitorIdx] == 0)
                                {
                                    _cbLog($"[{_uiKey}-{_displayID}-{frame.MonitorIdx}] Error, failed to add video track");
                                    frame.Dispose();
                                    // Breaking ends the worker, unlike the open failure above,
                                    // which only skips the frame.
                                    break;
                                }

                                _cbLog($"[{_uiKey}-{_displayID}-{frame.MonitorIdx}] Muxer inited");
                            }

                            // encoder
                            lock (_encoderLock)
                            if (frame.Width > frame.Pitch)
                            {
                                // A pitch smaller than the width can't hold a full row. This whole
                                // check, convert and encode chain runs under _encoderLock.
                                _cbLog($"[{_uiKey}-{_displayID}-{frame.MonitorIdx}] Error, not perfect pitch, {frame.Width} {frame.Pitch}");
                                frame.Dispose();
                            }
                            else if (_encoder.Width != frame.Width || _encoder.Height != frame.Height)
                            {
                                // Frames queued before a resize carry the old size and are dropped
                                // here once Restart has rebuilt the encoder.
                                _cbLog($"[{_uiKey}-{_displayID}-{frame.MonitorIdx}] Error, size not match, {_encoder.Width} - {frame.Width}, {_encoder.Height} - {frame.Height}");
                                frame.Dispose();
                            }
                            else
                            {
                                // Reallocates the conversion buffer when Restart has changed the
                                // encoder size.
                                if (bufferSize != _encoder.Width * _encoder.Height * 3 / 2)
                                {
                                    if (buffer != IntPtr.Zero)
                                    {
                                        Marshal.FreeHGlobal(buffer);
                                        buffer = IntPtr.Zero;
                                    }
                                    bufferSize = _encoder.Width * _encoder.Height * 3 / 2;
                                    buffer = Marshal.AllocHGlobal((int)bufferSize);
                                }
                                // Reads the NV12 frame using its source pitch and writes tightly
                                // packed I420 into buffer, which is then copied into the encoder's
                                // input.
                                player.ConvertNV12toI420(frame.Data, frame.Pitch, buffer, _encoder.Width, _encoder.Width, _encoder.Height);
                                Win32.CopyMemory(_encoder.InputBuffer, buffer, bufferSize);

                                // frame.Key asks the encoder for a key frame; it is true for the
                                // first frame and for frames queued after a resize.
                                if (!_encoder.Encode(frame.Key))
                                {
                                    _cbLog($"[{_uiKey}-{_displayID}-{frame.MonitorIdx}] Error, failed to encode data");
                                    frame.Dispose();
                                    break;
                                }

                                // muxer
                                if (!_muxer[monitorIdx].AddFrame(_videoTrackIndex[frame.MonitorIdx], _encoder.OutputBuffer, _encoder.OutputFrameSize, frame.Time, frame.Key, 0))
                                {
                                    // A failed muxer write also ends the worker.
                                    frame.Dispose();
                                    break;
                                }

                                frame.Dispose();
                            }
                        }
                    }
                    // Releases the converter and the conversion buffer, whether the loop ended by
                    // request or on error.
                    player.Dispose();
                    Marshal.FreeHGlobal(buffer);

                    // Only an exit that Dispose didn't ask for is reported. The task stays in the
                    // manager's dictionary, but later AddFrame calls return false because IsReady
                    // is now false.
                    if (!_stopThread)
                    {
                        IsReady = false;
                        _cbLog($"[{_uiKey}-{_displayID}] Error, stop session recording");
                        _cbError(_uiKey);
                    }
                });
                _thread.Start();

                IsReady = true;
            }

            /// <summary>
            /// Sets the flag and joins, so the worker is finished with the queue, the encoder and
            /// the muxers before they are released. Draining the queue afterwards frees frames the
            /// worker never reached.
            /// </summary>
            public void Dispose()
            {
                // stop thread
                _stopThread = true;
                if (_thread != null)
                {
                    // Join waits for the frame in progress to finish, at most one loop pass after
                    // the flag is seen.
                    _thread.Join();
                }

                // video frame
                while (_frameQueue.Count > 0)
                {
                    var frame = _frameQueue.Dequeue();
                    if (frame != null)
                    {
                        frame.Dispose();
                    }
                }

                // video vpx encoder
                if (_encoder != null)
                {
                    _encoder.Dispose();
                }

                // muxer
                for (int i = 0; i < 16; i++)
                {
                    // Each muxer is disposed whether or not it ever opened a file.
                    _muxer[i]?.Dispose();
                }
            }

            /// <summary>
            /// Returns the first path that doesn't exist, appending " _ Copy" before the extension
            /// for each clash: "x.webm" becomes "x _ Copy.webm", then "x _ Copy _ Copy.webm".
            /// </summary>
            private string CheckFilePathName(string suggestedFilePathName)
            {
                string path = suggestedFilePathName;
                while (true)
                {
                    if (!File.Exists(path))
                    {
                        _cbLog($"[{_uiKey}-{_displayID}] Session recording file path:[{path}]");
                        break;

                    }
                    // Drops the last five characters, which are ".webm" in every name this class
                    // builds.
                    path = path.Substring(0, path.Length - 5);
                    path += " _ Copy.webm";
                }
                return path;
            }

            /// <summary>
            /// With reinit set, any existing encoder is disposed first. Without it, an existing
            /// encoder makes this return false, so the constructor's call can only succeed when no
            /// encoder exists.
            /// </summary>
            private bool InitEncoder(bool reinit = false)
            {
                if (reinit && _encoder != null)
                {
                    _encoder.Dispose();
                    _encoder = null;
                }
                if (_encoder != null)
                    return false;

                Vpx.EncodeConfig config = new Vpx.EncodeConfig();
                // VP8 defaults: constant bitrate 5000, 30 fps, 4 threads, quantizer from 4 to 48.
                config.Type = Vpx.TYPE.VP8;
                config.Width = (ushort)_width;
                config.Height = (ushort)_height;
                config.RateControlType = Vpx.RC_TYPE.CBR;
                config.EncodeThreads = 4;
                config.Bitrate = 5000;
                config.FPS = 30;
                config.MinQuantizer = 4;
                config.MaxQuantizer = 48;
                config.ErrResilientMask = Vpx.ERR_RESILIENT_MASK.DEFAULT;

                if (_vp9)
                {
                    config.Type = Vpx.TYPE.VP9;
                    // VP9 switches to variable bitrate with quantizer 20 to 63 and a bitrate
                    // chosen by pixel count.
                    config.RateControlType = Vpx.RC_TYPE.VBR;
                    config.MinQuantizer = 20;
                    config.MaxQuantizer = 63;

                    // Compares pixel counts, not sides: 2560x1440 is 3,686,400 pixels, which falls
                    // in the 1440P band.
                    int res = _width * _height;
                    int maxSize4K = 3840 * 2160;
                    int maxSize2K = 2560 * 1440;
                    int maxSize1080p = 1920 * 1080;
                    if (res >= maxSize4K)
                    {
                        config.Bitrate = 4000;
                    }
                    else
                    {
                        config.Bitrate = 3000;
                    }
                    // Registry lookup order: VP9Bitrate replaces the built-in default, then a key
                    // for the resolution band replaces that, falling back to the VP9Bitrate value
                    // when the band key is absent.
                    using (CRegistry reg = new CRegistry(Microsoft.Win32.RegistryHive.CurrentUser, Consts.REG_KEY_PATH))
                    {
                        int bitrate = (int)config.Bitrate;
                        var bitrateConfig = reg.GetDWordValue("VP9Bitrate", (int)config.Bitrate);
                        if(res >= maxSize4K)
                        {
                            bitrate = (int)reg.GetDWordValue("VP9Bitrate2160P", bitrateConfig);
                        }
                        else if (res >= maxSize2K)
                        {
                            bitrate = (int)reg.GetDWordValue("VP9Bitrate1440P", bitrateConfig);
                        }
                        else if (res >= maxSize1080p)
                        {
                            bitrate = (int)reg.GetDWordValue("VP9Bitrate1080P", bitrateConfig);
                        }
                        else
                        {
                            bitrate = (int)reg.GetDWordValue("VP9Bitrate720P", bitrateConfig);
                        }

                        // Clamps the result to 1000..50000, so a stored 800 becomes 1000.
                        if (bitrate < 1000)
                        {
                            bitrate = 1000;
                        }
                        if (bitrate > 50000)
                        {
                            bitrate = 50000;
                        }
                        if (bitrate != config.Bitrate)
                        {
                            config.Bitrate = (uint)bitrate;
                            _cbLog($"[{_uiKey}-{_displayID}] Set bitrate to {config.Bitrate}");
                        }
                        else
                        {
                            _cbLog($"[{_uiKey}-{_displayID}] Use default bitrate {config.Bitrate}");
                        }
                    }
                }

                _cbLog($"[{_uiKey}-{_displayID}] create vpx encoder, {config.Type}, {config.Width}, {config.Height}, {config.RateControlType}, {config.Bitrate}, {config.MinQuantizer}, {config.MaxQuantizer}");
                // Init video encoder
                _encoder = new Vpx.Encoder(_cbLog);
                // The encoder object is stored before Init runs, so the return value only tells
                // whether Init succeeded.
                return _encoder.Init(config);
            }

            /// <summary>
            /// Queues a copy of one NV12 frame for the worker. It returns false when the task isn't
            /// ready, has no encoder or gets another format, and true when the frame is queued or
            /// dropped because the queue is full.
            /// </summary>
            public bool AddFrame(VIDEO_DATA_FORMAT_TYPE format, IntPtr data, uint pitch, UInt64 frameTime = 0, uint width = 0, uint height = 0, uint monitorIdx = 0)
            {
                bool ret = false;

                if (IsReady)
                {
                    lock (_lock)
                    {
                        if (_encoder == null)
                        {
                            return ret;
                        }

                        if (width == 0)
                        {
                            width = (uint)_width;
                        }
                        if (height == 0)
                        {
                            height = (uint)_height;
                        }
                        if (format != VIDEO_DATA_FORMAT_TYPE.NV12)
                        {
                            _cbLog($"[{_uiKey}-{_displayID}] Unsupport format {format}");
                            return ret;
                        }

                        // A full queue drops the frame but still returns true, so the caller isn't
                        // treated as failing. A pending key frame is always queued so the stream
                        // can restart cleanly.
                        if (_frameQueue.Count >= _frameQueueMaxSize && !_forceKeyFrame)
                        {
                            return true;
                        }

                        // frame
                        var key = _forceKeyFrame;
                        // Only one frame takes the key flag; the next frames are delta frames
                        // until something sets the flag again.
                        _forceKeyFrame = false;

                        UInt64 time = 0;
                        // The first frame resets the counter, so times count from that frame.
                        if (_frameCount == 0)
                        {
                            _timeCounter.Reset();
                            time = 0;
                        }
                        else
                        {
                            // Paused time is excluded: at counter 13,040 ms with _timeBase 3,000
                            // the frame is stamped 10,040.
                            time = _timeCounter.TimeMs - _timeBase;
                        }

                        if (frameTime != 0)
                        {
                            // A caller-supplied non-zero time replaces the counter time.
                            time = frameTime;
                        }

                        _timeLast = time;

                        // push to queue
                        _frameQueue.Enqueue(new VpxFrame(data, pitch * height * 3 / 2, key, time, width, height, pitch, monitorIdx));
                        // Length is pitch*height*3/2, NV12's luma plane plus an interleaved chroma
                        // plane half its size; pitch 1920 and height 1080 copy 3,110,400 bytes.
                        _frameCount += 1;

                        ret = true;
                    }
                }

                return ret;
            }

            /// <summary>
            /// Builds an NV12 frame at the current size with luma 0 and every chroma byte at the
            /// mid value 128, and queues it as a key frame with the last frame's time. For 1280x720
            /// this means 921,600 luma bytes followed by 460,800 chroma bytes.
            /// </summary>
            public bool AddBlackFrame()
            {
                _cbLog($"[{_uiKey}-{_displayID}] Add black frame {_width} {_height}");
                IntPtr data = Marshal.AllocHGlobal(_width * _height * 3 / 2);
                Win32.ZeroMemory(data, (UInt32)(_width * _height * 3 / 2));
                unsafe
                {
                    byte* p = (byte*)data.ToPointer();
                    // Skips the zeroed luma plane so only the chroma plane is set to 128.
                    p += _width * _height;
                    for (int i = 0, l = _width * _height / 2; i < l; ++i)
                    {
                        *p = 128;
                        ++p;
                    }

                }
                _forceKeyFrame = true;
                // Pitch equals _width because the buffer is tightly packed. If _timeLast is 0,
                // AddFrame stamps the frame from its counter instead. AddFrame copies the data, so
                // the buffer can be freed right after.
                bool ret = AddFrame(VIDEO_DATA_FORMAT_TYPE.NV12, data, (uint)_width, _timeLast);
                Marshal.FreeHGlobal(data);
                return ret;
            }
            public void Pause()
            {
                _cbLog($"[{_uiKey}-{_displayID}] Pause session recording");
                lock (_lock)
                {
                    // Only stamps the time; AddFrame keeps accepting frames while paused.
                    _timePause = _timeCounter.TimeMs;
                }
            }
            /// <summary>
            /// If the size changed, the encoder is rebuilt under _encoderLock and a black key frame
            /// is queued. Then any time spent paused is added to _timeBase. It returns false only
            /// when the encoder can't be rebuilt, which also clears IsReady.
            /// </summary>
            public bool Restart(int width, int height)
            {
                _cbLog($"[{_uiKey}-{_displayID}] Restart session recording, from {_width}x{_height} to {width}x{height}");
                lock (_lock)
                {
                    if (width != _width || height != _height)
                    {
                        _width = width;
                        _height = height;
                        lock (_encoderLock)
                        if (!InitEncoder(true))
                        {
                            _cbLog($"[{_uiKey}-{_displayID}] Failed to init encoder");
                            IsReady = false;
                            return false;
                        }

                        // AddBlackFrame reaches AddFrame, which takes _lock again; lock is
                        // reentrant on the same thread, so this doesn't block.
                        if (!AddBlackFrame())
                        {
                            _cbLog($"[{_uiKey}-{_displayID}] Failed to add black frame");
                        }

                        _forceKeyFrame = true;
                    }

                    if (_timePause != 0)
                    {
                        // Paused at 10,000 ms and resumed at 13,000 ms adds 3,000 to _timeBase, so
                        // timestamps continue from where the pause began.
                        _timeBase += _timeCounter.TimeMs - _timePause;
                    }
                    _timePause = 0;

                    return true;
                }
            }
            public bool IsRunning()
            {
                bool ret;
                lock (_lock)
                {
                    // Running means not paused; this field doesn't reflect whether the worker is
                    // still alive.
                    ret = _timePause == 0;
                }
                return ret;
            }

            public SessionRecordingReport.Param GetKibanaReportParam()
            {
                SessionRecordingReport.Param param = new SessionRecordingReport.Param();
                param.MonitorIndex = _displayID;
                param.ResultCode = _internalError;
                param.ResolutionW = _width;
                param.ResolutionH = _height;
                // Codec code 1 means VP9 and 0 means VP8, following _vp9.
                param.VideoCodec = _vp9 ? 1 : 0;
                return param;
            }
        }
    }
}
