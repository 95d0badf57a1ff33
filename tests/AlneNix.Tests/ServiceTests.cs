/*
 * Starts the NVR service from a CConfig that puts the database and the one disk slot in a fresh
 * temp folder, listens on a free TCP port and answers discovery on 127.0.0.1. Tests add cameras to
 * WorkMacList before CNVRService.Start, pointing them at in-process camera servers on loopback.
 * They then poll the database, the AVI files or a CTxTcp client through WaitFor until the expected
 * state appears. The tests share CGlobal with other classes, hence the "CGlobal" collection, which
 * keeps them from running in parallel. Dispose stops the service, resets CGlobal.Config and
 * CGlobal.HDDs and deletes the folder, so every test starts from an empty service. Private members
 * are reached by reflection where the code offers no public way in.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Reflection;
using System.Security.Cryptography.X509Certificates;
using System.Threading;
using AlneNix;
using CameraStandIn;
using libTools;
using Xunit;

namespace AlneNix.Tests
{
    /// <summary>
    /// The NVR service (CNVRService, as Program.Main starts it) on loopback with the camera
    /// stand-in: recording, camera status, a camera's events and audio, discovery.
    /// </summary>
    [Collection("CGlobal")]
    public class ServiceTests : IDisposable
    {
        /// <summary>
        /// xUnit builds a new instance for each test, so each test gets its own folder, database
        /// and disk.
        /// </summary>
        readonly string _dir = Path.Combine(Path.GetTempPath(), "ServiceTests-" + Guid.NewGuid().ToString("N"));
        readonly CConfig _config;

        public ServiceTests()
        {
            Directory.CreateDirectory(_dir);
            // A listener on port 0 obtains a free port from the operating system and is stopped
            // again, so the service can bind that port itself.
            var probe = new TcpListener(IPAddress.Loopback, 0);
            probe.Start();
            int port = ((IPEndPoint)probe.LocalEndpoint).Port;
            probe.Stop();
            _config = new CConfig { NVRDB = Path.Combine(_dir, "nvr.db"), BaseHDReserve = 0 };
            _config.Basic.TCPListenPort = port;
            _config.Basic.DiscoveryIP = "127.0.0.1";
            // The only disk is a folder under _dir; the recording test checks that every file path
            // starts with it.
            _config.HDDs.Add(new CConfig.HDDSettings { SerialNumber = 5, Slot = 1, SlotOn = true, Driver = Path.Combine(_dir, "disk1") });
        }

        public void Dispose()
        {
            // The service is stopped first so it no longer writes into the folder that is deleted
            // below.
            CNVRService.Stop();
            CGlobal.Config = new CConfig();
            CGlobal.HDDs.Clear();
            Directory.Delete(_dir, true);
        }

        /// <summary>
        /// The MAC is "0A000000000" followed by recNo, which gives twelve characters for a
        /// one-digit recNo, e.g. 1 gives "0A0000000001". The schedule runs from 0 to 86400, a whole
        /// day in seconds, so recording does not wait for an alarm.
        /// </summary>
        void AddCamera(int recNo, int port, string pwd, CTxUDPDefine.TypeIDs type)
        {
            _config.WorkMacList.Add(new CConfig.WorkMacSettings { RecNo = recNo, mac = "0A000000000" + recNo, ip = "127.0.0.1", Port = port, IsWork = true, uid = "admin", pwd = pwd, TypeID = type,
                Schedules = { new CConfig.ScheduleSettings { Weekly = 0x7F, StartTime = 0, EndTime = 86400 } } });
        }

        /// <summary>
        /// Polls every 100 ms for up to 15 s, then checks once more so a condition met at the
        /// deadline still counts.
        /// </summary>
        static bool WaitFor(Func<bool> done)
        {
            var clock = Stopwatch.StartNew();
            while (!done() && clock.ElapsedMilliseconds < 15000)
                Thread.Sleep(100);
            return done();
        }

        /// <summary>
        /// Lists every file of the camera recNo over the whole time range, 0 to int.MaxValue; the
        /// camera number is passed as a string.
        /// </summary>
        static List<TxStruct.DBFileInfo> Files(int recNo)
        {
            var list = new List<TxStruct.DBFileInfo>();
            CNVRDB.GetFileInfoList(0, recNo.ToString(), 0, int.MaxValue, ref list);
            return list;
        }

        /// <summary>
        /// Returns 0 when the file cannot be opened, so WaitFor simply keeps polling; otherwise it
        /// reads the stream length and releases the reader.
        /// </summary>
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
        public void RecordsACameraOfEachProtocolAndOneOverTlsAndShowsARefusedLoginInItsStatus()
        {
            var clip = new Clip(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "clip.h264"));
            // CTcpClient loads welbeza.pfx from the startup folder, which under the test host is the
            // SDK's: the certificate beside the tests goes into its cache, and the TLS camera serves it.
            var cert = new X509Certificate(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "welbeza.pfx"), "<PFX_PASSWORD>");
            typeof(CTcpClient).GetField("_cert", BindingFlags.NonPublic | BindingFlags.Static).SetValue(null, cert);
            // All three servers take OS-chosen ports; only the third is given the certificate.
            var tx = new TxCameraServer(0, "admin", "secret", clip, 5, 176, 144);
            var rtsp = new RtspServer(0, "admin", "secret", "digest", clip, 5, null);
            var tls = new TxCameraServer(0, "admin", "secret", clip, 5, 176, 144, null, 0, cert);
            tx.Start();
            rtsp.Start();
            tls.Start();
            try
            {
                AddCamera(1, tx.Port, "secret", CTxUDPDefine.TypeIDs.VideoServer);
                AddCamera(2, rtsp.Port, "secret", CTxUDPDefine.TypeIDs.RTSP);
                // Camera 3 reuses camera 1's server with the wrong password, so the refused login
                // shows in its status and no file is written.
                AddCamera(3, tx.Port, "wrong", CTxUDPDefine.TypeIDs.VideoServer);
                AddCamera(4, tls.Port, "secret", CTxUDPDefine.TypeIDs.VideoServer);
                // Index 3 is the fourth AddCamera call, camera 4, the one pointed at the TLS
                // server.
                _config.WorkMacList[3].ssl = true;
                CNVRService.Start(_config);

                foreach (int recNo in new[] { 1, 2, 4 })
                {
                    // Each working camera must have exactly one file, and that file must hold at
                    // least five frames.
                    Assert.True(WaitFor(() => Files(recNo).Count == 1 && FrameCount(Files(recNo)[0].FullFileName) >= 5), "nothing recorded for camera " + recNo);
                    TxStruct.DBFileInfo file = Files(recNo)[0];
                    Assert.Equal("0A000000000" + recNo, file.mac);
                    Assert.StartsWith(Path.Combine(_dir, "disk1"), file.FullFileName);
                }
                List<CNVRRecord.CameraStatusInfo> status = CNVRService.Recorder.CameraStatus;
                // The status list follows the order of WorkMacList, so the third entry is camera 3
                // with the refused login.
                Assert.Equal(new[] { true, true, false, true }, status.Select(s => s.Connection));
                Assert.Equal(new[] { true, true, false, true }, status.Select(s => s.Record));
                Assert.Empty(Files(3));
            }
            finally
            {
                tx.Stop();
                rtsp.Stop();
                tls.Stop();
            }
        }

        /// <summary>
        /// Calls the private Send of client.Cmd with the Alarm_Info command. The writer first puts
        /// the sub-command byte and then the caller's payload, and the last argument is the byte 0.
        /// </summary>
        static void AlarmInfo(CTxTcp client, CTxTcp.AlarmInfoDesc sub, Action<BEMemoryStream> payload)
        {
            typeof(CTxTcpCommands).GetMethod("Send", BindingFlags.NonPublic | BindingFlags.Instance).Invoke(client.Cmd,
                new object[] { CTxTcp.PDDesc.Alarm_Info, (Action<BEMemoryStream>)(ms => { ms.WriteByte((byte)sub); payload(ms); }), (byte)0 });
        }

        [Fact]
        public void RecordsACamerasAlarmsBlocksCardReadsAndAudioForTheClientsSearchesAndPlayback()
        {
            // 8000 bytes of 0xFF, silence in μ-law, served as the camera's audio.
            string audio = Path.Combine(_dir, "silence.ulaw");
            File.WriteAllBytes(audio, Enumerable.Repeat((byte)0xFF, 8000).ToArray());
            // Events every 2 s: alarms on for 1 s, a card read, blocks with the key frames.
            var tx = new TxCameraServer(0, "admin", "secret", new Clip(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "clip.h264")), 5, 176, 144, audio, 2);
            tx.Start();
            var client = new CTxTcp();
            try
            {
                AddCamera(1, tx.Port, "secret", CTxUDPDefine.TypeIDs.VideoServer);
                _config.WorkMacList[0].CameraName = "Gate";
                CNVRService.Start(_config);
                // At least four ended alarm rows, i.e. motion and sensor rows from two event
                // rounds, must exist before the searches run.
                Assert.True(WaitFor(() => CNVRDB.GetAlarmLogInfoList(1, 0, int.MaxValue).Count(a => a.EndTime > a.StartTime) >= 4), "no second alarm ended");
                Thread.Sleep(1500); // written to the recording and the block index

                var alarms = new List<TxStruct.AlarmLogInfo>();
                TxStruct.CardReaderLogs cards = null;
                List<int> blocks = null;
                var frames = new List<CTxTcpParser.VideoFrameInfo>();
                var sounds = new List<CTxTcpParser.AudioFrameInfo>();
                bool login = false;
                // The handlers are attached before Connect so no response can arrive unseen.
                client.Parser.OnLoginResponse += ok => login = ok;
                client.Parser.OnResponseFilteredAlarmLog += (l, page, last) => alarms.AddRange(l);
                client.Parser.OnResponseCardReaderLogs += l => cards = l;
                client.Parser.OnResponseBlockTriggerTimes += (c, times) => blocks = times;
                client.Parser.OnResponseVideoFrame += f => { lock (frames) frames.Add(f); };
                client.Parser.OnResponseAudioFrame2 += f => { lock (sounds) sounds.Add(f); };
                // Logs in with the MD5 user and password held in the service's config.
                client.Connect("127.0.0.1", _config.Basic.TCPListenPort, _config.Basic.MD5UID, _config.Basic.MD5PWD);
                Assert.True(WaitFor(() => login));

                // A client's card read for the camera, then the three searches.
                DateTime now = DateTime.UtcNow, from = now.AddMinutes(-1);
                // The client's own card read, for camera 1's MAC: user Bob, card 0002, door Side,
                // at now.
                AlarmInfo(client, CTxTcp.AlarmInfoDesc.TriggerCardReader, ms => { ms.WriteMac("0A0000000001"); ms.WriteStringWithLength("Bob"); ms.WriteStringWithLength("0002"); ms.WriteStringWithLength("Side"); ms.WriteTimeT(now); });
                Thread.Sleep(300);
                AlarmInfo(client, CTxTcp.AlarmInfoDesc.GetFilteredAlarmLogByRecNo, ms =>
                {
                    ms.WriteInt32(1);
                    ms.WriteInt32(1);
                    ms.WriteInt32((int)(TxEnum.AlarmLogType.Motion | TxEnum.AlarmLogType.Sensor));
                    ms.WriteTimeT(from, now.AddMinutes(1));
                    ms.WriteBytes(0, 1); // by start time, ascending
                    ms.WriteInt32(2);
                    ms.WriteInt32(0);
                });
                AlarmInfo(client, CTxTcp.AlarmInfoDesc.GetCardReaderLogs, ms =>
                {
                    ms.WriteInt32((int)TxStruct.CardReaderLogConditions.Columns.AccessTime);
                    ms.WriteInt32((int)System.Windows.Forms.SortOrder.Ascending);
                    ms.WriteInt32(10);
                    ms.WriteInt32(0);
                    ms.WriteBoolean(true);
                    ms.WriteTimeT(from, now.AddMinutes(1));
                    ms.WriteBoolean(false);
                    ms.WriteInt32(0);
                    ms.WriteBoolean(false);
                    ms.WriteInt32(0);
                });
                // Index 5 * 16 + 5 = 85 is the block at row 5, column 5 of the 16 by 16 grid.
                var condition = new TxStruct.CBlockSearchCondition { recNo = 1, startTime_utc = from, endTime_utc = now, threshold = 95, block_col_count = 16, block_row_count = 16 };
                condition.checking_block_indexes.Add(5 * 16 + 5);
                AlarmInfo(client, CTxTcp.AlarmInfoDesc.GetBlockTriggerTimes, condition.WriteToDescriptor);
                // All three searches answer asynchronously, so the test waits until each has
                // delivered its result.
                Assert.True(WaitFor(() => alarms.Count == 2 && cards != null && blocks != null));

                // The alarms, the camera's card read and the moved blocks at one time; the client's card read.
                int start = alarms[0].StartTime;
                Assert.Equal(new[] { "Motion/Gate", "Sensor/Gate" }, alarms.Select(a => $"{a.Type}/{a.CameraName}").OrderBy(a => a));
                Assert.All(alarms, a => Assert.InRange(a.StartTime, start - 1, start + 1));
                Assert.InRange(blocks.First(), start - 1, start + 1);
                // The first log by access time is the camera's own card read; Bob's entry is the
                // client's card read sent above.
                Assert.Equal(new[] { "Ann/0001/1", "Bob/0002/Side" }, cards.logs.Take(1).Concat(cards.logs.Where(l => l.Uid == "Bob")).Select(l => $"{l.Uid}/{l.CardNo}/{l.DoorName}"));
                Assert.InRange((int)CNVRTime.DateTimeToTimeStamp(cards.logs[0].AccessTime), start - 1, start + 1);
                Assert.All(cards.logs, l => Assert.Equal("0A0000000001", l.CamMac));

                // Playback: frames in an alarm carry its flags (tail bytes 19 sensor, 21 motion),
                // frames between alarms no motion flag; the camera's ADPCM audio frames come too.
                client.Cmd.NVR_SetPlayActionSync(CTxTcp.PlayActionCode.Play_Sync_Open, new TxStruct.SyncPlayInfo { type = TxEnum.PlayStreamType.Stream_BA, SeekTime = start, StartTime = start, EndTime = start + 60,
                    ActionSN = 1, PlayList = new List<TxStruct.SyncPlay> { new TxStruct.SyncPlay { ShowNo = 1, RecNo = 1, MAC = "0A0000000001" } } });
                client.Cmd.NVR_SetPlayActionSync(CTxTcp.PlayActionCode.Play_Sync_Forward, new TxStruct.SyncPlayInfo { type = TxEnum.PlayStreamType.Stream_BA, SeekTime = start, StartTime = start, EndTime = start + 60,
                    ActionSN = 2, PlayList = new List<TxStruct.SyncPlay> { new TxStruct.SyncPlay { ShowNo = 1, RecNo = 1, MAC = "0A0000000001" } } });
                // The last four bytes of a frame hold the length of a tail block that ends the
                // data, and offset counts from that block's start. For example, 100 bytes ending
                // in 30 put the tail at byte 70, so offset 19 reads byte 89.
                Func<byte[], int, byte> tail = (data, offset) => data[data.Length - BitConverter.ToInt32(data, data.Length - 4) + offset];
                // Frames of four bytes or fewer are skipped as they cannot hold the length field.
                Func<List<(byte, byte)>> flags = () => { lock (frames) return frames.Where(f => f.Data.Length > 4).Select(f => (tail(f.Data, 19), tail(f.Data, 21))).ToList(); };
                // Needs one frame with both flags set, one with no motion flag and at least two
                // audio frames.
                Assert.True(WaitFor(() => flags().Contains((1, 1)) && flags().Any(f => f.Item2 == 0) && sounds.Count >= 2), string.Join(",", flags()) + ", audio frames: " + sounds.Count);
                lock (sounds)
                    Assert.All(sounds, f => Assert.Equal(2003, f.Length - BitConverter.ToInt32(f.Data, f.Length - 4)));
            }
            finally
            {
                client.Dispose();
                tx.Stop();
            }
        }

        [Fact]
        public void BackwardPlaySendsEachFrameBackToTheRangesStartThenOneOutOfRangeRoundAfterRound()
        {
            // This channel is written directly, not through a camera, so its frames and times are
            // known exactly.
            CNVRService.Start(_config);
            // Two frames a second, every fourth a key frame: frame i at T + i / 2 s.
            DateTime t0 = new DateTime(2024, 5, 1, 8, 0, 0, DateTimeKind.Utc);
            int T = (int)CNVRTime.DateTimeToTimeStamp(t0);
            var channel = new CNVRRecChannel("0A0000000009", 9) { SelectType = TxEnum.VideoSelectType.Stream_Big, IsScheduleRecording = true };
            // i / 2 is integer division, so frames 0 and 1 fall at T, frames 2 and 3 at T + 1 s,
            // and so on up to T + 5 s; key frames are 0, 4 and 8.
            for (int i = 0; i < 12; i++)
                channel.AddFrame(new CNVRRecChannel.RecFrame { type = CNVRRecChannel.enumFrameType.MasterStrm, buf = new byte[] { (byte)i }, IFrame = i % 4 == 0, Time = t0.AddSeconds(i / 2) }, false);
            // ForceWrite hands the buffered frames to the AVI writer, and the wait for an empty
            // write queue makes sure the file is on disk before playback.
            channel.ForceWrite();
            Assert.True(WaitFor(() => CAviWriteMgr.WriteQueueCount == 0));
            channel.Dispose();

            using (var client = new CTxTcp())
            {
                var sent = new List<string>(); // frame indexes (a dot ends a group) and play responses, in the order they come
                // A frame flagged either as SendEndFrame or as SendOneFrame closes a group, which
                // shows as a dot in the record.
                const int groupEnd = (int)(CNVRClientRead.PackageFlag.SendEndFrame | CNVRClientRead.PackageFlag.SendOneFrame);
                bool login = false;
                client.Parser.OnLoginResponse += ok => login = ok;
                client.Parser.OnResponseVideoFrame += f => { lock (sent) sent.Add(f.Index + ((f.Flag & groupEnd) != 0 ? "." : "")); };
                client.Parser.OnPlayResponse += (show, rec, code) => { lock (sent) sent.Add(((TxEnum.PlayResponseCode)code).ToString()); };
                client.Connect("127.0.0.1", _config.Basic.TCPListenPort, _config.Basic.MD5UID, _config.Basic.MD5PWD);
                Assert.True(WaitFor(() => login));
                // Round after round: Open, backward play to the range's start, Close.
                for (int round = 1; round <= 3; round++)
                {
                    foreach (CTxTcp.PlayActionCode action in new[] { CTxTcp.PlayActionCode.Play_Sync_Open, CTxTcp.PlayActionCode.Play_Sync_Speed_16, CTxTcp.PlayActionCode.Play_Sync_Backward, CTxTcp.PlayActionCode.Play_Sync_Close })
                    {
                        if (action == CTxTcp.PlayActionCode.Play_Sync_Close)
                        {
                            // Before Close, the test waits for OutOfRange and a little longer so
                            // late frames would still show up, then compares the whole sequence.
                            // Each group holds one second's two frames, newest first, going back
                            // from the seek time to the range's start.
                            Assert.True(WaitFor(() => sent.Contains("OutOfRange")));
                            Thread.Sleep(300);
                            lock (sent)
                            {
                                Assert.Equal("ClearBuffer,5,4.,3,2.,1,0.,OutOfRange", string.Join(",", sent));
                                sent.Clear();
                            }
                        }
                        // SeekTime T + 3 within the range T to T + 5; ActionSN changes each round.
                        client.Cmd.NVR_SetPlayActionSync(action, new TxStruct.SyncPlayInfo { type = TxEnum.PlayStreamType.Stream_B, SeekTime = T + 3, StartTime = T, EndTime = T + 5, ActionSN = round,
                            PlayList = new List<TxStruct.SyncPlay> { new TxStruct.SyncPlay { ShowNo = 1, RecNo = 9, MAC = "0A0000000009" } } });
                    }
                    // Close also answers ClearBuffer; waiting for it and clearing the record keeps
                    // it out of the next round's sequence.
                    Assert.True(WaitFor(() => sent.Contains("ClearBuffer")));
                    sent.Clear();
                }
            }
        }

        [Fact]
        public void DiscoveryQueriesGetTheServiceAndItsPortAndARebootRestartsTheMachine()
        {
            // Walks up the folders from the output folder until it finds stubs/WindowsTools, then
            // puts it first on PATH with a colon separator. WINDOWS_TOOLS_LOG names the log the
            // test reads afterwards.
            string dir = AppDomain.CurrentDomain.BaseDirectory, log = Path.Combine(_dir, "tools.log");
            while (!Directory.Exists(Path.Combine(dir, "stubs/WindowsTools")))
                dir = Path.GetDirectoryName(dir);
            Environment.SetEnvironmentVariable("PATH", Path.Combine(dir, "stubs/WindowsTools") + ":" + Environment.GetEnvironmentVariable("PATH"));
            Environment.SetEnvironmentVariable("WINDOWS_TOOLS_LOG", log);
            CNVRService.Start(_config);
            // The query comes from another address (127.0.0.2) with another MAC: CBroadCastUDP drops
            // what carries its own NIC's MAC as its own echo, so a second CBroadCastMgr on this
            // machine could not ask.
            using (var client = new UdpClient(new IPEndPoint(IPAddress.Parse("127.0.0.2"), 6750)))
            {
                byte[] query = CTxUDPCmd.QueryDevice(CTxUDPDefine.TypeIDs.CMS, (IPEndPoint)client.Client.LocalEndPoint, new byte[] { 2, 0, 0, 0, 0, 9 });
                var answers = new List<CTxUDPParser.ResponseInfo>();
                var parser = new CTxUDPParser();
                parser.OnDeviceResponse += answers.Add;
                // A receive that gets no datagram within 5 s throws instead of hanging the test.
                client.Client.ReceiveTimeout = 5000;
                for (int n = 1; n <= 2; n++) // each query is answered, not only the first
                {
                    client.Send(new byte[0], 0, new IPEndPoint(IPAddress.Loopback, 6750)); // an empty datagram changes nothing
                    client.Send(query, query.Length, new IPEndPoint(IPAddress.Loopback, 6750));
                    // Keeps reading until the parser has reported the n-th answer; other datagrams
                    // are parsed and ignored.
                    while (answers.Count < n)
                    {
                        IPEndPoint from = null;
                        byte[] answer = client.Receive(ref from);
                        parser.Parse(answer, answer.Length);
                    }
                }
                foreach (CTxUDPParser.ResponseInfo info in answers)
                    Assert.Equal((CTxUDPParser.UDPResponses.DeviceResponse, CTxUDPDefine.TypeIDs.WinNVR, _config.Basic.TCPListenPort, "127.0.0.1"), (info.ResponseCMD, info.TypeID, info.port, info.ip));

                // A Reboot for the service's MAC restarts the machine (CMachine.Reboot).
                byte[] reboot = new byte[] { 0x23, 0xFD, 0x01, 6, 0, 0, 0 }.Concat(Enumerable.Range(0, 6).Select(i => Convert.ToByte(answers[0].mac.Substring(2 * i, 2), 16))).Concat(new byte[] { 0, 0x40 }).ToArray();
                // Byte 13 follows the 7 header bytes and 6 MAC bytes; the checksum is computed
                // over the whole packet while that byte is still 0.
                reboot[13] = CTxUDPDefine.CheckSum(reboot, 0, reboot.Length);
                client.Send(reboot, reboot.Length, new IPEndPoint(IPAddress.Loopback, 6750));
                // The service must have run the restart command found through PATH, which shows in
                // the log.
                Assert.True(WaitFor(() => File.Exists(log) && File.ReadAllText(log).Contains("Shutdown.exe /r /f /t 0")), "no reboot");
            }
        }
    }
}
