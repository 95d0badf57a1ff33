using System;
using System.Collections.Generic;
using System.IO;
using System.Runtime.InteropServices;
using System.Threading;
using libIVSDataStruct;

namespace AlneNix
{
    /// <summary>
    /// The recorder: for each camera of CConfig.WorkMacList with IsWork it connects a Camera (the
    /// camera protocol) or a CRTSPLive555 (TypeID RTSP) and feeds its frames, audio, alarms, motion
    /// blocks and card reads to a CNVRRecChannel.
    /// Also the camera status sent to clients, and the per-channel links to the recording files
    /// (Links\&lt;RecNo&gt;\&lt;file&gt; in the folder of the file).
    /// </summary>
    public class CNVRRecord
    {
        public class CameraStatusInfo
        {
            public string mac;
            public string Name;
            public bool Connection;
            public bool Record;
        }

        /// <summary>
        /// One configured camera: its settings, its recording channel, its connection and status.
        /// </summary>
        private class RecCamera
        {
            public CConfig.WorkMacSettings Settings;
            public CNVRRecChannel Channel;
            public Camera Camera;
            public CRTSPLive555 Rtsp;
            public CameraStatusInfo Status;
            public DateTime LastFrame;
        }

        private readonly List<RecCamera> _Cameras = new List<RecCamera>();
        private Timer _Timer;
        /// <summary>
        /// A camera that has sent nothing for this long is reconnected.
        /// </summary>
        private const int RECONNECT_SEC = 15;

        /// <summary>
        /// Status of each working camera, in WorkMacList order.
        /// </summary>
        public List<CameraStatusInfo> CameraStatus
        {
            get
            {
                lock (_Cameras)
                    return _Cameras.ConvertAll(c => c.Status);
            }
        }

        public void Start()
        {
            lock (_Cameras)
            {
                foreach (CConfig.WorkMacSettings s in CGlobal.Config.WorkMacList)
                {
                    if (!s.IsWork)
                        continue;
                    RecCamera c = new RecCamera
                    {
                        Settings = s,
                        Channel = new CNVRRecChannel(s.mac, s.RecNo) { SelectType = TxEnum.VideoSelectType.Stream_Big, CameraName = s.CameraName, ScheduleList = s.Schedules },
                        Status = new CameraStatusInfo { mac = s.mac, Name = s.CameraName },
                    };
                    _Cameras.Add(c);
                    Connect(c);
                }
                CheckSchedules();
            }
            _Timer = new Timer(o => OnTimer(), null, 1000, 1000);
        }

        /// <summary>
        /// Disconnects every camera and hands the buffered frames to the AVI writer.
        /// </summary>
        public void Stop()
        {
            if (_Timer != null)
                _Timer.Dispose();
            lock (_Cameras)
            {
                foreach (RecCamera c in _Cameras)
                {
                    Disconnect(c);
                    lock (c)
                        c.Channel.Dispose();
                }
                _Cameras.Clear();
            }
        }

        /// <summary>
        /// A camera that cannot be reached (a bad address included) only shows as not connected
        /// and is tried again by the timer.
        /// </summary>
        private void Connect(RecCamera c)
        {
            try
            {
                ConnectCamera(c);
            }
            catch (Exception ex)
            {
                CLog.WriteLine(CLog.LogType.Execption, "Connect camera {0} failed: {1}", c.Settings.RecNo, ex.Message);
            }
        }

