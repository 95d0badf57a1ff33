using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Threading;
using libShm;
using vsvcCodec;
using Xunit;
using Bmp = vsvcCodec.Tests.vsvcCodecTests;

namespace libShmVsvc.Tests
{
    public class VsvcHostTests
    {
        // The frames are large enough that the clients' buffers never move (the encode reply's
        // info header is handed on by address).
        const int W = 64, H = 48;

        // True once another process (the host) has mapped the shared memory of that name.
        static bool HostMapped(string name)
        {
            int self = Process.GetCurrentProcess().Id;
            foreach (string dir in Directory.GetDirectories("/proc"))
            {
                int pid;
                try
                {
                    if (int.TryParse(Path.GetFileName(dir), out pid) && pid != self
                        && File.ReadAllText(dir + "/maps").Contains("/dev/shm/" + name + "_bmp_stat"))
                        return true;
                }
                catch (IOException) { }
                catch (UnauthorizedAccessException) { }
            }
            return false;
        }

        static void WaitForHost(string name)
        {
            Stopwatch sw = Stopwatch.StartNew();
            while (!HostMapped(name) && sw.ElapsedMilliseconds < 20000)
                Thread.Sleep(50);
            Thread.Sleep(200); // the form's Load starts the thread that answers
        }

        [Fact]
        public void ClientsEncodeAndDecodeThroughTheHostPrograms()
        {
            string name = "TXTEST_" + Guid.NewGuid().ToString("N");
            vsvcEncoder.EncoderInfo info = vsvcEncoder.EncoderInfo.Default();
            info.dstWidth = W;
            info.dstHeight = H;
            using (CShmVsvcEncode enc = new CShmVsvcEncode(W, H, name + "E", 3, info))
            using (CShmVsvcDecode dec = new CShmVsvcDecode(W, H, name + "D", 3))
            {
                Assert.True(enc.IsHostOpen && dec.IsHostOpen);
                WaitForHost(name + "E");
                WaitForHost(name + "D");
                vsvcEncoder.FrameInfo fi = new vsvcEncoder.FrameInfo();
                for (int n = 0; n < 2; n++)
                {
                    byte[] src = Bmp.Bmp(W, H, n);
                    vsvcFrameData vsvc = new vsvcFrameData(new byte[enc.ShmSize], 0);
                    fi.FrameType = vsvcFrameType_E.type_Auto;
                    Assert.Equal(vsvcERR_E.vsvcERR_OK, enc.Encode(new bmpFrameData(src, src.Length), ref vsvc, ref fi));
                    Assert.Equal(n == 0 ? vsvcFrameType_E.type_iFrame : vsvcFrameType_E.type_pFrame, fi.FrameType);
                    Assert.Equal((uint)n, fi.SeqNum);

                    bmpFrameData bmp = new bmpFrameData(new byte[src.Length], 0);
                    Assert.Equal(vsvcERR_E.vsvcERR_OK, dec.Decode(ref bmp, vsvc, new vsvcDecoder.FrameInfo { FrameType = fi.FrameType }));
                    Assert.Equal(src.Skip(54), bmp.data.Skip(54));
                }
            }
        }

        [Fact]
        public void HostFormsAnswerRequestsInOneProcess()
        {
            string name = "TXTEST_" + Guid.NewGuid().ToString("N");
            int size = W * H * 3 + 54 + 100, self = Process.GetCurrentProcess().Id;
            byte[] io = new byte[size];
            using (var host = new VsvcHost.frmHost(size, 3, name + "E", 9999, 30, W, H, self))
            using (var hostDecode = new VsvcHostDecode.frmHostDecode(size, 3, name + "D", self))
            using (CShmVsvc encClient = new CShmVsvc(VsvcModes.Encode_Client, name + "E", size, 3))
            using (CShmVsvc decClient = new CShmVsvc(VsvcModes.Decode_Client, name + "D", size, 3))
            {
                host.Show();
                hostDecode.Show();
                Func<CShmVsvc, int> ask = client =>
                {
                    client.Write(io, 0, size);
                    for (int i = 0; i < 500 && !client.CanRead; i++)
                        Thread.Sleep(10);
                    client.Read(io, 0, size);
                    return BitConverter.ToInt32(io, 4);
                };

                // Encode request: length, frame type, GOP number, sequence number, BMP file.
                byte[] wrong = Bmp.Bmp(W / 2, H, 0), src = Bmp.Bmp(W, H, 1);
                BitConverter.GetBytes(wrong.Length + 16).CopyTo(io, 0);
                wrong.CopyTo(io, 16);
                Assert.Equal((int)vsvcERR_E.vsvcERR_BADIMAGESIZE, ask(encClient));
                BitConverter.GetBytes(src.Length + 16).CopyTo(io, 0);
                BitConverter.GetBytes((int)vsvcFrameType_E.type_Auto).CopyTo(io, 4);
                src.CopyTo(io, 16);
                Assert.Equal((int)vsvcERR_E.vsvcERR_OK, ask(encClient));
                Assert.Equal((int)vsvcFrameType_E.type_iFrame, BitConverter.ToInt32(io, 8));

                // Reply: length, result, type, GOP, sequence, info header at 20, frame at 60.
                // Decode request: length, frame type, info header at 8, frame at 48.
                int frameLen = BitConverter.ToInt32(io, 0) - 60;
                Array.Copy(io, 20, io, 8, 40 + frameLen + 12);
                BitConverter.GetBytes(frameLen + 48).CopyTo(io, 0);
                BitConverter.GetBytes((int)vsvcFrameType_E.type_iFrame).CopyTo(io, 4);
                Assert.Equal((int)vsvcERR_E.vsvcERR_OK, ask(decClient));
                Assert.Equal(src.Skip(54), io.Skip(8 + 54).Take(src.Length - 54));

                // Closing a form ends its thread and releases its shared memory.
                host.Close();
                hostDecode.Close();
                Assert.False(File.Exists("/dev/shm/" + name + "E_bmp_stat") || File.Exists("/dev/shm/" + name + "D_bmp_stat"));
            }
        }
    }
}
