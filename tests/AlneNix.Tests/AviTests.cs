/*
 * Records frames through a CNVRRecChannel into AVI files on a temporary disk and reads them back,
 * checking each frame's bytes, timestamp and key-frame flag, the key-frame seek helpers and the
 * database rows. The constructor points CGlobal at one fake disk and a fresh database and starts
 * CAviWriteMgr. Record queues frames, forces a write and waits for the writer's queue to empty.
 * Files and AssertFrames then read what was written. The class shares CGlobal with the other
 * classes in the "CGlobal" collection, so xUnit does not run their tests in parallel.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading;
using AlneNix;
using static AlneNix.TxStruct;
using Xunit;

namespace AlneNix.Tests
{
    /// <summary>
    /// Recording: CNVRRecChannel → CAviWriteMgr → CAviWrite (AVI files through libavifil32) with
    /// the file rows in CNVRDB, read back through CAviRead.
    /// </summary>
    [Collection("CGlobal")]
    public class AviTests : IDisposable
    {
        const string Mac = "0A1B2C3D4E5F";
        const int RecNo = 3;
        readonly string _dir = Path.Combine(Path.GetTempPath(), "AviTests-" + Guid.NewGuid().ToString("N"));
        static readonly DateTime T0 = new DateTime(2024, 5, 1, 8, 0, 0, DateTimeKind.Utc);
        readonly CNVRRecChannel _channel;

        public AviTests()
        {
            Directory.CreateDirectory(_dir);
            Assert.Equal(CNVRDB.DBErrCode.OK, CNVRDB.Create(Path.Combine(_dir, "nvr.db")));
            CGlobal.HDDs.Clear();
            // A single online disk reporting 2^40 bytes free is the only disk the writer can
            // choose, so every file lands under its folder.
            CGlobal.HDDs.Add(new HDDInfo { SerialNumber = 7, Driver = Path.Combine(_dir, "D"), Online = true, Status = TxEnum.HDStatus.Used, FreeSpace = 1L << 40 });
            Directory.CreateDirectory(Path.Combine(_dir, "D:")); // the disk's folder when MONO_IOMAP reads "D:\file" as D:/file
            // With no reserve and a 200 MB limit, the first test's eight small frames stay in one
            // file; the second test lowers the limit itself.
            CGlobal.Config.BaseHDReserve = 0;
            CGlobal.Config.BaseFileSize = 200L * 1024 * 1024;
            // These two values come back out of the AVI file through CAviRead.GetRedundantInfo in
            // the first test.
            CGlobal.Config.Redundant_MonitorMac = "AABBCCDDEEFF";
            CGlobal.Config.Redundant_FileNo = 42;
            _channel = new CNVRRecChannel(Mac, RecNo) { SelectType = TxEnum.VideoSelectType.Stream_Big, IsScheduleRecording = true, CameraName = "Gate" };
            // Init starts the writer whose thread Dispose later joins through
            // CAviWriteMgr.ThreadWrite.
            CAviWriteMgr.Init();
        }

        public void Dispose()
        {
            // Release has to come before the join so the writer thread can end. Joining before the
            // channel is disposed, the database closed and the folder deleted means the thread has
            // finished before any of them go away.
            CAviWriteMgr.Release();
            CAviWriteMgr.ThreadWrite.Join();
            _channel.Dispose();
            CNVRDB.Close(CNVRDB.Conn);
            // A fresh CConfig undoes the size, reserve and redundant values set in the
            // constructor, so later tests sharing CGlobal do not see them.
            CGlobal.Config = new CConfig();
            Directory.Delete(_dir, true);
        }

        /// <summary>
        /// Frames 0, 3, 6 and so on are key frames.
        /// </summary>
        static bool IsKey(int i) { return i % 3 == 0; }

        /// <summary>Frame i is size + i bytes of value i, one second after frame i - 1; every third is a key frame.</summary>
        List<byte[]> Record(int from, int to, int size = 10)
        {
            var sent = new List<byte[]>();
            for (int i = from; i < to; i++)
            {
                byte[] buf = Enumerable.Repeat((byte)i, size + i).ToArray();
                _channel.AddFrame(new CNVRRecChannel.RecFrame { type = CNVRRecChannel.enumFrameType.MasterStrm, buf = buf, IFrame = IsKey(i), Time = T0.AddSeconds(i) }, false);
                sent.Add(buf);
            }
            _channel.ForceWrite();
            // Waits at most 500 × 10 ms = 5 s for CAviWriteMgr to drain. The assert then fails
            // outright rather than letting the reader race the writer.
            for (int n = 0; n < 500 && CAviWriteMgr.WriteQueueCount > 0; n++) Thread.Sleep(10);
            Assert.Equal(0, CAviWriteMgr.WriteQueueCount);
            return sent;
        }

        static List<DBFileInfo> Files()
        {
            var list = new List<DBFileInfo>();
            CNVRDB.GetFileInfoList(0, RecNo.ToString(), 0, int.MaxValue, ref list);
            return list;
        }

        /// <summary>Checks that file holds the given frames, starting with frame number first.</summary>
        static void AssertFrames(DBFileInfo file, int first, List<byte[]> frames)
        {
            var read = new CAviRead();
            Assert.True(read.OpenFile(file.FullFileName));
            try
            {
                Assert.Equal(frames.Count, read.AVIStreamLength);
                for (int i = 0; i < frames.Count; i++)
                {
                    var tail = new FrameTail();
                    byte[] buf = null;
                    int size = read.GetFrame(i, ref tail, ref buf);
                    // Each read frame is the payload followed by a tail whose last four bytes hold
                    // the tail's length. For frame 3 (13 bytes) with a tail of T bytes, size is 13
                    // + T and Take(size − T) leaves the 13 sent bytes.
                    Assert.Equal(frames[i], buf.Take(size - BitConverter.ToInt32(buf, size - 4)).ToArray());
                    // Frame first + i was sent with time T0 + (first + i) seconds, so its tail
                    // must carry that timestamp.
                    Assert.Equal((int)CNVRTime.DateTimeToTimeStamp(T0.AddSeconds(first + i)), tail.UTCTime);
                    Assert.Equal(IsKey(first + i) ? 1 : 0, tail.IsKeyFrame);
                }
            }
            finally
            {
                read.Close();
                read.Dispose();
            }
        }

        [Fact]
        public void RecordedFramesComeBackWithTimesAndKeyFramesAndAppendKeepsEarlierOnes()
        {
            List<byte[]> sent = Record(0, 5);
            sent.AddRange(Record(5, 8)); // the second batch reopens the file and appends

            DBFileInfo file = Files().Single();
            Assert.Equal(TxEnum.FileStatus.Used, file.Status);
            Assert.Equal(Mac, file.mac);
            Assert.Equal("Gate", CNVRDB.GetLastFileInfo(RecNo).CameraName);
            Assert.Equal((int)CNVRTime.DateTimeToTimeStamp(T0), file.StartTime);
            // The row's end time is the last frame's time, T0 + 7 s.
            Assert.Equal((int)CNVRTime.DateTimeToTimeStamp(T0.AddSeconds(7)), file.EndTime);
            AssertFrames(file, 0, sent);

            var read = new CAviRead();
            Assert.True(read.OpenFile(file.FullFileName));
            // Key frames sit at 0, 3 and 6. The next one after 0 is 3, so 0 itself is not
            // returned. The previous one before 7 is 6. The nearest to 5 comes back as 3, even
            // though 6 is closer.
            Assert.Equal(3, read.GetNextKeyFrame(0));
            Assert.Equal(6, read.GetPrevKeyFrame(7));
            Assert.Equal(3, read.GetNearestKeyFrame(5));
            int time = file.StartTime + 4, index = -1;
            // Seeking forward to StartTime + 4 reaches frame 4, then steps back to its key frame 3
            // and rewrites time to that frame's StartTime + 3.
            Assert.Equal(CAviRead.ReadStatus.OK, read.TimeToFrameIndex(TxEnum.PlaySeekMode.Farward, ref time, ref index));
            Assert.Equal(3, index); // the key frame before the time found
            Assert.Equal(file.StartTime + 3, time);
            time = file.StartTime + 2;
            Assert.Equal(CAviRead.ReadStatus.OK, read.TimeToFrameIndex(TxEnum.PlaySeekMode.Farward, ref time, ref index));
            Assert.Equal(0, index); // the key frame at 0 too
            string mac;
            long fileNo;
            // Both values are the ones written into CGlobal.Config by the constructor.
            read.GetRedundantInfo(out mac, out fileNo);
            Assert.Equal("AABBCCDDEEFF", mac);
            Assert.Equal(42, fileNo);
            read.Close();
            read.Dispose();
        }

        [Fact]
        public void FileFullAtSizeLimitContinuesInNewFileWithNewRow()
        {
            // The 2048-byte header and three frames of about 1000 bytes (with tail and 24 bytes of
            // container) fit; a fourth does not.
            CGlobal.Config.BaseFileSize = 2048 + 3 * 1200 + 600;
            // The limit is 2048 + 3600 + 600 = 6248 bytes. Frames 0 to 2 (1000 to 1002 bytes each)
            // fit in the first file and frame 3 does not, so frames 3 and 4 go to a second file.
            List<byte[]> sent = Record(0, 5, 1000);

            List<DBFileInfo> files = Files();
            Assert.Equal(2, files.Count);
            // The file that ran out of room is marked Full and the new one Used. The list order
            // puts the earlier file first.
            Assert.Equal(TxEnum.FileStatus.Full, files[0].Status);
            Assert.Equal(TxEnum.FileStatus.Used, files[1].Status);
            Assert.NotEqual(files[0].FileName, files[1].FileName);
            AssertFrames(files[0], 0, sent.GetRange(0, 3));
            AssertFrames(files[1], 3, sent.GetRange(3, 2));
        }
    }
}
