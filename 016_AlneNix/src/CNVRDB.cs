using System;
using System.Collections.Generic;
using System.Text;
using System.IO;
using System.Data.SQLite;
using System.Text.RegularExpressions;
using System.Windows.Forms;
using System.Data;

namespace AlneNix
{
    /// <summary>
    /// 多硬盘录像机服务端数据库类
    /// </summary>
    public static class CNVRDB
    {
        /// <summary>
        /// 错误代码
        /// </summary>
        public enum DBErrCode
        {
            OK,//执行成功
            Fault,//执行失败
            NotExistDBFile,//不存在的数据库文件
            ErrConn,//数据库连接失败
            ErrCreateTable,//创建表失败
            ErrFillDefaultData,//填充系统初始数据失败
            ErrNoData,//无数据
            NoSuchTable,//无可用的表
            NoSuchField,//无可用的表字段
            FieldTypeNotMatch,//字段类型不匹配
        }

        /// <summary>
        /// 数据表字段定义类
        /// </summary>
        public struct ColumnDefination
        {

            /// <summary>
            /// 字段名称
            /// </summary>
            public string Name;
            /// <summary>
            /// 数据长度
            /// </summary>
            public int MaxLength;
            /// <summary>
            /// 是否为主键
            /// </summary>
            public bool PrimaryKey;
            /// <summary>
            /// 字段类型
            /// </summary>
            public SQLiteTypes type;
            /// <summary>
            /// 默认值
            /// </summary>
            public object Default;
            /// <summary>
            /// 是否允许为空值
            /// </summary>
            public bool NotNull;

            /// <summary>
            /// Builds a column definition from its parts; the only processing is on the default
            /// value, where null and DBNull are both stored as null so later code has just one
            /// empty form to test.
            /// </summary>
            public ColumnDefination(
                string n,
                int len,
                bool key,
                object def,
                SQLiteTypes colType,
                bool notnull
                )
            {
                this.Name = n
                    ;
                this.MaxLength = len;
                this.PrimaryKey = key;
                // DBNull.Value and null both collapse to null here, e.g. def = DBNull.Value gives
                // Default == null, the same result GetColumns produces for a column whose
                // dflt_value is NULL.
                if (def != null && !def.Equals(System.DBNull.Value))
                {
                    this.Default = def;
                }
                else
                {
                    this.Default = null;
                }
                type = colType;
                this.NotNull = notnull;
            }

        }

        /// <summary>
        /// 各通道的录像文件起止时间
        /// </summary>
        public struct ChannelStartTimeEndTime
        {
            /// <summary>
            /// 开始时间
            /// </summary>
            public Int32 StartTime;
            /// <summary>
            /// 结束时间
            /// </summary>
            public Int32 EndTime;
        }

        /// <summary>
        /// HDID 与 Driver 对应关系
        /// </summary>
        private struct HDID_Driver
        {
            /// <summary>
            /// Drive name in the form GetHDIDList builds, with ':\' appended to the stored letter;
            /// AlterTables compares this form against CGlobal.HDDs[i].Driver when it looks up the
            /// disk serial number.
            /// </summary>
            public string HDID;
            public string Driver;
        }

        /// <summary>
        /// 可用的数据库数据类型
        /// </summary>
        public enum SQLiteTypes
        {
            /// <summary>
            /// 未知的数据类型
            /// </summary>
            Unknown = -1,
            /// <summary>
            /// 为整形并且为表的主键之一
            /// </summary>
            AUTOINC = 0,
            /// <summary>
            /// 64位的整数类型
            /// </summary>
            BIGINT = 1,
            /// <summary>
            /// 二进制大对象，用于非文本类型（图片、音频、视频、压缩包...文本编辑器打开时为乱码）
            /// </summary>
            BLOB = 2,
            /// <summary>
            /// 二进制大对象，用于文本类型
            /// </summary>
            BLOB_TEXT = 3,
            /// <summary>
            /// 布尔值 值为0或者1
            /// </summary>
            BOOL = 4,
            /// <summary>
            /// 布尔值 值为0或者1
            /// </summary>
            BOOLEAN = 5,
            /// <summary>
            /// 单字节字符串类型
            /// </summary>
            CHAR = 6,
            /// <summary>
            /// Member values must stay in step with SQLiteTypeMap, because GetColumns casts an
            /// index into that array straight to this enum; a lookup that fails returns -1, which
            /// lands on Unknown.
            /// </summary>
            CLOB = 7,
            /// <summary>
            /// 货币类型
            /// </summary>
            CURRENCY = 8,
            /// <summary>
            /// 日期类型
            /// </summary>
            DATE = 9,
            DATETEXT = 10,
            /// <summary>
            /// 时间类型
            /// </summary>
            DATETIME = 11,
            /// <summary>
            /// 精确数值类型
            /// </summary>
            DEC = 12,
            /// <summary>
            /// 精确数值类型
            /// </summary>
            DECIMAL = 13,
            /// <summary>
            /// 双精度小数类型
            /// </summary>
            DOUBLE = 14,
            /// <summary>
            /// 双精度小数类型
            /// </summary>
            DOUBLE_PRECISION = 15,
            /// <summary>
            /// 单精度小数类型
            /// </summary>
            FLOAT = 16,
            GRAPHIC = 17,
            /// <summary>
            /// GUID类型，其实是 CHAR(36)
            /// </summary>
            GUID = 18,
            /// <summary>
            /// 二进制大对象，用于非文本类型（图片、音频、视频、压缩包...文本编辑器打开时为乱码）
            /// </summary>
            IMAGE = 19,
            /// <summary>
            /// 整形
            /// </summary>
            INT = 20,
            /// <summary>
            /// 整形
            /// </summary>
            INT64 = 21,
            /// <summary>
            /// 整形
            /// </summary>
            INTEGER = 22,
            /// <summary>
            /// 整形
            /// </summary>
            LARGEINT = 23,
            /// <summary>
            /// 备注类型，其实是 TEXT
            /// </summary>
            MEMO = 24,
            /// <summary>
            /// 货币类型
            /// </summary>
            MONEY = 25,
            NCHAR = 26,
            NTEXT = 27,
            /// <summary>
            /// 精确数值类型
            /// </summary>
            NUMBER = 28,
            /// <summary>
            /// 精确数值类型
            /// </summary>
            NUMERIC = 29,
            NVARCHAR = 30,
            NVARCHAR2 = 31,
            PHOTO = 32,
            PICTURE = 33,
            RAW = 34,
            /// <summary>
            /// 单精度小数类型
            /// </summary>
            REAL = 35,
            SMALLINT = 36,
            SMALLMONEY = 37,
            /// <summary>
            /// 字符串
            /// </summary>
            TEXT = 38,
            /// <summary>
            /// 时间类型
            /// </summary>
            TIME = 39,
            /// <summary>
            /// 时间类型
            /// </summary>
            TIMESTAMP = 40,
            TINYINT = 41,
            VARBINARY = 42,
            /// <summary>
            /// 字符串
            /// </summary>
            VARCHAR = 43,
            VARCHAR2 = 44,
            /// <summary>
            /// 字符串
            /// </summary>
            WORD = 45,
        }

        /// <summary>
        /// 数据表结构
        /// </summary>
        public struct TableSchema
        {
            /// <summary>
            /// Each field takes the same-named column of GetSchema("Tables"); the copy routines use
            /// TABLE_NAME for the select and insert text and run TABLE_DEFINITION as the CREATE
            /// statement on the target file.
            /// </summary>
            public string TABLE_CATALOG;
            public string TABLE_SCHEMA;
            public string TABLE_NAME;
            public string TABLE_TYPE;
            public string TABLE_ID;
            public string TABLE_ROOTPAGE;
            public string TABLE_DEFINITION;
        }

        /// <summary>
        /// SQLite 数据库连接对象
        /// </summary>
        static SQLiteConnection _Conn = null;

        /// <summary>
        /// 刷卡信息表名
        /// </summary>
        const string T_CardReaderInfo = "T_CardReaderInfo";
        /// <summary>
        /// 自动删尾的最大容量
        /// </summary>
        const int RECYLE_DEL_SIZE = 64;
        /// <summary>
        /// 文件失败次数
        /// </summary>
        const int MAX_FILE_ERR = 3;

        /// <summary>
        /// 循环删除的队列
        /// </summary>
       static Queue<TxStruct.DBFileInfo> _RecyleFileQueue = new Queue<TxStruct.DBFileInfo>();
        /// <summary>
        /// Lock taken by CheckRecyleFile around every use of _RecyleFileQueue, so two callers of
        /// GetWriteFile cannot refill or dequeue the shared queue at the same time.
        /// </summary>
        static object _syncRecycle = new Object();
        /// <summary>
        /// 时光倒流偏移时间
        /// </summary>
        const int RECYCLE_SATRT_TIME_OFFSET = 60 * 30;

        /// <summary>
        /// SQLite数据类型名称集合，用于与数据库创建的字段的数据类型形成映射关系
        /// </summary>
        static readonly string[] SQLiteTypeMap = new string[]{
        "AUTOINC",
        "BIGINT",
        "BLOB",
        "BLOB_TEXT",
        "BOOL",
        "BOOLEAN",
        "CHAR",
        "CLOB",
        "CURRENCY",
        "DATE",
        "DATETEXT",
        "DATETIME",
        "DEC",
        "DECIMAL",
        "DOUBLE",
        "DOUBLE PRECISION",
        "FLOAT",
        "GRAPHIC",
        "GUID",
        "IMAGE",
        "INT",
        "INT64",
        "INTEGER",
        "LARGEINT",
        "MEMO",
        "MONEY",
        "NCHAR",
        "NTEXT",
        "NUMBER",
        "NUMERIC",
        "NVARCHAR",
        "NVARCHAR2",
        "PHOTO",
        "PICTURE",
        "RAW",
        "REAL",
        "SMALLINT",
        "SMALLMONEY",
        "TEXT",
        "TIME",
        "TIMESTAMP",
        "TINYINT",
        "VARBINARY",
        "VARCHAR",
        "VARCHAR2",
        "WORD"
        };

        /// <summary>
        /// 数据库连接
        /// </summary>
        public static SQLiteConnection Conn
        {
            // Exposes the shared connection. It is null until Open or Create succeeds and again
            // after Open's failure path clears it, so callers have to check it before use.
            get { return CNVRDB._Conn; }
        }

        /// <summary>
        /// Checks that a database file can be opened and maintained without touching the shared
        /// _Conn. It opens a private connection, then runs Optimization, VACUUM and
        /// ReIndexAllTables in turn, each only if the previous step returned OK. The first failing
        /// step's Fault is returned, so a file lacking T_file, T_Record_m or T_Record_d fails at
        /// the reindex step.
        /// </summary>
        public static DBErrCode TestDB(string strDB)
        {
            DBErrCode ret = DBErrCode.OK;
            SQLiteConnection conn = null;
            conn = new SQLiteConnection("Data Source=" + strDB);
            try
            {
                //尝试连接
                if (ret == DBErrCode.OK)
                {
                    try
                    {
                        // A file that cannot be opened sets Fault here, and every later step is
                        // skipped by its ret check.
                        conn.Open();
                        ret = DBErrCode.OK;
                    }
                    catch (Exception)
                    {
                        ret = DBErrCode.Fault;
                    }

                }
                //优化失败不需要报错
                if (ret == DBErrCode.OK)
                {
                    ret = Optimization(conn);
                }

                //压缩失败不需要报错
                if (ret == DBErrCode.OK)
                {
                    ret = VACUUM(conn);
                }

                //重建索引是为了读取的速度所考虑的，失败时不需要报告错误
                if (ret == DBErrCode.OK)
                {
                    ret = ReIndexAllTables(conn);
                }

            }
            catch (Exception)
            {
                ret = DBErrCode.Fault;
            }
            finally
            {
                // The finally block closes and disposes the private connection on every path,
                // including after an exception from one of the maintenance steps.
                if (conn != null)
                {
                    conn.Close();
                    conn.Dispose();
                    conn = null;
                }
            }

            return ret;
        }

        /// <summary>
        /// 打开数据库
        /// </summary>
        /// <param name="strDB">数据库文件路径</param>
        public static DBErrCode Open(string strDB)
        {
            // Each maintenance step below runs only while ret is still OK, so the first Fault
            // skips the rest and is returned; the two log trims are the exception and run whatever
            // ret holds.
            DBErrCode ret = DBErrCode.OK;

            try
            {
                // This first open and close only proves the file can be opened; the connection has
                // to be released before TransformDatabase renames the file and rebuilds it at the
                // same path.
                _Conn = new SQLiteConnection("Data Source=" + strDB);
                _Conn.Open();
                
                //先关闭连接，以便进行数据库结构转换
                _Conn.Close();
                _Conn.Dispose();
                _Conn = null;

                // 数据库结构转换
                ret = TransformDatabase(strDB);

                //转换成功再重新打开
                if (ret == DBErrCode.OK)
                {
                    try
                    {
                        // Reopens the shared connection on the rebuilt file; every step after this
                        // point works through _Conn.
                        _Conn = new SQLiteConnection("Data Source=" + strDB);
                        _Conn.Open();
                        ret = DBErrCode.OK;
                    }
                    catch (Exception)
                    {
                        ret = DBErrCode.Fault;
                    }
                }

                //优化失败不需要报错
                if (ret == DBErrCode.OK)
                {
                    ret = Optimization(_Conn);
                }

                //打开数据库时清理超量的报警日志
                CheckAlarmRecords();

                // 清理超量的刷卡记录
                CheckCardReaderInfo();

                //压缩失败不需要报错
                if (ret == DBErrCode.OK)
                {
                    // VACUUM runs after the trims so the pages freed by their deletes are given
                    // back from the file.
                    ret = VACUUM(_Conn);
                }

                //重建索引是为了读取的速度所考虑的，失败时不需要报告错误
                if (ret == DBErrCode.OK)
                {
                    // A missing core table makes REINDEX throw, which gives Fault here and
                    // prevents AlterTables from running.
                    ret = ReIndexAllTables(_Conn);
                }

                //兼容性考虑，在更新时可能需要修改表结构，增加字段等
                if (ret == DBErrCode.OK)
                {
                    // AlterTables runs last, once REINDEX has shown that T_file, T_Record_m and
                    // T_Record_d exist, and adds the columns or tables that an older schema lacks.
                    ret = AlterTables();
                }
            }
            catch (Exception)
            {
                // Any exception thrown above lands here, including one from TransformDatabase's
                // file rename. The shared connection is closed and set to null so later callers
                // see no open database.
                if (_Conn != null)
                {
                    _Conn.Close();
                    _Conn.Dispose();
                    _Conn = null;
                }
                ret = DBErrCode.Fault;
            }
            return ret;
        }


        /// <summary>
        /// 数据库备份
        /// </summary>
        /// <param name="strDB">备份的数据源文件</param>
        /// <param name="strDestDB">目标数据库</param>
        public static DBErrCode BackupDatabase(string strDB, string strDestDB)
        {
            // Copies strDB table by table into a fresh file at strDestDB, using the same
            // schema-then-data scheme as TransformDatabase. The shared _Conn is closed and
            // disposed first and is not reopened here, so the caller has to call Open again
            // afterwards. Exceptions from opening, schema reading or table creation propagate; a
            // failed insert rolls back that one table and the copy continues with the next.
            DBErrCode ret = DBErrCode.OK;
            SQLiteConnection connDest = null;
            SQLiteConnection connSource;
            SQLiteCommand cmd;

            #region 先关闭当前的数据库连接对象
            if (_Conn != null)
            {
                _Conn.Close();
                _Conn.Dispose();
            }
            #endregion

            // The start line is logged before any file work, so a later exception leaves a start
            // entry with no matching Completed or Fail line.
            CLog.WriteLine(CLog.LogType.System, "Start Backup Database {0} To {1}", strDB, strDestDB);

            //先删除原有数据库
            if (File.Exists(strDestDB))
            {
                // An existing target is deleted so that the CREATE TABLE statements below start
                // from an empty file instead of failing on tables that already exist.
                File.Delete(strDestDB);
            }

            #region 创建数据库

            connDest = new SQLiteConnection("Data Source=" + strDestDB);
            connDest.Open();
            Optimization(connDest);
            connSource = new SQLiteConnection("Data Source=" + strDB);
            connSource.Open();
            //建立数据表结构
            List<TableSchema> tableSchemaList = new List<TableSchema>();
            // GetSchema("Tables") returns one row per table, with its CREATE statement in
            // TABLE_DEFINITION; every table is created in the target before any data is copied.
            DataTable tables = connSource.GetSchema("Tables");
            foreach (DataRow row in tables.Rows)
            {
                TableSchema schema = new TableSchema();
                foreach (DataColumn col in tables.Columns)
                {
                    switch (col.ColumnName)
                    {
                        case "TABLE_CATALOG":
                            schema.TABLE_CATALOG = Convert.ToString(row[col]);
                            break;
                        case "TABLE_SCHEMA":
                            schema.TABLE_SCHEMA = Convert.ToString(row[col]);
                            break;
                        case "TABLE_NAME":
                            schema.TABLE_NAME = Convert.ToString(row[col]);
                            break;
                        case "TABLE_TYPE":
                            schema.TABLE_TYPE = Convert.ToString(row[col]);
                            break;
                        case "TABLE_ID":
                            schema.TABLE_ID = Convert.ToString(row[col]);
                            break;
                        case "TABLE_ROOTPAGE":
                            schema.TABLE_ROOTPAGE = Convert.ToString(row[col]);
                            break;
                        case "TABLE_DEFINITION":
                            schema.TABLE_DEFINITION = Convert.ToString(row[col]);
                            //创建新表
                            cmd = connDest.CreateCommand();
                            cmd.CommandText = schema.TABLE_DEFINITION;
                            cmd.ExecuteNonQuery();
                            break;
                    }
                }
                tableSchemaList.Add(schema);
            }

            foreach (TableSchema schema in tableSchemaList)
            {
                cmd = connSource.CreateCommand();
                // The select * keeps the source column order, and the insert below names the same
                // columns, so rows are matched to the target by column name rather than by
                // position.
                cmd.CommandText = "select * from " + schema.TABLE_NAME;
                SQLiteDataReader reader = cmd.ExecuteReader();

                string fieldsString = "";
                string valuesString = "";
                //开始表数据传输
                if (reader.HasRows)
                {
                    SQLiteCommand insertCommand = connDest.CreateCommand();
                    // Builds the column list and the matching @name parameters once per table: for
                    // columns Id and Name the text becomes Insert Into T(Id,Name)
                    // values(@Id,@Name).
                    for (int i = 0; i < reader.FieldCount; i++)
                    {
                        if (i == 0)
                        {
                            fieldsString = reader.GetName(i);
                            valuesString = "@" + reader.GetName(i);
                        }
                        else
                        {
                            fieldsString += "," + reader.GetName(i);
                            valuesString += ",@" + reader.GetName(i);
                        }
                        SQLiteParameter sqliteParam = new SQLiteParameter("@" + reader.GetName(i));
                        insertCommand.Parameters.Add(sqliteParam);
                    }

                    insertCommand.CommandText = "Insert Into " + schema.TABLE_NAME + "(" + fieldsString + ") values(" + valuesString + ")";

                    // All rows of one table go into a single transaction on the target; a failure
                    // rolls back only that table and the loop moves on to the next.
                    SQLiteTransaction tran = connDest.BeginTransaction();
                    try
                    {
                        while (reader.Read())
                        {
                            for (int j = 0; j < reader.FieldCount; j++)
                            {
                                // Parameters were added in reader column order, so index j pairs
                                // each value with its own column.
                                insertCommand.Parameters[j].Value = reader.GetValue(j);
                            }
                            insertCommand.ExecuteNonQuery();
                        }
                        tran.Commit();
                    }
                    catch (Exception)
                    {
                        tran.Rollback();
                    }
                }
            }


            #endregion

            #region 断开数据库
            if (connDest != null)
            {
                connDest.Close();
                connDest.Dispose();
            }
            if (connSource != null)
            {
                connSource.Close();
                connSource.Dispose();
            }
            #endregion

            #region 输出操作日志
            if (ret == DBErrCode.OK)
            {
                CLog.WriteLine(CLog.LogType.System, "Backup Database {0} To {1} Completed", strDB, strDestDB);
            }
            else
            {
                CLog.WriteLine(CLog.LogType.System, "Backup Database {0} To {1} Fail", strDB, strDestDB);
            }
            #endregion
            return ret;
        }

        /// <summary>
        /// 数据库结构转换：将原数据库改名为临时文件，按原有表定义重建数据库并导入原数据
        /// </summary>
        /// <param name="strDB">数据库文件路径</param>
        static DBErrCode TransformDatabase(string strDB)
        {
            // Rebuilds the database file in place. The file is renamed to a .TMP sibling, a new
            // empty file is created at the original path, every table is recreated from its stored
            // CREATE statement and its rows are copied back, and then the .TMP file is deleted.
            // The shared connection must not hold the file during the rename, which is why it is
            // closed first.
            DBErrCode ret = DBErrCode.OK;
            SQLiteConnection connNew = null;
            SQLiteConnection connOld = null;
            SQLiteCommand cmd = null;

            if (_Conn != null)
            {
                _Conn.Close();
                _Conn.Dispose();
            }

            CLog.WriteLine(CLog.LogType.System, "Transform Database {0}", strDB);

            //原数据库改名为临时文件
            // The name keeps its case (ToUpper would name another file on Linux).
            string tmpDB = Path.ChangeExtension(strDB, ".TMP");
            // A .TMP file left behind by an earlier run is removed first, because File.Move throws
            // when the destination already exists.
            if (File.Exists(tmpDB))
            {
                File.Delete(tmpDB);
            }
            // After the move the original path is free, so opening connNew creates a new, empty
            // database there.
            File.Move(strDB, tmpDB);

            connNew = new SQLiteConnection("Data Source=" + strDB);
            connNew.Open();
            Optimization(connNew);

            connOld = new SQLiteConnection("Data Source=" + tmpDB);
            connOld.Open();
            Optimization(connOld);

            //按原表定义创建新表
            List<TableSchema> schemaList = new List<TableSchema>();
            DataTable tables = connOld.GetSchema("Tables");
            foreach (DataRow row in tables.Rows)
            {
                TableSchema schema = new TableSchema();
                foreach (DataColumn col in tables.Columns)
                {
                    // string.Format turns DBNull into an empty string, the same result
                    // Convert.ToString gives in BackupDatabase.
                    string text = string.Format("{0}", row[col]);
                    switch (col.ColumnName)
                    {
                        case "TABLE_CATALOG":
                            schema.TABLE_CATALOG = text;
                            break;
                        case "TABLE_SCHEMA":
                            schema.TABLE_SCHEMA = text;
                            break;
                        case "TABLE_NAME":
                            schema.TABLE_NAME = text;
                            break;
                        case "TABLE_TYPE":
                            schema.TABLE_TYPE = text;
                            break;
                        case "TABLE_ID":
                            schema.TABLE_ID = text;
                            break;
                        case "TABLE_ROOTPAGE":
                            schema.TABLE_ROOTPAGE = text;
                            break;
                        case "TABLE_DEFINITION":
                            schema.TABLE_DEFINITION = text;
                            // Each CREATE statement runs on the new file at the moment its
                            // TABLE_DEFINITION column is read.
                            cmd = connNew.CreateCommand();
                            cmd.CommandText = schema.TABLE_DEFINITION;
                            cmd.ExecuteNonQuery();
                            break;
                    }
                }
                schemaList.Add(schema);
            }

            //逐表导入数据
            foreach (TableSchema schema in schemaList)
            {
                cmd = connOld.CreateCommand();
                cmd.CommandText = "select * from " + schema.TABLE_NAME;
                SQLiteDataReader reader = cmd.ExecuteReader();
                // Empty tables need no insert command, since their structure already exists from
                // the pass above.
                if (!reader.HasRows)
                {
                    continue;
                }

                SQLiteCommand insertCmd = connNew.CreateCommand();
                List<string> fields = new List<string>();
                List<string> values = new List<string>();
                // Example: a table with columns SN and FileName gets Insert Into
                // T_file(SN,FileName) values(@SN,@FileName), with the parameters added in the same
                // order as the reader columns.
                for (int i = 0; i < reader.FieldCount; i++)
                {
                    string name = reader.GetName(i);
                    fields.Add(name);
                    values.Add("@" + name);
                    insertCmd.Parameters.Add(new SQLiteParameter("@" + name));
                }
                insertCmd.CommandText = "Insert Into " + schema.TABLE_NAME + "(" + string.Join(",", fields.ToArray()) + ") values(" + string.Join(",", values.ToArray()) + ")";

                // One transaction per table: a row that fails to insert rolls back that table's
                // rows only, and the loop continues with the next table.
                SQLiteTransaction tran = connNew.BeginTransaction();
                try
                {
                    while (reader.Read())
                    {
                        for (int j = 0; j < reader.FieldCount; j++)
                        {
                            insertCmd.Parameters[j].Value = reader.GetValue(j);
                        }
                        insertCmd.ExecuteNonQuery();
                    }
                    tran.Commit();
                }
                catch (Exception)
                {
                    tran.Rollback();
                }
            }

            if (connNew != null)
            {
                connNew.Close();
                connNew.Dispose();
            }
            if (connOld != null)
            {
                connOld.Close();
                connOld.Dispose();
            }

            if (ret == DBErrCode.OK)
            {
                // The .TMP copy is deleted only after both connections are closed; until then it
                // is the only full copy of the old data.
                if (File.Exists(tmpDB))
                {
                    File.Delete(tmpDB);
                }
                CLog.WriteLine(CLog.LogType.System, "Transform Database {0} Completed", strDB);
            }
            else
            {
                CLog.WriteLine(CLog.LogType.System, "Transform Database {0} Fail", strDB);
            }
            return ret;
        }

