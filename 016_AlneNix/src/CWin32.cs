/*
 * Declares native entry points from the Windows user32, gdi32, kernel32, winmm and msvfw32
 * libraries, and from the H264LIB and MPEG4DLL video libraries. It also defines the message
 * numbers and structs those calls use. The only method with a managed body is StretchDIB, which
 * fixes the destination header and hands the work to BmpReSizeEx. Each codec follows one pattern:
 * an Open call returns a handle, and every later call for that decoder takes that handle until
 * Close.
 */
using System;
using System.Text;
using System.Runtime.InteropServices;

namespace AlneNix
{
    public class CWin32
    {
        #region Methods
        /// <summary>
        /// Sequential layout with Pack = 1, so fields sit with no padding and must match the struct
        /// the native library fills. The IntPtr fields are 4 or 8 bytes depending on the process
        /// bitness.
        /// </summary>
        [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Ansi, Pack = 1)]
        public struct BMPBufferInfo
        {
            public IntPtr Id;
            public Int32 biWidth;
            public Int32 biHeight;
            public Int32 biBitCount;
            public IntPtr buffer;
            public Int32 bufferSize;
        };

        /// <summary>
        /// Windows leaves message numbers from WM_USER upward to applications. The custom messages
        /// below count up from it, so the window that receives them must use the same offsets.
        /// </summary>
        private const Int32 WM_USER = 0x400;
        public const Int32 WM_USER_HandShake = WM_USER + 1;
        public const Int32 WM_USER_SetLED = WM_USER + 2;
        public const Int32 WM_USER_HighPoint2340 = WM_USER + 3;
        public const Int32 WM_USER_HighPointResponse = WM_USER + 4;
        public const Int32 WM_USER_SW_Reboot = WM_USER + 5;
        public const Int32 WM_USER_HW_Reboot = WM_USER + 6;
        public const Int32 WM_USER_HW_Shutdown = WM_USER + 7;
        public const Int32 WM_USER_NVRSsu = WM_USER + 8;
        public const Int32 WM_USER_Read_HighPoint2340 = WM_USER + 9;
        public const Int32 WM_USER_Buzzer = WM_USER + 10;
        public const Int32 WM_USER_SW_WatchDog = WM_USER + 11;

        /// <summary>
        /// Standard Windows numbers. WM_VSCROLL takes one of the SB_ codes in wParam to scroll a
        /// line, a page or to the bottom. WM_SYSCOMMAND with SC_CLOSE asks a window to close.
        /// </summary>
        public const int WM_COPYDATA = 0x004A;
        public const int WM_VSCROLL = 0x0115;
        public const int SB_LINEDOWN = 1;
        public const int SB_PAGEDOWN = 3;
        public const int SB_BOTTOM = 7;
        public const int WM_KEYDOWN = 0x100;
        public const int WM_KEYUP = 0x101;
        public const int WM_SYSCOMMAND = 0x0112;
        public const int SC_CLOSE = 0xF060;


        /// <summary>
        /// Returns zero when no top-level window matches the class and title.
        /// </summary>
        [DllImport("user32.dll", SetLastError = false)]
        public extern static UInt32 FindWindow(String ClassName, String WindowName);

        /// <summary>
        /// The PostMessage and SendMessage overloads differ in how the window handle is typed and
        /// how lParam is marshaled. PostMessage queues the message and returns at once, while
        /// SendMessage waits for the receiver to handle it.
        /// </summary>
        [DllImport("user32.dll")]
        public static extern bool PostMessage(UInt32 hWnd, UInt32 Msg, UInt32 wParam, Byte[] lParam);

        [DllImport("user32.dll")]
        public static extern bool PostMessage(IntPtr hWnd, UInt32 Msg, UInt32 wParam, UInt32 lParam);

        [DllImport("user32.dll")]
        public static extern Boolean PostMessage(UInt32 hWnd, UInt32 Msg, UInt32 wParam, UInt32 lParam);

        [DllImport("user32.dll", CharSet = CharSet.Ansi)]
        public static extern bool PostMessage(UInt32 hWnd, UInt32 Msg, UInt32 wParam, ref TxStruct.CopyDataStruct lParam);


        [DllImport("user32.dll")]
        public static extern bool SendMessage(IntPtr hWnd, UInt32 Msg, UInt32 wParam, UInt32 lParam);

        [DllImport("user32.dll")]
        public static extern Boolean SendMessage(UInt32 hWnd, UInt32 Msg, UInt32 wParam, UInt32 lParam);

        [DllImport("user32.dll", CharSet = CharSet.Ansi)]
        public static extern bool SendMessage(UInt32 hWnd, UInt32 Msg, UInt32 wParam, Byte[] lParam);

        /// <summary>
        /// For WM_COPYDATA, the CopyDataStruct and the data it points to are valid only while the
        /// send call is running.
        /// </summary>
        [DllImport("user32.dll", CharSet = CharSet.Ansi)]
        public static extern bool SendMessage(UInt32 hWnd, UInt32 Msg, UInt32 wParam, ref TxStruct.CopyDataStruct lParam);

