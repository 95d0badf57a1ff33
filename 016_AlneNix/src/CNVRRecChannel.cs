/*
 * Keeps one camera's recording channel. AddFrame takes incoming frames and, by schedule state, the
 * Recording flags of the sensor and motion alarms and the selected stream, either passes them on
 * through an I-frame gate or holds recent ones in a pre-alarm queue while idle. ProcFrame turns
 * each kept frame into a byte package through MakePackage: the frame payload, a marshalled
 * FrameTail, typed extension blocks and a closing length. Packages build up in a queue that
 * SendToAviWrite hands to CAviWriteMgr when MaxBufferSec elapses, when ForceWrite runs after
 * recording stops, or on Dispose. SetAlarm and CheckAlarms keep the Alarm structs that drive those
 * Recording flags, and UpdateRecFPSInfo turns frame counters into rates. The tail struct, its
 * pinned buffer and the package stream are shared by every MakePackage call, and each call
 * overwrites them.
 */
using System.Drawing;
using System.Text;
using System.Diagnostics;

using System.Runtime.InteropServices;
using System;
using System.Collections.Generic;
using static AlneNix.TxEnum;
using libIVSDataStruct;

namespace AlneNix {
    public class CNVRRecChannel {
        /// <summary>
        /// MakePackage stores RecordStrm frames as MasterStrm, so a packed tail never carries
        /// RecordStrm. Audio and None frames are left out of the in and out frame counters.
        /// </summary>
        public enum enumFrameType {
            None,
            MasterStrm,
            SlaveStrm,
            RecordStrm,
            Audio
        }

        public enum enumCodecMap {
            H264,
            JPEG
        }
        public enum enumAudioForamt {
            ADPCM,
            AAC,
            AMR
        }

        public enum RecChannelErrCode
        {
            OK = 0,
            Fault = 1,
            BufferFull = 2,
            DropFrame = 3
        }

        /// <summary>
        /// The Count fields count frames during the current UpdateRecFPSInfo window. In counts
        /// arrivals at AddFrame and Out counts frames packed by ProcFrame. The float fields hold
        /// the per-second rates from the last finished window.
        /// </summary>
        public struct RecFPSInfo {
            public float MasterIn;
            public int MasterInCount;
            public float MasterOut;
            public int MasterOutCount;
            public float SlaveIn;
            public int SlaveInCount;
            public float SlaveOut;
            public int SlaveOutCount;
            public float RecIn;
            public int RecInCount;
            public float RecOut;
            public int RecOutCount;
            /// <summary>
            /// AvgBytes is bytes per second over the last window. TotalBytes adds up the raw frame
            /// bytes received in the current window and is zeroed when the window closes.
            /// </summary>
            public long AvgBytes;
            public long TotalBytes;
        }

        /// <summary>
        /// Time serves two roles. The pre-alarm trim compares it with DateTime.Now, and MakePackage
        /// converts it to a UTC timestamp for the tail. ProcFrame drops a frame whose buf is null
        /// without counting it.
        /// </summary>
        public struct RecFrame {
            public enumFrameType type;
            public byte[] buf;
            public bool IFrame;
            public DateTime Time;

            public byte RecFPS;
            public byte FrameRate;
            public byte IpInterval;
            public bool Interlace;
            public int Width;
            public int Height;
            public int MotionRefWidth;
            public int MotionRefHeight;

            public RecVideoCodec VideoCodec;
            public bool VideoNeedFilter;

            public RecAudioCodec AudioCodec;
        }

        /// <summary>
        /// Packed frames waiting for the writer. SendToAviWrite hands this queue object itself to
        /// CAviWriteMgr and puts a fresh one in its place, so the channel never touches a queue
        /// that has been handed over.
        /// </summary>
        private Queue<FramePackage> _BufferFrameQueue = new Queue<FramePackage>();
        /// <summary>
        /// Filled only while nothing is recording. An alarm that starts recording drains it into
        /// ProcFrame, and schedule recording discards it.
        /// </summary>
        private Queue<RecFrame> _RecFrameQueue = new Queue<RecFrame>(); //目前讓他可以緩衝 PreAlarm 秒
        private TxStruct.RecordInfo _RecordInfo = new TxStruct.RecordInfo();
        private int _RecNo;
        private string _MAC;
        private List<CConfig.ScheduleSettings> _ScheduleList = new List<CConfig.ScheduleSettings>();
        private bool _IsAlarmRecording;
        private bool _IsSchRecording;
        private bool _IsRecording;

        /// <summary>
        /// Alarm is a struct. SetAlarm and CheckAlarm change these fields in place through ref. The
        /// public SensorAlarm, VLossAlarm and MotionAlarm properties return copies, so changing a
        /// field on a returned value leaves the channel unchanged.
        /// </summary>
        private Alarm _SensorAlarm;
        private Alarm _VideolossAlarm;
        private Alarm _MotionAlarm;

        /// <summary>
        /// Filled by other code. MakePackage reads it on every frame for the IVS and LPR blocks,
        /// and HaveAlarmRecording reads it as well.
        /// </summary>
        public Dictionary<libIVSDataStruct.IVSTypes, libIVSDataStruct.CIVSAlarmStatus> ivsAlarm
                = new Dictionary<libIVSDataStruct.IVSTypes, libIVSDataStruct.CIVSAlarmStatus>();
        /// <summary>
        /// Read by WriteMotionEnhancedAlarmRecData for the PeopleCounting, Flame and ObjectDetect
        /// entries, and by HaveAlarmRecording.
        /// </summary>
        public Dictionary<libIVSDataStruct.IVSTypes, libIVSDataStruct.CMotionEnhancedAlarmStatus> motionEnhancedAlarm
                = new Dictionary<IVSTypes, CMotionEnhancedAlarmStatus>();

        private string _CameraName;
        /// <summary>
        /// Set from outside. MakePackage reads cardReaderInfo on every frame and microBlocks only
        /// on I-frames.
        /// </summary>
        public TxStruct.CCardReaderInfo cardReaderInfo;
        public TxStruct.CMicroBlocks microBlocks;
        /// <summary>
        /// Written into every tail. It is set only by SelectType and stays 0 until a stream
        /// selection is assigned.
        /// </summary>
        private byte _NumStream;
        private VideoSelectType _SelectType;
        private bool _IsSupportRecStream = true;
        /// <summary>
        /// Pins _TailBuf so that Marshal.StructureToPtr can write _Tail straight into it. Dispose
        /// frees the pin.
        /// </summary>
        private GCHandle _TailGCH;
        private byte[] _TailBuf;
        private int _ErrDropFrameCount;
        private bool _disposed;

