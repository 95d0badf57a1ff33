/*
 * Draws a 320x240 24-bit test picture (a steel-blue background with an orange circle) and saves it
 * as a BMP in memory. It then runs the BMP through the shared-memory encoder and back through the
 * shared-memory decoder. It prints the encoder's result, the byte counts, the frame type, the GOP
 * and sequence numbers, and whether the decoded pixel data equals the source. Both wrappers are
 * built with the same picture size and three as their third argument.
 */
using System;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using System.Linq;
using System.Threading;
using libShmVsvc;
using vsvcCodec;

namespace libShmVsvcExample
{
    // Encodes a bitmap through the VsvcHost program and decodes it back through VsvcHostDecode.
    static class Program
    {
        static void Main()
        {
            const int w = 320, h = 240;
            byte[] src;
            using (Bitmap bmp = new Bitmap(w, h, PixelFormat.Format24bppRgb))
            using (Graphics g = Graphics.FromImage(bmp))
            using (MemoryStream ms = new MemoryStream())
            {
                g.Clear(Color.SteelBlue);
                g.FillEllipse(Brushes.Orange, 100, 60, 120, 120);
                bmp.Save(ms, ImageFormat.Bmp);
                src = ms.ToArray();
            }
            using (CShmVsvcEncode enc = new CShmVsvcEncode(w, h, "TX_SHM_ENCODE_EXAMPLE", 3, vsvcEncoder.EncoderInfo.Default()))
            using (CShmVsvcDecode dec = new CShmVsvcDecode(w, h, "TX_SHM_DECODE_EXAMPLE", 3))
            {
                Thread.Sleep(3000); // the host programs start and open the shared memory
                vsvcEncoder.FrameInfo fi = new vsvcEncoder.FrameInfo { FrameType = vsvcFrameType_E.type_Auto };
                // The encoded-frame buffer is given the size of the encoder's shared memory, so
                // any frame the encoder can write there fits.
                vsvcFrameData vsvc = new vsvcFrameData(new byte[enc.ShmSize], 0);
                vsvcERR_E err = enc.Encode(new bmpFrameData(src, src.Length), ref vsvc, ref fi);
                Console.WriteLine("encode: {0}, {1} -> {2} bytes, {3}, GOP {4}, #{5}", err, src.Length, vsvc.data_len, fi.FrameType, fi.NumOfGop, fi.SeqNum);
                if (err != vsvcERR_E.vsvcERR_OK) return;
                bmpFrameData back = new bmpFrameData(new byte[src.Length], 0);
                err = dec.Decode(ref back, vsvc, new vsvcDecoder.FrameInfo { FrameType = fi.FrameType });
                // A 24-bit BMP saved this way starts with a 14-byte file header and a 40-byte info
                // header, so skipping 54 bytes compares only the pixel rows.
                Console.WriteLine("decode: {0}, same pixels: {1}", err, src.Skip(54).SequenceEqual(back.data.Skip(54)));
            }
        }
    }
}
