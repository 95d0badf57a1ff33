/*
 * Holds the constants shared by the frame builder: device type codes, the start and end marker
 * bytes, and the XOR checksum that GetCommands uses.
 */
namespace AlneNix
{
    public class CTxUDPDefine
    {
        public enum TypeIDs : byte
        {
            Empty = 0x00,
            CMS = 0x01,
            LxDvr = 0x03,
            AudioRx = 0x05,
            Relay = 0x0D,
            Camera = 0x10,
            MultiPD = 0x11,
            VideoServer = 0x12,
            PD2835 = 0x13,
            HISI16 = 0x14,
            NVS8_3520 = 0x15,
            NVS16 = 0x16,
            NVS4 = 0x17,
            RTSPProxy = 0x18,
            RTSPProxy_4CH = 0x19,
            Monitor = 0x20,
            txMedia = 0x22,
            Storage = 0x30,
            WinNVR = 0x31,
            WinNVRPlayer = 0x32,
            Mccp = 0x33,
            EMUSimulator = 0x40,
            DNPA = 0x41,
            DNPAServer = 0x42,
            PTZProxy = 0x99,
            RTSP = 0xe0,
        };
        public const byte CMD_STA = (byte)'#';
        public const byte CMD_END = (byte)0x40;

        /// <summary>
        /// XORs from ofs_STA+1 up to, but not including, ofs_STA+len-2, which skips the start byte
        /// and the final checksum and end slots. For a 16-byte frame at offset 0, that is bytes 1
        /// to 13. A len of 3 or less leaves the loop empty and returns 0.
        /// </summary>
        public static byte CheckSum(byte[] data, int ofs_STA, int len)
        {
            byte BCC = 0x00;
            int end = ofs_STA + len - 2;

            for (int j = ofs_STA + 1; j < end; j++)
            {
                BCC ^= data[j];
            }
            return BCC;
        }
    }
}
