/*
 * Keeps one TCP or SSL session to a device that speaks a protocol of fixed 192-byte packets, and
 * turns the bytes it receives into typed callbacks. The constructor builds the socket client, a
 * command sender bound to that client and a parser, then wires the client's events and every
 * parser event to a handler here. Connect or ConnectSSL stores the login details first, because
 * the connect handler then sends a MAC query, a firmware query, a login request and a version
 * query. Each received chunk is appended to one growing buffer; ReceiveDataParser cuts whole
 * packets from its front for the parser and keeps any partial tail. Parser events reach protected
 * virtual handlers that do nothing by default, so derived classes override the ones they need, and
 * the _Cleanup flag lets teardown run at most once per InitClient.
 */
using System;
using System.Collections.Generic;
using libRTSPClient;
namespace AlneNix
{
    public class CTxTcp : IDisposable
    {
        /// <summary>
        /// First-level packet descriptor codes, one byte each, written in a mix of hex and decimal.
        /// In the block from Get_Resolution = 40 to Response_Gamma = 53, each Get code is even and
        /// its Response is the next odd value: Get_Hue is 50 and Response_Hue is 51.
        /// _parser_OnRequest receives values of this type.
        /// </summary>
        public enum PDDesc : byte
        {
            Login_Request = 0,
            Login_Response = 1,
            Video_Header = 0x10,
            Video_Frame = 0x11,
            Audio_Header = 0x12,
            Audio_Frame = 0x13,
            AudioOutFrame = 0x1d,
            SsuFrame = 0x18,
            Resopnse_Ssu_Frame = 0x19,
            CardReader_Info = 0x1E,

            Get_Resolution = 40,
            Response_Resolution = 41,
            Get_Brightness = 42,
            Response_Brightness = 43,
            Get_Contrast = 44,
            Response_Contrast = 45,
            Get_Satuation = 46,
            Response_Satuation = 47,
            Get_Sharpness = 48,
            Response_Sharpness = 49,
            Get_Hue = 50,
            Response_Hue = 51,
            Get_Gamma = 52,
            Response_Gamma = 53,

            ResponseCompression = 0x37,
            OtherChannel = 0x38,
            VideoSelect = 0x39,
            Set_AudioOn = 0x42,
            Set_CameraName = 0x43,
            Get_FrameRate = 70,
            Response_FrameRate = 71,
            Notify_SensorAlarm = 0xD1,


            Response_Alarm_Settings = 0xd4,
            OP_User_Data = 0xd5,
            AlarmModule = 0xd8,

            CMSSetting = 0xdb,
            RecordSetting = 0xdc,


            Get_CameraName = 0x4C,
            Response_CameraName = 0x4D,
            Get_FirmwareVersion = 0x50,
            Response_FirmwareVer = 0x51,
            IVS = 0x53,
            MicroBlocks = 0x54,

            Set_SysTime = 0x61,
            Get_SysTime = 0x65,
            Response_SysTime = 0x66,
            DeviceHandshaking = 0x79,

            Response_Setting = 0xA0,
            Version_Info = 0xBC,
            Get_MAC_address = 0xd9,
            Response_MAC_address = 0xda,
            Alarm_Info = 0xe1,
            Record_Info = 0xE2,
            Play_Action = 0xE3,
            Play_Action2 = 0xE4,
            IGMP = 0xf3,
            Info_Data = 0x77,
            /// <summary>
            /// 0xFF is the largest byte value and above every other code listed, so it can mark "no
            /// descriptor" without clashing with a real code.
            /// </summary>
            None = 0xFF,
        };
        /// <summary>
        /// Second set of byte codes, kept apart from PDDesc and overlapping it in value: 0x13 is
        /// BWYDC here but Audio_Frame in PDDesc. A raw byte only has meaning once you know which
        /// enum it is read as.
        /// </summary>
        public enum InfoDataCodes : byte
        {
            YingResponse = 0,
            CameraMode = 0x01,
            Zoom = 0x02,
            SetupMode = 0x03,
            NoiseReduction = 0x04,
            PCWatchDog = 0x05,
            VideoDefault = 0x06,
            RelaySettings = 0x08,
            RelayStatus = 0x09,
            FocusCH = 0x0A,
            PicLevel = 0x0B,
            BitrateMode = 0x0C,
            I2CDebug = 0x0D,
            AutoSource = 0x0E,
            VideoPropertyInfo = 0x0F,

