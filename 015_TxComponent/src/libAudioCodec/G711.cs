using System;

namespace libAudioCodec
{
    /// <summary>
    /// G.711 A-law (ITU-T G.711): each byte becomes one 16-bit little-endian PCM sample.
    /// </summary>
    public static class CPCMA
    {
        public static byte[] decode(byte[] data)
        {
            byte[] pcm = new byte[data.Length * 2];
            for (int i = 0; i < data.Length; i++)
            {
                int a = data[i] ^ 0x55;
                int t = (a & 0x0F) << 4;
                int seg = (a & 0x70) >> 4;
                t += seg == 0 ? 8 : 0x108;
                if (seg > 1)
                    t <<= seg - 1;
                short s = (short)((a & 0x80) != 0 ? t : -t);
                pcm[2 * i] = (byte)s;
                pcm[2 * i + 1] = (byte)(s >> 8);
            }
            return pcm;
        }
    }

    /// <summary>
    /// G.711 μ-law (ITU-T G.711): each byte becomes one 16-bit little-endian PCM sample.
    /// </summary>
    public static class CPCMU
    {
        public static byte[] decode(byte[] data)
        {
            byte[] pcm = new byte[data.Length * 2];
            for (int i = 0; i < data.Length; i++)
            {
                int u = ~data[i];
                int t = (((u & 0x0F) << 3) + 0x84) << ((u & 0x70) >> 4);
                short s = (short)((u & 0x80) != 0 ? 0x84 - t : t - 0x84);
                pcm[2 * i] = (byte)s;
                pcm[2 * i + 1] = (byte)(s >> 8);
            }
            return pcm;
        }
    }
}
