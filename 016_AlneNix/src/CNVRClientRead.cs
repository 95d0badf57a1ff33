/*
 * Reads recorded frames of one recording channel from AVI files found through CNVRDB and turns
 * them into groups of packets, which a sender drains from a pair of list-of-lists buffers.
 * SearchAndOpen picks and opens the file covering a time and sets the frame and time cursors. The
 * Proc_ methods then walk frames forward or backward from there, moving to a neighbouring file
 * through the current file's start or end time. Each walk runs only while _PlayAction still holds
 * its own command, so changing that field ends it. Finished groups collect in
 * _SecondSendBufferList and are swapped into _FirstSendBufferList only when that list is empty;
 * _AviReadLock guards opening, closing and the main frame walks.
 */
using System;
using System.Collections.Generic;
using System.IO;
using static AlneNix.TxStruct;
using static AlneNix.TxEnum;

namespace AlneNix
{
    /// <summary>
    /// 客户端影音资料读取
    /// </summary>
    public class CNVRClientRead : IDisposable
    {
        /// <summary>
        /// 客户端封包类型
        /// </summary>
        public enum PackageType
        {
            /// <summary>
            /// 视讯封包
            /// </summary>
            Video,
            /// <summary>
            /// 音讯封包
            /// </summary>
            Audio,
            /// <summary>
            /// Play 命令的反应码
            /// </summary>
            ResponseCode
        }
        /// <summary>
        /// Apart from Clear, which is zero, each value is a separate bit; the code below assigns
        /// one value at a time to a packet rather than combining them.
        /// </summary>
        public enum PackageFlag
        {
            /// <summary>
            /// 先清除监控端画面
            /// </summary>
            Clear = 0x00000000,
            /// <summary>
            /// 普通状态,尚未决定也不需动作
            /// </summary>
            None = 0x00000001,
            /// <summary>
            /// 播放每一个Frame 第一个影像
            /// </summary>
            Show = 0x00000002,
            /// <summary>
            /// 暂停状态下,寻找背景图片
            /// </summary>
            SendStartFrame = 0x00000004,
            SendEndFrame = 0x00000008,        

            /// <summary>
            /// 逐格播放专用,显示此影像后暂停等待用户命令.
            /// </summary>
            SendOneFrame = 0x00000010,

            /// <summary>
            /// AVI Export 专用,影视图超出以导出时间,停止导出
            /// </summary>
            AviExportOutOfRange = 0x00000020,
            /// <summary>
            /// 表示数据已超出时间范围,通知播放端 资料已无法再提供.
            /// 此旗无需再封装一个单独的 ResponseCode 封包
            /// </summary>
            OutOfRange = 0x00000040,
            /// <summary>
            /// 播放完成一帧.暂停显示第一张画面作为背景底图
            /// </summary>
            ShowBackgroundImage = 0x00000080,
            /// <summary>
            /// 用于渲染封包,已经确保转发给播放端. 状态封包
            /// </summary>
            Ack = 0x00000100,
            Only_Decode = 0x00000200,
        }
        /// <summary>
        /// 客户端封包
        /// </summary>
        public class Package
        {
            /// <summary>
            /// Copied from the reader's ShowNo when the packet is built; SendFrame sends the
            /// reader's own field, not this one.
            /// </summary>
            public int ShowNo;
            /// <summary>
            /// Copied from the reader's RecNo, the channel whose files are read.
            /// </summary>
            public int RecNo;
            /// <summary>
            /// Copied from the reader's MAC for every packet built here.
            /// </summary>
            public string mac;
            /// <summary>
            /// Chooses how SendFrame sends the packet: as a video frame, an audio frame or a play
            /// response code.
            /// </summary>
            public PackageType type;
            /// <summary>
            /// 影像资料
            /// </summary>
            public FrameTail Tail;
            /// <summary>
            /// For frame packets, the frame's index inside the open file; end and stop markers
            /// store _EndTime here instead.
            /// </summary>
            public int FrameIndex;
            /// <summary>
            /// Frame bytes as returned by GetFrame; marker packets carry a one-byte array.
            /// </summary>
            public Byte[] buf;

            /// <summary>
            /// 此指令执行后,产生此封包.依此判断应该通知播放端怎麽做
            /// </summary>
            public CTxTcp.PlayActionCode mode;

            /// <summary>
            /// 表示播放完一个Frame,暂停状态,遥控端必须在显示第一个画面之前根据不同状态 
            /// 清除上一个状态的 画面，然寻找第一个画面
            /// </summary>
            public PackageFlag Flag;

            /// <summary>
            /// 人为命令流水号.与 MAC 合用
            /// </summary>
            public int ActionSN;

            /// <summary>
            /// 应答码
            /// </summary>
            public PlayResponseCode ResponseCode;
            /// <summary>
            /// Position of a video packet inside its group, set when the group is closed by
            /// spreading 1000 evenly over the group's video packets; audio packets keep 0.
            /// </summary>
            public int SecTicker;
            /// <summary>
            /// Every packet built in this class leaves this false.
            /// </summary>
            public bool Reverse;

            /// <summary>
            /// 构造产生客户端封包
            /// </summary>
            public Package()
            { 
            }

        }

        /// <summary>
        /// 索引
        /// </summary>
        private struct IndexInfo
        {
            /// <summary>
            /// 目前位置
            /// </summary>
            public int Curr;
            /// <summary>
            /// 最后
            /// </summary>
            public int Last;
            /// <summary>
            /// 下一个I Frame
            /// </summary>
            public int NI;
            /// <summary>
            /// 上一个I Frame
            /// </summary>
            public int PI;

            /// <summary>
            /// Fills all four cursors at once; SearchAndOpen resets them with (0,0,0,0) before
            /// setting Last and Curr from the opened file.
            /// </summary>
            public IndexInfo(int iCurr,int iLast,int iNextI,int iPrevI)
            {
                Curr=iCurr;
                Last=iLast;
                NI=iNextI;
                PI=iPrevI;
            }

        }

        public enum FileStatus
        {
            /// <summary>
            /// 起始状态
            /// </summary>
            None,
            /// <summary>
            /// 换档
            /// </summary>
            Change,
            /// <summary>
            /// 追寻下一个档案
            /// </summary>
            FindNext,
            /// <summary>
            /// 追寻上一个档案
            /// </summary>
            FindPre
        }