        /// <summary>
        /// 将数据库数据类型转换为SQLServer的数据类型
        /// </summary>
        /// <param name="sqlTypeString">SQLServer数据类型定义字符串</param>
        /// <returns>SQLServer数据类型</returns>
        public static SqlDbType SqlTypeString2SqlType(string sqlTypeString)
        {
            // The switch is case-sensitive and expects SQL Server's lower-case type names: "int"
            // gives Int, while "INT" or an unknown name falls through and keeps the Variant
            // default. Both "decimal" and "numeric" map to Decimal.
            SqlDbType ret = SqlDbType.Variant;
            switch (sqlTypeString)
            {
                case "int":
                    ret = SqlDbType.Int;
                    break;
                case "varchar":
                    ret = SqlDbType.VarChar;
                    break;
                case "bit":
                    ret = SqlDbType.Bit;
                    break;
                case "datetime":
                    ret = SqlDbType.DateTime;
                    break;
                case "decimal":
                    ret = SqlDbType.Decimal;
                    break;
                case "float":
                    ret = SqlDbType.Float;
                    break;
                case "image":
                    ret = SqlDbType.Image;
                    break;
                case "money":
                    ret = SqlDbType.Money;
                    break;
                case "ntext":
                    ret = SqlDbType.NText;
                    break;
                case "nvarchar":
                    ret = SqlDbType.NVarChar;
                    break;
                case "smalldatetime":
                    ret = SqlDbType.SmallDateTime;
                    break;
                case "smallint":
                    ret = SqlDbType.SmallInt;
                    break;
                case "text":
                    ret = SqlDbType.Text;
                    break;
                case "bigint":
                    ret = SqlDbType.BigInt;
                    break;
                case "binary":
                    ret = SqlDbType.Binary;
                    break;
                case "char":
                    ret = SqlDbType.Char;
                    break;
                case "nchar":
                    ret = SqlDbType.NChar;
                    break;
                case "numeric":
                    ret = SqlDbType.Decimal;
                    break;
                case "real":
                    ret = SqlDbType.Real;
                    break;
                case "smallmoney":
                    ret = SqlDbType.SmallMoney;
                    break;
                case "sql_variant":
                    ret = SqlDbType.Variant;
                    break;
                case "timestamp":
                    ret = SqlDbType.Timestamp;
                    break;
                case "tinyint":
                    ret = SqlDbType.TinyInt;
                    break;
                case "uniqueidentifier":
                    ret = SqlDbType.UniqueIdentifier;
                    break;
                case "varbinary":
                    ret = SqlDbType.VarBinary;
                    break;
                case "xml":
                    ret = SqlDbType.Xml;
                    break;
            }

            return ret;
        }

        /// <summary>
        /// 数据库优化
        /// </summary>
        /// <param name="conn"></param>
        /// <returns></returns>
        static DBErrCode Optimization(SQLiteConnection conn)
        {
            DBErrCode ret = DBErrCode.OK;
            try
            {
                SQLiteCommand cmd = conn.CreateCommand();

                cmd.CommandText = "PRAGMA synchronous=OFF";
                cmd.ExecuteNonQuery();

                cmd.CommandText = "PRAGMA cache_size = 20000";
                cmd.ExecuteNonQuery();

                cmd.CommandText = "PRAGMA temp_store=MEMORY";
                cmd.ExecuteNonQuery();

                cmd.CommandText = "PRAGMA incremental_VACUUM";
                cmd.ExecuteNonQuery();

                cmd.CommandText = "PRAGMA encoding='UTF-8'";
                cmd.ExecuteNonQuery();

                cmd.Dispose();
            }
            catch (Exception)
            {
                ret = DBErrCode.Fault;
            }
            return ret;
        }

        /// <summary>
        /// 压缩数据库 
        /// </summary>
        /// <param name="conn"></param>
        /// <returns></returns>
        public static DBErrCode VACUUM(SQLiteConnection conn)
        {
            // VACUUM rewrites the whole file without its free pages. SQLite refuses it while a
            // transaction is open on the connection, and that error, like any other, comes back as
            // Fault.
            DBErrCode ret = DBErrCode.OK;
            try
            {
                SQLiteCommand cmd = conn.CreateCommand();

                cmd.CommandText = "VACUUM";
                cmd.ExecuteNonQuery();

            }
            catch (Exception)
            {
                ret = DBErrCode.Fault;
            }

            return ret;
        }

        /// <summary>
        /// 重建索引
        /// </summary>
        /// <param name="conn"></param>
        /// <returns></returns>
        public static DBErrCode ReIndexAllTables(SQLiteConnection conn)
        {
            // Rebuilds the indexes of the three core tables in a fixed order. If one of them does
            // not exist the command throws, the later ones are skipped and the result is Fault.
            DBErrCode ret = DBErrCode.OK;
            try
            {
                SQLiteCommand cmd = conn.CreateCommand();

                cmd.CommandText = "REINDEX T_file";
                cmd.ExecuteNonQuery();

                cmd.CommandText = "REINDEX T_Record_m";
                cmd.ExecuteNonQuery();

                cmd.CommandText = "REINDEX T_Record_d";
                cmd.ExecuteNonQuery();

            }
            catch (Exception)
            {
                ret = DBErrCode.Fault;
            }
            return ret;
        }

        /// <summary>
        /// 关闭数据库
        /// </summary>
        public static DBErrCode Close(SQLiteConnection conn)
        {
            // Closes and disposes the passed connection. Setting conn to null inside affects only
            // this method's parameter, so a caller's reference, including _Conn when Conn is
            // passed, still points at the disposed object.
            DBErrCode ret = DBErrCode.OK;
            if (conn != null)
            {
                conn.Close();
                conn.Dispose();
                conn = null;
            }
            return ret;
        }

        /// <summary>
        /// 创建数据库
        /// </summary>
        /// <param name="strDB">数据库文件</param>
        public static DBErrCode Create(string strDB)
        {
            DBErrCode ret = DBErrCode.OK;
            try
            {
                // An empty path is refused before _Conn is touched; a null path is not equal to ""
                // and goes on to the connection attempt, whose exception is caught below.
                if (strDB != "")
                {
                    _Conn = new SQLiteConnection("Data Source=" + strDB);
                    _Conn.Open();

                    //数据库优化 
                    Optimization(_Conn);

                    ret = CreateTable(_Conn);
                }
                else
                {
                    ret = DBErrCode.Fault;
                }
            }
            catch (Exception)
            {
                ret = DBErrCode.Fault;
            }

            return ret;
        }

        /// <summary>
        /// 获取表的字段定义
        /// </summary>
        /// <param name="conn">数据库对象</param>
        /// <param name="tableName">表名</param>
        /// <returns>表的字段定义</returns>
        static ColumnDefination[] GetColumns(SQLiteConnection conn, string tableName)
        {
            ColumnDefination[] ret = null;
            SQLiteCommand cmd = conn.CreateCommand();
            cmd.CommandText = string.Format("PRAGMA table_info({0})", tableName);
            SQLiteDataReader reader = cmd.ExecuteReader();

            // Captures the first run of digits in a declared type, which is taken as the length:
            // "varchar(50)" yields 50 and leaves the text "varchar".
            Regex regex = new Regex("(\\d+)");

            if (reader.HasRows)
            {
                List<ColumnDefination> defs = new List<ColumnDefination>();
                //获取定义表的SQL语句
                string[] tableSchema = GetTableSchema(conn, tableName);
                string tableSchemaString = "";

                if (tableSchema != null)
                {
                    if (tableSchema.Length > 0)
                    {
                        // Only the first CREATE statement is used, and it is lower-cased before
                        // the AUTOINC search below.
                        tableSchemaString = tableSchema[0].ToLower();
                    }
                }

                int nameOrdinal = reader.GetOrdinal("name");
                int typeOrdinal = reader.GetOrdinal("type");
                int notnullOrdinal = reader.GetOrdinal("notnull");
                int defaultOrdinal = reader.GetOrdinal("dflt_value");
                int pkOrdinal = reader.GetOrdinal("pk");
                while (reader.Read())
                {
                    ColumnDefination def = new ColumnDefination();
                    def.Name = reader.GetString(nameOrdinal);
                    string type = reader.GetString(typeOrdinal);
                    if (regex.IsMatch(type))
                    {
                        // Worked case: type "varchar(12)" matches "12", the text "(12)" is removed
                        // to leave "varchar", and MaxLength becomes 12. Only the first number is
                        // taken, so for "DECIMAL(10,2)" MaxLength is 10, and because "(10)" does
                        // not occur in that text the type string stays whole.
                        string strmax = regex.Match(type).Value;
                        type = type.Replace(string.Format("({0})", strmax), "");
                        def.MaxLength = Int32.Parse(strmax);
                    }
                    // The position in SQLiteTypeMap is cast straight to SQLiteTypes, so "DOUBLE
                    // PRECISION" at index 15 becomes DOUBLE_PRECISION. The match is exact and
                    // case-sensitive, and any name not in the array gives -1, which is Unknown.
                    def.type = (SQLiteTypes)Array.IndexOf(SQLiteTypeMap, type);

                    //检查是否有自动增加
                    if (def.type == SQLiteTypes.INT)
                    {
                        if (!string.IsNullOrEmpty(tableSchemaString))
                        {
                            // An INT column counts as AUTOINC only when the lower-cased CREATE
                            // statement contains the text "<name> integer primary key".
                            if (tableSchemaString.Contains(string.Format("{0} integer primary key", def.Name)))
                            {
                                def.type = SQLiteTypes.AUTOINC;
                            }
                        }
                    }

                    def.NotNull = reader.GetBoolean(notnullOrdinal);
                    def.Default = reader.IsDBNull(defaultOrdinal) ? null : reader.GetValue(defaultOrdinal);
                    def.PrimaryKey = reader.GetBoolean(pkOrdinal);
                    defs.Add(def);
                }
                if (defs.Count > 0)
                {
                    ret = defs.ToArray();
                }
            }

            reader.Close();
            cmd.Dispose();
            return ret;
        }

        /// <summary>
        /// 获取定义表的SQL语句
        /// </summary>
        /// <param name="conn">数据库对象</param>
        /// <param name="tableName">表名</param>
        /// <returns></returns>
        static string[] GetTableSchema(SQLiteConnection conn, string tableName)
        {
            // Returns the CREATE statements stored in sqlite_master: for every table when
            // tableName is null or empty, otherwise for the table with that name. The result is
            // null when nothing matches, and the name is quoted into the SQL text.
            string[] ret = null;
            SQLiteCommand cmd = conn.CreateCommand();
            cmd.CommandText = "SELECT sql FROM sqlite_master where type='table'";
            if (!String.IsNullOrEmpty(tableName))
            {
                cmd.CommandText += string.Format(" and name='{0}'", tableName);
            }
            SQLiteDataReader reader = cmd.ExecuteReader();

            if (reader.HasRows)
            {
                List<string> defs = new List<string>();

                while (reader.Read())
                {
                    // The query selects one column, so the inner loop runs once per row and adds
                    // that row's statement.
                    for (int i = 0; i < reader.FieldCount; i++)
                    {
                        defs.Add(reader.GetString(0));
                    }
                }
                if (defs.Count > 0)
                {
                    ret = defs.ToArray();
                }
            }

            reader.Close();
            reader.Dispose();
            cmd.Dispose();
            return ret;
        }

        /// <summary>
        /// 保证数据库结构的完整性，程序更新时补充所需的字段和表
        /// </summary>
        /// <returns></returns>
        static DBErrCode AlterTables()
        {
            // Brings an older schema up to the current one by adding the columns and tables it
            // lacks. Each CheckField test reads the live table through GetColumns, so a change
            // made by an earlier step is seen by later ones. On an up-to-date database every guard
            // finds its field or table present and no statement runs.
            DBErrCode ret = DBErrCode.OK;
            string strSQL = "";

            //报警日志的录像单元ID
            if (CheckField("T_AlarmLog", "RecNo") == DBErrCode.NoSuchField)
            {
                // Every existing alarm row is deleted before RecNo is added, so no row is left
                // carrying the new column's default of 0.
                strSQL = "delete from T_AlarmLog";
                ret = ExecuteNonQuery(strSQL);

                strSQL = "alter table T_AlarmLog add [RecNo] integer NOT NULL DEFAULT (0)";
                ret = ExecuteNonQuery(strSQL);
            }

            //CameraName
            if (CheckField("T_file", "CameraName") == DBErrCode.NoSuchField)
            {
                // SQLite only accepts ALTER TABLE ADD COLUMN with NOT NULL when a non-null default
                // is given, which is why each added NOT NULL column carries DEFAULT ('') or (0).
                strSQL = "alter table T_file add [CameraName] varchar(50) NOT NULL DEFAULT ('')";
                ret = ExecuteNonQuery(strSQL);
            }

            //判断字段是否存在
            if (CheckField("T_file", "Volume") == DBErrCode.NoSuchField)
            {
                strSQL = "alter table T_file add [Volume] varchar(50) NOT NULL DEFAULT ('')";
                ret = ExecuteNonQuery(strSQL);
            }
            //判断字段是否存在
            if (CheckField("T_file", "Flag") == DBErrCode.NoSuchField)
            {
                strSQL = "alter table T_file add [Flag] integer DEFAULT (0)";
                ret = ExecuteNonQuery(strSQL);
            }

            //判断字段是否存在
            if (CheckField("T_file", "SN") == DBErrCode.NoSuchField)
            {

                // A missing SN column starts a rebuild. A fresh table T_file_tmp with the full
                // current layout is created, rows are copied into it one HDID group at a time, and
                // it then replaces T_file through a drop and a rename.
                if (CreateTable_file(_Conn, "T_file_tmp") == DBErrCode.OK)
                {
                    // These three columns are named in the copy below, so they are added to the
                    // old T_file first if it lacks them.
                    if (CheckField("T_file", "RecNo") == DBErrCode.NoSuchField)
                    {
                        strSQL = "alter table T_file add [RecNo] integer NOT NULL DEFAULT (0)";
                        ret = ExecuteNonQuery(strSQL);
                    }
                    if (CheckField("T_file", "Volume") == DBErrCode.NoSuchField)
                    {
                        strSQL = "alter table T_file add [Volume] varchar(50) NOT NULL DEFAULT ('')";
                        ret = ExecuteNonQuery(strSQL);
                    }
                    if (CheckField("T_file", "CameraName") == DBErrCode.NoSuchField)
                    {
                        strSQL = "alter table T_file add [CameraName] varchar(50) NOT NULL DEFAULT ('')";
                        ret = ExecuteNonQuery(strSQL);
                    }

                    List<HDID_Driver> HDIDList = GetHDIDList();
                    foreach (HDID_Driver info in HDIDList)
                    {
                        // Copies the old rows of one HDID; the columns not listed, which are SN,
                        // CameraName, RedundantMac and RedundantFileNo, take T_file_tmp's
                        // defaults.
                        strSQL = "insert into T_file_tmp(FileName,Driver,RecNo,MAC,StartTime,EndTime,Status,ErrorNum,Master,Slave,UseSpace,Open,Flag,Volume) " +
                                    "select FileName,Driver,RecNo,MAC,StartTime,EndTime,Status,ErrorNum,Master,Slave,UseSpace,Open,Flag,Volume from T_file where HDID='" + info.HDID + "'";
                        ExecuteNonQuery(strSQL);

                        //把HDID定位对应的序列号
                        uint SN = 0;
                        // The disk serial number is found by matching drive names against
                        // CGlobal.HDDs; when no disk matches, SN stays 0.
                        for (int i = 0; i < CGlobal.HDDs.Count; i++)
                        {
                            if (CGlobal.HDDs[i].Driver == info.Driver)
                            {
                                SN = CGlobal.HDDs[i].SerialNumber;
                                break;
                            }
                        }

                        strSQL = "Update T_file_tmp Set SN=" + SN.ToString();
                        ExecuteNonQuery(strSQL);
                    }

                    // The old table is dropped only after every HDID group has been copied, and
                    // the temporary table then takes its name, so the rest of the code keeps using
                    // T_file.
                    strSQL = "drop table T_file";
                    ExecuteNonQuery(strSQL);

                    strSQL = "alter table T_file_tmp rename to T_file";
                    ExecuteNonQuery(strSQL);
                }
            }

            // The redundant-recording columns are checked after the SN rebuild; a table rebuilt
            // just above already has them from CreateTable_file, so these guards then find them
            // present.
            if (CheckField("T_file", "RedundantMac") == DBErrCode.NoSuchField)
            {
                strSQL = "alter table T_file add [RedundantMac] varchar(12) NOT NULL DEFAULT ('')";
                ExecuteNonQuery(strSQL);
            }

            if (CheckField("T_file", "RedundantFileNo") == DBErrCode.NoSuchField)
            {
                strSQL = "alter table T_file add [RedundantFileNo] integer NOT NULL DEFAULT (-1)";
                ExecuteNonQuery(strSQL);
            }

            // GetColumns returns null for a table that does not exist, so a missing
            // T_RecoveredFiles is created here; the check comes before CheckField, which cannot
            // iterate a null column array.
            if (GetColumns(_Conn, "T_RecoveredFiles") == null)
            {
                CreateTable_RecoveredFiles(_Conn, "T_RecoveredFiles");
            }
            else
            {
                if (CheckField("T_RecoveredFiles", "SN") == DBErrCode.NoSuchField)
                {
                    CreateTable_RecoveredFiles(_Conn, "T_RecoveredFiles");
                }
            }

            // A missing card-reader table is created; an existing one is left as it is, and its
            // columns are not checked.
            if (GetColumns(_Conn, T_CardReaderInfo) == null)
            {
                CreateTable_CardReaderInfo(_Conn, T_CardReaderInfo);
            }

            return ret;
        }

        /// <summary>
        /// 读取数据文件中的HDID和硬盘驱动器名列表
        /// </summary>
        private static List<HDID_Driver> GetHDIDList()
        {
            // Lists each distinct HDID and drive pair in T_file, with ':\' appended to the drive
            // letter, e.g. the row (X, D) gives Driver "D:\". The SN migration in AlterTables
            // calls it while the old T_file still has its HDID column.
            List<HDID_Driver> list = new List<HDID_Driver>();
            SQLiteCommand cmd = _Conn.CreateCommand();
            cmd.CommandText = "select distinct HDID,Driver from T_file";
            SQLiteDataReader reader = cmd.ExecuteReader();
            if (reader.HasRows)
            {
                HDID_Driver info;
                while (reader.Read())
                {
                    info = new HDID_Driver();
                    info.HDID = reader.GetString(0);
                    info.Driver = reader.GetString(1) + ":\\";
                    list.Add(info);
                }
            }
            reader.Close();
            reader.Dispose();
            cmd.Dispose();
            return list;
        }

        /// <summary>
        /// 检查表的字段是否存在
        /// </summary>
        /// <param name="table">检查的目标表</param>
        /// <param name="field">检查的字段名</param>
        /// <returns>
        /// OK - 检查通过
        /// NoSuchField - 无此字段
        /// </returns>
        static DBErrCode CheckField(string table, string field)
        {
            // Starts from NoSuchField and changes to OK on the first exact, case-sensitive name
            // match. GetColumns gives a null array for a missing table, and iterating null throws,
            // which is why AlterTables checks GetColumns before testing T_RecoveredFiles.
            DBErrCode ret = DBErrCode.NoSuchField;
            ColumnDefination[] defs = GetColumns(_Conn, table);
            foreach (ColumnDefination def in defs)
            {
                if (def.Name == field)
                {
                    ret = DBErrCode.OK;
                    break;
                }
            }
            return ret;
        }

        /// <summary>
        /// 检查字段类型是否符合
        /// </summary>
        /// <param name="table">检查的目标表</param>
        /// <param name="field">检查的字段名</param>
        /// <param name="type">检查的数据类型</param>
        /// <returns>
        /// OK - 检查通过
        /// FieldTypeNotMatch - 字段类型不匹配
        /// </returns>
        static DBErrCode CheckFieldType(string table, string field, SQLiteTypes type)
        {
            // Passes only when one column matches both the name and the type as GetColumns
            // classifies it, so a column whose declared type text is not in SQLiteTypeMap compares
            // as Unknown.
            DBErrCode ret = DBErrCode.FieldTypeNotMatch;
            ColumnDefination[] defs = GetColumns(_Conn, table);
            foreach (ColumnDefination def in defs)
            {
                if (def.Name == field && def.type == type)
                {
                    ret = DBErrCode.OK;
                    break;
                }
            }
            return ret;
        }

        /// <summary>
        /// 创建数据表
        /// </summary>
        /// <param name="conn">数据库连接对象</param>
        /// <returns>执行结果
        /// OK -执行成功
        /// Fault - 执行失败
        /// </returns>
        static DBErrCode CreateTable(SQLiteConnection conn)
        {
            // Creates the six tables in a fixed order and returns the first failure at once;
            // tables created before the failure remain in the file.
            DBErrCode ret = DBErrCode.OK;

            // 创建录像文件表
            ret = CreateTable_file(conn, "T_file");
            if (ret != DBErrCode.OK)
            {
                return ret;
            }
            // 创建文件录像单元表
            ret = CreateTable_Record_m(conn, "T_Record_m");
            if (ret != DBErrCode.OK)
            {
                return ret;
            }

            // 创建录像时间表
            ret = CreateTable_Record_d(conn, "T_Record_d");
            if (ret != DBErrCode.OK)
            {
                return ret;
            }

            //报警时间表
            ret = CreateTable_AlarmLog(conn, "T_AlarmLog");
            if (ret != DBErrCode.OK)
            {
                return ret;
            }

            //恢复的录像文件表
            ret = CreateTable_RecoveredFiles(conn, "T_RecoveredFiles");
            if (ret != DBErrCode.OK)
            {
                return ret;
            }

            ret = CreateTable_CardReaderInfo(conn, T_CardReaderInfo);
            if (ret != DBErrCode.OK)
            {
                return ret;
            }

            return DBErrCode.OK;
        }

        /// <summary>
        /// 创建刷卡信息的数据表
        /// </summary>
        /// <param name="conn"></param>
        /// <returns></returns>
        static DBErrCode CreateTable_CardReaderInfo(SQLiteConnection conn, string tableName)
        {
            // The [id] integer primary key column is SQLite's rowid alias, so inserts that leave
            // it out, as AddCardReaderInfoLog does, get an id above the current largest.
            // CheckCardReaderInfo relies on that order when it trims the oldest rows.
            DBErrCode ret = DBErrCode.OK;

            try
            {
                SQLiteCommand cmd = conn.CreateCommand();
                cmd.CommandText = "CREATE TABLE [" + tableName + "] (";
                cmd.CommandText += "[id] integer primary key,";
                cmd.CommandText += "[AccessTime] integer DEFAULT (0),";
                cmd.CommandText += "[DoorName] varchar(20),";
                cmd.CommandText += "[CamMac] varchar(12),";
                cmd.CommandText += "[CamType] integer,";
                cmd.CommandText += "[CamCh] integer,";
                cmd.CommandText += "[Uid] varchar(20),";
                cmd.CommandText += "[CardNo] varchar(20),";
                cmd.CommandText += "[CardState] integer";
                cmd.CommandText += ")";
                cmd.ExecuteNonQuery();

            }
            catch (Exception e)
            {
                ret = DBErrCode.ErrCreateTable;
                // Failures are logged with the DBErrCode name and the SQLite message; the same
                // pattern is used by every CreateTable_ method.
                CLog.WriteLine(CLog.LogType.Execption, "DBErrCode = {0} , Message = {1}", Enum.GetName(typeof(DBErrCode), ret), e.Message.ToString());
            }

            return ret;
        }

