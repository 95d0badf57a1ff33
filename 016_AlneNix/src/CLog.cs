/*
 * Collects log lines from any thread into one shared, bounded queue that a reader drains later.
 * Each WriteLine overload formats its text if needed and passes it to Enqueue. Enqueue stamps the
 * local time and the managed thread id, then drops the oldest entry once 128 are held. Read takes
 * one entry and ReadAll takes every entry and empties the queue. All three lock on the queue
 * object itself.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;

namespace AlneNix
{
    // 提供日誌紀錄
    public class CLog
    {

        // 日誌類型
        public enum LogType
        {
            Info,
            Warring,
            Error,
            System,
            Execption
        }


        // 日誌訊息
        public class LogInfo
        {
            public string msg;          // 訊息內容            
            public LogType type;        // 訊息類型                
            public int thread_id;       // Thread ID
        }




        /// <summary>
        /// Also passed to the queue as its initial capacity, so the queue need not grow until it
        /// reaches this count.
        /// </summary>
        private const int _MAX_MESSAGE = 128;       // 最大訊息數量
        private static System.Collections.Generic.Queue<LogInfo> _LogQueue = new System.Collections.Generic.Queue<LogInfo>(_MAX_MESSAGE);


        #region "access function" 


        // 訊息佇列
        public static Queue<LogInfo> LogQueue
        {
            get { return CLog._LogQueue; }
            // Assigning a new queue also changes the object that Read, ReadAll and Enqueue lock
            // on.
            set { CLog._LogQueue = value; }
        }

        #endregion





        /// <summary>
        // 寫入一行訊息
        /// </summary>
        public static void WriteLine(string msg)
        {
            Enqueue(LogType.Info, msg);
        }

        /// <summary>
        // 寫入一行訊息
        /// </summary>
        public static void WriteLine(LogType type, string msg)
        {
            Enqueue(type, msg);
        }

        /// <summary>
        // 寫入一行訊息
        /// </summary>
        public static void WriteLine(string format, params object[] args)
        {
            // string.Format throws on a malformed format or a placeholder index beyond args, and
            // nothing is queued in that case.
            Enqueue(LogType.Info, string.Format(format, args));
        }

        /// <summary>
        // 寫入一行訊息
        /// </summary>
        public static void WriteLine(LogType type, string format, params object[] args)
        {
            Enqueue(type, string.Format(format, args));
        }




        /// <summary>
        // 讀取一行訊息
        /// </summary>
        public static LogInfo Read()
        {
            // An empty queue gives null at once; the caller is not made to wait for a message.
            LogInfo log = null;
            lock (_LogQueue)
            {
                if (_LogQueue.Count > 0)
                {
                    log = _LogQueue.Dequeue();
                }
            }
            return log;
        }


        /// <summary>
        // 讀取多行訊息
        /// </summary>
        public static List<LogInfo> ReadAll()
        {
            LogInfo[] buffer = null;
            List<LogInfo> msgs = null;
            lock (_LogQueue)
            {
                // Copy and clear run under one lock, so an entry written by another thread lands
                // either in this batch or in the next one, never in both.
                buffer = _LogQueue.ToArray();
                _LogQueue.Clear();
                msgs = new List<LogInfo>(buffer);
            }
            return msgs;
        }

        /// <summary>
        // 加入訊息至佇列中
        /// </summary>
        private static void Enqueue(LogType type, string msg)
        {

            LogInfo log = new LogInfo()
            {
                thread_id = Thread.CurrentThread.ManagedThreadId,
                type = type,
            };
            // With thread 7 logging "start", the result reads "[yyyy-MM-dd HH:mm:ss][7] start",
            // with the current local time in the brackets.
            log.msg = string.Format("{0}[{1}] {2}", DateTime.Now.ToString("[yyyy-MM-dd HH:mm:ss]"), log.thread_id, msg);

            // 訊息佇列滿了，刪除最早的
            lock (_LogQueue)
            {
                // Drop-oldest rule: with 128 entries queued, the next write dequeues the earliest
                // one first, so the count stays at 128.
                if (_LogQueue.Count >= _MAX_MESSAGE)
                {
                    _LogQueue.Dequeue();
                }
                _LogQueue.Enqueue(log);
            }
        }



    }
}
