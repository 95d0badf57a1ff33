/*
 * Appends one recording-file summary row to RecLog.db in the given directory. It first calls
 * CSQLite.CreateDB with the H264RecFileDB__2_0 type, then opens a connection, runs a parameterized
 * INSERT into FileInfo with MapFileNo set to NULL, and closes the connection. Each call opens its
 * own connection, and Close is skipped if ExecuteNonQuery throws.
 */
using System;
using SQLite;
using System.IO;
namespace AlneNix
{
    public class CPrivacyExportDB
    {
        /// <summary>
        /// Plain values copied into one row; mif is stored as a byte array in MacInFile.
        /// </summary>
        public class LogData
        {
            public int fileNo;
            public DateTime startTime;
            public DateTime endTime;
            public int b_count;
            public int l_count;
            public int a_count;
            public byte[] mif;
        }

        public static void AddFileLog(string dir, LogData log)
        {
            string dbPath = Path.Combine(dir, "RecLog.db");
            CSQLite.CreateDB(dbPath, CSQLite.DBTypes.H264RecFileDB__2_0, null);

            CSQLite m_db = new CSQLite(dbPath);

            m_db.Open();
            CSQLite.SQLStatement SQL = new CSQLite.SQLStatement();
            SQL.CommandText = @"INSERT INTO FileInfo (FileNo,StartTime,EndTime,BSampleCount,LSampleCount,ASampleCount,MacInFile,MapFileNo) VALUES (@vFileNo,@vStartTime,@vEndTime,@vBSC,@vLSC,@vASC,@vMacInFile,NULL)";
            SQL.Parameters.Add("@vFileNo", log.fileNo);
            SQL.Parameters.Add("@vStartTime", log.startTime);
            SQL.Parameters.Add("@vEndTime", log.endTime);
            SQL.Parameters.Add("@vBSC", log.b_count);
            SQL.Parameters.Add("@vLSC", log.l_count);
            SQL.Parameters.Add("@vASC", log.a_count);
            SQL.Parameters.Add("@vMacInFile", log.mif);
            m_db.ExecuteNonQuery(SQL);
            m_db.Close();
        }
    }
}