            BWYDC = 0x13,
            IRCutMode = 0x15,
            AlarmModuleAction = 0x16,
            IRLuxRange = 0x17,
            ImageOrientation = 0x18,
            SensorModes = 0x1a,
            CurSensorMode = 0x1b,

            VideoNeedFilter = 0x1C,
            Shutter = 0x21,
            BacklightControl = 0x22,
            CamOpSupported = 0x23,
            FishEyeMode = 0x24,
            NightShutter = 0x25,
            Led616DelayTime = 0x26,
            NightVideoDefault = 0x27,
            IRSchedule = 0x28,
            CameraMask = 0x29,
            MEConfig = 0x2a,


            CurDayNightMode = 0x30,
            DayNightSelectMode = 0x31,
            LowFrameRate = 0x32,
        };
        /// <summary>
        /// Record sub-codes. The list requests and their replies are 0x10 apart in value:
        /// GetWorkMacList 0x31 pairs with ResponseWorkMacList 0x41, and 0x32 and 0x33 pair with
        /// 0x42 and 0x43 in the same way.
        /// </summary>
        public enum RecordInfoDesc : byte
        {
            GetStorageMacList = 1,
            ResponseStorageMacList = 2,

            ResponseRecCamMax = 9,
            BuzzerDuration = 0x10,
            BuzzerStop = 0x11,
            Response_HDD_Cam_Status = 0x12,

            GetCMSSettings = 0x13,
            ResponseCMSSettings = 0x14,
            SetCMSSettings = 0x15,
            GetIsRaid5 = 0x16,
            ResponseIsRaid5 = 0x17,
            GetRaid5Status = 0x18,
            ResponseRaid5Status = 0x19,
            Raid5Control = 0x20,
            Raid5ControlResponse = 0x21,
            GetRAIDType = 0x22,
            ResponseRAIDType = 0x23,

            GetWorkMacList = 0x31,
            /// <summary>
            /// Written in decimal. 50 equals 0x32, so it sits between GetWorkMacList 0x31 and
            /// GetAlarmList 0x33 in the hex sequence around it.
            /// </summary>
            GetScheduleList = 50,
            GetAlarmList = 0x33,
            SetWorkMacList = 0x34,
            SetScheduleList = 0x35,
            SetAlarmList = 0x36,
            SetFPS = 0x37,
            GetFPS = 0x38,
            GetAlarmFullSpeed = 0x3A,
            SetAlarmFullSpeed = 0x3B,
            ResponseAlarmFullSpeed = 0x3C,

            ResponseWorkMacList = 0x41,
            ResponseScheduleList = 0x42,
            ResponseAlarmList = 0x43,
            GetAlarmScheduleList = 0x51,
            CurrentRecordingFile = 0x61,
            RedundantStart = 0x62,
            RedundantStop = 0x63,
            RedundantInfo = 0x64,
            RedundantRecovery = 0x65,

            SetShutDown = 0x99,
            None = 0xFF,
        }


        /// <summary>
        /// Playback action codes. From Play_VideoAck through Play_Open, each Sync code is the plain
        /// code plus 0x30: Play_Seek 0x06 becomes Play_Sync_Seek 0x36, and Play_Open 0x0A becomes
        /// Play_Sync_Open 0x3A.
        /// </summary>
        public enum PlayActionCode : byte
        {
            Play_VideoAck = 0x00,
            Play_Close = 0x01,
            Play_Forward = 0x02,
            Play_Backward = 0x03,
            Play_Pause = 0x04,
            Play_Stop = 0x05,
            Play_Seek = 0x06,
            Play_SeekFrame = 0x07,
            Play_ChangeStream = 0x09,
            Play_Open = 0x0A,
            /// <summary>
            /// The speed codes do not follow the plus-0x30 rule. Plain speeds are 0x11 to 0x14 and
            /// Sync speeds are 0x3B to 0x3E, while speeds 16, 32 and 64 exist only in Sync form, at
            /// 0x50 to 0x52.
            /// </summary>
            Play_Speed_1 = 0x11,
            Play_Speed_2 = 0x12,
            Play_Speed_4 = 0x13,
            Play_Speed_8 = 0x14,
            Play_AviExport = 0x21,
            Play_AviExport_Stop = 0x22,

