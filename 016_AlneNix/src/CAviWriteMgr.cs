/*
 * Runs a background writer that takes packages of encoded video frames from a shared queue and
 * appends them to AVI files picked through the recording database. Producers call Add, which
 * queues non-empty packages under _WriteQueueLock and signals _WriteEvent. The thread started by
 * Init runs WriteProc: it peeks at the head package, passes it to WriteToFile, and removes it
 * unless the result asks for a retry. WriteToFile opens or creates the file according to its
 * database status, writes frames until a size, time or frame-count limit fills it, saves times and
 * used space to T_file, and renames the file as bad after open or write failures. Release stops
 * the thread and DropData throws away queued packages.
 */
using System;
using System.Collections.Generic;
using System.Threading;
using System.IO;
using System.Runtime.InteropServices;
using static AlneNix.TxStruct;

namespace AlneNix
{
    public class CAviWriteMgr
    {
        /// <summary>
        /// Starts signalled, so the first WaitOne in WriteProc returns at once. Add, DropData,
        /// SetEvent and Release set it to wake the thread early.
        /// </summary>
        private static ManualResetEvent _WriteEvent = new ManualResetEvent(true);
        private static Thread _ThreadWrite = null;
        private static bool _WriteTheardFlag = true;
        //---------------------------
        private static Queue<DataPackage> _WriteQueue = new Queue<DataPackage>(1024);
        /// <summary>
        /// Lock object for every Peek, Enqueue, Dequeue and Clear on _WriteQueue. Count is also
        /// read outside it, in WriteQueueCount and in the WriteProc loop test.
        /// </summary>
        private static byte[] _WriteQueueLock = new byte[1];
        //---------------------------
        private static int _AviWriteErrorCount = 0;
        /// <summary>
        /// WriteProc sets this to 0 after each package it handles. Any other change comes through
        /// the AviWriteHandShake setter.
        /// </summary>
        private static int _AviWriteHandShake = 0;
        /// <summary>
        /// One recording's batch of frames. WriteToFile takes frames off FrameQueue from the front
        /// only after they are written or skipped, so a package that was only partly written keeps
        /// just its unwritten frames.
        /// </summary>
        public class DataPackage
        {
            public string mac;
            public int RecNo;
            public string CameraName;
            public Queue<CNVRRecChannel.FramePackage> FrameQueue;
        }

        /// <summary>
        /// Sequential layout with Pack = 1 keeps the fields in declaration order with no padding
        /// between them.
        /// </summary>
        [StructLayout(LayoutKind.Sequential, Pack = 1)]
        [Serializable]
        public struct AviFrameIndex
        {
            public CNVRRecChannel.enumFrameType StreamType;
            public int Time;
            public int Index;
            public bool IFrame;
        }
        /// <summary>
        /// WriteProc removes the package for OK, FAULT, WriteException, OpenException and
        /// HDDException. For NoFile, and for ChangeFile (which has no case there), it leaves the
        /// package at the head and tries it again on the next pass.
        /// </summary>
        public enum WriteErrCode
        {
            OK = 0,
            FAULT = 1,
            ChangeFile = 2,
            WriteException = 3,
            OpenException = 4,
            HDDException = 5,
            NoFile = 6
        }