        /// <summary>
        /// SearchAndOpen returns OK, Fault or NoData, and its callers only test for OK; NextFile is
        /// not produced by it.
        /// </summary>
        public enum SearchResult
        {
            /// <summary>
            /// 正常
            /// </summary>
            OK,
            /// <summary>
            /// 异常
            /// </summary>
            Fault,
            /// <summary>
            /// 没档案
            /// </summary>
            NoData,
            /// <summary>
            /// 换下一个档案
            /// </summary>
            NextFile
        }


        #region Code Refactoring

        /// <summary>
        /// 送出的 Frame 笔数
        /// </summary>
        private Int32 _SendFrameCount = 0;
        public int SendFrameCount
        {
            get { return _SendFrameCount; }
            set { _SendFrameCount = value; }
        }
        /// <summary>
        /// 显示通道编号.与 _RecNo 不同,可能只播放部份录影
        /// </summary>
        private int _ShowNo;
        /// <summary>
        /// Copied into each packet and passed to every response sent to the player.
        /// </summary>
        public int ShowNo
        {
            get { return _ShowNo; }
            set { _ShowNo = value; }
        }
        /// <summary>
        /// Curr and Last start at -1 and only become frame indexes once SearchAndOpen has opened a
        /// file.
        /// </summary>
        private IndexInfo _FrameIndex = new IndexInfo(-1, -1, 0, 0);
        /// <summary>
        /// 录影通道编号.与 _ShowNo 不同,可能只播放部份录影
        /// </summary>
        private int _RecNo;
        /// <summary>
        /// Passed to CNVRDB.FindFile, so it decides which channel's files are searched and opened.
        /// </summary>
        public int RecNo
        {
            get { return _RecNo; }
            set { _RecNo = value; }
        }

        /// <summary>
        /// Decides which video streams and whether audio pass IsValidVideoStream and
        /// IsValidAudioStream; the default Stream_BA passes PackType 1 video and audio.
        /// </summary>
        private PlayStreamType _StreamType = PlayStreamType.Stream_BA;
        public PlayStreamType StreamType
        {
            get { return _StreamType; }
            set { _StreamType = value; }
        }
        private PlaySpeed _Speed = PlaySpeed.X1;
        /// <summary>
        /// 目前播放速度
        /// </summary>
        public PlaySpeed Speed
        {
            get { return _Speed; }
            set { _Speed = value; }
        }


        /// <summary>
        /// 是否需要通知远端状态，很多状况下需要抑制，以免不必要的干扰。
        /// </summary>
        private bool _NotifySendData = true;
        /// <summary>
        /// 是否需要通知远端状态，很多状况下需要抑制，以免不必要的干扰。
        /// </summary>
        public bool NotifySendData
        {
            get { return _NotifySendData; }
            set { _NotifySendData = value; }
        }

        /// <summary>
        /// Only cleared here, by Release and ClearSendQueue, while holding _SendQueueLock.
        /// </summary>
        Queue<Package> _SendQueue = new Queue<Package>();
        /// <summary>
        /// 画面呈递/发送队列
        /// </summary>
        Byte[] _SendQueueLock = new Byte[1];
        /// <summary>
        /// Guards _AviRead while it is opened, closed, disposed or replaced, and during the frame
        /// walks.
        /// </summary>
        Byte[] _AviReadLock = new Byte[1];
        /// <summary>
        /// Copied into every packet and passed with each frame sent.
        /// </summary>
        string _MAC = "";
        public string MAC
        {
            get { return _MAC; }
            set { _MAC = value; }
        }

        Queue<TxStruct.PlayInfo> _PlayInfoQueue = new Queue<TxStruct.PlayInfo>();
        Byte[] _PlayInfoQueueLock = new Byte[1];

        /// <summary>
        /// Collecting list: each closed group is appended here first, and it becomes the sending
        /// list when a swap happens.
        /// </summary>
        List<List<Package>> _SecondSendBufferList = new List<List<Package>>();
        /// <summary>
        /// Sending list, drained elsewhere through SendBufferList; a swap only happens while it
        /// holds no groups, so groups already waiting are never overtaken.
        /// </summary>
        List<List<Package>> _FirstSendBufferList = new List<List<Package>>();
        /// <summary>
        /// Returns whichever list object the last swap left in the collecting slot, so a reference
        /// taken earlier may later be the sending list.
        /// </summary>
        public List<List<Package>> SenondSendBufferList
        {
            get { return _SecondSendBufferList; }
            set { _SecondSendBufferList = value; }
        }
        /// <summary>
        /// Returns the list the sender drains; the object behind it changes on each swap.
        /// </summary>
        public List<List<Package>> SendBufferList
        {
            get { return _FirstSendBufferList; }
            set { _FirstSendBufferList = value; }
        }

        #region Media
        /// <summary>
        /// Source of Cmd, through which frames and play responses are sent.
        /// </summary>
        private CNVRClient _client;
        /// <summary>
        /// Created by the constructor, closed, disposed and set to null by Release, and created
        /// again by SearchAndOpen if it is null.
        /// </summary>
        private CAviRead _AviRead;
        /// <summary>
        /// Set from the last SearchAndOpen result by each Proc_ method; ClearSendQueue sets it
        /// false so the next call searches again.
        /// </summary>
        private bool _IsFileOpen = false;
        public bool IsFileOpen
        {
            get { return _IsFileOpen; }
            set { _IsFileOpen = value; }
        }
        #endregion

        #endregion

        /// <summary>
        /// Lower bound of the play window, compared with frame UTCTime values; backward play stops
        /// once it reads a frame before it.
        /// </summary>
        int	_StartTime;
        public int StartTime
        {
            get { return _StartTime; }
            set { _StartTime = value; }
        }
        /// <summary>
        /// Upper bound of the play window; forward play stops and sends an end marker once
        /// _TimeIndex reaches it.
        /// </summary>
        int _EndTime;
        public int EndTime
        {
            get { return _EndTime; }
            set { _EndTime = value; }
        }
        public int ExportEndTime
        {
            set { _ExportEndTime = value; }
        }
        int _ExportEndTime;

        /// <summary>
        /// The seek time right after SearchAndOpen (possibly moved by TimeToFrameIndex), then the
        /// UTCTime of the frames read; the walks test it against _StartTime and _EndTime.
        /// </summary>
        int _TimeIndex;
        /// <summary>
        /// 目前时间是否已超出播放时间范围
        /// </summary>
        public bool OutOfTimeRange
        {
            // Both bounds count as outside: with StartTime 100 and EndTime 200, times 100 and 200
            // give true and 150 gives false.
            get { return _TimeIndex >= _EndTime || _TimeIndex <= _StartTime; }
        }
        /// <summary>
        /// Command in progress; each walk loops only while this still equals its own action code,
        /// and forward and backward play set it to Play_Stop when they reach the end of the window.
        /// </summary>
        CTxTcp.PlayActionCode _PlayAction;
        public CTxTcp.PlayActionCode PlayAction
        {
            get { return _PlayAction; }
            set { _PlayAction = value; }
        }

