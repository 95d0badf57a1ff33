using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Threading;

namespace AlneNix
{
    /// <summary>
    /// The NVR service start: the config, the disk list, the recording database, the AVI writer,
    /// the recorder, the client listener and the discovery responder. Program.Main runs it; tests
    /// start and stop it in-process.
    /// </summary>
    public static class CNVRService
    {
        public static CNVRRecord Recorder { get; private set; }
        public static CNVRListener Listener { get; private set; }
        public static CBroadCastMgr BroadCast { get; private set; }
        private static Timer _StatusTimer;

        /// <summary>
        /// Loads config.xml from the program folder (or its backups) and starts.
        /// </summary>
        public static void Start()
        {
            CConfig config = CGlobal.Config;
            CConfig.Load(ref config);
            Start(config);
        }

        /// <summary>
        /// Starts on the given config, which becomes CGlobal.Config.
        /// </summary>
        public static void Start(CConfig config)
        {
            CGlobal.Config = config;
            CGlobal.nic = CMachine.GetNICInfo(config.nic.Name);
            CGlobal.HDDs.Clear();
            foreach (CConfig.HDDSettings hdd in config.HDDs)
            {
                if (!hdd.SlotOn || hdd.Driver == "")
                    continue;
                // Recording files are named Driver + ":\" + file (CNVRDB); under MONO_IOMAP that is
                // in the folder "Driver:".
                Directory.CreateDirectory(hdd.Driver + ":");
                DriveInfo drive = new DriveInfo(Path.GetFullPath(hdd.Driver));
                CGlobal.HDDs.Add(new TxStruct.HDDInfo
                {
                    SerialNumber = hdd.SerialNumber, Slot = hdd.Slot, Driver = hdd.Driver, Volume = hdd.Volume,
                    Online = true, Work = true, Status = TxEnum.HDStatus.Used,
                    FreeSpace = drive.AvailableFreeSpace, TotalSpace = drive.TotalSize,
                });
            }

            CNVRDB.DBErrCode err = File.Exists(config.NVRDB) ? CNVRDB.Open(config.NVRDB) : CNVRDB.Create(config.NVRDB);
            if (err != CNVRDB.DBErrCode.OK)
                throw new IOException("Cannot open the recording database " + config.NVRDB);
            // New files are numbered on from the highest in the database (CNVRDB.GetWriteFile).
            long no;
            foreach (TxStruct.DBFileInfo fi in CNVRDB.GetFileList(0))
            {
                if (long.TryParse(Path.GetFileNameWithoutExtension(fi.FileName), out no) && no > CGlobal.MaxFileNo)
                    CGlobal.MaxFileNo = no;
            }

            Listener = new CNVRListener(config.Basic.TCPListenNum, new IPEndPoint(IPAddress.Any, config.Basic.TCPListenPort), CGlobal.nic != null ? CGlobal.nic.mac : "000000000000");
            Listener.OnListenerNotify += Listener_OnListenerNotify;
            // A client's shutdown request powers the machine off.
            Listener.OnListenerSetShutDown += l => { CGlobal.IsNotifyShutdown = true; CMachine.Shutdown(); };
            // A client's card read goes to the recorder's camera of that MAC.
            Listener.OnTriggerCardReader += (sender, info) => Recorder.TriggerCardReader(info);

            // Discovery queries are answered only while someone listens to OnDeviceResponse; a
            // Reboot for this NIC's MAC restarts the machine.
            BroadCast = new CBroadCastMgr(CTxUDPDefine.TypeIDs.WinNVR) { IsResponseAlive = true };
            BroadCast.OnDeviceResponse += (nic, info) => { if (info.ResponseCMD == CTxUDPParser.UDPResponses.Reboot) CMachine.Reboot(); };

            CAviWriteMgr.Init();
            Recorder = new CNVRRecord();
            Recorder.Start();

            _StatusTimer = new Timer(o => BroadcastStatus(), null, 1000, 5000);
            CGlobal.SysCheckPoint.IsNVRService = true;
            CLog.WriteLine(CLog.LogType.System, "NVR service started, port {0}", config.Basic.TCPListenPort);
        }

        /// <summary>
        /// Stops in the reverse order; the last frames are written before the database closes.
        /// </summary>
        public static void Stop()
        {
            if (!CGlobal.SysCheckPoint.IsNVRService)
                return;
            CGlobal.SysCheckPoint.IsNVRService = false;
            using (ManualResetEvent done = new ManualResetEvent(false))
            {
                _StatusTimer.Dispose(done);
                done.WaitOne();
            }
            BroadCast.Dispose();
            Listener.OnListenerNotify -= Listener_OnListenerNotify;
            Listener.Dispose();
            Recorder.Stop();
            CAviWriteMgr.Release();
            CAviWriteMgr.ThreadWrite.Join();
            CNVRDB.Close(CNVRDB.Conn);
            CLog.WriteLine(CLog.LogType.System, "NVR service stopped");
        }

        private static void Listener_OnListenerNotify(TxEnum.EventNotify e)
        {
            if (e == TxEnum.EventNotify.SetWorkMacList || e == TxEnum.EventNotify.SetScheduleList)
            {
                Recorder.Stop();
                Recorder.Start();
            }
        }

        /// <summary>
        /// Tells every client the disks (sizes in GB) and the cameras (CNVRClient.CmdResponse_HDD_Cam_Status).
        /// </summary>
        private static void BroadcastStatus()
        {
            try
            {
                List<TxStruct.ResponseHDStatusInfo> hds = new List<TxStruct.ResponseHDStatusInfo>();
                foreach (TxStruct.HDDInfo hdd in CGlobal.HDDs.ToArray())
                {
                    hds.Add(new TxStruct.ResponseHDStatusInfo
                    {
                        Driver = hdd.Driver, Slot = hdd.Slot, Status = hdd.Status, Work = hdd.Work,
                        TotalSpace = (int)(hdd.TotalSpace >> 30), AvailableSpace = (int)(hdd.FreeSpace >> 30),
                    });
                }
                Listener.Broadcast_HD_Cam_Status(hds, Recorder.CameraStatus, false, 0, 0, (byte)Listener.ClientCount, (byte)Listener.ClientPlaybackCount);
            }
            catch (Exception ex)
            {
                // A client may leave while the list is walked; the next round sends again.
                CLog.WriteLine(CLog.LogType.Execption, "BroadcastStatus: {0}", ex.Message);
            }
        }
    }
}
