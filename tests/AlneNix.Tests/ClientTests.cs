/*
 * Starts an NVR service on a loopback port with a twelve-second recording of one camera, then acts
 * as its client. Each test connects one or more CTxTcp clients and subscribes to parser events
 * before sending requests. It then polls until the answers arrive and compares them with values
 * worked out from the fixture's frame, time and key-frame formulas. One fixture instance serves
 * every test in the class and keeps its config, database and recordings in a unique temporary
 * folder, which it deletes on dispose. Requests that have no public command method are sent by
 * reflection, with a sub-code byte written before their payload.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Reflection;
using System.Threading;
using AlneNix;
using libTools;
using Xunit;

namespace AlneNix.Tests
{
    /// <summary>
    /// The NVR service (CNVRService) on loopback with twelve seconds of camera 3 recorded through
    /// CNVRRecChannel → CAviWriteMgr: frame i is 10 + i bytes of value i at T0 + i s, every third a
    /// key frame whose motion block i is at level 10 * i.
    /// </summary>
    public sealed class NVRServiceFixture : IDisposable
    {
        /// <summary>
        /// Both the config and the assertions use these values, so a camera in any answer is
        /// recognised by this MAC and RecNo.
        /// </summary>
        public const string Mac = "0A1B2C3D4E5F", User = "viewer", Password = "s3cret";
        public const int RecNo = 3;
        /// <summary>
        /// Every recorded frame time, and every time sent or compared below, is a whole-second
        /// offset from this instant.
        /// </summary>
        public static readonly DateTime T0 = new DateTime(2024, 5, 1, 8, 0, 0, DateTimeKind.Utc);
        public readonly int Port;
        /// <summary>
        /// A fresh folder per fixture keeps runs apart; Dispose deletes it recursively.
        /// </summary>
        readonly string _dir = Path.Combine(Path.GetTempPath(), "ClientTests-" + Guid.NewGuid().ToString("N"));

        /// <summary>
        /// Turns a second offset into the protocol's integer timestamp, so answers can be compared
        /// with it directly; for example, Time(5) is the timestamp of T0 plus five seconds.
        /// </summary>
        public static int Time(int second) { return (int)CNVRTime.DateTimeToTimeStamp(T0.AddSeconds(second)); }
        /// <summary>
        /// Over frames 0 to 11 this makes 0, 3, 6 and 9 the key frames.
        /// </summary>
        public static bool IsKey(int i) { return i % 3 == 0; }
        /// <summary>
        /// Frame(4) is 14 bytes, all equal to 4, so every frame has its own length and content and
        /// can be recognised from its payload alone.
        /// </summary>
        public static byte[] Frame(int i) { return Enumerable.Repeat((byte)i, 10 + i).ToArray(); }

        public NVRServiceFixture()
        {
            Directory.CreateDirectory(_dir);
            // Binding to port 0 makes the system pick a free port. The probe is stopped at once so
            // that the service can take that port.
            var probe = new TcpListener(IPAddress.Loopback, 0);
            probe.Start();
            Port = ((IPEndPoint)probe.LocalEndpoint).Port;
            probe.Stop();

            var config = new CConfig { NVRDB = Path.Combine(_dir, "nvr.db"), BaseHDReserve = 0 };
            config.Basic.TCPListenPort = Port;
            config.Basic.DiscoveryIP = "127.0.0.1";
            config.Basic.MD5UID = User;
            config.Basic.MD5PWD = Password;
            config.Basic.DeviceName = "Lobby NVR";
            config.Basic.FwVersion = "6.1.2.3";
            config.HDDs.Add(new CConfig.HDDSettings { SerialNumber = 7, Slot = 1, SlotOn = true, Driver = Path.Combine(_dir, "D") });
            // The camera itself is on a closed port: only the frames below are recorded.
            config.WorkMacList.Add(new CConfig.WorkMacSettings { RecNo = RecNo, mac = Mac, ip = "127.0.0.1", Port = 9, IsWork = true, CameraName = "Gate", uid = "admin", pwd = "12345678",
                Schedules = { new CConfig.ScheduleSettings { Weekly = 0x7F, StartTime = 0, EndTime = 86399 } } });
            CNVRService.Start(config);

            // The channel uses the same MAC and RecNo as the work-list entry, so the storage and
            // playback queries find these frames under that camera.
            var channel = new CNVRRecChannel(Mac, RecNo) { SelectType = TxEnum.VideoSelectType.Stream_Big, IsScheduleRecording = true, CameraName = "Gate" };
            for (int i = 0; i < 12; i++)
            {
                // Each key frame gets a new 256-entry block list of zeros, with only entry i set
                // to 10 * i. That gives frame 3 block 3 at 30, frame 6 block 6 at 60 and frame 9
                // block 9 at 90, and frame 0 block 0 at 0. The motion search test depends on these
                // values.
                if (IsKey(i))
                {
                    // 640 / 40 = 16 columns and 480 / 30 = 16 rows, which makes 256 blocks. This
                    // matches the 16 × 16 grid that the block search asks for.
                    channel.microBlocks = new TxStruct.CMicroBlocks { blockSize = new Size(40, 30), frameSize = new Size(640, 480), blockValues = new List<byte>(new byte[256]) };
                    channel.microBlocks.blockValues[i] = (byte)(i * 10);
                }
                channel.AddFrame(new CNVRRecChannel.RecFrame { type = CNVRRecChannel.enumFrameType.MasterStrm, buf = Frame(i), IFrame = IsKey(i), Time = T0.AddSeconds(i) }, false);
            }
            // ForceWrite flushes the buffered frames. The loop then waits up to 500 × 10 ms = 5 s
            // for the writer queue to empty, so the file is complete before any test reads it.
            channel.ForceWrite();
            for (int n = 0; n < 500 && CAviWriteMgr.WriteQueueCount > 0; n++) Thread.Sleep(10);
            channel.Dispose();
        }

        public void Dispose()
        {
            // The service is stopped first. The global config and disk list are then reset, so
            // that later tests in the shared CGlobal collection start from empty state, and only
            // then is the folder removed.
            CNVRService.Stop();
            CGlobal.Config = new CConfig();
            CGlobal.HDDs.Clear();
            Directory.Delete(_dir, true);
        }
    }

    /// <summary>
    /// Each family of requests that CNVRClient answers, from a CTxTcp client logged in to the
    /// running service; the client's CTxTcpParser raises the answers.
    /// </summary>
    [Collection("CGlobal")]
    public class ClientTests : IClassFixture<NVRServiceFixture>, IDisposable
    {
        readonly NVRServiceFixture _nvr;
        readonly List<CTxTcp> _clients = new List<CTxTcp>();
        /// <summary>
        /// The timestamp of second 0, used as the base for every offset sent and subtracted from
        /// every time received.
        /// </summary>
        static readonly int T = NVRServiceFixture.Time(0);

        public ClientTests(NVRServiceFixture nvr) { _nvr = nvr; }

        public void Dispose() { _clients.ForEach(c => c.Dispose()); }

        /// <summary>
        /// Polls every 10 ms, at most ms / 10 times, and then checks once more. The result is
        /// therefore true if the condition held by the final check; the default of 10 s allows 1000
        /// polls.
        /// </summary>
        static bool WaitFor(Func<bool> done, int ms = 10000)
        {
            for (int n = 0; n < ms / 10 && !done(); n++) Thread.Sleep(10);
            return done();
        }

        /// <summary>
        /// The login handler and the optional hook are attached before Connect, so no answer sent
        /// right after login is missed. The login result must equal whether the fixture's password
        /// was used, so a wrong password asserts a refusal.
        /// </summary>
        CTxTcp Connect(string password = NVRServiceFixture.Password, Action<CTxTcpParser> hook = null)
        {
            var client = new CTxTcp();
            _clients.Add(client);
            // Null means no answer yet, which keeps it apart from a refused login (false).
            bool? login = null;
            client.Parser.OnLoginResponse += ok => login = ok;
            if (hook != null) hook(client.Parser);
            client.Connect("127.0.0.1", _nvr.Port, NVRServiceFixture.User, password);
            Assert.True(WaitFor(() => login != null), "no login answer");
            Assert.Equal(password == NVRServiceFixture.Password, login);
            return client;
        }

        /// <summary>
        /// CTxTcpCommands writes no client requests other than login, device queries, alarm-time
        /// search and play actions: the others go through its packet framing.
        /// </summary>
        static void Request(CTxTcp client, CTxTcp.PDDesc desc, Action<BEMemoryStream> payload)
        {
            // Calls the command object's non-public Send with the descriptor, the payload writer
            // and a zero flag byte. A rename or signature change there makes GetMethod return null
            // and this line throw.
            typeof(CTxTcpCommands).GetMethod("Send", BindingFlags.NonPublic | BindingFlags.Instance).Invoke(client.Cmd, new object[] { desc, payload, (byte)0 });
        }

        static void RecordInfo(CTxTcp client, CTxTcp.RecordInfoDesc sub, Action<BEMemoryStream> payload = null)
        {
            // The Record_Info sub-code is the first payload byte, followed by any further fields;
            // AlarmInfo below follows the same layout for Alarm_Info.
            Request(client, CTxTcp.PDDesc.Record_Info, ms => { ms.WriteByte((byte)sub); if (payload != null) payload(ms); });
        }

        static void AlarmInfo(CTxTcp client, CTxTcp.AlarmInfoDesc sub, Action<BEMemoryStream> payload = null)
        {
            Request(client, CTxTcp.PDDesc.Alarm_Info, ms => { ms.WriteByte((byte)sub); if (payload != null) payload(ms); });
        }

        [Fact]
        public void LoginGivesTheNVRsIdentityAndAWrongPasswordIsRefused()
        {
            string mac = null, fw = null;
            // MAC and firmware handlers go in through the hook because the service sends both
            // right after login.
            Connect(hook: p =>
            {
                p.OnResponseMACAddress += (m, type) => mac = m + "/" + (CTxUDPDefine.TypeIDs)type;
                p.OnResponseFirmwareVer += v => fw = v;
            });
            Assert.True(WaitFor(() => mac != null && fw != null));
            // The expected MAC is the service's NIC address, or twelve zeros when there is none,
            // and the type must be WinNVR.
            Assert.Equal((CGlobal.nic != null ? CGlobal.nic.mac : "000000000000") + "/WinNVR", mac);
            Assert.Equal("6.1.2.3", fw);
            // Connect asserts that this login is refused.
            Connect("wrong");
        }

        [Fact]
        public void SettingsAreAnsweredFromTheConfigAndChangesReachEveryClient()
        {
            CTxTcp a = Connect(), b = Connect();
            var names = new List<string>();
            var works = new List<string>();
            var schedules = new List<string>();
            object[] buzzer = null;
            // Both clients subscribe to the broadcast events, so each change made by a reaches the
            // lists twice. The lists are locked because the two parsers may raise events at the
            // same time. Only a listens for the buzzer answer.
            foreach (CTxTcp c in new[] { a, b })
            {
                c.Parser.OnResponseCameraName += (s, n) => { lock (names) names.Add(n); };
                c.Parser.OnResponseWorkMacList += l => { lock (works) works.Add(string.Join(";", l.Select(r => $"{r.mac}/{r.RecNo}/{r.uid}/{r.pwd}/{r.CameraName}"))); };
                c.Parser.OnResponseScheduleList += l => { lock (schedules) schedules.Add(string.Join(";", l.Select(s => $"{s.MAC}/{s.StartTime}/{s.EndTime}/{s.Weekly}"))); };
            }
            a.Parser.OnBuzzerDuration += (on, d, type) => buzzer = new object[] { on, d, type };

            // Camera name 0 is answered with the device name from the config.
            a.Cmd.PD_Get_CameraName(0);
            RecordInfo(a, CTxTcp.RecordInfoDesc.GetWorkMacList);
            RecordInfo(a, CTxTcp.RecordInfoDesc.GetScheduleList);
            a.Cmd.NVR_ResponseBuzzerDuration(false, 0, TxEnum.BuzzerDurationType.Get);
            Assert.True(WaitFor(() => names.Count == 1 && works.Count == 1 && schedules.Count == 1 && buzzer != null));
            Assert.Equal("Lobby NVR", names[0]);
            Assert.Equal("0A1B2C3D4E5F/3/admin/12345678/Gate", works[0]);
            Assert.Equal("0A1B2C3D4E5F/0/86399/127", schedules[0]);
            // A Get request is answered as Response, with the buzzer on and a duration of 0 taken
            // from the config defaults.
            Assert.Equal(new object[] { true, (short)0, TxEnum.BuzzerDurationType.Response }, buzzer);

            // Cleared so that the next wait counts only answers to the changes below.
            names.Clear(); works.Clear(); schedules.Clear(); buzzer = null;
            Request(a, CTxTcp.PDDesc.Set_CameraName, ms => ms.WriteStringWithLength("Hall NVR"));
            // A single work entry: the camera name follows fixed 8-byte, zero-padded user and
            // password fields. The port 9 and RecNo 3 written later match the fixture, so the
            // saved entry stays the one working camera.
            RecordInfo(a, CTxTcp.RecordInfoDesc.SetWorkMacList, ms =>
            {
                ms.WriteInt16(1);
                ms.WriteMac(NVRServiceFixture.Mac);
                ms.WriteBytes(System.Text.Encoding.ASCII.GetBytes("root\0\0\0\0pw\0\0\0\0\0\0"));
                ms.WriteStringWithLength("Gate");
                ms.WriteInt32(1);
                ms.WriteMac(NVRServiceFixture.Mac);
                ms.WriteStringWithLength("127.0.0.1");
                ms.WriteUInt16(9);
                ms.WriteMac(NVRServiceFixture.Mac);
                ms.WriteInt32(NVRServiceFixture.RecNo);
                ms.WriteByte((byte)CTxUDPDefine.TypeIDs.VideoServer);
            });
            // One schedule from second 3600 to 7200; 0x1F appears as 31 in the answer.
            RecordInfo(a, CTxTcp.RecordInfoDesc.SetScheduleList, ms => { ms.WriteInt16(1); ms.WriteMac(NVRServiceFixture.Mac); ms.WriteInt32(3600); ms.WriteInt32(7200); ms.WriteByte(0x1F); });
            // After the zero MAC, the three bytes become PreAlarm 5, AfterAlarm 6 and KeepAlarm 7
            // in the config.
            RecordInfo(a, CTxTcp.RecordInfoDesc.SetAlarmList, ms => { ms.WriteInt16(1); ms.WriteMac("000000000000"); ms.WriteBytes(5, 6, 7); });
            // The two bytes set AlarmFullSpeed and AlarmRecordWholeCourse.
            RecordInfo(a, CTxTcp.RecordInfoDesc.SetAlarmFullSpeed, ms => ms.WriteBytes(1, 1));
            RecordInfo(a, CTxTcp.RecordInfoDesc.SetCMSSettings, ms => ms.WriteInt32(42));
            // The zone name goes into a zero-padded 32-byte field, which the config reads back as
            // "NVRTimeZone".
            byte[] zone = new byte[32];
            System.Text.Encoding.ASCII.GetBytes("NVRTimeZone").CopyTo(zone, 0);
            // Payload: time, UTC offset 480, daylight start T, daylight end T + 3600, 60, daylight
            // enabled, then the zone field. The assertions check each of these except the time and
            // the 60.
            Request(a, CTxTcp.PDDesc.Set_SysTime, ms => { ms.WriteInt32(T); ms.WriteInt16(480); ms.WriteInt32(T); ms.WriteInt32(T + 3600); ms.WriteUInt16(60); ms.WriteBoolean(true); ms.WriteBytes(zone); });
            a.Cmd.NVR_ResponseBuzzerDuration(false, 45, TxEnum.BuzzerDurationType.Set);
            // Two of each answer means the change was sent to both clients; only a sees the buzzer
            // answer.
            Assert.True(WaitFor(() => names.Count == 2 && works.Count == 2 && schedules.Count == 2 && buzzer != null));
            Assert.Equal(new[] { "Hall NVR", "Hall NVR" }, names);
            Assert.Equal(new[] { "0A1B2C3D4E5F/3/root/pw/Gate", "0A1B2C3D4E5F/3/root/pw/Gate" }, works);
            Assert.Equal(new[] { "0A1B2C3D4E5F/3600/7200/31", "0A1B2C3D4E5F/3600/7200/31" }, schedules);
            Assert.Equal(new object[] { false, (short)45, TxEnum.BuzzerDurationType.Response }, buzzer);

            // The service's in-memory config must hold every value set above.
            CConfig config = CGlobal.Config;
            CConfig.WorkMacSettings cam = config.WorkMacList.Single(w => w.IsWork);
            Assert.Equal(("Hall NVR", "root", "pw", "127.0.0.1", 9), (config.Basic.DeviceName, cam.uid, cam.pwd, cam.ip, cam.Port));
            Assert.Equal((3600, 7200, (byte)0x1F), (cam.Schedules[0].StartTime, cam.Schedules[0].EndTime, cam.Schedules[0].Weekly));
            Assert.Equal(((byte)5, (byte)6, (byte)7, true, true, 42), (config.Basic.PreAlarm, config.Basic.AfterAlarm, config.Basic.KeepAlarm,
                config.Basic.AlarmFullSpeed, config.Basic.AlarmRecordWholeCourse, config.Basic.MappingNo));
            Assert.Equal((false, (short)45), (config.Buzzer.BuzzerEnabled, config.Buzzer.BuzzerDuration));
            Assert.Equal(("NVRTimeZone", (short)480, true, T, T + 3600), (config.Basic.TimeZoneID, config.Basic.UTCOffset, config.Basic.DaylightEnable, config.Basic.DaylightStart, config.Basic.DaylightEnd));

            // The CMS value is saved as the other settings are (the name asked after it comes once it is).
            RecordInfo(a, CTxTcp.RecordInfoDesc.SetCMSSettings, ms => ms.WriteInt32(43));
            // Used as a marker: once its answer arrives, the CMS change sent before it has been
            // handled.
            a.Cmd.PD_Get_CameraName(0);
            Assert.True(WaitFor(() => names.Count == 3));
            // Loads the stored config into a new object, which shows that 43 was written to
            // storage and not only kept in memory.
            var saved = new CConfig();
            CConfig.Load(ref saved);
            Assert.Equal(43, saved.Basic.MappingNo);
        }

        [Fact]
        public void StorageListGivesTheRecordedRangeAndStatusTheDisksAndCameras()
        {
            CTxTcp client = Connect();
            object[] storage = null, status = null;
            // Times are reduced to offsets from T, so the range of frames 0 to 11 appears as 0 and
            // 11.
            client.Parser.OnResponseStorageMacList += (st, et, l) =>
                storage = new object[] { st - T, et - T, string.Join(";", l.Select(s => $"{s.MAC}/{s.RecNo}/{s.StartTime - T}/{s.EndTime - T}/{s.CameraName}")) };
            // Disk sizes in the status are compared in units of 2^30 bytes. The camera shows as
            // neither connected nor recording because it is on a closed port.
            client.Parser.OnResponse_HDD_Cam_Status += (hds, cams, cycling, unit, connected, players) =>
                status = new object[] { string.Join(";", hds.Select(h => $"{h.TotalSpace}/{h.AvailableSpace}")), string.Join(";", cams.Select(c => $"{c.mac}/{c.Connection}/{c.Record}")) };

            RecordInfo(client, CTxTcp.RecordInfoDesc.GetStorageMacList);
            Assert.True(WaitFor(() => storage != null));
            Assert.Equal(new object[] { 0, 11, "0A1B2C3D4E5F/3/0/11/Gate" }, storage);

            // The service tells every client the disks and cameras every 5 s.
            Assert.True(WaitFor(() => status != null));
            TxStruct.HDDInfo disk = CGlobal.HDDs.Single();
            Assert.Equal(new object[] { $"{disk.TotalSpace >> 30}/{disk.FreeSpace >> 30}", "0A1B2C3D4E5F/False/False" }, status);
        }

        [Fact]
        public void PlaybackSendsTheRecordedFramesForEachPlayAction()
        {
            CTxTcp client = Connect();
            var frames = new List<CTxTcpParser.VideoFrameInfo>();
            var responses = new List<TxEnum.PlayResponseCode>();
            client.Parser.OnResponseVideoFrame += f => { lock (frames) frames.Add(f); };
            client.Parser.OnPlayResponse += (show, rec, code) => { lock (responses) responses.Add((TxEnum.PlayResponseCode)code); };
            // Each play call raises sn. The frame check requires ActionCode to equal the current
            // sn, so a frame left over from an earlier action fails the test.
            int sn = 0;
            // Clears both lists before sending, so each action is checked on its own. Every action
            // plays slot 1 of the fixture's camera, ending at second 11.
            Action<CTxTcp.PlayActionCode, int, TxEnum.PlaySeekMode, int> play = (action, seek, mode, start) =>
            {
                lock (frames) frames.Clear();
                lock (responses) responses.Clear();
                client.Cmd.NVR_SetPlayActionSync(action, new TxStruct.SyncPlayInfo { type = TxEnum.PlayStreamType.Stream_B, SeekTime = T + seek, StartTime = start, EndTime = T + 11,
                    SeekMode = mode, ActionSN = ++sn, PlayList = new List<TxStruct.SyncPlay> { new TxStruct.SyncPlay { ShowNo = 1, RecNo = NVRServiceFixture.RecNo, MAC = NVRServiceFixture.Mac } } });
            };
            // Waits for count frames and pauses briefly. It then checks each of the first count
            // frames against its own index: time Time(i), key flag, current sn and direction. It
            // returns the indices in arrival order.
            Func<int, bool, int[]> recorded = (count, reverse) =>
            {
                Assert.True(WaitFor(() => frames.Count >= count), $"{frames.Count} frames");
                Thread.Sleep(100);
                lock (frames)
                    return frames.Take(count).Select(f =>
                    {
                        int i = f.Index;
                        Assert.Equal((1, NVRServiceFixture.RecNo, NVRServiceFixture.Mac, NVRServiceFixture.Time(i), NVRServiceFixture.IsKey(i), sn, reverse),
                            (f.ShowNo, f.RecNo, f.mac, f.Time, f.IsKeyFrame, f.ActionCode, f.Reverse));
                        // The last four bytes give the length of a trailer. Cutting that many
                        // bytes from the end must leave exactly Frame(i).
                        Assert.Equal(NVRServiceFixture.Frame(i), f.Data.Take(f.Data.Length - BitConverter.ToInt32(f.Data, f.Data.Length - 4)));
                        return i;
                    }).ToArray();
            };
            var outOfRange = (int)CNVRClientRead.PackageFlag.OutOfRange;

            // Open, then speed 16, then forward from second 0 must deliver frames 0 to 11 in
            // order.
            play(CTxTcp.PlayActionCode.Play_Sync_Open, 0, 0, T);
            play(CTxTcp.PlayActionCode.Play_Sync_Speed_16, 0, 0, T);
            var clock = System.Diagnostics.Stopwatch.StartNew();
            play(CTxTcp.PlayActionCode.Play_Sync_Forward, 0, 0, T);
            Assert.Equal(Enumerable.Range(0, 12), recorded(12, false));
            // The thirteenth packet carries the OutOfRange flag, which marks the end of the range.
            Assert.True(WaitFor(() => frames.Count > 12 && (frames[12].Flag & outOfRange) != 0), "no end of range");
            Thread.Sleep(300);
            Assert.Equal(13, frames.Count); // one end packet
            // Twelve seconds at 16× is 0.75 s; the 4 s limit allows for network and polling
            // delays.
            Assert.InRange(clock.ElapsedMilliseconds, 0, 4000); // twelve seconds at 16 times
            // Frames already in flight get 200 ms to arrive. After that, nothing may come in for
            // 300 ms while paused.
            play(CTxTcp.PlayActionCode.Play_Sync_Pause, 0, 0, T);
            Thread.Sleep(200);
            lock (frames) frames.Clear();
            Thread.Sleep(300);
            Assert.Empty(frames);

            // Seek: the group of pictures up to the time, the last one kept as the background.
            play(CTxTcp.PlayActionCode.Play_Sync_Seek, 5, TxEnum.PlaySeekMode.Farward, T);
            // The last key frame at or before second 5 is 3, so frames 3, 4 and 5 come back.
            Assert.Equal(new[] { 3, 4, 5 }, recorded(3, false));
            Assert.True(WaitFor(() => responses.Contains(TxEnum.PlayResponseCode.Seek_OK)));
            Assert.Equal((int)CNVRClientRead.PackageFlag.ShowBackgroundImage, frames[2].Flag & (int)CNVRClientRead.PackageFlag.ShowBackgroundImage);
            // Frame seek from frame 6 in the open file.
            play(CTxTcp.PlayActionCode.Play_Sync_SeekFrame, 6, TxEnum.PlaySeekMode.Farward, 6);
            Assert.Equal(new[] { 3, 4, 5 }, recorded(3, false));

            // Backward from second 7 sends 6 down to 0, each marked Reverse, and then reports
            // OutOfRange.
            play(CTxTcp.PlayActionCode.Play_Sync_Backward, 7, 0, T);
            Assert.Equal(new[] { 6, 5, 4, 3, 2, 1, 0 }, recorded(7, true));
            Assert.True(WaitFor(() => responses.Contains(TxEnum.PlayResponseCode.OutOfRange)), "no end of range");
            // Close is confirmed by a ClearBuffer answer.
            play(CTxTcp.PlayActionCode.Play_Sync_Close, 0, 0, T);
            Assert.True(WaitFor(() => responses.Contains(TxEnum.PlayResponseCode.ClearBuffer)));

            // A frame seek where nothing is recorded answers NoData, and the client is still served.
            play(CTxTcp.PlayActionCode.Play_Sync_Open, 0, 0, T);
            // Second 100 is past the last frame at 11.
            play(CTxTcp.PlayActionCode.Play_Sync_SeekFrame, 100, TxEnum.PlaySeekMode.Farward, 0);
            Assert.True(WaitFor(() => responses.Contains(TxEnum.PlayResponseCode.NoData)));
            play(CTxTcp.PlayActionCode.Play_Sync_Close, 0, 0, T);
            Assert.True(WaitFor(() => responses.Contains(TxEnum.PlayResponseCode.ClearBuffer)));

            // A camera moved to display slot 2 plays there once (twelve frames and one end packet),
            // and once slot 2 is removed it plays no more.
            play(CTxTcp.PlayActionCode.Play_Sync_Open, 0, 0, T);
            // Does not raise sn or clear the lists, and moves the same camera to slot 2.
            Action<CTxTcp.PlayActionCode> slot2 = action => client.Cmd.NVR_SetPlayActionSync(action, new TxStruct.SyncPlayInfo { ActionSN = sn,
                PlayList = new List<TxStruct.SyncPlay> { new TxStruct.SyncPlay { ShowNo = 2, RecNo = NVRServiceFixture.RecNo, MAC = NVRServiceFixture.Mac } } });
            slot2(CTxTcp.PlayActionCode.Play_Sync_ChangeShowNo);
            play(CTxTcp.PlayActionCode.Play_Sync_Forward, 0, 0, T);
            Assert.True(WaitFor(() => frames.Count >= 13));
            Thread.Sleep(300);
            // Twelve frames and the end packet, all shown in slot 2.
            Assert.Equal(Enumerable.Repeat(2, 13), frames.Select(f => f.ShowNo));
            slot2(CTxTcp.PlayActionCode.Play_Sync_Remove);
            play(CTxTcp.PlayActionCode.Play_Sync_Forward, 0, 0, T);
            Thread.Sleep(1000);
            Assert.Empty(frames);
            play(CTxTcp.PlayActionCode.Play_Sync_Close, 0, 0, T);

            // Close stops an export: no frame follows it.
            play(CTxTcp.PlayActionCode.Play_Sync_Open, 0, 0, T);
            // At speed 1 the export is still running when Close is sent.
            play(CTxTcp.PlayActionCode.Play_Sync_Speed_1, 0, 0, T);
            play(CTxTcp.PlayActionCode.Play_Sync_Export, 0, 0, T);
            Assert.True(WaitFor(() => frames.Count > 0));
            play(CTxTcp.PlayActionCode.Play_Sync_Close, 0, 0, T);
            // The 200 ms lets frames already sent drain. After that, 1.5 s of silence shows the
            // export has stopped.
            Thread.Sleep(200);
            lock (frames) frames.Clear();
            Thread.Sleep(1500);
            Assert.Empty(frames);
        }

        [Fact]
        public void AlarmLogSearchFindsTheLoggedAlarms()
        {
            // Alarm offsets: motion 2–4, sensor 6–7, motion 8–10. They are written to the database
            // before the client connects.
            var logs = new[] { (TxEnum.AlarmLogType.Motion, 2, 4), (TxEnum.AlarmLogType.Sensor, 6, 7), (TxEnum.AlarmLogType.Motion, 8, 10) };
            foreach (var (type, start, end) in logs)
                CNVRDB.AddAlarmLog(new TxStruct.AlarmLogInfo { RecNo = NVRServiceFixture.RecNo, MAC = NVRServiceFixture.Mac, Type = type, StartTime = T + start, EndTime = T + end, CameraName = "Gate" });
            CTxTcp client = Connect();
            var times = new List<int>();
            var pages = new List<string>();
            int? first = null;
            // -1 is kept as it is; it is the answer for no alarm found.
            client.Parser.OnResponseAlarmLogTime += t => { lock (times) times.Add(t == -1 ? -1 : t - T); };
            client.Parser.OnResponseFirstRecordTime += t => first = t - T;
            client.Parser.OnResponseFilteredAlarmLog += (l, page, last) =>
            {
                lock (pages) pages.Add($"{page}/{last}:" + string.Join(";", l.Select(a => $"{a.MAC}/{a.Type}/{a.StartTime - T}/{a.EndTime - T}/{a.CameraName}")));
            };

            var recNos = new List<int> { NVRServiceFixture.RecNo };
            // The answers arrive in request order: motion forward from 3 gives 8, motion backward
            // from 8 gives 2, and sensor forward from 6 gives -1.
            client.Cmd.NVR_SearchAlarmLogTime(recNos, TxEnum.AlarmLogType.Motion, T, T + 11, T + 3, TxEnum.PlaySeekMode.Farward);
            client.Cmd.NVR_SearchAlarmLogTime(recNos, TxEnum.AlarmLogType.Motion, T, T + 11, T + 8, TxEnum.PlaySeekMode.Backward);
            client.Cmd.NVR_SearchAlarmLogTime(recNos, TxEnum.AlarmLogType.Sensor, T, T + 11, T + 6, TxEnum.PlaySeekMode.Farward);
            // Answered with offset 2, the start of the earliest logged alarm.
            AlarmInfo(client, CTxTcp.AlarmInfoDesc.GetFirstRecordTime);
            // Pages 0 and 1 of the same filter: one camera, motion or sensor, seconds 0 to 11,
            // sorted by start time ascending, two entries per page. Page 0 holds the alarms at 2
            // and 6, and page 1 the alarm at 8.
            foreach (int page in new[] { 0, 1 })
                AlarmInfo(client, CTxTcp.AlarmInfoDesc.GetFilteredAlarmLogByRecNo, ms =>
                {
                    ms.WriteInt32(1);
                    ms.WriteInt32(NVRServiceFixture.RecNo);
                    ms.WriteInt32((int)(TxEnum.AlarmLogType.Motion | TxEnum.AlarmLogType.Sensor));
                    ms.WriteInt32(T);
                    ms.WriteInt32(T + 11);
                    ms.WriteBytes(0, 1); // by start time, ascending
                    ms.WriteInt32(2);    // per page
                    ms.WriteInt32(page);
                });
            Assert.True(WaitFor(() => times.Count == 3 && first != null && pages.Count == 2));
            Assert.Equal(new[] { 8, 2, -1 }, times);
            Assert.Equal(2, first);
            Assert.Equal(new[] { "0/1:0A1B2C3D4E5F/Motion/2/4/Gate;0A1B2C3D4E5F/Sensor/6/7/Gate", "1/1:0A1B2C3D4E5F/Motion/8/10/Gate" }, pages);
        }

        [Fact]
        public void CardReaderLogSearchFindsTheLoggedCards()
        {
            CTxTcp client = Connect();
            var infos = new List<string>();
            TxStruct.CardReaderLogs logs = null;
            client.Parser.OnResponseCardReaderLogInfo += i => { lock (infos) infos.Add($"{i.AccessTime_start:HH:mm:ss}-{i.AccessTime_end:HH:mm:ss}/{string.Join(",", i.DoorNames)}/{string.Join(",", i.UIDs)}"); };
            client.Parser.OnResponseCardReaderLogs += l => logs = l;

            // With no entries, the summary has zero times and empty door and user lists.
            AlarmInfo(client, CTxTcp.AlarmInfoDesc.GetCardReaderLogInfo); // none logged yet
            Assert.True(WaitFor(() => infos.Count == 1));
            Assert.Equal("00:00:00-00:00:00//", infos[0]);

            // Three entries at seconds 5, 9 and 30, on two doors and for two users; the first user
            // appears twice.
            foreach (var (second, door, uid) in new[] { (5, "Front", "Ann"), (9, "Back", "Bob"), (30, "Front", "Ann") })
                CNVRDB.AddCardReaderInfoLog(new TxStruct.CardInfoLog { AccessTime = NVRServiceFixture.T0.AddSeconds(second), DoorName = door, CamMac = NVRServiceFixture.Mac,
                    CamType = CTxUDPDefine.TypeIDs.WinNVR, Uid = uid, CardNo = "C-" + uid, CardState = TxEnum.CardStatus.In });
            // The summary spans the second-5 to the second-30 entry and lists each door and user
            // once, in first-seen order.
            AlarmInfo(client, CTxTcp.AlarmInfoDesc.GetCardReaderLogInfo);
            // Conditions: sort by access time descending, 10 per page, page 0. The time filter is
            // on for seconds 0 to 20, the door filter is off with no names, and the user filter is
            // on with one user. Only the second-5 entry matches both the time and the user.
            AlarmInfo(client, CTxTcp.AlarmInfoDesc.GetCardReaderLogs, ms =>
            {
                ms.WriteInt32((int)TxStruct.CardReaderLogConditions.Columns.AccessTime);
                ms.WriteInt32((int)System.Windows.Forms.SortOrder.Descending);
                ms.WriteInt32(10); // per page
                ms.WriteInt32(0);  // page
                ms.WriteBoolean(true);
                ms.WriteTimeT(NVRServiceFixture.T0, NVRServiceFixture.T0.AddSeconds(20));
                ms.WriteBoolean(false);
                ms.WriteInt32(0);
                ms.WriteBoolean(true);
                ms.WriteInt32(1);
                ms.WriteStringWithLength("Ann");
            });
            Assert.True(WaitFor(() => infos.Count == 2 && logs != null));
            Assert.Equal("08:00:05-08:00:30/Front,Back/Ann,Bob", infos[1]);
            TxStruct.CardInfoLog log = Assert.Single(logs.logs);
            Assert.Equal((NVRServiceFixture.T0.AddSeconds(5), "Front", NVRServiceFixture.Mac, CTxUDPDefine.TypeIDs.WinNVR, "Ann", "C-Ann", TxEnum.CardStatus.In),
                (log.AccessTime, log.DoorName, log.CamMac, log.CamType, log.Uid, log.CardNo, log.CardState));
        }

        [Fact]
        public void MotionBlockSearchFindsTheKeyFramesWhoseBlocksMoved()
        {
            CTxTcp client = Connect();
            var found = new List<string>();
            client.Parser.OnResponseBlockTriggerTimes += (c, times) => { lock (found) found.Add($"{c.threshold}:" + string.Join(",", times.Select(t => t - T))); };
            // Blocks 0, 3, 6 and 9 hold 0, 30, 60 and 90 in key frames 0, 3, 6 and 9. Threshold 20
            // finds seconds 3, 6 and 9, and threshold 70 finds only 9.
            foreach (byte threshold in new byte[] { 20, 70 })
            {
                var condition = new TxStruct.CBlockSearchCondition { recNo = NVRServiceFixture.RecNo, startTime_utc = NVRServiceFixture.T0, endTime_utc = NVRServiceFixture.T0.AddSeconds(20),
                    threshold = threshold, block_col_count = 16, block_row_count = 16 };
                condition.checking_block_indexes.AddRange(new[] { 0, 3, 6, 9 });
                AlarmInfo(client, CTxTcp.AlarmInfoDesc.GetBlockTriggerTimes, condition.WriteToDescriptor);
            }
            Assert.True(WaitFor(() => found.Count == 2));
            Assert.Equal(new[] { "20:3,6,9", "70:9" }, found);
        }
    }
}