        /// <summary>
        /// Filled by CNVRDB.FindFile; its StartTime and EndTime are used as seek times to reach the
        /// previous or next file.
        /// </summary>
        private TxStruct.DBFileInfo _fiCurr = default(TxStruct.DBFileInfo);
        /// <summary>
        /// The reader is created at once but no file is opened until a Proc_ method calls
        /// SearchAndOpen.
        /// </summary>
        public CNVRClientRead(CNVRClient client)
        {
            _client = client;
            _AviRead = new CAviRead();
        }
        /// <summary>
        /// Empties the queue, then closes and disposes the file reader and drops it, each under its
        /// own lock.
        /// </summary>
        private void Release()
        {
            lock (_SendQueueLock)
            {
                _SendQueue.Clear();
            }
            
            // Setting _AviRead to null makes the next SearchAndOpen create a new reader.
            lock (_AviReadLock)
            {
                if (_AviRead != null)
                {
                    _AviRead.Close();
                    _AviRead.Dispose();
                    _AviRead = null;
                }
            }

        }
        #region IDisposable 成员
        /// <summary>
        /// Releases at once and skips the finalizer, which would only set the disposed flag.
        /// </summary>
        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }
        /// <summary>
        /// Release runs only on the explicit Dispose path; a second call does nothing because
        /// _disposed is already true.
        /// </summary>
        private void Dispose(bool disposing)
        {
            if (!_disposed)
            {
                if (disposing)
                {
                    Release();
                }
                _disposed = true;
            }

        }

        /// <summary>
        /// Passes false, so the finalizer neither clears queues nor touches the reader.
        /// </summary>
        ~CNVRClientRead()
        {
            Dispose(false);
        }
        #endregion

        private bool _disposed = false;
        #region Private field
        /// <summary>
        /// 命令流水号
        /// </summary>
        private int _ActionSN;
        /// <summary>
        /// Copied into every frame packet and into the backward stop notice, tagging them with the
        /// command that produced them.
        /// </summary>
        public int ActionSN
        {
            get { return _ActionSN; }
            set { _ActionSN = value; }
        }

        #endregion

        /// <summary>
        /// Decides whether a video frame belongs to the selected streams, using its PackType and
        /// its NumStream.
        /// </summary>
        private bool IsValidVideoStream(int PackType, int NumStream)
        {
            bool result = false;
            // With a single stream in the file, PackType 1 or 2 passes whatever _StreamType is.
            if (NumStream == 1)
            {
                if (PackType == 1 || PackType == 2)
                    result = true;
            }
            else
            {
                // With more streams, PackType 1 passes for Stream_B, BA and BS, and PackType 2 for
                // Stream_BS, S and SA; e.g. NumStream 2, PackType 2 and Stream_BA give false. Any
                // other PackType gives false.
                if (PackType == 1)
                {
                    if (_StreamType == PlayStreamType.Stream_B || _StreamType == PlayStreamType.Stream_BA || _StreamType == PlayStreamType.Stream_BS)
                        result = true;
                }
                else if (PackType == 2)
                {
                    if (_StreamType == PlayStreamType.Stream_BS || _StreamType == PlayStreamType.Stream_S || _StreamType == PlayStreamType.Stream_SA)
                        result = true;
                }
            }
            return result;
        }

        /// <summary>
        /// Audio passes only when _StreamType is Stream_SA or Stream_BA.
        /// </summary>
        private bool IsValidAudioStream()
        {
            bool result = false;
            if (_StreamType == PlayStreamType.Stream_SA || _StreamType == PlayStreamType.Stream_BA)
                result = true;
            return result;
        }

        #region Search File
        /// <summary>
        /// 寻找档案与开启影视档.
        /// </summary>
        /// <param name="sm"></param>
        /// <param name="seektime"></param>
        /// <returns></returns>
        private CNVRClientRead.SearchResult SearchAndOpen(PlaySeekMode sm, int seektime)
        {
            // Starts as OK and becomes NoData when no file or frame matches the time, or Fault
            // when the file cannot be opened.
            CNVRClientRead.SearchResult result = CNVRClientRead.SearchResult.OK;
            bool reopen = false;
            // Backward seeks ask CNVRDB for a file in the earlier direction; both other seek modes
            // search in the later direction.
            bool backdirect = (sm == PlaySeekMode.Backward) ? true : false;
            // A return of 0 means a file was found and _fiCurr filled; any other value skips
            // opening and gives NoData.
            if (CNVRDB.FindFile(_RecNo, seektime, backdirect, ref _fiCurr) == 0)
            {
                lock (_AviReadLock)
                {
                    if (_AviRead == null)
                    {
                        _AviRead = new CAviRead();
                    }

                    // A reader already open on the same file is reused without reopening; one open
                    // on another file is closed first.
                    if (_AviRead.IsOpen())//已开，检查是否正确。
                    {
                        if (_AviRead.FileName != _fiCurr.FullFileName)
                        {
                            reopen = true;
                            _AviRead.Close();
                        }
                    }
                    else
                    {
                        reopen = true;
                    }

                    if (result == CNVRClientRead.SearchResult.OK)
                    {

                        if (reopen)
                        {
                            // A file that the database lists but that is absent on disk, or that
                            // fails to open, gives Fault and is only logged.
                            if (File.Exists(_fiCurr.FullFileName))
                            {
                                if (!_AviRead.OpenFile(_fiCurr.FullFileName))
                                {
                                    CLog.WriteLine(CLog.LogType.Execption, "Func = SearchAndOpen , Open File Fault! RecNo={0} File={1}", _RecNo, _fiCurr.FileName);
                                    result = CNVRClientRead.SearchResult.Fault;
                                }
                            }
                            else
                            {
                                CLog.WriteLine(CLog.LogType.Execption, "Func = SearchAndOpen , File not exist! RecNo={0} File={1}", _RecNo, _fiCurr.FileName);

                                result = CNVRClientRead.SearchResult.Fault;
                            }
                        }

                        if (result == CNVRClientRead.SearchResult.OK)
                        {
                            // Every successful open or reuse resets the cursors and sets
                            // _TimeIndex to the requested time before the frame lookup.
                            _FrameIndex = new IndexInfo(0, 0, 0, 0);
                            _TimeIndex = seektime;
                            // Last is the highest frame index, e.g. 300 frames give Last 299.
                            _FrameIndex.Last = _AviRead.AVIStreamLength - 1;
                            // TimeToFrameIndex sets Curr for the time and may move _TimeIndex; a
                            // non-zero return gives NoData.
                            if (_AviRead.TimeToFrameIndex(sm, ref _TimeIndex, ref _FrameIndex.Curr) != 0)//档案已追过头或追不到，需要较差档案
                                result = CNVRClientRead.SearchResult.NoData;

                        }
                    }
                }
            }
            else
            {
                result = CNVRClientRead.SearchResult.NoData;
            }

            // Only NoData notifies the player; Fault is logged and returned without a response.
            if (result == CNVRClientRead.SearchResult.NoData)
            {
                SendPlayResponse(PlayResponseCode.NoData);
            }

            return result;
        }
        #endregion