        private void ConnectCamera(RecCamera c)
        {
            CConfig.WorkMacSettings s = c.Settings;
            c.LastFrame = DateTime.UtcNow;
            CLog.WriteLine(CLog.LogType.System, "Connect camera {0} ({1}) at {2}:{3}", s.RecNo, s.mac, s.ip, s.Port);
            if (s.TypeID == CTxUDPDefine.TypeIDs.RTSP)
            {
                c.Rtsp = new CRTSPLive555(s.mac, s.RecNo, s.Port) { rtspInfo = s.rtspInfo };
                c.Rtsp.OnRtspLogin += (sender, ok) => SetConnection(c, ok);
                c.Rtsp.OnRtspDisconnected += sender => SetConnection(c, false);
                c.Rtsp.OnOnVideoFrameCompleted += (sender, buf, codec, iframe) =>
                    AddFrame(c, new CNVRRecChannel.RecFrame { type = CNVRRecChannel.enumFrameType.MasterStrm, buf = buf, IFrame = iframe, VideoCodec = codec, Width = sender.videoWidth, Height = sender.videoHeight, FrameRate = (byte)sender.frameRate }, true);
                c.Rtsp.OnAudioFrameCompleted += (sender, buf, codec) =>
                    AddFrame(c, new CNVRRecChannel.RecFrame { type = CNVRRecChannel.enumFrameType.Audio, buf = buf, AudioCodec = codec }, true);
                c.Rtsp.Connect(string.Format("rtsp://{0}:{1}/", s.ip, s.Port), s.uid, s.pwd, false, s.rtspInfo == null || s.rtspInfo.tcpInterleaved);
            }
            else
            {
                c.Camera = new Camera(s.mac, s.TypeID);
                c.Camera.OnCameraLoginResponse += (sender, ok) => SetConnection(c, ok);
                c.Camera.OnDisconnected += (sender, userClose) => SetConnection(c, false);
                c.Camera.OnVideoFrameCompleted += (sender, strmID, buf, iframe) =>
                {
                    Camera.Channel.Stream strm = sender.Channels[0].Streams[strmID];
                    if (strmID == TxEnum.StreamIDs.ch_0_0)
                        AddFrame(c, new CNVRRecChannel.RecFrame
                        {
                            type = CNVRRecChannel.enumFrameType.MasterStrm, buf = buf, IFrame = iframe,
                            VideoCodec = strm.VideoHeaderInfo.Codec == CAvi.fccCodec.HEVC ? TxEnum.RecVideoCodec.HEVC : TxEnum.RecVideoCodec.H264,
                            Width = strm.Width, Height = strm.Height, Interlace = strm.Interlace, RecFPS = strm.RecFPS, FrameRate = (byte)strm.FrameRate,
                            MotionRefWidth = strm.MotionRefWidth, MotionRefHeight = strm.MotionRefHeight, VideoNeedFilter = sender.VideoNeedFilter,
                        }, false);
                };
                // The camera protocol names no audio codec: its audio is ADPCM, the default.
                c.Camera.OnAudioFrameCompleted += (sender, buf) =>
                    AddFrame(c, new CNVRRecChannel.RecFrame { type = CNVRRecChannel.enumFrameType.Audio, buf = buf }, false);
                c.Camera.OnCameraAlarm += (sender, info) => { lock (c) c.Channel.SetAlarm(info, DateTime.Now); };
                c.Camera.OnIVSAlarm += (sender, alarm) => { lock (c) AlarmStatus(c.Channel.ivsAlarm, alarm.ivsType, t => new CIVSAlarmStatus(t)).Update(alarm); };
                c.Camera.OnMotionEnhancedAlarm += (sender, alarm) => { lock (c) AlarmStatus(c.Channel.motionEnhancedAlarm, alarm.ivsType, t => new CMotionEnhancedAlarmStatus(t)).Update(alarm); };
                c.Camera.OnCameraMicroBlocksResponse += (sender, blocks) => { lock (c) c.Channel.microBlocks = blocks; };
                c.Camera.OnCameraCardReaderResponse += (sender, info) => CardRead(c, info);
                if (s.ssl)
                    c.Camera.ConnectSSL(s.ip, s.Port, s.uid, s.pwd);
                else
                    c.Camera.Connect(s.ip, s.Port, s.uid, s.pwd);
            }
        }

        private static void Disconnect(RecCamera c)
        {
            if (c.Rtsp != null)
                c.Rtsp.Dispose();
            if (c.Camera != null)
                c.Camera.Dispose();
            c.Rtsp = null;
            c.Camera = null;
        }

        private static void SetConnection(RecCamera c, bool ok)
        {
            c.Status.Connection = ok;
            c.Settings.NetStatus = ok ? TxEnum.NetConnectStatus.Connected : TxEnum.NetConnectStatus.Disconnected;
            CLog.WriteLine(ok ? CLog.LogType.System : CLog.LogType.Warring, "Camera {0} ({1}) {2}", c.Settings.RecNo, c.Settings.mac, ok ? "logged in" : "not connected");
        }

        /// <summary>
        /// The channel's status of one IVS type, made on its first alarm.
        /// </summary>
        private static T AlarmStatus<T>(Dictionary<IVSTypes, T> status, IVSTypes type, Func<IVSTypes, T> create)
        {
            if (!status.ContainsKey(type))
                status.Add(type, create(type));
            return status[type];
        }

        /// <summary>
        /// A card read at a camera: shown in its frames and logged in T_CardReaderInfo.
        /// </summary>
        private static void CardRead(RecCamera c, TxStruct.CCardReaderInfo info)
        {
            lock (c)
                c.Channel.cardReaderInfo = info;
            CNVRDB.AddCardReaderInfoLog(new TxStruct.CardInfoLog(info, c.Settings.mac, c.Settings.TypeID, 0));
        }

