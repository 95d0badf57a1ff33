using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Linq;
using AlneNix;
using Xunit;

namespace AlneNix.Tests
{
    /// <summary>
    /// The alarm rules of CNVRRecChannel (no schedule recording): pre-alarm frames, AfterAlarm,
    /// KeepAlarm, AlarmRecordWholeCourse, and one T_AlarmLog row an alarm.
    /// </summary>
    [Collection("CGlobal")]
    public class RecChannelAlarmTests : IDisposable
    {
        const string Mac = "0A1B2C3D4E5F";
        static readonly DateTime T0 = new DateTime(2024, 5, 1, 8, 0, 0, DateTimeKind.Utc);
        readonly string _dir = Path.Combine(Path.GetTempPath(), "RecChannelAlarmTests-" + Guid.NewGuid().ToString("N"));
        // Not disposed: Dispose hands the buffered frames to the AVI writer, which is not running here.
        readonly CNVRRecChannel _channel = new CNVRRecChannel(Mac, 1) { SelectType = TxEnum.VideoSelectType.Stream_Big, CameraName = "Gate" };

        public RecChannelAlarmTests()
        {
            Directory.CreateDirectory(_dir);
            Assert.Equal(CNVRDB.DBErrCode.OK, CNVRDB.Create(Path.Combine(_dir, "nvr.db")));
        }

        public void Dispose()
        {
            CNVRDB.Close(CNVRDB.Conn);
            CGlobal.Config = new CConfig();
            Directory.Delete(_dir, true);
        }

        static TxStruct.AlarmInfo Alarm(TxEnum.AlarmLogType type, bool on)
        {
            return new TxStruct.AlarmInfo { Type = type, IsAlarmOn = on, RectList = on ? new List<Rectangle> { new Rectangle(44, 36, 44, 36) } : new List<Rectangle>() };
        }

        [Fact]
        public void AnAlarmWritesThePreAlarmFramesFromTheirFirstKeyFrameOn()
        {
            CGlobal.Config.Basic.PreAlarm = 2;
            DateTime now = DateTime.Now;
            // I and P older than PreAlarm go; I and P within it wait for the alarm.
            foreach (var (age, key) in new[] { (4.0, true), (3.0, false), (1.5, true), (1.0, false) })
                _channel.AddFrame(new CNVRRecChannel.RecFrame { type = CNVRRecChannel.enumFrameType.MasterStrm, buf = new byte[10], IFrame = key, Time = now.AddSeconds(-age) }, false);
            Assert.Equal(0, _channel.FPSInfo.MasterOutCount);

            _channel.SetAlarm(Alarm(TxEnum.AlarmLogType.Sensor, true), now);
            _channel.AddFrame(new CNVRRecChannel.RecFrame { type = CNVRRecChannel.enumFrameType.MasterStrm, buf = new byte[10], Time = now }, false);
            Assert.Equal(3, _channel.FPSInfo.MasterOutCount);
        }

        [Fact]
        public void AnAlarmRecordsAfterAlarmSecondsFromItsLastTriggerOrItsWholeCourseThenKeepAlarmSecondsAndIsLogged()
        {
            CGlobal.Config.Basic.AfterAlarm = 3;
            CGlobal.Config.Basic.KeepAlarm = 2;
            Func<TxEnum.AlarmLogType, int, bool> recordingAt = (type, second) =>
            {
                _channel.CheckAlarms(T0.AddSeconds(second));
                return (type == TxEnum.AlarmLogType.Motion ? _channel.MotionAlarm : _channel.SensorAlarm).Recording;
            };

            // Motion triggered at 0 s and again at 2 s, on until 8 s: recorded up to 5 s.
            _channel.SetAlarm(Alarm(TxEnum.AlarmLogType.Motion, true), T0);
            Assert.Equal(44, Assert.Single(_channel.MotionAlarm.RectList).Left);
            _channel.SetAlarm(Alarm(TxEnum.AlarmLogType.Motion, true), T0.AddSeconds(2));
            Assert.Equal(new[] { true, false, true }, new[] { 5, 6 }.Select(s => recordingAt(TxEnum.AlarmLogType.Motion, s)).Append(_channel.MotionAlarm.On));
            _channel.SetAlarm(Alarm(TxEnum.AlarmLogType.Motion, false), T0.AddSeconds(8));
            Assert.False(recordingAt(TxEnum.AlarmLogType.Motion, 8));

            // Sensor on from 10 s to 11 s: recorded up to 13 s.
            _channel.SetAlarm(Alarm(TxEnum.AlarmLogType.Sensor, true), T0.AddSeconds(10));
            _channel.SetAlarm(Alarm(TxEnum.AlarmLogType.Sensor, false), T0.AddSeconds(11));
            Assert.Equal(new[] { true, false }, new[] { 13, 14 }.Select(s => recordingAt(TxEnum.AlarmLogType.Sensor, s)));

            // The whole course: still recorded 80 s on; its row ends where it started until it ends.
            CGlobal.Config.Basic.AlarmRecordWholeCourse = true;
            _channel.SetAlarm(Alarm(TxEnum.AlarmLogType.Sensor, true), T0.AddSeconds(20));
            Assert.True(recordingAt(TxEnum.AlarmLogType.Sensor, 100));

            int t = (int)CNVRTime.DateTimeToTimeStamp(T0);
            Assert.Equal(new[] { "Motion/0/8", "Sensor/10/11", "Sensor/20/20" }, CNVRDB.GetAlarmLogInfoList(1, t, t + 100)
                .Select(a => $"{a.Type}/{a.StartTime - t}/{a.EndTime - t}").ToArray());
            Assert.All(CNVRDB.GetAlarmLogInfoList(1, t, t + 100), a => Assert.Equal((Mac, "Gate"), (a.MAC, a.CameraName)));
        }
    }
}