        #region Proc_SyncPlaySeekFrame
        /// <summary>
        /// 搜寻背景咭
        /// </summary>
        /// <param name="SeekTime"></param>
        /// <param name="StreamType"></param>
        /// <param name="sm"></param>
        /// <param name="refIndex"></param>
        public void Proc_SyncPlaySeekFrame(int SeekTime, PlayStreamType StreamType, PlaySeekMode sm, int refIndex)
        {
            // Set when a backward search had to step into an earlier file, so the file after it is
            // opened again at the end.
            bool nextfile = false;
            // Frames are gathered newest first while walking back to the key frame, and the stack
            // reverses them into display order.
            Stack<Package> subpack = new Stack<Package>();
            Package p = null;
            FrameTail tail = new FrameTail();
            Byte[] buf = null;
            Int32 rc = (-1);
            // Any group waiting in the sending list is dropped, so after this call it holds at
            // most the one background group.
            _FirstSendBufferList.Clear();
            List<Package> l = new List<Package>();
            // The file is searched only when none is open; an open file keeps its cursors and
            // refIndex picks the frame.
            if (!_IsFileOpen)
            {
                _IsFileOpen = (SearchAndOpen(sm, SeekTime) == CNVRClientRead.SearchResult.OK);
            }
            // Steps one frame away from refIndex before reading: toward higher indexes for
            // Backward, toward lower ones otherwise.
            if (sm == PlaySeekMode.Backward)
                refIndex++;
            else
                refIndex--;

            bool search = false;
            do
            {
                if (_IsFileOpen)
                {
                    // Below 0 the read falls back to the file's last frame; above Last the next
                    // file is opened and read from frame 0.
                    if (refIndex < 0)
                    {
                        _FrameIndex.Curr = _FrameIndex.Last;
                    }
                    else if (refIndex > _FrameIndex.Last)
                    {
                        // The next file is found by seeking forward from the current file's end
                        // time.
                        _IsFileOpen = (SearchAndOpen(PlaySeekMode.Farward, _fiCurr.EndTime) == CNVRClientRead.SearchResult.OK);
                        if (_IsFileOpen)
                            _FrameIndex.Curr = 0;
                    }
                    else
                    {
                        _FrameIndex.Curr = refIndex;
                    }
                }

                if (_AviRead != null)
                    rc = _AviRead.GetFrame(_FrameIndex.Curr, ref tail, ref buf);
                if (rc != -1)
                {
                    // A frame from an unselected stream moves refIndex one more step in the same
                    // direction and the read is retried; a valid frame or a failed read ends the
                    // loop.
                    if (!IsValidVideoStream(tail.PackType, tail.NumStream))
                    {
                        if (sm == PlaySeekMode.Backward)
                            refIndex++;
                        else
                            refIndex--;
                        //瑕疵帧
                    }
                    else
                        search = true;
                }



            } while (!search && rc != -1 && _IsFileOpen);



            // Walks back from the chosen frame to the key frame that starts its group.
            if (_IsFileOpen)
            {
                lock (_AviReadLock)
                {
                    // Ends when the key frame is found, the index leaves the file, the earlier
                    // file cannot be opened, or _PlayAction is no longer Play_Sync_SeekFrame.
                    while ((_FrameIndex.Curr >= 0 && _FrameIndex.Curr <= _FrameIndex.Last) && _PlayAction == CTxTcp.PlayActionCode.Play_Sync_SeekFrame)
                    {

                        if (_AviRead != null)
                            rc = _AviRead.GetFrame(_FrameIndex.Curr, ref tail, ref buf);
                        if (rc != -1 && IsValidVideoStream(tail.PackType, tail.NumStream))//忽略瑕疵帧
                        {
                            p = new Package();
                            p.type = PackageType.Video;
                            p.mac = _MAC;
                            p.ShowNo = _ShowNo;
                            p.RecNo = _RecNo;
                            p.buf = buf;
                            p.Tail = tail;
                            p.FrameIndex = _FrameIndex.Curr;
                            p.mode = _PlayAction;
                            p.ActionSN = _ActionSN;
                            p.Flag = PackageFlag.None;
                            p.Reverse = false;
                            _TimeIndex = tail.UTCTime;
                            // The chosen frame is pushed first, so it ends up last in the list;
                            // e.g. chosen frame 49 with key frame 47 gives the list 47, 48, 49.
                            subpack.Push(p);
                            // Only a key frame hands the gathered frames to the list; if the walk
                            // ends without one, the stack is dropped and nothing is queued.
                            if (tail.IsKeyFrame == 1)//找到此 GOP 第一个.全部推到 List 内
                            {
                                while (subpack.Count > 0)
                                    l.Add(subpack.Pop());
                                break;
                            }
                        }
                        // Passing frame 0 opens the file before the current one, by seeking
                        // backward from this file's start time, and continues at its last frame.
                        if (--_FrameIndex.Curr < 0)
                        {
                            _IsFileOpen = (SearchAndOpen(PlaySeekMode.Backward, _fiCurr.StartTime) == CNVRClientRead.SearchResult.OK);
                            if (!_IsFileOpen)
                                break;
                            _FrameIndex.Curr = _FrameIndex.Last;
                            // Only a Backward search records the file change; a forward search
                            // stays in the earlier file.
                            if (sm == PlaySeekMode.Backward)
                                nextfile = true;
                        }
                    }
                }
                // The last packet is the frame chosen from refIndex, so it carries the background
                // flag while the frames before it only rebuild the image.
                if (l.Count > 0)
                {
                    l[l.Count - 1].Flag = PackageFlag.ShowBackgroundImage;
                    _FirstSendBufferList.Add(l);
                }
                // Reopening by this file's end time also resets _FrameIndex and _TimeIndex to
                // where SearchAndOpen places them.
                if (nextfile)
                {
                    _IsFileOpen = (SearchAndOpen(PlaySeekMode.Farward, _fiCurr.EndTime) == CNVRClientRead.SearchResult.OK);
                }
            }

        }
        #endregion

