/*
 * Holds the time of the last UpdateTime call and reports whether more than timedOut_ms has passed
 * since then.
 */
using System;

namespace libTools
{
    public class CTimedOutInfo
    {
        /// <summary>
        /// Holds DateTime.MinValue until UpdateTime is first called, so any nonzero timeout reports
        /// timed out at once.
        /// </summary>
        public DateTime lastTime { get; private set; }
        public int timedOut_ms { get; set; }

        public void UpdateTime()
        { lastTime = DateTime.Now; }
        public bool IsTimedOut
        {
            get
            {
                // A value of 0 turns the timeout off.
                if (timedOut_ms == 0) return false;
                // If the clock was set back, the reference time restarts at now instead of
                // reporting a timeout.
                if (DateTime.Now < lastTime)
                {
                    UpdateTime();
                    return false;
                }
                return (DateTime.Now.Subtract(lastTime).TotalMilliseconds > timedOut_ms);
            }
        }

        public CTimedOutInfo(int TimedOut_ms) { this.timedOut_ms = TimedOut_ms; }
    }
}
