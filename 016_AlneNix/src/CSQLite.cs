using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SQLite;

namespace SQLite
{
    /// <summary>
    /// One SQLite database file over System.Data.SQLite: creates it with the schema of its type
    /// (the motion-block index or the recorded-file log), runs statements whose values are named
    /// parameters, and hands each row of a query to a callback.
    /// </summary>
    public class CSQLite
    {
        public enum DBTypes
        {
            MicroBlocks,
            H264RecFileDB__2_0,
        }

        public enum TranscationOperations
        {
            Begin,
            Commit,
            Rollback,
        }

        /// <summary>
        /// Gets one row, column name to value; returning true stops the reader.
        /// </summary>
        public delegate bool ReaderCallback(Dictionary<string, object> row, ref object state);

        public class SQLStatement
        {
            public string CommandText;
            public Dictionary<string, object> Parameters = new Dictionary<string, object>();
            public SQLStatement() { }
            public SQLStatement(string commandText) { CommandText = commandText; }
        }

        /// <summary>
        /// MicroBlocks: one row per frame, with the indexes of the blocks at each motion level in
        /// T_0..T_10 (2-byte block indexes). FileInfo: one row per recorded file.
        /// </summary>
        private static readonly Dictionary<DBTypes, string> Schemas = new Dictionary<DBTypes, string>
        {
            { DBTypes.MicroBlocks, "CREATE TABLE IF NOT EXISTS MicroBlocks (FileNo INTEGER, FrameIndex INTEGER, FrameTime INTEGER, BlockWidth INTEGER, BlockHeight INTEGER, FrameWidth INTEGER, FrameHeight INTEGER, MaxBlockValue INTEGER, T_0 BLOB, T_1 BLOB, T_2 BLOB, T_3 BLOB, T_4 BLOB, T_5 BLOB, T_6 BLOB, T_7 BLOB, T_8 BLOB, T_9 BLOB, T_10 BLOB);" +
                                   "CREATE INDEX IF NOT EXISTS IX_MicroBlocks_FrameTime ON MicroBlocks (FrameTime);" },
            { DBTypes.H264RecFileDB__2_0, "CREATE TABLE IF NOT EXISTS FileInfo (FileNo INTEGER PRIMARY KEY, StartTime DATETIME, EndTime DATETIME, BSampleCount INTEGER, LSampleCount INTEGER, ASampleCount INTEGER, MacInFile BLOB, MapFileNo INTEGER);" },
        };

        private readonly string _file;
        private SQLiteConnection _conn;

        public CSQLite(string file)
        {
            _file = file;
        }

        public bool IsOpen { get { return _conn != null && _conn.State == ConnectionState.Open; } }

        /// <summary>
        /// Creates the file if missing and any table of the schema it lacks; tables (CREATE
        /// statements) replaces the schema of type when given.
        /// </summary>
        public static void CreateDB(string file, DBTypes type = DBTypes.MicroBlocks, string tables = null)
        {
            CSQLite db = new CSQLite(file);
            db.Open();
            try
            {
                db.ExecuteNonQuery(new SQLStatement(tables ?? Schemas[type]));
            }
            finally
            {
                db.Close();
            }
        }

        public void Open()
        {
            Close();
            _conn = new SQLiteConnection("Data Source=" + _file);
            _conn.Open();
        }

        public void Close()
        {
            if (_conn == null) return;
            _conn.Close();
            _conn.Dispose();
            _conn = null;
        }

        /// <summary>
        /// The speed settings of CNVRDB's optimisation, without rewriting the file.
        /// </summary>
        public void OptimizeWithoutVACUUM()
        {
            ExecuteNonQuery(new SQLStatement("PRAGMA synchronous=OFF; PRAGMA cache_size=20000; PRAGMA temp_store=MEMORY;"));
        }

        public void Transcation(TranscationOperations operation)
        {
            ExecuteNonQuery(new SQLStatement(operation == TranscationOperations.Begin ? "BEGIN" : operation == TranscationOperations.Commit ? "COMMIT" : "ROLLBACK"));
        }

        private SQLiteCommand CreateCommand(SQLStatement statement)
        {
            SQLiteCommand cmd = _conn.CreateCommand();
            cmd.CommandText = statement.CommandText;
            foreach (var p in statement.Parameters)
            {
                cmd.Parameters.Add(new SQLiteParameter(p.Key, p.Value ?? DBNull.Value));
            }
            return cmd;
        }

        public int ExecuteNonQuery(SQLStatement statement)
        {
            using (SQLiteCommand cmd = CreateCommand(statement))
            {
                return cmd.ExecuteNonQuery();
            }
        }

        public void ExecuteReader(SQLStatement statement, ReaderCallback callback, ref object state)
        {
            using (SQLiteCommand cmd = CreateCommand(statement))
            using (SQLiteDataReader reader = cmd.ExecuteReader())
            {
                while (reader.Read())
                {
                    var row = new Dictionary<string, object>();
                    for (int i = 0; i < reader.FieldCount; i++)
                    {
                        row[reader.GetName(i)] = reader.IsDBNull(i) ? null : reader.GetValue(i);
                    }
                    if (callback(row, ref state)) break;
                }
            }
        }
    }
}