        #region Proc_SyncPlaySeek
        /// <summary>
        /// Seek 到某个时间 (第一次Seek,与 Play 时不同)
        /// </summary>
        /// <param name="SeekTime"></param>
        /// <param name="StreamType"></param>
        /// <param name="sm"></param>
        /// <returns></returns>
        public void Proc_SyncPlaySeek(int SeekTime, PlayStreamType StreamType, PlaySeekMode sm)//检查该 GOP 是否需要追加到队列中.
        {
            Package p = null;

            // Unlike the other walks, the file is always searched again here, whatever _IsFileOpen
            // says.
            _IsFileOpen = (SearchAndOpen(sm, SeekTime) == CNVRClientRead.SearchResult.OK);
            // The sending list is emptied without _SendQueueLock, so only this seek's group
            // remains in it.
            _FirstSendBufferList.Clear();

            List<Package> l = new List<Package>();
            if (_IsFileOpen)
            {

                FrameTail tail = new FrameTail();
                Byte[] buf = null;
                Int32 rc = (-1);
                lock (_AviReadLock)
                {
                    // Starting at the key frame at or before the seek position lets the list
                    // rebuild a full image; e.g. key frame at 100, SeekTime 105: frames 100 to 105
                    // are kept and 106 ends the walk.
                    int targetindex = -1;
                    //先向前追到有 I Frame 的 位置
                    if (_AviRead != null)
                        targetindex = _AviRead.GetPrevKeyFrame(_FrameIndex.Curr);

                    // -1 from GetPrevKeyFrame leaves Curr where SearchAndOpen put it.
                    if (targetindex != -1)
                        _FrameIndex.Curr = targetindex;


                    // Walks forward through the current file only; it does not move to the next
                    // file, and it ends when _PlayAction stops being Play_Sync_Seek.
                    while ((_FrameIndex.Curr >= 0 && _FrameIndex.Curr <= _FrameIndex.Last) && _PlayAction == CTxTcp.PlayActionCode.Play_Sync_Seek)
                    {


                        if (_AviRead != null)
                            rc = _AviRead.GetFrame(_FrameIndex.Curr, ref tail, ref buf);
                        if (rc != -1)
                        {
                            // Frames of unselected streams are stepped over without being
                            // considered for the list.
                            if (!IsValidVideoStream(tail.PackType, tail.NumStream))
                            {
                                _FrameIndex.Curr++;
                                continue;
                            }


                            p = new Package();
                            p.type = PackageType.Video;
                            p.mac = _MAC;
                            p.ShowNo = _ShowNo;
                            p.RecNo = _RecNo;
                            p.buf = buf;
                            p.Tail = tail;
                            p.FrameIndex = _FrameIndex.Curr;
                            p.mode = _PlayAction;
                            p.ActionSN = _ActionSN;
                            p.Flag = PackageFlag.None;
                            p.Reverse = false;
                            _TimeIndex = tail.UTCTime;
                            // Each key frame up to SeekTime restarts the list, so it ends up
                            // holding only the last GOP up to SeekTime. Non-key frames met before
                            // any key frame are dropped.
                            if (tail.IsKeyFrame == 1 && (l.Count == 0 || p.Tail.UTCTime <= SeekTime))
                            {
                                l.Clear();
                                _TimeIndex = tail.UTCTime;
                                l.Add(p);
                            }
                            else if (l.Count > 0 && p.Tail.UTCTime <= SeekTime)
                            {
                                _TimeIndex = tail.UTCTime;
                                l.Add(p);
                            }
                            // The first frame later than SeekTime ends the walk. It is added only
                            // as a key frame when nothing came before it.
                            if (p.Tail.UTCTime > SeekTime)
                            {
                                p.Flag = PackageFlag.ShowBackgroundImage;
                                break;
                            }
                        }

                        _FrameIndex.Curr++;

                    }
                }
                // The last kept frame, the newest one at or before SeekTime, is marked as the
                // background image.
                if (l.Count > 0)
                {
                    l[l.Count - 1].Flag = PackageFlag.ShowBackgroundImage;
                    _FirstSendBufferList.Add(l);
                }
            }

        }
        #endregion