        public static Thread ThreadWrite { get { return _ThreadWrite; } }
        public static bool WriteTheardFlag { get { return _WriteTheardFlag; } }
        /// <summary>
        /// Read without taking _WriteQueueLock, so the value can already be stale when the caller
        /// uses it.
        /// </summary>
        public static int WriteQueueCount { get { return _WriteQueue.Count; } }
        public static int AviWriteErrorCount
        {
            get { return _AviWriteErrorCount; }
            set { _AviWriteErrorCount = value; }
        }
        public static int AviWriteHandShake
        {
            get { return _AviWriteHandShake; }
            set { _AviWriteHandShake = value; }
        }
        /// <summary>
        /// Clears the stop flag and starts one foreground writer thread, which keeps the process
        /// alive until WriteProc returns. Each call starts another thread on the same static queue.
        /// </summary>
        public static void Init()
        {
            _WriteTheardFlag = true;
            _ThreadWrite = new Thread(WriteProc);
            _ThreadWrite.Name = "AVIFile Write Thread";
            _ThreadWrite.IsBackground = false;
            _ThreadWrite.Priority = ThreadPriority.Normal;
            _ThreadWrite.Start();
        }
        /// <summary>
        /// Does not wait for the thread. WriteProc's inner loop does not check the flag, so the
        /// queue is still drained before the thread leaves and clears it.
        /// </summary>
        public static void Release()
        {
            _WriteTheardFlag = false;
            _WriteEvent.Set();
        }
        public static void SetEvent() { _WriteEvent.Set(); }
        /// <summary>
        /// Null packages and packages with a null or empty FrameQueue are silently not queued. The
        /// event is set in every case, and any exception is swallowed.
        /// </summary>
        public static void Add(DataPackage dp)
        {
            try
            {
                lock (_WriteQueueLock)
                {
                    if (dp != null)
                    {
                        if (dp.FrameQueue != null && dp.FrameQueue.Count > 0)
                        {
                            _WriteQueue.Enqueue(dp);
                        }
                    }

                }
                _WriteEvent.Set();
            }
            catch { }
        }
        /// <summary>
        /// Only queued packages are dropped. A package WriteProc is already writing finishes,
        /// because the thread holds its own reference to it.
        /// </summary>
        public static void DropData()
        {
            try
            {
                lock (_WriteQueueLock)
                {
                    _WriteQueue.Clear();
                }
                _WriteEvent.Set();
            }
            catch { }
        }

        /// <summary>
        /// Takes dp off the head of the queue, unless DropData has cleared the queue meanwhile.
        /// </summary>
        private static void DequeueWritten(DataPackage dp)
        {
            lock (_WriteQueueLock)
            {
                if (_WriteQueue.Count > 0 && _WriteQueue.Peek() == dp) _WriteQueue.Dequeue();
            }
        }

