/*
 * Imports kernel32's FlushFileBuffers, which pushes a file handle's buffered writes to the device;
 * SetLastError keeps the failure code for Marshal.GetLastWin32Error.
 */
using System.Runtime.InteropServices;
using Microsoft.Win32.SafeHandles;

namespace libTools
{
    public static class CWin32
    {
        public static class NativeMethods
        {
            [DllImport("kernel32.dll", SetLastError = true)]
            [return: MarshalAs(UnmanagedType.Bool)]
            public static extern bool FlushFileBuffers(SafeFileHandle hFile);
        }
    }
}
