/*
 * Measures a sample rate over a restarting window. Callers report counts through IncreaseSamples,
 * which recomputes samples per second at most once per elapsed second and restarts the window
 * after the reset period.
 */
using System.Diagnostics;

namespace libTools
{
    public class CStatistic
    {
        public const int DEF_RESET_SECONDS = 10;

        /// <summary>
        /// Seconds since the last Reset, read from the Stopwatch timestamp. It is 0 before the
        /// first Reset and during the first 0.2 s.
        /// </summary>
        public double DeltaSeconds
        {
            get
            {
                if (_startSeconds < 1) return 0;
                double c = (double)Stopwatch.GetTimestamp() / (double)Stopwatch.Frequency;

                double v = c - _startSeconds;
                if (v < 0.2) return 0;
                return v;
            }
        }
        public int SampleCount { get { return _samples; } }
        public double SamplePerSec { get { return _samplePerSec; } }




        double _startSeconds = 0;
        int _samples = 0;

        /// <summary>
        /// Kept across Reset, so SamplePerSec still reports the last rate while a new window fills.
        /// </summary>
        double _samplePerSec = 0;
        double _lastDelta = 0;

        int _resetSeconds = DEF_RESET_SECONDS;
        public CStatistic(int resetSeconds) { _resetSeconds = resetSeconds; }
        public CStatistic() : this(DEF_RESET_SECONDS) { }
        public void Reset()
        {
            _lastDelta = 0;
            _samples = 0;
            _startSeconds = (double)Stopwatch.GetTimestamp() / (double)Stopwatch.Frequency;
        }
        public void IncreaseSamples(int value)
        {
            // The first call only starts the window; its value is not added.
            if (_startSeconds <= 0)
            {
                Reset();
                return;
            }
            _samples += value;
            double deltaSec = DeltaSeconds;
            // Example: 50 samples at 2.1 s, last update at 1.0 s, gives 50 / 2.1 ≈ 23.8 per
            // second.
            if ((deltaSec - _lastDelta) >= 1)
            {
                _lastDelta = deltaSec;
                _samplePerSec = _samples / deltaSec;
            }
            // With the default of 10, the count and window restart once 10 s have passed.
            if (deltaSec >= _resetSeconds) Reset();
        }


    }

}