            Play_Sync_VideoAck = 0x30,
            Play_Sync_Close = 0x31,
            Play_Sync_Forward = 0x32,
            Play_Sync_Backward = 0x33,
            Play_Sync_Pause = 0x34,
            Play_Sync_Stop = 0x35,
            Play_Sync_Seek = 0x36,
            Play_Sync_SeekFrame = 0x37,
            Play_Sync_ChangeStream = 0x39,
            Play_Sync_Open = 0x3A,
            Play_Sync_Speed_1 = 0x3B,
            Play_Sync_Speed_2 = 0x3C,
            Play_Sync_Speed_4 = 0x3D,
            Play_Sync_Speed_8 = 0x3E,
            Play_Sync_ChangeShowNo = 0x3F,
            Play_Sync_Add = 0x40,
            Play_Sync_Remove = 0x41,
            Play_Sync_Export = 0x42,
            Play_Sync_Speed_16 = 0x50,
            Play_Sync_Speed_32 = 0x51,
            Play_Sync_Speed_64 = 0x52,

            None = 0xff,
        }
        /// <summary>
        /// A small separate set of codes that reuses low values; 0 and 1 here overlap PDDesc's
        /// Login_Request and Login_Response, so the enum in use decides the meaning.
        /// </summary>
        public enum PlayActionDesc2 : byte
        {
            SetPlayAction2 = 0,
            Play_Response = 1,
            SetPlayActionSync = 2,
            ResponseVideoFrame = 10,
            ResponseAudioFrame = 11,
            None = 0xFF,
        }
        /// <summary>
        /// Alarm sub-codes. Most requests are followed by their response at the next value, for
        /// example GetAlarmStatus 8 and ResponseAlarmStatus 9, or GetCardReaderLogs 28 and
        /// ResponseCardReaderLogs 29.
        /// </summary>
        public enum AlarmInfoDesc : byte
        {
            SearchFail = 4,
            GetFirstRecordTime = 5,
            ResponseFirstRecordTime = 6,
            GetAlarmStatus = 8,
            ResponseAlarmStatus = 9,
            GetFilteredAlarmLog = 17,
            ResponseFilteredAlarmLog = 18,
            GetCardReaderLogInfo = 26,
            ResponseCardReaderLogInfo = 27,
            GetCardReaderLogs = 28,
            ResponseCardReaderLogs = 29,
            TriggerCardReader = 30,
            SearchAlarmLogTime = 33,
            ResponseAlarmLogTime = 34,
            GetFilteredAlarmLogByRecNo = 35,
            GetBlockTriggerTimes = 36,
            ResponseBlockTriggerTimes = 37,
            None = 0xFF,
        }
        /// <summary>
        /// Every packet on the wire has exactly this length. ReceiveDataParser advances by it, and
        /// CheckSum covers its first 180 bytes.
        /// </summary>
        public const int PACK_LEN = 192;

        public static byte[] TX_START = { Convert.ToByte('T'), Convert.ToByte('L'), Convert.ToByte('X'), Convert.ToByte('P'), };
        /// <summary>
        /// Receive accumulator, 9216 bytes at the start. _client_OnReceive enlarges it when a chunk
        /// would overflow it, and nothing in this class ever shrinks it.
        /// </summary>
        private byte[] _buf = new byte[9 * 1024];//最大两帧(4.5*1024)的缓冲区



        private CTcpClient _client = null;
        /// <summary>
        /// Count of valid bytes at the front of _buf. Bytes from index 0 up to this count are
        /// received but not yet parsed, and new data is appended here.
        /// </summary>
        private int _bufEndIndex = 0;
        /// <summary>
        /// Created in InitClient on the same CTcpClient this class reads from, so commands go out
        /// on the socket whose replies come back through _client_OnReceive.
        /// </summary>
        private CTxTcpCommands _cmd = null;
        private CTxTcpParser _parser = null;
        /// <summary>
        /// Set by Dispose(bool) so the release path runs only on the first call.
        /// </summary>
        bool _disposed = false;
        //脚本登录参数
        private string _LoginName = "admin";
        private string _LoginPWD = "99999999";
        private string _RemoteIP = "192.168.2.1";
        public string LoginName { get { return _LoginName; } }
        public string LoginPWD { get { return _LoginPWD; } }
        public string RemoteIP { get { return _RemoteIP; } }
        public int RemotePort { get { return _RemotePort; } }
        /// <summary>
        /// Reports false when either the client or its socket is null, and otherwise passes through
        /// the socket's own Connected flag.
        /// </summary>
        public bool Connected
        {
            get
            {
                bool connect = false;
                if (_client != null && _client.socket != null)
                {
                    connect = _client.socket.Connected;
                }
                return connect;
            }
        }
        public CTxTcpCommands Cmd { get { return _cmd; } }
        public CTxTcpParser Parser { get { return _parser; } }

