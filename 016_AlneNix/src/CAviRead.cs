/*
 * Reads frames from the first video stream of an AVI file through the CAvi wrappers; each stored
 * frame ends with a FrameTail record carrying a UTC time, key-frame flag, pack type and MAC.
 * OpenFile must run first: it opens the file and stream, sets the usable stream length and loads
 * the stream info that GetRedundantInfo parses. GetData reads one raw frame into an 8 MiB pinned
 * buffer made once in the constructor, and GetFrame copies it out and decodes the tail at its end.
 * The two seek methods binary-search frames by tail time and then step to a suitable key frame,
 * and GetAviFrameIndexList builds a per-frame time index. Close releases the native handles and
 * resets the length to -1, while Dispose only unpins the buffer.
 */
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using System.Windows.Forms;
using AlneNix;
namespace AlneNix
{
    public class CAviRead
    {
        /// <summary>
        /// Set by OpenFile and cleared to an empty string by Close; also written into the log
        /// messages of GetFrame.
        /// </summary>
        string _FullFileName;
        int _DataBufLen = 8 * 1024 * 1024;  //记录视频的最大值。帧的长度
        /// <summary>
        /// Scratch buffer shared by every read: the constructor pins it through _FrameGCH and
        /// _ptrFrameData holds its address for the native read. Each read overwrites it, so data
        /// that must be kept is copied out, as GetFrame does.
        /// </summary>
        byte[] _FrameBuffer;
        GCHandle _FrameGCH;
        IntPtr _ptrFrameData = IntPtr.Zero;
        IntPtr _pAviFile = IntPtr.Zero;
        IntPtr _pVideoStream = IntPtr.Zero;
        /// <summary>
        /// -1 while no file is open, including after Close; OpenFile sets it to the frame count,
        /// and it bounds the index checks and searches in this class.
        /// </summary>
        int _AVIStreamLength = -1;
        /// <summary>
        /// Filled by AVIStreamInfo at the end of OpenFile; GetRedundantInfo reads its name field.
        /// </summary>
        CAvi.AVI_STREAM_INFO _StreamInfo;
        // Fields to track disposition
        private bool _disposed;
        public int AVIStreamLength
        {
            get { return _AVIStreamLength; }
        }
        /// <summary>
        /// Reads the stream name as a leading '1', twelve characters for mac, then a decimal file
        /// number. Example: the 14-character name "1AABBCCDDEEFF7" gives mac "AABBCCDDEEFF" and
        /// fileNo 7. Any other shape leaves mac empty and fileNo -1.
        /// </summary>
        public void GetRedundantInfo(out string mac, out long fileNo)
        {
            mac = "";
            fileNo = -1;
            string _Redundant;
            _Redundant = "";
            // Each szName element is one character (as CAviWrite stores it) until the first zero.
            for (int Index = 0; Index < _StreamInfo.szName.Length; Index++)
            {
                if (_StreamInfo.szName[Index] == 0)
                {
                    break;
                }
                _Redundant += Convert.ToChar(_StreamInfo.szName[Index]);
            }
            // At least one character must follow the twelve-character field, hence strictly more
            // than 13.
            if (_Redundant.Length <= 13)
            {
                return;
            }
            if (!_Redundant.StartsWith("1"))
            {
                return;
            }
            mac = _Redundant.Substring(1, 12);
            // A tail that Int64 cannot parse resets both outputs, so mac is never returned without
            // a valid fileNo.
            if (!Int64.TryParse(_Redundant.Substring(13), out fileNo))
            {
                mac = "";
                fileNo = -1;
            }
        }
        /// <summary>
        /// The buffer is allocated and pinned once and stays pinned until Dispose or the finalizer
        /// frees the handle, so _ptrFrameData remains valid for the object's lifetime.
        /// </summary>
        public CAviRead()
        {
            _FrameBuffer = new byte[_DataBufLen];
            if (_FrameGCH.IsAllocated) _FrameGCH.Free();
            _FrameGCH = GCHandle.Alloc(_FrameBuffer, GCHandleType.Pinned);
            // The pinned address is rebuilt through the integer width that matches the process
            // bitness; both branches give the same pointer.
            if (System.IntPtr.Size == 8)
            {
                _ptrFrameData = new IntPtr(_FrameGCH.AddrOfPinnedObject().ToInt64());
            }
            else
            {
                _ptrFrameData = new IntPtr(_FrameGCH.AddrOfPinnedObject().ToInt32());
            }
        }
        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }
        /// <summary>
        /// Frees only the pinned handle, on both the explicit and the finalizer path; the AVI file
        /// and stream handles are released by Close. The flag makes repeated calls do nothing.
        /// </summary>
        private void Dispose(bool disposing)
        {
            if (!this._disposed)
            {
                if (_FrameGCH.IsAllocated) _FrameGCH.Free();
                _disposed = true;
            }
        }
        ~CAviRead()
        {
            Dispose(false);
        }
        public string FileName
        {
            get
            {
                return _FullFileName;
            }
        }
        /// <summary>
        /// Serializes OpenFile, Close and the native reads in GetData on this instance; the array
        /// serves only as the lock object.
        /// </summary>
        private byte[] _aviReadLock = new Byte[1];
        /// <summary>
        /// Returns true only if the open, the stream lookup and the stream info call all succeed;
        /// it stops at the first failing step. Each call runs AVIFileInit, which Close balances
        /// with AVIFileExit.
        /// </summary>
        public bool OpenFile(string FullFileName)
        {
            CAvi.AVIErrCodes AviErr = CAvi.AVIErrCodes.AVIERR_OK;
            lock (_aviReadLock)
            {
                _FullFileName = FullFileName;
                CAvi.AVIFileInit();
                AviErr = CAvi.AVIFileOpen(ref _pAviFile, _FullFileName, CAvi.OpenModes.OF_SHARE_DENY_NONE, 0);
                if (AviErr == CAvi.AVIErrCodes.AVIERR_OK)
                {
                    AviErr = CAvi.AVIFileGetStream(_pAviFile, ref _pVideoStream, CAvi.streamtypeVIDEO, 0);
                    if (AviErr == CAvi.AVIErrCodes.AVIERR_OK)
                    {
                        _AVIStreamLength = CAvi.AVIStreamLength(_pVideoStream);
                        // Scan back from the end to the last index whose read is not rejected. The
                        // stream length is then set to just past that index, so the search methods
                        // never read past it.
                        for (int Index = _AVIStreamLength - 1; Index >= 0; Index--)
                        {
                            // GetData locks _aviReadLock again, which does not block because
                            // Monitor locks are re-entrant on the same thread. It returns -1 only
                            // when its reported byte count exceeds the buffer length; failed or
                            // empty reads return 0, which this test accepts.
                            if (GetData(Index, _ptrFrameData) != -1)
                            {
                                _AVIStreamLength = Index + 1;
                                break;
                            }
                        }
                        // Runs last, so on success _StreamInfo holds the name GetRedundantInfo
                        // parses; its result decides the return value.
                        AviErr = CAvi.AVIStreamInfo(_pVideoStream, ref _StreamInfo, Marshal.SizeOf(_StreamInfo));
                    }
                }
            }
            return AviErr == CAvi.AVIErrCodes.AVIERR_OK;
        }
        /// <summary>
        /// Result of the seek methods; the ones here return OK for a key frame found in this file,
        /// NextFile when the walk ran off one end and fell back to the first or last frame, and
        /// NoFrame when nothing usable was read.
        /// </summary>
        public enum ReadStatus
        {
            OK = 0,
            Fault,
            NextFile,
            PreFile,
            NoFrame,
        }
        //根据Time判断最接近的帧数，ref time帧数返回帧对应的时间。
        public ReadStatus TimeToFrameIndex(TxEnum.PlaySeekMode sm, ref int time, ref int FrameIndex)
        {
            // Binary search on tail UTCTime over low..high, then a walk to a key frame of master,
            // slave or audio pack type. On OK, time and FrameIndex receive that key frame's
            // values; on NextFile they receive the boundary frame's values.
            ReadStatus ret = ReadStatus.OK;
            int SearchTime = time;
            bool init = false;
            int low = 0, high = _AVIStreamLength;//二分法查找，先设置区间范围。
            // With no file open the length is -1, so high is below low and nothing is read.
            if (high < low)
            {
                return ReadStatus.NoFrame;
            }
            TxStruct.FrameTail tailInfo = new TxStruct.FrameTail();
            int mid = 0;
            byte[] FrameBuffer = null;
            while (true)
            {
                mid = (low + high) / 2;
                if (GetFrame(mid, ref tailInfo, ref FrameBuffer) != -1)
                {
                    if (tailInfo.UTCTime > SearchTime)
                    {
                        high = mid;
                    }
                    else if (tailInfo.UTCTime < SearchTime)
                    {
                        low = mid;
                    }
                    else
                    {
                        break;
                    }
                }
                else
                {
                    // An unreadable frame narrows the range by two from the side named by the seek
                    // mode; for any other mode the range is unchanged, so the convergence test
                    // below ends the search at this mid.
                    switch (sm)
                    {
                        case TxEnum.PlaySeekMode.Farward: low += 2; break;
                        case TxEnum.PlaySeekMode.Backward: high -= 2; break;
                    }
                }
                // mid becomes -1, so the key-frame walk below is skipped and NoFrame is returned.
                if (high < low)
                {
                    mid = -1;
                    ret = ReadStatus.NoFrame;
                    break;
                }
                // Stops once the next mid would repeat. Example with 10 frames and a target
                // between the times of frames 6 and 7: mid 5 sets low 5, mid 7 sets high 7, mid 6
                // sets low 6, and (6+7)/2 is 6 again, so the search ends at 6.
                if ((low + high) / 2 == mid)
                {
                    break;
                }
            }
            //计算完成后，需要校准。
            bool IsIFrame = false;
            // Loopbackup keeps the search result so a forward walk can restart from it; LoopCount
            // limits the walk.
            int LoopCount = 0;
            int Loopbackup = mid;
            while ((!IsIFrame) && (mid >= 0) && (mid < _AVIStreamLength))
            {
                LoopCount++;
                if (GetFrame(mid, ref tailInfo, ref FrameBuffer) != -1)
                {
                    if (tailInfo.IsKeyFrame == 1)
                    {
                        // A key frame counts only if its pack type is master, slave or audio.
                        if ((tailInfo.PackType == (int)TxEnum.FrameType.MasterStrm) ||
                            (tailInfo.PackType == (int)TxEnum.FrameType.SlaveStrm) ||
                            (tailInfo.PackType == (int)TxEnum.FrameType.AudioStrm))
                        {
                            IsIFrame = true;
                            FrameIndex = mid;
                            time = tailInfo.UTCTime;
                            ret = ReadStatus.OK;
                        }
                    }
                }
                if (!IsIFrame)
                {
                    switch (sm)
                    {
                        case TxEnum.PlaySeekMode.Farward:
                            {
                                if (init)
                                {
                                    mid++;
                                }
                                else
                                {
                                    // A forward seek first walks back toward index 0. Only after
                                    // looking at index 0 does it restart from the search result
                                    // and walk forward.
                                    if (mid > 0)
                                    {
                                        mid--;
                                    }
                                    else
                                    {
                                        mid = Loopbackup;
                                        init = true;
                                    }
                                }
                                // Walked off the end: fall back to the last frame and report
                                // NextFile, or NoFrame if that frame cannot be read.
                                if (mid >= _AVIStreamLength)
                                {
                                    if (GetFrame(_AVIStreamLength - 1, ref tailInfo, ref FrameBuffer) != -1)
                                    {
                                        FrameIndex = _AVIStreamLength - 1;
                                        time = tailInfo.UTCTime;
                                        ret = ReadStatus.NextFile;
                                    }
                                    else
                                    {
                                        ret = ReadStatus.NoFrame;
                                    }
                                    return ret;
                                }
                            }
                            break;
                        // Backward and every other mode walk toward index 0.
                        default:
                            {
                                if (init)
                                {
                                    mid--;
                                }
                                else
                                {
                                    if (mid < _AVIStreamLength)
                                        mid--;
                                    if (mid >= _AVIStreamLength)
                                    {
                                        mid = Loopbackup;
                                        init = true;
                                    }
                                }
                                // Passed index 0: fall back to frame 0 and report NextFile, or
                                // NoFrame if it cannot be read.
                                if (mid < 0)
                                {
                                    if (GetFrame(0, ref tailInfo, ref FrameBuffer) != -1)
                                    {
                                        FrameIndex = 0;
                                        time = tailInfo.UTCTime;
                                        ret = ReadStatus.NextFile;
                                    }
                                    else
                                    {
                                        ret = ReadStatus.NoFrame;
                                    }
                                    return ret;
                                }
                            }
                            break;
                    }
                    // An unsuccessful walk ends with NoFrame after 601 frame reads.
                    if (LoopCount > 600)
                    {
                        ret = ReadStatus.NoFrame;
                        break;
                    }
                }
            }
            return ret;
        }
        /// <summary>
        /// Releases the stream before the file, then calls AVIFileExit to balance the AVIFileInit
        /// of OpenFile. Handles that are already zero are skipped, and the length reset to -1 makes
        /// later reads and seeks find no frames.
        /// </summary>
        public void Close()
        {
            lock (_aviReadLock)
            {
                if (_pAviFile != IntPtr.Zero)
                {
                    if (_pVideoStream != IntPtr.Zero)
                    {
                        CAvi.AVIStreamRelease(_pVideoStream);
                        _pVideoStream = IntPtr.Zero;
                    }
                    CAvi.AVIFileRelease(_pAviFile);
                    _pAviFile = IntPtr.Zero;
                }
                CAvi.AVIFileExit();
                _AVIStreamLength = -1;
                _FullFileName = "";
            }
        }
        /// <summary>
        /// True after OpenFile has obtained both the file and the stream handle and before Close
        /// clears them.
        /// </summary>
        public bool IsOpen()
        {
            if ((_pAviFile != IntPtr.Zero) && (_pVideoStream != IntPtr.Zero))
            {
                return true;
            }
            return false;
        }
        /// <summary>
        /// Two-step native read: the first call, with a null buffer, only reports the frame size in
        /// pos, and the frame is read into ptr only if that size is below the buffer length.
        /// Returns the bytes read, and 0 for an index at or past the stream length, no open stream,
        /// a failed call, an oversized frame or an exception. ptr must point to at least
        /// _DataBufLen bytes.
        /// </summary>
        public int GetData(int Index, IntPtr ptr)
        {
            int ret = 0;
            if (Index < _AVIStreamLength)
            {
                try
                {
                    lock (_aviReadLock)
                    {
                        if (_pVideoStream != IntPtr.Zero)
                        {
                            int pos = 0;
                            int samples = 0;
                            if (CAvi.AVIStreamRead(_pVideoStream, Index, 1, IntPtr.Zero, 0, ref pos, ref samples) == 0)
                            {
                                if (pos < _DataBufLen)
                                {
                                    if (CAvi.AVIStreamRead(_pVideoStream, Index, 1, ptr, pos, ref ret, ref samples) != 0)
                                    {
                                        // A failed second read discards any count it reported.
                                        ret = 0;
                                    }
                                }
                            }
                        }
                    }
                }
                catch (System.Exception ex)
                {
                    // The exception is logged and not rethrown; the caller gets ret as it stood.
                    CLog.WriteLine(CLog.LogType.Execption, "CAviRead GetData Exception {0}", ex.Message);
                }
            }
            if (ret > _DataBufLen)
            {
                ret = -1;
            }
            return ret;
        }
        /// <summary>
        /// Like TimeToFrameIndex, but the key frame must match the requested stream: master for
        /// Stream_B and Stream_BA, slave for Stream_S and Stream_SA; other stream types never
        /// match. LastFrame always receives the stream length, and on OK TimeIndex and FrameIndex
        /// receive the key frame's time and index.
        /// </summary>
        public ReadStatus GetFrameIndex(int RecNo, TxEnum.PlayStreamType ActionType, TxEnum.PlaySeekMode sm, ref int TimeIndex, ref int FrameIndex, ref int LastFrame)
        {
            ReadStatus ret = ReadStatus.OK;
            int startNo = 0;
            int SearchTime = TimeIndex;
            LastFrame = _AVIStreamLength;
            // An empty stream returns at once with FrameIndex 0.
            if (LastFrame == 0)
            {
                FrameIndex = 0;
                return ReadStatus.NoFrame;
            }
            int EndNo = LastFrame;
            TxStruct.FrameTail tailInfo = new TxStruct.FrameTail();
            int Index = 0;
            byte[] FrameBuffer = null;
            // Runs while the gap is above one. Example with LastFrame 8: reads 4, a later time
            // sets EndNo 4; reads 2, an earlier time sets startNo 2; reads 3, an earlier time sets
            // startNo 3; the gap is now 1 and Index stays 3.
            while ((EndNo - startNo) > 1)
            {
                Index = (startNo + EndNo) / 2;
                if (GetFrame(Index, ref tailInfo, ref FrameBuffer) != -1)
                {
                    if (tailInfo.UTCTime > SearchTime)
                    {
                        EndNo = Index;
                    }
                    else if (tailInfo.UTCTime < SearchTime)
                    {
                        startNo = Index;
                    }
                    else
                    {
                        break;
                    }
                }
                else
                {
                    // An unreadable frame becomes the new bound on the side given by the seek
                    // mode; continue retests the gap.
                    switch (sm)
                    {
                        case TxEnum.PlaySeekMode.Farward:
                            {
                                startNo = Index; continue;
                            }
                        case TxEnum.PlaySeekMode.Backward:
                        default:
                            {
                                EndNo = Index; continue;
                            }
                    }
                }
            }
            bool IsFind = false;
            // Index 0, LastFrame and -1 end the walk before that index is read.
            while ((!IsFind) && (Index != -1) && (Index != 0) && (Index != LastFrame))
            {
                if (GetFrame(Index, ref tailInfo, ref FrameBuffer) != -1)
                {
                    if (tailInfo.IsKeyFrame == 1)
                    {
                        switch (ActionType)
                        {
                            case TxEnum.PlayStreamType.Stream_B:
                            case TxEnum.PlayStreamType.Stream_BA:
                                {
                                    if (tailInfo.PackType == (int)TxEnum.FrameType.MasterStrm)
                                    {
                                        IsFind = true;
                                    }
                                }
                                break;
                            case TxEnum.PlayStreamType.Stream_S:
                            case TxEnum.PlayStreamType.Stream_SA:
                                {
                                    if (tailInfo.PackType == (int)TxEnum.FrameType.SlaveStrm)
                                    {
                                        IsFind = true;
                                    }
                                }
                                break;
                        }
                    }
                }
                if (!IsFind)
                {
                    switch (sm)
                    {
                        // Forward mode steps up and every other mode steps down.
                        case TxEnum.PlaySeekMode.Farward: { Index++; } break;
                        default: { Index--; } break;
                    }
                }
            }
            if (IsFind)
            {
                FrameIndex = Index;
                TimeIndex = tailInfo.UTCTime;
                ret = ReadStatus.OK;

            }
            else
            {
                // No matching key frame: forward falls back to the last frame and backward to
                // frame 0, both reported as NextFile, or NoFrame when that frame cannot be read.
                switch (sm)
                {
                    case TxEnum.PlaySeekMode.Farward:
                        {
                            if (GetFrame(LastFrame - 1, ref tailInfo, ref FrameBuffer) != -1)
                            {
                                FrameIndex = LastFrame - 1;
                                TimeIndex = tailInfo.UTCTime;
                                ret = ReadStatus.NextFile;
                            }
                            else
                            {
                                ret = ReadStatus.NoFrame;
                            }
                        }
                        break;
                    case TxEnum.PlaySeekMode.Backward:
                        {
                            if (GetFrame(0, ref tailInfo, ref FrameBuffer) != -1)
                            {
                                FrameIndex = 0; ;
                                TimeIndex = tailInfo.UTCTime;
                                ret = ReadStatus.NextFile;
                            }
                            else
                            {
                                ret = ReadStatus.NoFrame;
                            }
                        }
                        break;
                }
            }
            return ret;
        }
        /// <summary>
        /// Reads frame Index into the shared buffer, copies all ret bytes into a new array assigned
        /// to buf, then decodes the tail: the last four bytes give the tail size, and FrameTail is
        /// read that many bytes before the end. Example: a 1000-byte frame whose last int is 40 has
        /// its tail read at offset 960. Returns the frame length, or -1 for reads of four bytes or
        /// fewer, a tail size outside 0 to length-1, or an exception; buf is replaced even when the
        /// tail check fails.
        /// </summary>
        public int GetFrame(int Index, ref TxStruct.FrameTail Tail, ref byte[] buf)
        {
            try
            {
                int ret = GetData(Index, _ptrFrameData);
                if (ret > 4)
                {
                    buf = new byte[ret];
                    Marshal.Copy(_ptrFrameData, buf, 0, ret);
                    int TailSie = Marshal.ReadInt32(_ptrFrameData, ret - 4);
                    if (TailSie < 0 || TailSie >= ret)
                    {
                        CLog.WriteLine(CLog.LogType.Execption, "GetFrame Parser Tail Fault! Frame Size = {0} , Tail Size = {1} , Index = {2} , {3}", ret, TailSie, Index, _FullFileName);
                        return -1;
                    }
                    int Pos = ret - TailSie;
                    IntPtr p = IntPtr.Zero;
                    // Adds Pos to the buffer address using the integer width of the process
                    // bitness.
                    if (IntPtr.Size == 8)
                    {
                        p = (IntPtr)(((IntPtr)_ptrFrameData).ToInt64() + Pos);
                    }
                    else
                    {
                        p = (IntPtr)(((IntPtr)_ptrFrameData).ToInt32() + Pos);
                    }
                    // Marshals by the runtime type of the current Tail value, so the layout read
                    // is that of FrameTail.
                    Tail = (TxStruct.FrameTail)Marshal.PtrToStructure(p, Tail.GetType());
                }
                else
                {
                    return -1;
                }
                return ret;
            }
            catch (System.Exception ex)
            {
                CLog.WriteLine(CLog.LogType.Execption, "GetFrame Fault {0} , {1} msg={2}", _FullFileName, Index, ex.Message);
                return -1;
            }
        }
        /// <summary>
        /// Pass-through to the AVIFile key-frame lookup on the video stream opened by OpenFile.
        /// </summary>
        public int GetNextKeyFrame(int Index)
        {
            return CAvi.AVIStreamNextKeyFrame(_pVideoStream, Index);
        }
        public int GetPrevKeyFrame(int Index)
        {
            return CAvi.AVIStreamPrevKeyFrame(_pVideoStream, Index);
        }
        public int GetNearestKeyFrame(int Index)
        {
            return CAvi.AVIStreamNearestKeyFrame(_pVideoStream, Index);
        }
        /// <summary>
        /// Scans frames from index 0 in order and adds one entry per readable frame, filling fi
        /// from the tails: mac from the first readable tail if null, StartTime from the first
        /// readable tail if 0, and EndTime raised to the latest time seen. Unreadable frames are
        /// skipped but still counted.
        /// </summary>
        public List<CAviWriteMgr.AviFrameIndex> GetAviFrameIndexList(ref TxStruct.DBFileInfo fi)
        {
            List<CAviWriteMgr.AviFrameIndex> FrameIndexList = new List<CAviWriteMgr.AviFrameIndex>();
            TxStruct.FrameTail tailInfo = new TxStruct.FrameTail();
            byte[] FrameBuffer = null;
            int Index = 0;
            int ReadCount = 0;
            // Being a do-while, index 0 is tried even when the length is 0 or -1; GetData then
            // returns 0 and the frame is skipped.
            do
            {
                if (GetFrame(Index, ref tailInfo, ref FrameBuffer) != -1)
                {
                    if (fi.mac == null)
                    {
                        // Six MAC bytes as two uppercase hex digits each, twelve characters with
                        // no separators.
                        fi.mac = tailInfo.MAC[0].ToString("X2")
                                         + tailInfo.MAC[1].ToString("X2")
                                         + tailInfo.MAC[2].ToString("X2")
                                         + tailInfo.MAC[3].ToString("X2")
                                         + tailInfo.MAC[4].ToString("X2")
                                         + tailInfo.MAC[5].ToString("X2");
                    }
                    if (fi.StartTime == 0)
                    {
                        fi.StartTime = tailInfo.UTCTime;
                    }
                    if (fi.EndTime < tailInfo.UTCTime)
                    {
                        fi.EndTime = tailInfo.UTCTime;
                    }

                    CAviWriteMgr.AviFrameIndex AviIndex = new CAviWriteMgr.AviFrameIndex();
                    AviIndex.IFrame = true; //视频情况可能会在最后一个视频帧的头为非I帧的情况，导致视频对应出来不准，可能需要向前查找I帧。
                    AviIndex.Index = Index;


                    // Pack type 1 maps to master and 2 to slave; other types keep the default
                    // StreamType.
                    if (tailInfo.PackType == 1)
                    {
                        AviIndex.StreamType = CNVRRecChannel.enumFrameType.MasterStrm;
                    }
                    else if (tailInfo.PackType == 2)
                    {
                        AviIndex.StreamType = CNVRRecChannel.enumFrameType.SlaveStrm;
                    }
                    AviIndex.Time = tailInfo.UTCTime;
                    FrameIndexList.Add(AviIndex);
                }
                Index++;
                ReadCount++;
                // Sleep(0) gives the rest of the time slice to other ready threads on each frame
                // of a long scan.
                System.Threading.Thread.Sleep(0);
            } while (Index < _AVIStreamLength && ReadCount < 70000);
            return FrameIndexList;
        }
    }
}
