/*
 * Sends each family of messages through CTxTcpCommands over a loopback TCP connection and checks
 * that CTxTcpParser raises the matching events with the same values. The constructor connects a
 * CTcpClient to a TcpListener and keeps the accepted server socket. Each test subscribes to parser
 * events and sends messages, calling Receive after each one. Receive reads one whole message from
 * the server socket and hands its packets to the parser. Assertions run after all the sends, on
 * the values the handlers captured.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Threading;
using AlneNix;
using Xunit;

namespace AlneNix.Tests
{
    /// <summary>
    /// Each family of packets goes out through CTxTcpCommands on a loopback CTcpClient and is read
    /// back by CTxTcpParser.
    /// </summary>
    public class CTxTcpCommandsTests : IDisposable
    {
        /// <summary>
        /// Port 0 lets the system pick a free port, which the constructor reads back from
        /// LocalEndpoint.
        /// </summary>
        readonly TcpListener _listener = new TcpListener(IPAddress.Loopback, 0);
        readonly CTcpClient _client = new CTcpClient();
        readonly Socket _server;
        readonly CTxTcpCommands _cmd;
        readonly CTxTcpParser _parser = new CTxTcpParser();

        public CTxTcpCommandsTests()
        {
            _listener.Start();
            // OnConnected sets this event. The constructor waits on it for up to 5 s before any
            // command is sent.
            var connected = new ManualResetEventSlim();
            _client.OnConnected += c => connected.Set();
            _client.Connect("127.0.0.1", ((IPEndPoint)_listener.LocalEndpoint).Port, 5000);
            // AcceptSocket blocks until the client's connection arrives.
            _server = _listener.AcceptSocket();
            Assert.True(connected.Wait(5000));
            // A 5 s receive timeout makes a missing packet fail the test with a socket error
            // instead of hanging it.
            _server.ReceiveTimeout = 5000;
            _cmd = new CTxTcpCommands(_client);
        }

        public void Dispose()
        {
            // The command object is released before the client it wraps is disposed, and then the
            // server side is closed.
            _cmd.Release();
            _client.Dispose();
            _server.Close();
            _listener.Stop();
        }

        /// <summary>
        /// Reads one message (the first packet tells how many follow) and parses its packets.
        /// </summary>
        void Receive()
        {
            byte[] buf = Read(CTxTcp.PACK_LEN);
            // Bytes 9 and 10 of the first packet, high byte first, give how many packets follow.
            // For example, 0x00, 0x02 means two more, so three packets in all, parsed at offsets
            // 0, PACK_LEN and 2 × PACK_LEN.
            int last = (buf[9] << 8) | buf[10];
            buf = buf.Concat(Read(last * CTxTcp.PACK_LEN)).ToArray();
            // The parser gets null for the connection and the offset of each packet within the
            // joined buffer.
            for (int i = 0; i <= last; i++) _parser.ParseResponse(null, buf, i * CTxTcp.PACK_LEN);
        }

        byte[] Read(int count)
        {
            byte[] b = new byte[count];
            // Socket.Receive can return fewer bytes than asked for, so the loop keeps reading
            // until count bytes have arrived.
            for (int n = 0; n < count; ) n += _server.Receive(b, n, count - n, SocketFlags.None);
            return b;
        }

        [Fact]
        public void Login()
        {
            string user = null, pwd = null, mac = null, fw = null;
            bool? ok = null;
            byte type = 0;
            CTxTcp.PDDesc request = CTxTcp.PDDesc.None;
            // The handlers only store what they receive; every assertion comes after all the
            // sends.
            _parser.OnLoginRequest += (u, p, remote) => { user = u; pwd = p; };
            _parser.OnLoginResponse += r => ok = r;
            _parser.OnResponseMACAddress += (m, t) => { mac = m; type = t; };
            _parser.OnResponseFirmwareVer += v => fw = v;
            _parser.OnRequest += d => request = d;

            _cmd.PD_Login_Request("admin", "99999999", false, 0, 49); Receive();
            // The false reply is checked right away because the next response overwrites ok.
            _cmd.PD_Login_Response(false); Receive();
            Assert.Equal(false, ok);
            _cmd.PD_Login_Response(true); Receive();
            _cmd.PD_Response_MAC_address("0011223344AA", CTxUDPDefine.TypeIDs.WinNVR); Receive();
            _cmd.PD_ResponseFirmwareVer("6.0.0.1"); Receive();
            // A request with no data is reported through OnRequest as its PDDesc.
            _cmd.PD_Get_SysTime(); Receive();

            Assert.Equal(("admin", "99999999"), (user, pwd));
            Assert.Equal(true, ok);
            Assert.Equal(("0011223344AA", (byte)CTxUDPDefine.TypeIDs.WinNVR), (mac, type));
            Assert.Equal("6.0.0.1", fw);
            Assert.Equal(CTxTcp.PDDesc.Get_SysTime, request);
        }

        [Fact]
        public void Settings()
        {
            List<TxStruct.RecordInfo> cams = null;
            List<TxStruct.ScheduleInfo> schedules = null;
            List<TxStruct.ResponseHDStatusInfo> disks = null;
            List<TxStruct.ResponseCameraStatusInfo> camStatus = null;
            object[] status = null, buzzer = null;
            _parser.OnResponseWorkMacList += l => cams = l;
            _parser.OnResponseScheduleList += l => schedules = l;
            _parser.OnBuzzerDuration += (e, d, t) => buzzer = new object[] { e, d, t };
            _parser.OnResponse_HDD_Cam_Status += (h, c, cyc, unit, conn, play) => { disks = h; camStatus = c; status = new object[] { cyc, unit, conn, play }; };

            // Each camera row must keep its mac, user, password, name and channel number. The
            // assertion compares them as one slash-joined string per row.
            _cmd.NVR_ResponseWorkMacList(new List<TxStruct.RecordInfo> {
                new TxStruct.RecordInfo { mac = "0011223344AA", uid = "admin123", pwd = "pass5678", CameraName = "Gate", RecNo = 3 },
                new TxStruct.RecordInfo { mac = "0011223344BB", uid = "operator", pwd = "12345678", CameraName = "Hall", RecNo = 7 } });
            Receive();
            _cmd.NVR_ResponseScheduleList(new List<TxStruct.ScheduleInfo> { new TxStruct.ScheduleInfo { MAC = "0011223344AA", StartTime = 3600, EndTime = 7200, Weekly = 0x1F } });
            Receive();
            _cmd.NVR_ResponseBuzzerDuration(true, 30, TxEnum.BuzzerDurationType.Response); Receive();
            // The call passes five scalars: true, 2, 1, 3, 4. The handler's four are asserted as
            // true, 2, 3, 4, so the 1 is not among them.
            _cmd.NVR_Response_HDD_Cam_Status(
                new List<TxStruct.ResponseHDStatusInfo> { new TxStruct.ResponseHDStatusInfo { TotalSpace = 1000, AvailableSpace = 400 },
                    new TxStruct.ResponseHDStatusInfo { TotalSpace = 2000, AvailableSpace = 0, Status = TxEnum.HDStatus.Bad } },
                new List<CNVRRecord.CameraStatusInfo> { new CNVRRecord.CameraStatusInfo { mac = "0011223344AA", Connection = true, Record = false } },
                true, 2, 1, 3, 4);
            Receive();

            Assert.Equal(new[] { "0011223344AA/admin123/pass5678/Gate/3", "0011223344BB/operator/12345678/Hall/7" },
                cams.Select(c => $"{c.mac}/{c.uid}/{c.pwd}/{c.CameraName}/{c.RecNo}"));
            var s = Assert.Single(schedules);
            Assert.Equal(("0011223344AA", 3600, 7200, (byte)0x1F), (s.MAC, s.StartTime, s.EndTime, s.Weekly));
            // The duration comes back as a short and the type as the enum value.
            Assert.Equal(new object[] { true, (short)30, TxEnum.BuzzerDurationType.Response }, buzzer);
            // The first disk left Status unset and is expected back as None.
            Assert.Equal(new[] { "1000/400/None", "2000/0/Bad" }, disks.Select(d => $"{d.TotalSpace}/{d.AvailableSpace}/{d.Status}"));
            var cam = Assert.Single(camStatus);
            Assert.Equal(("0011223344AA", true, false), (cam.mac, cam.Connection, cam.Record));
            Assert.Equal(new object[] { true, (byte)2, (byte)3, (byte)4 }, status);
        }

        [Fact]
        public void Search()
        {
            object[] search = null, range = null;
            List<TxStruct.StorageMacInfo> storage = null;
            TxStruct.CBlockSearchCondition cond = null;
            List<int> times = null;
            int alarmTime = 0;
            // The channel list is joined to "1,5" so the whole event can be compared as one object
            // array.
            _parser.OnSearchAlarmLogTime += (r, t, st, et, seek, m) => search = new object[] { string.Join(",", r), t, st, et, seek, m };
            _parser.OnResponseAlarmLogTime += t => alarmTime = t;
            _parser.OnResponseStorageMacList += (st, et, l) => { range = new object[] { st, et }; storage = l; };
            _parser.OnResponseBlockTriggerTimes += (c, l) => { cond = c; times = l; };

            _cmd.NVR_SearchAlarmLogTime(new List<int> { 1, 5 }, TxEnum.AlarmLogType.Motion, 100, 200, 150, TxEnum.PlaySeekMode.Backward); Receive();
            _cmd.NVR_ResponseAlarmTime(170); Receive();
            _cmd.NVR_ResponseStorageMacList(100, 900, new List<TxStruct.StorageMacInfo> {
                new TxStruct.StorageMacInfo { MAC = "0011223344AA", StartTime = 100, EndTime = 800, CameraName = "Gate", RecNo = 3 } });
            Receive();
            var condition = new TxStruct.CBlockSearchCondition { recNo = 3, startTime_utc = new DateTime(2020, 1, 1, 0, 0, 0, DateTimeKind.Utc),
                endTime_utc = new DateTime(2020, 1, 2, 0, 0, 0, DateTimeKind.Utc), threshold = 9, block_col_count = 16, block_row_count = 12 };
            condition.checking_block_indexes.AddRange(new[] { 4, 20 });
            // The condition's channel, time range, threshold, grid size and block list must all
            // survive the trip, together with the two trigger times.
            _cmd.NVR_ResponseBlockTriggerTimes(condition, new List<int> { 1577836805, 1577836900 }); Receive();

            Assert.Equal(new object[] { "1,5", TxEnum.AlarmLogType.Motion, 100, 200, 150, TxEnum.PlaySeekMode.Backward }, search);
            Assert.Equal(170, alarmTime);
            Assert.Equal(new object[] { 100, 900 }, range);
            var m = Assert.Single(storage);
            Assert.Equal(("0011223344AA", 100, 800, "Gate", 3), (m.MAC, m.StartTime, m.EndTime, m.CameraName, m.RecNo));
            // Threshold and grid counts arrive as bytes, the times as DateTime values.
            Assert.Equal((3, condition.startTime_utc, condition.endTime_utc, (byte)9, (byte)16, (byte)12),
                (cond.recNo, cond.startTime_utc, cond.endTime_utc, cond.threshold, cond.block_col_count, cond.block_row_count));
            Assert.Equal(new[] { 4, 20 }, cond.checking_block_indexes);
            Assert.Equal(new[] { 1577836805, 1577836900 }, times);
        }

        [Fact]
        public void PlayActions()
        {
            TxStruct.SyncPlayInfo got = null;
            object[] response = null;
            _parser.OnPlayActionSync += p => got = p;
            _parser.OnPlayResponse += (show, rec, code) => response = new object[] { show, rec, code };

            var info = new TxStruct.SyncPlayInfo { type = TxEnum.PlayStreamType.Stream_B, SeekTime = 150, StartTime = 100, EndTime = 200,
                SeekMode = TxEnum.PlaySeekMode.Backward, ActionSN = 42, I_Frame_Only = true, PlayList = new List<TxStruct.SyncPlay> {
                    new TxStruct.SyncPlay { ShowNo = 0, RecNo = 3, MAC = "0011223344AA" }, new TxStruct.SyncPlay { ShowNo = 1, RecNo = 7, MAC = "0011223344BB" } } };
            // The action code passed here is read back as got.Action, next to the fields taken
            // from info.
            _cmd.NVR_SetPlayActionSync(CTxTcp.PlayActionCode.Play_Sync_Open, info); Receive();
            _cmd.NVR_PlayResponse(1, 7, TxEnum.PlayResponseCode.Seek_OK); Receive();

            Assert.Equal((CTxTcp.PlayActionCode.Play_Sync_Open, TxEnum.PlayStreamType.Stream_B, 150, 100, 200, TxEnum.PlaySeekMode.Backward, 42, true),
                (got.Action, got.type, got.SeekTime, got.StartTime, got.EndTime, got.SeekMode, got.ActionSN, got.I_Frame_Only));
            Assert.Equal(new[] { "0/3/0011223344AA", "1/7/0011223344BB" }, got.PlayList.Select(p => $"{p.ShowNo}/{p.RecNo}/{p.MAC}"));
            // The response code arrives as a byte, not as the enum.
            Assert.Equal(new object[] { 1, 7, (byte)TxEnum.PlayResponseCode.Seek_OK }, response);
        }

        [Fact]
        public void Frames()
        {
            CTxTcpParser.VideoFrameInfo video = default;
            CTxTcpParser.AudioFrameInfo audio = default;
            _parser.OnResponseVideoFrame += f => video = f;
            _parser.OnResponseAudioFrame2 += f => audio = f;
            // i * 7 cast to byte wraps modulo 256, so the 1000 bytes vary along the frame and a
            // shifted or truncated copy would not match.
            byte[] frame = Enumerable.Range(0, 1000).Select(i => (byte)(i * 7)).ToArray();
            byte[] sound = Enumerable.Range(0, 320).Select(i => (byte)i).ToArray();

            // The 1 before index 25 is asserted back as IsKeyFrame true. 42 returns as ActionCode,
            // 500 as SecTick and the last true as Reverse.
            _cmd.NVR_ResponseVideoFrame2(1, 3, CTxTcp.PlayActionCode.Play_Sync_Backward, "0011223344AA", 1, 25, 1577836805, frame,
                CNVRClientRead.PackageFlag.Show | CNVRClientRead.PackageFlag.SendStartFrame, 42, 500, true);
            Receive();
            _cmd.NVR_ResponseAudioFrame2(1, 3, CTxTcp.PlayActionCode.Play_Sync_Forward, "0011223344AA", 26, 1577836806, sound,
                CNVRClientRead.PackageFlag.None, 42, 0);
            Receive();

            // Show | SendStartFrame is expected as the int 6 in video.Flag.
            Assert.Equal((1, 3, CTxTcp.PlayActionCode.Play_Sync_Backward, "0011223344AA", true, 25, 1577836805, 6, 42, 500, true),
                (video.ShowNo, video.RecNo, video.Mode, video.mac, video.IsKeyFrame, video.Index, video.Time, video.Flag, video.ActionCode, video.SecTick, video.Reverse));
            // The frame is compared whole, byte for byte, as the parser delivered it.
            Assert.Equal(frame, video.Data);
            Assert.Equal((1, 3, CTxTcp.PlayActionCode.Play_Sync_Forward, "0011223344AA", 26, 1577836806, 1, 42),
                (audio.ShowNo, audio.RecNo, audio.Mode, audio.mac, audio.Index, audio.Time, audio.Flag, audio.ActionCode));
            Assert.Equal(sound, audio.Data);
        }

        [Fact]
        public void Logs()
        {
            List<TxStruct.AlarmLogInfo> alarms = null;
            object[] pages = null;
            TxStruct.CardReaderLogs cards = null;
            TxStruct.CardReaderLogInfo cardInfo = null;
            // The two ints sent after the list, 2 and 5, come back as the current and last page.
            _parser.OnResponseFilteredAlarmLog += (l, cur, last) => { alarms = l; pages = new object[] { cur, last }; };
            _parser.OnResponseCardReaderLogs += l => cards = l;
            _parser.OnResponseCardReaderLogInfo += i => cardInfo = i;
            var t1 = new DateTime(2020, 1, 1, 8, 0, 0, DateTimeKind.Utc);

            _cmd.NVR_ResponseFilteredAlarmLog(new List<TxStruct.AlarmLogInfo> {
                new TxStruct.AlarmLogInfo { MAC = "0011223344AA", Type = TxEnum.AlarmLogType.Sensor, StartTime = 100, EndTime = 160, CameraName = "Gate" } }, 2, 5);
            Receive();
            var log = new TxStruct.CardInfoLog { id = 9, AccessTime = t1, DoorName = "Front", CamMac = "0011223344AA", CamType = CTxUDPDefine.TypeIDs.WinNVR,
                CamCh = 2, Uid = "Ann", CardNo = "C-17", CardState = TxEnum.CardStatus.In };
            // The single card log is added through a collection initializer on logs and is read
            // back field by field.
            _cmd.NVR_ResponseCardReaderLogs(new TxStruct.CardReaderLogs { lastPage = 4, currentPage = 1, logs = { log } }); Receive();
            _cmd.NVR_ResponseCardReaderLogInfo(new TxStruct.CardReaderLogInfo { AccessTime_start = t1, AccessTime_end = t1.AddDays(1),
                DoorNames = { "Front", "Back" }, UIDs = { "Ann" } });
            Receive();

            var a = Assert.Single(alarms);
            Assert.Equal(("0011223344AA", TxEnum.AlarmLogType.Sensor, 100, 160, "Gate"), (a.MAC, a.Type, a.StartTime, a.EndTime, a.CameraName));
            Assert.Equal(new object[] { 2, 5 }, pages);
            Assert.Equal((4, 1), (cards.lastPage, cards.currentPage));
            var c = Assert.Single(cards.logs);
            Assert.Equal((9, t1, "Front", "0011223344AA", CTxUDPDefine.TypeIDs.WinNVR, 2, "Ann", "C-17", TxEnum.CardStatus.In),
                (c.id, c.AccessTime, c.DoorName, c.CamMac, c.CamType, c.CamCh, c.Uid, c.CardNo, c.CardState));
            // Both ends of the access range keep their DateTime value, and the door and user lists
            // keep their order.
            Assert.Equal((t1, t1.AddDays(1)), (cardInfo.AccessTime_start, cardInfo.AccessTime_end));
            Assert.Equal(new[] { "Front", "Back" }, cardInfo.DoorNames);
            Assert.Equal(new[] { "Ann" }, cardInfo.UIDs);
        }
    }
}
