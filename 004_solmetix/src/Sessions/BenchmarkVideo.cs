/*
 * Tracks per-video statistics: frames and received bytes per second, plus the latest received
 * frame time. Counting starts only after UpdateReceivedFirstFrameTick has stored a first-frame
 * tick. Benchmark then calls UpdateTick about once per second, which updates min, max and
 * averages, rebuilds the summary string and moves each Current value into Last.
 */
using System;

namespace solmetix.Sessions
{
    public class BenchmarkVideo
    {
        public enum VIDEO_INFO
        {
            INFO_FPS,
            INFO_RFT, // Receivced Frame Time
            INFO_BPS
        }

        /// <summary>
        /// Identifier matched by Benchmark.UpdateVideoUIIndex; 0 is the main video.
        /// </summary>
        private int _index;
        //Custom Tick Time
        private int _tickFirstFrame;
        //Information for the benchmark
        private uint _inVideoSessionSecond;
        private Benchmark.BenchmarkBaseData _fps = new Benchmark.BenchmarkBaseData();
        private Benchmark.BenchmarkBaseData _rft = new Benchmark.BenchmarkBaseData();
        private Benchmark.BenchmarkBaseData _bps = new Benchmark.BenchmarkBaseData();

        private string _benchmarkVideoInfo = String.Empty;

        public BenchmarkVideo(int index = -1)
        {
            _index = index;
        }

        public int GetIndex()
        {
            return _index;
        }

        /// <summary>
        /// Returns the live object, not a copy, so callers see later updates until Reset replaces
        /// it.
        /// </summary>
        public Benchmark.BenchmarkBaseData GetInfo(BenchmarkVideo.VIDEO_INFO type)
        {
            Benchmark.BenchmarkBaseData ret = new Benchmark.BenchmarkBaseData();
            switch (type)
            {
                case VIDEO_INFO.INFO_FPS:
                    ret = _fps;
                    break;
                case VIDEO_INFO.INFO_RFT:
                    ret = _rft;
                    break;
                case VIDEO_INFO.INFO_BPS:
                    ret = _bps;
                    break;
                default:
                    {
                        throw new ArgumentOutOfRangeException(nameof(type));
                    }
            }

            return ret;
        }

        public void Reset()
        {
            _tickFirstFrame = 0;
            _inVideoSessionSecond = 0;

            _fps = new Benchmark.BenchmarkBaseData();
            _rft = new Benchmark.BenchmarkBaseData();
            _bps = new Benchmark.BenchmarkBaseData();

            _benchmarkVideoInfo = String.Empty;
        }

        public void UpdateReceivedFirstFrameTick()
        {
            // 0 means no first frame yet. A second call means the stream restarted, so all
            // statistics are cleared before the new start time is stored.
            if (_tickFirstFrame != 0)
            {
                // Benchmark 중
                // 재 연결 (Session stop/start)
                Reset();
            }

            _tickFirstFrame = Environment.TickCount;
        }

        public void MakeAvg(uint totalSecond)
        {
            if (_fps != null)
            {
                _fps.MakeAvg(totalSecond);
            }

            if (_bps != null)
            {
                _bps.MakeAvg(totalSecond);
            }
        }

        public void UpdateFPS()
        {
            // Frames arriving before the first-frame tick are ignored.
            if (_tickFirstFrame != 0)
            {
                _fps.Current++;
                _fps.Total++;
            }
        }

        public void UpdateBpsVideoDataSize(uint dataSize)
        {
            if (_tickFirstFrame != 0)
            {
                _bps.Current += dataSize;
                _bps.Total += dataSize;
            }
        }

        public void UpdateRft(uint frameTime)
        {
            // Not gated on the first frame. Each call overwrites the value, so the window keeps
            // the latest frame time.
            _rft.Current = frameTime;
        }

        public void UpdateTick(uint tick)
        {
            if (_tickFirstFrame == 0)
            {
                return;
            }

            // The comparison and the subtraction below are done in long, because they mix the uint
            // tick with the int first-frame tick.
            if (tick <= _tickFirstFrame)
            {
                return;
            }

            // Whole seconds since the first frame: a first frame at 5000 and a tick of 8500 give
            // 3, and an FPS Total of 90 then averages 30.0.
            _inVideoSessionSecond = (uint)((tick - (long)_tickFirstFrame) / 1000);
            _fps.UpdateMinMax(_fps.Current);
            _fps.MakeAvg(_inVideoSessionSecond);

            _bps.UpdateMinMax(_bps.Current);
            _bps.MakeAvg(_inVideoSessionSecond);

            // Built before MoveCurrToLast so the string shows this second's Current values.
            PackBenchmarkInfoString();

            _fps.MoveCurrToLast();
            _bps.MoveCurrToLast();
            _rft.MoveCurrToLast();
        }

        public void PackBenchmarkInfoString()
        {
            _benchmarkVideoInfo = "";
            string tmp = $"VT({_inVideoSessionSecond / 3600:00}:{_inVideoSessionSecond % 3600 / 60:00}:{_inVideoSessionSecond % 60:00}";
            _benchmarkVideoInfo += tmp;

            tmp = $" FPS:{_fps.Current:0}({_fps.Min:0}<{_fps.Average:00.00}<{_fps.Max:0})";
            _benchmarkVideoInfo += tmp;

            // BPS values are shown in KB by dividing by 1024.
            tmp = $" BPS:{(_bps.Current / 1024d):0.00}KB({_bps.Min / 1024d:0.00}<{_bps.Average / 1024:0.00}<{_bps.Max / 1024d:0.00})";
            _benchmarkVideoInfo += tmp;
        }

        public string GetBenchmarkInfoString()
        {
            return _benchmarkVideoInfo;
        }
    }
}