        #region Proc_SyncPlayForward
        /// <summary>
        /// 同步播放
        /// </summary>
        /// <param name="seektime"></param>
        /// <param name="serach"></param>
        public void Proc_SyncPlayForward(int seektime, bool serach, bool iframe_only)
        {
            // Once play has stopped at the end, later calls read and send nothing.
            if (_PlayAction == CTxTcp.PlayActionCode.Play_Stop)
                return;
            // Stays true only while the walk may move on to the next file; a held-back group, the
            // end of the window or a failed open clears it.
            bool search_again = true;
            // The caller's search flag forces a new seek; otherwise reading continues from the
            // cursors left by the previous call.
            if (!_IsFileOpen || serach)
            {
                _IsFileOpen = (SearchAndOpen(PlaySeekMode.Farward, seektime) == CNVRClientRead.SearchResult.OK);
            }
            List<Package> l = new List<Package>();
            if (_IsFileOpen)
            {
                int rc = (-1);
                lock (_AviReadLock)
                {
                    // Runs until the file's last frame is passed, _TimeIndex goes past _EndTime,
                    // or _PlayAction is neither Play_Sync_Forward nor Play_Sync_Export.
                    while ((_FrameIndex.Curr <= _FrameIndex.Last) && (_TimeIndex <= _EndTime && (_PlayAction == CTxTcp.PlayActionCode.Play_Sync_Forward || _PlayAction == CTxTcp.PlayActionCode.Play_Sync_Export)))
                    {
                        if (_AviRead == null)
                        {
                            _IsFileOpen = false;
                            return;
                        }
                        FrameTail tail = new FrameTail();
                        Byte[] buf = null;

                        rc = _AviRead.GetFrame(_FrameIndex.Curr, ref tail, ref buf);
                        if (rc != -1)
                        {
                            // PackType is read as a frame type: MasterStrm and SlaveStrm are
                            // video, Audio is audio, and any other type is skipped.
                            CNVRRecChannel.enumFrameType m_Frame = (CNVRRecChannel.enumFrameType)tail.PackType;
                            if (m_Frame == CNVRRecChannel.enumFrameType.MasterStrm || m_Frame == CNVRRecChannel.enumFrameType.SlaveStrm)
                            {
                                // With iframe_only set, non-key video frames are skipped; audio is
                                // not filtered by this flag.
                                if (!(iframe_only && tail.IsKeyFrame != 1))
                                {
                                    if (IsValidVideoStream(tail.PackType, tail.NumStream))
                                    {
                                        Package p = new Package();
                                        p.type = PackageType.Video;
                                        p.mac = _MAC;
                                        p.ShowNo = _ShowNo;
                                        p.RecNo = _RecNo;
                                        p.buf = buf;
                                        p.Tail = tail;
                                        p.FrameIndex = _FrameIndex.Curr;
                                        p.mode = _PlayAction;
                                        p.ActionSN = _ActionSN;
                                        p.Flag = PackageFlag.Show;
                                        p.Reverse = false;
                                        // A frame whose UTCTime differs from the group's first
                                        // packet closes the group before the new frame is
                                        // considered.
                                        if ((l.Count > 0) && l[0].Tail.UTCTime != p.Tail.UTCTime)
                                        {
                                            int count = 0;
                                            for (int i = 0; i < l.Count; i++)
                                            {
                                                if (l[i].type == PackageType.Video)
                                                    count++;
                                            }
                                            if (count > 0)
                                            {
                                                // E.g. 4 video packets get SecTicker 0, 250, 500 and
                                                // 750; 3 get 0, 333 and 666.
                                                int increment = 1000 / count;
                                                int index = 0;
                                                for (int i = 0; i < l.Count; i++)
                                                {
                                                    if (l[i].type == PackageType.Video)
                                                    {
                                                        l[i].SecTicker = index;
                                                        index += increment;

                                                    }
                                                }
                                            }

                                            // The closed group goes to the collecting list, and
                                            // the lists swap if the sending list is empty.
                                            lock (_SendQueueLock)
                                            {
                                                _SecondSendBufferList.Add(l);
                                                if (_FirstSendBufferList.Count == 0)
                                                {
                                                    List<List<Package>> tl = _SecondSendBufferList;
                                                    _SecondSendBufferList = _FirstSendBufferList;
                                                    _FirstSendBufferList = tl;
                                                }
                                                else
                                                {
                                                    // When the sending list still holds groups, the walk
                                                    // stops with Curr on this frame, so the next call
                                                    // reads it again and starts a new group with it; a
                                                    // call thus leaves at most one group in each list.
                                                    search_again = false;
                                                    break;//有瑕疵.下次继续
                                                }
                                            }

                                            l = new List<Package>();
                                        }

                                        // Frames before seektime, read because playing starts at a
                                        // key frame, are dropped; _TimeIndex follows only kept
                                        // video frames.
                                        if (p.Tail.UTCTime >= seektime)
                                        {
                                            l.Add(p);
                                            _TimeIndex = tail.UTCTime;
                                        }
                                    }
                                }
                            }
                            else if (m_Frame == CNVRRecChannel.enumFrameType.Audio && !CGlobal.ConfigMachine.DisableAudioIn)
                            {
                                // Audio packets join the same groups as video and close groups in
                                // the same way, but do not count toward the SecTicker spread.
                                if (IsValidAudioStream())
                                {
                                    Package p = new Package();
                                    p.type = PackageType.Audio;
                                    p.mac = _MAC;
                                    p.ShowNo = _ShowNo;
                                    p.RecNo = _RecNo;
                                    p.buf = buf;
                                    p.Tail = tail;
                                    p.FrameIndex = _FrameIndex.Curr;
                                    p.mode = _PlayAction;
                                    p.ActionSN = _ActionSN;
                                    p.Flag = PackageFlag.Show;
                                    p.Reverse = false;
                                    // Same group closing as for video: spread SecTicker, queue the
                                    // group, swap or stop and retry this frame on the next call.
                                    if ((l.Count > 0) && l[0].Tail.UTCTime != p.Tail.UTCTime)
                                    {
                                        int count = 0;
                                        for (int i = 0; i < l.Count; i++)
                                        {
                                            if (l[i].type == PackageType.Video)
                                                count++;
                                        }
                                        if (count > 0)
                                        {
                                            int increment = 1000 / count;
                                            int index = 0;
                                            for (int i = 0; i < l.Count; i++)
                                            {
                                                if (l[i].type == PackageType.Video)
                                                {
                                                    l[i].SecTicker = index;
                                                    index += increment;
                                                }
                                            }
                                        }
                                        lock (_SendQueueLock)
                                        {
                                            _SecondSendBufferList.Add(l);
                                            if (_FirstSendBufferList.Count == 0)
                                            {
                                                List<List<Package>> tl = _SecondSendBufferList;
                                                _SecondSendBufferList = _FirstSendBufferList;
                                                _FirstSendBufferList = tl;
                                            }
                                            else
                                            {
                                                search_again = false;
                                                break;//有瑕疵.下次继续
                                            }
                                        }

                                        l = new List<Package>();
                                    }
                                    if (p.Tail.UTCTime >= seektime)
                                    {
                                        l.Add(p);
                                    }
                                }
                                // _TimeIndex follows every audio frame read, including ones not
                                // queued.
                                _TimeIndex = tail.UTCTime;
                            }
                        }
                        _FrameIndex.Curr++;
                    }
                }
                // The end marker is a Video packet with a one-byte buffer and time _EndTime; it
                // tells the player export or playing is over.
                if (_TimeIndex >= _EndTime)//超出 End Time, 送一个 End Flag
                {
                    Package p = new Package();
                    p.type = PackageType.Video;
                    p.mac = _MAC;
                    p.FrameIndex = _EndTime;
                    p.buf = new byte[1];
                    p.ShowNo = _ShowNo;
                    p.RecNo = _RecNo;
                    p.Tail.UTCTime = _EndTime;
                    if (_PlayAction == CTxTcp.PlayActionCode.Play_Sync_Export)
                        p.Flag = PackageFlag.AviExportOutOfRange;
                    else
                        p.Flag = PackageFlag.OutOfRange;
                    // The marker joins the group still being built, and both go to the collecting
                    // list without a swap.
                    l.Add(p);
                    _SecondSendBufferList.Add(l);
                    // Play_Stop makes later calls return at once until a new command sets
                    // _PlayAction.
                    _PlayAction = CTxTcp.PlayActionCode.Play_Stop;
                    search_again = false;
                }


                if (search_again)
                {
                    // Only a walk that ran off its file moves on; one ended by a new command stays
                    // where it is.
                    if (_FrameIndex.Curr >= _FrameIndex.Last)
                    {
                        _IsFileOpen = (SearchAndOpen(PlaySeekMode.Farward, _fiCurr.EndTime) == CNVRClientRead.SearchResult.OK);
                        if (_IsFileOpen)
                            _FrameIndex.Curr = 0;
                        else
                            search_again = false;
                    }
                }

            }
            else
            {
                // No file could be opened for seektime, so the end marker is queued and swapped in
                // at once and play stops.
                Package p = new Package();
                p.type = PackageType.Video;
                p.mac = _MAC;
                p.FrameIndex = _EndTime;
                p.buf = new byte[1];
                p.ShowNo = _ShowNo;
                p.RecNo = _RecNo;
                p.Tail.UTCTime = _EndTime;
                if (_PlayAction == CTxTcp.PlayActionCode.Play_Sync_Export)
                    p.Flag = PackageFlag.AviExportOutOfRange;
                else
                    p.Flag = PackageFlag.OutOfRange;
                l.Add(p);
                _SecondSendBufferList.Add(l);
                SwapSendBuffer();
                _PlayAction = CTxTcp.PlayActionCode.Play_Stop;
                search_again = false;


            }
        }
        #endregion

