/*
 * Keeps the recorder's settings as one object that is read from and written to XML files, with a
 * mirrored copy in a backup folder under the program folder. Load tries the program-folder
 * config.xml first, then the backup copy, then last_ok_config.xml. A successful read also
 * refreshes last_ok_config.xml when the backup folder exists or can be created, and a failed read
 * of an existing file keeps a timestamped copy of it. After loading, CheckLoadedConfig rebuilds
 * the disk and camera lists when they don't fit the machine's slot and channel counts, and saves
 * only if it changed something. Save writes the local file first and then copies it over the
 * backup one.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;
using System.IO;
using System.Xml.Serialization;

namespace AlneNix
{
    public class CConfig
    {
        /// <summary>
        /// The backup folder (D:\Backup\WINNVR\ on the Windows NVR) is Backup/WINNVR/ in the program folder.
        /// </summary>
        public static readonly string DOM_PATH = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Backup", "WINNVR") + Path.DirectorySeparatorChar;
        /// <summary>
        /// DOM_PATH ends with a directory separator, so plain concatenation here and in Load and
        /// Save gives a file inside the backup folder.
        /// </summary>
        public static readonly string LAST_OK_CONF = DOM_PATH + "last_ok_config.xml";

        /// <summary>
        /// 每顆 2 TB 硬碟可使用的最大 Reserve 空間
        /// </summary>
        public int REC_THRESHOLD_MEM_RESERVE = 512 * 1024 * 1024; // 512 虛擬記憶體
        /// <summary>
        /// 磁碟讀取例外的最大次數(當超過後會把 File System 清除掉)
        /// </summary>
        public int HDD_EXCEPTION_THRESHOLD = 3;
        /// <summary>
        /// The Label of NVR HD created
        /// </summary>
        public string NVRHDLabel = "WINNVR";

        public long BaseFileSize = 209715200; //200MB = 1024 * 1024 * 200
        public long BaseHDReserve = 30L * 1024 * 1024 * 1024; // 32212254720   30G = 30 * 1024 * 1024 * 1024

        private byte[] _SerializeLock = new byte[1];
        public BasicSettings Basic = new BasicSettings();
        public TxStruct.NICInfo nic = new TxStruct.NICInfo();
        public BuzzerSettings Buzzer = new BuzzerSettings();
        /// <summary>
        /// CheckLoadedConfig lays this out as MAX_HDD_SLOT_NUM + 1 entries. Index 0 is the RAID
        /// entry holding one RaidSettings per slot 1..N, and indexes 1..N are the single slots. For
        /// N = 4 that is 5 entries, the first with 4 Raid members.
        /// </summary>
        public List<HDDSettings> HDDs = new List<HDDSettings>();
        public string NVRDB = "";
        public NTPSettings NTP = new NTPSettings();
        /// <summary>
        /// When CheckLoadedConfig has to create this list, it holds one entry per recording
        /// channel, with RecNo 1..MAX_REC_CHANNEL.
        /// </summary>
        public List<WorkMacSettings> WorkMacList = new List<WorkMacSettings>();
        public TimeZoneSettings tzs = new TimeZoneSettings();

        public string Redundant_MonitorMac = string.Empty;
        public long Redundant_FileNo = -1;
        public CConfig()
        {
        }

        ~CConfig()
        {
        }

        /// <summary>
        /// Deserializes file into config and returns whether that worked. The caller's reference is
        /// replaced with whatever the deserializer returns, even when the read fails.
        /// </summary>
        private static bool LoadFromFile(string file, ref CConfig config)
        {
            bool result = false;
            config = libTools.CSerializer.Deserialize<CConfig>(file, out result);
            CLog.WriteLine(CLog.LogType.Info, "Load file [{0}] ... {1}", file, result ? "Success" : "Failed");
            // The non-short-circuit & runs EnsureDOMPath even after a failed read, so the backup
            // folder gets created either way. On success the object is also written as
            // last_ok_config.xml.
            if (result & EnsureDOMPath())
            {
                config.SaveTo(LAST_OK_CONF);
                return true;
            }

            // On a successful read with no backup folder, the last-good write is skipped, this
            // test is false, and true is still returned. Only a failed read of a file that exists
            // keeps a copy.
            if (!result & File.Exists(file))
            {
                // The copy sits beside the bad file and is named with the local time to the
                // second. A second failure within the same second overwrites it.
                string newFile = Path.Combine(Path.GetDirectoryName(file), string.Format("badConfig.{0:yyyyMMddHHmmss}.xml", DateTime.Now));
                CLog.WriteLine(CLog.LogType.Warring, "Try to copy {0} to {1}",file,newFile);
                try
                {
                    File.Copy(file, newFile, true);
                }
                catch (Exception ex)
                {
                    CLog.WriteLine(CLog.LogType.Error, "Copy Failed, ex({0}) : {1}", ex.GetType().Name, ex.Message);
                }
            }

            return result;
        }
        /// <summary>
        /// Fills the caller's reference from the first source that deserializes. CheckLoadedConfig
        /// then runs on whichever object ended up in config.
        /// </summary>
        public static void Load(ref CConfig config)
        {
            string strDOMFile = DOM_PATH + "config.xml";
            string strLocalFile = AppDomain.CurrentDomain.BaseDirectory + "config.xml";
            // Sources are tried in order: program folder, backup folder, then the last good copy.
            // A local success is checked and returns here, so Save runs only after a
            // fallback.
            if (LoadFromFile(strLocalFile, ref config))
            {
                CheckLoadedConfig(config);
                return;
            }

            if (!LoadFromFile(strDOMFile, ref config))
            {
                LoadFromFile(LAST_OK_CONF, ref config);
            }

            // After a fallback read, saving writes the object back to the program-folder file and
            // the backup copy, so the next start can read it from the first source.
            config.Save();
            CheckLoadedConfig(config);
        }

        /// <summary>
        /// Returns true when the backup folder already exists or was created. A creation error is
        /// logged and returns false, and callers then skip their backup-side write.
        /// </summary>
        private static bool EnsureDOMPath()
        {
            if (Directory.Exists(DOM_PATH)) { return true; }
            CLog.WriteLine(CLog.LogType.Warring, "{0} not found , try to create directory", DOM_PATH);
            try
            {
                Directory.CreateDirectory(DOM_PATH);
            }
            catch (Exception ex)
            {
                CLog.WriteLine(CLog.LogType.Error, "Failed to create directory {0}, ex({1}) : {2}", DOM_PATH, ex.GetType().Name, ex.Message);
                return false;
            }
            return true;

        }
        /// <summary>
        /// The local file is written first, and the backup is a file copy of it rather than a
        /// second serialization, so both hold the same bytes. If the folder is missing and can't be
        /// created, only the local file is updated. A failed copy is logged and not retried.
        /// </summary>
        public void Save()
        {
            string strDOMFile = DOM_PATH + "config.xml";
            string strLocalFile = AppDomain.CurrentDomain.BaseDirectory + "config.xml";

            SaveTo(strLocalFile);

            if (!EnsureDOMPath()) { return; }
            CLog.WriteLine(CLog.LogType.System, @"Copy to {0}", strDOMFile);
            try
            {
                File.Copy(strLocalFile, strDOMFile, true);
            }
            catch (Exception ex)
            {
                CLog.WriteLine(CLog.LogType.Error, "Failed to copy {0} to {1}, ex({2}) : {3}", strLocalFile, strDOMFile, ex.GetType().Name, ex.Message);
            }
        }

        /// <summary>
        /// Serializes this whole object to the given path; it is used for config.xml and for
        /// last_ok_config.xml.
        /// </summary>
        private void SaveTo(string file)
        {
            CLog.WriteLine(CLog.LogType.System, "Saving {0}", file);
            libTools.CSerializer.Serialize(file, this);
        }
        /// <summary>
        /// Brings a loaded config into the shape the machine expects and saves only when it changed
        /// the disk or camera lists. Resetting NetStatus alone doesn't trigger a save.
        /// </summary>
        private static void CheckLoadedConfig(CConfig config)
        {
            bool bNeedToSave = false;

            if (config.HDDs.Count > 0)
            {
                // When the first entry is the RAID one, only its member count is checked against
                // MAX_HDD_SLOT_NUM. The number of entries in HDDs is not checked on this path.
                if (config.HDDs[0].IsRaid)
                {
                    if (config.HDDs[0].Raid.Count != CGlobal.ConfigMachine.MAX_HDD_SLOT_NUM)
                    {
                        config.HDDs.Clear();
                    }
                }
                else if (config.HDDs.Count != (CGlobal.ConfigMachine.MAX_HDD_SLOT_NUM + 1))
                {
                    // A non-RAID first entry is kept only if the list has one entry per slot plus
                    // slot 0. With 4 slots, for example, any count other than 5 clears the list.
                    config.HDDs.Clear();
                }
            }
            // The list is empty here either because the file held none or because a check above
            // cleared it. It is rebuilt with every slot off and no serial, driver or volume.
            if (config.HDDs.Count == 0)
            {
                for (int i = 0; i <= CGlobal.ConfigMachine.MAX_HDD_SLOT_NUM; i++)
                {
                    HDDSettings hdd = new HDDSettings();
                    hdd.SerialNumber = 0;
                    hdd.Driver = "";
                    hdd.Slot = i;
                    hdd.SlotOn = false;
                    hdd.Volume = "";
                    hdd.WaitConfirm = false;

                    if (hdd.Slot == 0)
                    {
                        hdd.IsRaid = true;

                        // Slot 0's RAID members are numbered 1..MAX_HDD_SLOT_NUM, matching the
                        // single-slot entries that follow it.
                        for (int j = 1; j <= CGlobal.ConfigMachine.MAX_HDD_SLOT_NUM; j++)
                        {
                            RaidSettings rs = new RaidSettings();
                            rs.Slot = j;
                            rs.SlotOn = false;
                            hdd.Raid.Add(rs);
                        }
                    }
                    else
                    {
                        hdd.IsRaid = false;
                    }


                    config.HDDs.Add(hdd);
                }

                bNeedToSave = true;
            }
            else
            {
                // Only a list that passed the count check gets here. A first entry with no RAID
                // members becomes the RAID entry and gets one member per slot, while the other
                // entries stay as loaded.
                if (config.HDDs[0].Raid.Count == 0)
                {
                    config.HDDs[0].IsRaid = true;

                    //跑 RAID level
                    for (int i = 1; i <= CGlobal.ConfigMachine.MAX_HDD_SLOT_NUM; i++)
                    {
                        RaidSettings rs = new RaidSettings();
                        rs.Slot = i;
                        rs.SlotOn = false;
                        config.HDDs[0].Raid.Add(rs);
                    }

                    bNeedToSave = true;
                }
            }

            // The camera list is built only when it is empty. A non-empty list is kept even if its
            // length differs from MAX_REC_CHANNEL.
            if (config.WorkMacList.Count == 0)
            {
                for (int i = 1; i <= CGlobal.ConfigMachine.MAX_REC_CHANNEL; i++)
                {
                    WorkMacSettings wms = new WorkMacSettings();
                    wms.RecNo = i;
                    wms.IsWork = false;
                    config.WorkMacList.Add(wms);
                }

                bNeedToSave = true;
            }

            // Every entry starts Disconnected, whatever status was saved in the file.
            foreach (var v in config.WorkMacList)
            {
                v.NetStatus = TxEnum.NetConnectStatus.Disconnected;
            }
            // When Load read the local file successfully, this is its only save, so any repairs
            // reach disk only here.
            if (bNeedToSave)
            {
                config.Save();
            }
        }

        public class BasicSettings
        {
            public string DeviceName = "Default";
            ///// <summary>
            ///// 版本資訊
            ///// </summary>
            public string FwVersion = "6.0.0.0";

            public string MD5UID = "ISMvKXpX";
            public string MD5PWD = "73dZiJQ4";
            /// <summary>
            /// Default = 34000
            /// </summary>
            public int TCPListenPort = 34000;
            /// <summary>
            /// Default = 16
            /// </summary>
            public int TCPListenNum = 16;
            /// <summary>
            /// SSL port
            /// </summary>
            public int TCPListenPort_SSL = 34000;
            /// <summary>
            /// Discovery (CBroadCastMgr, UDP 6750) binds to and broadcasts on this address instead
            /// of the NIC's address and 255.255.255.255 when set, e.g. 127.0.0.1 to stay on this
            /// machine. Default "" (the NIC).
            /// </summary>
            public string DiscoveryIP = "";
            /// <summary>
            /// Default = 0
            /// </summary>
            public byte PreAlarm;
            /// <summary>
            /// Default = 0
            /// </summary>
            public byte AfterAlarm;
            /// <summary>
            /// Default = 0
            /// </summary>
            public byte KeepAlarm;
            /// <summary>
            /// Default = false
            /// </summary>
            public bool AlarmFullSpeed;
            /// <summary>
            /// Default = false
            /// </summary>
            public bool AlarmRecordWholeCourse;
            public int MappingNo;
            /// <summary>
            /// Default = 0
            /// </summary>
            public int DaylightStart;
            /// <summary>
            /// Default = 0
            /// </summary>
            public int DaylightEnd;
            /// <summary>
            /// Default = 0
            /// </summary>
            public bool DaylightEnable;
            public string TimeZoneID = "";
            public short UTCOffset;
            public int RecycleStartTime;
            public bool DNSUsed;
            public string NTPServer = "";
            public bool NTPEnable;
            /// <summary>
            /// 最大暫存的 Buffer 秒數
            /// </summary>
            public int MaxBufferSec = 10;
            public int MaxReadBufferSec = 10;
            /// <summary>
            /// 寫入檔案時(64KB的N倍)才寫入 , 方便 SSD 格式化區塊
            /// </summary>
            public int ThresholdWriteSize = 64;
            /// <summary>
            /// 每次寫入硬體時需要 Sleep 多久
            /// </summary>
            public int AviWriteSleep;
            /// <summary>
            /// 清除暫存檔的啟始數量
            /// </summary>
            public int MaxClearBuffer = 10;
        }

        public class BuzzerSettings
        {
            public short BuzzerDuration;
            public bool BuzzerEnabled = true;
        }

        public class HDDSettings
        {
            public uint SerialNumber;
            public int Slot;
            public bool SlotOn;
            public string Driver = "";
            public string Volume = "";
            
            public bool WaitConfirm;
            public bool IsRaid;
            /// <summary>
            /// Filled only on the slot-0 entry by CheckLoadedConfig; single-slot entries keep it
            /// empty.
            /// </summary>
            public List<RaidSettings> Raid = new List<RaidSettings>();
        }
        public class RaidSettings
        {
            public int Slot;
            public bool SlotOn;
        }

        public class NTPSettings
        {
            public bool Enabled;
            public string NTPServer = "";
            /// <summary>
            /// The product is 43,200,000.
            /// </summary>
            public int Interval = 12 * 1000 * 60 * 60;
        }

        public class TimeZoneSettings
        {
            public int bias;
            public string id = "";
            public string StandardName = "";
        }

        public class WorkMacSettings
        {
            /// <summary>
            /// Default = 34000
            /// </summary>
            public int Port = 34000;
            /// <summary>
            /// 主鍵值
            /// </summary>
            public int RecNo;
            /// <summary>
            /// Mac address
            /// </summary>
            public string mac = "";
            public bool Static;
            /// <summary>
            /// 參考 IP
            /// </summary>
            public string ip = "";
            /// <summary>
            /// Default = false
            /// </summary>
            public bool IsWork;
            /// <summary>
            /// Default = admin
            /// </summary>
            public string uid = "admin";
            /// <summary>
            /// Default = 99999999
            /// </summary>
            public string pwd = "99999999";
            public string CameraName = "";
            /// <summary>
            /// Default = CTxUDPDefine.TypeIDs.VideoServer
            /// </summary>
            public CTxUDPDefine.TypeIDs TypeID = CTxUDPDefine.TypeIDs.VideoServer;
            public TxEnum.NetConnectStatus NetStatus;
            public List<ScheduleSettings> Schedules = new List<ScheduleSettings>();
            public bool ssl;
            public TxStruct.CRTSPInfo rtspInfo;

            /// <summary>
            /// Derived on each read from the current ip and Port, so changing either field changes
            /// the key.
            /// </summary>
            public string dicKey
            {
                get
                {
                    return Camera.CreateDicKey(this.ip, this.Port);
                }
            }
        }

        public class ScheduleSettings
        {
            public byte Weekly;
            public int StartTime;
            public int EndTime;
            /// <summary>
            /// All three fields are value types, so the copy is independent and editing it leaves
            /// the original unchanged.
            /// </summary>
            public ScheduleSettings Clone()
            {
                return new ScheduleSettings
                {
                    Weekly = this.Weekly,
                    StartTime = this.StartTime,
                    EndTime = this.EndTime,
                };
            }
        }
    }
}
