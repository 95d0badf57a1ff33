using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Threading;
using AlneNix;
using CameraStandIn;
using Xunit;

namespace AlneNix.Tests
{
    /// <summary>
    /// The NVR service (CNVRService, as Program.Main starts it) on loopback with the camera
    /// stand-in: recording, camera status, discovery.
    /// </summary>
    [Collection("CGlobal")]
    public class ServiceTests : IDisposable
    {
        readonly string _dir = Path.Combine(Path.GetTempPath(), "ServiceTests-" + Guid.NewGuid().ToString("N"));
        readonly CConfig _config;

        public ServiceTests()
        {
            Directory.CreateDirectory(_dir);
            var probe = new TcpListener(IPAddress.Loopback, 0);
            probe.Start();
            int port = ((IPEndPoint)probe.LocalEndpoint).Port;
            probe.Stop();
            _config = new CConfig { NVRDB = Path.Combine(_dir, "nvr.db"), BaseHDReserve = 0 };
            _config.Basic.TCPListenPort = port;
            _config.Basic.DiscoveryIP = "127.0.0.1";
            _config.HDDs.Add(new CConfig.HDDSettings { SerialNumber = 5, Slot = 1, SlotOn = true, Driver = Path.Combine(_dir, "disk1") });
        }

        public void Dispose()
        {
            CNVRService.Stop();
            CGlobal.Config = new CConfig();
            CGlobal.HDDs.Clear();
            Directory.Delete(_dir, true);
        }

        void AddCamera(int recNo, int port, string pwd, CTxUDPDefine.TypeIDs type)
        {
            _config.WorkMacList.Add(new CConfig.WorkMacSettings { RecNo = recNo, mac = "0A000000000" + recNo, ip = "127.0.0.1", Port = port, IsWork = true, uid = "admin", pwd = pwd, TypeID = type,
                Schedules = { new CConfig.ScheduleSettings { Weekly = 0x7F, StartTime = 0, EndTime = 86400 } } });
        }

        static bool WaitFor(Func<bool> done)
        {
            var clock = Stopwatch.StartNew();
            while (!done() && clock.ElapsedMilliseconds < 15000)
                Thread.Sleep(100);
            return done();
        }

        static List<TxStruct.DBFileInfo> Files(int recNo)
        {
            var list = new List<TxStruct.DBFileInfo>();
            CNVRDB.GetFileInfoList(0, recNo.ToString(), 0, int.MaxValue, ref list);
            return list;
        }

        static int FrameCount(string file)
        {
            var read = new CAviRead();
            if (!read.OpenFile(file))
                return 0;
            int n = read.AVIStreamLength;
            read.Close();
            read.Dispose();
            return n;
        }

        [Fact]
        public void RecordsACameraOfEachProtocolAndShowsARefusedLoginInItsStatus()
        {
            var clip = new Clip(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "clip.h264"));
            var tx = new TxCameraServer(0, "admin", "secret", clip, 5, 176, 144);
            var rtsp = new RtspServer(0, "admin", "secret", "digest", clip, 5, null);
            tx.Start();
            rtsp.Start();
            try
            {
                AddCamera(1, tx.Port, "secret", CTxUDPDefine.TypeIDs.VideoServer);
                AddCamera(2, rtsp.Port, "secret", CTxUDPDefine.TypeIDs.RTSP);
                AddCamera(3, tx.Port, "wrong", CTxUDPDefine.TypeIDs.VideoServer);
                CNVRService.Start(_config);

                foreach (int recNo in new[] { 1, 2 })
                {
                    Assert.True(WaitFor(() => Files(recNo).Count == 1 && FrameCount(Files(recNo)[0].FullFileName) >= 5), "nothing recorded for camera " + recNo);
                    TxStruct.DBFileInfo file = Files(recNo)[0];
                    Assert.Equal("0A000000000" + recNo, file.mac);
                    Assert.StartsWith(Path.Combine(_dir, "disk1"), file.FullFileName);
                }
                List<CNVRRecord.CameraStatusInfo> status = CNVRService.Recorder.CameraStatus;
                Assert.Equal(new[] { true, true, false }, status.Select(s => s.Connection));
                Assert.Equal(new[] { true, true, false }, status.Select(s => s.Record));
                Assert.Empty(Files(3));
            }
            finally
            {
                tx.Stop();
                rtsp.Stop();
            }
        }

        [Fact]
        public void DiscoveryQueryGetsTheServiceAndItsPort()
        {
            CNVRService.Start(_config);
            // The query comes from another address (127.0.0.2) with another MAC: CBroadCastUDP drops
            // what carries its own NIC's MAC as its own echo, so a second CBroadCastMgr on this
            // machine could not ask.
            using (var client = new UdpClient(new IPEndPoint(IPAddress.Parse("127.0.0.2"), 6750)))
            {
                byte[] query = CTxUDPCmd.QueryDevice(CTxUDPDefine.TypeIDs.CMS, (IPEndPoint)client.Client.LocalEndPoint, new byte[] { 2, 0, 0, 0, 0, 9 });
                client.Send(query, query.Length, new IPEndPoint(IPAddress.Loopback, 6750));
                var answers = new List<CTxUDPParser.ResponseInfo>();
                var parser = new CTxUDPParser();
                parser.OnDeviceResponse += answers.Add;
                client.Client.ReceiveTimeout = 5000;
                IPEndPoint from = null;
                byte[] answer = client.Receive(ref from);
                parser.Parse(answer, answer.Length);

                CTxUDPParser.ResponseInfo info = Assert.Single(answers);
                Assert.Equal(CTxUDPParser.UDPResponses.DeviceResponse, info.ResponseCMD);
                Assert.Equal(CTxUDPDefine.TypeIDs.WinNVR, info.TypeID);
                Assert.Equal(_config.Basic.TCPListenPort, info.port);
                Assert.Equal("127.0.0.1", info.ip);
            }
        }
    }
}
