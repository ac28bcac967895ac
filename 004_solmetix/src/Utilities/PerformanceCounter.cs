namespace solmetix.Utilities
{
    internal class PerformanceCounter
    {
        private static long _frequency = -1;

        public static long Frequency
        {
            get
            {
                // -1 marks the frequency as not yet queried. After the first read the value is
                // cached for every instance.
                if (_frequency < 0)
                {
                    Win32.QueryPerformanceFrequency(ref _frequency);
                }

                return _frequency;
            }
        }

        public long StartTime
        {
            get;
            private set;
        }

        /// <summary>
        /// Gets the elapse time in microsecond
        /// </summary>
        public ulong TimeUs
        {
            get
            {
                long current = 0;
                Win32.QueryPerformanceCounter(ref current);

                // Whole seconds and leftover ticks are scaled separately; the leftover is
                // multiplied by 1,000,000 before dividing so sub-second precision survives.
                // For example, 30,000 ticks at a frequency of 10,000,000 Hz give 3,000
                // µs.
                long elapsed = current - StartTime;
                return (ulong)(elapsed / Frequency * 1000 * 1000 + elapsed % Frequency * 1000 * 1000 / Frequency);
            }
        }

        /// <summary>
        /// Gets the elapse time in millisecond
        /// </summary>
        public ulong TimeMs
        {
            get
            {
                long current = 0;
                Win32.QueryPerformanceCounter(ref current);

                // Same scaling as TimeUs, but to milliseconds. For example, 30,000 ticks at
                // 10,000,000 Hz give 3 ms.
                return (ulong)((current - StartTime) * 1000 / Frequency);
            }
        }

        public PerformanceCounter()
        {
            this.Reset();
        }

        public void Reset()
        {
            long current = 0;
            Win32.QueryPerformanceCounter(ref current);

            StartTime = current;
        }
    }
}
