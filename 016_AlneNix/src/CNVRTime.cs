using System;

namespace AlneNix
{
    /// <summary>
    /// The NVR's timestamps are UTC seconds since libTools.Constants.BaseTime (time_t).
    /// </summary>
    public static class CNVRTime
    {
        private static DateTime BaseTime { get { return libTools.Constants.BaseTime; } }

        /// <summary>
        /// As BitConverterEx.ToTime_T: a local time is taken to UTC first, any other counts as UTC.
        /// </summary>
        public static long DateTimeToTimeStamp(DateTime utc)
        {
            if (utc.Kind == DateTimeKind.Local) utc = utc.ToUniversalTime();
            return (long)Math.Floor((utc - BaseTime).TotalSeconds);
        }

        /// <summary>
        /// Returns a UTC DateTime, so ToLocalTime gives the local wall time.
        /// </summary>
        public static DateTime TimeStampToDateTime(long timeStamp)
        {
            return BaseTime.AddSeconds(timeStamp);
        }

        /// <summary>
        /// Formats the timestamp as local time.
        /// </summary>
        public static string TimeStampToFormat(long timeStamp, string format)
        {
            return TimeStampToDateTime(timeStamp).ToLocalTime().ToString(format);
        }

        /// <summary>
        /// Rereads the machine's time zone, so that a zone changed while running takes effect.
        /// </summary>
        public static TimeZoneInfo GetTimeZone()
        {
            TimeZoneInfo.ClearCachedData();
            return TimeZoneInfo.Local;
        }
    }
}