        /// <summary>
        /// Default port until Connect or ConnectSSL stores the caller's value.
        /// </summary>
        private int _RemotePort = 34000;
        /// <summary>
        /// Starts true, is cleared by InitClient and is set again by ReleaseClient. While it is
        /// true, ReleaseClient does nothing and _client_OnConnected sends no commands.
        /// </summary>
        private bool _Cleanup = true;

        /// <summary>
        /// The client, command sender and parser exist from construction on, so Cmd and Parser are
        /// non-null before any connect call.
        /// </summary>
        public CTxTcp()
        {
            InitClient();
        }
        public void Dispose()
        {

            Dispose(true);
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// The single release path. Both Dispose() and the finalizer reach ReleaseClient through
        /// it, and _disposed makes later calls no-ops.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            if (!_disposed)
            {

                ReleaseClient();
                _disposed = true;
            }
        }
        /// <summary>
        /// Runs Dispose(false), which still goes through ReleaseClient when Dispose() was never
        /// called.
        /// </summary>
        ~CTxTcp()
        {
            Dispose(false);
        }


        /// <summary>
        /// Stores the credentials and endpoint before connecting, because the login request in
        /// _client_OnConnected reads them from these fields.
        /// </summary>
        public void ConnectSSL(string IP, int Port, string Name, string pwd)
        {
            _LoginName = Name;
            _LoginPWD = pwd;
            _RemoteIP = IP;
            _RemotePort = Port;
            // The cast to UInt16 keeps only the low 16 bits of Port in the default unchecked
            // context, so 65536 would be passed on as 0.
            _client.ConnectSSL(IP, (UInt16)Port, 15 * 1000, 15 * 1000, 15 * 1000);

        }
        /// <summary>
        /// Same as ConnectSSL except it calls the client's plain Connect. The order matters: the
        /// fields must be set before the connected event can fire.
        /// </summary>
        public void Connect(string IP, int Port, string Name, string pwd)
        {
            _LoginName = Name;
            _LoginPWD = pwd;
            _RemoteIP = IP;
            _RemotePort = Port;
            _client.Connect(IP, (UInt16)Port, 15 * 1000, 15 * 1000, 15 * 1000);
            
        }

        /// <summary>
        /// XOR of the 180 bytes from start to start + 179 (PACK_LEN - 12). For example, bytes 0x01,
        /// 0x02 and 0x03 followed by zeros give 0x00. The caller must make sure start + 180 lies
        /// inside buffer.
        /// </summary>
        public static byte CheckSum(byte[] buffer, int start)
        {
            byte nChecksum = (byte)(0);
            for (int i = start; i < (start + PACK_LEN - 12); i++)
            {
                nChecksum ^= buffer[i];
            }
            return nChecksum;
        }
        /// <summary>
        /// Teardown runs only while _Cleanup is false and then sets it true, so a second call, from
        /// Dispose or the finalizer, does nothing.
        /// </summary>
        void ReleaseClient()
        {
            if (!_Cleanup)
            {
                if (_cmd != null)
                {
                    _cmd.Release();
                }
                if (_client != null)
                {
                    // Handlers are detached before the client is disposed, so a late connect,
                    // disconnect or receive event cannot call back into this object while it is
                    // being torn down.
                    _client.OnConnected -= _client_OnConnected;
                    _client.OnDisconnected -= _client_OnDisconnected;
                    _client.OnReceive -= _client_OnReceive;
                    _client.Dispose();
                    // Parser handlers are removed only inside this branch, which is reached only
                    // when _client is not null.
                    RemoveParserHandles();
                }
            }
            _Cleanup = true;
        }
        /// <summary>
        /// Parser handlers are wired before the client's events, so by the time any receive can
        /// reach ReceiveDataParser, the parser already forwards to the virtual handlers. Clearing
        /// _Cleanup last enables ReleaseClient and the login sequence.
        /// </summary>
        void InitClient()
        {
            _client = new CTcpClient();
            _cmd = new CTxTcpCommands(_client);
            _parser = new CTxTcpParser();
            AddParserHandles();
            _client.OnConnected += _client_OnConnected;
            _client.OnDisconnected += _client_OnDisconnected;
            _client.OnReceive += _client_OnReceive;
            _Cleanup = false;
        }

