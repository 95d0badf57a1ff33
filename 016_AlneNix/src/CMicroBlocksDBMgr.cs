/*
 * Hands out CMicroBlocksDB instances per record number and runs a block search across the online
 * disks. getDB keeps one cached database per record number and replaces it when the drive changes.
 * GetBlockTriggerTimes stores the requested block indexes under a fresh guid in
 * CIndexChecking.checking_indexes. It then queries a new database object on each online HDD with
 * that guid, merges and sorts the times, and removes the guid entry.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.IO;




namespace AlneNix
{
    public static class CMicroBlocksDBMgr
    {
        /// <summary>
        /// One database per record number. getDB is the only method that adds to it or removes from
        /// it.
        /// </summary>
        private static Dictionary<int, CMicroBlocksDB> _dbs = new Dictionary<int, CMicroBlocksDB>();


        /// <summary>
        /// A single letter such as "d" becomes "D:\"; upper-casing and GetFullPath make equal
        /// drives compare equal in getDB. A folder (a drive on Linux) keeps its case, and "X:" (the
        /// writer's form) names the same drive as "X" (the search's).
        /// </summary>
        private static string GetNormalizedDrive(string drive)
        {
            drive = drive.TrimEnd(':');
            if (drive.Length <= 1)
            {
                drive = string.Format("{0}:\\", drive.ToUpper());
            }
            // A one-letter drive is already absolute after the step above; any other relative path
            // is resolved against the current directory.
            drive = Path.GetFullPath(drive);
            return drive;
        }





        /// <summary>
        // 回傳記錄表
        /// </summary>
        public static CMicroBlocksDB getDB(int recNo, string drive)
        {
            drive = GetNormalizedDrive(drive);
            if (_dbs.ContainsKey(recNo))
            {
                // If the same record is asked for on another drive, the old entry is dropped and a
                // new one built, so each record is cached under one drive at a time.
                if (_dbs[recNo].fileDrive == drive)
                {
                    return _dbs[recNo];
                }
                else
                {
                    _dbs.Remove(recNo);
                }
            }
            _dbs.Add(recNo, new CMicroBlocksDB(drive, recNo));


            return _dbs[recNo];
        }

        // 回傳 list<時間>
        public static List<int> GetBlockTriggerTimes(TxStruct.CBlockSearchCondition condition)
        {
            var res = new List<int>();
            var guid = System.Guid.NewGuid().ToString();
            // Indexes are narrowed to short to match the 2-byte block indexes that CMicroBlocksDB
            // stores.
            List<short> checking_indexes = new List<short>();

            foreach (var item in condition.checking_block_indexes)
            {
                checking_indexes.Add((short)item);
            }
            // Dictionary.Add throws on an existing key; a new guid on each call keeps the keys
            // distinct.
            CIndexChecking.checking_indexes.Add(guid, checking_indexes.ToArray());

            foreach (var hdd in CGlobal.HDDs.ToArray())
            {
                if (hdd.Online)
                {
                    var drive = GetNormalizedDrive(hdd.Driver);                    
                    // Builds a new database object per disk instead of using the getDB cache; its
                    // search opens and closes the file itself.
                    var db = new CMicroBlocksDB(drive, condition.recNo);
                    if (db != null)
                    {
                        res.AddRange(db.GetBlockTriggerTimes(condition, guid));                        
                    }
                }
            }
            // Times from several disks are merged and sorted; the same time found on two disks
            // appears twice.
            res.Sort();
            CIndexChecking.checking_indexes.Remove(guid);
            return res;
        }

        public static void Test()
        {
            var condition = new TxStruct.CBlockSearchCondition();

            condition.recNo = 1;
            condition.startTime_utc = DateTime.Parse("2018-03-29 00:00:00");
            condition.endTime_utc = DateTime.Parse("2018-05-31 23:59:59");
            condition.delta_sec = 1;
            condition.threshold = 20;
            
            // Checks block indexes 0 through 1199.
            int count = 1200;
            for (int i = 0; i < count; i++)
            {
                condition.checking_block_indexes.Add(i);
            }

            var res = GetBlockTriggerTimes(condition);

            Console.WriteLine("res.Count = {0}", res.Count);
        }
    }
}
