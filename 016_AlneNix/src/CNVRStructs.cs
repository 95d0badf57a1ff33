/*
 * Plain data structs; TimeZoneInformation uses a sequential layout with Unicode inline names, so
 * it can be marshalled to native code as one fixed-size block built from two embedded SystemTime
 * values.
 */
using System.Runtime.InteropServices;
using AlneNix;

namespace AlneNix
{
    public struct SystemTime
    {
        public short year;
        public short month;
        public short dayOfWeek;
        public short day;
        public short hour;
        public short minute;
        public short second;
        public short milliseconds;
    }

    [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Unicode)]
    public struct TimeZoneInformation
    {
        public int bias;

        /// <summary>
        /// Marshalled inline as 32 Unicode characters; longer strings are cut when marshalled.
        /// </summary>
        [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 32)]
        public string standardName;

        /// <summary>
        /// Sequential layout makes field order fix the native byte offsets, so these fields must
        /// not be reordered.
        /// </summary>
        private SystemTime standardDate;

        public int standardBias;

        [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 32)]
        public string daylightName;

        private SystemTime daylightDate;

        public int daylightBias;
    }

    public struct ChannelInfo
    {
        public int MappingNo;
        public string DeviceName;
    }

}