        /// <summary>
        /// 创建“恢复的录像文件数据表”
        /// </summary>
        /// <param name="conn">数据库连接对象</param>
        /// <returns></returns>
        static DBErrCode CreateTable_RecoveredFiles(SQLiteConnection conn, string tableName)
        {
            // Same columns as T_file plus DirName, with the key widened to (SN, DirName, FileName)
            // so the same file name can occur once per directory on a disk. Brackets around the
            // names let a word such as Open be used as a column name.
            DBErrCode ret = DBErrCode.OK;

            try
            {
                SQLiteCommand cmd = conn.CreateCommand();
                cmd.CommandText = "CREATE TABLE [" + tableName + "] (";
                cmd.CommandText += "[SN] integer NOT NULL DEFAULT (0),";
                cmd.CommandText += "[DirName] varchar(50) NOT NULL DEFAULT (0),";
                cmd.CommandText += "[FileName] varchar(50) NOT NULL DEFAULT (0),";
                cmd.CommandText += "[Driver] varchar(1) NOT NULL DEFAULT ('Z'),";
                cmd.CommandText += "[RecNo] integer NOT NULL DEFAULT (0),";
                cmd.CommandText += "[MAC] varchar(12) NOT NULL DEFAULT (000000000000),";
                cmd.CommandText += "[StartTime] integer NOT NULL DEFAULT (0),";
                cmd.CommandText += "[EndTime] integer NOT NULL DEFAULT (0),";
                cmd.CommandText += "[Status] integer NOT NULL DEFAULT (0),";
                cmd.CommandText += "[ErrorNum] integer NOT NULL DEFAULT (0),";
                cmd.CommandText += "[Master] integer NOT NULL DEFAULT (0),";
                cmd.CommandText += "[Slave] integer NOT NULL DEFAULT (0),";
                cmd.CommandText += "[UseSpace] integer NOT NULL DEFAULT (0),";
                cmd.CommandText += "[Open] bit DEFAULT (0),";
                cmd.CommandText += "[Flag] integer DEFAULT (0),";
                cmd.CommandText += "[Volume] varchar(50) NOT NULL DEFAULT (''),";
                cmd.CommandText += "[CameraName] varchar(50) DEFAULT (''),";
                cmd.CommandText += "PRIMARY KEY ([SN],[DirName],[FileName]))";
                cmd.ExecuteNonQuery();

            }
            catch (Exception e)
            {
                ret = DBErrCode.ErrCreateTable;
                CLog.WriteLine(CLog.LogType.Execption, "DBErrCode = {0} , Message = {1}", Enum.GetName(typeof(DBErrCode), ret), e.Message.ToString());
            }

            return ret;
        }

        /// <summary>
        /// 创建“录像文件数据表”
        /// </summary>
        /// <param name="conn">数据库连接对象</param>
        /// <returns></returns>
        static DBErrCode CreateTable_file(SQLiteConnection conn, string tableName)
        {
            // Defines the recording-file table. A row is identified by the disk serial SN together
            // with FileName, so two disks may hold files with the same name. Status, ErrorNum and
            // Flag drive the queries below: GetWriteFile wants Status Used, ErrorNum below
            // MAX_FILE_ERR and Flag 0.
            DBErrCode ret = DBErrCode.OK;


            try
            {
                SQLiteCommand cmd = conn.CreateCommand();
                cmd.CommandText = "CREATE TABLE [" + tableName + "] (";
                cmd.CommandText += "[SN] integer NOT NULL DEFAULT (0),";
                cmd.CommandText += "[FileName] varchar(50) NOT NULL DEFAULT (0),";
                cmd.CommandText += "[Driver] varchar(1) NOT NULL DEFAULT ('Z'),";
                cmd.CommandText += "[RecNo] integer NOT NULL DEFAULT (0),";
                cmd.CommandText += "[MAC] varchar(12) NOT NULL DEFAULT (000000000000),";
                cmd.CommandText += "[StartTime] integer NOT NULL DEFAULT (0),";
                cmd.CommandText += "[EndTime] integer NOT NULL DEFAULT (0),";
                cmd.CommandText += "[Status] integer NOT NULL DEFAULT (0),";
                cmd.CommandText += "[ErrorNum] integer NOT NULL DEFAULT (0),";
                cmd.CommandText += "[Master] integer NOT NULL DEFAULT (0),";
                cmd.CommandText += "[Slave] integer NOT NULL DEFAULT (0),";
                cmd.CommandText += "[UseSpace] integer NOT NULL DEFAULT (0),";
                cmd.CommandText += "[Open] bit DEFAULT (0),";
                cmd.CommandText += "[Flag] integer DEFAULT (0),";
                cmd.CommandText += "[Volume] varchar(50) NOT NULL DEFAULT (''),";
                cmd.CommandText += "[CameraName] varchar(50) DEFAULT (''),";   //摄像头名称
                cmd.CommandText += "[RedundantMac] varchar(12) NOT NULL DEFAULT (''),";     //录制冗余镜头SN
                cmd.CommandText += "[RedundantFileNo] integer NOT NULL DEFAULT (-1),";      //冗余文件编号
                cmd.CommandText += "PRIMARY KEY ([SN],[FileName]))";
                cmd.ExecuteNonQuery();
            }
            catch (Exception e)
            {
                ret = DBErrCode.ErrCreateTable;
                CLog.WriteLine(CLog.LogType.Execption, "DBErrCode = {0} , Message = {1}", Enum.GetName(typeof(DBErrCode), ret), e.Message.ToString());
            }

            return ret;
        }

        /// <summary>
        /// 创建“报警时间数据表”
        /// </summary>
        /// <param name="conn">数据库连接对象</param>
        /// <returns>
        /// OK - 执行成功
        /// Fault - 执行失败
        /// </returns>
        static DBErrCode CreateTable_AlarmLog(SQLiteConnection conn, string tableName)
        {
            // AlarmNo is the key of each alarm row; CheckAlarmRecords treats the lowest AlarmNo
            // values as the oldest rows when it trims the table.
            DBErrCode ret = DBErrCode.OK;

            try
            {
                SQLiteCommand cmd = conn.CreateCommand();
                cmd.CommandText = "CREATE TABLE [" + tableName + "] (";
                cmd.CommandText += "[AlarmNo] integer NOT NULL PRIMARY KEY DEFAULT (0),";
                cmd.CommandText += "[RecNo] integer NOT NULL DEFAULT (0),";
                cmd.CommandText += "[Type] integer NOT NULL DEFAULT (0),";
                cmd.CommandText += "[MAC] varchar(12) NOT NULL DEFAULT (000000000000),";
                cmd.CommandText += "[StartTime] integer NOT NULL DEFAULT (0),";
                cmd.CommandText += "[EndTime] integer NOT NULL DEFAULT (0),";
                //[CameraName] 暂弃字段
                cmd.CommandText += "[CameraName] varchar(50) DEFAULT (''))";
                cmd.ExecuteNonQuery();

            }
            catch (Exception e)
            {
                ret = DBErrCode.ErrCreateTable;
                CLog.WriteLine(CLog.LogType.Execption, "DBErrCode = {0} , Message = {1}", Enum.GetName(typeof(DBErrCode), ret), e.Message.ToString());
            }

            return ret;
        }

        /// <summary>
        /// 创建“文件录像单元数据表”
        /// </summary>
        /// <param name="conn">数据库连接对象</param>
        /// <param name="tableName">表名</param>
        /// <returns></returns>
        static DBErrCode CreateTable_Record_m(SQLiteConnection conn, string tableName)
        {
            // One row per recording unit, keyed by RecNo. Work marks units that are currently
            // recording, and both GetRecNoFromRecord and DeleteOldFileData read it.
            DBErrCode ret = DBErrCode.OK;

            try
            {
                SQLiteCommand cmd = conn.CreateCommand();
                cmd.CommandText = "CREATE TABLE [" + tableName + "] (";
                cmd.CommandText += "[RecNo] int NOT NULL DEFAULT (0),";
                cmd.CommandText += "[MAC] varchar(12) NOT NULL DEFAULT ('000000000000'),";
                cmd.CommandText += "[FPS] int DEFAULT (30),";
                cmd.CommandText += "[TimeZone] int DEFAULT (0),";
                cmd.CommandText += "[DomainName] varchar(255) DEFAULT ('192.168.2.1'),";
                cmd.CommandText += "[Port] int DEFAULT (34000),";
                cmd.CommandText += "[TypeID] int DEFAULT (0),";
                cmd.CommandText += "[Static] bit DEFAULT (0),";
                cmd.CommandText += "[uid] varchar(20) DEFAULT ('DEFAULT_UID'),";
                cmd.CommandText += "[pwd] varchar(20) DEFAULT ('DEFAULT_PWD'),";
                cmd.CommandText += "[CameraName] varchar(50) DEFAULT (''),";
                cmd.CommandText += "[Work] bit DEFAULT (0),";
                cmd.CommandText += "PRIMARY KEY ([RecNo]))";
                cmd.ExecuteNonQuery();
            }
            catch (Exception e)
            {
                ret = DBErrCode.ErrCreateTable;
                CLog.WriteLine(CLog.LogType.Execption, "DBErrCode = {0} , Message = {1}", Enum.GetName(typeof(DBErrCode), ret), e.Message.ToString());
            }

            return ret;
        }

        /// <summary>
        /// 创建“录像时间数据表” 
        /// </summary>
        /// <param name="conn">数据库连接对象</param>
        /// <param name="tableName">表名</param>
        /// <returns></returns>
        static DBErrCode CreateTable_Record_d(SQLiteConnection conn, string tableName)
        {
            // Schedule rows: a unit may have several time windows for the same Type and Weekly
            // value, told apart by StartTime in the key.
            DBErrCode ret = DBErrCode.OK;

            try
            {
                SQLiteCommand cmd = conn.CreateCommand();
                cmd.CommandText = "CREATE TABLE [" + tableName + "] (";
                cmd.CommandText += "[RecNo] int NOT NULL DEFAULT (0),";
                cmd.CommandText += "[MAC] varchar(12) NOT NULL DEFAULT ('000000000000'),";
                cmd.CommandText += "[Type] tinyint NOT NULL DEFAULT (0),";
                cmd.CommandText += "[Weekly] tinyint NOT NULL DEFAULT (0),";
                cmd.CommandText += "[StartTime] int NOT NULL DEFAULT (0),";
                cmd.CommandText += "[EndTime] int NOT NULL DEFAULT (0),";
                cmd.CommandText += "PRIMARY KEY ([RecNo], [Type], [Weekly], [StartTime]))";
                cmd.ExecuteNonQuery();
            }
            catch (Exception e)
            {
                ret = DBErrCode.ErrCreateTable;
                CLog.WriteLine(CLog.LogType.Execption, "DBErrCode = {0} , Message = {1}", Enum.GetName(typeof(DBErrCode), ret), e.Message.ToString());
            }


            return ret;
        }

        /// <summary>
        /// 设置录像文件的读取标志
        /// </summary>
        /// <param name="sn">硬盘序列号</param>
        /// <param name="FileName">文件名</param>
        /// <param name="flag">标志位：true - 打开状态 false - 关闭状态</param>
        public static DBErrCode SetFileOpenFlag(uint sn, string FileName, bool flag)
        {
            string strSQL = "";
            // Open=1 marks a file as being written; GetExceptionFileList later lists the files
            // still marked 1. SN is written as a number into the SQL text, and FileName goes
            // through a parameter.
            if (flag)
            {
                strSQL = "Update T_file Set Open=1 where SN=" + sn.ToString() + " and FileName=@FileName";
            }
            else
            {
                strSQL = "Update T_file Set Open=0 where SN=" + sn.ToString() + " and FileName=@FileName";
            }
            return ExecuteNonQuery(strSQL, new SQLiteParameter("@FileName", FileName ?? ""));
        }

        /// <summary>
        /// 获取录像文件错误次数
        /// </summary>
        /// <param name="sn">硬盘序列号</param>
        /// <param name="FileName">录像文件名称</param>
        /// <returns>录像文件错误次数</returns>
        public static int GetFileErrorNum(uint sn, string FileName)
        {
            // Returns 0 when no row matches or ErrorNum is NULL, so callers cannot tell an unknown
            // file from a file with no errors.
            int ret = 0;

            SQLiteCommand cmd = _Conn.CreateCommand();
            cmd.CommandText = "select ErrorNum from T_file where SN=" + sn.ToString() + " and FileName=@FileName";
            cmd.Parameters.Add(new SQLiteParameter("@FileName", FileName ?? ""));

            SQLiteDataReader reader = cmd.ExecuteReader();

            if (reader.HasRows)
            {
                if (reader.Read())
                {
                    if (!reader.IsDBNull(0))
                    {
                        ret = reader.GetInt32(0);
                    }
                }

            }

            reader.Close();
            reader.Dispose();
            cmd.Dispose();

            return ret;
        }

        /// <summary>
        /// 增加录像文件错误次数
        /// </summary>
        /// <param name="sn">硬盘序列号</param>
        /// <param name="FileName">录像文件名称</param>
        /// <param name="value">录像文件错误次数增加值</param>
        public static DBErrCode FileErrorIncrease(uint sn, string FileName, int value)
        {
            // The increment is done in SQL as ErrorNum=ErrorNum+value, so no read is needed. For
            // example, ErrorNum 2 plus value 1 gives 3, which reaches MAX_FILE_ERR; the file then
            // drops out of GetWriteFile's candidates and shows up in GetErrorFileList.
            string strSQL = "Update T_file Set ErrorNum=ErrorNum+" + value.ToString() + "  where SN=" + sn.ToString() + " and FileName=@FileName";
            return ExecuteNonQuery(strSQL, new SQLiteParameter("@FileName", FileName ?? ""));
        }

        /// <summary>
        /// 获取录像文件表中Status为2的条目记录 ， 及使用中的录像文件
        /// </summary>
        /// <returns></returns>
        public static List<TxStruct.DBFileInfo> GetUsedFileList()
        {
            // Lists the files with Status Used and Flag 0 across all disks. Each row is read
            // column by column, and a NULL in any of the nine columns ends the whole scan with
            // break, so rows after it are left out.
            List<TxStruct.DBFileInfo> FileList = new List<TxStruct.DBFileInfo>();
            SQLiteCommand cmd = _Conn.CreateCommand();
            cmd.CommandText = "select SN,FileName,StartTime,EndTime,MAC,Driver,Master,Slave,RecNo from T_file where Status=" + Convert.ToInt16(TxEnum.FileStatus.Used).ToString() + " and Flag=0";
            SQLiteDataReader reader = cmd.ExecuteReader();
            TxStruct.DBFileInfo info;
            if (reader.HasRows)
            {
                while (reader.Read())
                {
                    info = new TxStruct.DBFileInfo();
                    info.Status = TxEnum.FileStatus.Used;
                    if (reader.IsDBNull(0))
                    {
                        break;
                    }
                    // SN is read as a 64-bit value and cast to uint, matching the unsigned disk
                    // serial numbers that GetWriteFile stores from HDDInfo.SerialNumber.
                    info.SerialNumber = (uint)reader.GetInt64(0);
                    if (reader.IsDBNull(1))
                    {
                        break;
                    }
                    info.FileName = (string)reader.GetString(1);

                    if (reader.IsDBNull(2))
                    {
                        break;
                    }
                    info.StartTime = (Int32)reader.GetInt32(2);

                    if (reader.IsDBNull(3))
                    {
                        break;
                    }
                    info.EndTime = (Int32)reader.GetInt32(3);

                    if (reader.IsDBNull(4))
                    {
                        break;
                    }
                    info.mac = (string)reader.GetString(4);

                    if (reader.IsDBNull(5))
                    {
                        break;
                    }
                    info.Driver = (string)reader.GetString(5);

                    if (reader.IsDBNull(6))
                    {
                        break;
                    }
                    info.MasterTime = (Int32)reader.GetInt32(6);

                    if (reader.IsDBNull(7))
                    {
                        break;
                    }
                    info.SlaveTime = (Int32)reader.GetInt32(7);

                    if (reader.IsDBNull(8))
                    {
                        break;
                    }
                    info.RecNo = (int)reader.GetInt32(8);

                    // FullFileName joins drive and name, e.g. D and 00000042.avi give
                    // D:\00000042.avi.
                    info.FullFileName = info.Driver + ":\\" + info.FileName;


                    FileList.Add(info);
                }
            }

            reader.Close();
            reader.Dispose();
            cmd.Dispose();

            return FileList;
        }


        /// <summary>
        /// 判断是否包含录像文件
        /// </summary>
        /// <param name="fileNo"></param>
        /// <returns></returns>
        public static bool ContainsFile(long fileNo)
        {
            // Asks whether any recording file is numbered within the 129 names ending at fileNo,
            // that is from fileNo-128 up to fileNo, with the lower end clamped at 0. The names
            // compare as text, which works because d8 pads each number to eight digits: fileNo 300
            // gives the range '00000172.avi' to '00000300.avi', and fileNo 50 gives '00000000.avi'
            // to '00000050.avi'.
            bool bRet = false;
            using (SQLiteCommand cmd = _Conn.CreateCommand())
            {
                cmd.CommandText = string.Format("select Count(*) from T_file where FileName<='{0:d8}.avi' and FileName>='{1:d8}.avi'",
                    fileNo,
                    System.Math.Max(0, fileNo - 128));

                // COUNT(*) returns one row even when nothing matches; a null or non-numeric scalar
                // is treated as false.
                object o = cmd.ExecuteScalar();
                if (o == null)
                {
                    return bRet;
                }

                int iCount = 0;
                if (!int.TryParse(o.ToString(), out iCount))
                {
                    return bRet;
                }
                return iCount > 0;
            }
        }

        /// <summary>
        /// 获取录像文件列表
        /// </summary>
        /// <returns></returns>
        public static List<TxStruct.DBFileInfo> GetFileList(uint sn)
        {
            // sn 0 means every disk, and any other value filters by that serial. Only FileName,
            // Driver and FullFileName are filled, and a NULL in either column ends the scan.
            List<TxStruct.DBFileInfo> FileList = new List<TxStruct.DBFileInfo>();
            SQLiteCommand cmd = _Conn.CreateCommand();

            if (sn == 0)//所有硬盘序列号
            {
                cmd.CommandText = "select FileName,Driver from T_file";
            }
            else
            {
                cmd.CommandText = "select FileName,Driver from T_file where SN=" + sn.ToString();
            }
            SQLiteDataReader reader = cmd.ExecuteReader();
            TxStruct.DBFileInfo info;
            if (reader.HasRows)
            {
                while (reader.Read())
                {
                    info = new TxStruct.DBFileInfo();
                    if (reader.IsDBNull(0))
                    {
                        break;
                    }
                    info.FileName = reader.GetString(0);
                    if (reader.IsDBNull(1))
                    {
                        break;
                    }
                    info.Driver = reader.GetString(1);
                    info.FullFileName = info.Driver + ":\\" + info.FileName;
                    FileList.Add(info);

                }
            }
            reader.Close();
            reader.Dispose();
            cmd.Dispose();
            return FileList;
        }

        /// <summary>
        /// 获取录像文件最后写入的设备MAC
        /// </summary>
        public static TxStruct.DBFileInfo GetLastFileInfo(int RecNo)
        {
            // Takes the row with the latest EndTime for the unit and returns its MAC and camera
            // name. With no row, or with NULL columns, the returned struct keeps its defaults.
            TxStruct.DBFileInfo r = new TxStruct.DBFileInfo();
            SQLiteCommand cmd = _Conn.CreateCommand();
            cmd.CommandText = "select MAC,CameraName,EndTime from T_file where RecNo=" + RecNo.ToString() + " order by EndTime DESC limit 1";

            SQLiteDataReader reader = cmd.ExecuteReader();

            if (reader.HasRows)
            {
                if (reader.Read())
                {
                    if (!reader.IsDBNull(0))
                    {
                        r.mac = reader.GetString(0);
                    }
                    if (!reader.IsDBNull(1))
                    {
                        r.CameraName = reader.GetString(1);
                    }
                }

            }

            reader.Close();
            reader.Dispose();
            cmd.Dispose();

            return r;
        }

        public static Dictionary<long, List<TxStruct.DBFileInfo>> GetRedundantFiles(string mac)
        {
            // Groups every file recorded as a redundant copy for the given MAC by RedundantFileNo,
            // e.g. rows (7, A.avi), (7, B.avi) and (9, C.avi) give {7: [A, B], 9: [C]}. Rows with
            // any NULL are skipped with continue rather than ending the scan, and an empty
            // dictionary means nothing matched.
            Dictionary<long, List<TxStruct.DBFileInfo>> dic = new Dictionary<long, List<TxStruct.DBFileInfo>>();

            using (SQLiteCommand cmd = _Conn.CreateCommand())
            {
                cmd.CommandText = "select RedundantFileNo,FileName,Driver from T_file where RedundantMac=@RedundantMac";
                cmd.Parameters.Add(new SQLiteParameter("@RedundantMac", mac ?? ""));
                using (SQLiteDataReader reader = cmd.ExecuteReader())
                {
                    if (!reader.HasRows)
                    {
                        return dic;
                    }

                    while (reader.Read())
                    {
                        if (reader.IsDBNull(0) || reader.IsDBNull(1) || reader.IsDBNull(2))
                        {
                            continue;
                        }

                        TxStruct.DBFileInfo fileInfo = new TxStruct.DBFileInfo();
                        fileInfo.FileName = reader.GetString(1);
                        fileInfo.Driver = reader.GetString(2);
                        fileInfo.FullFileName = string.Format("{0}:\\{1}",
                            fileInfo.Driver,
                            fileInfo.FileName);

                        long RedundantFileNo = reader.GetInt64(0);
                        if (!dic.ContainsKey(RedundantFileNo))
                        {
                            dic.Add(RedundantFileNo, new List<TxStruct.DBFileInfo>());
                        }
                        dic[RedundantFileNo].Add(fileInfo);
                    }
                }
            }

            return dic;
        }

        public static string GetRedundantFile(long fileNo, string RedundantMac, long RedundantFileNo)
        {
            // Looks up the one redundant copy named after fileNo (fileNo 42 becomes
            // '00000042.avi') for the given redundant MAC and number, and returns its full path
            // such as D:\00000042.avi. Every miss or NULL returns string.Empty, and only the first
            // matching row is read.
            using (SQLiteCommand cmd = _Conn.CreateCommand())
            {
                cmd.CommandText = string.Format("select FileName,Driver from T_file where FileName='{0:d8}.avi' and RedundantMac=@RedundantMac and RedundantFileNo={1}",
                    fileNo,
                    RedundantFileNo);
                cmd.Parameters.Add(new SQLiteParameter("@RedundantMac", RedundantMac ?? ""));

                using (SQLiteDataReader reader = cmd.ExecuteReader())
                {
                    if (!reader.HasRows)
                    {
                        return string.Empty;
                    }
                    if (!reader.Read())
                    {
                        return string.Empty;
                    }
                    if (reader.IsDBNull(0))
                    {
                        return string.Empty;
                    }
                    if (reader.IsDBNull(1))
                    {
                        return string.Empty;
                    }
                    string driver = reader.GetString(1);
                    string fileName = reader.GetString(0);

                    fileName = string.Format("{0}:\\{1}", driver, fileName);

                    return fileName;
                }
            }
        }

