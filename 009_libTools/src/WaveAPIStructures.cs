using System;
using System.Runtime.InteropServices;

namespace libTools {
    /// <summary>
    /// Underlying types match the field widths of WAVEFORMATEX.
    /// </summary>
    public enum AudioChannels: ushort { Mono = 1, Stereo = 2 }
    public enum SampleRates: uint { 
        SR_48000 = 48000,
        SR_44100 = 44100,
        SR_24000 = 24000,
        SR_8000 = 8000
    }

    public enum WAVEFORMATS: ushort { WAVE_FORMAT_PCM = 1 }


    /// <summary>
    /// Win32 RECT structure with packing, to ensure correct layout.
    /// </summary>
    [System.Runtime.InteropServices.StructLayout(System.Runtime.InteropServices.LayoutKind.Sequential, Pack = 1)]
    public struct WIN32_RECT {
        public Int32 left;
        public Int32 top;
        public Int32 right;
        public Int32 bottom;

    }

    /// <summary>
    /// FourCC codes: four ASCII characters with the first one in the low byte, so MJPG is
    /// 0x47504A4D, read as 4D 'M', 4A 'J', 50 'P', 47 'G'.
    /// </summary>
    public enum fccCodec : uint {
        /// <summary>
        /// empty
        /// </summary>
        Empty = 0,
        /// <summary>
        /// Motion JPEG DIB
        /// </summary>
        MJPG = 0x47504A4D,
        /// <summary>
        /// Auxiliary audio data 
        /// </summary>
        auds = 0x73647561,
        /// <summary>
        /// H.264/MPEG-4 AVC
        /// </summary>
        H264 = 0x34363248,
        /// <summary>
        /// MPEG-4 Video
        /// </summary>
        MPG4 = 0x3447504D,
        /// <summary>
        /// Custom Drawing
        /// </summary>
        DRAW = 0x57415244,
        /// <summary>
        /// Text Data
        /// </summary>
        TEXT = 0x74786574
    }
}