        /// <summary>
        /// Copies DIB bits to a device context at 1:1 scale. It returns the number of scan lines
        /// set.
        /// </summary>
        [DllImport("gdi32.dll")]
        public static extern int SetDIBitsToDevice(
            IntPtr hdc,         // handle of device context
            int XDest,          // x-coordinate of upper-left corner of 
            int YDest,          // y-coordinate of upper-left corner of 
            int dwWidth,        // source rectangle width
            int dwHeight,       // source rectangle height
            int XSrc,           // x-coordinate of lower-left corner of 
            int YSrc,           // y-coordinate of lower-left corner of 
            uint uStartScan,    // first scan line in array
            uint cScanLines,    // number of scan lines
            IntPtr lpvBits,     // array of DIB bits
            IntPtr BITMAPINFO,  // bitmap information
            uint fuColorUse     // RGB or palette indices
            );

        /// <summary>
        /// Maps the msvfw32 export StretchDIB to another managed name, which leaves StretchDIB free
        /// for the wrapper below.
        /// </summary>
        [DllImport("msvfw32.dll", EntryPoint = "StretchDIB")]
        public static extern void StretchDIB_vfw(
            IntPtr pHdrDst,
            IntPtr pDst,
            int XDst, int YDst, int XDstE, int YDstE,
            IntPtr pHdrSrc,
            IntPtr pSrc,
            int XSrc, int YSrc, int XSrcE, int YSrcE
            );

        /// <summary>
        /// Offset 8 of a BITMAPINFOHEADER is biHeight. A negative height marks a top-down bitmap,
        /// so taking its absolute value makes the destination bottom-up before resizing. For
        /// example, a height of -480 becomes 480. The source rectangle is passed on as
        /// BmpReSizeEx's x, y, w and h.
        /// </summary>
        public static void StretchDIB(
            IntPtr pHdrDst,
            IntPtr pDst,
            int XDst, int YDst, int XDstE, int YDstE,
            IntPtr pHdrSrc,
            IntPtr pSrc,
            int XSrc, int YSrc, int XSrcE, int YSrcE)
        {
            Marshal.WriteInt32(pHdrDst, 8, System.Math.Abs(Marshal.ReadInt32(pHdrDst, 8)));
            BmpReSizeEx(pHdrSrc, pSrc, XSrc, YSrc, XSrcE, YSrcE, pHdrDst, pDst, 0);//ReSize Method Fill = 0 or Break = 1, Check ReSizeEx Function
        }

        /// <summary>
        /// The caller supplies StringBuilders whose capacities match the size arguments. The call
        /// returns false on failure.
        /// </summary>
        [DllImport("kernel32.dll", SetLastError = false)]
        public static extern bool GetVolumeInformation(string Volume, StringBuilder VolumeName, uint VolumeNameSize, out uint SerialNumber, out uint SerialNumberLength, out uint flags, StringBuilder fs, uint fs_size);

        /// <summary>
        /// Each timeBeginPeriod call should be matched by a timeEndPeriod call with the same value,
        /// since the finer system timer resolution stays in effect until then. Both return zero on
        /// success.
        /// </summary>
        [DllImport("winmm.dll", EntryPoint = "timeBeginPeriod", SetLastError = true)]
        public static extern UInt32 TimeBeginPeriod(UInt32 uMilliseconds);
        [DllImport("winmm.dll", EntryPoint = "timeEndPeriod", SetLastError = true)]
        public static extern UInt32 TimeEndPeriod(UInt32 uMilliseconds);

        /// <param name="meminfo">
        /// MEMORYSTATUS结构体是Windows API指定的与内存使用情况相关的结构体，示例中定义为
        /// struct MEMORYSTATUS 
        /// { 
        /// DWORD dwLength; // sizeof(_MEMORYSTATUS)
        /// DWORD dwMemoryLoad; // percent of memory in use 
        /// SIZE_T dwTotalPhys; // bytes of physical memory 
        /// SIZE_T dwAvailPhys; // free physical memory bytes 
        /// SIZE_T dwTotalPageFile; // bytes of paging file 
        /// SIZE_T dwAvailPageFile; // free bytes of paging file 
        /// SIZE_T dwTotalVirtual; // user bytes of address space 
        /// SIZE_T dwAvailVirtual; // free user bytes 
        /// };
        /// </param>
        [StructLayout(LayoutKind.Sequential)]
        public struct MEMORY_INFO
        {
            public UInt32 dwLength;

            public UInt32 dwMemoryLoad;

            /// <summary>
            /// UIntPtr gives these fields the size of SIZE_T, so the layout matches in both 32-bit
            /// and 64-bit processes.
            /// </summary>
            public UIntPtr dwTotalPhys;

            public UIntPtr dwAvailPhys;

