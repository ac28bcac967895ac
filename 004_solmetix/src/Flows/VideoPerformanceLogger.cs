/*
 * Builds one performance line per video frame from three pieces that arrive separately:
 * capture/encode data, decode time, and a round-trip index with click timing. The pieces are
 * merged by frame timestamp in a shared dictionary. Each setter ORs its bit into the entry's flag
 * and then calls WriteVideoPerformanceLog, which writes a "V, " line and drops the entry only once
 * all three bits are present. Lines go to a per-session text file that OpenVideoPerformanceFile
 * must open first; before that, and after closing, WriteVideoLog discards everything.
 * _lockDictLogs guards merging and is held while WriteVideoLog takes _lock.
 */
using System;
using System.Collections.Generic;
using System.Collections.Concurrent;
using System.IO;
using System.Text;
using System.Windows;
using solmetix.Communication;
using solmetix.ViewModel;
using solmetix.Iris;
using solmetix.Utilities;
using solmetix.definitions;
using solmetix.Sessions;

namespace solmetix.Flows
{
    class VideoPerformanceLogger : IDisposable
    {
        public const int TIMESPAN_START_AUTO_VIDEOPERFORMANCE_LOG = 300000;
        public const int TIMESPAN_3MINS_VIDEOPERFORMANCE_LOG = 180000;
        public const int TIMESPAN_1MIN_VIDEOPERFORMANCE_LOG = 60000;

        //For show info in Video performance log when click to calculate rtt time
        const uint clickRttFlag = 2;

        /// <summary>
        /// Its TimeMs is the clock for click round-trip durations;
        /// ResetRTTVideoPerformanceFrameInfo resets it and rebases _clickRttStartTime on it.
        /// </summary>
        private PerformanceCounter _performanceCounter = new PerformanceCounter();

        /// <summary>
        /// _lock serialises writes to _fileStream, and _lockDictLogs serialises merging and
        /// completing dictionary entries. In this class _lockDictLogs is taken before _lock and
        /// never the reverse.
        /// </summary>
        private readonly object _lock = new object();
        private readonly object _lockDictLogs = new object();

        private string _srsUuid;
        private FileStream _fileStream;
        /// <summary>
        /// Counts opens over the logger's lifetime and becomes the file-name suffix; the first open
        /// also fixes _logStartTime and prunes old logs.
        /// </summary>
        private int _fileCount;
        private string _logStartTime = "";

        /// <summary>
        /// _frameCount is the index reported as RTT for click frames, and _clickRttStartTime is the
        /// TimeMs of the previous click frame. _isClickRttTime stays set once a click-flagged
        /// timestamp arrives, until logging stops or a reset.
        /// </summary>
        private int _frameCount;
        private ulong _clickRttStartTime;
        private bool _isClickRttTime;
        private bool _isWrittingLog;
        private bool _requireWriteMore;

        public string ModuleName => "Video performance";

        // To limit file size log
        private const int LIMIT_FOLDER_NUMBER = 4;
        /// <summary>
        /// The limit given to Util.LimitFolderSize for this session's folder; LIMIT_FOLDER_NUMBER
        /// is the limit given to Util.LimitFolderNum for the parent folder.
        /// </summary>
        private const int MAX_FOLDER_SIZE = 300000000;

        /// <summary>
        /// Keyed by frame timestamp. An entry stays until all three parts have arrived, so a frame
        /// whose parts never all arrive remains here.
        /// </summary>
        private ConcurrentDictionary<uint, VideoPerformanceLogInfo> _dictLogs = new ConcurrentDictionary<uint, VideoPerformanceLogInfo>();

        public VideoPerformanceLogger(string srsUuid) { _srsUuid = srsUuid; }
        
        public bool IsWrittingLog
        {
            get { return _isWrittingLog; }
            set { _isWrittingLog = value; }
        }

        public bool RequireWriteMore
        {
            get { return _requireWriteMore; }
            set { _requireWriteMore = value; }
        }

        /// <summary>
        /// Closing and then nulling the stream makes any later WriteVideoLog call return early
        /// instead of writing to a disposed stream.
        /// </summary>
        public void Dispose()
        {
            CloseVideoPerformanceFile();
            _fileStream?.Dispose();
            _fileStream = null;
        }

