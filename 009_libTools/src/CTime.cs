/*
 * Wraps the Win32 calls that set the clock. It also packs a 16-bit tag with whole seconds from the
 * Stopwatch timestamp into one 64-bit value, and offers helpers that unpack it.
 */
using System;
using System.Diagnostics;
using System.Runtime.InteropServices;

namespace libTools
{
    public static class CTime
    {

        /// <summary>
        /// Eight ushort fields in the order of the Win32 SYSTEMTIME structure, which the native
        /// calls read by reference.
        /// </summary>
        [StructLayout(LayoutKind.Sequential)]
        private struct SystemTime
        {
            public ushort Year;
            public ushort Month;
            public ushort DayOfWeek;
            public ushort Day;
            public ushort Hour;
            public ushort Minute;
            public ushort Second;
            public ushort Millisecond;

            /// <summary>
            /// Copies the fields with no time-zone conversion; the DateTime's Kind is ignored.
            /// </summary>
            public SystemTime(DateTime value)
            {
                this.Year = (ushort)value.Year;
                this.Month = (ushort)value.Month;
                this.DayOfWeek = (ushort)value.DayOfWeek;
                this.Day = (ushort)value.Day;
                this.Hour = (ushort)value.Hour;
                this.Minute = (ushort)value.Minute;
                this.Second = (ushort)value.Second;
                this.Millisecond = (ushort)value.Millisecond;
            }
        }

        /// <summary>
        /// SetLastError = true lets a caller read the Win32 error code through
        /// Marshal.GetLastWin32Error after a false return.
        /// </summary>
        private class NativeMethods
        {
            [return: MarshalAs(UnmanagedType.I1)]
            [DllImport("kernel32.dll", SetLastError = true)]
            public static extern bool SetSystemTime(ref SystemTime lpSystemTime);
            [return: MarshalAs(UnmanagedType.I1)]
            [DllImport("kernel32.dll", SetLastError = true)]
            public static extern bool SetLocalTime(ref SystemTime lpSystemTime);
        }

        /// <summary>
        /// Win32 SetSystemTime reads the fields as UTC, so value should already be UTC. Returns
        /// false when the call fails.
        /// </summary>
        public static bool SetSystemTime(DateTime value)
        {
            SystemTime time = new SystemTime(value);
            return NativeMethods.SetSystemTime(ref time);
        }
        /// <summary>
        /// Same as SetSystemTime, but Win32 reads the fields as local time.
        /// </summary>
        public static bool SetLocalTime(DateTime value)
        {
            SystemTime time = new SystemTime(value);
            return NativeMethods.SetLocalTime(ref time);
        }


        /// <summary>
        /// Shared tag written into the top 16 bits of every value from GetWeightedBootSeconds.
        /// </summary>
        public static ushort WeightdValue = 0;

        /// <summary>
        /// Example: WeightdValue 3 and a timestamp of 100.7 s give (3 &lt;&lt; 48) | 100, since
        /// integer division drops the fraction.
        /// </summary>
        public static ulong GetWeightedBootSeconds()
        {
            //big 16 bits: weighted flag
            //little 48 bits: BootSeconds

            return ((ulong)(CTime.WeightdValue) << 48) |
                  (ulong)(Stopwatch.GetTimestamp()  / (long)(Stopwatch.Frequency));
        }

        public static TimeSpan GetTimeSpanFromWeightedBootSeconds(ulong WeightedBootSeconds)
        {
            // The mask keeps the tag's top 16 bits out of the seconds, so (3 << 48) | 100 gives
            // 100 s.
            return TimeSpan.FromSeconds((double)(WeightedBootSeconds & 0xFFFFFFFFFF));
        }
        public static TimeSpan GetTimeSpanFromWeightedBootSeconds(ulong WeightedBootSeconds, out ushort weighted)
        {
            // Example: (3 << 48) | 100 gives weighted 3.
            weighted = (ushort)((WeightedBootSeconds >> 48) & 0xFFFF);
            return GetTimeSpanFromWeightedBootSeconds(WeightedBootSeconds);
        }




    }
}
