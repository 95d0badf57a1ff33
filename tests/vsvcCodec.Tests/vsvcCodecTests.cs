/*
 * Round-trips BMP frames through vsvcEncoder and vsvcDecoder and checks their error codes. Bmp
 * draws a solid picture with an orange 8 by 8 square placed according to n, so frames differ, and
 * saves it as a BMP file. Encoder opens an encoder for 32 by 16 pictures with the given GOP length
 * and asserts that Open succeeded.
 */
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using System.Linq;
using Xunit;

namespace vsvcCodec.Tests
{
    public class vsvcCodecTests
    {
        // A BMP file of the given size and depth with a square whose place depends on n.
        public static byte[] Bmp(int w, int h, int n, PixelFormat format = PixelFormat.Format24bppRgb)
        {
            using (Bitmap bmp = new Bitmap(w, h, format))
            using (Graphics g = Graphics.FromImage(bmp))
            using (MemoryStream ms = new MemoryStream())
            {
                g.Clear(Color.SteelBlue);
                // Example: n = 2 puts the square's top-left corner at (6,4).
                g.FillRectangle(Brushes.Orange, n * 3, n * 2, 8, 8);
                bmp.Save(ms, ImageFormat.Bmp);
                return ms.ToArray();
            }
        }

        static vsvcEncoder Encoder(uint gop)
        {
            vsvcEncoder.EncoderInfo info = vsvcEncoder.EncoderInfo.Default();
            info.dstWidth = 32;
            info.dstHeight = 16;
            info.gop = gop;
            vsvcEncoder enc = new vsvcEncoder();
            Assert.Equal(vsvcERR_E.vsvcERR_OK, enc.Open(info));
            return enc;
        }

        [Fact]
        public void FramesRoundTripWithGopCountAndSequenceNumbers()
        {
            vsvcBase.Init();
            vsvcEncoder enc = Encoder(3);
            vsvcDecoder dec = new vsvcDecoder();
            dec.Open();
            var got = new System.Collections.Generic.List<string>();
            for (int n = 0; n < 4; n++)
            {
                byte[] src = Bmp(32, 16, n);
                vsvcFrameData vsvc = new vsvcFrameData(new byte[src.Length], 0);
                vsvcEncoder.FrameInfo fi = new vsvcEncoder.FrameInfo { FrameType = vsvcFrameType_E.type_Auto };
                // Encode writes the frame type, GOP count and sequence number back into fi.
                Assert.Equal(vsvcERR_E.vsvcERR_OK, enc.Encode(new bmpFrameData(src, src.Length), vsvc, fi));
                got.Add(string.Format("{0}/{1}/{2}", fi.FrameType, fi.NumOfGop, fi.SeqNum));

                bmpFrameData bmp = new bmpFrameData(new byte[src.Length], 0);
                Assert.Equal(vsvcERR_E.vsvcERR_OK, dec.Decode(vsvc, bmp, new vsvcDecoder.FrameInfo { FrameType = fi.FrameType }));
                Assert.Equal(src.Length, (int)bmp.data_len);
                // The first 54 bytes, the BMP header, are skipped; the pixel data must come back
                // exactly.
                Assert.Equal(src.Skip(54), bmp.data.Skip(54));
            }
            Assert.Equal(new[] { "type_iFrame/0/0", "type_pFrame/0/1", "type_pFrame/0/2", "type_iFrame/1/0" }, got);
            enc.Close();
            dec.Close();
        }

        [Fact]
        public void BadParametersAndMissingKeyFrameAreRefused()
        {
            vsvcEncoder.EncoderInfo bad = vsvcEncoder.EncoderInfo.Default();
            bad.gop = 0;
            // A GOP length of zero is refused at Open.
            Assert.Equal(vsvcERR_E.vsvcERR_BADPARAM, new vsvcEncoder().Open(bad));

            vsvcEncoder enc = Encoder(30);
            vsvcEncoder.FrameInfo fi = new vsvcEncoder.FrameInfo();
            vsvcFrameData vsvc = new vsvcFrameData(new byte[4096], 0);
            byte[] big = Bmp(64, 16, 0), deep = Bmp(32, 16, 0, PixelFormat.Format32bppRgb);
            // The encoder was opened for 32 by 16, so a 64-wide image gives a size error, and a
            // 32-bit image gives a depth error.
            Assert.Equal(vsvcERR_E.vsvcERR_BADIMAGESIZE, enc.Encode(new bmpFrameData(big, big.Length), vsvc, fi));
            Assert.Equal(vsvcERR_E.vsvcERR_BADBITDEPTH, enc.Encode(new bmpFrameData(deep, deep.Length), vsvc, fi));

            // Two frames, the second a P frame: a decoder that missed the first must wait for a key frame.
            byte[] src = Bmp(32, 16, 0);
            enc.Encode(new bmpFrameData(src, src.Length), vsvc, fi);
            // Asking for type_pFrame makes the second frame depend on the first.
            fi.FrameType = vsvcFrameType_E.type_pFrame;
            enc.Encode(new bmpFrameData(src, src.Length), vsvc, fi);
            Assert.Equal(vsvcFrameType_E.type_pFrame, fi.FrameType);
            vsvcDecoder dec = new vsvcDecoder();
            dec.Open();
            bmpFrameData bmp = new bmpFrameData(new byte[src.Length], 0);
            // A new decoder has seen no key frame yet, so it refuses the P frame.
            Assert.Equal(vsvcERR_E.vsvcERR_GOTOKEYFRAME, dec.Decode(vsvc, bmp, new vsvcDecoder.FrameInfo { FrameType = fi.FrameType }));
            // A 100-byte output buffer is too small for the decoded BMP and gives BADSIZE.
            Assert.Equal(vsvcERR_E.vsvcERR_BADSIZE, dec.Decode(vsvc, new bmpFrameData(new byte[100], 0), new vsvcDecoder.FrameInfo()));
        }
    }
}
