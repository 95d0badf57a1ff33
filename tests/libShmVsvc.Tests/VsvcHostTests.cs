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
        const int W = 64, H = 48;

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
                // As 008 does: write the request, wake the host by its named event, wait for its answer.
                Func<CShmVsvc, string, int> ask = (client, shm) =>
                {
                    client.Write(io, 0, size);
                    using (var request = new EventWaitHandle(false, EventResetMode.AutoReset, shm + "_client"))
                    using (var answer = new EventWaitHandle(false, EventResetMode.AutoReset, shm + "_host"))
                    {
                        request.Set();
                        answer.WaitOne(5000);
                    }
                    client.Read(io, 0, size);
                    return BitConverter.ToInt32(io, 4);
                };

                // Encode request: length, frame type, GOP number, sequence number, BMP file.
                byte[] wrong = Bmp.Bmp(W / 2, H, 0), src = Bmp.Bmp(W, H, 1);
                BitConverter.GetBytes(wrong.Length + 16).CopyTo(io, 0);
                wrong.CopyTo(io, 16);
                Assert.Equal((int)vsvcERR_E.vsvcERR_BADIMAGESIZE, ask(encClient, name + "E"));
                BitConverter.GetBytes(src.Length + 16).CopyTo(io, 0);
                BitConverter.GetBytes((int)vsvcFrameType_E.type_Auto).CopyTo(io, 4);
                src.CopyTo(io, 16);
                Assert.Equal((int)vsvcERR_E.vsvcERR_OK, ask(encClient, name + "E"));
                Assert.Equal((int)vsvcFrameType_E.type_iFrame, BitConverter.ToInt32(io, 8));

                // Reply: length, result, type, GOP, sequence, info header at 20, frame at 60.
                // Decode request: length, frame type, info header at 8, frame at 48.
                int frameLen = BitConverter.ToInt32(io, 0) - 60;
                Array.Copy(io, 20, io, 8, 40 + frameLen + 12);
                BitConverter.GetBytes(frameLen + 48).CopyTo(io, 0);
                BitConverter.GetBytes((int)vsvcFrameType_E.type_iFrame).CopyTo(io, 4);
                Assert.Equal((int)vsvcERR_E.vsvcERR_OK, ask(decClient, name + "D"));
                Assert.Equal(src.Skip(54), io.Skip(8 + 54).Take(src.Length - 54));

                // Closing a form ends its thread and releases its shared memory.
                host.Close();
                hostDecode.Close();
                Assert.False(File.Exists("/dev/shm/" + name + "E_bmp_stat") || File.Exists("/dev/shm/" + name + "D_bmp_stat"));
            }
        }
    }
}