        /// <summary>
        /// 获取已恢复录像文件
        /// </summary>
        /// <param name="sn">硬盘序列号</param>
        /// <returns>已恢复录像文件的键值对{Key:Driver:\DirName\FileName,文件信息}</returns>
        public static Dictionary<string, TxStruct.DBFileInfo> GetRecoveredFileDic(uint sn)
        {
            // Builds the recovered-file map keyed by the three-part path Driver:\DirName\FileName,
            // covering every disk when sn is 0. A NULL in any of the three columns ends the scan.
            Dictionary<string, TxStruct.DBFileInfo> dic = new Dictionary<string, TxStruct.DBFileInfo>();

            using (SQLiteCommand cmd = _Conn.CreateCommand())
            {
                if (sn == 0)//所有硬盘序列号
                {
                    cmd.CommandText = "select DirName,FileName,Driver from T_RecoveredFiles";
                }
                else
                {
                    cmd.CommandText = "select DirName,FileName,Driver from T_RecoveredFiles where SN=" + sn.ToString();
                }

                using (SQLiteDataReader reader = cmd.ExecuteReader())
                {
                    if (reader.HasRows)
                    {
                        TxStruct.DBFileInfo fileInfo;
                        while (reader.Read())
                        {
                            fileInfo = new TxStruct.DBFileInfo();
                            if (reader.IsDBNull(0) || reader.IsDBNull(1) || reader.IsDBNull(2))
                            {
                                break;
                            }
                            fileInfo.DirName = reader.GetString(0);
                            fileInfo.FileName = reader.GetString(1);
                            fileInfo.Driver = reader.GetString(2);
                            fileInfo.FullFileName = string.Format("{0}:\\{1}\\{2}",
                                fileInfo.Driver,
                                fileInfo.DirName,
                                fileInfo.FileName);
                            // Dictionary.Add throws on a key already present; that exception
                            // leaves through the using blocks, which still dispose the reader and
                            // the command.
                            dic.Add(fileInfo.FullFileName, fileInfo);
                        }
                    }
                }
            }

            return dic;
        }

        /// <summary>
        /// 获取录像文件列表
        /// </summary>
        /// <param name="sn">硬盘序列号</param>
        /// <returns>录像文件列表的键值对{Key:FileName,文件信息}</returns>
        public static Dictionary<string, TxStruct.DBFileInfo> GetFileDic(uint sn)
        {
            // Keyed by the bare FileName rather than the drive path. RecNo and StartTime are
            // optional and stay at their defaults when NULL, while a NULL name or drive ends the
            // scan.
            Dictionary<string, TxStruct.DBFileInfo> dic = new Dictionary<string, TxStruct.DBFileInfo>();
            SQLiteCommand cmd = _Conn.CreateCommand();

            if (sn == 0)//所有硬盘序列号
            {
                cmd.CommandText = "select FileName,Driver,RecNo,StartTime from T_file";
            }
            else
            {
                cmd.CommandText = "select FileName,Driver,RecNo,StartTime from T_file where SN=" + sn.ToString();
            }
            SQLiteDataReader reader = cmd.ExecuteReader();
            TxStruct.DBFileInfo info;
            if (reader.HasRows)
            {
                while (reader.Read())
                {
                    info = new TxStruct.DBFileInfo();
                    if (reader.IsDBNull(0))
                    {
                        break;
                    }
                    info.FileName = reader.GetString(0);
                    if (reader.IsDBNull(1))
                    {
                        break;
                    }
                    info.Driver = reader.GetString(1);
                    if (!reader.IsDBNull(2))
                    {
                        info.RecNo = reader.GetInt32(2);
                    }
                    if (!reader.IsDBNull(3))
                    {
                        info.StartTime = reader.GetInt32(3);
                    }

                    info.FullFileName = info.Driver + ":\\" + info.FileName;

                    dic.Add(info.FileName, info);

                }
            }
            reader.Close();
            reader.Dispose();
            cmd.Dispose();
            return dic;
        }

        /// <summary>
        /// 获取异常录像文件列表
        /// </summary>
        /// <param name="Driver">硬盘驱动器名称(为""时获取所有的异常录像文件)</param>
        /// <returns>异常录像文件列表</returns>
        public static List<TxStruct.DBFileInfo> GetExceptionFileList(string Driver)
        {
            // Lists the files whose Open flag is still 1, i.e. marked open by SetFileOpenFlag or
            // UpdateFile and not marked closed since. An empty Driver lists every disk. A null
            // Driver takes the filtered branch and, through ??, matches rows whose Driver is empty
            // text. Status is set to Used on every entry whatever the stored value.
            List<TxStruct.DBFileInfo> FileList = new List<TxStruct.DBFileInfo>();
            SQLiteCommand cmd = _Conn.CreateCommand();

            if (Driver == "")
            {
                cmd.CommandText = "select SN,FileName,StartTime,EndTime,MAC,Driver,Master,Slave,RecNo from T_file where Open=1";
            }
            else
            {
                cmd.CommandText = "select SN,FileName,StartTime,EndTime,MAC,Driver,Master,Slave,RecNo from T_file where Driver=@Driver and Open=1";
                cmd.Parameters.Add(new SQLiteParameter("@Driver", Driver ?? ""));
            }
            SQLiteDataReader reader = cmd.ExecuteReader();
            TxStruct.DBFileInfo info;
            if (reader.HasRows)
            {
                while (reader.Read())
                {
                    info = new TxStruct.DBFileInfo();
                    info.Status = TxEnum.FileStatus.Used;

                    if (reader.IsDBNull(0))
                    {
                        break;
                    }
                    info.SerialNumber = (uint)reader.GetInt64(0);

                    if (reader.IsDBNull(1))
                    {
                        break;
                    }
                    info.FileName = reader.GetString(1);

                    if (reader.IsDBNull(2))
                    {
                        break;
                    }
                    info.StartTime = reader.GetInt32(2);

                    if (reader.IsDBNull(3))
                    {
                        break;
                    }
                    info.EndTime = reader.GetInt32(3);

                    if (reader.IsDBNull(4))
                    {
                        break;
                    }
                    info.mac = reader.GetString(4);

                    if (reader.IsDBNull(5))
                    {
                        break;
                    }
                    info.Driver = reader.GetString(5);

                    if (reader.IsDBNull(6))
                    {
                        break;
                    }
                    info.MasterTime = reader.GetInt32(6);

                    if (reader.IsDBNull(7))
                    {
                        break;
                    }
                    info.SlaveTime = reader.GetInt32(7);

                    if (reader.IsDBNull(8))
                    {
                        break;
                    }
                    info.RecNo = reader.GetInt32(8);

                    info.FullFileName = info.Driver + ":\\" + info.FileName;

                    FileList.Add(info);

                }
            }
            reader.Close();
            reader.Dispose();
            cmd.Dispose();
            return FileList;
        }

        /// <summary>
        /// 获取可读写错误录像文件列表[读取或写入错误超过3次，该录像文件不允许再读写操作]
        /// </summary>
        /// <param name="Driver">硬盘驱动器名称(为""时获取所有的可读写错误录像文件)</param>
        /// <returns>可读写错误录像文件列表</returns>
        public static List<TxStruct.DBFileInfo> GetErrorFileList(string Driver)
        {
            // Lists the files whose ErrorNum has reached MAX_FILE_ERR (3), i.e. files with 3 or
            // more recorded errors; only SN and FileName are filled.
            List<TxStruct.DBFileInfo> FileList = new List<TxStruct.DBFileInfo>();
            SQLiteCommand cmd = _Conn.CreateCommand();

            if (Driver == "")
            {
                cmd.CommandText = "select SN,FileName from T_file where ErrorNum>=" + MAX_FILE_ERR.ToString();
            }
            else
            {
                cmd.CommandText = "select SN,FileName from T_file where Driver=@Driver and ErrorNum>=" + MAX_FILE_ERR;
                cmd.Parameters.Add(new SQLiteParameter("@Driver", Driver ?? ""));
            }
            SQLiteDataReader reader = cmd.ExecuteReader();
            TxStruct.DBFileInfo info;
            if (reader.HasRows)
            {
                while (reader.Read())
                {
                    info = new TxStruct.DBFileInfo();
                    if (reader.IsDBNull(0))
                    {
                        break;
                    }
                    info.SerialNumber = (uint)reader.GetInt64(0);

                    if (reader.IsDBNull(1))
                    {
                        break;
                    }
                    info.FileName = reader.GetString(1);

                    FileList.Add(info);

                }
            }
            reader.Close();
            reader.Dispose();
            cmd.Dispose();
            return FileList;
        }

        /// <summary>
        /// 获取录像文件表中所有的设备MAC列表
        /// </summary>
        /// <returns></returns>
        public static List<TxStruct.RecordInfo> GetMacListFromFile()
        {
            // Returns each distinct camera MAC found in T_file, leaving out the twelve-zero text
            // the table definitions use as their MAC default; only the mac field of each entry is
            // set.
            List<TxStruct.RecordInfo> RecordList = new List<TxStruct.RecordInfo>();
            SQLiteCommand cmd = _Conn.CreateCommand();

            cmd.CommandText = "select distinct MAC from T_file where MAC<>'000000000000'";

            SQLiteDataReader reader = cmd.ExecuteReader();

            if (reader.HasRows)
            {
                while (reader.Read())
                {
                    TxStruct.RecordInfo info = new TxStruct.RecordInfo();

                    if (reader.IsDBNull(0))
                    {
                        break;
                    }
                    info.mac = reader.GetString(0);

                    RecordList.Add(info);
                }

            }

            reader.Close();
            reader.Dispose();
            cmd.Dispose();

            return RecordList;
        }

        /// <summary>
        /// 获取指定的记录单元ID
        /// </summary>
        /// <param name="mac"></param>
        /// <param name="RecNo"></param>
        /// <returns></returns>
        public static bool GetRecNoFromRecord(string mac, ref Int32 RecNo)
        {
            // Finds the unit number for a MAC, preferring a working unit through order by Work
            // DESC, so a MAC listed as both working and idle yields the working RecNo. When there
            // is no row or the value is NULL, RecNo is left unchanged and false is returned; the
            // Transform methods rely on that, leaving RecNo at 0.
            bool r = false;
            SQLiteCommand cmd = _Conn.CreateCommand();
            cmd.CommandText = "select RecNo from T_record_m where MAC=@MAC order by Work DESC limit 1";
            cmd.Parameters.Add(new SQLiteParameter("@MAC", mac ?? ""));

            SQLiteDataReader reader = cmd.ExecuteReader();

            if (reader.HasRows)
            {
                while (reader.Read())
                {
                    if (!reader.IsDBNull(0))
                    {
                        RecNo = reader.GetInt32(0);
                        r = true;
                    }
                }
            }

            reader.Close();
            reader.Dispose();
            cmd.Dispose();

            return r;
        }



        /// <summary>
        /// 获取录像文件表中所有的通道号
        /// </summary>
        public static List<TxStruct.RecordInfo> GetRecNoListFromFile()
        {
            // Distinct unit numbers present in T_file, in ascending order; a NULL RecNo ends the
            // scan.
            List<TxStruct.RecordInfo> RecordList = new List<TxStruct.RecordInfo>();
            SQLiteCommand cmd = _Conn.CreateCommand();
            cmd.CommandText = "select distinct RecNo from T_file order by RecNo ASC";

            SQLiteDataReader reader = cmd.ExecuteReader();

            if (reader.HasRows)
            {
                while (reader.Read())
                {
                    TxStruct.RecordInfo info = new TxStruct.RecordInfo();

                    if (reader.IsDBNull(0))
                    {
                        break;
                    }
                    info.RecNo = reader.GetInt32(0);

                    RecordList.Add(info);
                }

            }

            reader.Close();
            reader.Dispose();
            cmd.Dispose();

            return RecordList;
        }

        /// <summary>
        /// 获取写入的文件
        /// </summary>
        /// <returns></returns>
        public static DBErrCode GetWriteFile(int RecNo, string mac, string CameraName, ref TxStruct.DBFileInfo fi, ref bool IsUpdateRange)
        {
            // Returns the file a unit should write to next. Each pass first looks for a T_file row
            // for RecNo with Status Used, fewer than MAX_FILE_ERR errors and Flag 0. Failing that,
            // it creates a new numbered file on the first online, non-Bad disk with room. If
            // neither works, it calls CheckRecyleFile to delete the oldest recording and tries
            // again. On failure fi is reset to an empty struct.
            DBErrCode r = DBErrCode.Fault;
            SQLiteCommand cmd = _Conn.CreateCommand();
            SQLiteDataReader reader = null;
            int tmpCount = 0;
            try
            {
                // The loop stops on success or after the pass in which tmpCount exceeds 100.
                // Because tmpCount is checked before it is increased, that is at most 102 passes,
                // and each failed pass may delete one old file.
                while (r != DBErrCode.OK)
                {
                    //从录像文件表中获取当前可用
                    cmd.CommandText = "select SN,FileName,StartTime,EndTime,MAC,Driver,Master,Slave,UseSpace,RecNo from T_file where RecNo=" + RecNo.ToString() + " and Status=" + Convert.ToInt16(TxEnum.FileStatus.Used).ToString() + " and ErrorNum<" + MAX_FILE_ERR.ToString() + " and Flag=0";

                    // Only the first row returned is read; if a unit had more than one Used file,
                    // the others are ignored here.
                    reader = cmd.ExecuteReader();
                    if (reader.HasRows)
                    {
                        if (reader.Read())
                        {
                            // Columns 0 to 8 must be non-NULL for the row to be used. The MAC is
                            // taken from the mac argument rather than from column 4, so the
                            // returned info names the caller's camera.
                            if (!reader.IsDBNull(0) &&
                                !reader.IsDBNull(1) &&
                                !reader.IsDBNull(2) &&
                                !reader.IsDBNull(3) &&
                                !reader.IsDBNull(4) &&
                                !reader.IsDBNull(5) &&
                                !reader.IsDBNull(6) &&
                                !reader.IsDBNull(7) &&
                                !reader.IsDBNull(8))
                            {
                                fi.Status = TxEnum.FileStatus.Used;
                                fi.SerialNumber = (uint)reader.GetInt64(0);
                                fi.FileName = reader.GetString(1);

                                fi.StartTime = reader.GetInt32(2);
                                fi.EndTime = reader.GetInt32(3);
                                fi.mac = mac;
                                fi.Driver = reader.GetString(5);
                                fi.MasterTime = reader.GetInt32(6);
                                fi.SlaveTime = reader.GetInt32(7);
                                fi.UseSpace = reader.GetInt32(8);
                                fi.RecNo = RecNo;
                                fi.FullFileName = fi.Driver + ":\\" + fi.FileName;

                                // On success the reader and command are released here, and the
                                // checks after the loop skip a reader that is already closed.
                                reader.Close();
                                reader.Dispose();
                                cmd.Dispose();

                                r = DBErrCode.OK;
                            }
                            else
                            {
                                // A row with a NULL leaves r as Fault, so this pass goes on to
                                // create a new file.
                                r = DBErrCode.Fault;
                            }
                        }
                        else
                        {
                            CLog.WriteLine(CLog.LogType.Execption, "GetWriteFile Have Data NULL");
                        }
                    }

                    // The reader is closed at the end of every pass so the next pass can open a
                    // new one on the same command.
                    if (!reader.IsClosed)
                    {
                        reader.Close();
                    }


                    //如果没有找到录像文件，就找硬盘,寻找可用的录像文件，需要形成序列
                    if (r != DBErrCode.OK)
                    {
                        // The times are zeroed so a newly created file starts with no recorded
                        // range.
                        fi.StartTime = 0;
                        fi.EndTime = 0;

                        for (int i = 0; i < CGlobal.HDDs.Count; i++)
                        {
                            TxStruct.HDDInfo info = CGlobal.HDDs[i];
                            if (info.Online)
                            {
                                if (info.Status != TxEnum.HDStatus.Bad)
                                {
                                    // IsAllowCreateNewFile needs FreeSpace of at least
                                    // BaseHDReserve plus BaseFileSize. A disk that fails the test
                                    // is marked Full on the shared HDDInfo, and the scan moves to
                                    // the next disk.
                                    if (IsAllowCreateNewFile(info))
                                    {
                                        //创建新文件
                                        fi.SerialNumber = info.SerialNumber;

                                        // MaxFileNo is increased before it is formatted, so 41
                                        // becomes 42 and the new file is named '00000042.avi' on
                                        // that disk's drive.
                                        CGlobal.MaxFileNo++;
                                        fi.FileName = CGlobal.MaxFileNo.ToString(("d8")) + ".avi";
                                        fi.UseSpace = 2048;
                                        fi.Driver = info.Driver;
                                        // Status New marks a row with no recorded data yet. This
                                        // method's own query looks for Used, so it finds this row
                                        // again only after its status has been changed, for
                                        // example through UpdateFile.
                                        fi.Status = TxEnum.FileStatus.New;
                                        fi.mac = mac;
                                        fi.RecNo = RecNo;
                                        fi.MasterTime = 0;
                                        fi.SlaveTime = 0;
                                        fi.FullFileName = fi.Driver + ":\\" + fi.FileName;
                                        fi.CameraName = CameraName;

                                        // The redundant-recording target and number are taken from
                                        // the current configuration when the file is created, and
                                        // AddFile stores them with the row.
                                        fi.RedundantMac = CGlobal.Config.Redundant_MonitorMac;
                                        fi.RedundantFileNo = CGlobal.Config.Redundant_FileNo;

                                        // When CLOSE_AVI_BY_MIN is 0 or less, the file is
                                        // preallocated on disk to BaseFileSize and that size is
                                        // taken off the disk's cached FreeSpace at once; otherwise
                                        // nothing is written to the disk here.
                                        if (CGlobal.ConfigMachine.CLOSE_AVI_BY_MIN <= 0)
                                        {
                                            using (FileStream fs = new FileStream(fi.FullFileName, FileMode.OpenOrCreate))
                                            {
                                                fs.SetLength(CGlobal.Config.BaseFileSize);
                                                fs.Flush();
                                                fs.Close();
                                            }
                                            info.FreeSpace -= CGlobal.Config.BaseFileSize;
                                        }

                                        // The new row is stored through AddFile. If the insert
                                        // fails, for instance because the (SN, FileName) pair
                                        // already exists, r stays Fault and the outer loop tries
                                        // again.
                                        r = AddFile(fi);

                                        // Only the first disk that qualifies is used in a pass;
                                        // later disks are not examined.
                                        break;
                                    }
                                    else
                                    {
                                        info.Status = TxEnum.HDStatus.Full;
                                    }
                                }
                            }
                        }
                    }

                    if (r != DBErrCode.OK)
                    {
                        // With no usable file and no disk with room, one old recording is recycled
                        // to free space before the next pass.
                        CheckRecyleFile();
                    }

                    if (tmpCount > 100)
                    {
                        break;
                    }
                    tmpCount++;

                }


            }
            catch (Exception e)
            {
                // Any exception, such as a FileStream failure on the drive, ends the loop and
                // yields Fault.
                CLog.WriteLine(CLog.LogType.Execption, "GetWriteFile Fault msg={0}", e.Message);
                r = DBErrCode.Fault;
            }

            if (r != DBErrCode.OK)
            {
                // The caller's fi is replaced on failure so that no partly filled info reaches the
                // caller.
                fi = new TxStruct.DBFileInfo();
            }

            if (cmd != null)
            {
                cmd.Dispose();
            }
            if (reader != null && !reader.IsClosed)
            {
                reader.Close();
                reader.Dispose();
            }
            return r;
        }