        /// <summary>
        /// Loops until the stop flag is cleared. Each pass drains the queue one package at a time,
        /// then waits on _WriteEvent. The one-second timeout means queued packages are picked up
        /// even if no Set arrives.
        /// </summary>
        private static void WriteProc()
        {
            try
            {
                while (_WriteTheardFlag)
                {
                    // The count is read outside the lock and DropData may clear the queue at any
                    // time, so the head is checked again under the lock before Peek and Dequeue.
                    while (_WriteQueue.Count > 0)
                    {
                        DataPackage dp = null;
                        lock (_WriteQueueLock)
                        {
                            // The package is only peeked here. It leaves the queue through
                            // DequeueWritten once WriteToFile reports a result that should not be
                            // retried.
                            dp = _WriteQueue.Count > 0 ? _WriteQueue.Peek() : null;
                        }
                        if (dp != null)
                        {
                            // A package whose frames were emptied after it was queued is just
                            // removed.
                            if (dp.FrameQueue != null && dp.FrameQueue.Count > 0)
                            {//（在向文件写数据）
                                WriteErrCode write_error = WriteToFile(dp);
                                switch (write_error)
                                {
                                    case WriteErrCode.OK:
                                        DequeueWritten(dp);
                                        break;
                                    case WriteErrCode.WriteException:
                                        CLog.WriteLine(CLog.LogType.Error, "[AviWrite] Write To File Error RecNo[{0}]", dp.RecNo);
                                        DequeueWritten(dp);
                                        break;
                                    case WriteErrCode.OpenException:
                                        CLog.WriteLine(CLog.LogType.Error, "[AviWrite] Open Exception , Drop Frame Queue RecNo[{0}]", dp.RecNo);
                                        DequeueWritten(dp);
                                        break;
                                    case WriteErrCode.FAULT:
                                        DequeueWritten(dp);
                                        break;
                                    // Not dequeued, so the same package is written again on the
                                    // next loop pass, after the optional AviWriteSleep pause.
                                    case WriteErrCode.NoFile:
                                        CLog.WriteLine(CLog.LogType.Error, "[AviWrite] Can't get write file , Drop Frame Queue RecNo[{0}]", dp.RecNo);
                                        break;
                                    case WriteErrCode.HDDException:
                                        CLog.WriteLine(CLog.LogType.Error, "[AviWrite] HDD Exception , Drop Frame Queue RecNo[{0}]", dp.RecNo);
                                        DequeueWritten(dp);
                                        break;
                                }
                            }
                            else
                            {
                                DequeueWritten(dp);
                            }
                        }
                        else
                        {//说明元素为空
                            DequeueWritten(dp);
                        }
                        // Optional pause in milliseconds after every package, taken from the basic
                        // configuration.
                        if (CGlobal.Config.Basic.AviWriteSleep > 0)
                        {
                            Thread.Sleep(CGlobal.Config.Basic.AviWriteSleep);
                        }
                        _AviWriteHandShake = 0;
                    }

                    // The reset is skipped once Release has cleared the flag, so the signal
                    // Release set stays set and the wait below returns at once.
                    if (_WriteTheardFlag)
                    {
                        _WriteEvent.Reset();
                    }
                    //------------------
                    _WriteEvent.WaitOne(1000);
                }
            }
            catch (Exception ex)
            {
                CLog.WriteLine(CLog.LogType.Execption, "CAviWriteMgr->WriteProc:{0}", ex.Message);
                Thread.Sleep(1000);
            }
            // On every exit the flag is left false and packages that were never written are
            // discarded.
            _WriteTheardFlag = false;
            lock (_WriteQueueLock)
            {
                _WriteQueue.Clear();
            }
        }
        /// <summary>
        /// Writes as many frames of dp as fit into the file that CNVRDB.GetWriteFile gives for its
        /// recording, then saves the file's used space, status and times. The return value tells
        /// WriteProc whether to drop or keep the package.
        /// </summary>
        private static WriteErrCode WriteToFile(DataPackage dp)
        {
            CNVRDB.DBErrCode dberr = CNVRDB.DBErrCode.OK;
            CAvi.AVIErrCodes aviErr = CAvi.AVIErrCodes.AVIERR_OK;
            WriteErrCode err_code = WriteErrCode.OK;
            CAviWrite avi_file = null;

            // RecNo 0 gives FAULT, so WriteProc drops the package without touching the database.
            if (dp.RecNo == 0)
            {
                return WriteErrCode.FAULT;
            }
            DBFileInfo fi = new DBFileInfo();
            try
            {
                avi_file = new CAviWrite();
                bool start = false;
                dberr = CNVRDB.GetWriteFile(dp.RecNo, dp.mac, dp.CameraName, ref fi, ref start);
                if (dberr == CNVRDB.DBErrCode.OK)
                {
                    // A row without a path is deleted and FAULT returned, so the package is
                    // dropped.
                    if (fi.FullFileName == null)
                    {
                        CNVRDB.DeleteFile(fi);
                        return WriteErrCode.FAULT;
                    }
                    // A row that is neither status 0 nor Recycle but whose file no longer exists
                    // on disk is deleted. ChangeFile keeps the package queued so the next pass
                    // asks for a write file again.
                    if (fi.Status != 0 && fi.Status != TxEnum.FileStatus.Recycle && !File.Exists(fi.FullFileName))
                    {
                        CNVRDB.DeleteFile(fi);
                        return WriteErrCode.ChangeFile;
                    }
                    // MarkBadFile renames the file and deletes its row. ChangeFile then leaves the
                    // package queued for another file.
                    if (dberr == CNVRDB.DBErrCode.OK && CNVRDB.GetFileErrorNum(fi.SerialNumber, fi.FileName) >= 3)
                    {//文件写错3次就标记为坏文件
                        MarkBadFile(fi);
                        return WriteErrCode.ChangeFile;
                    }
                    switch (fi.Status)
                    {
                        case TxEnum.FileStatus.Used:
                            // An existing file is opened for appending. A missing video stream
                            // counts as one more write error on the file before it is renamed to
                            // .BAD.
                            if (avi_file.Open(fi.FullFileName, CAviWrite.OpenType.Write))
                            {
                                if (avi_file.ptrVideoStream == IntPtr.Zero)
                                {
                                    CNVRDB.FileErrorIncrease(fi.SerialNumber, fi.FileName, 1);
                                    CLog.WriteLine(CLog.LogType.Error, "CAviWriteMgr.WriteToFile, status = Used, VideoStream = 0");
                                    OpenException(fi);
                                    return WriteErrCode.OpenException;
                                }
                            }
                            else
                            {
                                CLog.WriteLine(CLog.LogType.Error, "CAviWriteMgr.WriteToFile, status = Used, Open Failed");
                                OpenException(fi);
                                return WriteErrCode.OpenException;
                            }
                            // Appending starts at the current stream length. For example, a file
                            // that already holds 500 frames gets its next frame at index 500.
                            fi.AviFrameIndex = avi_file.VideoStreamLength;
                            break;
                        case TxEnum.FileStatus.New:
                            // New and Recycle files are both created from scratch and start at
                            // frame index 0.
                            if (avi_file.Open(fi.FullFileName, CAviWrite.OpenType.Create))
                            {
                                fi.AviFrameIndex = 0;
                            }
                            else
                            {
                                CLog.WriteLine(CLog.LogType.Error, "CAviWriteMgr.WriteToFile, status = New, Open Failed");
                                OpenException(fi);
                                return WriteErrCode.OpenException;
                            }
                            break;
                        case TxEnum.FileStatus.Recycle:
                            if (avi_file.Open(fi.FullFileName, CAviWrite.OpenType.Create))
                            {
                                fi.AviFrameIndex = 0;
                            }
                            else
                            {
                                CLog.WriteLine(CLog.LogType.Error, "CAviWriteMgr.WriteToFile, status = Recycle, Open Failed");
                                OpenException(fi);
                                return WriteErrCode.OpenException;
                            }
                            break;
                    }
                }
                else
                {
                    CLog.WriteLine(CLog.LogType.Warring, "CAvi::WriteToFile Error! Can't get write file");
                    return WriteErrCode.NoFile;
                }
                if (aviErr == CAvi.AVIErrCodes.AVIERR_OK)
                {
                    HDDInfo wrkHdd = null;
                    // Sets Work on every online disk that is not Bad: true only where Driver
                    // equals the file's Driver, false on the others. wrkHdd ends up as the last
                    // matching disk.
                    for (int i = 0; i < CGlobal.HDDs.Count; i++)
                    {
                        HDDInfo hdd = CGlobal.HDDs[i];
                        if (hdd.Online && hdd.Status != TxEnum.HDStatus.Bad)
                        {
                            if (hdd.Work = (hdd.Driver == fi.Driver))
                            {
                                wrkHdd = hdd;
                            }
                        }
                    }
                    //----------------------------
                    List<TxStruct.CMicroBlocksLog> fixBlocks = new List<CMicroBlocksLog>();
                    // Each frame is only peeked first. It is dequeued after a successful write, so
                    // a frame that does not fit stays at the front for the next file.
                    while (dp.FrameQueue.Count > 0)
                    {
                        CNVRRecChannel.FramePackage fp = dp.FrameQueue.Peek();
                        byte[] buf = fp.Data;
                        if (buf != null)
                        {
                            // Frames larger than MAX_BITRATE_SIZE are thrown away without a log
                            // entry.
                            if (buf.Length > CGlobal.MAX_BITRATE_SIZE)
                            {
                                dp.FrameQueue.Dequeue();
                                continue;
                            }
                            // Counts 24 bytes per frame on top of its data against BaseFileSize.
                            // If the frame does not fit, control falls through to the Full branch
                            // below and the frame stays queued.
                            if ((fi.UseSpace + buf.Length + 24) <= (CGlobal.Config.BaseFileSize))
                            {
                                // With a limit of 10 minutes, frames up to 600 seconds after the
                                // file's StartTime are accepted. A frame 601 seconds later fills
                                // the file. The first frame (index 0) is always let through
                                // because it sets StartTime.
                                if (CGlobal.ConfigMachine.CLOSE_AVI_BY_MIN <= 0 || fi.AviFrameIndex <= 0 ||
                                    ((fp.UTCTime - fi.StartTime) <= CGlobal.ConfigMachine.CLOSE_AVI_BY_MIN * 60))
                                {
                                    // The write-flow statistic is raised before the result of the
                                    // write is known.
                                    CStatistics.HDDWriteFlowIncrease(buf.Length + 24);
                                    if (fp.IsKeyFrame)
                                    {
                                        aviErr = CAvi.AVIStreamWrite(avi_file.ptrVideoStream, fi.AviFrameIndex, 1, buf,
                                            buf.Length, CAvi.SampleFlags.AVIIF_KEYFRAME, 0, 0);
                                    }
                                    else
                                    {
                                        aviErr = CAvi.AVIStreamWrite(avi_file.ptrVideoStream, fi.AviFrameIndex, 1, buf, buf.Length, CAvi.SampleFlags.NONE, 0, 0);
                                    }
                                    if (aviErr == CAvi.AVIErrCodes.AVIERR_OK)
                                    {
                                        // The space counted is rounded up to an even number. For
                                        // example, a 1001-byte frame gives 1025, stored as 1026,
                                        // while the fit test above used the unrounded 1025.
                                        int len = (buf.Length + 24);
                                        if ((len % 2) > 0)
                                        {
                                            len++;//必须保证不是单数
                                        }
                                        fi.UseSpace = (fi.UseSpace + len);
                                        if (CGlobal.ConfigMachine.CLOSE_AVI_BY_MIN > 0 && wrkHdd != null)
                                        {
                                            // Without a time limit the whole file was taken off
                                            // FreeSpace when it was made; wrkHdd stays null when
                                            // no online disk matched fi.Driver.
                                            wrkHdd.FreeSpace -= len;
                                        }
                                        // Checked before the index is raised, so only the file's
                                        // first frame sets StartTime and creates the symlink. Each
                                        // later frame moves EndTime forward.
                                        if (fi.AviFrameIndex == 0)
                                        {
                                            fi.StartTime = fp.UTCTime;
                                            CNVRRecord.CreateSymlink(fi);
                                        }
                                        else
                                        {
                                            fi.EndTime = fp.UTCTime;
                                        }
                                        // MasterTime and SlaveTime keep the time of the first key
                                        // frame of each stream and are not changed after that.
                                        if ((fi.MasterTime == 0) && fp.IsKeyFrame && fp.FrameType == CNVRRecChannel.enumFrameType.MasterStrm)
                                        {
                                            fi.MasterTime = fp.UTCTime;
                                        }
                                        if ((fi.SlaveTime == 0) && fp.IsKeyFrame && fp.FrameType == CNVRRecChannel.enumFrameType.SlaveStrm)
                                        {
                                            fi.SlaveTime = fp.UTCTime;
                                        }
                                        fi.Status = TxEnum.FileStatus.Used;


                                        if (fp.blocks != null)
                                        {
                                            // The file number is parsed from the file name without
                                            // its extension. A name that is not an integer makes
                                            // int.Parse throw, which ends in the catch below with
                                            // FAULT.
                                            fixBlocks.Add(new CMicroBlocksLog()
                                            {
                                                blocks = fp.blocks,
                                                fileNo = int.Parse(Path.GetFileNameWithoutExtension(fi.FileName)),
                                                frameIndex = fi.AviFrameIndex,
                                                frameTime = fp.UTCTime,
                                            });
                                        }
                                        fi.AviFrameIndex++;
                                    }
                                    else
                                    {
                                        // On a failed write the rest of the package is cleared, so
                                        // WriteProc's FAULT handling drops it. The bad-file
                                        // handling runs only when Driver is a single character.
                                        fi.Status = TxEnum.FileStatus.Bad;
                                        CLog.WriteLine(CLog.LogType.Error, "[AviWrite] WriteToFile Error");
                                        if (fi.Driver.Length == 1)
                                        {
                                            MarkBadFile(fi);
                                            CGlobal.ExceptionIncrease(fi.Driver);
                                        }
                                        dp.FrameQueue.Clear();
                                        err_code = WriteErrCode.FAULT;
                                        _AviWriteErrorCount++;
                                        break;
                                    }
                                    dp.FrameQueue.Dequeue();
                                    // A file is full after 70000 frames no matter how much space
                                    // is left. The disk status is also set to Full, and ChangeFile
                                    // keeps the rest of the package queued.
                                    if (fi.AviFrameIndex >= 70000)
                                    {
                                        fi.Status = TxEnum.FileStatus.Full;
                                        err_code = WriteErrCode.ChangeFile;
                                        CGlobal.SetHDStatus(fi.Driver, TxEnum.HDStatus.Full);
                                        break;
                                    }
                                    continue;
                                }
                            }
                            //----------------
                            fi.Status = TxEnum.FileStatus.Full;
                            err_code = WriteErrCode.ChangeFile;
                            //----------------
                            break;
                        }
                        else
                        {
                            dp.FrameQueue.Dequeue();
                            CLog.WriteLine(CLog.LogType.Execption, "WriteToFile Error frameBuf.Length({0}) >  MAX_CBR_SIZE RecNo={1} , File={2}",
                                          0, dp.RecNo, fi.FullFileName);
                        }
                    }
                    // All micro-block entries from this call go to the database for the file's
                    // RecNo and drive in one AddLogs call.
                    if (fixBlocks.Count > 0)
                    {
                        CMicroBlocksDBMgr.getDB(fi.RecNo, string.Format("{0}:", fi.Driver)).AddLogs(fixBlocks.ToArray());
                    }
                    fi.OpenFlag = false;
                    // Single quotes in text values are doubled by SqlText. The numeric values are
                    // inserted as their ToString text.
                    string SQL = "Update T_file Set";
                    SQL += " UseSpace=" + fi.UseSpace.ToString();
                    SQL += ",Status=" + ((Int16)(fi.Status)).ToString();
                    SQL += ",StartTime=" + (fi.StartTime).ToString();
                    SQL += ",EndTime=" + (fi.EndTime).ToString();
                    SQL += ",Open=0";
                    SQL += ",RecNo=" + dp.RecNo.ToString();
                    SQL += ",MAC='" + SqlText(dp.mac) + "'";
                    SQL += " where SN=" + fi.SerialNumber.ToString() + " and FileName='" + SqlText(fi.FileName) + "'";
                    CNVRDB.ExecuteNonQuery(SQL);
                    // The AVI handle is closed only after the row has been updated.
                    if (avi_file != null)
                    {
                        avi_file.Close();
                        avi_file.Dispose();
                    }
                }
            }
            catch (Exception ex)
            {
                CLog.WriteLine(CLog.LogType.Error, "[AviWrite] WriteToFile Error msg = {0}", ex.Message);
                CLog.WriteLine(CLog.LogType.Error, "Stack:{0}", ex.StackTrace);
                // Any exception releases the AVI handle. When Driver is a single character, the
                // file is also marked bad, and a failure inside MarkBadFile is only logged. FAULT
                // makes WriteProc drop the package.
                if (avi_file != null)
                {
                    avi_file.Close();
                    avi_file.Dispose();
                }
                if (fi.Driver.Length == 1)
                {
                    try
                    {
                        MarkBadFile(fi);
                    }
                    catch (Exception e)
                    {
                        CLog.WriteLine(CLog.LogType.Error, "[AviWrite] MarkBadFile Error msg = {0}", e.Message);
                    }
                    _AviWriteErrorCount++;
                }
                return WriteErrCode.FAULT;
            }
            return err_code;
        }

