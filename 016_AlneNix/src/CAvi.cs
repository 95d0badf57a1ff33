/*
 * Platform-invoke bindings for the Windows AVIFile API. AVIFileInit must come before any other
 * call and AVIFileExit after the last one. AVIFileOpen and AVIFileCreateStream or AVIFileGetStream
 * return handles, which are later freed with AVIStreamRelease and AVIFileRelease. The structs are
 * passed by reference, so their field order and sizes must match the native layouts exactly. Three
 * key-frame helpers wrap AVIStreamFindSample with fixed search flags.
 */
using System;
using System.Runtime.InteropServices;

namespace AlneNix
{
    /// <summary>
    /// avifil32 (Video for Windows AVIFile) calls, enums and structs as CAviRead, CAviWrite,
    /// CAviWriteMgr and 015's AVI export use them. On Linux avifil32.dll maps to
    /// stubs/native/libavifil32.so.
    /// </summary>
    public class CAvi
    {
        private const string AVIFIL32 = "avifil32.dll";
        /// <summary>
        /// These flags are combined in the key-frame helpers below.
        /// </summary>
        private const int FIND_NEXT = 0x0001;
        private const int FIND_PREV = 0x0004;
        private const int FIND_KEY = 0x0010;

        /// <summary>
        /// Only success is named, so any other value returned is a failure code.
        /// </summary>
        public enum AVIErrCodes : int
        {
            AVIERR_OK = 0,
            err_none = AVIERR_OK,
        }
        /// <summary>
        /// The flags are combined: creating a file for writing uses OF_CREATE | OF_WRITE.
        /// </summary>
        [Flags]
        public enum OpenModes : int
        {
            OF_WRITE = 0x0001,
            OF_SHARE_DENY_NONE = 0x0040,
            OF_CREATE = 0x1000,
        }
        public enum fccType : int
        {
            /// <summary>
            /// Four-character codes are stored little-endian, so the first character is the lowest
            /// byte.
            /// </summary>
            vids = 0x73646976, // 'vids'
        }
        public enum StreamTypes : int
        {
            streamtypeVIDEO = 0x73646976, // 'vids'
        }
        /// <summary>
        /// This has the same value as StreamTypes.streamtypeVIDEO but is typed for the fccType
        /// parameter of AVIFileGetStream.
        /// </summary>
        public const fccType streamtypeVIDEO = fccType.vids;
        public enum fccCodec : int
        {
            H264 = 0x34363248, // 'H264'
            HEVC = 0x43564548, // 'HEVC'
        }
        [Flags]
        public enum SampleFlags : int
        {
            /// <summary>
            /// NONE marks frames that are not key frames when writing.
            /// </summary>
            NONE = 0,
            AVIIF_KEYFRAME = 0x10,
        }

        [StructLayout(LayoutKind.Sequential)]
        public struct RECT
        {
            public int left;
            public int top;
            public int right;
            public int bottom;
        }
        /// <summary>AVISTREAMINFOW; szName holds UTF-16 code units.</summary>
        [StructLayout(LayoutKind.Sequential)]
        public struct AVI_STREAM_INFO
        {
            public StreamTypes fccType;
            public fccCodec fccHandler;
            public int dwFlags;
            public int dwCaps;
            public short wPriority;
            public short wLanguage;
            public int dwScale;
            public int dwRate;
            public int dwStart;
            public int dwLength;
            public int dwInitialFrames;
            public int dwSuggestedBufferSize;
            public int dwQuality;
            public int dwSampleSize;
            public RECT rcFrame;
            public int dwEditCount;
            public int dwFormatChangeCount;
            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 64)]
            public UInt16[] szName;
        }
        [StructLayout(LayoutKind.Sequential)]
        public struct BITMAPINFOHEADER
        {
            public int biSize;
            public int biWidth;
            public int biHeight;
            public short biPlanes;
            public short biBitCount;
            public fccCodec biCompression;
            public int biSizeImage;
            public int biXPelsPerMeter;
            public int biYPelsPerMeter;
            public int biClrUsed;
            public int biClrImportant;
        }

        [DllImport(AVIFIL32)]
        public static extern void AVIFileInit();
        [DllImport(AVIFIL32)]
        public static extern void AVIFileExit();
        [DllImport(AVIFIL32)]
        public static extern AVIErrCodes AVIFileOpen(ref IntPtr ppfile, string szFile, OpenModes uMode, int pclsidHandler);
        [DllImport(AVIFIL32)]
        public static extern AVIErrCodes AVIFileGetStream(IntPtr pfile, ref IntPtr ppavi, fccType fccType, int lParam);
        /// <summary>
        /// The wide (W) export is used because AVI_STREAM_INFO carries a UTF-16 name.
        /// </summary>
        [DllImport(AVIFIL32, EntryPoint = "AVIFileCreateStreamW")]
        public static extern AVIErrCodes AVIFileCreateStream(IntPtr pfile, ref IntPtr ppavi, ref AVI_STREAM_INFO psi);
        [DllImport(AVIFIL32)]
        public static extern int AVIFileRelease(IntPtr pfile);
        [DllImport(AVIFIL32)]
        public static extern AVIErrCodes AVIStreamSetFormat(IntPtr pavi, int lPos, ref BITMAPINFOHEADER lpFormat, int cbFormat);
        [DllImport(AVIFIL32)]
        public static extern int AVIStreamLength(IntPtr pavi);
        /// <summary>
        /// lSize is the byte size of psi, taken from Marshal.SizeOf of the struct.
        /// </summary>
        [DllImport(AVIFIL32, EntryPoint = "AVIStreamInfoW")]
        public static extern AVIErrCodes AVIStreamInfo(IntPtr pavi, ref AVI_STREAM_INFO psi, int lSize);
        /// <summary>With lpBuffer Zero only plBytes (the frame's size) is filled.</summary>
        [DllImport(AVIFIL32)]
        public static extern int AVIStreamRead(IntPtr pavi, int lStart, int lSamples, IntPtr lpBuffer, int cbBuffer, ref int plBytes, ref int plSamples);
        [DllImport(AVIFIL32)]
        public static extern AVIErrCodes AVIStreamWrite(IntPtr pavi, int lStart, int lSamples, byte[] lpBuffer, int cbBuffer, SampleFlags dwFlags, int plSampWritten, int plBytesWritten);
        [DllImport(AVIFIL32)]
        public static extern int AVIStreamRelease(IntPtr pavi);
        [DllImport(AVIFIL32)]
        private static extern int AVIStreamFindSample(IntPtr pavi, int lPos, int lFlags);

        // The avifil32 macros of the same names; each returns -1 when there is no such key frame.
        public static int AVIStreamNextKeyFrame(IntPtr pavi, int lPos)
        {
            // The search starts after lPos, so a key frame at lPos itself is skipped. With key
            // frames at 0, 30 and 60, lPos 30 gives 60.
            return AVIStreamFindSample(pavi, lPos + 1, FIND_NEXT | FIND_KEY);
        }
        public static int AVIStreamPrevKeyFrame(IntPtr pavi, int lPos)
        {
            // The search starts before lPos. With key frames at 0, 30 and 60, lPos 30 gives 0.
            return AVIStreamFindSample(pavi, lPos - 1, FIND_PREV | FIND_KEY);
        }
        public static int AVIStreamNearestKeyFrame(IntPtr pavi, int lPos)
        {
            // A key frame at lPos itself counts here. With key frames at 0, 30 and 60, lPos 30
            // gives 30 and lPos 45 also gives 30.
            return AVIStreamFindSample(pavi, lPos, FIND_PREV | FIND_KEY);
        }
    }
}