        /// <summary>
        /// True when the sensor or motion alarm is Recording, or when any IVS or motion-enhanced
        /// alarm is active and AlarmRecordWholeCourse is set or its AlarmTime lies no more than
        /// AfterAlarm seconds back. Seconds are truncated. With AfterAlarm 10 and an alarm at
        /// 12:00:00, 12:00:10.9 gives 10 and returns true, while 12:00:11 gives 11. Video loss is
        /// not considered.
        /// </summary>
        private bool HaveAlarmRecording
        {
            get
            {
                if (_SensorAlarm.Recording) return true;
                if (_MotionAlarm.Recording) return true;

                foreach (CIVSAlarmStatus ivsAlarmStatus in ivsAlarm.Values)
                {
                    if (ivsAlarmStatus.isAlarm)
                    {
                        if (CGlobal.Config.Basic.AlarmRecordWholeCourse)
                        {
                            return true;
                        }
                        else
                        {
                            // ToUniversalTime leaves Utc-kind values as they are and converts
                            // Local ones, so both times are on one scale before subtracting.
                            int iDiff = (int)(DateTime.Now.ToUniversalTime().Subtract(ivsAlarmStatus.AlarmTime.ToUniversalTime()).TotalSeconds);
                            if (iDiff <= CGlobal.Config.Basic.AfterAlarm)
                            {
                                return true;
                            }
                        }
                    }
                }

                foreach (CMotionEnhancedAlarmStatus motionAlarmStatus in motionEnhancedAlarm.Values)
                {
                    if (motionAlarmStatus.isAlarm)
                    {
                        if (CGlobal.Config.Basic.AlarmRecordWholeCourse)
                        {
                            return true;
                        }
                        else
                        {
                            int iDiff = (int)(DateTime.Now.ToUniversalTime().Subtract(motionAlarmStatus.AlarmTime.ToUniversalTime()).TotalSeconds);
                            if (iDiff <= CGlobal.Config.Basic.AfterAlarm)
                            {
                                return true;
                            }
                        }
                    }
                }

                return false;
            }
        }

        private struct SerachIFrame {
            public bool Master;
            public bool Slave;
            public bool Rec;
            public SerachIFrame(bool m, bool s, bool r) {
                this.Master = m;
                this.Slave = s;
                this.Rec = r;
            }
        }
        private SerachIFrame _SerachIFrame = new SerachIFrame(true, true, true);
        /// <summary>
        /// One tail reused for every frame. InitTail and the CameraName setter fill MAC and
        /// CameraName once, and MakePackage rewrites the per-frame fields each call.
        /// </summary>
        private TxStruct.FrameTail _Tail = new TxStruct.FrameTail();