        /// <summary>
        /// 加入回应呈递码动作封包到队列中
        /// </summary>
        /// <param name="flag"></param>
        private void AddResponseCodePackage(PackageFlag flag)
        {
            // Builds a one-packet group carrying only a flag and appends it to the collecting
            // list, outside _SendQueueLock.
            List<Package> l = new List<Package>();
            Package p = new Package();
            p.type = PackageType.ResponseCode;
            p.mac = _MAC;
            p.FrameIndex = _EndTime;
            p.buf = new byte[1];
            p.ShowNo = _ShowNo;
            p.RecNo = _RecNo;
            p.Flag = flag;
            l.Add(p);
            _SecondSendBufferList.Add(l);
        }

        /// <summary>
        /// Swaps only when the sending list is empty; e.g. with 2 groups still waiting, nothing
        /// changes and new groups keep collecting.
        /// </summary>
        public void SwapSendBuffer()
        {
            lock (_SendQueueLock)
            {
                // Swapping whole list objects hands all collected groups over at once without
                // copying them.
                if (_FirstSendBufferList.Count == 0)
                {
                    List<List<Package>> tl = _SecondSendBufferList;
                    _SecondSendBufferList = _FirstSendBufferList;
                    _FirstSendBufferList = tl;
                }
            }
        }


        /// <summary>
        /// Moves every collected group to the end of the sending list in order, whether or not that
        /// list is empty.
        /// </summary>
        public void AppendSendBuffer()
        {
            try
            {
                List<Package> l;
                lock (_SendQueueLock)
                {
                    // Always takes index 0, so groups keep their order and the collecting list
                    // ends up empty.
                    while (_SecondSendBufferList.Count > 0)
                    {
                        l = _SecondSendBufferList[0];
                        // Null entries are removed without being moved.
                        if (l != null)
                        {
                            _FirstSendBufferList.Add(_SecondSendBufferList[0]);
                        }
                        _SecondSendBufferList.RemoveAt(0);
                    }
                }
            }
            catch (Exception ex)
            {
                // Exceptions are logged and swallowed, so a failure leaves the remaining groups in
                // the collecting list.
                CLog.WriteLine(CLog.LogType.Execption, "CNVRListerner::AppendSendBuffer {0}", ex.Message);
            }
        }

