/*
 * Checks the IVS message classes against hand-built byte messages. Settings are parsed with a
 * shared capability table and must write back the same bytes. Alarm messages must yield their
 * fields, and an alarm status must combine per-region alarms into a single start and a single
 * stop.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using libIVSDataStruct;
using Xunit;

namespace libIVSDataStruct.Tests
{
    public class IVSMessagesTests
    {
        /// <summary>
        /// Takes hex pairs separated by single spaces and parses each one in base 16.
        /// </summary>
        static byte[] Hex(string s) { return s.Split(' ').Select(b => Convert.ToByte(b, 16)).ToArray(); }

        // Capability message: DetectionZone (1 ROI, polygon, 8 points), Occupied (1 ROI), LPR (1 ROI, rectangle).
        static readonly Dictionary<IVSTypes, CIVSDefinations> Definations =
            CIVSDefinations.ParsingDefinations(Hex("AA 03 00 00 01 01 08 0F 00 01 01 04 05 00 01 00 04"), 1);

        [Theory]
        // DetectionZone: one point, the enabled flag, then the block size.
        [InlineData("01 00 01 01 00 01 00 00 00 10 00 00 00 20 01 01 00 00 00 10 00 00 00 08")]
        // Occupied: threshold, enabled, filter, five algorithm values, name "P1", occupied count.
        [InlineData("00 0F 01 01 00 00 0C 46 01 02 10 20 30 40 50 02 50 31 03")]
        // Occupied: threshold, enabled and filter only.
        [InlineData("00 0F 01 01 00 00 03 46 01 02")]
        // LPR: four corners, enabled and name "A", then the calibration flag and edges.
        [InlineData("00 05 01 01 00 04 00 00 00 01 00 00 00 02 00 00 00 03 00 00 00 02 00 00 00 03 00 00 00 04 00 00 00 01 00 00 00 04 03 01 01 41 01 00 0A 00 14 00 6E 00 46")]
        public void SettingsParseAndWriteBackTheSameBytes(string message)
        {
            byte[] data = Hex(message);
            CIVSSettings s = new CIVSSettings(Definations, data, 0, data.Length);
            Assert.True(s.isValid);
            // Writing back must reproduce every byte, optional trailing fields included, and a
            // clone must do the same.
            Assert.Equal(data, s.ToDescriptorData());
            Assert.Equal(data, ((CIVSSettings)s.Clone()).ToDescriptorData());
        }

        [Fact]
        public void SettingsFieldsComeFromTheirPlaceInTheMessage()
        {
            byte[] occupied = Hex("00 0F 01 01 00 00 0C 46 01 02 10 20 30 40 50 02 50 31 03");
            CIVSSettings s = new CIVSSettings(Definations, occupied, 0, occupied.Length);
            CIVSRegion r = s.Regions[0];
            Assert.Equal(new object[] { (byte)0x46, (byte)2, (byte)0x50, "P1", (byte)3 }, new object[] { r.sensitivity, r.filter, r.background, r.name, r.occupied_num });
            Assert.Equal("P1(1)", s.GetRegionNameDisplayText(0));

            byte[] lpr = Hex("00 05 01 01 00 00 01 01 01 00 0A 00 14 00 6E 00 46");
            // The calibration edges 10, 20, 110, 70 become a rectangle of width 110 − 10 = 100 and
            // height 70 − 20 = 50.
            Assert.Equal(new Rectangle(10, 20, 100, 50), new CIVSSettings(Definations, lpr, 0, lpr.Length).calibrate_rect);
            CIVSSettings unknown = new CIVSSettings(Definations, Hex("00 01 01 00"), 0, 4);
            // A type missing from the capability table is not valid, yet its clone still writes
            // back the original bytes.
            Assert.False(unknown.isValid);
            Assert.Equal(Hex("00 01 01 00"), ((CIVSSettings)unknown.Clone()).ToDescriptorData());
        }

        [Fact]
        public void AlarmMessagesParse()
        {
            // Removal alarm on ROI 2: two points, a 3-byte image, extension flag 1.
            CIVSAlarm removal = new CIVSAlarm(Hex("07 02 02 02 00 00 00 01 00 00 00 02 00 00 00 03 00 00 00 04 00 00 00 03 FF D8 FF 01 01"), 0);
            // channel comes back as an int and ROI_index as a byte, so the expected values use
            // matching types.
            Assert.Equal(new object[] { 7, IVSTypes.Removal, (byte)2, true }, new object[] { removal.channel, removal.ivsType, removal.ROI_index, removal.isAlarm });
            Assert.Equal(new[] { new Point(1, 2), new Point(3, 4) }, removal.Points);
            Assert.Equal(new byte[] { 0xFF, 0xD8, 0xFF }, removal.image);

            // LPR alarm: the extension is the plate record, UTF-16 "京A1" and the white-list flag.
            CIVSAlarm lpr = new CIVSAlarm(Hex("00 05 00 00 00 00 00 00 08 06 AC 4E 41 00 31 00 01"), 0);
            Assert.True(lpr.isAlarm);
            Assert.Equal("京A1", lpr.LPRInfo.LPR_String);
            Assert.True(lpr.LPRInfo.isWhiteList);

            // Motion-enhanced face alarm on ROI 1 (10,20)-(110,70) with one masked face and no image.
            CMotionEnhancedAlarm face = new CMotionEnhancedAlarm(Hex("00 03 01 01 00 0A 00 14 00 6E 00 46 01 00 0B 00 0C 00 15 00 16 00 00 00 00 01 01"), 0);
            Assert.True(face.isAlarm);
            // The ROI edges become a rectangle in the same way as the LPR calibration: 110 − 10
            // wide by 70 − 20 high.
            Assert.Equal(new Rectangle(10, 20, 100, 50), face.ROI_rect);
            Assert.Equal(Rectangle.FromLTRB(11, 12, 21, 22), face.objectRectInfo.Single().objectRect);
            Assert.True(face.objectRectInfo[0].isMask);
            // A three-byte message yields no object list: it is null, not an empty list.
            Assert.Null(new CMotionEnhancedAlarm(Hex("00 03 00"), 0).objectRectInfo);
        }

        static CIVSAlarm RoiAlarm(byte roi, bool alarm)
        {
            // Only the ROI index and the final alarm byte vary between these DetectionZone alarms.
            return new CIVSAlarm(new byte[] { 0, (byte)IVSTypes.DetectionZone, roi, 0, 0, 0, 0, 0, 1, (byte)(alarm ? 1 : 0) }, 0);
        }

        [Fact]
        public void AlarmStatusStartsWithTheFirstRegionAndStopsWithTheLast()
        {
            CIVSAlarmStatus status = new CIVSAlarmStatus(IVSTypes.DetectionZone);
            var steps = new List<string>();
            // Region 0 starts, region 1 starts and region 0 repeats. Then both stop in turn, and
            // region 1 stops again.
            foreach (var a in new[] { RoiAlarm(0, true), RoiAlarm(1, true), RoiAlarm(0, true), RoiAlarm(0, false), RoiAlarm(1, false), RoiAlarm(1, false) })
            {
                CIVSAlarmStatus.CROIAlarmStatus roi;
                AlarmCheckingResults roiResult;
                AlarmCheckingResults result = status.Update(a, out roi, out roiResult);
                steps.Add(result + "/" + roiResult + "/" + status.isAlarm);
            }
            // The overall result triggers only on the first region to alarm and stops only when
            // the last one clears. Repeated reports give Normal at both levels.
            Assert.Equal(new[]
            {
                "AlarmTrigger/AlarmTrigger/True", "Normal/AlarmTrigger/True", "Normal/Normal/True",
                "Normal/AlarmStop/True", "AlarmStop/AlarmStop/False", "Normal/Normal/False",
            }, steps);
            // Once every region has cleared, there are no alarm points.
            Assert.Null(status.GetAlarmPoints());
        }
    }
}