        /// <summary>
        /// On follows the alarm messages, and CheckAlarm derives Recording from On and the times.
        /// IsRTSP is set by AddFrame and applies only to the video-loss alarm.
        /// </summary>
        public struct Alarm {
            public bool On;
            public bool Recording;
            public DateTime StartTime;
            public DateTime EndTime;
            public DateTime LastTriggerTime;
            /// <summary>
            /// Replaced by each alarm message, including off messages. MakePackage writes the
            /// motion rectangles only while the motion alarm is On.
            /// </summary>
            public List<Rectangle> RectList;
            public bool IsWriteToDB;
            public bool ForceDisconnect;
            public bool IsRTSP;
        }
        private RecFPSInfo _RecFPSInfo = new RecFPSInfo();
        /// <summary>
        /// Started in the constructor and restarted by UpdateRecFPSInfo at the end of each window.
        /// </summary>
        public CAdvanceTimer _FPSTimer = new CAdvanceTimer();
        public int RecNo {
            get { return this._RecNo; }
            set { this._RecNo = value; }
        }
        public string MAC {
            get { return this._MAC; }
        }
        public TxStruct.RecordInfo RecordInfo {
            get { return this._RecordInfo; }
        }
        public List<CConfig.ScheduleSettings> ScheduleList {
            get { return _ScheduleList; }
            set { _ScheduleList = value; }
        }
        public bool IsAlarmRecording {
            get { return _IsAlarmRecording; }
            set { _IsAlarmRecording = value; }
        }
        public bool IsScheduleRecording {
            get { return _IsSchRecording; }
            set { _IsSchRecording = value; }
        }
        public bool IsRecording {
            get { return this._IsRecording; }
            set { _IsRecording = value; }
        }
        public Alarm SensorAlarm {
            get { return this._SensorAlarm; }
            set { this._SensorAlarm = value; }
        }
        public Alarm VLossAlarm {
            get { return this._VideolossAlarm; }
            set { this._VideolossAlarm = value; }
        }
        public Alarm MotionAlarm {
            get { return this._MotionAlarm; }
            set { this._MotionAlarm = value; }
        }
        public string CameraName {
            get { return this._CameraName; }
            set {
                _CameraName = value;
                char[] buf = _CameraName.ToCharArray();
                // A new zeroed 32-char array each time, so a shorter name keeps no characters from
                // the previous one.
                _Tail.CameraName = new char[32];
                Array.Copy(buf, 0, _Tail.CameraName, 0, buf.Length);
            }
        }
        /// <summary>
        /// Sets _NumStream for the tail. Stream_BR is grouped with the single-stream selections as
        /// 1. Stream_BS, Stream_SR and Stream_BSR give 2. Any other value leaves _NumStream
        /// unchanged.
        /// </summary>
        public VideoSelectType SelectType {
            get { return this._SelectType; }
            set {
                _SelectType = value;
                switch (_SelectType) {
                    case VideoSelectType.Stream_Big:
                    case VideoSelectType.Stream_Small:
                    case VideoSelectType.Stream_Rec:
                    case VideoSelectType.Stream_BR:
                        _NumStream = 1;
                        break;
                    case VideoSelectType.Stream_BS:
                    case VideoSelectType.Stream_SR:
                    case VideoSelectType.Stream_BSR:
                        _NumStream = 2;
                        break;
                }
            }
        }
        public bool IsSupportRecStream {
            get { return this._IsSupportRecStream; }
            set { this._IsSupportRecStream = value; }
        }
        public int ErrDropFrameCount {
            get { return this._ErrDropFrameCount; }
        }
        /// <summary>
        /// Intended for repeated polling. Nothing happens until the elapsed tick count reaches
        /// 5000. The count is then scaled by 1000, so it is read as milliseconds. Each rate is
        /// count × 1000 / elapsed: MasterInCount 150 over 5000 ms gives 30. AvgBytes uses long
        /// integer division: 1,000,000 bytes over 5000 ms gives 200,000.
        /// </summary>
        public void UpdateRecFPSInfo() {
            int iTimeOut = 1000;
            long lTick = this._FPSTimer.GetElapsedTime(iTimeOut);
            if (lTick >= 5000) {
                // Restarted before the rates are computed, so the next window begins here and the
                // counters reset below belong to it.
                this._FPSTimer.Start();
                this._RecFPSInfo.MasterIn = ((float)this._RecFPSInfo.MasterInCount * ((float)iTimeOut)) / ((float)lTick);
                this._RecFPSInfo.MasterInCount = 0;

                this._RecFPSInfo.MasterOut = ((float)this._RecFPSInfo.MasterOutCount * ((float)iTimeOut)) / ((float)lTick);
                this._RecFPSInfo.MasterOutCount = 0;

                this._RecFPSInfo.SlaveIn = ((float)this._RecFPSInfo.SlaveInCount * ((float)iTimeOut)) / ((float)lTick);
                this._RecFPSInfo.SlaveInCount = 0;

                this._RecFPSInfo.SlaveOut = ((float)this._RecFPSInfo.SlaveOutCount * ((float)iTimeOut)) / ((float)lTick);
                this._RecFPSInfo.SlaveOutCount = 0;

                this._RecFPSInfo.RecIn = ((float)this._RecFPSInfo.RecInCount * ((float)iTimeOut)) / ((float)lTick);
                this._RecFPSInfo.RecInCount = 0;

                // The window's raw byte total goes to the network statistics before it is averaged
                // and zeroed.
                CStatistics.NetworkFlowIncrease(this._RecFPSInfo.TotalBytes);

                this._RecFPSInfo.RecOut = ((float)this._RecFPSInfo.RecOutCount * ((float)iTimeOut)) / ((float)lTick);
                this._RecFPSInfo.RecOutCount = 0;

                this._RecFPSInfo.AvgBytes = (this._RecFPSInfo.TotalBytes * iTimeOut) / lTick;
                this._RecFPSInfo.TotalBytes = 0;

                // IsRecording comes only from the out rates of the last window. Any value set
                // through the property is overwritten when the next window closes.
                if ((this._RecFPSInfo.MasterOut > 0) ||
                    (this._RecFPSInfo.SlaveOut > 0) ||
                    (this._RecFPSInfo.RecOut > 0)) {
                    this._IsRecording = true;
                } else {
                    this._IsRecording = false;
                }
            }
        }
        public RecFPSInfo FPSInfo {
            get { return this._RecFPSInfo; }
        }
        /// <summary>
        /// Data is the complete package built by MakePackage. UTCTime is copied from the tail.
        /// blocks is set only for I-frames.
        /// </summary>
        public struct FramePackage {
            public byte[] Data;
            public int UTCTime;
            public bool IsKeyFrame;
            public enumFrameType FrameType;
            public TxStruct.CMicroBlocks blocks;
        }
        /// <summary>
        /// The mac must hold at least 12 hex digits, because InitTail parses six two-character
        /// pairs. Substring throws if the string is shorter, and Convert.ToByte throws on non-hex
        /// text.
        /// </summary>
        public CNVRRecChannel(string mac, int RecNo) {
            this._RecNo = RecNo;
            this._MAC = mac;
            InitTail();

            _FPSTimer.Start();
            _VideolossAlarm.StartTime = System.DateTime.UtcNow;
            _MotionAlarm.StartTime = System.DateTime.UtcNow;
        }
        /// <summary>
        /// The finalizer path skips SendToAviWrite and only frees the pinned tail buffer, so
        /// packages still queued at finalization never reach the writer.
        /// </summary>
        ~CNVRRecChannel()
        {
            Dispose(false);
        }
        /// <summary>
        /// The MAC string is read two hex digits per byte: "001122AABBCC" gives 0x00, 0x11, 0x22,
        /// 0xAA, 0xBB, 0xCC. The tail must be fully shaped here, because the buffer is sized to
        /// Marshal.SizeOf of it.
        /// </summary>
        private void InitTail() {
            _Tail.MAC = new byte[6];
            _Tail.MAC[0] = Convert.ToByte(_MAC.Substring(0, 2), 16);
            _Tail.MAC[1] = Convert.ToByte(_MAC.Substring(2, 2), 16);
            _Tail.MAC[2] = Convert.ToByte(_MAC.Substring(4, 2), 16);
            _Tail.MAC[3] = Convert.ToByte(_MAC.Substring(6, 2), 16);
            _Tail.MAC[4] = Convert.ToByte(_MAC.Substring(8, 2), 16);
            _Tail.MAC[5] = Convert.ToByte(_MAC.Substring(10, 2), 16);
            _Tail.CameraName = new char[32];
            _TailBuf = new byte[Marshal.SizeOf(_Tail)];
            _TailGCH = GCHandle.Alloc(_TailBuf, GCHandleType.Pinned);
        }

