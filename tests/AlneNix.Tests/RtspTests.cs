/*
 * Runs CRTSPLive555 against an in-process RtspServer on loopback. The server serves a clip from
 * the test output folder to user admin with password secret, under the theory's auth scheme. Event
 * handlers collect the login result, the codecs, the first key frame and frame counts, while the
 * test thread polls them through WaitFor. The finally blocks dispose the client and stop the
 * camera even when an assertion fails.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Threading;
using AlneNix;
using CameraStandIn;
using Xunit;

namespace AlneNix.Tests
{
    /// <summary>CRTSPLive555 over 006's CRTSPClient against the camera stand-in on 127.0.0.1.</summary>
    public class RtspTests
    {
        private static RtspServer StartCamera(string auth, string clip)
        {
            // Port 0 lets the operating system pick a free port, which is read back through
            // camera.Port.
            var camera = new RtspServer(0, "admin", "secret", auth, new Clip(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, clip)), 5, null);
            camera.Start();
            return camera;
        }

        /// <summary>
        /// Polls every 50 ms for up to 10 s, then checks once more so a condition met at the
        /// deadline still counts; false means it timed out.
        /// </summary>
        private static bool WaitFor(Func<bool> done)
        {
            var clock = Stopwatch.StartNew();
            while (!done() && clock.ElapsedMilliseconds < 10000)
                Thread.Sleep(50);
            return done();
        }

        [Theory]
        [InlineData(true, "digest", "clip.h264")]
        [InlineData(false, "basic", "clip.h264")]
        [InlineData(true, "basic", "clip.h265")]
        public void ConnectRecordsTheCamerasFramesUntilDisconnect(bool interleave, string auth, string clip)
        {
            RtspServer camera = StartCamera(auth, clip);
            var rtsp = new CRTSPLive555("00:11:22:33:44:55", 1, camera.Port);
            bool? login = null;
            int keyFrames = 0, frames = 0;
            byte[] keyFrame = null;
            var codecs = new System.Collections.Generic.HashSet<TxEnum.RecVideoCodec>();
            rtsp.OnRtspLogin += (s, ok) => login = ok;
            rtsp.OnOnVideoFrameCompleted += (s, buf, codec, iframe) =>
            {
                // The set is locked because the handler and the assertions may run on different
                // threads.
                lock (codecs)
                    codecs.Add(codec);
                if (iframe && keyFrame == null)
                    keyFrame = buf;
                if (iframe) keyFrames++; else frames++;
            };
            try
            {
                rtsp.Connect("rtsp://127.0.0.1:" + camera.Port + "/", "admin", "secret", false, interleave);
                Assert.True(WaitFor(() => keyFrames >= 1 && frames >= 5), "no frames");
                Assert.True(login == true && rtsp.Connected);
                Assert.Equal(clip == "clip.h264" ? TxEnum.RecVideoCodec.H264 : TxEnum.RecVideoCodec.HEVC, Assert.Single(codecs));
                // A key frame arrives with the four-byte start code 00 00 00 01 in front of its
                // first NAL unit.
                Assert.Equal(new byte[] { 0, 0, 0, 1 }, new[] { keyFrame[0], keyFrame[1], keyFrame[2], keyFrame[3] });
                if (clip == "clip.h264")
                {
                    // sized from the SDP's parameter sets through CH264
                    Assert.Equal(176, rtsp.videoWidth);
                    Assert.Equal(144, rtsp.videoHeight);
                    // 0x67 is the H.264 NAL header of a sequence parameter set, so the key frame
                    // begins with it.
                    Assert.Equal(0x67, keyFrame[4]);
                }
                // Exactly one play session is open on the camera; after Disconnect it must drop to
                // 0, so the teardown reaches the server.
                Assert.Equal(1, camera.Playing);
                rtsp.Disconnect();
                Assert.True(WaitFor(() => camera.Playing == 0), "the camera still sends");
            }
            finally
            {
                rtsp.Dispose();
                camera.Stop();
            }
        }

        [Fact]
        public void WrongPasswordFailsTheLogin()
        {
            RtspServer camera = StartCamera("digest", "clip.h264");
            var rtsp = new CRTSPLive555("00:11:22:33:44:55", 1, camera.Port);
            bool? login = null;
            rtsp.OnRtspLogin += (s, ok) => login = ok;
            try
            {
                rtsp.Connect("rtsp://127.0.0.1:" + camera.Port + "/", "admin", "wrong", false, true);
                // Waits for the login event itself, which must report false rather than never
                // come.
                Assert.True(WaitFor(() => login != null));
                Assert.False(login.Value);
            }
            finally
            {
                rtsp.Dispose();
                camera.Stop();
            }
        }
    }
}