        /// <summary>
        /// Appends the chunk to _buf, then parses as many whole packets as are buffered. Exceptions
        /// are logged with the remote IP and then swallowed, so a bad packet does not stop the
        /// client's receive callback. _buf and _bufEndIndex keep whatever state they had when the
        /// exception was thrown.
        /// </summary>
        void _client_OnReceive(CTcpClient sender, byte[] buf)
        {
            try
            {
                int resizeLen = buf.Length;

                // Grows the buffer to exactly the needed size. With 9000 bytes pending and a
                // 500-byte chunk, _buf becomes 9500 bytes long.
                if (_buf.Length < _bufEndIndex + resizeLen)
                {
                    Array.Resize(ref _buf, _bufEndIndex + resizeLen);
                }
                Array.Copy(buf, 0, _buf, _bufEndIndex, resizeLen);
                _bufEndIndex += resizeLen;
                ReceiveDataParser();
            }
            catch (Exception e)
            {
                CLog.WriteLine(CLog.LogType.Execption, "CTxTcp::_client_OnReceive[{0}] msg({1})={2}", RemoteIP,e.GetType().Name, e.Message);
                CLog.WriteLine(CLog.LogType.Execption, "CTxTcp::_client_OnReceive StackTrace:{0}", e.StackTrace);
            }

        }

        /// <summary>
        /// Raised with true after the login sequence has been sent and with false on disconnect.
        /// The sender is this instance.
        /// </summary>
        public event EH_TxTcp_ConnectChange OnConnectChange;

        /// <summary>
        /// Virtual, so derived classes can react to a drop. The base version only forwards it as
        /// OnConnectChange(false).
        /// </summary>
        protected virtual void _client_OnDisconnected(CTcpClient sender)
        {
            if (OnConnectChange != null)
            {
                OnConnectChange(this, false);
            }
        }

        /// <summary>
        /// Queries the MAC address and firmware version, logs in with the stored name and password,
        /// then asks for version info, in that order. The sends are skipped after ReleaseClient,
        /// but OnConnectChange(true) is raised either way.
        /// </summary>
        void _client_OnConnected(CTcpClient sender)
        {
            if (!_Cleanup && _cmd != null)
            {

                _cmd.PD_Get_MAC_address();
                _cmd.PD_Get_FirmwareVersion();
                _cmd.PD_Login_Request(_LoginName, _LoginPWD, false,0,49);
            
                
         
                _cmd.PD_Version_Info();
            }
            if (OnConnectChange != null)
            {
                OnConnectChange(this, true);
            }
        }



        /// <summary>
        /// Walks _buf in 192-byte steps, hands each complete packet to the parser and moves any
        /// trailing partial packet to the front. Example, assuming each packet start is found where
        /// the previous one ended: with 500 bytes buffered it parses at 0 and 192, stops at 384
        /// because 576 &gt; 500, and then keeps 116 bytes.
        /// </summary>
        private void ReceiveDataParser()
        {
            int start = 0;

            while (start <= _bufEndIndex)
            {
                if (_parser != null)
                {
                    // The returned value is used as the offset of the next packet found at or
                    // after start, and -1 means none was found.
                    start = _parser.GetStartIndex(_buf, _bufEndIndex, start);
                    // A packet is passed on only when all 192 of its bytes are buffered. Otherwise
                    // the loop stops and the partial packet waits for the next receive.
                    if (start + PACK_LEN > _bufEndIndex) break;
                    // A -1 that gets past the length check empties the whole buffer.
                    if (-1 == start)
                    {
                        _bufEndIndex = 0;
                        break;
                    }
                    // The parser gets the client as well as the buffer, and raises the events
                    // wired in AddParserHandles while it runs.
                    _parser.ParseResponse(_client, _buf, start);
                    // Moves past the packet just parsed, so the next search starts right after it.
                    start += PACK_LEN;
                }
                else
                {
                    _bufEndIndex = 0;
                    break;
                }
            }
            if (_bufEndIndex > 0)
            {
                // Shifts the unparsed tail to index 0 so the next chunk is appended after it. If
                // nothing follows the last parsed packet, the count drops to zero.
                if (_bufEndIndex > start)
                {
                    Array.Copy(_buf, start, _buf, 0, _bufEndIndex - start);
                    _bufEndIndex -= start;
                }
                else
                {
                    _bufEndIndex = 0;
                }
            }

        }