        /// <summary>
        /// Doubles each single quote so the value can sit inside a quoted SQL string literal. Null
        /// stays null.
        /// </summary>
        private static string SqlText(string value)
        {
            return value == null ? null : value.Replace("'", "''");
        }

        /// <summary>
        /// Any existing .BAD file with the same name is deleted first so File.Move can rename the
        /// damaged file. The database row is then removed through CNVRDB.DeleteFile.
        /// </summary>
        private static void OpenException(DBFileInfo fi)
        {
            string old_file = fi.FullFileName.ToUpper().Replace(".AVI", ".BAD");
            if (File.Exists(old_file))
            {
                File.Delete(old_file);
            }
            File.Move(fi.FullFileName, old_file);
            CNVRDB.DeleteFile(fi);
            CLog.WriteLine(CLog.LogType.Error, "[AviWrite] Open Exception , File [{0}] mark to bad", fi.FullFileName);
        }
        /// <summary>
        /// Unlike OpenException, an existing target is not deleted first, and the row is removed
        /// with a direct SQL delete.
        /// </summary>
        private static void MarkBadFile(DBFileInfo fi)
        {
            string old_file = fi.FullFileName.ToUpper().Replace(".AVI", ".bad");
            File.Move(fi.FullFileName, old_file);
            string SQL = "delete from T_file";
            SQL += " where SN=" + fi.SerialNumber.ToString() + " and FileName='" + SqlText(fi.FileName) + "'";
            CNVRDB.ExecuteNonQuery(SQL);
        }

        /// <summary>
        /// Reads the first two 32-bit little-endian values of the RIFF header and returns the
        /// second one.
        /// </summary>
        private int GetAviFileLength(string strFileName)
        {
            FileStream aviStream = new FileStream(strFileName, FileMode.Open, FileAccess.Read);
            BinaryReader aviReader = new BinaryReader(aviStream);
            aviReader.ReadInt32();                //读取文件类型标识（4 BYTE） 
            int FileLength = aviReader.ReadInt32(); 	//读取文件内容长度（4 BYTE）
            aviReader.Close();
            aviStream.Close();
            return FileLength;
        }
    }
}
