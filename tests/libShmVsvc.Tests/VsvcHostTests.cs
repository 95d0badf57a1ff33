/*
 * Runs the VSVC encode and decode hosts against CShmVsvc clients over shared memory. The first
 * test builds both host forms in this process. The ask helper writes each request into the
 * client's shared buffer, sets the client event, waits on the host event and then reads the reply.
 * The encode reply is reshaped in place into a decode request, so the decoded picture can be
 * compared with the source. The second test round-trips one frame through CShmVsvcEncode and
 * CShmVsvcDecode, with their hosts running as separate processes.
 */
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
            // The buffer holds a whole 24-bit W by H BMP, that is the pixels plus the 54-byte file
            // header, with 100 bytes to spare for the request and reply fields. The current
            // process id is handed to both hosts.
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
                ShmEvent[] encEvents = { new ShmEvent(name + "E_client"), new ShmEvent(name + "E_host") };
                ShmEvent[] decEvents = { new ShmEvent(name + "D_client"), new ShmEvent(name + "D_host") };
                Func<CShmVsvc, ShmEvent[], int> ask = (client, events) =>
                {
                    client.Write(io, 0, size);
                    events[0].Set();
                    // The wait is bounded at 5 seconds, so a host that never answers makes the
                    // asserts fail instead of hanging the test.
                    events[1].WaitOne(5000);
                    client.Read(io, 0, size);
                    // The result code sits at offset 4 of each reply.
                    return BitConverter.ToInt32(io, 4);
                };

                // Encode request: length, frame type, GOP number, sequence number, BMP file.
                byte[] wrong = Bmp.Bmp(W / 2, H, 0), src = Bmp.Bmp(W, H, 1);
                // A half-width image goes first. The frame type and the other fields in bytes 4 to
                // 15 are still zero from the new buffer, and the host must refuse the image size.
                BitConverter.GetBytes(wrong.Length + 16).CopyTo(io, 0);
                wrong.CopyTo(io, 16);
                Assert.Equal((int)vsvcERR_E.vsvcERR_BADIMAGESIZE, ask(encClient, encEvents));
                BitConverter.GetBytes(src.Length + 16).CopyTo(io, 0);
                BitConverter.GetBytes((int)vsvcFrameType_E.type_Auto).CopyTo(io, 4);
                src.CopyTo(io, 16);
                Assert.Equal((int)vsvcERR_E.vsvcERR_OK, ask(encClient, encEvents));
                Assert.Equal((int)vsvcFrameType_E.type_iFrame, BitConverter.ToInt32(io, 8));

                // Reply: length, result, type, GOP, sequence, info header at 20, frame at 60.
                // Decode request: length, frame type, info header at 8, frame at 48.
                int frameLen = BitConverter.ToInt32(io, 0) - 60;
                Array.Copy(io, 20, io, 8, 40 + frameLen + 12);
                BitConverter.GetBytes(frameLen + 48).CopyTo(io, 0);
                BitConverter.GetBytes((int)vsvcFrameType_E.type_iFrame).CopyTo(io, 4);
                Assert.Equal((int)vsvcERR_E.vsvcERR_OK, ask(decClient, decEvents));
                // The decoded BMP starts at offset 8 of the reply, and its pixels after the
                // 54-byte header must match the source exactly.
                Assert.Equal(src.Skip(54), io.Skip(8 + 54).Take(src.Length - 54));

                // Closing a form ends its thread and releases its shared memory.
                host.Close();
                hostDecode.Close();
                // On Linux the named segments appear as files under /dev/shm, so their absence
                // shows that closing the forms released them.
                Assert.False(File.Exists("/dev/shm/" + name + "E_bmp_stat") || File.Exists("/dev/shm/" + name + "D_bmp_stat"));
            }
        }

        [Fact]
        public void ClientEncodesAndDecodesThroughHostProcesses()
        {
            string name = "TXTEST_" + Guid.NewGuid().ToString("N");
            vsvcEncoder.EncoderInfo info = vsvcEncoder.EncoderInfo.Default();
            info.dstWidth = W;
            info.dstHeight = H;
            byte[] src = Bmp.Bmp(W, H, 1);
            using (var enc = new CShmVsvcEncode(W, H, name + "E", 3, info))
            using (var dec = new CShmVsvcDecode(W, H, name + "D", 3))
            {
                Thread.Sleep(3000); // VsvcHost and VsvcHostDecode start and open their shared memory
                var fi = new vsvcEncoder.FrameInfo { FrameType = vsvcFrameType_E.type_Auto };
                // The output frame buffer is sized to the client's shared memory, so any reply
                // fits in it.
                var frame = new vsvcFrameData(new byte[enc.ShmSize], 0);
                Assert.Equal(vsvcERR_E.vsvcERR_OK, enc.Encode(new bmpFrameData(src, src.Length), ref frame, ref fi));
                Assert.Equal(vsvcFrameType_E.type_iFrame, fi.FrameType);
                var back = new bmpFrameData(new byte[src.Length], 0);
                Assert.Equal(vsvcERR_E.vsvcERR_OK, dec.Decode(ref back, frame, new vsvcDecoder.FrameInfo { FrameType = fi.FrameType }));
                // Only pixel data is compared; the 54-byte header is skipped.
                Assert.Equal(src.Skip(54), back.data.Skip(54));
            }
        }
    }
}