        /// <summary>
        /// Mirrors AddParserHandles handler for handler. Any event added there must also be removed
        /// here, or the parser keeps a reference to this object after release.
        /// </summary>
        private void RemoveParserHandles()
        {


            _parser.OnAlarm -= _parser_OnAlarm;
            _parser.OnResponseResolution -= _parser_OnResponseResolution;
            _parser.OnAudioFrame -= _parser_OnAudioFrame;
            _parser.OnAudioHeader -= _parser_OnAudioHeader;

            _parser.OnBuzzerDuration -= _parser_OnBuzzerDuration;
            _parser.OnBuzzerStop -= _parser_OnBuzzerStop;
            _parser.OnGetAlarmFullSpeed -= _parser_OnGetAlarmFullSpeed;
            _parser.OnGetAlarmList -= _parser_OnGetAlarmList;
            _parser.OnGetCMSSettings -= _parser_OnGetCMSSettings;
            _parser.OnGetIsRaid5 -= _parser_OnGetIsRaid5;
            _parser.OnGetRaid5Status -= _parser_OnGetRaid5Status;
            _parser.OnGetScheduleList -= _parser_OnGetScheduleList;
            _parser.OnGetStorageMacList -= _parser_OnGetStorageMacList;
            _parser.OnGetWorkMacList -= _parser_OnGetWorkMacList;
            _parser.OnLoginRequest -= _parser_OnLoginRequest;
            _parser.OnLoginResponse -= _parser_OnLoginResponse;
            _parser.OnOtherChannel -= _parser_OnOtherChannel;
            _parser.OnPlayAction2 -= _parser_OnPlayAction2;
            _parser.OnPlayResponse -= _parser_OnPlayResponse;
            _parser.OnRecordSetting -= _parser_OnRecordSetting;
            _parser.OnRequest -= _parser_OnRequest;
            _parser.OnResponseCameraName -= _parser_OnResponseCameraName;
            _parser.OnResponseFirmwareVer -= _parser_OnResponseFirmwareVer;
            _parser.OnResponseScheduleList -= _parser_OnResponseScheduleList;
            _parser.OnResponseStorageMacList -= _parser_OnResponseStorageMacList;
            _parser.OnResponseVideoFrame -= _parser_OnResponseVideoFrame;
            _parser.OnResponseWorkMacList -= _parser_OnResponseWorkMacList;
            _parser.OnSetAlarmFullSpeed -= _parser_OnSetAlarmFullSpeed;
            _parser.OnSetAlarmList -= _parser_OnSetAlarmList;
            _parser.OnSetCameraName -= _parser_OnSetCameraName;
            _parser.OnSetCMSSettings -= _parser_OnSetCMSSettings;
            _parser.OnSetScheduleList -= _parser_OnSetScheduleList;
            _parser.OnSetSystemTime -= _parser_OnSetSystemTime;
            _parser.OnSetWorkMacList -= _parser_OnSetWorkMacList;
            _parser.OnVerInfo -= _parser_OnVerInfo;
            _parser.OnVideoFrame -= _parser_OnVideoFrame;
            _parser.OnVideoHeader -= _parser_OnVideoHeader;
            _parser.OnVideoProperty -= _parser_OnVideoProperty;
            _parser.OnResponseFrameRate -= _parser_OnResponseFrameRate;

            _parser.OnRaid5Control -= _parser_OnRaid5Control;
            _parser.OnCMSSettings -= _parser_OnCMSSettings;
            _parser.OnResponseMACAddress -= _parser_OnResponseMACAddress;
            _parser.OnVideoNeedFilter -= _parser_OnVideoNeedFilter;

            _parser.OnIVSAlarm -= _parser_OnIVSAlarm;
            _parser.OnMotionEnhancedAlarm -= _parser_OnMotionEnhancedAlarm;
            _parser.OnCardReaderResponse -= _parser_OnCardReaderResponse;
            _parser.OnMicroBlocksResponse -= _parser_OnMicroBlocksResponse;
        }
        /// <summary>
        /// Subscribes every parser event to its virtual handler below. _parser_OnVideoAck and
        /// _parser_OnAudioAck are not subscribed here.
        /// </summary>
        private void AddParserHandles()
        {


            _parser.OnAlarm += _parser_OnAlarm;
            _parser.OnResponseResolution += _parser_OnResponseResolution;
            _parser.OnAudioFrame += _parser_OnAudioFrame;
            _parser.OnAudioHeader += _parser_OnAudioHeader;

            _parser.OnBuzzerDuration += _parser_OnBuzzerDuration;
            _parser.OnBuzzerStop += _parser_OnBuzzerStop;
            _parser.OnGetAlarmFullSpeed += _parser_OnGetAlarmFullSpeed;
            _parser.OnGetAlarmList += _parser_OnGetAlarmList;
            _parser.OnGetCMSSettings += _parser_OnGetCMSSettings;
            _parser.OnGetIsRaid5 += _parser_OnGetIsRaid5;
            _parser.OnGetRaid5Status += _parser_OnGetRaid5Status;
            _parser.OnGetScheduleList += _parser_OnGetScheduleList;
            _parser.OnGetStorageMacList += _parser_OnGetStorageMacList;
            _parser.OnGetWorkMacList += _parser_OnGetWorkMacList;
            _parser.OnLoginRequest += _parser_OnLoginRequest;
            _parser.OnLoginResponse += _parser_OnLoginResponse;
            _parser.OnOtherChannel += _parser_OnOtherChannel;
            _parser.OnPlayAction2 += _parser_OnPlayAction2;
            _parser.OnPlayResponse += _parser_OnPlayResponse;
            _parser.OnRecordSetting += _parser_OnRecordSetting;
            _parser.OnRequest += _parser_OnRequest;
            _parser.OnResponseCameraName += _parser_OnResponseCameraName;
            _parser.OnResponseFirmwareVer += _parser_OnResponseFirmwareVer;
            _parser.OnResponseScheduleList += _parser_OnResponseScheduleList;
            _parser.OnResponseStorageMacList += _parser_OnResponseStorageMacList;
            _parser.OnResponseVideoFrame += _parser_OnResponseVideoFrame;
            _parser.OnResponseWorkMacList += _parser_OnResponseWorkMacList;
            _parser.OnSetAlarmFullSpeed += _parser_OnSetAlarmFullSpeed;
            _parser.OnSetAlarmList += _parser_OnSetAlarmList;
            _parser.OnSetCameraName += _parser_OnSetCameraName;
            _parser.OnSetCMSSettings += _parser_OnSetCMSSettings;
            _parser.OnSetScheduleList += _parser_OnSetScheduleList;
            _parser.OnSetSystemTime += _parser_OnSetSystemTime;
            _parser.OnSetWorkMacList += _parser_OnSetWorkMacList;
            _parser.OnVerInfo += _parser_OnVerInfo;
            _parser.OnVideoFrame += _parser_OnVideoFrame;
            _parser.OnVideoHeader += _parser_OnVideoHeader;
            _parser.OnVideoProperty += _parser_OnVideoProperty;
            _parser.OnResponseFrameRate += _parser_OnResponseFrameRate;

            _parser.OnRaid5Control += _parser_OnRaid5Control;
            _parser.OnCMSSettings += _parser_OnCMSSettings;
            _parser.OnResponseMACAddress += _parser_OnResponseMACAddress;

            _parser.OnVideoNeedFilter += _parser_OnVideoNeedFilter;

            _parser.OnIVSAlarm += _parser_OnIVSAlarm;
            _parser.OnMotionEnhancedAlarm += _parser_OnMotionEnhancedAlarm;
            _parser.OnCardReaderResponse += _parser_OnCardReaderResponse;

            _parser.OnMicroBlocksResponse += _parser_OnMicroBlocksResponse;
        }