        public static void CheckRecyleFile()
        {
            // Frees disk space by deleting the oldest recording, one file per call. When the queue
            // is empty it is refilled with up to 1000 T_file rows in StartTime order. One entry is
            // then dequeued, and if its disk is below the reserve, its rows, file, recovered-data
            // directories and links are removed. The whole body holds _syncRecycle.
            lock (_syncRecycle)
            {
                string strSQL = "";
                SQLiteCommand cmd = _Conn.CreateCommand();
                SQLiteDataReader reader = null;

                //处理队列中的删除
                if (_RecyleFileQueue.Count == 0)
                {
                    // Because the queue is refilled only when empty, a batch of the 1000 oldest
                    // files is worked through before the database is read again.
                    strSQL = "select SN,FileName,MAC,Driver,Master,Slave,EndTime,StartTime,RecNo from T_file order by StartTime ASC limit 1000";
                    cmd.CommandText = strSQL;
                    reader = cmd.ExecuteReader();
                    if (reader.HasRows)
                    {
                        while (reader.Read())
                        {
                            // A row needs SN, Driver, MAC, StartTime and RecNo to be non-NULL
                            // before it is queued; FileName in column 1 is read without a NULL
                            // check.
                            if (!reader.IsDBNull(0) && !reader.IsDBNull(3) && !reader.IsDBNull(2) &&
                                !reader.IsDBNull(7) && !reader.IsDBNull(8))
                            {
                                TxStruct.DBFileInfo info = new TxStruct.DBFileInfo();
                                info.SerialNumber = (uint)reader.GetInt64(0);

                                info.StartTime = reader.GetInt32(7);
                                info.Driver = reader.GetString(3);
                                info.RecNo = reader.GetInt32(8);
                                info.FileName = reader.GetString(1);
                                info.FullFileName = info.Driver + ":\\" + info.FileName;
                                _RecyleFileQueue.Enqueue(info);
                            }
                        }
                    }
                    reader.Close();
                }

                List<string> delList = new List<string>();

                //从队列里取出最老的录像文件
                if (_RecyleFileQueue.Count > 0)
                {
                    try
                    {
                        // The file leaves the queue even if its disk turns out to have enough
                        // space, so it is not looked at again until the next refill.
                        TxStruct.DBFileInfo fi = _RecyleFileQueue.Dequeue();

                        // Disks are visited in CGlobal.HDDs order. The loop ends at the first
                        // usable disk whose drive matches the file, and usable disks that do not
                        // match are skipped with continue.
                        for (int i = 0; i < CGlobal.HDDs.Count; i++)
                        {
                            TxStruct.HDDInfo hdi = CGlobal.HDDs[i];
                            if (hdi.Online)
                            {
                                if (hdi.Status != TxEnum.HDStatus.Bad && hdi.Status != TxEnum.HDStatus.Unknown)
                                {
                                    if (fi.Driver == hdi.Driver)
                                    {
                                        // Deletion happens only when IsAvailableHDReserveSpace is
                                        // false, i.e. FreeSpace is not greater than BaseHDReserve
                                        // plus BaseFileSize. With a 10 GB reserve, a 1 GB file
                                        // size and 11 GB free the file is deleted; with 12 GB free
                                        // it is kept.
                                        if (!IsAvailableHDReserveSpace(fi.Driver))
                                        {
                                            // The database rows are removed first, then the file
                                            // on disk; if the file is already gone, the rows are
                                            // still removed.
                                            DeleteOldFileData(ref fi, ref strSQL, ref cmd, ref reader);

                                            if (File.Exists(fi.FullFileName))
                                            {
                                                // The length is read before the delete and added to
                                                // the cached free space of that disk.
                                                hdi.FreeSpace += new System.IO.FileInfo(fi.FullFileName).Length;
                                                File.Delete(fi.FullFileName);
                                                // The name without its extension ('00000042' for
                                                // '00000042.avi') names the directory that holds
                                                // data recovered from this file; it is collected so
                                                // the directory can be removed on every disk below.
                                                string DirName = Path.GetFileNameWithoutExtension(fi.FileName);

                                                if (!delList.Contains(DirName))
                                                {
                                                    delList.Add(DirName);
                                                }

                                                // Files are taken in StartTime order, so this holds
                                                // the start time of the most recently recycled file
                                                // that was still on disk.
                                                CGlobal.RecycleStartTime = fi.StartTime;
                                            }

                                            // DeleteLink runs for the dequeued file whether or not
                                            // the file still existed on disk.
                                            CNVRRecord.DeleteLink(fi);
                                        }
                                        break;
                                    }

                                    continue;
                                }
                            }
                            // Reached for a disk met before the file's own disk that is offline,
                            // or online with status Bad or Unknown; all of that disk's T_file and
                            // T_RecoveredFiles rows are removed.
                            DeleteFile(hdi.SerialNumber);
                        }
                    }
                    catch
                    {
                        // Any exception empties the queue, so the next call rebuilds it from the
                        // database.
                        _RecyleFileQueue.Clear();
                    }

                    //删除恢复的数据
                    if (delList.Count > 0)
                    {
                        // The directories named in delList are searched on every disk that has a
                        // drive name, not only on the disk of the deleted file.
                        foreach (TxStruct.HDDInfo hddInfo in CGlobal.HDDs.ToArray())
                        {
                            if (!string.IsNullOrEmpty(hddInfo.Driver))
                            {
                                foreach (string item in delList)
                                {
                                    // For example, drive D and entry '00000042' give the path
                                    // D:\00000042.
                                    string path = string.Format("{0}:\\{1}", hddInfo.Driver, item);
                                    try
                                    {
                                        if (!Directory.Exists(path))
                                        {
                                            continue;
                                        }
                                    }
                                    catch (Exception)
                                    {
                                        continue;
                                    }

                                    DirectoryInfo directoryInfo = new DirectoryInfo(path);
                                    // Files are deleted one at a time and each file's length is
                                    // added to that disk's FreeSpace; a file that cannot be
                                    // deleted is passed over.
                                    foreach (FileInfo fileInfo in directoryInfo.GetFiles())
                                    {
                                        try
                                        {
                                            fileInfo.Delete();
                                            hddInfo.FreeSpace += fileInfo.Length;
                                        }
                                        catch (Exception)
                                        {
                                        }
                                    }
                                    // Delete(true) is recursive and removes whatever is left
                                    // together with the directory; an exception from it is not
                                    // caught here.
                                    directoryInfo.Delete(true);
                                }
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// 删除最老的文件数据
        /// </summary>
        /// <param name="fi">最老的录像文件信息</param>
        /// <param name="strSQL">SQL命令语句</param>
        /// <param name="cmd">SQL命令</param>
        /// <param name="reader">SQL数据读取器</param>
        private static void DeleteOldFileData(ref TxStruct.DBFileInfo fi, ref string strSQL, ref SQLiteCommand cmd, ref SQLiteDataReader reader)
        {
            // Removes the database traces of one recycled file. It deletes the recovered-file rows
            // whose DirName is the file's base name and the file's own T_file row. When the file's
            // unit has stopped and no Flag 0 file of that unit remains, it also deletes the unit's
            // schedule rows and its unit row. The caller's command and reader are reused through
            // ref, and cmd is replaced by a new command for the second query.
            string DirName = Path.GetFileNameWithoutExtension(fi.FileName);

            //删除恢复的录像文件
            ExecuteNonQuery("delete from T_RecoveredFiles where DirName='" + DirName + "'");

            strSQL = "delete from T_file where SN=" + fi.SerialNumber.ToString() + " and FileName='" + fi.FileName + "'";
            ExecuteNonQuery(strSQL);
            bool IsWork = false;
            bool HaveFile = false;

            //确认该设备是否已停止录像，且仍有文件
            cmd.CommandText = "select RecNo from T_record_m where RecNo=" + fi.RecNo.ToString() + " and Work=0";
            reader = cmd.ExecuteReader();
            // IsWork is true when a unit row exists for this RecNo with Work=0, i.e. the unit has
            // stopped recording.
            IsWork = reader.HasRows;
            reader.Close();

            if (IsWork)
            {
                cmd = _Conn.CreateCommand();
                cmd.CommandText = "select RecNo from T_file where RecNo=" + fi.RecNo.ToString() + " and Flag=0 order by FileName ASC limit 1";
                reader = cmd.ExecuteReader();
                HaveFile = reader.HasRows;
                reader.Close();

                // With no files left, the stopped unit is removed: its schedules in T_record_d
                // first, then the unit row, guarded again by Work=0.
                if (!HaveFile)
                {
                    strSQL = "Delete from T_record_d where RecNo=" + fi.RecNo.ToString();
                    ExecuteNonQuery(strSQL);

                    strSQL = "Delete from T_record_m where RecNo=" + fi.RecNo.ToString() + " and Work=0";
                    ExecuteNonQuery(strSQL);
                }
            }
        }

        /// <summary>
        /// 按目标硬盘空闲空间决定是否需要删除旧文件
        /// </summary>
        /// <param name="id">硬盘驱动器名</param>
        /// <returns>硬盘空闲空间是否足够 - true:足够，无需删除 false:需要删除旧文件</returns>
        private static bool IsAvailableHDReserveSpace(string id)
        {
            // Finds the disk by drive name, ignoring case, and returns true only when FreeSpace is
            // strictly greater than BaseHDReserve plus BaseFileSize. An unknown drive returns
            // false, which CheckRecyleFile treats as a need to delete.
            bool ret = false;
            TxStruct.HDDInfo info = null;

            foreach (TxStruct.HDDInfo hdi in CGlobal.HDDs)
            {
                if (hdi.Driver.ToLower() == id.ToLower())//ToLower
                {
                    info = hdi;
                    break;
                }
            }

            if (info != null)
            {
                ret = info.FreeSpace > CGlobal.Config.BaseHDReserve + CGlobal.Config.BaseFileSize;
            }


            return ret;
        }

        /// <summary>
        /// 指定的硬盘是否允许创建录像文件
        /// </summary>
        /// <param name="info">指定的硬盘</param>
        /// <returns>
        /// true - 允许
        /// false - 不允许
        /// </returns>
        static bool IsAllowCreateNewFile(TxStruct.HDDInfo info)
        {
            // Uses >= where IsAvailableHDReserveSpace uses >. With exactly BaseHDReserve plus
            // BaseFileSize free, a new file may be created here, and the recycler would still
            // delete from that disk. A null info returns false.
            bool ret = false;
            if (info != null)
            {
                ret = info.FreeSpace >= CGlobal.Config.BaseHDReserve + CGlobal.Config.BaseFileSize;
            }
            return ret;
        }

        /// <summary>
        /// 更新录像文件
        /// </summary>
        /// <param name="info">录像文件信息</param>
        /// <returns></returns>
        public static DBErrCode UpdateFile(TxStruct.DBFileInfo info)
        {
            // Rewrites the changing fields of one file row, found by SN and FileName. FileName is
            // set to itself through the same parameter, so this method cannot rename a file.
            // Numbers are written into the SQL text, while FileName and MAC go through parameters.
            string strSQL = "Update T_file Set ";
            strSQL = strSQL + "FileName=@FileName,";
            strSQL = strSQL + "StartTime=" + info.StartTime.ToString() + ",";
            strSQL = strSQL + "EndTime=" + info.EndTime.ToString() + ",";
            strSQL = strSQL + "Master=" + info.MasterTime.ToString() + ",";
            strSQL = strSQL + "Slave=" + info.SlaveTime.ToString() + ",";
            strSQL = strSQL + "RecNo=" + info.RecNo.ToString() + ",";            
            if(info.OpenFlag)
            {
                strSQL = strSQL + "Open=1,";
            }
            else
            {
                strSQL = strSQL + "Open=0,";
            }
            strSQL = strSQL + "Status=" + Convert.ToInt16(info.Status).ToString() + ",";
            strSQL = strSQL + "MAC=@MAC ";
            strSQL = strSQL + "where SN=" + info.SerialNumber.ToString() + " and FileName=@FileName";
            return ExecuteNonQuery(strSQL,
                new SQLiteParameter("@FileName", info.FileName ?? ""),
                new SQLiteParameter("@MAC", info.mac ?? ""));
        }

        /// <summary>
        /// 将全部使用中的录像文件状态设置为已满
        /// </summary>
        public static DBErrCode UpdateFileFull()
        {
            // Changes every Used file to Full in one statement. GetWriteFile then finds no current
            // file for any unit, and its next call for a unit creates a new file.
            string strSQL = "Update T_file Set ";
            strSQL = strSQL + "Status=" + Convert.ToInt16(TxEnum.FileStatus.Full).ToString();
            strSQL = strSQL + " where Status=" + Convert.ToInt16(TxEnum.FileStatus.Used).ToString();
            return ExecuteNonQuery(strSQL);
        }

        /// <summary>
        /// 删除指定文件
        /// </summary>
        public static DBErrCode DeleteFile(TxStruct.DBFileInfo info)
        {

            // Removes a file's row from T_file by SN and FileName. The first statement finds
            // recovered-file rows through a subquery on T_file, so it has to run before the row it
            // reads is deleted.
            string DirName = Path.GetFileNameWithoutExtension(info.FileName);

            //删除恢复的录像数据
            ExecuteNonQuery("delete from T_RecoveredFiles where DirName IN (select FileName from T_file where SN=" + info.SerialNumber.ToString() + " and FileName=@DirName)",
                new SQLiteParameter("@DirName", DirName ?? ""));

            string strSQL = "delete From T_file where SN=" + info.SerialNumber.ToString() + " and FileName=@FileName";
            return ExecuteNonQuery(strSQL, new SQLiteParameter("@FileName", info.FileName ?? ""));
        }

        /// <summary>
        /// 删除指定的硬盘对应的文件
        /// </summary>
        public static DBErrCode DeleteFile(uint SerialNumber)
        {
            //删除恢复的录像数据
            ExecuteNonQuery("delete from T_RecoveredFiles where SN=" + SerialNumber.ToString());

            // The recovered rows are removed before the file rows for the same serial; both
            // deletes match on SN alone, so every file of that disk is removed.
            string strSQL = "delete From T_file where SN=" + SerialNumber.ToString();
            return ExecuteNonQuery(strSQL);
        }

        /// <summary>
        /// 根据类型(0:频道 1:MAC 2:硬盘驱动器名)获取数据库文件最小的开始时间
        /// </summary>
        /// <param name="type">0:频道 1:MAC 2:硬盘驱动器名</param>
        /// <param name="value">头号.MAC.硬盘驱动器名 “” - 所有</param>
        public static DBErrCode GetMinStartTime(int type, string value, ref int time)
        {
            // Returns the earliest StartTime among Full or Used files with Flag 0 and StartTime
            // above 0, filtered by type: 0 by RecNo, 1 by MAC, 2 by Driver, and other values
            // unfiltered. A value of "" or "All" means no filter whatever the type. MIN over no
            // matching rows still yields one NULL row, so an empty result sets time to 0 and
            // returns OK.
            DBErrCode ret = DBErrCode.OK;
            SQLiteCommand cmd = _Conn.CreateCommand();
            if (value == "" || value == "All")
            {
                cmd.CommandText = "select min(StartTime) as minStartTime from T_file where Flag=0 and StartTime>0 and (Status=" + Convert.ToInt16(TxEnum.FileStatus.Full).ToString() + " or Status=" + Convert.ToInt16(TxEnum.FileStatus.Used).ToString() + ")";
            }
            else
            {
                switch (type)
                {
                    case 0:
                        cmd.CommandText = "select min(StartTime) as minStartTime from T_file where " + " Flag=0 and RecNo=@value and " + " StartTime>0 and (Status=" + Convert.ToInt16(TxEnum.FileStatus.Full).ToString() + " or Status=" + Convert.ToInt16(TxEnum.FileStatus.Used).ToString() + ")";
                        cmd.Parameters.Add(new SQLiteParameter("@value", value));
                        break;
                    case 1:
                        cmd.CommandText = "select min(StartTime) as minStartTime from T_file where " + " Flag=0 and MAC=@value and " + " StartTime>0 and (Status=" + Convert.ToInt16(TxEnum.FileStatus.Full).ToString() + " or Status=" + Convert.ToInt16(TxEnum.FileStatus.Used).ToString() + ")";
                        cmd.Parameters.Add(new SQLiteParameter("@value", value));
                        break;
                    case 2:
                        cmd.CommandText = "select min(StartTime) as minStartTime from T_file where " + " Flag=0 and Driver=@value and " + " StartTime>0 and (Status=" + Convert.ToInt16(TxEnum.FileStatus.Full).ToString() + " or Status=" + Convert.ToInt16(TxEnum.FileStatus.Used).ToString() + ")";
                        cmd.Parameters.Add(new SQLiteParameter("@value", value));
                        break;
                    default:
                        cmd.CommandText = "select min(StartTime) as minStartTime from T_file where Flag=0 and StartTime>0 and (Status=" + Convert.ToInt16(TxEnum.FileStatus.Full).ToString() + " or Status=" + Convert.ToInt16(TxEnum.FileStatus.Used).ToString() + ")";
                        break;
                }
            }
            SQLiteDataReader reader = cmd.ExecuteReader();
            if (reader.HasRows)
            {
                while (reader.Read())
                {
                    if (reader.IsDBNull(0))
                    {
                        time = 0;
                    }
                    else
                    {
                        time = reader.GetInt32(0);
                    }
                }
            }
            else
            {
                ret = DBErrCode.ErrNoData;
            }
            reader.Close();
            reader.Dispose();
            cmd.Dispose();
            return ret;
        }

        /// <summary>
        /// 得到当前可录像的最大的结束时间
        /// </summary>
        /// <returns></returns>
        public static DBErrCode GetMaxEndTime(int type, string value, ref int time)
        {
            // Uses the same filter scheme as GetMinStartTime but takes MAX(EndTime) and has no
            // StartTime>0 condition; when nothing matches, time becomes 0.
            DBErrCode ret = DBErrCode.OK;
            SQLiteCommand cmd = _Conn.CreateCommand();
            if (value == "" || value == "All")
            {
                cmd.CommandText = "select max(EndTime) as maxEndTime from T_file where " + " Flag=0 and (Status=" + Convert.ToInt16(TxEnum.FileStatus.Full).ToString() + " or Status=" + Convert.ToInt16(TxEnum.FileStatus.Used).ToString() + ")";
            }
            else
            {
                switch (type)
                {
                    case 0:
                        cmd.CommandText = "select max(EndTime) as maxEndTime from T_file where " + " Flag=0 and RecNo=@value and (Status=" + Convert.ToInt16(TxEnum.FileStatus.Full).ToString() + " or Status=" + Convert.ToInt16(TxEnum.FileStatus.Used).ToString() + ")";
                        cmd.Parameters.Add(new SQLiteParameter("@value", value));
                        break;
                    case 1:
                        cmd.CommandText = "select max(EndTime) as maxEndTime from T_file where " + " Flag=0 and MAC=@value and (Status=" + Convert.ToInt16(TxEnum.FileStatus.Full).ToString() + " or Status=" + Convert.ToInt16(TxEnum.FileStatus.Used).ToString() + ")";
                        cmd.Parameters.Add(new SQLiteParameter("@value", value));
                        break;
                    case 2:
                        cmd.CommandText = "select max(EndTime) as maxEndTime from T_file where " + " Flag=0 and Driver=@value and (Status=" + Convert.ToInt16(TxEnum.FileStatus.Full).ToString() + " or Status=" + Convert.ToInt16(TxEnum.FileStatus.Used).ToString() + ")";
                        cmd.Parameters.Add(new SQLiteParameter("@value", value));
                        break;
                    default:
                        cmd.CommandText = "select max(EndTime) as maxEndTime from T_file where " + " Flag=0 and (Status=" + Convert.ToInt16(TxEnum.FileStatus.Full).ToString() + " or Status=" + Convert.ToInt16(TxEnum.FileStatus.Used).ToString() + ")";
                        break;
                }
            }
            SQLiteDataReader reader = cmd.ExecuteReader();
            if (reader.HasRows)
            {
                while (reader.Read())
                {
                    if (reader.IsDBNull(0))
                    {
                        time = 0;
                    }
                    else
                    {
                        time = reader.GetInt32(0);
                    }
                }
            }
            else
            {
                ret = DBErrCode.ErrNoData;
            }
            reader.Close();
            reader.Dispose();
            cmd.Dispose();
            return ret;
        }

        /// <summary>
        /// 获取录像文件列表
        /// </summary>
        /// <param name="type">0:头号1:MAC2:硬盘驱动器名</param>
        /// <param name="value">头号.MAC.硬盘驱动器名 “” - 所有</param>
        /// <param name="st">开始时间</param>
        /// <param name="et">结束时间</param>
        /// <param name="list">录像文件列表</param>
        /// <returns></returns>
        public static DBErrCode GetFileInfoList(int type, string value, double st, double et, ref List<TxStruct.DBFileInfo> list)
        {
            // Appends to the caller's list every Full or Used, Flag 0 file lying wholly inside
            // [st, et], i.e. StartTime >= st and EndTime <= et, ordered by StartTime. A file that
            // starts before st or ends after et is left out: with st 100 and et 200, a file
            // spanning 90 to 150 is not returned. Fault is returned when no row matches.
            DBErrCode ret = DBErrCode.OK;
            SQLiteCommand cmd = _Conn.CreateCommand();
            if (value == "" || value == "All")
            {
                cmd.CommandText = "select SN,FileName,StartTime,EndTime,MAC,Driver,Master,Slave,Status,RecNo from T_file where " + " Flag=0 and StartTime>=" + st.ToString() + " and EndTime<=" + et.ToString() + " and (Status=" + Convert.ToInt16(TxEnum.FileStatus.Full).ToString() + " or Status=" + Convert.ToInt16(TxEnum.FileStatus.Used).ToString() + ") order by StartTime ASC";
            }
            else
            {
                switch (type)
                {
                    case 0:
                        cmd.CommandText = "select SN,FileName,StartTime,EndTime,MAC,Driver,Master,Slave,Status,RecNo from T_file where " + " Flag=0 and StartTime>=" + st.ToString() + " and EndTime<=" + et.ToString() + " and RecNo=@value and (Status=" + Convert.ToInt16(TxEnum.FileStatus.Full).ToString() + " or Status=" + Convert.ToInt16(TxEnum.FileStatus.Used).ToString() + ") order by StartTime ASC";
                        cmd.Parameters.Add(new SQLiteParameter("@value", value));
                        break;
                    case 1:
                        cmd.CommandText = "select SN,FileName,StartTime,EndTime,MAC,Driver,Master,Slave,Status,RecNo from T_file where " + " Flag=0 and StartTime>=" + st.ToString() + " and EndTime<=" + et.ToString() + " and MAC=@value and (Status=" + Convert.ToInt16(TxEnum.FileStatus.Full).ToString() + " or Status=" + Convert.ToInt16(TxEnum.FileStatus.Used).ToString() + ") order by StartTime ASC";
                        cmd.Parameters.Add(new SQLiteParameter("@value", value));
                        break;
                    case 2:
                        cmd.CommandText = "select SN,FileName,StartTime,EndTime,MAC,Driver,Master,Slave,Status,RecNo from T_file where " + " Flag=0 and StartTime>=" + st.ToString() + " and EndTime<=" + et.ToString() + " and Driver=@value and (Status=" + Convert.ToInt16(TxEnum.FileStatus.Full).ToString() + " or Status=" + Convert.ToInt16(TxEnum.FileStatus.Used).ToString() + ") order by StartTime ASC";
                        cmd.Parameters.Add(new SQLiteParameter("@value", value));
                        break;
                    default:
                        cmd.CommandText = "select SN,FileName,StartTime,EndTime,MAC,Driver,Master,Slave,Status,RecNo from T_file where " + " Flag=0 and StartTime>=" + st.ToString() + " and EndTime<=" + et.ToString() + " and (Status=" + Convert.ToInt16(TxEnum.FileStatus.Full).ToString() + " or Status=" + Convert.ToInt16(TxEnum.FileStatus.Used).ToString() + ") order by StartTime ASC";
                        break;
                }
            }
            SQLiteDataReader reader = cmd.ExecuteReader();
            TxStruct.DBFileInfo info;
            if (reader.HasRows)
            {
                while (reader.Read())
                {
                    info = new TxStruct.DBFileInfo();
                    if (!reader.IsDBNull(0) &&
                        !reader.IsDBNull(1) &&
                        !reader.IsDBNull(2) &&
                        !reader.IsDBNull(3) &&
                        !reader.IsDBNull(4) &&
                        !reader.IsDBNull(5) &&
                        !reader.IsDBNull(6) &&
                        !reader.IsDBNull(7) &&
                        !reader.IsDBNull(8) &&
                        !reader.IsDBNull(9))
                    {
                        info.SerialNumber = (uint)reader.GetInt64(0);
                        info.FileName = reader.GetString(1);
                        info.StartTime = reader.GetInt32(2);
                        info.EndTime = reader.GetInt32(3);
                        info.mac = reader.GetString(4);
                        info.Driver = reader.GetString(5);
                        info.MasterTime = reader.GetInt32(6);
                        info.SlaveTime = reader.GetInt32(7);
                        info.Status = (TxEnum.FileStatus)reader.GetInt32(8);
                        info.RecNo = reader.GetInt32(9);
                        info.FullFileName = info.Driver + ":\\" + info.FileName;
                        list.Add(info);
                    }
                    else
                    {
                        CLog.WriteLine(CLog.LogType.Execption, "GetMinStartTime Have Data NULL");
                    }
                }
            }
            else
            {
                ret = DBErrCode.Fault;
            }
            reader.Close();
            reader.Dispose();
            cmd.Dispose();
            return ret;
        }

        /// <summary>
        /// 获取各通道的录像文件起止时间
        /// </summary>
        /// <returns>各通道的录像文件起止时间</returns>
        public static Dictionary<int, ChannelStartTimeEndTime> GetChannelStartTimeEndTimeDic()
        {
            // Builds each unit's overall recording span from its Full and Used files: rows (RecNo
            // 1, 100, 200) and (1, 50, 150) give unit 1 the span 50 to 200. A NULL ends the scan,
            // and any exception returns an empty dictionary.
            Dictionary<int, ChannelStartTimeEndTime> dic = new Dictionary<int, ChannelStartTimeEndTime>();
            try
            {
                SQLiteCommand cmd = _Conn.CreateCommand();
                cmd.CommandText = "select RecNo,StartTime,EndTime from T_file where (Status=" + Convert.ToInt16(TxEnum.FileStatus.Full).ToString() + " or Status=" + Convert.ToInt16(TxEnum.FileStatus.Used).ToString() + ")";
                SQLiteDataReader reader = cmd.ExecuteReader();

                ChannelStartTimeEndTime info;
                if (reader.HasRows)
                {
                    int RecNo;
                    while (reader.Read())
                    {
                        info = new ChannelStartTimeEndTime();
                        if (!reader.IsDBNull(0) &&
                            !reader.IsDBNull(1) &&
                            !reader.IsDBNull(2)
                            )
                        {
                            RecNo = reader.GetInt32(0);
                            if (dic.ContainsKey(RecNo))
                            {
                                info = dic[RecNo];
                                if (reader.GetInt32(1) < info.StartTime)
                                {
                                    info.StartTime = reader.GetInt32(1);
                                }
                                if (reader.GetInt32(2) > info.EndTime)
                                {
                                    info.EndTime = reader.GetInt32(2);
                                }
                                // ChannelStartTimeEndTime is a struct, so the changed copy has to
                                // be stored back into the dictionary.
                                dic[RecNo] = info;
                            }
                            else
                            {
                                info.StartTime = reader.GetInt32(1);
                                info.EndTime = reader.GetInt32(2);
                                dic.Add(RecNo, info);
                            }
                        }
                        else
                        {
                            CLog.WriteLine(CLog.LogType.Execption, "GetChannelStartTimeEndTimeDic Have Data NULL");
                            break;
                        }
                    }
                }

                reader.Close();
                reader.Dispose();
                cmd.Dispose();
            }
            catch (Exception)
            {
                dic.Clear();
            }

            return dic;
        }

        /// <summary>
        /// 添加“恢复的录像文件数据”
        /// </summary>
        /// <param name="fi">录像文件信息</param>
        /// <returns>
        /// OK - 执行成功
        /// Fault - 执行失败
        /// </returns>
        public static DBErrCode AddRecoveredFile(TxStruct.DBFileInfo fi)
        {
            // Inserts one recovered-file row, with numbers in the SQL text and strings through
            // parameters. Columns not listed, such as UseSpace, ErrorNum, Open, Flag and Volume,
            // take their table defaults, so FindFile's Flag=0 filter matches the new row.
            string strSQL = "Insert into T_RecoveredFiles (SN,Driver,DirName,FileName,MAC,Status,StartTime,EndTime,Master,Slave,RecNo,CameraName) values(";
            strSQL += fi.SerialNumber.ToString();
            strSQL = strSQL + ",@Driver";
            strSQL = strSQL + ",@DirName";
            strSQL = strSQL + ",@FileName";
            strSQL = strSQL + ",@MAC";
            strSQL = strSQL + "," + Convert.ToUInt16(fi.Status).ToString();
            strSQL = strSQL + "," + fi.StartTime.ToString();
            strSQL = strSQL + "," + fi.EndTime.ToString();
            strSQL = strSQL + "," + fi.MasterTime.ToString();
            strSQL = strSQL + "," + fi.SlaveTime.ToString();
            strSQL = strSQL + "," + fi.RecNo.ToString();
            strSQL = strSQL + ",@CameraName";
            strSQL = strSQL + ")";
            return ExecuteNonQuery(strSQL,
                new SQLiteParameter("@Driver", fi.Driver ?? ""),
                new SQLiteParameter("@DirName", fi.DirName ?? ""),
                new SQLiteParameter("@FileName", fi.FileName ?? ""),
                new SQLiteParameter("@MAC", fi.mac ?? ""),
                new SQLiteParameter("@CameraName", fi.CameraName ?? ""));
        }

        /// <summary>
        /// 添加录像文件信息
        /// </summary>
        /// <param name="fi">录像文件信息</param>
        /// <returns></returns>
        public static DBErrCode AddFile(TxStruct.DBFileInfo fi)
        {
            // Inserts one T_file row, writing Status as its numeric value. ErrorNum, UseSpace,
            // Open, Flag and Volume are not listed and take their defaults, so a new row has Flag
            // 0 and no errors. A duplicate (SN, FileName) makes the insert fail, which
            // ExecuteNonQuery logs and reports as Fault.
            string strSQL = "Insert into T_file (SN,Driver,FileName,MAC,Status,StartTime,EndTime,Master,Slave,RecNo,CameraName,RedundantMac,RedundantFileNo) values(";
            strSQL += fi.SerialNumber.ToString();
            strSQL = strSQL + ",@Driver";
            strSQL = strSQL + ",@FileName";
            strSQL = strSQL + ",@MAC";
            strSQL = strSQL + "," + Convert.ToUInt16(fi.Status).ToString();
            strSQL = strSQL + "," + fi.StartTime.ToString();
            strSQL = strSQL + "," + fi.EndTime.ToString();
            strSQL = strSQL + "," + fi.MasterTime.ToString();
            strSQL = strSQL + "," + fi.SlaveTime.ToString();
            strSQL = strSQL + "," + fi.RecNo.ToString();
            strSQL = strSQL + ",@CameraName";//录像单元名称
            strSQL = strSQL + ",@RedundantMac";
            strSQL = strSQL + "," + fi.RedundantFileNo.ToString();
            strSQL = strSQL + ")";
            return ExecuteNonQuery(strSQL,
                new SQLiteParameter("@Driver", fi.Driver ?? ""),
                new SQLiteParameter("@FileName", fi.FileName ?? ""),
                new SQLiteParameter("@MAC", fi.mac ?? ""),
                new SQLiteParameter("@CameraName", fi.CameraName ?? ""),
                new SQLiteParameter("@RedundantMac", fi.RedundantMac ?? ""));
        }

        /// <summary>
        /// 执行SQL命令返回唯一一条记录集
        /// </summary>
        /// <param name="strSQL">SQL命令语句</param>
        /// <param name="fi">找到的录像文件信息</param>
        /// <returns></returns>
        private static DBErrCode SelectOneFile(string strSQL, ref TxStruct.DBFileInfo fi)
        {
            // Runs a query expected to return SN, FileName, Driver, StartTime, EndTime, MAC,
            // Master and Slave in that order, optionally followed by DirName, and fills fi from
            // the first row. No rows gives ErrNoData, and a NULL in any column is logged and gives
            // Fault. Status is set to Used whatever the row held.
            using (SQLiteCommand cmd = _Conn.CreateCommand())
            {
                cmd.CommandText = strSQL;
                using (SQLiteDataReader reader = cmd.ExecuteReader())
                {
                    if (!reader.HasRows)
                    {
                        return DBErrCode.ErrNoData;
                    }

                    if (!reader.Read())
                    {
                        return DBErrCode.Fault;
                    }

                    for (int i = 0; i < reader.FieldCount; i++)
                    {
                        if (reader.IsDBNull(i))
                        {
                            CLog.WriteLine(CLog.LogType.Execption, "FindFile Have Data NULL, commandText = {0}", strSQL);
                            return DBErrCode.Fault;
                        }
                    }

                    fi.Status = TxEnum.FileStatus.Used;
                    fi.SerialNumber = (uint)reader.GetInt64(0);
                    fi.FileName = reader.GetString(1);
                    fi.Driver = reader.GetString(2);

                    fi.StartTime = reader.GetInt32(3);
                    fi.EndTime = reader.GetInt32(4);
                    fi.mac = reader.GetString(5);
                    fi.MasterTime = reader.GetInt32(6);
                    fi.SlaveTime = reader.GetInt32(7);

                    // The T_RecoveredFiles queries add DirName as a ninth column and get the path
                    // Driver:\DirName\FileName; the else branch builds Driver:\FileName.
                    if (reader.GetOrdinal("DirName") >= 0)
                    {
                        fi.DirName = reader["DirName"].ToString();
                        fi.FullFileName = string.Format("{0}:\\{1}\\{2}", fi.Driver, fi.DirName, fi.FileName);
                    }
                    else
                    {
                        fi.FullFileName = string.Format("{0}:\\{1}", fi.Driver, fi.FileName);
                    }

                    return DBErrCode.OK;
                }

            }
        }

        /// <summary>
        /// 向前查询录像文件
        /// </summary>
        /// <param name="RecNo">通道</param>
        /// <param name="TimeIndex">开始时间</param>
        /// <param name="fi">录像文件信息</param>
        /// <returns></returns>
        private static DBErrCode FindFile_foreward(int RecNo, int TimeIndex, ref TxStruct.DBFileInfo fi)
        {
            // Finds the next recording after TimeIndex for a unit. Each table yields its file with
            // the smallest EndTime greater than TimeIndex; when both do, the one that ends earlier
            // wins, and T_file wins a tie. Example: with TimeIndex 1000, a T_file row ending at
            // 1200 and a recovered file ending at 1100, the recovered file is returned.
            TxStruct.DBFileInfo fi1 = new TxStruct.DBFileInfo();
            TxStruct.DBFileInfo fi2 = new TxStruct.DBFileInfo();
            // The Status filter accepts Full or Used, so files still marked New are not offered
            // for playback.
            bool bT_file = SelectOneFile(string.Format("select SN,FileName,Driver,StartTime,EndTime,MAC,Master,Slave from T_file where Flag=0 and RecNo={0} and EndTime>{1} and (Status={2} or Status={3}) order by EndTime ASC Limit 1",
                RecNo,
                TimeIndex,
                Convert.ToInt16(TxEnum.FileStatus.Full),
                Convert.ToInt16(TxEnum.FileStatus.Used)),
                ref fi1) == DBErrCode.OK;
            bool bT_RecoveredFiles = SelectOneFile(string.Format("select SN,FileName,Driver,StartTime,EndTime,MAC,Master,Slave,DirName from T_RecoveredFiles where Flag=0 and RecNo={0} and EndTime>{1} and (Status={2} or Status={3}) order by EndTime ASC Limit 1",
                RecNo,
                TimeIndex,
                Convert.ToInt16(TxEnum.FileStatus.Full),
                Convert.ToInt16(TxEnum.FileStatus.Used)),
                ref fi2) == DBErrCode.OK;

            if (bT_file)
            {
                if (!bT_RecoveredFiles)
                {
                    fi = fi1;
                    return DBErrCode.OK;
                }
            }
            else
            {
                if (bT_RecoveredFiles)
                {
                    fi = fi2;
                    return DBErrCode.OK;
                }
                else
                {
                    return DBErrCode.ErrNoData;
                }
            }

            // Reached only when both lookups have succeeded.
            fi = (fi1.EndTime <= fi2.EndTime) ? fi1 : fi2;
            return DBErrCode.OK;
        }

        /// <summary>
        /// 向后查询录像文件
        /// </summary>
        /// <param name="RecNo">通道</param>
        /// <param name="TimeIndex">开始时间</param>
        /// <param name="fi">录像文件信息</param>
        /// <returns></returns>
        private static DBErrCode FindFile_backward(int RecNo, int TimeIndex, ref TxStruct.DBFileInfo fi)
        {
            // Mirror of the forward search: each table yields its file with the largest StartTime
            // below TimeIndex, and the one that starts later wins, T_file on a tie. Example: with
            // TimeIndex 1000, T_file starting at 800 and a recovered file starting at 900, the
            // recovered file is returned.
            TxStruct.DBFileInfo fi1 = new TxStruct.DBFileInfo();
            TxStruct.DBFileInfo fi2 = new TxStruct.DBFileInfo();
            bool bT_file = SelectOneFile(string.Format("select SN,FileName,Driver,StartTime,EndTime,MAC,Master,Slave from T_file where Flag=0 and RecNo={0} and StartTime<{1} and (Status={2} or Status={3}) order by StartTime DESC Limit 1",
                RecNo,
                TimeIndex,
                Convert.ToInt16(TxEnum.FileStatus.Full),
                Convert.ToInt16(TxEnum.FileStatus.Used)),
                ref fi1) == DBErrCode.OK;
            bool bT_RecoveredFiles = SelectOneFile(string.Format("select SN,FileName,Driver,StartTime,EndTime,MAC,Master,Slave,DirName from T_RecoveredFiles where Flag=0 and RecNo={0} and StartTime<{1} and (Status={2} or Status={3}) order by StartTime DESC Limit 1",
                RecNo,
                TimeIndex,
                Convert.ToInt16(TxEnum.FileStatus.Full),
                Convert.ToInt16(TxEnum.FileStatus.Used)),
                ref fi2) == DBErrCode.OK;

            if (bT_file)
            {
                if (!bT_RecoveredFiles)
                {
                    fi = fi1;
                    return DBErrCode.OK;
                }
            }
            else
            {
                if (bT_RecoveredFiles)
                {
                    fi = fi2;
                    return DBErrCode.OK;
                }
                else
                {
                    return DBErrCode.ErrNoData;
                }
            }

            fi = (fi1.StartTime >= fi2.StartTime) ? fi1 : fi2;
            return DBErrCode.OK;
        }

        /// <summary>
        /// 根据开始时间查找录像文件
        /// </summary>
        /// <param name="RecNo">通道号</param>
        /// <param name="TimeIndex">开始时间</param>
        /// <param name="fi">录像文件信息</param>
        /// <returns>查找录像文件的结果 OK - 成功</returns>
        public static DBErrCode FindFile(int RecNo, int TimeIndex, bool backward, ref TxStruct.DBFileInfo fi)
        {
            // Dispatches by direction once a connection exists; with _Conn null it returns Fault
            // and leaves fi untouched.
            DBErrCode ret = DBErrCode.Fault;
            if (_Conn == null)
            {
                return ret;
            }

            if (backward)
            {
                return FindFile_backward(RecNo, TimeIndex, ref fi);
            }
            else
            {
                return FindFile_foreward(RecNo, TimeIndex, ref fi);
            }
        }

        /// <summary>
        /// 获取指定硬盘驱动器的历史录像文件名列表
        /// </summary>
        /// <param name="Driver">硬盘驱动器名称</param>
        /// <returns>历史录像文件名列表</returns>
        public static List<string> GetFileHistoryList(string Driver)
        {
            // Reads the names recorded for one drive in T_file_his; NULL names are skipped rather
            // than ending the scan.
            List<string> list = new List<string>();
            SQLiteCommand cmd = _Conn.CreateCommand();
            cmd.CommandText = "select FileName from T_file_his where Driver=@Driver";
            cmd.Parameters.Add(new SQLiteParameter("@Driver", Driver ?? ""));
            SQLiteDataReader reader = cmd.ExecuteReader();
            if (reader.HasRows)
            {
                while (reader.Read())
                {
                    if (!reader.IsDBNull(0))
                    {
                        string fileName = reader.GetString(0);
                        list.Add(fileName);
                    }
                }
            }
            reader.Close();
            reader.Dispose();
            cmd.Dispose();
            return list;
        }

        /// <summary>
        /// 将录像文件移入历史表
        /// </summary>
        /// <param name="id">硬盘标识</param>
        /// <returns>始终返回 OK</returns>
        public static DBErrCode MoveFileToHistory(string id)
        {
            DBErrCode ret = DBErrCode.OK;
            return ret;
        }

        /// <summary>
        /// 获取NIC配置信息列表
        /// </summary>
        /// <param name="dic">NIC配置信息</param>
        /// <returns>执行结果</returns>
        public static DBErrCode GetNICSettingList(ref Dictionary<Guid, TxStruct.NICSettings> dic)
        {
            // Adds one entry per T_NICSetting row to the caller's dictionary, keyed by the
            // NIC_GUID column read as a Guid. A NULL in columns 1 to 5 is logged and ends the
            // scan, and Dictionary.Add throws if the dictionary already holds that Guid. ret stays
            // OK even when there are no rows.
            DBErrCode ret = DBErrCode.OK;
            SQLiteCommand cmd = _Conn.CreateCommand();
            cmd.CommandText = "select NIC_GUID,TCPPort,DHCPTimeOut,DefaultIP,DefGateway,SubMask from T_NICSetting";
            SQLiteDataReader reader = cmd.ExecuteReader();
            TxStruct.NICSettings nic;
            if (reader.HasRows)
            {
                while (reader.Read())
                {
                    if (!reader.IsDBNull(1) &&
                        !reader.IsDBNull(2) &&
                        !reader.IsDBNull(3) &&
                        !reader.IsDBNull(4) &&
                        !reader.IsDBNull(5))
                    {
                        nic = new TxStruct.NICSettings();
                        nic.TCPListenPort = reader.GetInt32(1);
                        nic.DHCPTimeOut = reader.GetInt32(2);
                        nic.IP = reader.GetString(3);
                        nic.Gateway = reader.GetString(4);
                        nic.SubMask = reader.GetString(5);
                        dic.Add(reader.GetGuid(0), nic);
                    }
                    else
                    {
                        CLog.WriteLine(CLog.LogType.Execption, "GetNICSettingList Have Data NULL");
                        break;
                    }
                }
            }
            reader.Close();
            reader.Dispose();
            cmd.Dispose();
            return ret;
        }

        /// <summary>
        /// 添加NIC配置信息
        /// </summary>
        /// <param name="guid">网卡GUID</param>
        /// <param name="nic">NIC配置信息</param>
        /// <returns>执行结果</returns>
        public static DBErrCode AddNICSetting(Guid guid, TxStruct.NICSettings nic)
        {
            // The Guid is written into the SQL text in quotes in its default 36-character
            // hyphenated form, and the TCP port and DHCP timeout as numbers; the three address
            // strings go through parameters.
            string strSQL = "Insert into T_NICSetting (NIC_GUID,TCPPort,DHCPTimeOut,DefaultIP,DefGateway,SubMask) values(";
            strSQL = strSQL + "'" + guid.ToString() + "'";
            strSQL = strSQL + "," + nic.TCPListenPort.ToString();
            strSQL = strSQL + "," + nic.DHCPTimeOut.ToString();
            strSQL = strSQL + ",@IP";
            strSQL = strSQL + ",@Gateway";
            strSQL = strSQL + ",@SubMask";
            strSQL = strSQL + ")";
            return ExecuteNonQuery(strSQL,
                new SQLiteParameter("@IP", nic.IP ?? ""),
                new SQLiteParameter("@Gateway", nic.Gateway ?? ""),
                new SQLiteParameter("@SubMask", nic.SubMask ?? ""));
        }

        /// <summary>
        /// 向前向后查找报警时间
        /// </summary>
        /// <param name="RecNo">录像单元ID</param>
        /// <param name="type">类型</param>
        /// <param name="mode">前进或者后退</param>
        /// <param name="Time">时间控制条</param>
        /// <returns>时间</returns>
        public static int SearchAlarmTime(int RecNo, TxEnum.AlarmLogType type, TxEnum.PlaySeekMode mode, int Time)
        {
            // Returns the StartTime of the nearest alarm of one type for a unit: Farward gives the
            // first alarm after Time, Backward the last one before it. 0 means none was found.
            int ret = 0;
            string strSQL = "";
            SQLiteCommand cmd = _Conn.CreateCommand();

            switch (mode)
            {
                //向前搜索
                case TxEnum.PlaySeekMode.Farward:
                    strSQL = "select StartTime from T_AlarmLog where RecNo=" + RecNo.ToString() + " and type=" + Convert.ToInt32(type).ToString() + " and StartTime>" + Time.ToString() + " order by StartTime ASC limit 1";
                    break;
                //向后搜索
                case TxEnum.PlaySeekMode.Backward:
                    strSQL = "select StartTime from T_AlarmLog where RecNo=" + RecNo.ToString() + " and type=" + Convert.ToInt32(type).ToString() + " and StartTime<" + Time.ToString() + " order by StartTime DESC limit 1";
                    break;
            }

            cmd.CommandText = strSQL;
            SQLiteDataReader reader = cmd.ExecuteReader();

            if (reader.HasRows)
            {
                while (reader.Read())
                {
                    if (reader.IsDBNull(0))
                    {
                        ret = 0;
                    }
                    else
                    {
                        ret = reader.GetInt32(0);
                    }
                }
            }

            reader.Close();
            reader.Dispose();
            cmd.Dispose();

            return ret;
        }

        /// <summary>
        /// 取所有最小的开始时间
        /// </summary>
        /// <returns></returns>
        public static int GetFirstRecordTime()
        {
            // Reads the earliest StartTime in T_AlarmLog; an empty table gives 0.
            int ret = 0;
            string strSQL = "";
            SQLiteCommand cmd = _Conn.CreateCommand();
            strSQL = "select min(StartTime) as minStartTime from T_AlarmLog";
            cmd.CommandText = strSQL;
            SQLiteDataReader reader = cmd.ExecuteReader();

            if (reader.HasRows)
            {
                while (reader.Read())
                {
                    if (reader.IsDBNull(0))
                    {
                        ret = 0;
                    }
                    else
                    {
                        ret = reader.GetInt32(0);
                    }
                }
            }

            reader.Close();
            reader.Dispose();
            cmd.Dispose();

            return ret;
        }

        /// <summary>
        /// 获取计数
        /// </summary>
        /// <param name="RecNos"></param>
        /// <param name="BitMapping"></param>
        /// <param name="StartTime"></param>
        /// <param name="EndTime"></param>
        /// <returns></returns>
        public static int GetFilteredAlarmLogRecords(
            List<int> RecNos,
            int BitMapping,
            int StartTime,
            int EndTime)
        {
            // Counts alarms with the same filter that GetFilteredAlarmLog builds; an empty RecNos
            // returns 0 without running a query.
            int number = 0;
            if (RecNos.Count > 0)
            {
                SQLiteCommand cmd = _Conn.CreateCommand();
                cmd.CommandText = "select count(Type) as num from T_AlarmLog where ";
                // Builds an OR group of unit numbers: RecNos [1, 4, 7] gives (RecNo=1 or RecNo=4
                // or RecNo=7). Both branches for later entries append the same text.
                for (int i = 0; i < RecNos.Count; i++)
                {
                    if (i == 0)
                    {
                        cmd.CommandText = cmd.CommandText + "(RecNo=" + RecNos[i].ToString();
                    }
                    else
                    {
                        if (i < RecNos.Count - 1)
                        {
                            cmd.CommandText = cmd.CommandText + " or RecNo=" + RecNos[i].ToString();
                        }
                        else
                        {
                            cmd.CommandText = cmd.CommandText + " or RecNo=" + RecNos[i].ToString();
                        }
                    }
                }
                cmd.CommandText = cmd.CommandText + ")";

                // An empty type filter adds no Type condition, so a BitMapping with none of the
                // known bits counts alarms of every type.
                string bitFilter = GetBitMappingString(BitMapping);
                if (bitFilter != "")
                {
                    cmd.CommandText = cmd.CommandText + " and " + bitFilter;
                }
                // The whole alarm has to lie inside the window: StartTime at or after the start
                // and EndTime at or before the end.
                cmd.CommandText = cmd.CommandText + " and StartTime>=" + StartTime.ToString();
                cmd.CommandText = cmd.CommandText + " and EndTime<=" + EndTime.ToString();

                SQLiteDataReader reader = cmd.ExecuteReader();

                if (reader.HasRows)
                {
                    if (reader.Read())
                    {
                        if (!reader.IsDBNull(0))
                        {
                            number = (int)reader.GetInt32(0);
                        }
                    }
                }

                reader.Close();
                reader.Dispose();
                cmd.Dispose();
            }
            return number;
        }

        /// <summary>
        /// 根据报警类型转换配置
        /// </summary>
        /// <param name="BitMapping"></param>
        /// <returns></returns>
        private static string GetBitMappingString(int BitMapping)
        {
            // Turns a bit set of alarm types into an SQL OR group, testing the types in a fixed
            // order: Disconnect, Hdd, IODevice, Lost, Motion, Sensor, VLoss. A type counts only
            // when all of its bits are set in BitMapping, and each selected type adds Type=<its
            // value>. A mask with just the Hdd and Motion bits yields (Type=<Hdd> or
            // Type=<Motion>), and a mask with none of them yields an empty string.
            string bitFilter = "";

            int flag = Convert.ToInt32(TxEnum.AlarmLogType.Disconnect);
            if ((BitMapping & flag) == flag)
            {
                // Disconnect is tested first, while the filter is still empty, so it needs no
                // or-branch.
                if (bitFilter == "")
                {
                    bitFilter = "Type=" + (flag).ToString();
                }
            }

            flag = Convert.ToInt32(TxEnum.AlarmLogType.Hdd);
            if ((BitMapping & flag) == flag)
            {
                if (bitFilter == "")
                {
                    bitFilter = "Type=" + (flag).ToString();
                }
                else
                {
                    bitFilter = bitFilter + " or Type=" + (flag).ToString();
                }
            }

            flag = Convert.ToInt32(TxEnum.AlarmLogType.IODevice);
            if ((BitMapping & flag) == flag)
            {
                if (bitFilter == "")
                {
                    bitFilter = "Type=" + (flag).ToString();
                }
                else
                {
                    bitFilter = bitFilter + " or Type=" + (flag).ToString();
                }
            }

            flag = Convert.ToInt32(TxEnum.AlarmLogType.Lost);
            if ((BitMapping & flag) == flag)
            {
                if (bitFilter == "")
                {
                    bitFilter = "Type=" + (flag).ToString();
                }
                else
                {
                    bitFilter = bitFilter + " or Type=" + (flag).ToString();
                }
            }

            flag = Convert.ToInt32(TxEnum.AlarmLogType.Motion);
            if ((BitMapping & flag) == flag)
            {
                if (bitFilter == "")
                {
                    bitFilter = "Type=" + (flag).ToString();
                }
                else
                {
                    bitFilter = bitFilter + " or Type=" + (flag).ToString();
                }
            }

            flag = Convert.ToInt32(TxEnum.AlarmLogType.Sensor);
            if ((BitMapping & flag) == flag)
            {
                if (bitFilter == "")
                {
                    bitFilter = "Type=" + flag.ToString();
                }
                else
                {
                    bitFilter = bitFilter + " or Type=" + (flag).ToString();
                }
            }

            flag = Convert.ToInt32(TxEnum.AlarmLogType.VLoss);
            if ((BitMapping & flag) == flag)
            {
                if (bitFilter == "")
                {
                    bitFilter = "Type=" + (flag).ToString();
                }
                else
                {
                    bitFilter = bitFilter + " or Type=" + (flag).ToString();
                }
            }

            if (bitFilter != "")
            {
                // The parentheses keep the OR group from binding with the AND conditions that the
                // callers append.
                bitFilter = "(" + bitFilter + ")";
            }

            return bitFilter;
        }

        /// <summary>
        /// 取得设备报警日志
        /// </summary>
        /// <param name="RecNos">需要查询的通道</param>
        /// <param name="BitMapping"></param>
        /// <param name="StartTime"></param>
        /// <param name="EndTime"></param>
        /// <param name="SortBy"></param>
        /// <param name="SortOrder"></param>
        /// <param name="PerPage"></param>
        /// <param name="PageIndex"></param>
        /// <returns></returns>
        public static List<TxStruct.AlarmLogInfo> GetFilteredAlarmLog(
            List<int> RecNos,
            int BitMapping,
            int StartTime,
            int EndTime,
            byte SortBy,
            byte SortOrder,
            int PerPage,
            int PageIndex)
        {
            // Returns one page of alarms for the given units, types and time window, built with
            // the same RecNo group and type filter as GetFilteredAlarmLogRecords. Rows with a NULL
            // in any column are logged and skipped, so a page can hold fewer than PerPage rows.
            List<TxStruct.AlarmLogInfo> fullList = new List<TxStruct.AlarmLogInfo>();

            if (RecNos.Count > 0)
            {
                SQLiteCommand cmd = _Conn.CreateCommand();
                cmd.CommandText = "select MAC,Type,StartTime,EndTime,CameraName,RecNo from T_AlarmLog where ";
                for (int i = 0; i < RecNos.Count; i++)
                {
                    if (i == 0)
                    {
                        cmd.CommandText = cmd.CommandText + "(RecNo=" + RecNos[i];
                    }
                    else
                    {
                        if (i < RecNos.Count - 1)
                        {
                            cmd.CommandText = cmd.CommandText + " or RecNo=" + RecNos[i];
                        }
                        else
                        {
                            cmd.CommandText = cmd.CommandText + " or RecNo=" + RecNos[i];
                        }
                    }
                }
                cmd.CommandText = cmd.CommandText + ")";
                string bitFilter = GetBitMappingString(BitMapping);
                if (bitFilter != "")
                {
                    cmd.CommandText = cmd.CommandText + " and " + bitFilter;
                }
                cmd.CommandText = cmd.CommandText + " and StartTime>=" + StartTime.ToString();
                cmd.CommandText = cmd.CommandText + " and EndTime<=" + EndTime.ToString();

                // SortBy picks the column: 0 StartTime, 1 EndTime, 2 CameraName, 3 type, 4 Status.
                // SortOrder 0 means DESC and any other value ASC.
                switch (SortBy)
                {
                    case 0:
                        cmd.CommandText = cmd.CommandText + " order by StartTime";
                        break;
                    case 1:
                        cmd.CommandText = cmd.CommandText + " order by EndTime";
                        break;
                    case 2:
                        cmd.CommandText = cmd.CommandText + " order by CameraName";
                        break;
                    case 3:
                        cmd.CommandText = cmd.CommandText + " order by type";
                        break;
                    case 4:
                        cmd.CommandText = cmd.CommandText + " order by Status";
                        break;
                }

                if (SortOrder == 0)
                {
                    cmd.CommandText = cmd.CommandText + " DESC";
                }
                else
                {
                    cmd.CommandText = cmd.CommandText + " ASC";
                }

                long offset;

                // The product is computed as int and then widened: PerPage 50 and PageIndex 3 give
                // Limit 50 Offset 150, which is the fourth page counting from 0.
                offset = PageIndex * PerPage;
                cmd.CommandText = cmd.CommandText + " Limit " + PerPage.ToString() + " Offset " + offset.ToString();

                SQLiteDataReader reader = cmd.ExecuteReader();
                TxStruct.AlarmLogInfo info;
                if (reader.HasRows)
                {
                    while (reader.Read())
                    {
                        if (!reader.IsDBNull(0) &&
                            !reader.IsDBNull(1) &&
                            !reader.IsDBNull(2) &&
                            !reader.IsDBNull(3) &&
                            !reader.IsDBNull(4) &&
                            !reader.IsDBNull(5)
                            )
                        {
                            info = new TxStruct.AlarmLogInfo();
                            info.MAC = reader.GetString(0);
                            info.Type = (TxEnum.AlarmLogType)reader.GetInt32(1);
                            info.StartTime = reader.GetInt32(2);
                            info.EndTime = reader.GetInt32(3);
                            info.CameraName = reader.GetString(4);
                            info.RecNo = reader.GetInt32(5);
                            fullList.Add(info);
                        }
                        else
                        {
                            CLog.WriteLine(CLog.LogType.Execption, "GetFilteredAlarmLog Have Data NULL");
                        }
                    }
                }
                reader.Close();
                reader.Dispose();
                cmd.Dispose();
            }
            return fullList;
        }

        /// <summary>
        /// 查找报警时间
        /// </summary>
        /// <param name="RecNos">需要查询的通道</param>
        /// <param name="BitMapping">报警类型</param>
        /// <param name="StartTime">开始时间</param>
        /// <param name="EndTime">结束时间</param>
        /// <param name="SeekTime">当前定位时间</param>
        /// <param name="mode">查询方式</param>
        /// <returns>数据库查询</returns>
        public static int SearchAlarmLogTime(List<int> RecNos, TxEnum.AlarmLogType BitMapping, int StartTime, int EndTime, int SeekTime, TxEnum.PlaySeekMode mode)
        {
            // Seeks from SeekTime to the nearest alarm of one type among the given units: mode 0
            // finds the first StartTime after SeekTime, and any other mode the last one before it.
            // The result is -1 when the list is empty, nothing is found, or the time found lies
            // outside [StartTime, EndTime]; with range 100 to 500 and the next alarm at 600, -1 is
            // returned.
            int retValue = -1;

            if (RecNos.Count > 0)
            {
                SQLiteCommand cmd = _Conn.CreateCommand();
                cmd.CommandText = "select StartTime from T_AlarmLog where ";

                for (int i = 0; i < RecNos.Count; i++)
                {
                    if (i == 0)
                    {
                        cmd.CommandText = cmd.CommandText + "(RecNo=" + RecNos[i].ToString();
                    }
                    else
                    {
                        if (i < RecNos.Count - 1)
                        {
                            cmd.CommandText = cmd.CommandText + " or RecNo=" + RecNos[i].ToString();
                        }
                        else
                        {
                            cmd.CommandText = cmd.CommandText + " or RecNo=" + RecNos[i].ToString();
                        }
                    }
                }

                cmd.CommandText = cmd.CommandText + ")";
                // BitMapping is treated as a single AlarmLogType and compared with =, unlike the
                // OR group that the list queries build from a mask.
                cmd.CommandText = cmd.CommandText + " and (type=" + Convert.ToInt32(BitMapping).ToString() + ")";

                if ((byte)mode == 0)
                {
                    cmd.CommandText = cmd.CommandText + " and (StartTime>" + SeekTime.ToString() + ")";
                    cmd.CommandText = cmd.CommandText + "  order by StartTime ASC limit 1";
                }
                else
                {
                    cmd.CommandText = cmd.CommandText + " and (StartTime<" + SeekTime.ToString() + ")";
                    cmd.CommandText = cmd.CommandText + " order by StartTime DESC limit 1";
                }



                SQLiteDataReader reader = cmd.ExecuteReader();

                if (reader.HasRows)
                {
                    while (reader.Read())
                    {
                        if (reader.IsDBNull(0))
                        {
                            retValue = 0;
                        }
                        else
                        {
                            retValue = reader.GetInt32(0);
                        }
                    }
                }

                reader.Close();
                reader.Dispose();
                cmd.Dispose();

                if (retValue < StartTime || retValue > EndTime)
                {
                    retValue = -1;
                }
            }

            return retValue;
        }

        /// <summary>
        /// 添加报警日志
        /// </summary>
        /// <param name="info">报警日志信息</param>
        /// <returns></returns>
        public static DBErrCode AddAlarmLog(TxStruct.AlarmLogInfo info)
        {
            // Inserts a new alarm without an AlarmNo. MAC and CameraName go through parameters,
            // and the numbers are written into the SQL text.
            string strSQL = "Insert into T_AlarmLog (RecNo,MAC,Type,StartTime,EndTime,CameraName) values(";
            strSQL += Convert.ToInt32(info.RecNo).ToString();
            strSQL = strSQL + ",@MAC";
            strSQL = strSQL + "," + Convert.ToInt32(info.Type).ToString();
            strSQL = strSQL + "," + info.StartTime.ToString();
            strSQL = strSQL + "," + info.EndTime.ToString();
            strSQL = strSQL + ",@CameraName";
            strSQL = strSQL + ")";
            return ExecuteNonQuery(strSQL,
                new SQLiteParameter("@MAC", info.MAC ?? ""),
                new SQLiteParameter("@CameraName", info.CameraName ?? ""));
        }

        /// <summary>
        /// 更新报警日志
        /// </summary>
        /// <param name="info">报警日志信息</param>
        /// <returns></returns>
        public static DBErrCode UpdateAlarmLog(TxStruct.AlarmLogInfo info)
        {
            // Sets EndTime on the row that matches unit, type, StartTime and MAC, so those four
            // values have to equal the ones given to AddAlarmLog for the update to find the row.
            string strSQL = "Update T_AlarmLog Set ";

            strSQL = strSQL + "EndTime=" + info.EndTime.ToString();
            strSQL = strSQL + " where RecNo=" + info.RecNo.ToString() + " and ";
            strSQL = strSQL + "Type=" + Convert.ToInt32(info.Type).ToString() + " and ";
            strSQL = strSQL + "StartTime=" + info.StartTime.ToString() + " and ";
            strSQL = strSQL + "MAC=@MAC";

            return ExecuteNonQuery(strSQL, new SQLiteParameter("@MAC", info.MAC ?? ""));
        }

        /// <summary>
        /// 获取“报警时间数据表”的信息列表
        /// </summary>
        /// <param name="RecNo">通道号</param>
        /// <param name="StartTime">开始时间</param>
        /// <param name="EndTime">结束时间</param>
        /// <returns>报警日志信息列表</returns>
        public static List<TxStruct.AlarmLogInfo> GetAlarmLogInfoList(int RecNo, Int32 StartTime, Int32 EndTime)
        {
            // Lists a unit's alarms that lie wholly inside the window, oldest first. NULL columns
            // are replaced rather than skipped: an empty MAC and camera name, type None, and the
            // window's own bounds for missing times.
            List<TxStruct.AlarmLogInfo> list = new List<TxStruct.AlarmLogInfo>();

            SQLiteCommand cmd = _Conn.CreateCommand();
            cmd.CommandText = "select MAC,type,StartTime,EndTime,CameraName from T_AlarmLog where RecNo=" + RecNo.ToString() + " and StartTime>=" + StartTime.ToString() + " and EndTime<= " + EndTime + " order by StartTime ASC";

            SQLiteDataReader reader = cmd.ExecuteReader();

            if (reader.HasRows)
            {
                while (reader.Read())
                {
                    TxStruct.AlarmLogInfo info = new TxStruct.AlarmLogInfo();

                    if (!reader.IsDBNull(0))
                    {
                        info.MAC = reader.GetString(0);
                    }
                    else
                    {
                        info.MAC = "";
                    }

                    if (!reader.IsDBNull(1))
                    {
                        info.Type = (TxEnum.AlarmLogType)(reader.GetInt32(1));
                    }
                    else
                    {
                        info.Type = TxEnum.AlarmLogType.None;
                    }

                    if (!reader.IsDBNull(2))
                    {
                        info.StartTime = reader.GetInt32(2);
                    }
                    else
                    {
                        info.StartTime = StartTime;
                    }
                    if (!reader.IsDBNull(3))
                    {
                        info.EndTime = reader.GetInt32(3);
                    }
                    else
                    {
                        info.EndTime = EndTime;
                    }
                    if (!reader.IsDBNull(4))
                    {
                        info.CameraName = reader.GetString(4);
                    }
                    else
                    {
                        info.CameraName = "";
                    }

                    info.RecNo = RecNo;

                    list.Add(info);
                }
            }

            reader.Close();
            reader.Dispose();
            cmd.Dispose();

            return list;
        }

        /// <summary>
        /// 服务器启动报警日志清理
        /// </summary>
        public static void CheckAlarmRecords()
        {
            // Keeps T_AlarmLog at no more than 300000 rows by deleting the excess rows with the
            // lowest AlarmNo: 300010 rows give an excess of 10, and the 10 lowest AlarmNo rows are
            // removed. It does nothing when _Conn is null and swallows every exception.
            try
            {
                if (_Conn != null)
                {
                    CLog.WriteLine(CLog.LogType.System, "Check Alarm Records");
                    string strSQL = "";
                    long Records = 0;
                    SQLiteCommand cmd = _Conn.CreateCommand();
                    cmd.CommandText = "select count(AlarmNo) as Records from T_AlarmLog";

                    SQLiteDataReader reader = cmd.ExecuteReader();

                    if (reader.HasRows)
                    {
                        while (reader.Read())
                        {
                            if (reader.IsDBNull(0))
                            {
                                Records = 0;
                            }
                            else
                            {
                                Records = reader.GetInt64(0);
                            }
                        }
                    }

                    reader.Close();
                    reader.Dispose();
                    cmd.Dispose();

                    long Excess = Records - 300000;
                    if (Excess > 0)
                    {
                        strSQL = "Delete from T_AlarmLog where AlarmNo in (select AlarmNo from T_AlarmLog order by AlarmNo limit " + Excess.ToString() + ")";
                        ExecuteNonQuery(strSQL);
                    }
                }
            }
            catch
            {
            }
        }


        /// <summary>
        /// 添加刷卡信息的日志
        /// </summary>
        /// <param name="info"></param>
        /// <returns></returns>
        public static DBErrCode AddCardReaderInfoLog(TxStruct.CardInfoLog info)
        {
            // AccessTime is converted with ToTime_T and written as a number, the same conversion
            // GetCardReaderLogs applies to its time filter; the id is left for SQLite to assign.
            StringBuilder sb = new StringBuilder();

            sb.AppendFormat("INSERT INTO {0}", T_CardReaderInfo);
            sb.Append(" (AccessTime,DoorName,CamMac,CamType,CamCh,Uid,CardNo,CardState)");
            sb.Append(" VALUES (");
            sb.AppendFormat("{0},", libTools.BitConverterEx.ToTime_T(info.AccessTime));
            sb.Append("@DoorName,");
            sb.Append("@CamMac,");
            sb.AppendFormat("{0},", (int)info.CamType);
            sb.AppendFormat("{0},", info.CamCh);
            sb.Append("@Uid,");
            sb.Append("@CardNo,");
            sb.AppendFormat("{0})", (int)info.CardState);
            return ExecuteNonQuery(sb.ToString(),
                new SQLiteParameter("@DoorName", info.DoorName ?? ""),
                new SQLiteParameter("@CamMac", info.CamMac ?? ""),
                new SQLiteParameter("@Uid", info.Uid ?? ""),
                new SQLiteParameter("@CardNo", info.CardNo ?? ""));
        }

        /// <summary>
        /// 得到刷卡日志信息
        /// </summary>
        /// <returns></returns>
        public static TxStruct.CardReaderLogInfo GetCardReaderLogInfo()
        {
            // Returns the earliest and latest AccessTime together with every distinct door name
            // and Uid, read in three separate queries.
            TxStruct.CardReaderLogInfo info = new TxStruct.CardReaderLogInfo();
            using (SQLiteCommand cmd = _Conn.CreateCommand())
            {
                cmd.CommandText = string.Format("SELECT MIN(AccessTime),Max(AccessTime) FROM {0};", T_CardReaderInfo);
                using (SQLiteDataReader reader = cmd.ExecuteReader())
                {
                    // MIN and MAX over an empty table give one row of NULLs: the empty info is
                    // returned.
                    if (reader.HasRows && reader.Read() && !reader.IsDBNull(0))
                    {
                        // The stored time_t values are read as Int32 and cast to uint before
                        // FromTime_T converts them.
                        info.AccessTime_start = libTools.BitConverterEx.FromTime_T((uint)reader.GetInt32(0));
                        info.AccessTime_end = libTools.BitConverterEx.FromTime_T((uint)reader.GetInt32(1));
                    }
                    else
                    {
                        return info;
                    }
                }
            }
            using (SQLiteCommand cmd = _Conn.CreateCommand())
            {
                cmd.CommandText = string.Format("SELECT DISTINCT DoorName FROM {0}", T_CardReaderInfo);
                using (SQLiteDataReader reader = cmd.ExecuteReader())
                {
                    while (reader.Read())
                    {
                        // AddCardReaderInfoLog stores empty text for a null DoorName or Uid, so
                        // rows written through it give a string here.
                        info.DoorNames.Add(reader.GetString(0));
                    }
                }
            }
            using (SQLiteCommand cmd = _Conn.CreateCommand())
            {
                cmd.CommandText = string.Format("SELECT DISTINCT Uid FROM {0}", T_CardReaderInfo);
                using (SQLiteDataReader reader = cmd.ExecuteReader())
                {
                    while (reader.Read())
                    {
                        info.UIDs.Add(reader.GetString(0));
                    }
                }
            }
            return info;
        }

        /// <summary>
        /// 得到刷卡记录
        /// </summary>
        /// <param name="conditions"></param>
        /// <returns></returns>
        public static TxStruct.CardReaderLogs GetCardReaderLogs(TxStruct.CardReaderLogConditions conditions)
        {
            // Runs a filtered, sorted and paged query over the card-reader log in two steps. A
            // COUNT(*) with the shared FROM and WHERE text sizes the result, then a SELECT *
            // fetches one page. The filters are optional and joined with AND.
            TxStruct.CardReaderLogs logs = new TxStruct.CardReaderLogs();
            // 检查、修正最大行数
            conditions.CheckRowsPerPage();

            StringBuilder sbFrom = new StringBuilder();
            sbFrom.AppendFormat("FROM {0}", T_CardReaderInfo);

            List<string> listWhere = new List<string>();
            List<SQLiteParameter> parameters = new List<SQLiteParameter>();
            if (conditions.filter_AccessTime)
            {
                // The access-time filter is half-open: a log at exactly AccessTime_end is
                // excluded.
                listWhere.Add("(AccessTime >= @accessTime_start)");
                listWhere.Add("(AccessTime < @accessTime_end)");
                parameters.Add(new SQLiteParameter("@accessTime_start", libTools.BitConverterEx.ToTime_T(conditions.AccessTime_start)));
                parameters.Add(new SQLiteParameter("@accessTime_end", libTools.BitConverterEx.ToTime_T(conditions.AccessTime_end)));
            }
            if (conditions.filter_DoorNames)
            {
                List<string> doorParams = new List<string>();
                foreach (string doorName in conditions.DoorNames)
                {
                    // Each door name gets its own numbered parameter: names A and B become
                    // @doorName0 and @doorName1 in DoorName IN (@doorName0,@doorName1).
                    string paramName = "@doorName" + doorParams.Count.ToString();
                    doorParams.Add(paramName);
                    parameters.Add(new SQLiteParameter(paramName, doorName ?? ""));
                }
                listWhere.Add(string.Format("(DoorName IN ({0}))", string.Join(",", doorParams.ToArray())));
            }
            if (conditions.filter_UIDs)
            {
                List<string> uidParams = new List<string>();
                foreach (string uid in conditions.UIDs)
                {
                    string paramName = "@uid" + uidParams.Count.ToString();
                    uidParams.Add(paramName);
                    parameters.Add(new SQLiteParameter(paramName, uid ?? ""));
                }
                listWhere.Add(string.Format("(Uid IN ({0}))", string.Join(",", uidParams.ToArray())));
            }
            if(listWhere.Count > 0)
            {
                sbFrom.AppendFormat(" WHERE {0}", string.Join(" AND ", listWhere.ToArray()));
            }

            StringBuilder sbOrderby = new StringBuilder();
            if(conditions.orderBy != TxStruct.CardReaderLogConditions.Columns.None)
            {
                // The Columns enum name is used directly as the column name, so its members have
                // to match the column names of T_CardReaderInfo. A SortOrder other than Ascending
                // or Descending leaves only ORDER BY column, which sorts ascending.
                sbOrderby.AppendFormat("ORDER BY {0}", conditions.orderBy.ToString());
                switch(conditions.sortOrder)
                {
                    case SortOrder.Descending:
                        sbOrderby.Append(" DESC");
                        break;

                    case SortOrder.Ascending:
                        sbOrderby.Append(" ASC");
                        break;
                }
            }

            string strFrom = sbFrom.ToString();
            using (SQLiteCommand cmd = _Conn.CreateCommand())
            {
                cmd.CommandText = string.Format("SELECT COUNT(*) {0};", strFrom);
                if (parameters.Count > 0)
                {
                    // The parameters stay on the command when CommandText is replaced below, so
                    // the page query reuses them.
                    cmd.Parameters.AddRange(parameters.ToArray());
                }
                object o = cmd.ExecuteScalar();
                if (o == null)
                {
                    return logs;
                }
                int iCount = 0;
                if (!int.TryParse(o.ToString(), out iCount))
                {
                    return logs;
                }
                if (iCount <= 0)
                {
                    return logs;
                }
                // Integer division gives the last zero-based page: 45 rows at 20 per page give
                // lastPage 2.
                logs.lastPage = iCount / conditions.rowsPerPage;
                logs.currentPage = conditions.currentPage;

                // LIMIT takes offset then count: currentPage 2 with 20 rows per page gives LIMIT
                // 40,20, which is rows 41 to 45 of 45.
                cmd.CommandText = string.Format("SELECT * {0} {1} LIMIT {2},{3}",
                    strFrom,
                    sbOrderby.ToString(),
                    conditions.rowsPerPage * conditions.currentPage,
                    conditions.rowsPerPage);
                using (SQLiteDataReader reader = cmd.ExecuteReader())
                {
                    while (reader.Read())
                    {
                        // Each row is turned into a CardInfoLog by its constructor from the
                        // reader's current row.
                        logs.logs.Add(new TxStruct.CardInfoLog(reader));
                    }
                }
            }
            return logs;
        }

        public static void CheckCardReaderInfo()
        {
            // Keeps the newest 300000 card-log rows by id. The subquery skips the 300000 highest
            // ids and takes the next one, and that id and all lower ones are deleted. With ids 1
            // to 300005 it picks 5 and deletes ids 1 to 5; with 300000 rows or fewer the subquery
            // yields NULL and nothing is deleted.
            const int MAX_CARD_READER_INFO_SIZE = 300000;
            ExecuteNonQuery(string.Format("delete from {0} WHERE id <= (select id from {0} ORDER BY ID DESC LIMIT {1},1);", T_CardReaderInfo, MAX_CARD_READER_INFO_SIZE));
        }

        /// <summary>
        /// 从文件录像单元数据表中返录像单元信息列表
        /// </summary>
        /// <param name="type">返回记录单元类型(All, Work, NonWork)</param>
        /// <returns>录像单元信息列表</returns>
        public static List<TxStruct.RecordInfo> GetRecordList(TxEnum.MacListType type)
        {
            // Lists recording units ordered by RecNo: all of them, or only working or only idle
            // ones. A row with a NULL is logged and skipped, and TypeID is read as a byte before
            // the cast.
            List<TxStruct.RecordInfo> RecordList = new List<TxStruct.RecordInfo>();
            SQLiteCommand cmd = _Conn.CreateCommand();

            switch (type)
            {
                case TxEnum.MacListType.All:
                    cmd.CommandText = "select MAC,uid,pwd,CameraName,Work,DomainName,Port,Static,RecNo,TypeID from T_Record_m order by RecNo Asc";
                    break;
                case TxEnum.MacListType.Work:
                    cmd.CommandText = "select MAC,uid,pwd,CameraName,Work,DomainName,Port,Static,RecNo,TypeID from T_Record_m where Work=1 order by RecNo  Asc";
                    break;
                case TxEnum.MacListType.NonWork:
                    cmd.CommandText = "select MAC,uid,pwd,CameraName,Work,DomainName,Port,Static,RecNo,TypeID from T_Record_m where Work=0 order by RecNo  Asc";
                    break;
            }

            SQLiteDataReader reader = cmd.ExecuteReader();

            if (reader.HasRows)
            {
                TxStruct.RecordInfo info;
                while (reader.Read())
                {
                    info = new TxStruct.RecordInfo();

                    if (!reader.IsDBNull(0) &&
                        !reader.IsDBNull(1) &&
                        !reader.IsDBNull(2) &&
                        !reader.IsDBNull(3) &&
                        !reader.IsDBNull(4) &&
                        !reader.IsDBNull(5) &&
                        !reader.IsDBNull(6) &&
                        !reader.IsDBNull(7) &&
                        !reader.IsDBNull(8) &&
                        !reader.IsDBNull(9)
                        )
                    {
                        info.mac = reader.GetString(0);
                        info.uid = reader.GetString(1);
                        info.pwd = reader.GetString(2);
                        info.CameraName = reader.GetString(3);
                        info.IsWork = reader.GetBoolean(4);

                        // The DomainName column fills the ip field.
                        info.ip = reader.GetString(5);
                        info.Port = reader.GetInt32(6);
                        info.Static = reader.GetBoolean(7);

                        info.RecNo = reader.GetInt32(8);

                        info.TypeID = (CTxUDPDefine.TypeIDs)(reader.GetByte(9));

                        RecordList.Add(info);
                    }
                    else
                    {
                        CLog.WriteLine(CLog.LogType.Execption, "GetRecordList Have Data NULL");
                    }
                }
            }

            reader.Close();
            reader.Dispose();
            cmd.Dispose();

            return RecordList;
        }

        /// <summary>
        /// 删除录像时间数据表与文件录像单元数据表中的记录
        /// </summary>
        public static void DeleteRecord()
        {
            // Empties both unit tables completely, schedules first; the two deletes run as
            // separate statements, not in one transaction.
            string strSQL = "Delete from T_Record_d";
            ExecuteNonQuery(strSQL);
            strSQL = "Delete from T_Record_m";
            ExecuteNonQuery(strSQL);
        }

        /// <summary>
        /// 从录像时间数据表中返回按录像时间类型划分的时间范围列表 
        /// </summary>
        /// <param name="RecNo">录像单元ID</param>
        /// <param name="Type">录像时间类型</param>
        /// <param name="list">按录像时间类型划分的时间范围列表</param>
        /// <returns>
        /// OK - 执行成功
        /// ErrNoData - 无数据
        /// </returns>
        public static DBErrCode GetScheduleList(int RecNo, TxEnum.ScheduleType Type, ref List<TxStruct.ScheduleInfo> list)
        {
            // Appends one unit's windows of a given type to the caller's list, ordered by weekday
            // value and then start. ErrNoData is returned when the unit has none, and a row with a
            // NULL is logged and skipped.
            DBErrCode ret = DBErrCode.OK;
            SQLiteCommand cmd = _Conn.CreateCommand();
            cmd.CommandText = "select Weekly,StartTime,EndTime from T_Record_d where RecNo=" + RecNo.ToString() + " and Type=" + Convert.ToInt16(Type).ToString() + " order by Weekly,StartTime";
            SQLiteDataReader reader = cmd.ExecuteReader();
            TxStruct.ScheduleInfo info;
            if (reader.HasRows)
            {
                while (reader.Read())
                {
                    if (!reader.IsDBNull(0) &&
                        !reader.IsDBNull(1) &&
                        !reader.IsDBNull(2) &&
                        true)
                    {
                        info = new TxStruct.ScheduleInfo();
                        info.RecNo = RecNo;
                        info.Type = Type;
                        info.Weekly = reader.GetByte(0);
                        info.StartTime = reader.GetInt32(1);
                        info.EndTime = reader.GetInt32(2);
                        list.Add(info);
                    }
                    else
                    {
                        CLog.WriteLine(CLog.LogType.Execption, "GetScheduleList Have Data NULL");
                    }
                }
            }
            else
            {
                ret = DBErrCode.ErrNoData;
            }


            reader.Close();
            reader.Dispose();
            cmd.Dispose();
            return ret;
        }

        /// <summary>
        /// 返回按录像时间类型划分的时间范围列表 
        /// </summary>
        /// <param name="Type">录像时间类型</param>
        /// <returns>按录像时间类型划分的时间范围列表</returns>
        public static List<TxStruct.ScheduleInfo> GetScheduleList(TxEnum.ScheduleType Type)
        {
            // Returns the schedules of one type, or of all types for ScheduleType.All, ordered by
            // unit, MAC, weekday and start.
            List<TxStruct.ScheduleInfo> list = new List<TxStruct.ScheduleInfo>();

            SQLiteCommand cmd = _Conn.CreateCommand();

            if (Type == TxEnum.ScheduleType.All)
            {
                cmd.CommandText = "select Type,Weekly,StartTime,EndTime,MAC,RecNo from T_Record_d order by RecNo,MAC,Weekly,StartTime";
            }
            else
            {
                cmd.CommandText = "select Type,Weekly,StartTime,EndTime,MAC,RecNo from T_Record_d where Type=" + Convert.ToInt16(Type).ToString() + " order by RecNo,MAC,Weekly,StartTime";
            }

            SQLiteDataReader reader = cmd.ExecuteReader();
            TxStruct.ScheduleInfo info;
            if (reader.HasRows)
            {
                while (reader.Read())
                {
                    if (!reader.IsDBNull(0) &&
                        !reader.IsDBNull(1) &&
                        !reader.IsDBNull(2) &&
                        !reader.IsDBNull(3) &&
                        !reader.IsDBNull(4) &&
                        !reader.IsDBNull(5)
                        )
                    {
                        info = new TxStruct.ScheduleInfo();

                        info.Type = (TxEnum.ScheduleType)reader.GetInt32(0);
                        info.Weekly = reader.GetByte(1);
                        info.StartTime = reader.GetInt32(2);
                        info.EndTime = reader.GetInt32(3);
                        info.MAC = reader.GetString(4);
                        info.RecNo = reader.GetInt32(5);
                        // Rows with RecNo 0 or less, or with a MAC that is not exactly 12
                        // characters, are left out, so the placeholder RecNo 0 never reaches the
                        // list.
                        if (info.RecNo > 0 && info.MAC.Length == 12)
                        {
                            list.Add(info);
                        }
                    }
                    else
                    {
                        CLog.WriteLine(CLog.LogType.Execption, "GetScheduleList Have Data NULL");
                    }
                }
            }

            reader.Close();
            reader.Dispose();
            cmd.Dispose();

            return list;
        }

        /// <summary>
        /// 数据库结构转换
        /// </summary>
        /// <param name="BackupDBFile">需要转换的数据库</param>
        /// <returns></returns>
        public static DBErrCode DBTransform(string BackupDBFile)
        {
            // Imports units, schedules and files from an older database file into the open one.
            // TransformT_record_m runs first and commits the units, because the other two, called
            // with bUpgrade true, look up each row's RecNo by MAC through GetRecNoFromRecord on
            // the shared connection. A missing file gives NotExistDBFile, and the first failing
            // step stops the rest.
            DBErrCode r = DBErrCode.OK;

            //链接到指定的数据库
            SQLiteConnection connFrom = null;

            if (File.Exists(BackupDBFile))
            {
                connFrom = new SQLiteConnection("Data Source=" + BackupDBFile);
                connFrom.Open();

                r = TransformT_record_m(connFrom, _Conn);
                if (r == DBErrCode.OK)
                {
                    r = TransformT_record_d(connFrom, _Conn, true);
                }

                if (r == DBErrCode.OK)
                {
                    r = TransformT_file(connFrom, _Conn, true);
                }

            }
            else
            {
                r = DBErrCode.NotExistDBFile;
            }


            return r;
        }

        /// <summary>
        /// 录像文件数据表结构转换到新的结构上
        /// </summary>
        /// <param name="connFrom">转换的数据源</param>
        /// <param name="connTo">转换的目标数据库</param>
        /// <param name="bUpgrade">是够程序升级</param>
        /// <returns></returns>
        static DBErrCode TransformT_file(SQLiteConnection connFrom, SQLiteConnection connTo, bool bUpgrade)
        {
            // Reads every T_file row of the source into memory, then inserts them into the target
            // in one transaction, so on any error none of them remain. With bUpgrade the source
            // has no RecNo column, and each file gets the RecNo of its MAC from the target's
            // T_Record_m, or 0 when none is found. Otherwise RecNo is read from column 12.
            DBErrCode r = DBErrCode.OK;
            List<TxStruct.RecordInfo> RecordList = new List<TxStruct.RecordInfo>();
            string strSQL = "";

            List<TxStruct.DBFileInfo> fileList = new List<TxStruct.DBFileInfo>();

            SQLiteCommand cmd = connFrom.CreateCommand();
            if (bUpgrade)
            {
                cmd.CommandText = "select SN,FileName,StartTime,EndTime,MAC,Driver,Master,Slave,UseSpace,Status,ErrorNum,Open from T_file";
            }
            else
            {
                cmd.CommandText = "select SN,FileName,StartTime,EndTime,MAC,Driver,Master,Slave,UseSpace,Status,ErrorNum,Open,RecNo from T_file";
            }

            SQLiteDataReader reader = cmd.ExecuteReader();
            TxStruct.DBFileInfo info;
            if (reader.HasRows)
            {
                while (reader.Read())
                {
                    info = new TxStruct.DBFileInfo();
                    info.Status = TxEnum.FileStatus.Used;
                    // Every column is optional here: a NULL leaves the struct default, and Status
                    // stays Used when column 9 is NULL.
                    if (!reader.IsDBNull(0))
                    {
                        info.SerialNumber = (uint)reader.GetInt64(0);
                    }
                    if (!reader.IsDBNull(1))
                    {
                        info.FileName = reader.GetString(1);
                    }
                    if (!reader.IsDBNull(2))
                    {
                        info.StartTime = reader.GetInt32(2);
                    }
                    if (!reader.IsDBNull(3))
                    {
                        info.EndTime = reader.GetInt32(3);
                    }
                    if (!reader.IsDBNull(4))
                    {
                        info.mac = reader.GetString(4);
                    }
                    if (!reader.IsDBNull(5))
                    {
                        info.Driver = reader.GetString(5);
                    }
                    if (!reader.IsDBNull(6))
                    {
                        info.MasterTime = reader.GetInt32(6);
                    }
                    if (!reader.IsDBNull(7))
                    {
                        info.SlaveTime = reader.GetInt32(7);
                    }
                    if (!reader.IsDBNull(8))
                    {
                        info.UseSpace = (Int32)reader.GetInt32(8);
                    }
                    if (!reader.IsDBNull(9))
                    {
                        info.Status = (TxEnum.FileStatus)reader.GetInt16(9);
                    }
                    if (!reader.IsDBNull(10))
                    {
                        info.ErrNum = (int)reader.GetInt32(10);
                    }
                    if (!reader.IsDBNull(11))
                    {
                        info.OpenFlag = reader.GetBoolean(11);
                    }

                    if (bUpgrade)
                    {
                        // GetRecNoFromRecord reads _Conn, not connFrom, so the units already
                        // copied into the open database decide the RecNo.
                        CNVRDB.GetRecNoFromRecord(info.mac, ref info.RecNo);
                    }
                    else
                    {
                        info.RecNo = reader.GetInt32(12);
                    }

                    fileList.Add(info);
                }

            }
            reader.Close();
            reader.Dispose();
            cmd.Dispose();

            cmd = connTo.CreateCommand();

            SQLiteTransaction trans;
            trans = connTo.BeginTransaction();
            try
            {
                foreach (TxStruct.DBFileInfo fi in fileList)
                {
                    // Strings are quoted into the SQL text. Columns not listed, such as Open,
                    // UseSpace and Flag, take their defaults in the target even though Open was
                    // read from the source.
                    strSQL = "Insert into T_file (SN,Driver,FileName,MAC,Status,StartTime,EndTime,Master,Slave,RecNo,ErrorNum,Volume) values(";
                    strSQL += fi.SerialNumber.ToString();
                    strSQL = strSQL + ",'" + fi.Driver + "'";
                    strSQL = strSQL + ",'" + fi.FileName + "'";
                    strSQL = strSQL + ",'" + fi.mac + "'";
                    strSQL = strSQL + "," + Convert.ToUInt16(fi.Status).ToString();
                    strSQL = strSQL + "," + fi.StartTime.ToString();
                    strSQL = strSQL + "," + fi.EndTime.ToString();
                    strSQL = strSQL + "," + fi.MasterTime.ToString();
                    strSQL = strSQL + "," + fi.SlaveTime.ToString();
                    strSQL = strSQL + "," + fi.RecNo.ToString();
                    strSQL = strSQL + "," + fi.ErrNum.ToString();
                    strSQL = strSQL + ",'" + fi.Volume + "'";
                    strSQL = strSQL + ")";

                    cmd.CommandText = strSQL;
                    cmd.ExecuteNonQuery();
                }

                trans.Commit();
                r = DBErrCode.OK;
            }
            catch (Exception e)
            {
                CLog.WriteLine(CLog.LogType.Execption, "TransformT_file Fault! msg={0}", e.Message);
                trans.Rollback();
                r = CNVRDB.DBErrCode.Fault;
            }

            return r;
        }


        /// <summary>
        /// 录像时间数据表结构转换到新的结构上
        /// </summary>
        /// <param name="connFrom">转换的数据源</param>
        /// <param name="connTo">转换的目标数据库</param>
        /// <param name="bUpgrade">是够程序升级</param>
        /// <returns></returns>
        static DBErrCode TransformT_record_d(SQLiteConnection connFrom, SQLiteConnection connTo, bool bUpgrade)
        {
            // Copies schedule rows the same way: all are read first, then inserted in one
            // transaction. With bUpgrade each row's RecNo comes from its MAC through
            // GetRecNoFromRecord, which leaves 0 when the MAC has no unit.
            DBErrCode r = DBErrCode.OK;
            List<TxStruct.RecordInfo> RecordList = new List<TxStruct.RecordInfo>();
            List<TxStruct.ScheduleInfo> scheduleList = new List<TxStruct.ScheduleInfo>();
            string strSQL = "";

            SQLiteCommand cmd = connFrom.CreateCommand();
            if (bUpgrade)
            {
                cmd.CommandText = "select Type,Weekly,StartTime,EndTime,MAC from T_Record_d order by MAC,Weekly,StartTime";
            }
            else
            {
                cmd.CommandText = "select Type,Weekly,StartTime,EndTime,MAC,RecNo from T_Record_d order by MAC,Weekly,StartTime";
            }

            SQLiteDataReader reader = cmd.ExecuteReader();
            TxStruct.ScheduleInfo info;
            if (reader.HasRows)
            {
                while (reader.Read())
                {
                    info = new TxStruct.ScheduleInfo();
                    // Unlike the other readers here, these columns are read without NULL checks.
                    info.Type = (TxEnum.ScheduleType)reader.GetInt32(0);
                    info.Weekly = reader.GetByte(1);
                    info.StartTime = reader.GetInt32(2);
                    info.EndTime = reader.GetInt32(3);
                    info.MAC = reader.GetString(4);

                    if (bUpgrade)
                    {
                        CNVRDB.GetRecNoFromRecord(info.MAC, ref info.RecNo);
                    }
                    else
                    {
                        info.RecNo = reader.GetInt32(5);
                    }

                    scheduleList.Add(info);
                }

            }
            reader.Close();
            reader.Dispose();
            cmd.Dispose();

            cmd = connTo.CreateCommand();

            SQLiteTransaction trans;
            trans = connTo.BeginTransaction();
            try
            {
                foreach (TxStruct.ScheduleInfo fi in scheduleList)
                {
                    strSQL = "Insert into T_Record_d (MAC,Type,Weekly,StartTime,EndTime,RecNo) values(";
                    strSQL = strSQL + "'" + fi.MAC + "'";
                    strSQL = strSQL + "," + Convert.ToByte(fi.Type).ToString();
                    strSQL = strSQL + "," + Convert.ToByte(fi.Weekly).ToString();
                    strSQL = strSQL + "," + fi.StartTime.ToString();
                    strSQL = strSQL + "," + fi.EndTime.ToString();
                    strSQL = strSQL + "," + fi.RecNo.ToString();

                    strSQL = strSQL + ")";

                    cmd.CommandText = strSQL;
                    cmd.ExecuteNonQuery();
                }
                trans.Commit();
                r = DBErrCode.OK;
            }
            catch (Exception e)
            {
                CLog.WriteLine(CLog.LogType.Execption, "TransformT_record_d Fault! msg={0}", e.Message);
                trans.Rollback();
                r = DBErrCode.Fault;
            }

            return r;
        }

        /// <summary>
        /// 录像单元数据表结构转换到新的结构上
        /// </summary>
        /// <param name="connFrom">转换的数据源</param>
        /// <param name="connTo">转换的目标数据库</param>
        /// <returns></returns>
        static DBErrCode TransformT_record_m(SQLiteConnection connFrom, SQLiteConnection connTo)
        {
            // Copies recording units from the source and gives them new consecutive RecNo values
            // in Work DESC order, so working units get the lowest numbers: source rows with Work
            // 1, 0, 1 become working units 1 and 2 and idle unit 3. Rows with a NULL are skipped
            // and take no number. Address, port and static flag are not read from the source and
            // get fixed values.
            DBErrCode r = DBErrCode.OK;
            List<TxStruct.RecordInfo> RecordList = new List<TxStruct.RecordInfo>();

            SQLiteCommand cmd = connFrom.CreateCommand();
            cmd.CommandText = "select MAC,uid,pwd,CameraName,Work from T_Record_m order by Work DESC";

            SQLiteDataReader reader = cmd.ExecuteReader();
            TxStruct.RecordInfo info;
            if (reader.HasRows)
            {
                while (reader.Read())
                {
                    info = new TxStruct.RecordInfo();
                    if (!reader.IsDBNull(0) &&
                        !reader.IsDBNull(1) &&
                        !reader.IsDBNull(2) &&
                        !reader.IsDBNull(3) &&
                        !reader.IsDBNull(4)
                        )
                    {
                        info.mac = reader.GetString(0);
                        info.uid = reader.GetString(1);
                        info.pwd = reader.GetString(2);
                        info.CameraName = reader.GetString(3);
                        info.IsWork = reader.GetBoolean(4);
                        info.Port = 34000;
                        info.Static = false;
                        info.ip = "192.168.2.1";
                        // RecNo is the list position after this row is added, so the first
                        // accepted row gets 1.
                        info.RecNo = RecordList.Count + 1;
                        RecordList.Add(info);
                    }
                }

            }
            reader.Close();
            reader.Dispose();
            cmd.Dispose();


            SQLiteTransaction trans;
            trans = connTo.BeginTransaction();
            try
            {
                foreach (TxStruct.RecordInfo rec in RecordList)
                {
                    // A new command with typed parameters is built for each row; all of them run
                    // inside the one transaction begun above.
                    cmd = connTo.CreateCommand();
                    cmd.CommandText = "Insert into T_Record_m (MAC,uid,pwd,CameraName,Work,DomainName,Port,Static,RecNo) values(@MAC,@uid,@pwd,@CameraName,@IsWork,@DomainName,@Port,@Static,@RecNo)";
                    cmd.Parameters.Add("@MAC", DbType.String).Value = rec.mac;
                    cmd.Parameters.Add("@uid", DbType.String).Value = rec.uid;
                    cmd.Parameters.Add("@pwd", DbType.String).Value = rec.pwd;
                    cmd.Parameters.Add("@CameraName", DbType.String).Value = rec.CameraName;
                    cmd.Parameters.Add("@IsWork", DbType.Boolean).Value = rec.IsWork;
                    if (rec.ip == null)
                    {
                        cmd.Parameters.Add("@DomainName", DbType.String).Value = "192.168.2.1";
                    }
                    else
                    {
                        cmd.Parameters.Add("@DomainName", DbType.String).Value = rec.ip;
                    }

                    if (rec.Port <= 0)
                    {
                        cmd.Parameters.Add("@Port", DbType.Int32).Value = 34000;
                    }
                    else
                    {
                        cmd.Parameters.Add("@Port", DbType.Int32).Value = rec.Port;
                    }
                    cmd.Parameters.Add("@Static", DbType.Boolean).Value = rec.Static;
                    cmd.Parameters.Add("@RecNo", DbType.Int32).Value = rec.RecNo;

                    cmd.ExecuteNonQuery();
                }
                trans.Commit();
                r = DBErrCode.OK;
            }
            catch (Exception e)
            {
                CLog.WriteLine(CLog.LogType.Execption, "TransformT_record_m Fault! msg={0}", e.Message);
                trans.Rollback();
                r = DBErrCode.Fault;
            }

            return r;
        }

        /// <summary>
        /// 报警日志数据表结构转换到新的结构上
        /// </summary>
        /// <param name="connFrom">转换的数据源</param>
        /// <param name="connTo">转换的目标数据库</param>
        /// <returns></returns>
        static DBErrCode TransformT_AlarmLog(SQLiteConnection connFrom, SQLiteConnection connTo)
        {
            // Copies alarms in AlarmNo order and reinserts them without AlarmNo. Rows with a NULL
            // are skipped, and any insert error rolls the whole set back.
            DBErrCode r = DBErrCode.OK;
            List<TxStruct.AlarmLogInfo> fullList = new List<TxStruct.AlarmLogInfo>();

            SQLiteCommand cmd = connFrom.CreateCommand();
            cmd.CommandText = "select MAC,Type,StartTime,EndTime,CameraName,RecNo from T_AlarmLog order by AlarmNo";

            SQLiteDataReader reader = cmd.ExecuteReader();
            TxStruct.AlarmLogInfo info;
            if (reader.HasRows)
            {
                while (reader.Read())
                {
                    info = new TxStruct.AlarmLogInfo();
                    if (!reader.IsDBNull(0) &&
                        !reader.IsDBNull(1) &&
                        !reader.IsDBNull(2) &&
                        !reader.IsDBNull(3) &&
                        !reader.IsDBNull(4) &&
                        !reader.IsDBNull(5)
                        )
                    {
                        info.MAC = reader.GetString(0);
                        info.Type = (TxEnum.AlarmLogType)reader.GetInt32(1);
                        info.StartTime = reader.GetInt32(2);
                        info.EndTime = reader.GetInt32(3);
                        info.CameraName = reader.GetString(4);
                        info.RecNo = reader.GetInt32(5);
                        fullList.Add(info);
                    }
                }
            }
            reader.Close();
            reader.Dispose();
            cmd.Dispose();
            cmd = connTo.CreateCommand();

            string strSQL;
            SQLiteTransaction trans;
            trans = connTo.BeginTransaction();
            try
            {
                foreach (TxStruct.AlarmLogInfo al in fullList)
                {
                    strSQL = "Insert into T_AlarmLog (RecNo,MAC,Type,StartTime,EndTime,CameraName) values(";
                    strSQL += Convert.ToInt32(al.RecNo).ToString();
                    strSQL = strSQL + ",'" + al.MAC + "'";
                    strSQL = strSQL + "," + Convert.ToInt32(al.Type).ToString();
                    strSQL = strSQL + "," + al.StartTime.ToString();
                    strSQL = strSQL + "," + al.EndTime.ToString();
                    strSQL = strSQL + ",'" + al.CameraName + "'";
                    strSQL = strSQL + ")";

                    cmd.CommandText = strSQL;
                    cmd.ExecuteNonQuery();
                }

                trans.Commit();
                r = DBErrCode.OK;
            }
            catch (Exception e)
            {
                CLog.WriteLine(CLog.LogType.Execption, "Transform T_AlarmLog Fault! msg={0}", e.Message);
                trans.Rollback();
                r = CNVRDB.DBErrCode.Fault;
            }

            return r;
        }

        /// <summary>
        /// 数据修改
        /// </summary>
        /// <param name="strSQL">数据修改SQL命令语句</param>
        /// <returns>ErrCode 表示返回结果</returns>
        public static DBErrCode ExecuteNonQuery(string strSQL)
        {
            // Runs one statement on the shared connection. Every exception, including the one from
            // a null _Conn, is logged with the SQL and turned into Fault, so callers learn of a
            // failure only through the return value.
            DBErrCode ret = DBErrCode.OK;

            try
            {
                SQLiteCommand cmd = _Conn.CreateCommand();
                cmd.CommandText = strSQL;
                cmd.ExecuteNonQuery();
            }
            catch (Exception e)
            {
                ret = DBErrCode.Fault;
                CLog.WriteLine(CLog.LogType.Execption, "DBErrCode = {0} , Message = {1} , SQL = {2}", Enum.GetName(typeof(DBErrCode), ret), e.Message.ToString(), strSQL);
            }
            return ret;
        }

        /// <summary>
        /// 带参数的数据修改
        /// </summary>
        /// <param name="strSQL">数据修改SQL命令语句</param>
        /// <param name="parameters">SQL命令参数</param>
        /// <returns>ErrCode 表示返回结果</returns>
        private static DBErrCode ExecuteNonQuery(string strSQL, params SQLiteParameter[] parameters)
        {
            // Parameterised form, used for values that come from strings. A call with only a SQL
            // string binds to the public overload above, because C# prefers the form that needs no
            // params expansion.
            DBErrCode ret = DBErrCode.OK;

            try
            {
                SQLiteCommand cmd = _Conn.CreateCommand();
                cmd.CommandText = strSQL;
                cmd.Parameters.AddRange(parameters);
                cmd.ExecuteNonQuery();
            }
            catch (Exception e)
            {
                ret = DBErrCode.Fault;
                CLog.WriteLine(CLog.LogType.Execption, "DBErrCode = {0} , Message = {1} , SQL = {2}", Enum.GetName(typeof(DBErrCode), ret), e.Message.ToString(), strSQL);
            }
            return ret;
        }

        /// <summary>
        /// 删除数据文件
        /// </summary>
        /// <param name="FileName">数据文件名称</param>
        public static void DeleteDB(string FileName)
        {
            // The connection is closed first because the file cannot be deleted while it is held
            // open. _Conn keeps its reference to the disposed connection, so Open or Create has to
            // run before any further query.
            if (_Conn != null)
            {
                _Conn.Close();
                _Conn.Dispose();
            }
            //断开连接后才能删除数据文件
            if (File.Exists(FileName))
            {
                File.Delete(FileName);
            }
        }
    }
}
