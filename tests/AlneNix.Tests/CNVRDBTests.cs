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
    /// The recording index (CNVRDB) and the motion-block index (CMicroBlocksDB) both work on the
    /// disk list in CGlobal.HDDs, so these tests run one at a time.
    /// </summary>
    [Collection("CGlobal")]
    public class CNVRDBTests
    {
        private static string NewDir()
        {
            string dir = Path.Combine(Path.GetTempPath(), "nvrdb-" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(dir);
            return dir;
        }

        [Fact]
        public void RecordingFilesAreAddedFoundByTimeAndChannelAndTheOldestIsRecycled()
        {
            string dir = NewDir();
            CGlobal.HDDs.Clear();
            CGlobal.HDDs.Add(new TxStruct.HDDInfo { SerialNumber = 7, Driver = Path.Combine(dir, "E"), Online = true, FreeSpace = long.MaxValue / 2 });
            Directory.CreateDirectory(Path.Combine(dir, "E:")); // the disk's folder when MONO_IOMAP reads "E:\file" as E:/file
            Assert.Equal(CNVRDB.DBErrCode.OK, CNVRDB.Create(Path.Combine(dir, "nvr.db")));

            // Two files on channel 1: the older one full, the newer one still being written.
            var files = new TxStruct.DBFileInfo[2];
            for (int i = 0; i < 2; i++)
            {
                bool updateRange = false;
                Assert.Equal(CNVRDB.DBErrCode.OK, CNVRDB.GetWriteFile(1, "001122334455", "cam1", ref files[i], ref updateRange));
                files[i].StartTime = 1000 * (i + 1);
                files[i].EndTime = 1000 * (i + 2);
                files[i].Status = i == 0 ? TxEnum.FileStatus.Full : TxEnum.FileStatus.Used;
                Assert.Equal(CNVRDB.DBErrCode.OK, CNVRDB.UpdateFile(files[i]));
                File.WriteAllBytes(files[i].FullFileName, new byte[16]);
            }
            Assert.NotEqual(files[0].FileName, files[1].FileName);

            var found = new TxStruct.DBFileInfo();
            Assert.Equal(CNVRDB.DBErrCode.OK, CNVRDB.FindFile(1, 2500, false, ref found));
            Assert.Equal(files[1].FileName, found.FileName);
            Assert.Equal(CNVRDB.DBErrCode.OK, CNVRDB.FindFile(1, 1500, true, ref found));
            Assert.Equal(files[0].FileName, found.FileName);
            Assert.Equal(files[0].FullFileName, found.FullFileName);
            Assert.Equal(CNVRDB.DBErrCode.ErrNoData, CNVRDB.FindFile(2, 1500, false, ref found));

            // No room left on the disk: the oldest file goes, row and file.
            CGlobal.HDDs[0].FreeSpace = 0;
            CNVRDB.CheckRecyleFile();
            Assert.False(File.Exists(files[0].FullFileName));
            Assert.True(File.Exists(files[1].FullFileName));
            Assert.Equal(CNVRDB.DBErrCode.ErrNoData, CNVRDB.FindFile(1, 1500, true, ref found));
            Assert.Equal(1000, CGlobal.RecycleStartTime);
        }

        [Fact]
        public void MotionBlocksAreStoredAndFoundThroughChkBlock()
        {
            // A one-letter drive is a drive letter: the database goes under "X:\" in the current folder.
            string drive = "X";
            int recNo = new Random().Next(1000, 100000);
            CGlobal.HDDs.Clear();
            CGlobal.HDDs.Add(new TxStruct.HDDInfo { Driver = drive, Online = true });

            DateTime t = new DateTime(2021, 5, 6, 7, 8, 9, DateTimeKind.Utc);
            var log = new TxStruct.CMicroBlocksLog { fileNo = 3, frameIndex = 9, frameTime = (int)CNVRTime.DateTimeToTimeStamp(t) };
            log.blocks.blockSize = new Size(40, 30);
            log.blocks.frameSize = new Size(1920, 1080);
            log.blocks.blockValues = new List<byte>(new byte[1200]);
            log.blocks.blockValues[5] = 25;     // level 1 (20..29)
            log.blocks.blockValues[700] = 100;  // level 7 (95..104)
            Assert.True(CMicroBlocksDBMgr.getDB(recNo, drive).AddLogs(log));

            Func<byte, int[], List<int>> search = (threshold, blocks) =>
            {
                var condition = new TxStruct.CBlockSearchCondition { recNo = recNo, startTime_utc = t.AddMinutes(-1), endTime_utc = t.AddMinutes(1), delta_sec = 60, threshold = threshold };
                condition.checking_block_indexes.AddRange(blocks);
                return CMicroBlocksDBMgr.GetBlockTriggerTimes(condition);
            };
            int bucket = log.frameTime / 60 * 60;
            Assert.Equal(new[] { bucket }, search(20, new[] { 4, 5 }));
            Assert.Empty(search(20, new[] { 4, 6 }));
            Assert.Equal(new[] { bucket }, search(90, new[] { 700 }));
            Assert.Empty(search(90, new[] { 5 }));      // block 5 is below the threshold
            Assert.Empty(search(110, new[] { 700 }));   // no block reaches 110
        }
    }
}