        /// <summary>
        /// A client's card read (CNVRListener.OnTriggerCardReader), for the camera of its camMac.
        /// </summary>
        public void TriggerCardReader(TxStruct.CCardReaderInfo info)
        {
            lock (_Cameras)
                foreach (RecCamera c in _Cameras)
                    if (string.Equals(c.Settings.mac, info.camMac, StringComparison.OrdinalIgnoreCase))
                        CardRead(c, info);
        }

        /// <summary>
        /// Frame times are local: the channel ages its pre-alarm frames against DateTime.Now.
        /// </summary>
        private static void AddFrame(RecCamera c, CNVRRecChannel.RecFrame frame, bool fromRtsp)
        {
            frame.Time = DateTime.Now;
            lock (c)
            {
                c.LastFrame = DateTime.UtcNow;
                c.Channel.AddFrame(frame, fromRtsp);
            }
        }

        /// <summary>
        /// Once a second: recording follows the schedules, buffered frames go to the writer, and a
        /// camera that went quiet is reconnected.
        /// </summary>
        private void OnTimer()
        {
            lock (_Cameras)
            {
                CheckSchedules();
                foreach (RecCamera c in _Cameras)
                {
                    lock (c)
                    {
                        c.Channel.CheckAlarms(DateTime.Now);
                        c.Channel.ForceWrite();
                    }
                    if ((DateTime.UtcNow - c.LastFrame).TotalSeconds >= RECONNECT_SEC)
                    {
                        SetConnection(c, false);
                        Disconnect(c);
                        Connect(c);
                    }
                }
            }
        }

        /// <summary>
        /// A camera records while now (local time) lies in one of its schedules: Weekly bit 0 is
        /// Monday, StartTime and EndTime are seconds of the day.
        /// </summary>
        private void CheckSchedules()
        {
            DateTime now = DateTime.Now;
            int day = ((int)now.DayOfWeek + 6) % 7;
            int sec = (int)now.TimeOfDay.TotalSeconds;
            foreach (RecCamera c in _Cameras)
            {
                bool on = c.Settings.Schedules.Exists(s => (s.Weekly & (1 << day)) != 0 && s.StartTime <= sec && sec <= s.EndTime);
                c.Channel.IsScheduleRecording = on;
                c.Status.Record = on && c.Status.Connection;
            }
        }

        /// <summary>
        /// The NVR runs under Mono on Linux: links are made by the C library.
        /// </summary>
        private static class NativeMethods
        {
            [DllImport("libc", SetLastError = true)]
            public static extern int symlink(string target, string linkpath);
        }

        /// <summary>
        /// The file's name as the file system has it: under MONO_IOMAP Mono reads '\\' in
        /// Driver + ":\\" + file as '/', and so must the C library.
        /// </summary>
        private static string GetLocalName(TxStruct.DBFileInfo fi)
        {
            return Path.GetFullPath(Environment.GetEnvironmentVariable("MONO_IOMAP") != null ? fi.FullFileName.Replace('\\', '/') : fi.FullFileName);
        }

        private static string GetLinkName(TxStruct.DBFileInfo fi)
        {
            string dir = Path.GetDirectoryName(GetLocalName(fi));
            return Path.Combine(Path.Combine(Path.Combine(dir, "Links"), fi.RecNo.ToString()), fi.FileName);
        }

        /// <summary>
        /// Called on the first frame written to a file; a failure is only logged.
        /// </summary>
        public static void CreateSymlink(TxStruct.DBFileInfo fi)
        {
            try
            {
                string link = GetLinkName(fi);
                Directory.CreateDirectory(Path.GetDirectoryName(link));
                File.Delete(link);
                if (NativeMethods.symlink(GetLocalName(fi), link) != 0)
                    CLog.WriteLine(CLog.LogType.Warring, "CreateSymlink {0} failed, err={1}", link, Marshal.GetLastWin32Error());
            }
            catch (Exception ex)
            {
                CLog.WriteLine(CLog.LogType.Execption, "CreateSymlink Exception! msg={0}", ex.Message);
            }
        }

        /// <summary>
        /// Called when a file is recycled.
        /// </summary>
        public static void DeleteLink(TxStruct.DBFileInfo fi)
        {
            try
            {
                File.Delete(GetLinkName(fi));
            }
            catch (Exception ex)
            {
                CLog.WriteLine(CLog.LogType.Execption, "DeleteLink Exception! msg={0}", ex.Message);
            }
        }
    }
}
