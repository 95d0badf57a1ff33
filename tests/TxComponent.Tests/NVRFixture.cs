using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Reflection;
using System.Security.Cryptography.X509Certificates;
using System.Threading;
using System.Windows.Forms;
using AlneNix;
using CameraStandIn;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace TxComponent.Tests
{
    /// <summary>
    /// The NVR service (CNVRService) on loopback with cameras 1 and 2 each recording the camera
    /// stand-in's clip.h264 (176x144, 5 fps, a key frame every 2 s) four times over, from T0.
    /// </summary>
    public sealed class NVRFixture : IDisposable
    {
        public const string User = "viewer", Password = "s3cret";
        public static readonly string[] Macs = { "0A0000000001", "0A0000000002" };
        public static readonly DateTime T0 = new DateTime(2024, 5, 1, 8, 0, 0, DateTimeKind.Utc);
        public const int Seconds = 16;
        public readonly int Port;
        public readonly string Dir = Path.Combine(Path.GetTempPath(), "TxComponentTests-" + Guid.NewGuid().ToString("N"));

        public static readonly Clip Clip = new Clip(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "clip.h264"));

        public static int Time(int second) { return (int)CNVRTime.DateTimeToTimeStamp(T0.AddSeconds(second)); }

        /// <summary>Recorded picture i: the clip's picture i (looped) as Annex B.</summary>
        public static byte[] Picture(int i)
        {
            var pic = new MemoryStream();
            foreach (byte[] nal in Clip.Pictures[i % Clip.Pictures.Count])
            {
                pic.Write(new byte[] { 0, 0, 0, 1 }, 0, 4);
                pic.Write(nal, 0, nal.Length);
            }
            return pic.ToArray();
        }

        public NVRFixture()
        {
            Directory.CreateDirectory(Dir);
            var probe = new TcpListener(IPAddress.Loopback, 0);
            probe.Start();
            Port = ((IPEndPoint)probe.LocalEndpoint).Port;
            probe.Stop();

            var config = new CConfig { NVRDB = Path.Combine(Dir, "nvr.db"), BaseHDReserve = 0 };
            config.Basic.DiscoveryIP = "127.0.0.1";
            config.Basic.TCPListenPort = Port;
            config.Basic.MD5UID = User;
            config.Basic.MD5PWD = Password;
            config.HDDs.Add(new CConfig.HDDSettings { SerialNumber = 7, Slot = 1, SlotOn = true, Driver = Path.Combine(Dir, "D") });
            // The cameras' own connections go to a closed port: only the frames below are recorded.
            for (int n = 0; n < Macs.Length; n++)
                config.WorkMacList.Add(new CConfig.WorkMacSettings { RecNo = n + 1, mac = Macs[n], ip = "127.0.0.1", Port = 9, IsWork = true, CameraName = "Cam" + (n + 1), uid = "admin", pwd = "admin",
                    Schedules = { new CConfig.ScheduleSettings { Weekly = 0x7F, StartTime = 0, EndTime = 86399 } } });
            // CTcpClient loads welbeza.pfx from the startup folder, which under the test host is the
            // SDK's: the certificate beside the tests goes into its cache instead.
            typeof(CTcpClient).GetField("_cert", BindingFlags.NonPublic | BindingFlags.Static).SetValue(null,
                new X509Certificate(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "welbeza.pfx"), "<PFX_PASSWORD>"));
            CNVRService.Start(config);

            for (int n = 0; n < Macs.Length; n++)
            {
                var channel = new CNVRRecChannel(Macs[n], n + 1) { SelectType = TxEnum.VideoSelectType.Stream_Big, IsScheduleRecording = true, CameraName = "Cam" + (n + 1) };
                for (int i = 0; i < Seconds * 5; i++)
                    channel.AddFrame(new CNVRRecChannel.RecFrame { type = CNVRRecChannel.enumFrameType.MasterStrm, buf = Picture(i), IFrame = i % 10 == 0,
                        Time = T0.AddMilliseconds(200 * i), Width = 176, Height = 144, RecFPS = 5, VideoCodec = TxEnum.RecVideoCodec.H264 }, false);
                channel.ForceWrite();
                for (int w = 0; w < 500 && CAviWriteMgr.WriteQueueCount > 0; w++) Thread.Sleep(10);
                channel.Dispose();
            }
        }

        public void Dispose()
        {
            CNVRService.Stop();
            CGlobal.Config = new CConfig();
            CGlobal.HDDs.Clear();
            Directory.Delete(Dir, true);
        }

        /// <summary>Runs the form's messages until done() holds or ms pass.</summary>
        public static bool Pump(Func<bool> done, int ms = 10000)
        {
            DateTime end = DateTime.Now.AddMilliseconds(ms);
            while (!done() && DateTime.Now < end)
            {
                Application.DoEvents();
                Thread.Sleep(10);
            }
            return done();
        }
    }

    [CollectionDefinition("NVR")]
    public class NVRCollection : ICollectionFixture<NVRFixture> { }
}
