/*
 * Holds process-wide state as public static fields: configuration objects, startup readiness
 * flags, the active buzzer list, the known disks with their RAID and space totals, and system
 * monitor data. The disk helpers find an entry in HDDs by a case-insensitive match on Driver and
 * change only the first match. BackupDBToDom copies the configured database into DOM_PATH.
 */
using System;
using System.Collections.Generic;


namespace AlneNix
{
    public class CGlobal
    {

        #region  Variables

        public static int MAX_BITRATE_SIZE = 4147200;
        public static long TotalSocketReceiveSize = 0;
        public static CConfig Config = new CConfig();
        public static CConfigMachine ConfigMachine = new CConfigMachine();
        public static SysCheckPoints SysCheckPoint = new SysCheckPoints();
        public static TxStruct.NICInfo nic = null;

        public static List<BuzzerTypes> Buzzers = new List<BuzzerTypes>();
        public static List<TxStruct.HDDInfo> HDDs = new List<TxStruct.HDDInfo>();

        public static Int64 MaxFileNo = 0;
        public static bool IsRaid = false;
        public static TxEnum.RAIDTypes RaidType = TxEnum.RAIDTypes.None;

        public static bool IsNotifyShutdown = false;

        public static Int32 RecycleStartTime = 0;
        public static Int32 _WorkHD = 0;

        public static Int64 HDDTotalSpace = 0;
        public static Int64 HDDAvailableSpace = 0;
        #endregion



        #region Methods

        /// <summary>
        /// Readiness flags that all start false; the one shared instance is SysCheckPoint.
        /// </summary>
        public class SysCheckPoints
        {
            public bool IsNVRService = false;
            public bool IsReadyEnvironment = false;
            public bool IsReadyNetwork = false;
            public bool IsReadyHDD = false;

        }

        /// <summary>
        /// Each member has an explicit number from 0 to 8, so a new member needs a number not
        /// already used.
        /// </summary>
        public enum BuzzerTypes : int
        {
            Network_Speed_Down_Graded = 0,
            NoNetworkAdapter = 1,
            LostNetwork = 2,
            LostAllDevices = 3,
            HDDException = 4,
            HDDWaitConfirm =5,
            StopRecording = 6,
            NoHDD =7,
            CMS= 8
        }

        /// <summary>
        /// When IsRaid is set, a Bad status is dropped: the break leaves the loop without writing
        /// it. Any other status is written to the matching disk. For example, with IsRaid true,
        /// passing Bad keeps the disk's old status. An unknown driver changes nothing.
        /// </summary>
        public static void SetHDStatus(string driver, TxEnum.HDStatus status)
        {
            foreach (var item in HDDs)
            {
                if(item.Driver.ToLower() == driver.ToLower())
                {
                    if (status == TxEnum.HDStatus.Bad)
                    {
                        if(IsRaid)
                        {
                            break;
                        }
                        item.Status = status;
                    }
                    else
                    {
                        item.Status = status;
                    }
                    return;
                }
            }
        }
        /// <summary>
        /// Clears ExceptionCount on the first matching disk. An unknown driver is ignored.
        /// </summary>
        public static void ExceptionReset(string driver)
        {
            foreach (var item in HDDs)
            {
                if(item.Driver.ToLower() == driver.ToLower())
                {
                    item.ExceptionCount = 0;
                    return;
                }
            }
        }

        /// <summary>
        /// Adds one to ExceptionCount on the first matching disk. ExceptionReset starts the count
        /// again from zero.
        /// </summary>
        public static void ExceptionIncrease(string driver)
        {
            foreach (var item in HDDs)
            {
                if(item.Driver.ToLower() == driver.ToLower())
                {
                    item.ExceptionCount++;
                    return;
                }
            }
        }


        #endregion Methods


        #region Backup
        public static bool IsBackupDBToDom = false;
        /// <summary>
        /// Copies Config.NVRDB to _NVR_New.DB in DOM_PATH, replaces _NVR.DB with that copy, then
        /// deletes the temporary file. The paths are built by plain concatenation, so DOM_PATH must
        /// end with any separator it needs. File errors are not caught here.
        /// </summary>
        public static void BackupDBToDom()
        {

            if (System.IO.Directory.Exists(CConfig.DOM_PATH))
            {
                string SourceDB = CConfig.DOM_PATH + "_NVR_New.DB";
                string TargetDB = CConfig.DOM_PATH + "_NVR.DB";

                // Stops when the configured database is the temporary file itself, because the
                // later delete would remove it.
                if (Config.NVRDB.ToLower() != SourceDB.ToLower())
                {
                    if (System.IO.File.Exists(Config.NVRDB))
                    {
                        System.IO.File.Copy(Config.NVRDB, SourceDB, true);
                        if (System.IO.File.Exists(TargetDB))
                        {
                            System.IO.File.Delete(TargetDB);
                        }
                        System.IO.File.Copy(SourceDB, TargetDB, true);
                        System.IO.File.Delete(SourceDB);
                        CLog.WriteLine(CLog.LogType.System, "Backup Database From {0} To {1}", Config.NVRDB, TargetDB);
                    }
                }

            }
        }
        #endregion

        #region Save System Monitor Data
        public static CSystemData SYSTEM_MONITOR = new CSystemData();
        public static bool ShowSysMonitor = false;
        #endregion
    }
}