        /// <summary>
        /// The base handlers are empty. A derived class overrides only the events it needs, and
        /// these calls happen inside ReceiveDataParser, so any exception they throw ends up in the
        /// _client_OnReceive catch block.
        /// </summary>
        protected virtual void _parser_OnMicroBlocksResponse(TxStruct.CMicroBlocks blocks)
        {
            
        }
        protected virtual void _parser_OnCardReaderResponse(TxStruct.CCardReaderInfo info)
        {
        }
        protected virtual void _parser_OnMotionEnhancedAlarm(libIVSDataStruct.CMotionEnhancedAlarm alarm)
        {
        }
        protected virtual void _parser_OnIVSAlarm(libIVSDataStruct.CIVSAlarm alarm)
        {
        }
        protected virtual void _parser_OnVideoNeedFilter(bool value)
        {
        }

        protected virtual void _parser_OnResponseResolution(TxEnum.StreamIDs StrmID, int Width, int Height, short BitCount)
        {

        }

        protected virtual void _parser_OnResponseMACAddress(string mac, byte type)
        {

        }

        protected virtual void _parser_OnCMSSettings(TxEnum.StreamIDs StrmID, TxStruct.CMSSettings settings)
        {
        }

        protected virtual void _parser_OnPlayResponse(int ShowNo, int RecNo, byte code)
        {

        }

        protected virtual void _parser_OnRaid5Control(TxEnum.Raid5Control ctl)
        {

        }

        protected virtual void _parser_OnResponseFrameRate(TxEnum.StreamIDs StrmID, short value)
        {

        }