        /// <summary>
        /// Each call closes the current file and starts the next numbered one in the same session
        /// folder. For example, the second call produces &lt;uuid&gt;_&lt;start&gt;_2.txt, with the
        /// same start stamp as file 1.
        /// </summary>
        public void OpenVideoPerformanceFile()
        {
            CloseVideoPerformanceFile();
            
            _fileCount++;

            var filePath = string.Format("{0}{1}\\", Consts.FOLDER_PATH_VIDEOPERFORMANCE, _srsUuid);
            if (!Directory.Exists(filePath)) Directory.CreateDirectory(filePath);
            // Only the first open records the start time and trims the folders, so rollover files
            // keep the first file's stamp and do not trigger pruning again.
            if (_fileCount == 1)
            {
                _logStartTime = DateTime.Now.ToString("yyyyMMddHHmmss");
                Util.LimitFolderNum(Consts.FOLDER_PATH_VIDEOPERFORMANCE, LIMIT_FOLDER_NUMBER);
                Util.LimitFolderSize(filePath, MAX_FOLDER_SIZE);
            }
            var fileName = String.Format("{0}{1}_{2}_{3}.txt", filePath, _srsUuid, _logStartTime, _fileCount);

            if (!File.Exists(fileName)) File.Open(fileName, FileMode.OpenOrCreate).Close();

            // Append mode puts writes at the end, so reopening an existing name adds to that file
            // rather than overwriting it.
            _fileStream = new System.IO.FileStream(fileName, FileMode.Append);
        }

        /// <summary>
        /// The stream is left non-null but closed; WriteVideoLog then skips writing, because a
        /// closed FileStream reports CanWrite as false.
        /// </summary>
        void CloseVideoPerformanceFile()
        {
            _fileStream?.Close();
        }

        /// <summary>
        /// Callers already hold _lockDictLogs; taking it again here is allowed because Monitor
        /// locks are reentrant on the same thread.
        /// </summary>
        void WriteVideoPerformanceLog(uint timestamp)
        {
            lock (_lockDictLogs)
            {
                if (!_dictLogs.ContainsKey(timestamp)) return;
                // The flag must equal exactly these three bits, so an entry is written only after
                // capture, decode and RTT data have all been merged in, in any order.
                const byte flagGot = (byte)(VideoLog.CAPTURE | VideoLog.DECODE | VideoLog.RRT);
                VideoPerformanceLogInfo currLog;
                if (_dictLogs.TryGetValue(timestamp, out currLog) && currLog.VideoLogFlag == flagGot)
                {
                    currLog.VideoLogFlag = 0;
                    var log = string.Format("{0}, M_ID:0x{1:d8}, RTT:{2}, Dur:{3}, S_ET:{4}, S_CT:{5}, S_C:{6}, S_FS:{7}, C_DT:{8}",
                        DateTime.Now.ToString("HH:mm:ss.fff"),
                        currLog.ActiveID,
                        currLog.rtt,
                        currLog.Duration,
                        currLog.EncodedTime,
                        currLog.CaptureTime,
                        currLog.CacheFrameNum,
                        currLog.FrameSize,
                        currLog.DecodeTime);

                    WriteVideoLog(VIDEOLOG_TYPE.PREFORMANCE, log);
                    // Removing the entry after writing means a timestamp is written at most once,
                    // unless its parts arrive again and rebuild it.
                    _dictLogs.TryRemove(timestamp, out currLog);
                }
            }
        }

        /// <summary>
        /// Each line is prefixed with a one-letter type marker; a type not in the switch leaves the
        /// text empty, so nothing is written.
        /// </summary>
        public void WriteVideoLog(VIDEOLOG_TYPE type, string strLog)
        {
            lock (_lock)
            {
                if (_fileStream == null) return;
                if (!_fileStream.CanWrite) return;

                var header = "";
                switch (type)
                {
                    case VIDEOLOG_TYPE.INFO:
                        header = "I, " + strLog + "\n";
                        break;
                    case VIDEOLOG_TYPE.PREFORMANCE:
                        header = "V, " + strLog + "\n";
                        break;
                    case VIDEOLOG_TYPE.BENCHMARK:
                        header = "B, " + strLog + "\n";
                        break;
                }

                // GetBytes does not emit a byte-order mark even though the encoding is constructed
                // with one enabled, so appended lines carry no BOM between them.
                byte[] data = (new UTF8Encoding(true)).GetBytes(header);
                _fileStream.Write(data, 0, data.Length);
            }
        }

