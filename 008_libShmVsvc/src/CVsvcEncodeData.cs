/*
 * Holds an error code, bitmap bytes and length, the info header as bytes and pointer, encoded
 * bytes and length, and the frame type.
 */
using System;
using vsvcCodec;

namespace libShmVsvc
{

    [Serializable]
    public class CVsvcEncodeData
    {
        public vsvcERR_E error_code;
        public Byte[] bmpFrameData;
        public UInt32 bmpFrameData_len;
        public Byte[] bmp_info_header;
        public IntPtr bmpInfoHeader;
        public Byte[] vsvcFrameData;
        public UInt32 vsvcFrameData_len;
        public vsvcFrameType_E FrameType;
    }

}
