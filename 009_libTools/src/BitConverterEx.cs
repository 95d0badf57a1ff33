using System;

namespace libTools
{
    public static class BitConverterEx
    {
        /// <summary>
        /// Seconds since Constants.BaseTime. A local time (DateTime.Now) is taken to UTC first; a
        /// UTC or unspecified value counts as it stands.
        /// </summary>
        public static uint ToTime_T(DateTime value)
        {
            if (value.Kind == DateTimeKind.Local) value = value.ToUniversalTime();
            return (uint)(long)(value - Constants.BaseTime).TotalSeconds;
        }

        /// <summary>
        /// The UTC time that is value seconds after Constants.BaseTime.
        /// </summary>
        public static DateTime FromTime_T(uint value)
        {
            return Constants.BaseTime.AddSeconds(value);
        }
    }
}
