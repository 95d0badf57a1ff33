/*
 * Connects to an NVR server through a CTxTcp client, relays the parser's responses as this
 * component's own events, and plays recorded video and audio on TxNVRDisplay objects keyed by
 * ShowNo. Parser callbacks unpack each frame response into a FramePackage, group packages from a
 * start flag to an end flag (or a single one-frame package), and append each finished group to a
 * producer list. A dedicated frame thread swaps that list into a consumer list when the consumer
 * list is empty and dispatches groups to the displays according to the current play action code.
 * The public playback commands (Open, Seek, Play, Stop, Export and others) bump an action serial
 * number, set the action code and send a sync play command. Several dispatch paths drop packages
 * whose ActionSN no longer matches, so frames from older commands are discarded. Connect must run
 * before any command does anything; DisConnect, which Dispose also runs, stops both worker threads
 * and detaches every handler.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Diagnostics;
using System.Drawing;
using System.IO;
using System.Runtime.InteropServices;
using System.Text;
using System.Threading;
using AlneNix;
using static AlneNix.TxEnum;
using static AlneNix.TxStruct;
using static AlneNix.CNVRClientRead;
using static AlneNix.CTxTcp;
using static AlneNix.CTxTcpParser;

namespace TxComponent {
	/// <summary>
	/// 提供NVR播放介面
	/// </summary>
	public partial class TxNVRPlayer : Component
	{
		/// <summary>
		/// Number of slices per second used by FrameProc: the performance-counter tick budget is
		/// ticksPerSecond / NUM_SEC_SPLIT, and mpf is 1000 * speed / NUM_SEC_SPLIT, so a speed
		/// whose underlying value is 2 gives 1000 * 2 / 50 = 40.
		/// </summary>
		private const int NUM_SEC_SPLIT = 50;

		/// <summary>
		/// Consumer side of a double buffer: each inner list is one complete group of packages, and
		/// only the frame thread takes groups off this list, always from index 0.
		/// </summary>
		List<List<TxStruct.FramePackage>> _FirstVideoFrameList = new List<List<FramePackage>>();
        /// <summary>
        /// Producer side of the double buffer: parser callbacks append finished groups here under a
        /// lock on this list, and SwapVideoFrameQueue exchanges it with the consumer list once that
        /// one is empty.
        /// </summary>
        List<List<TxStruct.FramePackage>> _SecordVideoFrameList = new List<List<FramePackage>>();

        /// <summary>
		/// NVR Client Socket Handle
		/// </summary>
		private AlneNix.CTxTcp _NVRClient = null;
        /// <summary>
        /// Marshalled size of FrameTail. Frame parsing uses it to reject trailing size fields that
        /// are too small and to find where the tag block starts after the tail.
        /// </summary>
        private int TAIL_LENGTH = Marshal.SizeOf(typeof(TxStruct.FrameTail));

        /// <summary>
        /// Passed as the sync flag to AddVideoFrame and DrawToPictureBox in the forward and
        /// backward play paths. The seek paths pass fixed values instead.
        /// </summary>
        private bool _RenderSync = false;
		/// <summary>
		/// 是否使用同步顯示的方式
		/// </summary>
		public bool RenderSync
        {
            get { return _RenderSync; }
            set { _RenderSync = value; }
        }

		/// <summary>
		/// Replaced on every storage list response. SearchAlarmLogTime reads its StartTime and
		/// EndTime, so a storage list response must have arrived before that call.
		/// </summary>
		private StorageMacListEventArgs _RecordInfo = null;
		/// <summary>
		/// 時間範圍內，所有錄影資訊
		/// </summary>
		public StorageMacListEventArgs RecordInfo
		{
			get { return _RecordInfo; }
		}

		/// <summary>
		/// Cached copy of the last work list response, replaced each time one arrives.
		/// </summary>
		private WorkMacListEventArgs _WorkRecNoList = null;
		/// <summary>
		/// 本機NVR辨識碼工作錄影channel
		/// </summary>
		public WorkMacListEventArgs WorkRecNoList
		{
			get { return _WorkRecNoList; }
		}

		/// <summary>
		/// Overwritten by every camera name response, whatever stream id that response carries.
		/// </summary>
		private string _NVRName = "WinNVR";
		/// <summary>
		/// 系統名稱
		/// </summary>
		public string NVRName
		{
			get { return _NVRName; }
		}

		/// <summary>
		/// 本機NVR檢測碼
		/// </summary>
		private string _Mac = "000000000000";
        /// <summary>
		/// 本機NVR辨識碼
		/// </summary>
		public string Mac
        {
            get { return _Mac; }
            set { _Mac = value; }
        }

		private string _ServerIP = "127.0.0.1";
		/// <summary>
		/// NVR Server IP
		/// </summary>
		public string Server
        {
            get { return _ServerIP; }
            set { _ServerIP = value; }
        }

		private int _Port = 34000;
		/// <summary>
		/// NVR 服務port，預設34000
		/// </summary>
		public int Port
        {
            get { return _Port; }
            set { _Port = value; }
        }

		private string _UserID = "admin";
		/// <summary>
		/// NVR login 使用者帳號
		/// </summary>
		public string UserID
        {
            get { return _UserID; }
            set { _UserID = value; }
        }

		private string _Password = "99999999";
		/// <summary>
		/// NVR login 使用者密碼
		/// </summary>
		public string Password
        {
            get { return _Password; }
            set { _Password = value; }
        }

		private bool _Connected = false;
		/// <summary>
		/// NVR Server 是否與本機端連通
		/// </summary>
		public bool Connected
        {
            get { return _Connected; }
        }

		/// <summary>
		/// Displays keyed by their ShowNo. Every frame dispatch looks a package up by fp.ShowNo,
		/// and packages whose ShowNo has no entry are skipped.
		/// </summary>
		private Dictionary<int, TxNVRDisplay> _dicDisplay = new Dictionary<int, TxNVRDisplay>();
		public Dictionary<int, TxNVRDisplay> dicDisplay
		{
			get { return _dicDisplay; }
		}

		/// <summary>
		/// Frame thread running FrameProc; _TheardVideoFlag keeps its loop alive and DisConnect
		/// clears it.
		/// </summary>
		private Thread _ThreadVideo = null;
		private bool _TheardVideoFlag = false;
		/// <summary>
		/// Selects which branch FrameProc runs. The initial Play_Open value is what makes IsOpen
		/// return false.
		/// </summary>
		private AlneNix.CTxTcp.PlayActionCode _PlayActionCode = AlneNix.CTxTcp.PlayActionCode.Play_Open;
		/// <summary>
		/// Serial number of the latest playback action. Open, Seek, SeekFrame, Play, Stop, Export
		/// and Close increment it. Forward, normal backward and seek playback only use packages
		/// whose ActionSN equals it.
		/// </summary>
		private int _ActionSN = 0;
		private Thread _ThreadSayHello = null;
		/// <summary>
		/// Set by the frame callbacks when a group is queued, and by DisConnect, to wake FrameProc
		/// from WaitOne.
		/// </summary>
		private AutoResetEvent _VideoEvent = new AutoResetEvent(false);
		/// <summary>
		/// Wakes SayHelloProc early from its one-second wait, so that a cleared _TheardFlag is
		/// noticed at once.
		/// </summary>
		private AutoResetEvent _SayHelloEvent = new AutoResetEvent(false);
		private bool _TheardFlag = false;

		private bool _IFrame_Only = false;

		/// <summary>
		/// 只抓I幀(不解MP4)
		/// </summary>
		public bool IFrame_Only
		{
			get
			{
				return _IFrame_Only;
			}
			set
			{
				_IFrame_Only = value;
			}
		}

        /// <summary>
        /// Chooses ConnectSSL over Connect inside Connect(). Only ConnectSSL sets it, and nothing
        /// in this class sets it back to false.
        /// </summary>
        bool _ssl = false;

        /// <summary>
        /// Current playback speed. Its underlying integer value is the beat multiplier that paces
        /// forward, backward and export playback.
        /// </summary>
        private PlaySpeed _playSpeed = PlaySpeed.X1;

        /// <summary>
        /// Action code from the previous Play call. Play clears the queues only when the new
        /// direction differs from this one.
        /// </summary>
        private PlayActionCode _prePlayActionCode = AlneNix.CTxTcp.PlayActionCode.Play_Sync_Forward;

        /// <summary>
        /// Time of the last package of the most recently queued group; ClearFrame resets it to 0.
        /// </summary>
        private int _LastReceiveFrameTime = 0;
        /// <summary>
        /// Group being assembled by the frame callbacks. It is replaced when a package carries
        /// SendOneFrame or SendStartFrame.
        /// </summary>
        private List<FramePackage> _fpBufferList = null;
        /// <summary>
        /// Counts groups handled by the forward and backward paths; ClearFrame resets it.
        /// </summary>
        private int _DecodeFrameCount = 0;

        /// <summary>
        /// When true, Seek leaves each display's background image in place instead of clearing it.
        /// </summary>
        public bool SmartSearchMode = false;

        /// <summary>
		/// Constructor 連建
		/// </summary>
		public TxNVRPlayer(IContainer container)
		{
			// Registering with the container makes the container dispose this component when the
			// container itself is disposed.
			container.Add(this);
			InitializeComponent();
            // The black-screen timer is created here but stays disabled until NoFrameBlackScreen
            // is set to true.
            InitBlackScreenTimer();
		}

		/// <summary>
		/// Constructor 連建
		/// </summary>
		public TxNVRPlayer()
		{
			//Required design components
			InitializeComponent();
            InitBlackScreenTimer();
        }

		/// <summary>
		/// Component overrid dispose(clear up objects)
		/// </summary>
		protected override void Dispose(bool disposing)
		{
            // Cleanup runs whether or not disposing is true, so the connection and the timer are
            // released even on the finalizer path.
            Cleanup();
            if (disposing)
			{
				if (components != null) 
				{
					components.Dispose();
				}
			}
			base.Dispose(disposing);
		}

		#region Component Designer generated code

        private IContainer components;

        private void InitializeComponent()
		{
			components = new System.ComponentModel.Container();
		}

		#endregion

		/// <summary>
		/// Disconnects first, so the close command and the thread shutdown happen before the timer
		/// is disposed.
		/// </summary>
		private void Cleanup()
		{
			DisConnect();
            ClearBlackScreenTimer();
        }

		/// <summary>
		/// TCP命令
		/// </summary>
		public CTxTcpCommands Cmd
		{
			get
			{
				// Null whenever no client exists, for example before Connect or after DisConnect.
				// Callers such as SayHelloProc test it before every use.
				if (_NVRClient != null && _NVRClient.Cmd != null) return _NVRClient.Cmd;
				return null;
			}
		}

		/// <summary>
		/// TCP 通訊協定分析
		/// </summary>
		public AlneNix.CTxTcpParser Parser
		{
			get
			{
				if (_NVRClient != null && _NVRClient.Parser != null) return _NVRClient.Parser;
				return null;
			}
		}

		/// <summary>
		/// 連線
		/// </summary>
		/// <param name="ip">NVR Server IP</param>
		/// <param name="port">NVR Service Port</param>
		/// <param name="uid">NVR 使用者帳號</param>
		/// <param name="pwd">NVR 使用者密碼</param>
		public void ConnectSSL(string ip, int port, string uid, string pwd)
		{
            // Records the SSL choice for Connect() and then goes through the normal connect path
            // with the given settings.
            _ssl = true;
            Connect(ip, port, uid, pwd);
        }

		/// <summary>
		/// 連線
		/// </summary>
		/// <param name="ip">NVR Server IP</param>
		/// <param name="port">NVR Service Port</param>
		/// <param name="uid">NVR 使用者帳號</param>
        /// <param name="pwd">NVR 使用者密碼</param>
        public void Connect(string ip, int port, string uid, string pwd)
        {
            // Stores the settings so that the parameterless Connect, and the public properties,
            // see the same values.
            _ServerIP = ip;
            _Port = port;
            _UserID = uid;
            _Password = pwd;
            
            Connect();

		}

		/// <summary>
		/// Builds a new client, wires its events, starts the frame thread and then opens the
		/// connection. The order matters: handlers and the thread exist before any response can
		/// arrive.
		/// </summary>
		public void Connect()
        {
            // Each call creates a new client object and a new frame thread.
            _NVRClient = new CTxTcp();
			// The connect-change handler raises OnConnected or OnDisconnected and starts or stops
			// the heartbeat thread.
			_NVRClient.OnConnectChange += new EH_TxTcp_ConnectChange(_NVRClient_OnConnectChange);

			// The parser handlers are attached before connecting, so a login response raised while
			// the connection is being made can be relayed.
			AddParserHandle();

			// The flag is raised before Start so that FrameProc enters its loop. With the initial
			// Play_Open code, each pass only swaps queues and waits.
			_TheardVideoFlag = true;
			_ThreadVideo = new Thread(new ThreadStart(FrameProc));
            _ThreadVideo.Name = "Video Frame Thread";
			_ThreadVideo.Start();

            if (_ssl)
            {
                _NVRClient.ConnectSSL(_ServerIP, _Port, _UserID, _Password);
            }
            else
            {
                _NVRClient.Connect(_ServerIP, _Port, _UserID, _Password);
            }
        }

		/// <summary>
		/// 斷線
		/// </summary>
		public void DisConnect()
		{
			// Close runs first, while the client still exists, so the close command can still be
			// sent to the server.
			Close();
			_TheardFlag = false;
			_TheardVideoFlag = false;
			// The events are set after both flags are cleared, so that threads blocked in WaitOne
			// wake up, re-check their flag and leave their loops.
			Thread.Sleep(100);
			_SayHelloEvent.Set();
			_VideoEvent.Set();

			// Handlers are removed before the client is disposed and the reference dropped, so no
			// parser callback reaches this object afterwards.
			if (_NVRClient != null)
			{
				_NVRClient.OnConnectChange -= new AlneNix.EH_TxTcp_ConnectChange(_NVRClient_OnConnectChange);
				RemoveParserHandle();
				_NVRClient.Dispose();
				_NVRClient = null;
			}
			
		}

		/// <summary>
		/// SayHello Thread Process
		/// </summary>
		private void SayHelloProc()
		{
			//PD_Say_Hello(PD_Get_SysTime)，便於查明命令有否遺失
			while (_TheardFlag)
			{
				if (Cmd != null)
				{
					Cmd.PD_Get_SysTime();
				}
				if (_TheardFlag) 
				{
					// The reset is skipped once the flag has been cleared, so a Set from
					// DisConnect is not undone and the wait returns at once.
					_SayHelloEvent.Reset();
				}
				// Times out after 1000 ms, which sets the heartbeat interval; a Set ends the wait
				// early.
				_SayHelloEvent.WaitOne(1000);
			}
		}

		/// <summary>
		/// Connect NVR Server 的 Event Handle
		/// </summary>
		public event EH_COM_OnConnected OnConnected = null;
		/// <summary>
		/// DisConnect NVR Server 的 Event Handle
		/// </summary>
		public event EH_COM_OnDisconnected OnDisconnected = null;
		

		/// <summary>
		/// Runs on the client's callback. Every transition to connected starts a new heartbeat
		/// thread, and every transition to disconnected stops it by clearing the flag and waking
		/// it.
		/// </summary>
		private void _NVRClient_OnConnectChange(CTxTcp client, bool Flag)
		{
            _Connected = Flag;
			if (_Connected)
			{
				if (OnConnected != null) OnConnected(this);

				_TheardFlag = true;
				_ThreadSayHello = new Thread(new ThreadStart(SayHelloProc));
                _ThreadSayHello.Name = "Say Hello Thread";
                _ThreadSayHello.Start();
			}
			else
			{
				if (OnDisconnected != null) OnDisconnected(this);
				_TheardFlag = false;
				_SayHelloEvent.Set();
			}
		}

		/// <summary>
		/// 搜查時間範圍內，報警時間
		/// </summary>
		/// <param name="RecNoList">報警錄影Channel列表</param>
		/// <param name="type">報警類型</param>
		/// <param name="mode">搜查模式</param>
		/// <param name="SeekTime">搜查時間</param>
		public void SearchAlarmLogTime(List<int> RecNoList, AlarmLogType type, PlaySeekMode mode, int SeekTime)
		{
			// An empty channel list sends nothing. The time range comes from the last storage list
			// response, not from the caller.
			if (RecNoList.Count == 0) return;
			if (_NVRClient != null && _NVRClient.Cmd != null)
			{
				_NVRClient.Cmd.NVR_SearchAlarmLogTime(RecNoList, type, _RecordInfo.StartTime, _RecordInfo.EndTime, SeekTime, mode);
			}
		}

		/// <summary>
		/// 移除指令解析handle
		/// </summary>
		private void RemoveParserHandle()
		{
			// Removing a new delegate instance works because delegate equality compares the target
			// object and the method. Each -= therefore undoes the matching += in AddParserHandle.
			if (_NVRClient != null && _NVRClient.Parser != null)
			{
				_NVRClient.Parser.OnResponseStorageMacList -= new EH_ResponseStorageMacList(Parser_OnResponseStorageMacList);
				_NVRClient.Parser.OnResponseVideoFrame -= new EH_ResponseVideoFrame(Parser_OnResponseVideoFrame);
				_NVRClient.Parser.OnResponseWorkMacList -= new EH_ResponseWorkMacList(Parser_OnResponseWorkMacList);
				_NVRClient.Parser.OnResponseScheduleList-= new EH_ResponseScheduleList(Parser_OnResponseScheduleList);
				_NVRClient.Parser.OnLoginResponse -= new EH_LoginResponse(Parser_OnLoginResponse);
				_NVRClient.Parser.OnResponseCameraName -= new EH_ResponseCameraName(Parser_OnResponseCameraName);
				_NVRClient.Parser.OnResponse_HDD_Cam_Status -= new EH_Response_HDD_Cam_Status(Parser_OnResponse_HDD_Cam_Status);
				_NVRClient.Parser.OnResponseAudioFrame2 -= new EH_ResponseAudioFrame(Parser_OnResponseAudioFrame);
				_NVRClient.Parser.OnResponseFilteredAlarmLog -= new EH_ResponseFilteredAlarmLog(Parser_OnResponseFilteredAlarmLog);
				_NVRClient.Parser.OnPlayResponse -= new EH_PlayResponse(Parser_OnPlayResponse);
				_NVRClient.Parser.OnResponseAlarmLogTime -= new EH_ResponseAlarmLogTime(Parser_OnResponseAlarmLogTime);
				_NVRClient.Parser.OnResponseRaid5Status -= new EH_ResponseRaid5Status(Parser_OnResponseRaid5Status);
				_NVRClient.Parser.OnResponseCardReaderLogInfo -= new EH_ResponseCardReaderLogInfo(Parser_OnResponseCardReaderLogInfo);
				_NVRClient.Parser.OnResponseCardReaderLogs -= new EH_ResponseCardReaderLogs(Parser_OnResponseCardReaderLogs);
				_NVRClient.Parser.OnResponseBlockTriggerTimes -= new EH_ResponseBlockTriggerTimes(Parser_OnResponseBlockTriggerTimes);
			}
		}

		/// <summary>
		/// 加入指令解析handle
		/// </summary>
		private void AddParserHandle()
		{
			// No null check is needed here because Connect creates the client just before calling
			// this method.
			_NVRClient.Parser.OnResponseStorageMacList += new EH_ResponseStorageMacList(Parser_OnResponseStorageMacList);
			_NVRClient.Parser.OnResponseVideoFrame += new EH_ResponseVideoFrame(Parser_OnResponseVideoFrame);
			_NVRClient.Parser.OnResponseWorkMacList += new EH_ResponseWorkMacList(Parser_OnResponseWorkMacList);
			_NVRClient.Parser.OnResponseScheduleList += new EH_ResponseScheduleList(Parser_OnResponseScheduleList);
			_NVRClient.Parser.OnLoginResponse += new EH_LoginResponse(Parser_OnLoginResponse);
			_NVRClient.Parser.OnResponseCameraName += new EH_ResponseCameraName(Parser_OnResponseCameraName);
			_NVRClient.Parser.OnResponse_HDD_Cam_Status += new EH_Response_HDD_Cam_Status(Parser_OnResponse_HDD_Cam_Status);
			_NVRClient.Parser.OnResponseAudioFrame2 += new EH_ResponseAudioFrame(Parser_OnResponseAudioFrame);
			_NVRClient.Parser.OnResponseFilteredAlarmLog += new EH_ResponseFilteredAlarmLog(Parser_OnResponseFilteredAlarmLog);
			_NVRClient.Parser.OnPlayResponse += new EH_PlayResponse(Parser_OnPlayResponse);
			_NVRClient.Parser.OnResponseAlarmLogTime += new EH_ResponseAlarmLogTime(Parser_OnResponseAlarmLogTime);
			_NVRClient.Parser.OnResponseRaid5Status += new EH_ResponseRaid5Status(Parser_OnResponseRaid5Status);
			_NVRClient.Parser.OnResponseCardReaderLogInfo += new EH_ResponseCardReaderLogInfo(Parser_OnResponseCardReaderLogInfo);
			_NVRClient.Parser.OnResponseCardReaderLogs += new EH_ResponseCardReaderLogs(Parser_OnResponseCardReaderLogs);
			_NVRClient.Parser.OnResponseBlockTriggerTimes += new EH_ResponseBlockTriggerTimes(Parser_OnResponseBlockTriggerTimes);
		}

		/// <summary>
		/// 回應讀卡機log
		/// </summary>
		public event EH_COM_ResponseCardReaderLogs OnResponseCardReaderLogs;
		/// <summary>
		/// Forwards card reader logs unchanged, with this player as the sender.
		/// </summary>
		private void Parser_OnResponseCardReaderLogs(CardReaderLogs cardReaderLogs)
		{
			if (OnResponseCardReaderLogs != null) OnResponseCardReaderLogs(this, cardReaderLogs);
		}

		/// <summary>
		/// 讀卡機log資訊
		/// </summary>
		public event EH_COM_ResponseCardReaderLogInfo OnResponseCardReaderLogInfo;
		private void Parser_OnResponseCardReaderLogInfo(CardReaderLogInfo info)
		{
			if (OnResponseCardReaderLogInfo != null) OnResponseCardReaderLogInfo(this, info);
		}

		/// <summary>
		/// 回應RAID5狀態
		/// </summary>
		public event EH_COM_ResponseRaid5Status OnResponseRaid5Status;
		/// <summary>
		/// Wraps the RAID info in event args before raising the event.
		/// </summary>
		private void Parser_OnResponseRaid5Status(HighPointInfo info)
		{
			HighPointInfoEventArgs e = new HighPointInfoEventArgs(info);

			if (OnResponseRaid5Status != null) OnResponseRaid5Status(this, e);
		}

		/// <summary>
		/// 回應搜查觸發時間列表
		/// </summary>
		public event EH_COM_ResponseBlockTriggerTimes OnResponseBlockTriggerTimes;
		private void Parser_OnResponseBlockTriggerTimes(CBlockSearchCondition condition, List<int> triggerTimes)
		{
			if (OnResponseBlockTriggerTimes != null) OnResponseBlockTriggerTimes(this, condition, triggerTimes);
		}

		/// <summary>
		/// 回應時間範圍內，報警時間
		/// </summary>
		public event EH_COM_ResponseAlarmLogTime OnAlarmLogTime = null;
		/// <summary>
		/// Relays one alarm log time found by SearchAlarmLogTime.
		/// </summary>
		private void Parser_OnResponseAlarmLogTime(int LogTime)
		{
			if (OnAlarmLogTime != null)
			{
				OnAlarmLogTime(this, LogTime);
			}
		}

		/// <summary>
		/// 回應播放訊息
		/// </summary>
		public event EH_COM_PlayResponse OnPlayResponse = null;
		/// <summary>
		/// Relays the server's play response code for a ShowNo and RecNo pair.
		/// </summary>
		private void Parser_OnPlayResponse(int ShowNo, int RecNo, byte code)
		{
			if (OnPlayResponse != null)
			{
				OnPlayResponse(this, ShowNo, RecNo, code);
			}
		}

		/// <summary>
		/// 回應搜查報警結果
		/// </summary>
		public event EH_COM_ResponseFilteredAlarmLog OnFilteredAlarmLog = null;
		/// <summary>
		/// Bundles one page of filtered alarm logs with its page numbers.
		/// </summary>
		void Parser_OnResponseFilteredAlarmLog(List<AlarmLogInfo> AlarmLogList, int CurrentPage, int LastPage)
		{
			AlarmLogEventArgs e = new AlarmLogEventArgs(AlarmLogList, CurrentPage, LastPage);

			if (OnFilteredAlarmLog != null)
			{
				OnFilteredAlarmLog(this, e);
			}
		}
        /// <summary>
		/// 回應音訊
		/// </summary>
		public event EH_COM_AudioFrame OnAudioFrame = null;
        /// <summary>
        /// The trailing four bytes of frame.Data hold the size of everything after the payload. The
        /// data is pinned so that the trailer and the FrameTail can be read by address.
        /// </summary>
        private void Parser_OnResponseAudioFrame(CTxTcpParser.AudioFrameInfo frame)
        {
            GCHandle VideoHandle = GCHandle.Alloc(frame.Data, GCHandleType.Pinned);
            try
            {
                FramePackage fp = new FramePackage();

                fp.type = TxEnum.PackageType.Audio;

                // At least four bytes are needed for the trailing size, and the length must fit
                // inside Data so that every offset read stays within the array.
                if (frame.Length < 4 || frame.Length > frame.Data.Length)
                    return;

                IntPtr pData = Marshal.UnsafeAddrOfPinnedArrayElement(frame.Data, 0);
                // Example: with Length 1000 and a trailing value of 40, the payload is bytes 0–959
                // and the FrameTail starts at offset 960.
                int iFrameSize = Marshal.ReadInt32(pData, frame.Length - 4);//分析TAG
                // A size smaller than the tail, or larger than the whole frame, cannot describe a
                // valid trailer, so the package is dropped.
                if (iFrameSize < TAIL_LENGTH || iFrameSize > frame.Length)
                    return;

                int iFrameDataSize = frame.Length - iFrameSize;
                fp.data = new byte[iFrameDataSize];
                Array.Copy(frame.Data, 0, fp.data, 0, iFrameDataSize);

                IntPtr TailPtr = IntPtr.Zero;
                // Pointer arithmetic follows the process bitness, so the tail address is computed
                // with 64-bit or 32-bit integers as needed.
                if (IntPtr.Size == 8)
                {
                    TailPtr = new IntPtr(pData.ToInt64() + iFrameDataSize);
                }
                else
                {
                    TailPtr = new IntPtr(pData.ToInt32() + iFrameDataSize);
                }
                fp.Tail = (FrameTail)Marshal.PtrToStructure(TailPtr, typeof(FrameTail));

                fp.ShowNo = frame.ShowNo;
                fp.RecNo = frame.RecNo;              
                fp.FrameIndex = frame.Index;
                fp.mac = frame.mac;
                fp.Mode = frame.Mode;
                fp.Time = frame.Time;
                fp.Flag = (PackageFlag)frame.Flag;
                fp.ActionSN = frame.ActionCode;
                fp.SecTick = frame.SecTick;

                // Audio packages share the buffer and the queue with video. A one-frame or start
                // flag begins a new group, so a half-built group is discarded when a new start
                // arrives.
                if ((fp.Flag & PackageFlag.SendOneFrame) == PackageFlag.SendOneFrame
                    || (fp.Flag & PackageFlag.SendStartFrame) == PackageFlag.SendStartFrame)
                {
                    _fpBufferList = new List<FramePackage>();
                }

                // Covers the first package after start-up when no start flag has been seen yet.
                if (_fpBufferList == null)
                {
                    _fpBufferList = new List<FramePackage>();
                }
                _fpBufferList.Add(fp);

                if ((fp.Flag & PackageFlag.SendOneFrame) == PackageFlag.SendOneFrame
                    || (fp.Flag & PackageFlag.SendEndFrame) == PackageFlag.SendEndFrame)
                {
                    lock (_SecordVideoFrameList)
                    {
                        _SecordVideoFrameList.Add(_fpBufferList);
                        _LastReceiveFrameTime = fp.Time;
                    }
                    // Signalled after the lock is released, so FrameProc can take the producer
                    // lock during its swap.
                    _VideoEvent.Set();
                }

                // OnAudioFrame is raised for every package, on the parser's thread, whether or not
                // its group is complete.
                FrameEventArgs e = new FrameEventArgs(fp);

                if (OnAudioFrame != null)
                {
                    OnAudioFrame(this, e);
                }
            }
            catch (Exception ex)
            {
                CLog.WriteLine(CLog.LogType.Error, "Parser_OnResponseAudioFrame Error! Message = {0}", ex.Message);
            }
            if (VideoHandle.IsAllocated)
            {
                VideoHandle.Free();
            }
        }

		/// <summary>
		/// 回應影像
		/// </summary>
		public event EH_COM_VideoFrame OnVideoFrame = null;
        /// <summary>
        /// Same layout as audio, but the bytes between the FrameTail and the trailing size hold
        /// tagged extra data. A frame of four bytes or fewer keeps a null data field and is still
        /// queued; the dispatch paths skip null data.
        /// </summary>
        private void Parser_OnResponseVideoFrame(CTxTcpParser.VideoFrameInfo frame)
        {
            GCHandle VideoHandle = GCHandle.Alloc(frame.Data, GCHandleType.Pinned);
            try
            {
                FramePackage fp = new FramePackage();

                fp.type = TxEnum.PackageType.Video;

                fp.ShowNo = frame.ShowNo;
                fp.RecNo = frame.RecNo;
                fp.IsKeyFrame = frame.IsKeyFrame;
                fp.FrameIndex = frame.Index;
                fp.mac = frame.mac;
                fp.Mode = frame.Mode;
                fp.Time = frame.Time;
                fp.Flag = (PackageFlag)frame.Flag;
                fp.ActionSN = frame.ActionCode;
                fp.SecTick = frame.SecTick;
                fp.Reverse = frame.Reverse;
                // Tag-derived fields are reset, so a frame without a given tag carries these
                // defaults rather than stale values.
                fp.CameraTampering = false;
                fp.ivsPoints = null;
                fp.motionEnhancedInfo = null;
                fp.lprInfos = null;
                fp.cardText = string.Empty;
                if (frame.Length > 4)
                {
                    if (frame.Length > frame.Data.Length)
                        return;

                    IntPtr pData = Marshal.UnsafeAddrOfPinnedArrayElement(frame.Data, 0);
                    int iFrameSize = Marshal.ReadInt32(pData, frame.Length - 4);//分析TAG
                    // Video requires room for the tail plus the four-byte size field itself,
                    // because the tag length computed below must not be negative.
                    if (iFrameSize < TAIL_LENGTH + 4 || iFrameSize > frame.Length)
                        return;

                    int iFrameDataSize = frame.Length - iFrameSize;
                    fp.data = new byte[iFrameDataSize];
                    Array.Copy(frame.Data, 0, fp.data, 0, iFrameDataSize);

                    IntPtr TailPtr = IntPtr.Zero;
                    if (IntPtr.Size == 8)
                    {
                        TailPtr = new IntPtr(pData.ToInt64() + iFrameDataSize);
                    }
                    else
                    {
                        TailPtr = new IntPtr(pData.ToInt32() + iFrameDataSize);
                    }
                    fp.Tail = (FrameTail)Marshal.PtrToStructure(TailPtr, typeof(FrameTail));


                    //分析TAG
                    int StartPos = iFrameDataSize + TAIL_LENGTH;
                    int len = iFrameSize - TAIL_LENGTH - 4;
                    ParseRecTags(frame.Data, StartPos, len, ref fp);
                }

                if ((fp.Flag & PackageFlag.SendOneFrame) == PackageFlag.SendOneFrame
                    || (fp.Flag & PackageFlag.SendStartFrame) == PackageFlag.SendStartFrame)
                {                    
                    _fpBufferList = new List<FramePackage>();
                }

                if (_fpBufferList == null)
                {
                    _fpBufferList = new List<FramePackage>();
                }
                _fpBufferList.Add(fp);

                if ((fp.Flag & PackageFlag.SendOneFrame) == PackageFlag.SendOneFrame
                    || (fp.Flag & PackageFlag.SendEndFrame) == PackageFlag.SendEndFrame)
                {
                    lock (_SecordVideoFrameList)
                    {
                        _SecordVideoFrameList.Add(_fpBufferList);
                        _LastReceiveFrameTime = fp.Time;
                    }
                    _VideoEvent.Set();
                }

                FrameEventArgs e = new FrameEventArgs(fp);

                if (OnVideoFrame != null)
                {
                    OnVideoFrame(this, e);
                }
            }
            catch (Exception ex)
            {
                CLog.WriteLine(CLog.LogType.Error, "Parser_OnResponseVideoFrame Error! Message = {0}", ex.Message);
            }
            if (VideoHandle.IsAllocated)
            {
                VideoHandle.Free();
            }
        }

        /// <summary>
        /// Reads a sequence of tags from a stream bounded to the tag block. Each tag is one id byte
        /// followed by a body. Ids with no parser are skipped with an int32 length. A read past the
        /// block throws EndOfStreamException, which the caller catches and logs, so that frame is
        /// neither queued nor raised.
        /// </summary>
        private void ParseRecTags(byte[] buf, int StartPos, int len, ref FramePackage fp)
        {
            using (System.IO.MemoryStream ms = new System.IO.MemoryStream(buf, StartPos, len))
            {
                using (System.IO.BinaryReader br = new System.IO.BinaryReader(ms))
                {
                    while (ms.Position < ms.Length)
                    {
                        byte recTag = br.ReadByte();
                        switch (recTag)
                        {
                            // Motion tags carry no length prefix; ParseTag_Motion starts straight
                            // with the rectangle count.
                            case 1:
                                ParseTag_Motion(br, ref fp);
                                break;
                            case 5:
                                ParseTag_CardText(br, ref fp);
                                break;
                            // This tag has an int32 that is read and discarded, then one flag byte
                            // where any non-zero value means true.
                            case 13:
                                br.ReadInt32();
                                fp.VideoNeedFilter = br.ReadByte() > 0 ? true : false;
                                break;
                            case 15:
                                ParseTag_IVSAlarm(br, ref fp);
                                break;
                            case 16:
                                ParseTag_MotionEnhancedAlarm(br, ref fp);
                                break;
                            case 18:
                                ParseTag_ROI_LPRInfo(br, ref fp);
                                break;
                            case 21:
                                ParseTag_microBlocks(br, ref fp);
                                break;
                            default:
                                // Skips the tag by its declared body length relative to the
                                // current position; parsing goes on with the next id byte.
                                int BlockLen = br.ReadInt32();
                                ms.Seek(BlockLen, System.IO.SeekOrigin.Current);
                                break;
                        }
                    }
                }
            }
        }
        /// <summary>
        /// Layout: int32 length (read but not used to seek), column and row count bytes stored as a
        /// Size, int16 frame width and height, then an int32 count followed by that many value
        /// bytes.
        /// </summary>
        private void ParseTag_microBlocks(System.IO.BinaryReader br, ref FramePackage fp)
        {
            fp.microBlocks = new CMicroBlocks();
            int blockLen = br.ReadInt32();

            int blockColumn = br.ReadByte();
            int blockRow = br.ReadByte();
            fp.microBlocks.blockSize = new Size(blockColumn, blockRow);

            int frameWidth = br.ReadInt16();
            int frameHeight = br.ReadInt16();
            fp.microBlocks.frameSize = new Size(frameWidth, frameHeight);

            int arrayLen = br.ReadInt32();
            fp.microBlocks.blockValues = new List<byte>(br.ReadBytes(arrayLen));
        }
        /// <summary>
        /// Layout: an int32 byte count followed by that many UTF-8 bytes.
        /// </summary>
        private void ParseTag_CardText(System.IO.BinaryReader br, ref FramePackage fp)
        {
            int len = br.ReadInt32();
            byte[] buffer = new byte[len];
            br.Read(buffer, 0, buffer.Length);
            fp.cardText = Encoding.UTF8.GetString(buffer);
        }
        /// <summary>
        /// Layout: int32 length (read only), a ROI count byte, then for each ROI a point count
        /// byte, int32 x and y pairs, a text length byte, UTF-16 text bytes and a detect flag.
        /// Example: a 4-point ROI with no text takes 1 + 32 + 1 + 1 = 35 bytes.
        /// </summary>
        private void ParseTag_ROI_LPRInfo(System.IO.BinaryReader br, ref FramePackage fp)
        {
            // The list is created only when absent, so repeated LPR tags in one frame add to the
            // same list.
            if (fp.lprInfos == null)
            {
                fp.lprInfos = new List<CLPRPointsInfo>();
            }

            int blockLen = br.ReadInt32();

            int ROI_Count = br.ReadByte();
            for (int ROI_index = 0; ROI_index < ROI_Count; ROI_index++)
            {
                List<Point> ROI_pointList = new List<Point>();
                int point_count = br.ReadByte();
                for (int i = 0; i < point_count; i++)
                {
                    int x = br.ReadInt32();
                    int y = br.ReadInt32();
                    ROI_pointList.Add(new Point(x, y));
                }
                string LPRstring = "";
                int LPR_ByteLength = br.ReadByte();
                if (LPR_ByteLength > 0)
                {
                    byte[] strBytes = br.ReadBytes(LPR_ByteLength);
                    LPRstring = Encoding.Unicode.GetString(strBytes, 0, strBytes.Length);
                }

				bool bln_IsDetect = br.ReadBoolean();
				
				fp.lprInfos.Add(new CLPRPointsInfo(ROI_pointList, LPRstring, bln_IsDetect));
            }
        }
        /// <summary>
        /// Layout: int32 length (read only), tampering flag, item count byte, then per item a type
        /// byte, a point count byte and int32 x and y pairs. Several polygons of one type collect
        /// under a single key.
        /// </summary>
        private void ParseTag_IVSAlarm(System.IO.BinaryReader br, ref FramePackage fp)
        {
            if (fp.ivsPoints == null)
            {
                fp.ivsPoints = new Dictionary<libIVSDataStruct.IVSTypes, List<Point[]>>();
            }
            int blockLen = br.ReadInt32();

            fp.CameraTampering = br.ReadBoolean();
            int ivsCount = br.ReadByte();
            for (int ivsIndex = 0; ivsIndex < ivsCount; ivsIndex++)
            {
                libIVSDataStruct.IVSTypes ivsType = (libIVSDataStruct.IVSTypes)br.ReadByte();
                if (fp.ivsPoints.ContainsKey(ivsType) == false)
                {
                    fp.ivsPoints.Add(ivsType, new List<Point[]>());
                }

                List<Point> pointList = new List<Point>();
                int point_count = br.ReadByte();
                for (int i = 0; i < point_count; i++)
                {
                    int x = br.ReadInt32();
                    int y = br.ReadInt32();
                    pointList.Add(new Point(x, y));
                }
                fp.ivsPoints[ivsType].Add(pointList.ToArray());
            }
        }
        /// <summary>
        /// One type byte applies to every object in the tag. Per object: four int32 edges, then a
        /// byte count of extra data. Only the first extra byte is used, as the mask flag for
        /// PeopleCounting or the flame type for Flame; other types read the bytes and ignore them.
        /// </summary>
        private void ParseTag_MotionEnhancedAlarm(System.IO.BinaryReader br, ref FramePackage fp)
        {
            if (fp.motionEnhancedInfo == null)
            {
                fp.motionEnhancedInfo = new Dictionary<libIVSDataStruct.IVSTypes, List<libIVSDataStruct.CObjectRectInfo>>();
            }
            int blockLen = br.ReadInt32();

            libIVSDataStruct.IVSTypes ivsType = (libIVSDataStruct.IVSTypes)br.ReadByte();
            if (fp.motionEnhancedInfo.ContainsKey(ivsType) == false)
            {
                fp.motionEnhancedInfo.Add(ivsType, new List<libIVSDataStruct.CObjectRectInfo>());
            }

            int Count = br.ReadByte();
            for (int i = 0; i < Count; i++)
            {
                libIVSDataStruct.CObjectRectInfo info = new libIVSDataStruct.CObjectRectInfo(ivsType);
                int left = br.ReadInt32();
                int top = br.ReadInt32();
                int right = br.ReadInt32();
                int bottom = br.ReadInt32();
                // Edges are sent as left, top, right and bottom; FromLTRB turns them into a
                // Rectangle whose width is right - left.
                info.objectRect = Rectangle.FromLTRB(left, top, right, bottom);
                int byteLength = br.ReadByte();
                if (byteLength > 0)
                {
                    byte[] Bytes = br.ReadBytes(byteLength);
                    switch (ivsType)
                    {
                        case libIVSDataStruct.IVSTypes.PeopleCounting:
                            info.isMask = Bytes[0] > 0;
                            break;
                        case libIVSDataStruct.IVSTypes.Flame:
                            info.flameType = (libIVSDataStruct.CObjectRectInfo.FlameROITypes)Bytes[0];
                            break;
                    }
                }
                fp.motionEnhancedInfo[ivsType].Add(info);
            }
        }
        /// <summary>
        /// An int16 rectangle count followed by four int32 edges per rectangle. A count of zero or
        /// less leaves RectList null rather than an empty list.
        /// </summary>
        private void ParseTag_Motion(System.IO.BinaryReader br, ref FramePackage fp)
        {
            List<Rectangle> RectList = null;

            short y_cnt = br.ReadInt16();
            if (y_cnt > 0)
            {
                RectList = new List<Rectangle>();
            }
            for (short y_i = 0; y_i < y_cnt; y_i++)
            {
                
                int left = br.ReadInt32();
                int top = br.ReadInt32();
                int right = br.ReadInt32();
                int bottom = br.ReadInt32();

                Rectangle rect = Rectangle.FromLTRB(left, top, right, bottom);
                RectList.Add(rect);
            }
            fp.RectList = RectList;
        }

		/// <summary>
		/// 回應ShowNo和RecNo的硬碟及監視器狀態資訊event
		/// </summary>
		public event EH_COM_HDD_Cam_Status OnHDD_Cam_Status = null;
		private void Parser_OnResponse_HDD_Cam_Status(List<TxStruct.ResponseHDStatusInfo> HDList, List<TxStruct.ResponseCameraStatusInfo> CameraList, bool IsCycleing, byte SpaceUnit,byte nvr_connect_num,byte nvr_player_num)
		{
			// True as soon as any camera reports Record, and the loop stops at the first one
			// found.
			bool IsManualRecording = false;

			foreach (TxStruct.ResponseCameraStatusInfo cam in CameraList)
			{
				if (cam.Record == true)
				{
					IsManualRecording = true;
					break;
				}				 
			}

			HDD_Cam_StatusEventArgs e = new HDD_Cam_StatusEventArgs(HDList, CameraList, IsCycleing, SpaceUnit, IsManualRecording, nvr_connect_num, nvr_player_num);

			if (OnHDD_Cam_Status != null) OnHDD_Cam_Status(this, e);
		}

		/// <summary>
		/// 收到NVR的名稱
		/// </summary>
		/// <param name="strmID">ShowNo</param>
		/// <param name="name">NVR名稱</param>
		private void Parser_OnResponseCameraName(byte strmID, string name)
		{
			// The stream id is ignored; the last name received becomes NVRName.
			_NVRName = name;
        }

		/// <summary>
		/// 收到應該錄影時段列表
		/// </summary>
		public event EH_COM_ScheduleMacList OnScheduleList = null;
		void Parser_OnResponseScheduleList(List<ScheduleInfo> SchList)
		{
			ScheduleMacListEventArgs e = new ScheduleMacListEventArgs(SchList);

			if (OnScheduleList != null)
			{
				OnScheduleList(this, e);
			}
		}

		/// <summary>
		/// 收到工作錄影列表
		/// </summary>
		public event EH_COM_WorkMacList OnWorkMacList = null;
		/// <summary>
		/// Cached in _WorkRecNoList before the event is raised, so handlers can also read
		/// WorkRecNoList.
		/// </summary>
		void Parser_OnResponseWorkMacList(List<RecordInfo> WorkMacList)
		{
			WorkMacListEventArgs e = new WorkMacListEventArgs(WorkMacList);
			_WorkRecNoList = e;
			if (OnWorkMacList != null)
			{
				OnWorkMacList(this, e);
			}
		}

		/// <summary>
		/// 收到時間範圍內，所有錄影資訊
		/// </summary>
		public event EH_COM_StorageMacList OnStorageMacList = null;
		/// <summary>
		/// Cached before raising, so SearchAlarmLogTime later uses this response's StartTime and
		/// EndTime.
		/// </summary>
		void Parser_OnResponseStorageMacList(int StartTime, int EndTime, List<StorageMacInfo> StorageMacList)
		{
            StorageMacListEventArgs e = new StorageMacListEventArgs(StartTime, EndTime, StorageMacList);
			_RecordInfo = e;
			if (OnStorageMacList != null)
			{
				OnStorageMacList(this, e);
			}
		}

		/// <summary>
		/// 收到登入檢查結果
		/// </summary>
		public event EH_COM_Login OnLogin = null;		
		private void Parser_OnLoginResponse(bool LoginOK)
		{
			if (OnLogin != null) OnLogin(this, new LoginEventArgs(LoginOK));
		}

		/// <summary>
		/// 是否開啟此播放頁面
		/// </summary>
		public bool IsOpen
		{
			// Only the initial Play_Open code counts as not open; after any playback command this
			// stays true, including after Close and Stop.
			get
			{
				return _PlayActionCode != AlneNix.CTxTcp.PlayActionCode.Play_Open;
			}
		}

		/// <summary>
		/// 開啟頻道
		/// </summary>
		/// <param name="StartTime">播放起始時間</param>
		/// <param name="EndTime">播放終止時間</param>
		/// <param name="SeekTime">Seek時間</param>
		public void Open(int StartTime, int EndTime, int SeekTime)
		{
            //同時開啟多頻道
			if (_NVRClient == null || _NVRClient.Cmd == null) return;
			// Nothing is sent without at least one registered display, because the play list is
			// built from _dicDisplay.
			if (_dicDisplay.Count == 0) return;

            // A new serial makes the dispatch paths ignore packages still arriving for earlier
            // actions.
            _ActionSN++;

            SyncPlayInfo playinfo = new SyncPlayInfo();
            playinfo.PlayList = GetSyncPlayList();
            playinfo.SeekTime = SeekTime;
            playinfo.ActionSN = _ActionSN;
            playinfo.StartTime = StartTime;
            playinfo.EndTime = EndTime;

            // FrameProc has no work for Play_Sync_Open, so queued groups wait until a later
            // command changes the code.
            _PlayActionCode = PlayActionCode.Play_Sync_Open;
			_NVRClient.Cmd.NVR_SetPlayActionSync(_PlayActionCode, playinfo);
        }

        /// <summary>
		/// 變更顯示清單(換頻道)
		/// </summary>
		public void ChangeShowNo()
        {
            // Sends the current display list under the existing serial, so frames already in
            // flight keep matching.
            if(_NVRClient == null || _NVRClient.Cmd == null)return;
            if(_dicDisplay.Count == 0)return;
            SyncPlayInfo playinfo = new SyncPlayInfo();
            playinfo.PlayList = GetSyncPlayList();
            playinfo.ActionSN = _ActionSN;
            _NVRClient.Cmd.NVR_SetPlayActionSync(PlayActionCode.Play_Sync_ChangeShowNo, playinfo);        
        }
        
		/// <summary>
		/// NVR加入頻道
		/// </summary>
		/// <param name="sps"></param>
        public void AddCamera(List<SyncPlay> sps)
        {
			if (_NVRClient == null || _NVRClient.Cmd == null) return;
			if (_dicDisplay.Count == 0 || sps.Count == 0) return;
			// Only displays already registered are marked. Unmarked ShowNo values are still sent,
			// and packages for them are skipped locally.
			foreach (SyncPlay sp in sps)
			{
				if (_dicDisplay.ContainsKey(sp.ShowNo) == true)
				{
					// While IsDisplay is true, forward and key-frame backward playback hand frames
					// to this display instead of clearing its background.
					_dicDisplay[sp.ShowNo].IsDisplay = true;
				}
			}
			SyncPlayInfo playinfo = new SyncPlayInfo();
			playinfo.PlayList = sps;
			playinfo.ActionSN = _ActionSN;
			_NVRClient.Cmd.NVR_SetPlayActionSync(PlayActionCode.Play_Sync_Add, playinfo);
        }

		/// <summary>
		/// NVR移除頻道
		/// </summary>
		/// <param name="sps"></param>
        public void RemoveCamera(List<SyncPlay> sps)
        {
			if (_NVRClient == null || _NVRClient.Cmd == null) return;
			if (_dicDisplay.Count == 0 || sps.Count == 0) return;
			foreach (SyncPlay sp in sps)
			{
				if (_dicDisplay.ContainsKey(sp.ShowNo) == true)
				{
					// Displays marked hidden get ClearBackgroundImg instead of frames in forward
					// and key-frame backward playback.
					_dicDisplay[sp.ShowNo].IsDisplay = false;
				}
			}
			SyncPlayInfo playinfo = new SyncPlayInfo();
			playinfo.PlayList = sps;
			playinfo.ActionSN = _ActionSN;
			_NVRClient.Cmd.NVR_SetPlayActionSync(PlayActionCode.Play_Sync_Remove, playinfo);
        }
        public void ExportPrivacy(int SeekTime)
        {
            // Privacy export passes 30 fps, but the privacy path below calls ExportStart without a
            // frame rate.
            Export(SeekTime, 30, true);
        }
        public void Export(int SeekTime, int fps)
		{
            Export(SeekTime, fps, false);
        }
        private void Export(int SeekTime, int fps, bool isPrivacy)
        {
            // Queued frames are cleared before the connection checks, so an export request with no
            // client still drops them.
            ClearFrame();

            if (_NVRClient == null || _NVRClient.Cmd == null) return;

			if (_dicDisplay.Count == 0) return;

            // Every registered display starts exporting before the command is sent, so the first
            // export frames have somewhere to go.
            foreach (TxNVRDisplay display in _dicDisplay.Values)
            {
                if (isPrivacy)
                {
                    display.ExportStart();
                }
                else
                {
                    display.ExportStart(fps);
                }
            }
            _ActionSN++;
			SyncPlayInfo playinfo = new SyncPlayInfo();
			playinfo.SeekTime = SeekTime;
			playinfo.ActionSN = _ActionSN;
			// Play_Sync_Export makes FrameProc route groups to ProcSyncPlayExport, and Stop then
			// ends the export on each display.
			_PlayActionCode = PlayActionCode.Play_Sync_Export;
			_NVRClient.Cmd.NVR_SetPlayActionSync(_PlayActionCode, playinfo);
            //匯出時直接跳成32x播放速度
			ChangeSpeed(AlneNix.TxEnum.PlaySpeed.X32);
        }

		/// <summary>
		/// Builds one entry per registered display from its ShowNo, RecNo and MAC, in dictionary
		/// enumeration order.
		/// </summary>
		private List<SyncPlay> GetSyncPlayList()
		{
			List<SyncPlay> sps = new List<SyncPlay>();
			SyncPlay syncplay;
			foreach (TxNVRDisplay display in _dicDisplay.Values)
			{
				syncplay = new SyncPlay();
				syncplay.ShowNo = display.ShowNo;
				syncplay.RecNo = display.RecNo;
				syncplay.MAC = display.MAC;
				sps.Add(syncplay);
			}
			return sps;
		}

		/// <summary>
		/// 關閉頻道
		/// </summary>
		public void Close()
		{
			// Queues are cleared even when not connected; the close command needs a client and at
			// least one display.
			ClearFrame();
			if (_NVRClient == null || _NVRClient.Cmd == null) return;
			if (_dicDisplay.Count == 0) return;
            _ActionSN++;
			SyncPlayInfo playinfo = new SyncPlayInfo();
			playinfo.ActionSN = _ActionSN;
			playinfo.PlayList = GetSyncPlayList();
            _PlayActionCode = PlayActionCode.Play_Sync_Close;
            // The close command names every current display. The pause after sending gives
            // in-flight frames time to arrive before the displays are unregistered.
            _NVRClient.Cmd.NVR_SetPlayActionSync(_PlayActionCode, playinfo);            System.Threading.Thread.Sleep(300);

            // All displays are unregistered, so AddNVRDisplay must be called again before Open
            // will send anything.
            ClearNVRDisplay();

            System.Threading.Thread.Sleep(100);
        }

		/// <summary>
		/// Seek
		/// </summary>
		/// <param name="SeekTime">Seek時間</param>
		public void Seek(int SeekTime)
		{			
			// The forward path's current group is discarded along with both queues, so no frame
			// from before the seek is drawn.
			_FrameQueue.Clear();
			ClearFrame();
			// Smart search mode keeps the existing background images while seeking.
			if (SmartSearchMode == false)
			{
				foreach (TxNVRDisplay display in _dicDisplay.Values)
				{
					display.ClearBackgroundImg();
				}
			}
			if (_NVRClient == null || _NVRClient.Cmd == null) return;
			if (_dicDisplay.Count == 0) return;
            _ActionSN++;
			SyncPlayInfo playinfo = new SyncPlayInfo();
			playinfo.PlayList = GetSyncPlayList();
			playinfo.SeekTime = SeekTime;
			playinfo.ActionSN = _ActionSN;
            _PlayActionCode = PlayActionCode.Play_Sync_Seek;
			_NVRClient.Cmd.NVR_SetPlayActionSync(_PlayActionCode, playinfo);
        }

        /// <summary>
		/// SeekFrame
		/// </summary>
		/// <param name="SeekTime">Seek時間</param>
		public void SeekFrame(int SeekTime, AlneNix.TxEnum.PlaySeekMode sm,int frameIndex)
        {
            // Like Seek, but the frame index travels in the StartTime field and the seek mode is
            // sent as well. Both the clearing and the serial bump happen before the request goes
            // out.
            ClearFrame();
            _FrameQueue.Clear();
            if (_NVRClient == null || _NVRClient.Cmd == null) return;
            if (_dicDisplay.Count == 0) return;

            _ActionSN++;
            SyncPlayInfo playinfo = new SyncPlayInfo();
            playinfo.PlayList = GetSyncPlayList();
            playinfo.SeekTime = SeekTime;
            playinfo.SeekMode = sm;
            playinfo.StartTime = frameIndex;
            playinfo.ActionSN = _ActionSN;

            _PlayActionCode = PlayActionCode.Play_Sync_SeekFrame;
            _NVRClient.Cmd.NVR_SetPlayActionSync(_PlayActionCode, playinfo);

        }

        /// <summary>
		/// Play
		/// </summary>
		/// <param name="Way">播放方向</param>
		public void Play(int SeekTime, AlneNix.TxEnum.PlaybackWay Way)
		{

            // A direction outside these three cases keeps the previous action code.
            switch (Way)
            {
                case PlaybackWay.Forward:
                    _PlayActionCode = PlayActionCode.Play_Sync_Forward;
                    break;
                case PlaybackWay.Backward:
                    _PlayActionCode = PlayActionCode.Play_Sync_Backward;
                    break;
                case PlaybackWay.Pause:
                    _PlayActionCode = PlayActionCode.Play_Sync_Pause;
                    break;
            }

            // Example: Forward then Forward again keeps the queues; Forward then Backward clears
            // them, because queued packages were produced for the other direction.
            if (_prePlayActionCode != _PlayActionCode)
            {
                _FrameQueue.Clear();
                ClearFrame();
                _prePlayActionCode = _PlayActionCode;
            }

            if (_NVRClient == null || _NVRClient.Cmd == null) return;
			if (_dicDisplay.Count == 0) return;
            _ActionSN++;
			SyncPlayInfo playinfo = new SyncPlayInfo();
			playinfo.SeekTime = SeekTime;
			playinfo.ActionSN = _ActionSN;
			// The I-frame-only setting goes to the server as well; ProcSyncPlayForward also
			// filters locally on it.
			playinfo.I_Frame_Only = _IFrame_Only;

			_NVRClient.Cmd.NVR_SetPlayActionSync(_PlayActionCode, playinfo);
            
		}

		/// <summary>
		/// Pause
		/// </summary>
		public void Pause()
		{            
			if (_NVRClient == null || _NVRClient.Cmd == null) return;
			if (_dicDisplay.Count == 0) return;
			// The serial is not incremented, and FrameProc has no pause branch, so queued groups
			// stay where they are until another command.
			SyncPlayInfo playinfo = new SyncPlayInfo();
			playinfo.ActionSN = _ActionSN;
			_PlayActionCode = PlayActionCode.Play_Sync_Pause;
            
            _NVRClient.Cmd.NVR_SetPlayActionSync(_PlayActionCode, playinfo);
        }

		/// <summary>
		/// Stop
		/// </summary>
		public void Stop()
		{
			if (_NVRClient == null || _NVRClient.Cmd == null) return;
			if (_dicDisplay.Count == 0) return;
			// During export, stopping ends each display's export. Otherwise each display is reset
			// to its background image and queued frames are dropped.
			if (_PlayActionCode == PlayActionCode.Play_Sync_Export)
			{
				foreach (TxNVRDisplay display in _dicDisplay.Values)
				{
					display.ExportStop();
				}
			}
			else
			{
                foreach (TxNVRDisplay display in _dicDisplay.Values)
                {
                    display.DrawBackgroundImage();
                }
                ClearFrame();
			}
            _ActionSN++;
			SyncPlayInfo playinfo = new SyncPlayInfo();
			playinfo.ActionSN = _ActionSN;
			_PlayActionCode = PlayActionCode.Play_Sync_Stop;
			_NVRClient.Cmd.NVR_SetPlayActionSync(_PlayActionCode, playinfo);
		}

		/// <summary>
		/// 變更播放速度
		/// </summary>
		/// <param name="speed">播放速度</param>
		public void ChangeSpeed(AlneNix.TxEnum.PlaySpeed speed)
		{
			// The serial is reused, so packages already queued keep matching after the speed
			// change.
			SyncPlayInfo playinfo = new SyncPlayInfo();

			playinfo.ActionSN = _ActionSN;
			playinfo.I_Frame_Only = _IFrame_Only;
            _playSpeed = speed;
			// Display speeds and _playSpeed are updated even without a client, so pacing uses the
			// new speed at once.
			foreach (TxNVRDisplay display in _dicDisplay.Values)
            {
                display.Speed = speed;
            }

            if (_NVRClient != null)
			{
				// Speeds outside the listed cases update local state but send no command.
				switch (speed)
				{
					case PlaySpeed.X1:
						_NVRClient.Cmd.NVR_SetPlayActionSync(PlayActionCode.Play_Sync_Speed_1, playinfo);
						break;
					case PlaySpeed.X2:
						_NVRClient.Cmd.NVR_SetPlayActionSync(PlayActionCode.Play_Sync_Speed_2, playinfo);
						break;
					case PlaySpeed.X4:
						_NVRClient.Cmd.NVR_SetPlayActionSync(PlayActionCode.Play_Sync_Speed_4, playinfo);
						break;
					case PlaySpeed.X8:
						_NVRClient.Cmd.NVR_SetPlayActionSync(PlayActionCode.Play_Sync_Speed_8, playinfo);
						break;
					case PlaySpeed.X16:
						_NVRClient.Cmd.NVR_SetPlayActionSync(PlayActionCode.Play_Sync_Speed_16, playinfo);
						break;
					case PlaySpeed.X32:
						_NVRClient.Cmd.NVR_SetPlayActionSync(PlayActionCode.Play_Sync_Speed_32, playinfo);
						break;
					case PlaySpeed.X64:
						_NVRClient.Cmd.NVR_SetPlayActionSync(PlayActionCode.Play_Sync_Speed_64, playinfo);
						break;
				}
			}
			// Groups queued before the change are dropped.
			ClearFrame();
		}

		/// <summary>
		/// Acknowledges video up to SeekTime for all displays under the current serial, without
		/// starting a new action.
		/// </summary>
		public void Ack(int SeekTime)
		{
			if (_NVRClient == null || _NVRClient.Cmd == null) return;
			if (_dicDisplay.Count == 0) return;
			SyncPlayInfo playinfo = new SyncPlayInfo();
			playinfo.I_Frame_Only = _IFrame_Only;
			playinfo.SeekTime = SeekTime;
			playinfo.PlayList = GetSyncPlayList();
			playinfo.ActionSN = _ActionSN;
			_NVRClient.Cmd.NVR_SetPlayActionSync(PlayActionCode.Play_Sync_VideoAck, playinfo);
		}

		/// <summary>
		/// Resets counters, empties both queues and asks each display to drop its own buffered
		/// frames. It does not touch _FrameQueue, which Seek, SeekFrame and Play clear themselves.
		/// </summary>
		private void ClearFrame()
		{
			_DecodeFrameCount = 0;
			_LastReceiveFrameTime = 0;
			_FirstVideoFrameList.Clear();
			_SecordVideoFrameList.Clear();
			foreach (TxNVRDisplay display in _dicDisplay.Values)
			{
				display.ClearFrame();
			}			
		}

		/// <summary>
		/// 播放位置改變事件
		/// </summary>
		public event EH_COM_ChangePosition OnChangePosition = null;

		/// <summary>
		/// Frame thread loop. Each pass refills the consumer list if needed and handles groups by
		/// action code: forward, backward and export drain every group; seek handles one group per
		/// pass. The thread then sleeps until a callback or DisConnect sets _VideoEvent.
		/// </summary>
		private void FrameProc()
		{
            long ticksPerSecond = 0;
            // The performance counter frequency is read once; it sets the per-slice tick budget
            // for the whole run.
            CAdvanceTimer.QueryPerformanceFrequency(ref ticksPerSecond);

            int mpf = 20;
            long NextFrameTick = 0;

            long maxFrameTickDiff = ticksPerSecond / NUM_SEC_SPLIT;

            while (_TheardVideoFlag)
			{                
                SwapVideoFrameQueue();
                NextFrameTick += maxFrameTickDiff;

                // Recomputed every pass, so a speed change takes effect on the next pass.
                mpf = 1000 * Convert.ToInt32(_playSpeed) / NUM_SEC_SPLIT;
                switch (_PlayActionCode)
                {
                    case AlneNix.CTxTcp.PlayActionCode.Play_Sync_Open:
                        break;
                    case AlneNix.CTxTcp.PlayActionCode.Play_Sync_Seek:
                        ProcSyncSeek(mpf);
                        break;
                    case AlneNix.CTxTcp.PlayActionCode.Play_Sync_SeekFrame:
                        ProcSyncSeekFrame(mpf);
                        break;
                    case AlneNix.CTxTcp.PlayActionCode.Play_Sync_Forward:
                        // Runs until the consumer list is empty. Each call plays at most one group
                        // and stops early if the action code changes.
                        while (_FirstVideoFrameList.Count > 0 && _TheardVideoFlag)
                        {
                            ProcSyncPlayForward(mpf);
                        }
                        break;
                    case AlneNix.CTxTcp.PlayActionCode.Play_Sync_Backward:
                        while (_FirstVideoFrameList.Count > 0 && _TheardVideoFlag)
                        {
                            ProcSyncPlayBackward(mpf);
                        }
                        break;
                    case AlneNix.CTxTcp.PlayActionCode.Play_Sync_Export:
                        while (_FirstVideoFrameList.Count > 0 && _TheardVideoFlag)
                        {
                            ProcSyncPlayExport(ticksPerSecond);
                        }
                        break;
                }                
                // The event is reset only when nothing is waiting in the producer list. A group
                // queued before this check therefore makes WaitOne return immediately instead of
                // being missed.
                lock (_SecordVideoFrameList)
                {
                    if (_SecordVideoFrameList.Count == 0 && _TheardVideoFlag)
                    {
                        _VideoEvent.Reset();
                    }
                }

                _VideoEvent.WaitOne();
            }
		}

        /// <summary>
        /// 回應匯出超出範圍
        /// </summary>
        public event EH_COM_AviExportOutOfRange OnAviExportOutOfRange = null;
        /// <summary>
        /// Takes one group. It raises OnAviExportOutOfRange for packages carrying that flag, and
        /// passes Show-flagged packages with data to the display's export. It then sleeps out the
        /// rest of a 1000/beat ms slot.
        /// </summary>
        private void ProcSyncPlayExport(long TicksPerSecond)
        {
            CAdvanceTimer adt = new CAdvanceTimer();
            try
            {
                long beat = Convert.ToInt64(_playSpeed);
                adt.Start();
                List<FramePackage> fpglist = new List<FramePackage>();
                lock (_FirstVideoFrameList)
                {
                    if (_FirstVideoFrameList.Count > 0)
                    {
                        fpglist = _FirstVideoFrameList[0];
                        _FirstVideoFrameList.RemoveAt(0);
                    }
                }

                FramePackage fp = new FramePackage();
                while (fpglist.Count > 0)
                {
                    fp = fpglist[0];
                    // The out-of-range event passes the display's list of exported files, so the
                    // handler sees what has been written so far.
                    if ((fp.Flag & PackageFlag.AviExportOutOfRange) == PackageFlag.AviExportOutOfRange)
                    {
                        if (_dicDisplay.ContainsKey(fp.ShowNo))
                        {
                            if (OnAviExportOutOfRange != null)
                            {
                                OnAviExportOutOfRange(this, fp.RecNo, _dicDisplay[fp.ShowNo].AviExportFileList);
                            }
                        }
                    }
                    else if ((fp.Flag & PackageFlag.Show) == PackageFlag.Show)
                    {
                        if (OnChangePosition != null)
                        {
                            OnChangePosition(this, fp.Time, AlneNix.CNVRTime.TimeStampToFormat(fp.Time, "yyyy/MM/dd HH:mm:ss"), fp.RecNo);
                        }
                        if (fp.data != null && _dicDisplay.ContainsKey(fp.ShowNo))
                        {                            
                            _dicDisplay[fp.ShowNo].AddExportFrame(fp);                            
                        }
                    }
                    fpglist.RemoveAt(0);
                    Thread.Sleep(0);
                }

                // Integer division: with an underlying speed value of 32 the slot is 1000 / 32 =
                // 31 ms, and if the group took 10 ms the thread sleeps 21 ms.
                double process = 1000 / beat - adt.GetElapsedTime(1000);
                if (process >= 1)
                {
                    Thread.Sleep((int)process);
                }
            }
            catch (Exception ex)
            {
                CLog.WriteLine(CLog.LogType.Error, "TxNVRPlayer->ProcSyncPlayExport:{0}", ex.Message);
            }
        }

        /// <summary>
        /// 回應播放超出範圍
        /// </summary>
        public event EH_COM_OutOfRange OnOutOfRange = null;
        
        /// <summary>
        /// Plays one group backward in one of two modes. With exactly one display at X1, X2 or X4,
        /// decoded frames are drawn on time. Otherwise only key frames are passed on as they fall
        /// due.
        /// </summary>
        private void ProcSyncPlayBackward(int mpf)
        {
            CAdvanceTimer adt = new CAdvanceTimer();
            try
            {
                adt.Start();
                long beat = Convert.ToInt64(_playSpeed);

                List<FramePackage> fpglist = new List<FramePackage>();
                lock (_FirstVideoFrameList)
                {
                    if (_FirstVideoFrameList.Count > 0)
                    {
                        fpglist = _FirstVideoFrameList[0];
                        _FirstVideoFrameList.RemoveAt(0);
                    }
                }
                FramePackage fp = new FramePackage();
                bool IsNormalPlayBackWard = false;
                TxNVRDisplay display = null;
                if (fpglist.Count > 0)
                {
                    fp = fpglist[0];
                    if (_dicDisplay.ContainsKey(fp.ShowNo))
                    {
                        display = _dicDisplay[fp.ShowNo];
                    }
                }
                // Normal backward playback needs a single display and one of the three slowest
                // speeds; every other combination uses the key-frame path.
                switch (_playSpeed)
                {
                    case PlaySpeed.X1:
                    case PlaySpeed.X2:
                    case PlaySpeed.X4:
                        if (_dicDisplay.Count == 1)
                        {
                            IsNormalPlayBackWard = true;
                        }
                        break;
                }
                if (IsNormalPlayBackWard)
                {
                    //此時DisPlayList中的FramePackage先全部放到該顯示畫面的frameDecList中
                    //再依據FramePackage的SecTick來判斷要不要解該fp的資料
                    //再把解完的fp一個一個放到displayList中
                    //再放到BmpList中

                    if (display != null)
                    {
                        for (int i = 0; i < fpglist.Count; i++)
                        {
                            // Every package with data and the current serial is handed over; the
                            // display decodes them and returns the order to draw them in.
                            if (fpglist[i].data != null && _ActionSN == fpglist[i].ActionSN)
                            {
                                display.AddVideoFrame(fpglist[i], _RenderSync);
                            }
                        }
                        //這裡等待decoder解碼完畢之後，回傳顯示清單。
                        List<TxNVRDisplay.CDisplayInfo> displaylist = null;
                        while (true)
                        {
                            displaylist = display.GetDisplayList();
                            if (displaylist != null) break;
                            // _adtPB1 was started by the previous group's drawing, so this caps
                            // the wait at one second measured from that start.
                            if (_adtPB1.GetElapsedTime(1000) >= 1000) break;//最多等待1秒，防止中斷。
                            Thread.Sleep(0);
                        }
                        if (displaylist == null)
                        {
                            return;
                        }
                        _adtPB1.Start();
                        while (displaylist.Count > 0)
                        {
                            var di = displaylist[0];
                            // A frame is drawn once its SecTick is no later than elapsed
                            // milliseconds times the beat. Example: with beat 2, SecTick 500 is
                            // drawn after 250 ms.
                            if (di.SecTick <= _adtPB1.GetElapsedTime(1000) * beat)
                            {
                                display.DrawToPictureBox(di, _RenderSync);

                                if (OnChangePosition != null)
                                {
                                    // The reported time comes from the drawn frame's tail, while
                                    // RecNo comes from the group's first package.
                                    OnChangePosition(this, di.Tail.UTCTime, AlneNix.CNVRTime.TimeStampToFormat(di.Tail.UTCTime, "yyyy/MM/dd HH:mm:ss"), fp.RecNo);
                                }
                                displaylist.RemoveAt(0);
                            }
                            Thread.Sleep(0);
                        }
                        displaylist.Clear();

                        double process = 1000 / beat - _adtPB1.GetElapsedTime(1000);
                        if (process >= 1)
                        {
                            Thread.Sleep((int)process);
                        }
                    }
                }
                else
                {
                    // The loop ends as soon as the action code changes. Packages not yet due are
                    // then dropped with this local list.
                    while (fpglist.Count > 0 && _PlayActionCode == PlayActionCode.Play_Sync_Backward)
                    {
                        fp = fpglist[0];

                        if (fp.SecTick <= adt.GetElapsedTime(1000) * beat)
                        {
                            // Only backward-mode key frames with data for a registered display are
                            // used. Other packages are still removed when due.
                            if (fp.data != null && fp.Mode == PlayActionCode.Play_Sync_Backward
                            && _dicDisplay.ContainsKey(fp.ShowNo)
                            && fp.IsKeyFrame)
                            {
                                if (_dicDisplay[fp.ShowNo].IsDisplay)
                                {
                                    fp.Reverse = false;
                                    if (fp.ShowNo == 0)
                                    {
                                        _dicDisplay[fp.ShowNo].AddVideoFrame(fp, _RenderSync);
                                    }
                                    else
                                    {
                                        _dicDisplay[fp.ShowNo].AddVideoFrame(fp, _RenderSync);
                                    }
                                }
                                else
                                {
                                    _dicDisplay[fp.ShowNo].ClearBackgroundImg();
                                }
                            }
                            fpglist.RemoveAt(0);
                        }
                        Thread.Sleep(0);
                    }

                    // The position event reports the last package looked at, and only if it had
                    // data.
                    if (fp.data != null)
                    {
                        if (OnChangePosition != null)
                        {
                            OnChangePosition(this, fp.Time, AlneNix.CNVRTime.TimeStampToFormat(fp.Time, "yyyy/MM/dd HH:mm:ss"), fp.RecNo);
                        }
                    }
                }

                _DecodeFrameCount++;
            }
            catch (Exception ex)
            {
                CLog.WriteLine(CLog.LogType.Error, "TxNVRPlayer->ProcSyncPlayBackward:{0}", ex.Message);
            }
        }

        /// <summary>
        /// Hands each data package of one group with the current serial to its display without
        /// render sync, and reports the position for each of them. No pacing is applied.
        /// </summary>
        private void ProcSyncSeek(int mpf)
        {
            try
            {
                List<FramePackage> fpglist = new List<FramePackage>();
                lock (_FirstVideoFrameList)
                {
                    if (_FirstVideoFrameList.Count > 0)
                    {
                        fpglist = _FirstVideoFrameList[0];
                        _FirstVideoFrameList.RemoveAt(0);
                    }
                }
                FramePackage fp = new FramePackage();
                while (fpglist.Count > 0)
                {
                    fp = fpglist[0];

				    // Packages from earlier actions, packages without data and packages for
				    // unknown displays are skipped.
				    if (fp.data != null && _ActionSN == fp.ActionSN && _dicDisplay.ContainsKey(fp.ShowNo))
				    {
					    _dicDisplay[fp.ShowNo].AddVideoFrame(fp, false);
					    if (OnChangePosition != null)
					    {
						    OnChangePosition(this, fp.Time, AlneNix.CNVRTime.TimeStampToFormat(fp.Time, "yyyy/MM/dd HH:mm:ss"), fp.RecNo);
					    }
				    }                    
					fpglist.RemoveAt(0);
                }
                
            }
            catch (Exception ex)
            {
                CLog.WriteLine(CLog.LogType.Error, "TxNVRPlayer->ProcSyncSeek:{0}", ex.Message);
            }
        }

        /// <summary>
        /// Unlike ProcSyncSeek, no serial check is made, and key frames are submitted twice: first
        /// flagged Only_Decode, then with their own flag.
        /// </summary>
        private void ProcSyncSeekFrame(int mpf)
        {
            try
            {
                List<FramePackage> fpglist = new List<FramePackage>();
                lock (_FirstVideoFrameList)
                {
                    if (_FirstVideoFrameList.Count > 0)
                    {
                        fpglist = _FirstVideoFrameList[0];
                        _FirstVideoFrameList.RemoveAt(0);
                    }
                }
                FramePackage fp = new FramePackage();
                while (fpglist.Count > 0)
                {
                    fp = fpglist[0];
                    
                    if (fp.data != null && _dicDisplay.ContainsKey(fp.ShowNo))
                    {
                        if (fp.IsKeyFrame == true)
                        {
                            PackageFlag flag = fp.Flag;
                            // The original flag is put back before the second submission, so that
                            // second call sees the package as it arrived.
                            fp.Flag = PackageFlag.Only_Decode;
                            _dicDisplay[fp.ShowNo].AddVideoFrame(fp, true);
                            fp.Flag = flag;
                        }
                        _dicDisplay[fp.ShowNo].AddVideoFrame(fp, true);
                    };
                    fpglist.RemoveAt(0);
                }
                if (fp.data != null)
                {
                    if (OnChangePosition != null)
                    {
                        OnChangePosition(this, fp.Time, AlneNix.CNVRTime.TimeStampToFormat(fp.Time, "yyyy/MM/dd HH:mm:ss"), fp.RecNo);
                    }
                }
                

            }
            catch (Exception ex)
            {
                CLog.WriteLine(CLog.LogType.Error, "TxNVRPlayer->ProcSyncSeek:{0}", ex.Message);
            }
        }
        /// <summary>
        /// Group currently being played forward. It lasts across calls, so a group cut short by an
        /// action change resumes on the next forward call unless Seek, SeekFrame or Play clears it
        /// first.
        /// </summary>
        List<FramePackage> _FrameQueue = new List<FramePackage>();
        /// <summary>
        /// Timer shared across backward calls: it is started when drawing begins and read by the
        /// next call's decode wait.
        /// </summary>
        CAdvanceTimer _adtPB1 = new CAdvanceTimer();


		/// <summary>
		/// Plays the current forward group with pacing. Packages fall due when SecTick is no later
		/// than elapsed ms times the beat. Example: with beat 4, a package with SecTick 400 is
		/// handled after 100 ms.
		/// </summary>
		private void ProcSyncPlayForward(int mpf)
        {
            CAdvanceTimer adt = new CAdvanceTimer();
            try
            {
                adt.Start();
                long beat = Convert.ToInt64(_playSpeed);
                // A new group is taken only when the previous one has been fully used.
                if (_FrameQueue.Count <= 0)
                {
                    lock (_FirstVideoFrameList)
                    {
                        if (_FirstVideoFrameList.Count > 0)
                        {
                            _FrameQueue = _FirstVideoFrameList[0];
                            _FirstVideoFrameList.RemoveAt(0);
                        }
                    }
                }

                FramePackage fp = new FramePackage();
                while (_FrameQueue.Count > 0 && _PlayActionCode == PlayActionCode.Play_Sync_Forward)
                {
                    fp = _FrameQueue[0];

                    // Out-of-range markers are handled and removed at once, without waiting for
                    // their SecTick.
                    if ((fp.Flag & PackageFlag.OutOfRange) == PackageFlag.OutOfRange)
                    {
						if (_dicDisplay.ContainsKey(fp.ShowNo))
						{
                            if (OnChangePosition != null)
                            {
                                OnChangePosition(this, fp.Time, AlneNix.CNVRTime.TimeStampToFormat(fp.Time, "yyyy/MM/dd HH:mm:ss"), fp.RecNo);
							}
							if (OnOutOfRange != null)
							{
								OnOutOfRange(this, fp.RecNo);
							}
						}
                        _FrameQueue.RemoveAt(0);
                    }
                    else
                    {
                        long u32Elapsed = adt.GetElapsedTime(1000) * beat;//圖片繪製時間累積。
                        if (fp.SecTick <= u32Elapsed)
                        {
                            // A due package is used only if it was sent for forward play, has data
                            // and belongs to a registered display. It is removed from the queue
                            // either way.
                            if (fp.Mode == PlayActionCode.Play_Sync_Forward
                            && fp.data != null && _dicDisplay.ContainsKey(fp.ShowNo))
                            {
                                if (OnChangePosition != null)
                                {
                                    OnChangePosition(this, fp.Time, AlneNix.CNVRTime.TimeStampToFormat(fp.Time, "yyyy/MM/dd HH:mm:ss"), fp.RecNo);
                                }
                                if (_dicDisplay[fp.ShowNo].IsDisplay)
                                {
                                    if (fp.type == TxEnum.PackageType.Video)
                                    {
                                        // The flag is overwritten with Show before the frame goes
                                        // to the display.
                                        fp.Flag = PackageFlag.Show;
                                        // In I-frame-only mode, non-key video frames are dropped
                                        // here even when their serial matches.
                                        if (_IFrame_Only)
                                        {
                                            if (fp.type == TxEnum.PackageType.Video && fp.IsKeyFrame && _ActionSN == fp.ActionSN)
                                            {
                                                _dicDisplay[fp.ShowNo].AddVideoFrame(fp, _RenderSync);
                                            }
                                        }
                                        else if (_ActionSN == fp.ActionSN)
                                        {
                                            _dicDisplay[fp.ShowNo].AddVideoFrame(fp, _RenderSync);
                                        }

                                    }
                                    else if (_ActionSN == fp.ActionSN)
                                    {
                                        _dicDisplay[fp.ShowNo].AddAudioFrame(fp);
                                    }                                    
                                }
                                else
                                {
                                    _dicDisplay[fp.ShowNo].ClearBackgroundImg();
                                }
                            }
                            if (_FrameQueue.Count > 0)
                            {
                                _FrameQueue.RemoveAt(0);
                            }
                        }
                        Thread.Sleep(0);
                    }
                }

                _DecodeFrameCount++;
            }
            catch (Exception ex)
            {
                CLog.WriteLine(CLog.LogType.Error, "TxNVRPlayer->ProcSyncPlayForward:{0}", ex.Message);
            }
        }

        /// <summary>
        /// Locks the consumer list first, then the producer list, and swaps the two references only
        /// when the consumer list is empty. The producer therefore always refills an empty list.
        /// </summary>
        private void SwapVideoFrameQueue()
        {
            lock (_FirstVideoFrameList)
            {
                if (_FirstVideoFrameList.Count == 0)
                {
                    lock (_SecordVideoFrameList)
                    {
                        if (_SecordVideoFrameList.Count > 0)
                        {
                            List<List<FramePackage>> vfqTemp = _FirstVideoFrameList;
                            _FirstVideoFrameList = _SecordVideoFrameList;
                            _SecordVideoFrameList = vfqTemp;
                        }
                    }
                }
            }
        }

        /// <summary>
        /// A display whose ShowNo is already registered is ignored, and the earlier instance stays.
        /// </summary>
        public void AddNVRDisplay(TxNVRDisplay display)
		{
			lock (_dicDisplay)
			{
				if (_dicDisplay.ContainsKey(display.ShowNo) == false)
				{
					_dicDisplay.Add(display.ShowNo, display);
				}
			}
		}

		/// <summary>
		/// Removal is by ShowNo alone, so it also removes a different instance registered under the
		/// same number.
		/// </summary>
		public void DelNVRDisplay(TxNVRDisplay display)
		{
			lock (_dicDisplay)
			{
				if (_dicDisplay.ContainsKey(display.ShowNo) == true)
				{
					_dicDisplay.Remove(display.ShowNo);
				}
			}
		}
		/// <summary>
		/// Does nothing unless both ShowNo values are registered. Otherwise the entries for both
		/// numbers end up pointing to the two passed instances.
		/// </summary>
		public void SwitchDisplay(TxNVRDisplay SrcDisplay, TxNVRDisplay DstDisplay)
		{
			lock (_dicDisplay)
			{
				if (_dicDisplay.ContainsKey(SrcDisplay.ShowNo) == true && _dicDisplay.ContainsKey(DstDisplay.ShowNo) == true)
				{
					_dicDisplay.Remove(SrcDisplay.ShowNo);
					_dicDisplay.Remove(DstDisplay.ShowNo);
					_dicDisplay.Add(SrcDisplay.ShowNo, SrcDisplay);
					_dicDisplay.Add(DstDisplay.ShowNo, DstDisplay);
				}
			}
		}
		public void ClearNVRDisplay()
		{
			lock (_dicDisplay)
			{
				_dicDisplay.Clear();
			}
		}

        #region 無訊號黑畫面
        /// <summary>
        /// Enables the timer that clears idle displays during forward and backward playback.
        /// </summary>
        private bool _NoFrameBlackScreen = false;
        System.Timers.Timer tmrBlackScreen = null;
        /// <summary>
        /// 無訊號呈現黑畫面
        /// </summary>
        public bool NoFrameBlackScreen
        {
            get { return _NoFrameBlackScreen; }
            set
            {
                _NoFrameBlackScreen = value;
                if (tmrBlackScreen != null)
                {
                    tmrBlackScreen.Enabled = _NoFrameBlackScreen;
                }
            }
        }
        /// <summary>
        /// One-second interval. System.Timers.Timer raises Elapsed on a thread-pool thread, not on
        /// the UI thread.
        /// </summary>
        private void InitBlackScreenTimer()
        {
            tmrBlackScreen = new System.Timers.Timer(1000);
            tmrBlackScreen.Elapsed += new System.Timers.ElapsedEventHandler(tmrBlackScreen_Elapsed);
        }
        private void ClearBlackScreenTimer()
        {
            if (tmrBlackScreen != null)
            {
                tmrBlackScreen.Dispose();
                tmrBlackScreen = null;
            }
        }

        /// <summary>
        /// Displays that have not received a video frame for 5 seconds or more during forward or
        /// backward play are cleared to their blank state.
        /// </summary>
        private void tmrBlackScreen_Elapsed(object sender, System.Timers.ElapsedEventArgs e)
        {
            if (NoFrameBlackScreen)
            {
                if (_PlayActionCode == PlayActionCode.Play_Sync_Forward || _PlayActionCode == PlayActionCode.Play_Sync_Backward)
                {
                    // The keys are copied first and each is rechecked before use, because displays
                    // can be added or removed on other threads while this runs.
                    int[] keys = new int[_dicDisplay.Count];
                    _dicDisplay.Keys.CopyTo(keys,0);
                    for (int i = 0; i < keys.Length; i++)
                    {
                        if (_dicDisplay.ContainsKey(keys[i]))
                        {
                            TxNVRDisplay display = _dicDisplay[keys[i]];
                            if (DateTime.Now.Subtract(display.LastAddVideoFrameTime).TotalSeconds >= 5)
                            {
                                display.ClearBackgroundImg();
                            }
                        }
                    }
                }
            }
        }
        #endregion

		/// <summary>
		/// Raid status
		/// </summary>
		/// <param name="value"></param>
		/// <returns></returns>
		public String ParserRaidStatus(int value)
		{
			String sts = "None";
			if (value >= 0 && value <= 100)
			{
				sts = "Initializing " + value.ToString() + "%";
			}
			else if (value >= 200 && value <= 300)
			{
				value -= 200;
				sts = "Expanding/Migrating " + value.ToString() + "%";
			}
			else if (value >= 400 && value <= 500)
			{
				value -= 400;
				sts = "Rebuilding " + value.ToString() + "%";
			}
			else if (value >= 600 && value <= 700)
			{
				value -= 600;
				sts = "Initializing " + value.ToString() + "%";
			}
			else if (value >= 800 && value <= 900)
			{
				value -= 800;
				sts = "Verifying " + value.ToString() + "%";
			}
			else if (value == 901)
			{
				sts = "Normal";
			}
			else if (value == 101)
			{
				sts = "Create … Uninitialized";
			}
			else if (value == 301)
			{
				sts = "Need Expanding/Migrating";
			}
			else if (value == 701)
			{
				sts = "Rebuilded Initialized …Critical";
			}
			else if (value == 902)
			{
				sts = "Critical";
			}
			else if (value == 903)
			{
				sts = "Disabled";
			}
			return sts;
		}

        /// <summary>
        /// Event signatures: some handlers receive the player as TxNVRPlayer, others as object.
        /// </summary>
        public delegate void EH_COM_AudioFrame(object sender, FrameEventArgs e);
        public delegate void EH_COM_AviExportOutOfRange(TxNVRPlayer sender, int RecNo, List<string> aviExportFileList);
        public delegate void EH_COM_ChangePosition(TxNVRPlayer sender, int utcTime, string showtime, int RecNo);
        public delegate void EH_COM_HDD_Cam_Status(object sender, HDD_Cam_StatusEventArgs e);
        public delegate void EH_COM_Login(object sender, LoginEventArgs e);
        public delegate void EH_COM_OnConnected(object sender);
        public delegate void EH_COM_OnDisconnected(object sender);
        public delegate void EH_COM_OutOfRange(TxNVRPlayer sender, int RecNo);
        public delegate void EH_COM_PlayResponse(object sender, int ShowNo, int RecNo, byte code);
        public delegate void EH_COM_ResponseAlarmLogTime(object sender, int LogTime);
        public delegate void EH_COM_ResponseBlockTriggerTimes(object sender, CBlockSearchCondition condition, List<int> triggerTimes);
        public delegate void EH_COM_ResponseCardReaderLogInfo(object sender, CardReaderLogInfo info);
        public delegate void EH_COM_ResponseCardReaderLogs(object sender, CardReaderLogs cardReaderLogs);
        public delegate void EH_COM_ResponseFilteredAlarmLog(object sender, AlarmLogEventArgs e);
        public delegate void EH_COM_ResponseRaid5Status(object sender, HighPointInfoEventArgs e);
        public delegate void EH_COM_ScheduleMacList(object sender, ScheduleMacListEventArgs e);
        public delegate void EH_COM_StorageMacList(object sender, StorageMacListEventArgs e);
        public delegate void EH_COM_VideoFrame(object sender, FrameEventArgs e);
        public delegate void EH_COM_WorkMacList(object sender, WorkMacListEventArgs e);
	}
}