            public UIntPtr dwTotalPageFile;

            public UIntPtr dwAvailPageFile;

            public UIntPtr dwTotalVirtual;

            public UIntPtr dwAvailVirtual;
        }

        /// <summary>
        /// The caller must set dwLength to the struct size before the call. The counters are
        /// pointer-sized, so in a 32-bit process totals above 4 GB cannot be represented exactly.
        /// </summary>
        [DllImport("kernel32")]
        public static extern void GlobalMemoryStatus(ref MEMORY_INFO meminfo);
        #endregion

        #region DLL
        /// <summary>
        /// StdCall matches the native callback convention. A delegate passed to
        /// H264CodecSetCallback must stay referenced while it is registered, or the garbage
        /// collector can free it while native code still calls it.
        /// </summary>
        [UnmanagedFunctionPointer(CallingConvention.StdCall)]
        public delegate void SetBufferCallback(ref BMPBufferInfo p);
        /// <summary>
        /// The returned handle is the Id passed to the Reset, GetFormat, Decompress, SetCallback
        /// and Close calls.
        /// </summary>
        [DllImport("H264LIB.dll")]
        public static extern IntPtr H264CodecOpen();

        [DllImport("H264LIB.dll")]
        public static extern Int32 H264CodecReset(IntPtr Id);

        [DllImport("H264LIB.dll")]
        public static extern Int32 H264CodecResetEx(IntPtr Id);

        [DllImport("H264LIB.dll")]
        public static extern Int32 H264CodecGetFormat(IntPtr Id, ref Byte lpbi);

        /// <summary>
        /// Takes compressed input as a pointer and byte count. It writes the bitmap header and
        /// pixels to the two output pointers, with sz giving the size of the output buffer.
        /// H265CodecDecompress and the Median variant take the same arguments.
        /// </summary>
        [DllImport("H264LIB.dll")]
        public static extern Int32 H264CodecDecompress(IntPtr Id, IntPtr lpH264Data, Int32 DataSize, IntPtr lpBmpInfo, IntPtr lpBmpData, Int32 sz, Int32 Interlace);

        [DllImport("H264LIB.dll")]
        public static extern Int32 H265CodecDecompress(IntPtr Id, IntPtr lpH264Data, Int32 DataSize, IntPtr lpBmpInfo, IntPtr lpBmpData, Int32 sz, Int32 Interlace);

        [DllImport("H264LIB.dll")]
        public static extern Int32 H264CodecDecompressMedian(IntPtr Id, IntPtr lpH264Data, Int32 DataSize, IntPtr lpBmpInfo, IntPtr lpBmpData, Int32 sz, Int32 Interlace);

        [DllImport("H264LIB.dll")]
        public static extern Int32 H264CodecClose(IntPtr Id);

        [DllImport("H264LIB.dll")]
        public static extern Int32 H264CodecSetCallback(IntPtr id, SetBufferCallback callback);

        [DllImport("H264LIB.dll")]
        public static extern IntPtr VideoRenderOpen();

        [DllImport("H264LIB.dll")]
        public static extern Int32 VideoRenderClose(IntPtr id);

        /// <summary>
        /// Takes the same arguments as SetDIBitsToDevice, but draws to a window handle and adds the
        /// renderer Id returned by VideoRenderOpen.
        /// </summary>
        [DllImport("H264LIB.dll")]
        public static extern Int32 VideoRenderFrame(IntPtr hWnd, Int32 XDest, Int32 YDest, Int32 dwWidth, Int32 dwHeight, Int32 XSrc, Int32 YSrc, uint uStartScan, uint cScanLines, IntPtr lpvBits, IntPtr BITMAPINFO, uint fuColorUse, IntPtr Id);

        [DllImport("H264LIB.dll")]
        public static extern void BmpReSizeEx(IntPtr biHdrSrc, IntPtr SrcData, Int32 x, Int32 y, Int32 w, Int32 h, IntPtr biHdrDst, IntPtr DstData, Int32 Method);
        #endregion


        #region MPEG4DLL
        /// <summary>
        /// A separate decoder whose handle comes from MPEG4CodecOpen and is released by
        /// MPEG4CodecClose. Its decompress call has the same argument layout as the H264 one.
        /// </summary>
        [DllImport("MPEG4DLL.dll")]
        public static extern IntPtr MPEG4CodecOpen();

        [DllImport("MPEG4DLL.dll")]
        public static extern Int32 MPEG4CodecReset(IntPtr id);

        [DllImport("MPEG4DLL.dll")]
        public static extern Int32 MPEG4CodecDecompress(IntPtr id, IntPtr lpH264Data, Int32 DataSize, IntPtr lpBmpInfo, IntPtr lpBmpData, Int32 sz, Int32 Interlace);

        [DllImport("MPEG4DLL.dll")]
        public static extern Int32 MPEG4CodecClose(IntPtr id);

        #endregion MPEG4DLL
    }
}