        /// <summary>
        /// Flushes any queued packages to the writer and frees the pin. The _disposed flag makes
        /// later calls do nothing.
        /// </summary>
        public void Dispose() {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        private void Dispose(bool disposing)
        {
            if (!this._disposed)
            {
                // 先處理可能正在進行的工作，或者發送任何最後的消息
                if (disposing)
                {
                    // 如果是從 Dispose() 調用的，可以安全地訪問其他對象
                    SendToAviWrite();
                }

                // Checking IsAllocated keeps Free from being called on a handle that was never
                // allocated.
                if (_TailGCH.IsAllocated)
                {
                    _TailGCH.Free();
                }

                this._disposed = true;
            }
        }

        /// <summary>
        /// Flushes only when packages are queued and ProcFrame has started the write timer. The
        /// timer is not reset here, so it keeps counting from its last start.
        /// </summary>
        public void ForceWrite() {
            if (_BufferFrameQueue.Count > 0 && _swWriteTimer.IsRunning) {
                SendToAviWrite();
            }
        }
        /// <summary>
        /// A camera's alarm message (sensor, motion or video loss). An alarm that goes on starts
        /// its T_AlarmLog row, IsWriteToDB telling that the row was written; one that goes off
        /// gives the row its end. Motion keeps the message's rectangles for the frame tail.
        /// </summary>
        public void SetAlarm(TxStruct.AlarmInfo info, DateTime now) {
            switch (info.Type) {
                case AlarmLogType.Sensor: SetAlarm(ref _SensorAlarm, info, now); break;
                case AlarmLogType.Motion: SetAlarm(ref _MotionAlarm, info, now); break;
                case AlarmLogType.VLoss: SetAlarm(ref _VideolossAlarm, info, now); break;
            }
        }

        /// <summary>
        /// A repeated on message only refreshes LastTriggerTime, so one log row is created per on
        /// period. An off message for an alarm that is not On changes nothing except RectList.
        /// CheckAlarm runs last, so an alarm that turns on is Recording at once.
        /// </summary>
        private void SetAlarm(ref Alarm alarm, TxStruct.AlarmInfo info, DateTime now) {
            alarm.RectList = info.RectList;
            if (info.IsAlarmOn) {
                if (!alarm.On) {
                    alarm.On = true;
                    alarm.StartTime = alarm.EndTime = now;
                    // IsWriteToDB records whether the insert returned OK, so a failed insert is
                    // never updated later.
                    alarm.IsWriteToDB = CNVRDB.AddAlarmLog(AlarmLog(info.Type, alarm)) == CNVRDB.DBErrCode.OK;
                }
                alarm.LastTriggerTime = now;
            } else if (alarm.On) {
                alarm.On = false;
                alarm.EndTime = now;
                if (alarm.IsWriteToDB)
                    CNVRDB.UpdateAlarmLog(AlarmLog(info.Type, alarm));
                // Cleared so that the next on period decides again from its own insert.
                alarm.IsWriteToDB = false;
            }
            CheckAlarm(ref alarm, now);
        }

        /// <summary>
        /// Builds the log row from the channel's current identity and the alarm's start and end,
        /// converted to timestamps and cast to int.
        /// </summary>
        private TxStruct.AlarmLogInfo AlarmLog(AlarmLogType type, Alarm alarm) {
            return new TxStruct.AlarmLogInfo {
                RecNo = _RecNo, MAC = _MAC, Type = type, CameraName = _CameraName,
                StartTime = (int)CNVRTime.DateTimeToTimeStamp(alarm.StartTime),
                EndTime = (int)CNVRTime.DateTimeToTimeStamp(alarm.EndTime),
            };
        }

        /// <summary>
        /// Called with every alarm message and once a second. A sensor or motion alarm records
        /// while it is on, for AfterAlarm seconds after its last trigger (its whole course with
        /// AlarmRecordWholeCourse), and once off, KeepAlarm seconds more if it was recording.
        /// Seconds are truncated, as HaveAlarmRecording does.
        /// </summary>
        public void CheckAlarms(DateTime now) {
            CheckAlarm(ref _SensorAlarm, now);
            CheckAlarm(ref _MotionAlarm, now);
        }

        /// <summary>
        /// While the alarm is off, Recording can only stay true or turn false, never come back.
        /// With KeepAlarm 5 and EndTime 10:00:30, 10:00:35.8 truncates to 5 and still records, and
        /// 10:00:36 ends recording until the next on. The video-loss alarm is checked only from
        /// SetAlarm.
        /// </summary>
        private static void CheckAlarm(ref Alarm alarm, DateTime now) {
            if (alarm.On)
                alarm.Recording = CGlobal.Config.Basic.AlarmRecordWholeCourse || (int)(now - alarm.LastTriggerTime).TotalSeconds <= CGlobal.Config.Basic.AfterAlarm;
            else
                alarm.Recording = alarm.Recording && (int)(now - alarm.EndTime).TotalSeconds <= CGlobal.Config.Basic.KeepAlarm;
        }

        /// <summary>
        /// While a flag is true, frames of that stream are dropped until an I-frame arrives, so
        /// each recorded run starts on a key frame. Accepting one stream's I-frame sets the other
        /// two flags again, so switching streams waits for a key frame.
        /// </summary>
        private bool _Wait_Master_IFrame = true;
        private bool _Wait_Rec_IFrame = true;
        private bool _Wait_Slave_IFrame = true;
        /// <summary>
        /// Started by the first frame ProcFrame handles and reset after each timed flush.
        /// ForceWrite uses IsRunning to tell whether anything has been processed.
        /// </summary>
        private Stopwatch _swWriteTimer = new Stopwatch();
        private byte[] _SendToAviWriteLock = new byte[1];

        /// <summary>
        /// Reused for every package. MakePackage empties it with SetLength(0) before writing.
        /// </summary>
        private System.IO.MemoryStream _msPackage = new System.IO.MemoryStream();

        /// <summary>
        /// Works in four exclusive modes. In schedule recording, frames pass the I-frame gate and
        /// the pre-alarm queue is discarded. When a sensor or motion alarm is Recording, the queued
        /// frames go out first, then this frame. When an alarm is On but no longer Recording, the
        /// frame is dropped and the queue left as it is. When idle, it flushes, resets the gates
        /// and buffers. A frame with a null buf throws at the byte count and is only logged.
        /// </summary>
        public void AddFrame(RecFrame frame, bool from_rtsp) {
            try {
                if (this._SelectType == VideoSelectType.Disable) {
                    return;
                }
                // Every RTSP frame moves the video-loss StartTime to the current UTC time.
                _VideolossAlarm.IsRTSP = from_rtsp;
                if (_VideolossAlarm.IsRTSP == true) {
                    _VideolossAlarm.StartTime = System.DateTime.UtcNow;
                }

                switch (frame.type) {
                    case enumFrameType.MasterStrm: this._RecFPSInfo.MasterInCount++; break;
                    case enumFrameType.SlaveStrm: this._RecFPSInfo.SlaveInCount++; break;
                    case enumFrameType.RecordStrm: this._RecFPSInfo.RecInCount++; break;
                }

                // Bytes of every frame received count here, whether or not it is recorded.
                this._RecFPSInfo.TotalBytes += frame.buf.Length;

                // For Stream_BR and Stream_BSR only RecordStrm frames can pass. The single-stream
                // cases do not check frame.type, so any frame the caller delivers passes once the
                // gate is open.
                if (IsScheduleRecording) {

                    switch (_SelectType) {
                        case VideoSelectType.Stream_BR:
                        case VideoSelectType.Stream_BSR:
                            if (frame.type == enumFrameType.RecordStrm) {
                                if (_Wait_Rec_IFrame) {
                                    if (frame.IFrame) {
                                        _Wait_Rec_IFrame = false;
                                        _Wait_Master_IFrame = _Wait_Slave_IFrame = true;

                                        ProcFrame(frame);
                                    }
                                } else {
                                    ProcFrame(frame);
                                }
                            }
                            break;
                        case VideoSelectType.Stream_Big:
                            if (_Wait_Master_IFrame) {
                                if (frame.IFrame) {
                                    ProcFrame(frame);

                                    _Wait_Master_IFrame = false;
                                    _Wait_Rec_IFrame = _Wait_Slave_IFrame = true;
                                }
                            } else {
                                ProcFrame(frame);
                            }
                            break;
                        case VideoSelectType.Stream_Small:
                            if (_Wait_Slave_IFrame) {
                                if (frame.IFrame) {
                                    ProcFrame(frame);

                                    _Wait_Master_IFrame =
                                    _Wait_Rec_IFrame = true;
                                    _Wait_Slave_IFrame = false;
                                }
                            } else {
                                ProcFrame(frame);
                            }
                            break;
                        case VideoSelectType.Stream_Rec:
                            if (_Wait_Rec_IFrame) {
                                if (frame.IFrame) {
                                    ProcFrame(frame);
                                    _Wait_Master_IFrame = true;
                                    _Wait_Rec_IFrame = false;
                                    _Wait_Slave_IFrame = true;
                                }
                            } else {
                                ProcFrame(frame);
                            }
                            break;
                    }

                    // Cleared so that frames buffered before the schedule began are not replayed
                    // if an alarm follows.
                    if (_RecFrameQueue.Count > 0)
                    {
                        _RecFrameQueue.Clear();
                    }

                } else if (SensorAlarm.Recording || MotionAlarm.Recording) {
                    // Queued pre-alarm frames are handed on oldest first, before the triggering
                    // frame, so the recording stays in time order.
                    switch (_SelectType) {
                        case VideoSelectType.Stream_BR:
                        case VideoSelectType.Stream_BSR:
                            //處理 Pre-Frame
                            while (_RecFrameQueue.Count > 0) {
                                RecFrame subframe = _RecFrameQueue.Dequeue();
                                switch (subframe.type) {
                                    case enumFrameType.MasterStrm:
                                        // AlarmFullSpeed chooses the master stream and otherwise
                                        // the record stream. Queued frames of the stream not
                                        // chosen are dequeued and dropped, while audio frames are
                                        // always passed on.
                                        if (CGlobal.Config.Basic.AlarmFullSpeed) {
                                            if (_Wait_Master_IFrame) {
                                                if (subframe.IFrame) {
                                                    ProcFrame(subframe);
                                                    _Wait_Master_IFrame = false;
                                                    _Wait_Rec_IFrame = true;
                                                    _Wait_Slave_IFrame = true;
                                                }
                                            } else {
                                                ProcFrame(subframe);
                                            }
                                        }
                                        break;
                                    case enumFrameType.RecordStrm:
                                        if (!CGlobal.Config.Basic.AlarmFullSpeed) {
                                            if (_Wait_Rec_IFrame) {
                                                if (subframe.IFrame) {
                                                    ProcFrame(subframe);
                                                    _Wait_Master_IFrame = true;
                                                    _Wait_Rec_IFrame = false;
                                                    _Wait_Slave_IFrame = true;
                                                }
                                            } else {
                                                ProcFrame(subframe);
                                            }
                                        }
                                        break;
                                    case enumFrameType.Audio:
                                        ProcFrame(subframe);
                                        break;
                                }
                            }
                            //處理 Alarm Frame
                            if (CGlobal.Config.Basic.AlarmFullSpeed) {
                                // The current frame follows the same stream choice and gate as the
                                // queued ones, so a gate opened by a queued I-frame lets it
                                // straight through.
                                if (frame.type == enumFrameType.MasterStrm) {
                                    if (_Wait_Master_IFrame) {
                                        if (frame.IFrame) {
                                            ProcFrame(frame);
                                            _Wait_Master_IFrame = false;
                                            _Wait_Rec_IFrame = true;
                                            _Wait_Slave_IFrame = true;
                                        }
                                    } else {
                                        ProcFrame(frame);
                                    }
                                }
                            } else {
                                if (frame.type == enumFrameType.RecordStrm) {
                                    if (_Wait_Rec_IFrame) {
                                        if (frame.IFrame) {
                                            ProcFrame(frame);
                                            _Wait_Master_IFrame = true;
                                            _Wait_Rec_IFrame = false;
                                            _Wait_Slave_IFrame = true;
                                        }
                                    } else {
                                        ProcFrame(frame);
                                    }
                                }
                            }
                            break;
                        case VideoSelectType.Stream_Big:
                            //處理 Pre-Frame
                            while (_RecFrameQueue.Count > 0) {
                                if (_Wait_Master_IFrame) {
                                    RecFrame subframe = _RecFrameQueue.Dequeue();
                                    if (subframe.IFrame) {
                                        ProcFrame(subframe);

                                        _Wait_Master_IFrame = false;
                                        _Wait_Rec_IFrame = true;
                                        _Wait_Slave_IFrame = true;
                                    }
                                } else {
                                    ProcFrame(_RecFrameQueue.Dequeue());
                                }
                            }

                            //處理 Alarm Frame
                            if (_Wait_Master_IFrame) {
                                if (frame.IFrame) {
                                    ProcFrame(frame);

                                    _Wait_Master_IFrame = false;
                                    _Wait_Rec_IFrame = true;
                                    _Wait_Slave_IFrame = true;
                                }
                            } else {
                                ProcFrame(frame);
                            }
                            break;
                        case VideoSelectType.Stream_Small:
                            //處理 Pre-Frame
                            while (_RecFrameQueue.Count > 0) {
                                if (_Wait_Slave_IFrame) {
                                    RecFrame subframe = _RecFrameQueue.Dequeue();
                                    if (subframe.IFrame) {
                                        ProcFrame(subframe);

                                        _Wait_Master_IFrame = true;
                                        _Wait_Rec_IFrame = true;
                                        _Wait_Slave_IFrame = false;
                                    }
                                } else {
                                    ProcFrame(_RecFrameQueue.Dequeue());
                                }
                            }
                            //處理 Alarm Frame
                            if (_Wait_Slave_IFrame) {
                                if (frame.IFrame) {
                                    ProcFrame(frame);
                                    _Wait_Master_IFrame = true;
                                    _Wait_Rec_IFrame = true;
                                    _Wait_Slave_IFrame = false;
                                }
                            } else {
                                ProcFrame(frame);
                            }
                            break;
                        case VideoSelectType.Stream_Rec:
                            //處理 Pre-Frame
                            while (_RecFrameQueue.Count > 0) {
                                if (_Wait_Rec_IFrame) {
                                    RecFrame subframe = _RecFrameQueue.Dequeue();
                                    if (subframe.IFrame) {
                                        ProcFrame(subframe);

                                        _Wait_Master_IFrame = true;
                                        _Wait_Rec_IFrame = false;
                                        _Wait_Slave_IFrame = true;
                                    }
                                } else {
                                    ProcFrame(_RecFrameQueue.Dequeue());
                                }
                            }
                            //處理 Alarm Frame
                            if (_Wait_Rec_IFrame) {
                                if (frame.IFrame) {
                                    ProcFrame(frame);
                                    _Wait_Master_IFrame = true;
                                    _Wait_Rec_IFrame = false;
                                    _Wait_Slave_IFrame = true;
                                }
                            } else {
                                ProcFrame(frame);
                            }
                            break;
                    }
                } else if (_SensorAlarm.On || _MotionAlarm.On) {
                } else {
                    // Any packages left from the recording that just ended are flushed, and all
                    // gates are closed so that the next recording starts on a key frame.
                    ForceWrite();
                    _Wait_Master_IFrame =
                    _Wait_Rec_IFrame =
                    _Wait_Slave_IFrame = true;
                    
                    // A PreAlarm of 0 or less turns buffering off, so nothing is queued or
                    // trimmed.
                    if (CGlobal.Config.Basic.PreAlarm > 0) {
                        switch (_SelectType) {
                            case VideoSelectType.Stream_BR:
                            case VideoSelectType.Stream_BSR:
                                // For the combined selections only the stream that alarm mode will
                                // later replay is buffered, chosen by AlarmFullSpeed. Audio and
                                // the other streams are not kept.
                                if (CGlobal.Config.Basic.AlarmFullSpeed) {
                                    if (frame.type == enumFrameType.MasterStrm) {
                                        _RecFrameQueue.Enqueue(frame);
                                    }
                                } else {
                                    if (frame.type == enumFrameType.RecordStrm) {
                                        _RecFrameQueue.Enqueue(frame);
                                    }
                                }
                                break;
                            case VideoSelectType.Stream_Big:
                            case VideoSelectType.Stream_Small:
                            case VideoSelectType.Stream_Rec:
                                _RecFrameQueue.Enqueue(frame);
                                break;
                        }
                        //讓 _RecFrameQueue 的 Buffer 長度維持在設定值
                        bool bDel = true;
                        do {
                            if (_RecFrameQueue.Count > 0) {
                                RecFrame subframe = _RecFrameQueue.Peek();
                                // Ages are taken from DateTime.Now, local time, against
                                // frame.Time.
                                if ((DateTime.Now - subframe.Time).TotalSeconds > CGlobal.Config.Basic.PreAlarm) {
                                    _RecFrameQueue.Dequeue();
                                    if (subframe.IFrame) {
                                        while (_RecFrameQueue.Count > 0) {
                                            subframe = _RecFrameQueue.Peek();
                                            if (subframe.IFrame) break;
                                            else {
                                                _RecFrameQueue.Dequeue();
                                            }
                                        }
                                    }
                                } else {
                                    bDel = false;
                                }
                            } else {
                                bDel = false;
                            }
                        }
                        while (bDel);
                    }
                }
            } catch (Exception e) {
                CLog.WriteLine(CLog.LogType.Execption, "CNVRRecChannel->AddFrame:{0}, stack = {1}", e.Message, e.StackTrace);
            }
        }
        /// <summary>
        /// Counts the frame as output, packs it and queues the package. A package of
        /// MAX_BITRATE_SIZE or more is logged and dropped, yet still counts as output. The size
        /// check comes before the flush check, so the frame that crosses MaxBufferSec is included
        /// in that flush.
        /// </summary>
        private void ProcFrame(RecFrame frame) {
            if (frame.buf == null) return;

            if (!_swWriteTimer.IsRunning) _swWriteTimer.Start();

            switch (frame.type) {
                case enumFrameType.MasterStrm: this._RecFPSInfo.MasterOutCount++; break;
                case enumFrameType.SlaveStrm: this._RecFPSInfo.SlaveOutCount++; break;
                case enumFrameType.RecordStrm: this._RecFPSInfo.RecOutCount++; break;
            }
            FramePackage package = MakePackage(frame.type, frame);
            if (package.Data.Length < CGlobal.MAX_BITRATE_SIZE) {
                _BufferFrameQueue.Enqueue(package);
            } else {
                CLog.WriteLine(CLog.LogType.Execption, "MakePackage Fault, frame data size {0} , camera {1} , mac {2}", package.Data.Length, this._CameraName, this._MAC);
            }

            // Example: with MaxBufferSec 10, the first frame starts the timer and the first frame
            // handled at 10 s or later triggers a flush.
            if (_swWriteTimer.Elapsed.TotalSeconds >= CGlobal.Config.Basic.MaxBufferSec) {
                // Reset stops the stopwatch and zeroes it. The next call restarts it at its first
                // line, so the next period counts from the next frame.
                _swWriteTimer.Reset();
                SendToAviWrite();
            }
        }
        /// <summary>
        /// Always builds and submits a package, even when the queue is empty, as happens when
        /// Dispose calls it. Exceptions are logged as warnings and not rethrown.
        /// </summary>
        public void SendToAviWrite() {
            try {
                CAviWriteMgr.DataPackage package = new CAviWriteMgr.DataPackage();

                package.RecNo = _RecNo;
                package.mac = this._MAC;
                package.CameraName = this._CameraName;
                package.FrameQueue = _BufferFrameQueue;
                // The handed-over queue now belongs to the writer. Later frames go into this new
                // queue.
                _BufferFrameQueue = new Queue<FramePackage>();
                CAviWriteMgr.Add(package);
            } catch (Exception e) {
                CLog.WriteLine(CLog.LogType.Warring, "CNVRRecChannel::SendToAviWrite msg={0}", e.Message);
            }
        }

        /// <summary>
        /// Package layout: frame bytes, marshalled FrameTail, extension blocks, then an Int32
        /// length. Each block after the motion one is a type byte, an Int32 data length and the
        /// data. BitConverter writes in machine byte order. Block order is fixed: motion, filter,
        /// card reader, IVS, PeopleCounting, Flame, ObjectDetect, LPR, micro blocks.
        /// </summary>
        private FramePackage MakePackage(enumFrameType type, RecFrame frame) {
            // Record-stream frames are labelled as master frames in the tail and in the package's
            // FrameType, and the Audio checks below see the relabelled type.
            if (type == enumFrameType.RecordStrm) type = enumFrameType.MasterStrm;

            _Tail.PackType = (byte)type;
            // The UTC timestamp is cast to int. The package reuses this value for its UTCTime.
            _Tail.UTCTime = (int)CNVRTime.DateTimeToTimeStamp(frame.Time.ToUniversalTime());
            _Tail.IsKeyFrame = (frame.IFrame) ? (byte)1 : (byte)0;
            _Tail.NumStream = this._NumStream;
            _Tail.RecNo = Convert.ToByte(this._RecNo);
            _Tail.Reserve1 = 0;
            _Tail.AlarmStat = 0;
            // The sensor flag follows Recording, which also covers the after-alarm and keep
            // periods, while the video-loss and motion flags follow On.
            _Tail.AlarmStat_Sensor = (this.SensorAlarm.Recording) ? (byte)1 : (byte)0;
            _Tail.AlarmStat_VLoss = (this._VideolossAlarm.On) ? (byte)1 : (byte)0;
            _Tail.AlarmStat_Motion = (this._MotionAlarm.On) ? (byte)1 : (byte)0;
            _Tail.CamNo = 0;
            _Tail.CodecMap = (byte)frame.VideoCodec;
            _Tail.DeInterlace = (frame.Interlace) ? (byte)1 : (byte)0;
            _Tail.FPS = frame.RecFPS;
            _Tail.FrameWidth = (short)frame.Width;
            _Tail.FrameHeight = (short)frame.Height;
            _Tail.MotionRefWidth = (short)frame.MotionRefWidth;
            _Tail.MotionRefHeight = (short)frame.MotionRefHeight;
            _Tail.FormatMap = (byte)frame.AudioCodec;

            // Copies the struct into the pinned _TailBuf, so the bytes written just below are this
            // frame's tail.
            Marshal.StructureToPtr(_Tail, _TailGCH.AddrOfPinnedObject(), false);

            byte[] bBuf = null;
            FramePackage package = new FramePackage();
            _msPackage.SetLength(0);
            _msPackage.Write(frame.buf, 0, frame.buf.Length);
            _msPackage.Write(_TailBuf, 0, _TailBuf.Length);

            int iAdd = 0;

            // Written only while motion is On, for non-audio frames, with 1 to 3 rectangles. The
            // block is the type byte, an Int16 count, then Left, Top, Right and Bottom as Int32
            // for each rectangle. Two rectangles give 1 + 2 + 32 = 35 bytes, the total iAdd
            // reaches.
            if ((_MotionAlarm.RectList != null) &&
                (_MotionAlarm.RectList.Count < 4) &&
                _MotionAlarm.On && (type != enumFrameType.Audio) &&
                _MotionAlarm.RectList.Count > 0) {
                _msPackage.WriteByte((byte)TxEnum.TailExtendType.MotionAlarm);
                iAdd++;

                bBuf = BitConverter.GetBytes((short)_MotionAlarm.RectList.Count);
                _msPackage.Write(bBuf, 0, bBuf.Length);
                iAdd += 2;

                for (int i = 0; i < _MotionAlarm.RectList.Count; i++) {
                    bBuf = BitConverter.GetBytes(_MotionAlarm.RectList[i].Left);
                    _msPackage.Write(bBuf, 0, bBuf.Length);
                    iAdd += 4;

                    bBuf = BitConverter.GetBytes(_MotionAlarm.RectList[i].Top);
                    _msPackage.Write(bBuf, 0, bBuf.Length);
                    iAdd += 4;

                    bBuf = BitConverter.GetBytes(_MotionAlarm.RectList[i].Right);
                    _msPackage.Write(bBuf, 0, bBuf.Length);
                    iAdd += 4;

                    bBuf = BitConverter.GetBytes(_MotionAlarm.RectList[i].Bottom);
                    _msPackage.Write(bBuf, 0, bBuf.Length);
                    iAdd += 4;
                }
            }

            // Filter block: the type byte, an Int32 length of 1, then the single byte 1.
            if (frame.VideoNeedFilter) {
                _msPackage.WriteByte((byte)TailExtendType.VideoFilter);
                _msPackage.Write(BitConverter.GetBytes(1), 0, 4);
                _msPackage.WriteByte((byte)1);
            }

            // Card reader text goes before the IVS block. It is written only while its display
            // time lasts.
            WriteCardReaderText();
            // IVS data: one byte flags an active Motion IVS alarm. Next comes a count byte for
            // polygons, then for each polygon its type byte, a point count byte and X/Y Int32
            // pairs. Motion and LPR are left out of the polygons.
            using (var ms = new System.IO.MemoryStream()) {
                //儲存是否有IVS移動物體偵測警報
                ms.WriteByte((byte)(ivsAlarm.ContainsKey(IVSTypes.Motion) && ivsAlarm[IVSTypes.Motion].isAlarm ? 1 : 0));

                //儲存IVS非移動物體偵測的警報座標
                var ivsAlarmRects = new Dictionary<IVSTypes, List<Point[]>>();
                byte ivsAlarmRectCount = 0;
                foreach (CIVSAlarmStatus ivsAlarm in this.ivsAlarm.Values) {
                    if (ivsAlarm.ivsType == IVSTypes.Motion) continue;
                    if (ivsAlarm.ivsType == IVSTypes.LPR) continue;
                    if (ivsAlarm.isAlarm) {
                        ivsAlarmRects.Add(ivsAlarm.ivsType, ivsAlarm.GetAlarmPoints());
                        // The count is summed per polygon, not per type: one type with 2 polygons
                        // and another with 1 give 3.
                        ivsAlarmRectCount += (byte)ivsAlarmRects[ivsAlarm.ivsType].Count;
                    }
                }
                ms.WriteByte(ivsAlarmRectCount);
                foreach (IVSTypes ivsType in ivsAlarmRects.Keys) {
                    foreach (Point[] points in ivsAlarmRects[ivsType]) {
                        ms.WriteByte((byte)ivsType);
                        ms.WriteByte((byte)points.Length);   //座標Poiint數量

                        for (int i = 0; i < points.Length; i++) {
                            ms.Write(BitConverter.GetBytes(points[i].X), 0, 4);
                            ms.Write(BitConverter.GetBytes(points[i].Y), 0, 4);
                        }
                    }
                }                           

                //儲存IVS警報資訊
                if (ms.Length > 0) {
                    // The flag byte is always written, so this block appears in every package,
                    // even with no alarm active.
                    byte[] bIVSData = ms.ToArray();
                    _msPackage.WriteByte((byte)TailExtendType.IVSAlarmData);
                    _msPackage.Write(BitConverter.GetBytes(bIVSData.Length), 0, 4);
                    _msPackage.Write(bIVSData, 0, bIVSData.Length);
                }
            }

            // Each call adds a block only when that type's alarm is active and has objects.
            WriteMotionEnhancedAlarmRecData(IVSTypes.PeopleCounting);
            WriteMotionEnhancedAlarmRecData(IVSTypes.Flame);
            WriteMotionEnhancedAlarmRecData(IVSTypes.ObjectDetect);
            WriteLPR();

            // Micro blocks are attached only to I-frames. The package keeps the microBlocks
            // reference read at this moment.
            if (frame.IFrame) {
                package.blocks = microBlocks;
                WriteMicroBlocks(package.blocks);
            }

            // The length covers everything after the frame bytes, including its own 4 bytes. A
            // 1000-byte frame with the position at 1100 gives 104.
            int iPackLength = (int)_msPackage.Position - frame.buf.Length + 4;
            bBuf = BitConverter.GetBytes(iPackLength);
            _msPackage.Write(bBuf, 0, bBuf.Length);

            package.Data = _msPackage.ToArray();

            package.UTCTime = _Tail.UTCTime;
            package.IsKeyFrame = (frame.IFrame);
            package.FrameType = type;
            return package;
        }

        /// <summary>
        /// Data: block width and height as one byte each, frame width and height as Int16, an Int32
        /// value count, then the values as bytes. A null blocks object adds nothing.
        /// </summary>
        private void WriteMicroBlocks(TxStruct.CMicroBlocks blocks) {
            if (blocks == null) return;

            using (var blocksms = new System.IO.MemoryStream()) {
                // The byte casts keep only the low 8 bits of block sizes above 255.
                blocksms.WriteByte((byte)blocks.blockSize.Width);
                blocksms.WriteByte((byte)blocks.blockSize.Height);
                blocksms.Write(BitConverter.GetBytes((short)blocks.frameSize.Width), 0, 2);
                blocksms.Write(BitConverter.GetBytes((short)blocks.frameSize.Height), 0, 2);

                blocksms.Write(BitConverter.GetBytes(blocks.blockValues.Count), 0, 4);
                blocksms.Write(blocks.blockValues.ToArray(), 0, blocks.blockValues.Count);

                byte[] data = blocksms.ToArray();
                _msPackage.WriteByte((byte)TxEnum.TailExtendType.BlocksValue);
                _msPackage.Write(BitConverter.GetBytes(data.Length), 0, 4);
                _msPackage.Write(data, 0, data.Length);
            }
        }

        /// <summary>
        /// showDuration starts at the first frame packed after the info is set. The text is added
        /// to every frame until SHOW_DUR_MAX is exceeded, then nothing more is written for that
        /// info object.
        /// </summary>
        private void WriteCardReaderText() {
            TxStruct.CCardReaderInfo cCardReaderInfo = this.cardReaderInfo;

            if (cCardReaderInfo == null) return;

            if (!cCardReaderInfo.showDuration.IsRunning) {
                cCardReaderInfo.showDuration.Start();
            }
            if (cCardReaderInfo.showDuration.Elapsed > TxStruct.CCardReaderInfo.SHOW_DUR_MAX) {
                return;
            }

            // Concatenation treats a null part as empty, so the text is written unless both parts
            // are null or empty. There is no separator between the two.
            string strData = cCardReaderInfo.CardId + cCardReaderInfo.UserName;
            if (String.IsNullOrEmpty(strData)) return;

            // UnicodeEncoding.UTF8 is the inherited static Encoding.UTF8, so this text is UTF-8,
            // unlike the UTF-16 plate strings in WriteLPR.
            byte[] bData = System.Text.UnicodeEncoding.UTF8.GetBytes(strData);
            _msPackage.WriteByte((byte)TxEnum.TailExtendType.CardReaderText);
            _msPackage.Write(BitConverter.GetBytes(bData.Length), 0, 4);
            _msPackage.Write(bData, 0, bData.Length);
        }

        /// <summary>
        /// LPR block: an ROI count byte, then for each ROI a point count byte and X/Y Int32 pairs,
        /// followed by either a one-byte length, the UTF-16 plate bytes and a whitelist byte, or
        /// two zero bytes. "AB12" takes 8 bytes.
        /// </summary>
        private void WriteLPR() {
            if (!ivsAlarm.ContainsKey(IVSTypes.LPR)) return;

            var ROIAlarmStatus = ivsAlarm[IVSTypes.LPR].GetROIAlarmStatus() ;
            if (ROIAlarmStatus == null) return;

            // Going backwards lets RemoveAt drop ROIs with no points without shifting entries not
            // yet visited.
            for (int i = ROIAlarmStatus.Count - 1; i >= 0; i--)
            {
                var ROI_AlarmStatus = ROIAlarmStatus[i];
                if (ROI_AlarmStatus.ROI_Info == null || ROI_AlarmStatus.ROI_Info.Count <= 0)
                    ROIAlarmStatus.RemoveAt(i);
            }
            if (ROIAlarmStatus.Count <= 0) return;

            using (var ms = new System.IO.MemoryStream()) {
                ms.WriteByte((byte)ROIAlarmStatus.Count);
                foreach (var ROI_AlarmStatus in ROIAlarmStatus)
                {
                    ms.WriteByte((byte)ROI_AlarmStatus.ROI_Info.Count);
                    foreach (Point ROIPoint in ROI_AlarmStatus.ROI_Info)
                    {
                        ms.Write(BitConverter.GetBytes(ROIPoint.X), 0, 4);
                        ms.Write(BitConverter.GetBytes(ROIPoint.Y), 0, 4);
                    }
                    if(ROI_AlarmStatus.LPRInfo != null)
                    {
                        byte[] bLPRString = Encoding.Unicode.GetBytes(ROI_AlarmStatus.LPRInfo.LPR_String);
                        ms.WriteByte((byte)bLPRString.Length);
                        ms.Write(bLPRString, 0, bLPRString.Length);
                        ms.WriteByte((byte)(ROI_AlarmStatus.LPRInfo.isWhiteList ? 1 : 0));
                    }
                    else
                    {
                        ms.WriteByte(0);
                        ms.WriteByte(0);
                    }
                }

                byte[] data = ms.ToArray();
                _msPackage.WriteByte((byte)TxEnum.TailExtendType.LPR);
                _msPackage.Write(BitConverter.GetBytes(data.Length), 0, 4);
                _msPackage.Write(data, 0, data.Length);
            }
        }

        //僅用於MotionEnhanced火焰，人數計數，人形偵測，人臉辨識
        private void WriteMotionEnhancedAlarmRecData(IVSTypes type) {
            if (!motionEnhancedAlarm.ContainsKey(type)) return;
            if (!motionEnhancedAlarm[type].isAlarm) return;

            var ObjectRectInfomations = motionEnhancedAlarm[type].GetAlarmObjectInfomations();
            if (ObjectRectInfomations == null) return; //人形偵測估計不會為空，應該只有在剛切換時，會有可能為空(等待下次偵測)
            if (ObjectRectInfomations.Count <= 0) return;
            using (var ms = new System.IO.MemoryStream()) {
                ms.WriteByte((byte)type);
                ms.WriteByte((byte)(ObjectRectInfomations.Count));
                foreach (var objectInfo in ObjectRectInfomations) {
                    ms.Write(BitConverter.GetBytes(objectInfo.objectRect.Left), 0, 4);
                    ms.Write(BitConverter.GetBytes(objectInfo.objectRect.Top), 0, 4);
                    ms.Write(BitConverter.GetBytes(objectInfo.objectRect.Right), 0, 4);
                    ms.Write(BitConverter.GetBytes(objectInfo.objectRect.Bottom), 0, 4);
                    // The extra byte is the mask flag for PeopleCounting and the flame type for
                    // Flame.
                    switch (type) {
                        case IVSTypes.PeopleCounting:
                            ms.WriteByte((byte)1);
                            ms.WriteByte((byte)(objectInfo.isMask ? 1 : 0));
                            break;
                        case IVSTypes.Flame:
                            ms.WriteByte((byte)1);
                            ms.WriteByte((byte)objectInfo.flameType);
                            break;
                        default:
                            ms.WriteByte((byte)0); //人形或人臉沒有顏色
                            break;
                    }
                }

                byte[] data = ms.ToArray();
                _msPackage.WriteByte((byte)TxEnum.TailExtendType.IVSAlarmObjectInformation);
                _msPackage.Write(BitConverter.GetBytes(data.Length), 0, 4);
                _msPackage.Write(data, 0, data.Length);
            }
        }
    }
}