        /// <summary>
        /// Merges the capture-side fields for one frame into its entry, creating the entry if the
        /// decode or RTT data hasn't arrived yet, then tries to complete it.
        /// </summary>
        public void SetSRSVideoPerformanceFrameInfo(VideoPerformanceFrameInfo newFrameInfo)
        {
            lock (_lockDictLogs)
            {
                var timestamp = newFrameInfo.timestamp;
                
                // Checking with ContainsKey and then using the indexer is consistent because every
                // change to _dictLogs in this class happens under _lockDictLogs.
                if (_dictLogs.ContainsKey(timestamp))
                {
                    _dictLogs[timestamp].CaptureTime = newFrameInfo.CaptureTime;
                    _dictLogs[timestamp].EncodedTime = newFrameInfo.EncodedTime;
                    _dictLogs[timestamp].FilterTime = newFrameInfo.FilterTime;
                    _dictLogs[timestamp].FrameSize = newFrameInfo.FrameSize;
                    _dictLogs[timestamp].CacheFrameNum = newFrameInfo.CacheFrameNum;
                    _dictLogs[timestamp].VideoLogFlag |= (byte)VideoLog.CAPTURE;
                }
                else
                {
                    var logInfo = new VideoPerformanceLogInfo();
                    logInfo.CaptureTime = newFrameInfo.CaptureTime;
                    logInfo.EncodedTime = newFrameInfo.EncodedTime;
                    logInfo.FilterTime = newFrameInfo.FilterTime;
                    logInfo.FrameSize = newFrameInfo.FrameSize;
                    logInfo.CacheFrameNum = newFrameInfo.CacheFrameNum;
                    logInfo.VideoLogFlag |= (byte)VideoLog.CAPTURE;
                    _dictLogs.TryAdd(timestamp, logInfo);
                }

                WriteVideoPerformanceLog(timestamp);
            }
        }
        /// <summary>
        /// Decode-side counterpart of the setter above; it records only the decode time and the
        /// DECODE bit.
        /// </summary>
        public void SetSRCVideoPerformanceFrameInfo(uint timestamp, long decodeTime)
        {
            lock (_lockDictLogs)
            {
                // Video performance log composition flow
                if (_dictLogs.ContainsKey(timestamp))
                {
                    _dictLogs[timestamp].DecodeTime = decodeTime;
                    _dictLogs[timestamp].VideoLogFlag |= (byte)VideoLog.DECODE;
                }
                else
                {
                    var logInfo = new VideoPerformanceLogInfo();
                    logInfo.DecodeTime = decodeTime;
                    logInfo.VideoLogFlag |= (byte)VideoLog.DECODE;
                    _dictLogs.TryAdd(timestamp, logInfo);
                }
                WriteVideoPerformanceLog(timestamp);
            }
        }

        /// <summary>
        /// Computes the RTT index and click duration from logger state first, then merges them into
        /// the frame's entry under the lock.
        /// </summary>
        public void SetRTTVideoPerformanceFrameInfo(uint timestamp, uint activeID)
        {
            ulong duration = 0;
            int rttIndex = 0;

            CalRTTVideoPerformanceFrameInfo(timestamp, activeID, out rttIndex, out duration);
            SetRTTVideoPerformanceFrameInfo(timestamp, activeID, rttIndex, (long) duration);
            
        }

        /// <summary>
        /// Example: while logging, with _frameCount at 0, a timestamp of 6 has the click bit (2)
        /// set, so click mode latches. TimeMs 1500 against a start of 1000 gives a duration of 500,
        /// the start becomes 1500, rttIndex is 0 and _frameCount becomes 1. Later frames keep
        /// counting even without the bit.
        /// </summary>
        void CalRTTVideoPerformanceFrameInfo(uint timestamp, uint activeID, out int rttIndex, out ulong duration)
        {
            duration = 0;
            rttIndex = _frameCount;

            if (_isWrittingLog)
            {
                // Calculate RTT Time with click frame
                if ((timestamp & clickRttFlag) == clickRttFlag)
                {
                    _isClickRttTime = true;
                }

                if (_isClickRttTime)
                {
                    var performanceTime = _performanceCounter.TimeMs;
                    var temp = performanceTime - _clickRttStartTime;
                    // A non-positive difference leaves duration at 0 and keeps the previous start
                    // time.
                    if (temp > 0)
                    {
                        duration = temp;
                        _clickRttStartTime = performanceTime;
                    }
                    _frameCount++;
                }
                else
                {
                    // Before any click frame, frames are still logged but carry an RTT index of
                    // -2.
                    rttIndex = -2;
                }
            }
            else
            {
                // Stopping logging clears the latch and the counter, so the next logging run
                // counts from 0 starting at its first click frame.
                _isClickRttTime = false;
                _frameCount = 0;
            }
        }

        void SetRTTVideoPerformanceFrameInfo(uint timestamp, uint activeID, int rtt, long duration)
        {
            lock (_lockDictLogs)
            {
                if (_dictLogs.ContainsKey(timestamp))
                {
                    _dictLogs[timestamp].ActiveID = activeID;
                    _dictLogs[timestamp].rtt = rtt;
                    _dictLogs[timestamp].Duration = duration;
                    _dictLogs[timestamp].VideoLogFlag |= (byte)VideoLog.RRT;
                }
                else
                {
                    var logInfo = new VideoPerformanceLogInfo();
                    logInfo.ActiveID = activeID;
                    logInfo.rtt = rtt;
                    logInfo.Duration = duration;
                    logInfo.VideoLogFlag |= (byte)VideoLog.RRT;
                    _dictLogs.TryAdd(timestamp, logInfo);
                }
                WriteVideoPerformanceLog(timestamp);
            }
        }

        /// <summary>
        /// Restarts the counter and rebases the click start on its new reading, so the first
        /// duration after a reset is measured from this moment.
        /// </summary>
        public void ResetRTTVideoPerformanceFrameInfo()
        {
            _performanceCounter.Reset();
            _clickRttStartTime = _performanceCounter.TimeMs;
            _isClickRttTime = false;
            _frameCount = 0;
        }
    }
}
