using System;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;
using System.Threading;
using AlneNix;
using CameraStandIn;
using Xunit;

namespace AlneNix.Tests
{
    /// <summary>The classes that call Windows DLLs, over their replacements in stubs/native.</summary>
    public class NativeTests
    {
        [Fact]
        public void AdvanceTimerMeasuresElapsedTime()
        {
            var timer = new CAdvanceTimer();
            timer.Start();
            Thread.Sleep(200);
            Assert.InRange(timer.GetElapsedTime(1000), 195, 2000);
        }

        private static byte[] BmpFile(int width, int height)
        {
            using (var bmp = new Bitmap(width, height, PixelFormat.Format24bppRgb))
            using (var ms = new MemoryStream())
            {
                bmp.Save(ms, ImageFormat.Bmp);
                return ms.ToArray();
            }
        }

        /// <summary>
        /// Decodes the camera stand-in's clip picture by picture the way TxNVRDisplay does: into a
        /// .bmp buffer of another size first, which the callback replaces by one of the picture's
        /// size, then straight into that one; filtered: deinterlaced and through the median filter.
        /// </summary>
        [Theory]
        [InlineData("clip.h264", TxEnum.RecVideoCodec.H264, false)]
        [InlineData("clip.h264", TxEnum.RecVideoCodec.H264, true)]
        [InlineData("clip.h265", TxEnum.RecVideoCodec.HEVC, false)]
        public void H264DecodesTheClipToBitmapsOfItsSize(string file, TxEnum.RecVideoCodec codec, bool filtered)
        {
            var clip = new Clip(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, file));
            byte[] bmp = BmpFile(320, 240);
            GCHandle pin = GCHandle.Alloc(bmp, GCHandleType.Pinned);
            CWin32.SetBufferCallback resize = (ref CWin32.BMPBufferInfo p) =>
            {
                pin.Free();
                bmp = BmpFile(p.biWidth, p.biHeight);
                pin = GCHandle.Alloc(bmp, GCHandleType.Pinned);
                Marshal.Copy(p.buffer, bmp, 54, p.bufferSize);
            };
            var h264 = new CH264();
            Assert.True(h264.Open());
            int pictures = 0;
            try
            {
                foreach (var picture in clip.Pictures)
                {
                    byte[] frame = picture.SelectMany(nal => new byte[] { 0, 0, 0, 1 }.Concat(nal)).ToArray();
                    GCHandle data = GCHandle.Alloc(frame, GCHandleType.Pinned);
                    int res = h264.Decode(data.AddrOfPinnedObject(), frame.Length, Marshal.UnsafeAddrOfPinnedArrayElement(bmp, 14),
                        Marshal.UnsafeAddrOfPinnedArrayElement(bmp, 54), bmp.Length - 54, filtered ? 1 : 0, filtered, codec, resize);
                    data.Free();
                    // -11: no picture yet
                    Assert.True(res == 0 || res == -11, "decode result " + res);
                    if (res == 0) pictures++;
                }
            }
            finally
            {
                h264.Close();
                pin.Free();
            }
            Assert.True(pictures >= clip.Pictures.Count / 2, pictures + " pictures");
            using (var image = new Bitmap(new MemoryStream(bmp)))
            {
                Assert.Equal(new Size(176, 144), image.Size);
                // the test pattern: a yellow bar at the top; upright, so its rainbow band (many
                // colours to a row) lies below, where the bars above have few
                Color bar = image.GetPixel(99, 20);
                Assert.True(bar.R > 200 && bar.G > 200 && bar.B < 80, bar.ToString());
                Func<int, int> colours = y => Enumerable.Range(0, 176).Select(x => image.GetPixel(x, y))
                    .Select(c => (c.R >> 5, c.G >> 5, c.B >> 5)).Distinct().Count();
                Assert.True(colours(115) > 2 * colours(28), colours(115) + " colours in the band, " + colours(28) + " above");
            }
        }
    }
}