        #region Proc_SyncPlayBackward
        /// <summary>
        /// 同步倒放
        /// </summary>
        /// <param name="seektime"></param>
        /// <param name="serach"></param>
        public void Proc_SyncPlayBackward(int seektime, bool serach, bool iframe_only)
        {
            // Once play has stopped at the start, later calls read and send nothing.
            if (_PlayAction == CTxTcp.PlayActionCode.Play_Stop)
                return;
            CAdvanceTimer advTimer = new CAdvanceTimer();
            advTimer.Start();
            bool search_again = true;
            if (!_IsFileOpen || serach)
            {
                // The file holding the frames before seektime, read from the key frame after the
                // one found (or its last frame), so no frame before seektime is passed over.
                _IsFileOpen = (SearchAndOpen(PlaySeekMode.Backward, seektime) == CNVRClientRead.SearchResult.OK);
                lock (_AviReadLock)
                {
                    if (_IsFileOpen && _AviRead != null)
                    {
                        _TimeIndex = seektime;
                        // Moving to the key frame after the found position lets the reverse walk
                        // start at the end of a complete group; if none follows, it starts at the
                        // file's last frame.
                        if ((_FrameIndex.Curr = _AviRead.GetNextKeyFrame(_FrameIndex.Curr)) < 0)
                            _FrameIndex.Curr = _FrameIndex.Last;
                    }
                }
            }
            List<Package> l = new List<Package>();
            if (_IsFileOpen)
            {
                int rc = (-1);
                lock (_AviReadLock)
                {
                    // Backward play stops once a frame before _StartTime is read or another
                    // command arrives.
                    while ((_AviRead != null) && (_FrameIndex.Curr >= 0 && _TimeIndex >= _StartTime && _PlayAction == CTxTcp.PlayActionCode.Play_Sync_Backward))
                    {
                        FrameTail tail = new FrameTail();
                        Byte[] buf = null;

                        rc = _AviRead.GetFrame(_FrameIndex.Curr, ref tail, ref buf);
                        if (rc != -1)
                        {
                            if (!iframe_only || tail.IsKeyFrame == 1)//暂停状态下只送出关键帧
                            {
                                // Only video is queued in backward play; audio frames are read and
                                // skipped.
                                CNVRRecChannel.enumFrameType m_Frame = (CNVRRecChannel.enumFrameType)tail.PackType;
                                if (m_Frame == CNVRRecChannel.enumFrameType.MasterStrm || m_Frame == CNVRRecChannel.enumFrameType.SlaveStrm)
                                {
                                    if (IsValidVideoStream(tail.PackType, tail.NumStream))
                                    {
                                        Package p = new Package();
                                        p.type = PackageType.Video;
                                        p.mac = _MAC;
                                        p.ShowNo = _ShowNo;
                                        p.RecNo = _RecNo;
                                        p.buf = buf;
                                        p.Tail = tail;
                                        p.FrameIndex = _FrameIndex.Curr;
                                        p.mode = _PlayAction;
                                        p.ActionSN = _ActionSN;
                                        p.Flag = PackageFlag.Show;
                                        p.Reverse = false;
                                        // Groups close on a change of UTCTime exactly as in
                                        // forward play, with the same hold-back when the sending
                                        // list is not empty.
                                        if ((l.Count > 0) && l[0].Tail.UTCTime != p.Tail.UTCTime)
                                        {
                                            int count = 0;
                                            for (int i = 0; i < l.Count; i++)
                                            {
                                                if (l[i].type == PackageType.Video)
                                                    count++;
                                            }
                                            if (count > 0)
                                            {
                                                int increment = 1000 / count;
                                                int index = 0;
                                                for (int i = 0; i < l.Count; i++)
                                                {
                                                    if (l[i].type == PackageType.Video)
                                                    {
                                                        l[i].SecTicker = index;
                                                        index += increment;

                                                    }
                                                }
                                            }

                                            lock (_SendQueueLock)
                                            {
                                                _SecondSendBufferList.Add(l);
                                                if (_FirstSendBufferList.Count == 0)
                                                {
                                                    List<List<Package>> tl = _SecondSendBufferList;
                                                    _SecondSendBufferList = _FirstSendBufferList;
                                                    _FirstSendBufferList = tl;
                                                }
                                                else
                                                {
                                                    search_again = false;
                                                    break;//有瑕疵.下次继续
                                                }
                                            }

                                            l = new List<Package>();
                                        }
                                        // Reading runs from high index to low, so a group holds
                                        // one second's frames newest first. SecTicker offsets are
                                        // assigned in that order. Only frames from _StartTime
                                        // up to before seektime are queued.
                                        if (p.Tail.UTCTime < seektime && p.Tail.UTCTime >= _StartTime)//倒推由后往前送
                                        {
                                            l.Add(p);
                                        }
                                        // _TimeIndex follows every valid video frame read,
                                        // including ones after seektime that are not queued, so
                                        // the loop test sees the real read position.
                                        _TimeIndex = tail.UTCTime;
                                    }
                                }
                            }

                        }
                        // Decrementing after the read; the loop test and the file change below
                        // handle reaching -1.
                        _FrameIndex.Curr--;
                    }
                }
                // The stop notice is a ResponseCode packet added straight to the first list after
                // the last group, without the double-buffer check.
                if (search_again && _TimeIndex <= _StartTime)
                {
                    Package p = new Package();
                    p.type = PackageType.ResponseCode;
                    p.mac = _MAC;
                    p.FrameIndex = _EndTime;
                    p.buf = new byte[1];
                    p.ShowNo = _ShowNo;
                    p.RecNo = _RecNo;
                    p.ActionSN = _ActionSN;
                    p.Flag = PackageFlag.OutOfRange;
                    p.ResponseCode = PlayResponseCode.OutOfRange;
                    p.Tail.UTCTime = _StartTime;
                    if (l.Count > 0)
                        _FirstSendBufferList.Add(l);
                    _FirstSendBufferList.Add(new List<Package> { p });
                    _PlayAction = CTxTcp.PlayActionCode.Play_Stop;
                    search_again = false;
                }
                // Running off the start of the file opens the previous one, by seeking backward
                // from this file's start time, and continues from its last frame.
                if ((search_again) && (_FrameIndex.Curr < 0))
                {
                    _IsFileOpen = (SearchAndOpen(PlaySeekMode.Backward, _fiCurr.StartTime) == CNVRClientRead.SearchResult.OK);
                    if (_IsFileOpen)
                        _FrameIndex.Curr = _FrameIndex.Last;
                    else
                        search_again = false;
                }
            }
            else
            {
                // No file could be opened, so an OutOfRange video marker is queued and swapped in
                // at once, and play stops.
                Package p = new Package();
                p.type = PackageType.Video;
                p.mac = _MAC;
                p.FrameIndex = _EndTime;
                p.buf = new byte[1];
                p.ShowNo = _ShowNo;
                p.RecNo = _RecNo;
                p.Tail.UTCTime = _EndTime;
                p.Flag = PackageFlag.OutOfRange;
                // The tail time ends as _StartTime, the later of its two assignments.
                p.Tail.UTCTime = _StartTime;
                l.Add(p);
                _SecondSendBufferList.Add(l);
                SwapSendBuffer();
                _PlayAction = CTxTcp.PlayActionCode.Play_Stop;
                search_again = false;
            }
        }


        #endregion

        /// <summary>
        /// 送出一笔视讯封包到播放端
        /// </summary>
        /// <param name="p"></param>
        private void SendFrame(Package p)
        {
            // Each packet type has its own call: frames go out as video or audio frames, and
            // ResponseCode packets go out as a play response.
            switch (p.type)
            {
                case CNVRClientRead.PackageType.Video:
                    // Video sends the packet's own mode and SecTicker, with channel numbers and
                    // MAC taken from the reader's fields.
                    _client.Cmd.NVR_ResponseVideoFrame2(_ShowNo, _RecNo, p.mode, _MAC, p.Tail.IsKeyFrame, p.FrameIndex, p.Tail.UTCTime, p.buf, p.Flag, p.ActionSN, p.SecTicker, p.Reverse);
                    break;
                case CNVRClientRead.PackageType.Audio:
                    // Audio sends the reader's current _PlayAction instead of the packet's mode.
                    _client.Cmd.NVR_ResponseAudioFrame2(_ShowNo, _RecNo, _PlayAction, _MAC, p.FrameIndex, p.Tail.UTCTime, p.buf, p.Flag, p.ActionSN, p.SecTicker);
                    break;
                // Only the packet's ResponseCode is sent; its flag and time are not.
                case CNVRClientRead.PackageType.ResponseCode:
                    SendPlayResponse(p.ResponseCode);
                    break;
            }


        }



        /// <summary>
        /// 清掉呈递队列
        /// </summary>
        public void ClearSendQueue()
        {
            // Empties the queue and both buffer lists together under the lock, so no swap sees
            // half-cleared lists.
            lock (_SendQueueLock)
            {
                _SendQueue.Clear();
                _FirstSendBufferList.Clear();
                _SecondSendBufferList.Clear();
            }
            // Marking the file closed makes the next Proc_ call search and open again.
            this._IsFileOpen = false;
            lock (_AviReadLock)
            {
                // The reader is closed but kept, so SearchAndOpen can reopen a file with the same
                // object.
                if (_AviRead != null)
                    _AviRead.Close();
            }
            // The player is told the buffer was cleared after the local state is reset.
            SendPlayResponse(PlayResponseCode.ClearBuffer);
        }

        public void SendPlayResponse(PlayResponseCode code)
        {
            // Without a client or its Cmd, the response is skipped without error.
            if (_client != null && _client.Cmd != null)
                _client.Cmd.NVR_PlayResponse(_ShowNo, _RecNo, code);
        }
    }
}
