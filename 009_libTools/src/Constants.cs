using System;

namespace libTools
{
    public static class Constants
    {
        /// <summary>
        /// The time_t origin, 1970-01-01 00:00:00 UTC; a time_t of 0 is this value.
        /// </summary>
        public static readonly DateTime BaseTime = new DateTime(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc);
    }
}