        protected virtual void _parser_OnVideoProperty(TxEnum.StreamIDs StrmID, TxEnum.VideoProperties prop, int value)
        {

        }

        protected virtual void _parser_OnVideoHeader(TxEnum.StreamIDs StrmID, TxStruct.VideoHeaderInfo info)
        {

        }
        protected virtual void _parser_OnVideoFrame(TxEnum.StreamIDs StrmID, byte[] buf)
        {

        }
        /// <summary>
        /// Not subscribed to any parser event in this class, so it runs only if a derived class
        /// calls it.
        /// </summary>
        protected virtual void _parser_OnVideoAck(int RecNo)
        {

        }

        protected virtual void _parser_OnVerInfo(UInt32 value)
        {

        }

        protected virtual void _parser_OnSetWorkMacList(List<TxStruct.RecordInfo> WorkMacList)
        {


        }

        protected virtual void _parser_OnSetSystemTime(TxStruct.NVRSysTime TimeInfo)
        {

        }

        protected virtual void _parser_OnSetScheduleList(List<TxStruct.ScheduleInfo> SchList)
        {

        }

        protected virtual void _parser_OnSetCMSSettings(int Value)
        {

        }

        protected virtual void _parser_OnSetCameraName(string name)
        {

        }

        protected virtual void _parser_OnSetAlarmList(List<TxStruct.AlarmSetting> AlarmList)
        {

        }

        protected virtual void _parser_OnSetAlarmFullSpeed(bool bFullSpeed, bool bWhole)
        {

        }

        protected virtual void _parser_OnResponseWorkMacList(List<TxStruct.RecordInfo> WorkMacList)
        {

        }
        protected virtual void _parser_OnResponseVideoFrame(CTxTcpParser.VideoFrameInfo frame)
        {

        }
        protected virtual void _parser_OnResponseStorageMacList(int StartTime, int EndTime, List<TxStruct.StorageMacInfo> StorageMacList)
        {

        }

        protected virtual void _parser_OnResponseScheduleList(List<TxStruct.ScheduleInfo> SchList)
        {

        }

        protected virtual void _parser_OnResponseFirmwareVer(string fwVer)
        {

        }

        protected virtual void _parser_OnResponseCameraName(byte strmID, string name)
        {

        }

        protected virtual void _parser_OnRequest(PDDesc desc)
        {

        }

        protected virtual void _parser_OnRecordSetting(TxEnum.StreamIDs StrmID, byte FPS, byte Resolution)
        {

        }

        protected virtual void _parser_OnPlayAction2(TxStruct.PlayInfo info)
        {
        }

        protected virtual void _parser_OnOtherChannel(TxEnum.StreamIDs strmID, TxStruct.OtherChannelInfo info)
        {

        }

        protected virtual void _parser_OnLoginResponse(bool LoginOK)
        {

        }


        /// <summary>
        /// Unlike the other base handlers, this one writes a console line when the parser reports
        /// an incoming login request.
        /// </summary>
        protected virtual void _parser_OnLoginRequest(string username, string password, bool RemoteLogin)
        {
            Console.WriteLine("throw new NotImplementedException");
        }

        protected virtual void _parser_OnGetWorkMacList()
        {

        }

        protected virtual void _parser_OnGetStorageMacList()
        {

        }

        protected virtual void _parser_OnGetScheduleList()
        {

        }

        protected virtual void _parser_OnGetRaid5Status()
        {

        }

        protected virtual void _parser_OnGetIsRaid5()
        {

        }

        protected virtual void _parser_OnGetCMSSettings()
        {
           
        }

        protected virtual void _parser_OnGetAlarmList()
        {

        }

        protected virtual void _parser_OnGetAlarmFullSpeed()
        {

        }

        protected virtual void _parser_OnBuzzerStop(bool IsPlay)
        {

        }

        protected virtual void _parser_OnBuzzerDuration(bool bEnbled, Int16 iDuratioin, TxEnum.BuzzerDurationType type)
        {

        }

        protected virtual void _parser_OnAudioHeader(TxEnum.StreamIDs StrmID, TxStruct.AudioHeaderInfo info)
        {

        }

        protected virtual void _parser_OnAudioFrame(byte[] buf)
        {

        }
        /// <summary>
        /// Like _parser_OnVideoAck, not wired to the parser here.
        /// </summary>
        protected virtual void _parser_OnAudioAck(int RecNo)
        {

        }
        protected virtual void _parser_OnAlarm(TxStruct.AlarmInfo info)
        {

        }


    }
}
