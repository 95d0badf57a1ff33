/*
 * Stores per-frame motion block values in one SQLite file per record number and searches them by
 * time. AddLogs buffers logs, then AddLogsinList opens the file, writes the buffered frames in one
 * transaction and closes it; if the commit fails, the logs stay buffered for the next call. Each
 * block value is mapped to a bucket through THRESHOLDS, and the block indexes of each bucket are
 * stored as packed bytes in a T_n column. GetBlockTriggerTimes queries the buckets at or above a
 * threshold and collects frame times through a reader callback.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.IO;

namespace AlneNix
{
    public class CMicroBlocksDB
    {
        private string blocksDir { get { return Path.Combine(_drive, BLOCKS_DIR_NAME); } }
        /// <summary>
        /// The path is &lt;drive&gt;/MicroBlocks/&lt;index&gt;.db, so each index has its own
        /// database file under the drive.
        /// </summary>
        private string _dbFile { get { return Path.Combine(blocksDir, string.Format("{0}.db", _index)); } }
        public string fileDrive { get { return _drive; } }
        private int _index;

        private string _drive;
        private SQLite.CSQLite _sqlite;
        /// <summary>
        /// Ascending bucket edges. getThreshold_index depends on this order, and columns T_1 to
        /// T_10 hold blocks that reach the first to the tenth edge.
        /// </summary>
        public static readonly byte[] THRESHOLDS = new byte[]
        {
            20, 30, 40, 50, 60, 70, 95, 105, 110, 120
        };
        private byte THRESHOLD_MIN { get { return THRESHOLDS[0]; } }
        private List<TxStruct.CMicroBlocksLog> _logsToAdd = new List<TxStruct.CMicroBlocksLog>();
        private const string BLOCKS_DIR_NAME = "MicroBlocks";
        private const int LOG_TIME_DUR_SEC = 3;
        private int _lastLogTime;
        private int nextLogTime { get { return _lastLogTime + LOG_TIME_DUR_SEC; } }

        public CMicroBlocksDB(string drive, int index)
        {
            _drive = drive;
            _index = index;
            init();

        }


        private void init()
        {
            // Creates the MicroBlocks folder when the object is built; CreateDirectory does
            // nothing if the folder already exists.
            Directory.CreateDirectory(blocksDir);
        }

        // 開啟 blocks db
        private bool Open()
        {
            // Close sets _sqlite to null, so each Open after a Close goes through CreateDB and
            // builds a new wrapper.
            if (_sqlite == null)
            {
                SQLite.CSQLite.CreateDB(_dbFile);
                _sqlite = new SQLite.CSQLite(_dbFile);
            }

            if (!_sqlite.IsOpen)
            {
                _sqlite.Open();
                // If optimizing throws, the connection is closed and the error logged, so Open
                // returns false instead of throwing.
                try
                {
                    _sqlite.OptimizeWithoutVACUUM();
                }
                catch (Exception ex)
                {
                    _sqlite.Close();
                    CLog.WriteLine(CLog.LogType.Execption, string.Format("failed to open db {0}, ex = {1}", _dbFile, ex.Message));
                }
            }
            return _sqlite.IsOpen;
        }


        // 關閉 blocks db
        private void Close()
        {
            if (_sqlite == null)
                return;
            if (_sqlite.IsOpen)
                _sqlite.Close();
            _sqlite = null;
        }


        // 取得門檻值
        private static int getThreshold_index(byte value)
        {
            // Returns the first i with value below THRESHOLDS[i], which is how many edges the
            // value reaches: 15 gives 0, 20 gives 1, 100 gives 7, and 120 or more gives 10.
            for (byte i = 0; i < THRESHOLDS.Length; i++)
            {
                if ((value < THRESHOLDS[i]))
                {
                    return i;
                }
            }
            return (THRESHOLDS.Length);
        }


        // 寫入移動偵測資訊
        // 傳回 是否執行完畢
        public bool AddLogs(params TxStruct.CMicroBlocksLog[] logs)
        {
            // Null or empty input returns false without touching the buffer or the file.
            if (logs == null || logs.Length <= 0)
                return false;
            _logsToAdd.AddRange(logs);
            return AddLogsinList();
        }


        // 新增移動偵測記錄，跳過不需產生移動偵測記錄的部分
        // 傳回 是否新增移動之訊息
        private bool AddLogsinList()
        {
            var sw = new System.Diagnostics.Stopwatch();
            sw.Start();
            Console.WriteLine("AddLogsinList, _logsToAdd.Count = {0}",_logsToAdd.Count);
            if (_logsToAdd.Count <= 0)
                return true;

            // Works on a snapshot array, so the buffer is cleared only after the whole batch
            // commits.
            var logToAdd = _logsToAdd.ToArray();
            if (!Open())
                return false;

            var sqlsentense = new SQLite.CSQLite.SQLStatement();
            _sqlite.Transcation(SQLite.CSQLite.TranscationOperations.Begin);
            foreach (var blockLog in logToAdd)
            {
                sqlsentense.Parameters.Clear();
                // Groups block positions by bucket. Values below 20 fall in bucket 0 and are left
                // out.
                Dictionary<int, List<short>> valueindexDict = new Dictionary<int, List<short>>();
                byte maxBlockValue = 0;
                for (short i = 0; i < blockLog.blocks.blockValues.Count; i++)
                {
                    // The maximum covers every block, including those in bucket 0, and is stored
                    // for the MaxBlockValue filter used in searches.
                    maxBlockValue = Math.Max(maxBlockValue, blockLog.blocks.blockValues[i]);
                    int val = getThreshold_index(blockLog.blocks.blockValues[i]);
                    if (val > 0)
                    {
                        if (!valueindexDict.ContainsKey(val))
                            valueindexDict.Add(val, new List<short>());

                        valueindexDict[val].Add(i);
                    }
                }

                // A frame with no block value of 20 or more writes no row.
                if (valueindexDict.Count > 0)
                {
                    var cmd_sb = new StringBuilder();
                    var valueIndexes = new int[valueindexDict.Count];
                    valueindexDict.Keys.CopyTo(valueIndexes, 0);

                    cmd_sb.Append("INSERT INTO MicroBlocks (FileNo,FrameIndex,FrameTime,BlockWidth,BlockHeight,FrameWidth,FrameHeight,MaxBlockValue");
                    // Only buckets present in this frame become columns, so the SQL changes from
                    // frame to frame. Buckets 1 and 7 give ",T_1,T_7" here and ",@v0,@v1" below.
                    // Both lists are built from the same valueIndexes array, so each column lines
                    // up with its parameter.
                    for (int i = 0; i < valueIndexes.Length; i++)
                    {
                        cmd_sb.AppendFormat(",T_{0}", valueIndexes[i]);
                    }
                    cmd_sb.Append(") VALUES (@vFileNo,@vFrameIndex,@vFrameTime,@vBlockWidth,@vBlockHeight,@vFrameWidth,@vFrameHeight,@vMaxBlockValue");
                    for (int i = 0; i < valueIndexes.Length; i++)
                    {
                        var valueIndex_parameter = string.Format("@v{0}", i);
                        cmd_sb.AppendFormat(",{0}", valueIndex_parameter);
                        var blockIndex = valueindexDict[valueIndexes[i]].ToArray();
                        // BlockCopy counts bytes, so n shorts become 2n bytes in machine byte
                        // order; two indexes make 4 bytes.
                        var blockIndexBytes = new byte[blockIndex.Length * 2]; // short -> byte[]
                        System.Buffer.BlockCopy(blockIndex, 0, blockIndexBytes, 0, blockIndexBytes.Length);
                        sqlsentense.Parameters.Add(valueIndex_parameter, blockIndexBytes);
                    }
                    cmd_sb.Append(");");
                    sqlsentense.CommandText = cmd_sb.ToString();

                    sqlsentense.Parameters.Add("@vFileNo", blockLog.fileNo);
                    sqlsentense.Parameters.Add("@vFrameIndex", blockLog.frameIndex);
                    sqlsentense.Parameters.Add("@vFrameTime", blockLog.frameTime);
                    // Block sizes are stored as bytes and frame sizes as shorts.
                    sqlsentense.Parameters.Add("@vBlockWidth", (byte)blockLog.blocks.blockSize.Width);
                    sqlsentense.Parameters.Add("@vBlockHeight", (byte)blockLog.blocks.blockSize.Height);
                    sqlsentense.Parameters.Add("@vFrameWidth", (short)blockLog.blocks.frameSize.Width);
                    sqlsentense.Parameters.Add("@vFrameHeight", (short)blockLog.blocks.frameSize.Height);
                    sqlsentense.Parameters.Add("@vMaxBlockValue", (byte)maxBlockValue);
                    _sqlite.ExecuteNonQuery(sqlsentense);
                }
                
            }
            
            try
            {
                // On a failed commit the transaction is rolled back and _logsToAdd is kept, so the
                // final return is false and the frames are written again on the next AddLogs.
                _sqlite.Transcation(SQLite.CSQLite.TranscationOperations.Commit);
                Console.WriteLine("AddLogsinList, success, count = {0}, ElapsedMilliseconds : {1}", _logsToAdd.Count, sw.ElapsedMilliseconds);
                _logsToAdd.Clear();
            }
            catch (Exception)
            {
                _sqlite.Transcation(SQLite.CSQLite.TranscationOperations.Rollback);
                Console.WriteLine("AddLogsinList, failed");
            }
            // The file is closed after every batch, so each call reopens it.
            Close();
            return (_logsToAdd.Count <= 0);
        }


        // 回傳 list<時間>
        public List<int> GetBlockTriggerTimes(TxStruct.CBlockSearchCondition condition, string id)
        {
            List<int> results = new List<int>();
            // Registers the CIndexChecking function type with System.Data.SQLite before each
            // search, ahead of the CHK_BLOCK call in the query.
            System.Data.SQLite.SQLiteFunction.RegisterFunction(typeof(CIndexChecking));
            var sw = System.Diagnostics.Stopwatch.StartNew();
            if (!Open())
            {
                return results;
            }
            Console.WriteLine("GetBlockTriggerTimes [ recNo = {0} ] , Open : {1} ms", _index, sw.ElapsedMilliseconds);
            sw.Reset(); sw.Start();
            List<string> valueIndexes = new List<string>();
            // Columns run from the threshold's bucket up to T_10: a threshold of 20 gives
            // T_1..T_10, and 100 gives T_7..T_10.
            for (int i = getThreshold_index(condition.threshold); i <= THRESHOLDS.Length; i++)
            {
                valueIndexes.Add(string.Format("T_{0}", i));
            }
            var t_s = String.Join(",", valueIndexes.ToArray());

            // 篩選出符合條件的紀錄
            var innerSelect = string.Format("SELECT FrameTime, {0} FROM MicroBlocks WHERE BlockWidth=40 AND BlockHeight=30 AND FrameTime >={1} AND FrameTime<={2} AND MaxBlockValue>={3}",
                t_s,
                libTools.BitConverterEx.ToTime_T(condition.startTime_utc),
                libTools.BitConverterEx.ToTime_T(condition.endTime_utc),
                condition.threshold);

            // 篩選出符合條件的紀錄
            var selectSentense = new System.Text.StringBuilder();
            // The inner query keeps only frames with 40x30 blocks, inside the time range and with
            // MaxBlockValue at or above the threshold. CHK_BLOCK then receives the id and those T_
            // columns. Integer division rounds each time down to a multiple of delta_sec, and
            // DISTINCT merges the results: with delta_sec 10, times 1005 and 1009 both become
            // 1000.
            selectSentense.AppendFormat("SELECT DISTINCT (FrameTime / {0} * {0}) AS FRMTIME FROM ({1}) WHERE CHK_BLOCK(@vId,{2}) ORDER BY FRAMETIME;",
                condition.delta_sec, innerSelect, t_s);

            var sqlsentense = new SQLite.CSQLite.SQLStatement(selectSentense.ToString());
            // The id goes in as a bound parameter, not as text inside the SQL.
            sqlsentense.Parameters.Add("@vId", id);
          
            object objres = results;
            // The list is passed through a ref object and blockTriggerTimes_CB adds to that same
            // instance, so results fills up without being reassigned.
            _sqlite.ExecuteReader(sqlsentense, blockTriggerTimes_CB, ref objres);


            Console.WriteLine("GetBlockTriggerTimes [ recNo = {0} ] , ExecuteReader : {1} ms", _index, sw.ElapsedMilliseconds);

            Close();
            return results;
        }


        /// <summary>
        /// Called once per row; FRMTIME is converted through UInt32 to int and added to the
        /// caller's list.
        /// </summary>
        private bool blockTriggerTimes_CB(Dictionary<string, object> value, ref object obj)
        {
            var results = obj as List<int>;
            results.Add((int)Convert.ToUInt32(value["FRMTIME"]));
            return false;
        }

    }
}
