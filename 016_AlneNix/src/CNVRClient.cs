/*
 * Serves one TCP client of the recorder. Received bytes are gathered, cut into fixed-length
 * packets at a four-byte start marker, and handed to a parser. Each parser event is handled in one
 * of two ways: it is answered at once from configuration or database queries through the command
 * sender, or it is re-raised as a public event with this client as sender. For synchronized
 * playback, play actions keep one reader per display slot. On forward or backward play, a merge
 * thread interleaves the readers' queued frames, one second at a time, into batches. A playback
 * thread paces those batches out at the chosen speed. The two threads share two batch lists that
 * are swapped under a lock, and an auto-reset event that lets the merge thread run ahead only
 * while the sender keeps signalling.
 */
using System;
using System.Collections.Generic;
using System.Threading;
using System.Net.Sockets;
using System.IO;

namespace AlneNix
{
    /// <summary>
    /// Dispose() and the finalizer both go through Dispose(bool), but only the disposing path runs
    /// Cleanup. A finalizer-driven call only marks the instance as disposed.
    /// </summary>
    public class CNVRClient : IDisposable
    {
        /// <summary>
        /// MAC string this recorder reports in its MAC address reply and in redundant info replies;
        /// the constructor overwrites it with the value passed in.
        /// </summary>
        string _LocalMac = "000000000000";
        /// <summary>
        /// Socket this instance listens to and, through _cmd, replies on. Cleanup disposes it after
        /// detaching this instance's handlers.
        /// </summary>
        CTcpClient _client;
        /// <summary>
        /// Accumulates received bytes until they form whole packets; it starts at 8192 bytes and
        /// only grows, in client_OnReceive.
        /// </summary>
        byte[] _buf;
        /// <summary>
        /// Number of valid bytes at the front of _buf that no complete packet has consumed yet;
        /// ReceiveDataParser moves any leftover tail to index 0 and resets this count to the tail
        /// length.
        /// </summary>
        int _bufEndIndex;

        /// <summary>
        /// Sends every reply and frame of this client over _client; the public Cmd... wrappers and
        /// the playback threads all write through it.
        /// </summary>
        CTxTcpCommands _cmd;
        /// <summary>
        /// Decodes each complete packet and raises the events that AddParserHandlers wires to the
        /// private _parser_On... handlers.
        /// </summary>
        CTxTcpParser _parser;
        /// <summary>
        /// Current synchronized play state. Play_Sync_Open replaces it with the request object;
        /// later actions update its fields in place. The thread loops read Action on every pass, so
        /// a change of Action stops them. Most actions write its fields without a null check, so
        /// they rely on an Open having come first.
        /// </summary>
        TxStruct.SyncPlayInfo _SyncPlayInfo;
        /// <summary>
        /// Set to true by the first sync play action and never reset in this class.
        /// </summary>
        bool _IsPlayback = false;

        List<TxStruct.PlayInfo> _PlayActionList = new List<TxStruct.PlayInfo>();
        /// <summary>
        /// Readers keyed by display slot number (ShowNo); the thread procs and seeks copy its
        /// values into an array before use, so later adds and removes do not reach a running merge
        /// thread.
        /// </summary>
        Dictionary<int, CNVRClientRead> _dicSyncPlayMgr = new Dictionary<int, CNVRClientRead>();
        /// <summary>
        /// One-byte array used only as the monitor for the play action handler, so two play actions
        /// from the parser cannot run their switch cases at the same time.
        /// </summary>
        byte[] _dicSyncPlayMgrLock = new byte[1];

        /// <summary>
        /// Playback speed. Its numeric value (Convert.ToInt64) is read once per batch by the
        /// playback threads, both as the multiplier on elapsed time and as the divisor of the
        /// 1000-unit batch period.
        /// </summary>
        TxEnum.PlaySpeed _PlaySpeed = TxEnum.PlaySpeed.X1;

        /// <summary>
        /// Gives the owner the same command sender this class replies with, for answers to the
        /// events it re-raises.
        /// </summary>
        public CTxTcpCommands Cmd
        {
            get { return _cmd; }
        }

        public CTcpClient Client
        {
            get { return _client; }
        }

        /// <summary>
        /// True once any sync play action has arrived on this connection.
        /// </summary>
        public bool IsPlayback
        {
            get { return _IsPlayback; }
        }

        /// <summary>
        /// Raised from client_OnDisconnected after Cleanup, with false as its second argument.
        /// </summary>
        public event EH_Client_Closed OnClientClosed;

        /// <summary>
        /// Makes Dispose(bool) do its work once; a second Dispose call finds it set and returns.
        /// </summary>
        bool _disposed;
        
        /// <summary>
        /// Wires a new client. The command sender and parser are built around the socket, and the
        /// parser handlers are attached before the socket's receive and disconnect events are
        /// subscribed. Packets arriving after subscription therefore already find their handlers.
        /// </summary>
        public CNVRClient(CTcpClient client, string LocalMac)
        {
            _client = client;
            _LocalMac = LocalMac;
            _cmd = new CTxTcpCommands(_client);
            // Starting size only; client_OnReceive resizes it to the exact byte count needed when
            // a chunk would overflow it.
            _buf = new byte[8192];
            _bufEndIndex = 0;
            _parser = new CTxTcpParser();
            AddParserHandlers();
            client.OnReceive += new CTcpClient.EH_SckReceive(client_OnReceive);
            client.OnDisconnected += new CTcpClient.EH_SckDisconnected(client_OnDisconnected);
        }

        /// <summary>
        /// Teardown on socket loss. Threads, readers and handlers are released first, then the
        /// owner is told through OnClientClosed, then the instance is disposed.
        /// </summary>
        void client_OnDisconnected(CTcpClient sender)
        {
            Cleanup();
            if (OnClientClosed != null)
                OnClientClosed(this, false);
            this.Dispose();
        }

        /// <summary>
        /// Stops playback and releases everything this client holds. Thread flags are cleared
        /// before any Abort so the loops can end on their own. The merge event is set so a merge
        /// thread blocked in WaitOne wakes and sees the cleared flag. Readers are then disposed,
        /// parser handlers detached, the command sender released, and the socket unhooked and
        /// disposed last.
        /// </summary>
        private void Cleanup()
        {
            // Clearing the flag first makes the playback loop conditions false; Abort is only used
            // on a thread still alive afterwards.
            _PBTheardFlag = false;
            if (_PBTheard != null)
            {
                if (_PBTheard.IsAlive)
                    _PBTheard.Abort();
            }

            _MergeDataThreadFlag = false;
            // Releases a merge thread waiting in WaitOne so it can re-test _MergeDataThreadFlag.
            _MergeDataEvent.Set();
            if (_MergeDataThread != null)
            {
                if (_MergeDataThread.IsAlive)
                    _MergeDataThread.Abort();
            }
            // An exception from any reader ends the loop early and is only logged; the dictionary
            // is still cleared below because Clear sits outside the try.
            try
            {
                foreach (CNVRClientRead reader in _dicSyncPlayMgr.Values)
                {
                    if (reader != null)
                    {
                        // Each reader gets the latest action sequence number before its queue is
                        // cleared and it is disposed; this reads _SyncPlayInfo, so a missing Open
                        // makes the try fall to its catch.
                        reader.ActionSN = _SyncPlayInfo.ActionSN;
                        reader.ClearSendQueue();
                        reader.Dispose();
                    }
                }
            }
            catch (Exception ex) {
                CLog.WriteLine(CLog.LogType.Execption, "CNVRClient::Release 2 msg={0}", ex.Message);
            }
            _dicSyncPlayMgr.Clear();

            // Detaches the parser events so later packets no longer call into this instance.
            RemoveParserHandlers();
            
            if (_cmd != null)
                _cmd.Release();
            // Unsubscribing with freshly built delegates works because C# delegate removal matches
            // on target and method, not on the delegate object.
            if (_client != null)
            {
                _client.OnReceive -= new CTcpClient.EH_SckReceive(client_OnReceive);
                _client.OnDisconnected -= new CTcpClient.EH_SckDisconnected(client_OnDisconnected);
                _client.Dispose();
            }
        }

        /// <summary>
        /// Appends one received chunk after the unconsumed bytes and parses. For example, with an
        /// 8192-byte buffer holding 8000 pending bytes and a 500-byte chunk arriving, the buffer is
        /// resized to 8500 and the chunk is copied to index 8000.
        /// </summary>
        private void client_OnReceive(CTcpClient sender, byte[] buf)
        {
            int nBufSize = buf.Length;
            // Grows only when needed and only to the exact total, so the buffer size tracks the
            // largest backlog seen.
            if (_buf.Length < _bufEndIndex+nBufSize)
                Array.Resize(ref _buf, _bufEndIndex+nBufSize);
            
            Array.Copy(buf, 0, _buf, _bufEndIndex, nBufSize);
            
            _bufEndIndex += nBufSize;
            // Parsing runs on every chunk, so packets split across chunks are completed once their
            // remaining bytes arrive.
            ReceiveDataParser();
        }

        /// <summary>
        /// Cuts _buf into fixed-length packets. It looks for the first marker byte, confirms the
        /// next three bytes, and parses PACK_LEN bytes at each match. Throughout the loop len
        /// equals total minus idx, so each IndexOf search covers exactly the unread bytes. On exit
        /// the unread tail, which is shorter than one packet, is moved to the buffer front for the
        /// next chunk.
        /// </summary>
        private void ReceiveDataParser()
        {
            int idx = 0, len = _bufEndIndex, total = _bufEndIndex;
            // Fewer than PACK_LEN unread bytes cannot hold a packet, so the loop stops and the
            // bytes are kept.
            while (len >= CTxTcp.PACK_LEN)
            {
                // Searches len bytes starting at idx for the first marker byte.
                idx = Array.IndexOf(_buf, CTxTcp.TX_START[0], idx, len);

                // No marker byte anywhere in the unread bytes: they are all dropped, since no
                // packet can start inside them.
                if (idx < 0)
                {
                    _bufEndIndex = 0;
                    return;
                }
                // Bytes before the found marker byte are skipped and no longer count as unread.
                len = total - idx;
                // A marker with fewer than PACK_LEN bytes after it is a partial packet; leaving
                // the loop keeps idx on it so the tail copy preserves it.
                if (len < CTxTcp.PACK_LEN)
                    break;

                // Only the first marker byte matched; stepping one byte forward resumes the search
                // just after it, so a real marker starting at the next byte is still found.
                if (_buf[idx + 1] != CTxTcp.TX_START[1] || _buf[idx + 2] != CTxTcp.TX_START[2] || _buf[idx + 3] != CTxTcp.TX_START[3])
                {
                    idx++;
                    len--;
                }
                else
                {
                    // A whole packet begins at idx; the parser reads it in place from _buf and
                    // raises the matching event.
                    _parser.ParseResponse(_client, _buf, idx);
                    idx += CTxTcp.PACK_LEN;
                    len -= CTxTcp.PACK_LEN;
                }
            }

            // Compacts the tail. For example, with total = 2 * PACK_LEN + 5 and packets at 0 and
            // PACK_LEN, the loop ends with idx = 2 * PACK_LEN and len = 5. Those 5 bytes move to
            // index 0 and _bufEndIndex becomes 5. When total starts below PACK_LEN, idx stays 0
            // and the copy leaves the bytes where they are.
            if (len > 0)
                Array.Copy(_buf, idx, _buf, 0, len);
            _bufEndIndex = len;
        }

        /// <summary>
        /// Standard dispose entry: runs managed cleanup once and tells the garbage collector the
        /// finalizer is no longer needed.
        /// </summary>
        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// With disposing false (finalizer path) Cleanup is skipped, because the threads, readers
        /// and socket are other managed objects.
        /// </summary>
        protected void Dispose(bool disposing)
        {
            if (!_disposed)
            {
                if (disposing)
                {
                    Cleanup();
                }
                _disposed = true;
            }
        }

        /// <summary>
        /// Only marks the instance as disposed; no Cleanup runs from here.
        /// </summary>
        ~CNVRClient()
        {
            Dispose(false);
        }

        /// <summary>
        /// Detaches the handlers named below from the parser; called from Cleanup.
        /// </summary>
        private void RemoveParserHandlers()
        {
            _parser.OnLoginRequest -= _parser_OnLoginRequest;
            _parser.OnSetCameraName -= _parser_OnSetCameraName;
            _parser.OnSetSystemTime -= _parser_OnSetSystemTime;
            _parser.OnSetWorkMacList -= _parser_OnSetWorkMacList;
            _parser.OnGetWorkMacList -= _parser_OnGetWorkMacList;
            _parser.OnSetScheduleList -= _parser_OnSetScheduleList;
            _parser.OnGetScheduleList -= _parser_OnGetScheduleList;
            _parser.OnSetAlarmList -= _parser_OnSetAlarmList;
            _parser.OnGetAlarmList -= _parser_OnGetAlarmList;
            _parser.OnGetAlarmFullSpeed -= _parser_OnGetAlarmFullSpeed;
            _parser.OnSetAlarmFullSpeed -= _parser_OnSetAlarmFullSpeed;
            _parser.OnGetStorageMacList -= _parser_OnGetStorageMacList;
            _parser.OnPlayAction2 -= _parser_OnPlayAction2;
            _parser.OnPlayActionSync -= _parser_OnPlayActioSync;
            _parser.OnGetCMSSettings -= _parser_OnGetCMSSettings;
            _parser.OnSetCMSSettings -= _parser_OnSetCMSSettings;
            _parser.OnGetIsRaid5 -= _parser_OnGetIsRaid5;
            _parser.OnGetRaid5Status -= _parser_OnGetRaid5Status;
            _parser.OnBuzzerDuration -= _parser_OnBuzzerDuration;
            _parser.OnBuzzerStop -= _parser_OnBuzzerStop;
            _parser.OnGetFirstRecordTime -= _parser_OnGetFirstRecordTime;
            _parser.OnGetFilteredAlarmLog -= _parser_OnGetFilteredAlarmLog;
            _parser.OnSetShutDown -= _parser_OnSetShutDown;
            _parser.OnRaid5Control -= _parser_OnRaid5Control;
            _parser.OnSearchAlarmLogTime -= _parser_OnSearchAlarmLogTime;
            _parser.OnAudioOutFrame -= _parser_OnAudioOutFrame;
            _parser.OnSsuFrame -= _parser_OnSsuFrame;
            _parser.OnGetAlarmStatus -= _parser_OnGetAlarmStatus;
            _parser.OnGetRAIDType -= _parser_OnGetRAIDType;
            _parser.OnRedundantStart -= _parser_OnRedundantStart;
            _parser.OnRedundantStop -= _parser_OnRedundantStop;
            _parser.OnRedundantInfo_Get -= _parser_OnRedundantInfo_Get;
            _parser.OnRedundantInfo_Response -= _parser_OnRedundantInfo_Response;
            _parser.OnGetCardReaderLogInfo -= _parser_OnGetCardReaderLogInfo;
            _parser.OnGetCardReaderLogs -= _parser_OnGetCardReaderLogs;
            _parser.OnGetBlockTriggerTimes -= _parser_OnGetBlockTriggerTimes;
        }
        /// <summary>
        /// Routes each parser event to a private handler. Handlers for get-style requests read
        /// configuration or the database and reply through _cmd at once. Set-style and control
        /// requests are re-raised as public events with this client as sender, so the owner applies
        /// them and can answer through the public Cmd... methods.
        /// </summary>
        private void AddParserHandlers()
        {
            _parser.OnLoginRequest += new EH_Login(_parser_OnLoginRequest);
            _parser.OnRequest += new EH_Request(_parser_OnRequest);
            _parser.OnSetCameraName += new EH_SetCameraName(_parser_OnSetCameraName);
            _parser.OnSetSystemTime += new EH_SetSystemTime(_parser_OnSetSystemTime);
            _parser.OnSetWorkMacList += new EH_SetWorkMacList(_parser_OnSetWorkMacList);
            _parser.OnGetWorkMacList += new EH_GetWorkMacList(_parser_OnGetWorkMacList);
            _parser.OnSetScheduleList += new EH_SetScheduleList(_parser_OnSetScheduleList);
            _parser.OnGetScheduleList += new EH_GetScheduleList(_parser_OnGetScheduleList);
            _parser.OnSetAlarmList += new EH_SetAlarmList(_parser_OnSetAlarmList);
            _parser.OnGetAlarmList += new EH_GetAlarmList(_parser_OnGetAlarmList);
            _parser.OnGetAlarmFullSpeed += new EH_GetAlarmFullSpeed(_parser_OnGetAlarmFullSpeed);
            _parser.OnSetAlarmFullSpeed += new EH_SetAlarmFullSpeed(_parser_OnSetAlarmFullSpeed);
            _parser.OnGetStorageMacList += new EH_GetStorageMacList(_parser_OnGetStorageMacList);
            _parser.OnPlayAction2 += new EH_PlayAction2(_parser_OnPlayAction2);
            _parser.OnPlayActionSync += new EH_PlayActionSync(_parser_OnPlayActioSync);
            _parser.OnGetCMSSettings += new EH_GetCMSSettings(_parser_OnGetCMSSettings);
            _parser.OnSetCMSSettings += new EH_SetCMSSettings(_parser_OnSetCMSSettings);
            _parser.OnGetIsRaid5 += new EH_GetIsRaid5(_parser_OnGetIsRaid5);
            _parser.OnGetRaid5Status += new EH_GetRaid5Status(_parser_OnGetRaid5Status);
            _parser.OnBuzzerDuration += new EH_BuzzerDuration(_parser_OnBuzzerDuration);
            _parser.OnBuzzerStop += new EH_BuzzerStop(_parser_OnBuzzerStop);
            _parser.OnGetFirstRecordTime += new EH_GetFirstRecordTime(_parser_OnGetFirstRecordTime);
            _parser.OnGetFilteredAlarmLog += new EH_GetFilteredAlarmLog(_parser_OnGetFilteredAlarmLog);
            _parser.OnSetShutDown += new EH_SetShutDown(_parser_OnSetShutDown);
            _parser.OnRaid5Control += new EH_Raid5Control(_parser_OnRaid5Control);
            _parser.OnSearchAlarmLogTime += new EH_SearchAlarmLogTime(_parser_OnSearchAlarmLogTime);
            _parser.OnAudioOutFrame += new EH_AudioOutFrame(_parser_OnAudioOutFrame);
            _parser.OnSsuFrame += new EH_SsuFrame(_parser_OnSsuFrame);
            _parser.OnGetAlarmStatus += new EH_GetAlarmStatus(_parser_OnGetAlarmStatus);
            _parser.OnGetRAIDType += new EH_GetRAIDType(_parser_OnGetRAIDType);
            _parser.OnRedundantStart += new EH_RedundantStart(_parser_OnRedundantStart);
            _parser.OnRedundantStop += new EH_RedundantStop(_parser_OnRedundantStop);
            _parser.OnRedundantInfo_Get += new EH_RedundantInfo_Get(_parser_OnRedundantInfo_Get);
            _parser.OnRedundantInfo_Response += new EH_RedundantInfo_Response(_parser_OnRedundantInfo_Response);
            _parser.OnGetCardReaderLogInfo += new EH_GetCardReaderLogInfo(_parser_OnGetCardReaderLogInfo);
            _parser.OnGetCardReaderLogs += new EH_GetCardReaderLogs(_parser_OnGetCardReaderLogs);
            _parser.OnGetBlockTriggerTimes += new EH_GetBlockTriggerTimes(_parser_OnGetBlockTriggerTimes);
        }
        /// <summary>
        /// Subscriptions pass straight through to the parser's event, so this class neither stores
        /// nor raises it.
        /// </summary>
        public event EventHandler<TxStruct.CCardReaderInfo> OnTriggerCardReader
        {
            add { _parser.OnTriggerCardReader += value; }
            remove { _parser.OnTriggerCardReader -= value; }
        }

        /// <summary>
        /// Looks up trigger times for the requested block condition and sends them back together
        /// with that condition.
        /// </summary>
        private void _parser_OnGetBlockTriggerTimes(TxStruct.CBlockSearchCondition condition)
        {
            List<int> rs = CMicroBlocksDBMgr.GetBlockTriggerTimes(condition);
            this._cmd.NVR_ResponseBlockTriggerTimes(condition, rs);
        }

        /// <summary>
        /// Database query and reply happen in the calling handler, with no error handling here.
        /// </summary>
        private void _parser_OnGetCardReaderLogs(TxStruct.CardReaderLogConditions conditions)
        {
            TxStruct.CardReaderLogs logs = CNVRDB.GetCardReaderLogs(conditions);
            _cmd.NVR_ResponseCardReaderLogs(logs);
        }

        private void _parser_OnGetCardReaderLogInfo()
        {
            TxStruct.CardReaderLogInfo info = CNVRDB.GetCardReaderLogInfo();
            _cmd.NVR_ResponseCardReaderLogInfo(info);
        }

        /// <summary>
        /// Raised with the peer's MAC, IP and its date-to-file-size map when the parser reports a
        /// redundant info response.
        /// </summary>
        public event EH_Client_OnRedundantInfo_Response OnRedundantInfo_Response;
        
        private void _parser_OnRedundantInfo_Response(string redundant_mac,string redundant_ip,Dictionary<long,Dictionary<long,long>> info)
        {
            if (OnRedundantInfo_Response != null)
                OnRedundantInfo_Response(this, redundant_mac, redundant_ip, info);
        }

        /// <summary>
        /// Answers a redundant info request with, per date, the files recorded for working_mac that
        /// still exist on disk, mapped to their sizes. The key of each file is its name without
        /// extension parsed as a long, so a file whose name part is 1001 becomes key 1001. A
        /// non-numeric name makes long.Parse throw, and two files with the same number under one
        /// date make Dictionary.Add throw.
        /// </summary>
        private void _parser_OnRedundantInfo_Get(string working_mac, string working_ip)
        {
            Dictionary<long, List<TxStruct.DBFileInfo>> dicDBInfo = CNVRDB.GetRedundantFiles(working_mac);
            Dictionary<long, Dictionary<long, long>> dicRedundantInfo = new Dictionary<long, Dictionary<long, long>>();
            foreach (long date in dicDBInfo.Keys)
            {
                Dictionary<long, long> dic = new Dictionary<long, long>();
                foreach (TxStruct.DBFileInfo info in dicDBInfo[date])
                {
                    // Database rows whose file is missing on disk are left out, so sizes always
                    // come from the file actually present.
                    if (File.Exists(info.FullFileName))
                    {
                        dic.Add(long.Parse(Path.GetFileNameWithoutExtension(info.FileName)), new FileInfo(info.FullFileName).Length);
                    }
                }
                // Dates whose files are all missing are omitted rather than sent as empty entries.
                if (dic.Count > 0) {
                    dicRedundantInfo.Add(date, dic);
                }
            }
            // The reply carries the requester's MAC and IP back, plus this recorder's own MAC.
            _cmd.NVR_ResponseRedundantInfo(working_mac,working_ip,_LocalMac, dicRedundantInfo);
        }

        
        /// <summary>
        /// Replies with the RAID type only when RAID is in use; otherwise the request gets no
        /// answer.
        /// </summary>
        private void _parser_OnGetRAIDType()
        {
            if (CGlobal.IsRaid)
            {
                _cmd.NVR_ResponseRAIDType(CGlobal.RaidType);
            }
        }
        public event EH_Client_GetAlarmStatus OnClientGetAlarmStatus;
        /// <summary>
        /// Status is not built here; the owner answers through CmdResponse_Alarm_Status.
        /// </summary>
        private void _parser_OnGetAlarmStatus()
        {
            if (OnClientGetAlarmStatus != null)
                OnClientGetAlarmStatus(this);
        }
        public event EH_Client_SsuFrame OnClientSsuFrame;
        /// <summary>
        /// Hands the frame type and raw payload to the owner, which can acknowledge through
        /// CmdResponse_SsuFrame.
        /// </summary>
        private void _parser_OnSsuFrame(byte type,byte[] buf)
        {
           
            if (OnClientSsuFrame != null)
                OnClientSsuFrame(this, type , buf );
        }
        public event EH_Client_AudioOutFrame OnClientAudioOutFrame;
        /// <summary>
        /// Audio payload from the client is passed to the owner untouched.
        /// </summary>
        private void _parser_OnAudioOutFrame(byte[] buf)
        {
            if (OnClientAudioOutFrame != null)
                OnClientAudioOutFrame(this, buf);
        }
        /// <summary>
        /// Returns the single time the database search yields for the given recorders, alarm type
        /// mask, range, seek time and seek mode.
        /// </summary>
        private void _parser_OnSearchAlarmLogTime(List<int> RecNoList, TxEnum.AlarmLogType BitMapping, int StartTime, int EndTime, int SeekTime, TxEnum.PlaySeekMode mode)
        {
            int time = CNVRDB.SearchAlarmLogTime(RecNoList, BitMapping, StartTime, EndTime, SeekTime, mode);
            _cmd.NVR_ResponseAlarmTime(time);
        }
        public event EH_Client_Raid5Control OnClientRaid5Control;
        /// <summary>
        /// RAID control is done by the owner, which reports the outcome through
        /// CmdResponseRaid5Control.
        /// </summary>
        private void _parser_OnRaid5Control(TxEnum.Raid5Control ctl)
        {
            if (OnClientRaid5Control != null)
                OnClientRaid5Control(this, ctl);
        }
        public event EH_Client_SetShutDown OnSetShutDown;
        /// <summary>
        /// Shutdown is left to the owner; nothing here stops this client.
        /// </summary>
        private void _parser_OnSetShutDown()
        {
            if (OnSetShutDown != null)
                OnSetShutDown(this);
        }
        /// <summary>
        /// Returns one page of filtered alarm logs and the last valid page index. The total count
        /// comes from a separate query over the same filter. For example, 45 matching records at 20
        /// per page give ceil(2.25) = 3, so MaxPageIndex is 2; zero records give -1. A PerPage of 0
        /// makes the decimal division throw DivideByZeroException, which nothing here catches.
        /// </summary>
        private void _parser_OnGetFilteredAlarmLog(List<int> RecNoList, int BitMapping, int StartTime, int EndTime, byte SortBy, byte SortOrder, int PerPage, int PageIndex)
        {
            int alarmlog_count = CNVRDB.GetFilteredAlarmLogRecords(RecNoList, BitMapping, StartTime, EndTime);
            List<TxStruct.AlarmLogInfo> alarmlogs = CNVRDB.GetFilteredAlarmLog(RecNoList, BitMapping, StartTime, EndTime, SortBy, SortOrder, PerPage, PageIndex);
            int MaxPageIndex = (int)Math.Ceiling((decimal)alarmlog_count / (decimal)PerPage)-1;
            _cmd.NVR_ResponseFilteredAlarmLog(alarmlogs, PageIndex, MaxPageIndex);
        }
        /// <summary>
        /// Earliest recording time from the database, sent as is.
        /// </summary>
        private void _parser_OnGetFirstRecordTime()
        {
            _cmd.NVR_ResponseFirstRecordTime(CNVRDB.GetFirstRecordTime());
        }
        /// <summary>
        /// Checks the supplied name and password against the stored MD5UID and MD5PWD values by
        /// plain string equality. On success three messages go out in order: the login result, the
        /// maximum recording channel count, and the current recording file number. On failure only
        /// a negative login result is sent.
        /// </summary>
        private void _parser_OnLoginRequest(string username, string password, bool RemoteLogin)
        {
            if (CGlobal.Config.Basic.MD5UID == username && CGlobal.Config.Basic.MD5PWD == password)
            {
                CLog.WriteLine(CLog.LogType.System, "NVR Client Login Success {0}", _client.RemoteIP);
                // Gives up the processor for at least one millisecond before the first reply.
                Thread.Sleep(1);
                _cmd.PD_Login_Response(true);
                _cmd.NVR_ResponseRecCamMax(CGlobal.ConfigMachine.MAX_REC_CHANNEL);

                // Goes through the public wrapper, so a failure in this last reply is logged
                // rather than thrown back into the parser.
                CmdResponseCurrentRecordingFile(CGlobal.MaxFileNo);
            }
            else
            {
                CLog.WriteLine(CLog.LogType.System, "NVR Client Login Fail {0}", _client.RemoteIP);
                _cmd.PD_Login_Response(false);
            }
        }

        /// <summary>
        /// Answers the generic get requests; any other request code falls through the switch
        /// without a reply.
        /// </summary>
        private void _parser_OnRequest(CTxTcp.PDDesc desc)
        {
            switch (desc)
            {
                case CTxTcp.PDDesc.Get_SysTime:
                    CmdSysTimeResponse();
                    break;
                case CTxTcp.PDDesc.Get_CameraName:
                    _cmd.PD_Response_CameraName(CGlobal.Config.Basic.DeviceName);
                    break;
                case CTxTcp.PDDesc.Get_FirmwareVersion:
                    _cmd.PD_ResponseFirmwareVer(CGlobal.Config.Basic.FwVersion);
                    break;
                case CTxTcp.PDDesc.Get_MAC_address:
                    // Reports this recorder's MAC together with the device type identifier.
                    _cmd.PD_Response_MAC_address(_LocalMac, CTxUDPDefine.TypeIDs.WinNVR);
                    break;
            }
        }

        public event EH_Client_SetCameraName OnSetCameraName;
        /// <summary>
        /// Renaming is left to the owner, which can confirm through CmdResponseCameraName.
        /// </summary>
        private void _parser_OnSetCameraName(string name)
        {
            if (OnSetCameraName != null)
                OnSetCameraName(this, name);
        }

        public event EH_Client_SetSystemTime OnClientSetSystemTime;
        /// <summary>
        /// The owner applies the new time; the reply can be sent with CmdSysTimeResponse.
        /// </summary>
        private void _parser_OnSetSystemTime(TxStruct.NVRSysTime TimeInfo)
        {
            if (OnClientSetSystemTime != null)
                OnClientSetSystemTime(this, TimeInfo);
        }

        private void _parser_OnGetSystemTime()
        {
            CmdSysTimeResponse();
        }

        public event EH_Client_SetWorkMacList OnClientSetWorkMacList;

        /// <summary>
        /// The owner stores the new list and can echo it through CmdResponseWorkMacList.
        /// </summary>
        private void _parser_OnSetWorkMacList(List<TxStruct.RecordInfo> WorkMacList)
        {
            if (OnClientSetWorkMacList != null)
                OnClientSetWorkMacList(this, WorkMacList);
        }
        
        public event EH_Client_OnRedundantStart OnClientRedundantStart;
        /// <summary>
        /// Passes the peer MAC and starting file number to the owner, which drives the redundant
        /// copy.
        /// </summary>
        private void _parser_OnRedundantStart(string mac, long fileNo)
        {
            if (OnClientRedundantStart != null)
                OnClientRedundantStart(this, mac, fileNo);
        }
        public event EH_Client_OnRedundantStop OnClientRedundantStop;
        private void _parser_OnRedundantStop()
        {
            if (OnClientRedundantStop != null)
                OnClientRedundantStop(this);
        }

        /// <summary>
        /// Sends the settings of working cameras only, copied field by field into reply records. No
        /// reply goes out when no camera is working, but the log line is still written.
        /// </summary>
        private void _parser_OnGetWorkMacList()
        {
            List<TxStruct.RecordInfo> lst = new List<TxStruct.RecordInfo>();
            for (int no = 0; no < CGlobal.Config.WorkMacList.Count; no++)
            {
                CConfig.WorkMacSettings v = CGlobal.Config.WorkMacList[no];
                if (v.IsWork)
                {
                    TxStruct.RecordInfo info = new TxStruct.RecordInfo();
                    info.CameraName = v.CameraName;
                    info.ip = v.ip;
                    info.IsWork = v.IsWork;
                    info.mac = v.mac;
                    info.NetStatus = v.NetStatus;
                    info.Port = v.Port;
                    info.pwd = v.pwd;
                    info.RecNo = v.RecNo;
                    info.Static = v.Static;
                    info.TypeID = v.TypeID;
                    info.uid = v.uid;
                    lst.Add(info);
                }
            }
            if (lst.Count > 0)
                _cmd.NVR_ResponseWorkMacList(lst);
            CLog.WriteLine("Response WorkMacList To {0}", _client.RemoteIP);
            lst.Clear();
            lst = null;
        }

        public event EH_Client_SetScheduleList OnClientSetScheduleList;

        /// <summary>
        /// The owner stores the schedules and can echo them through CmdResponseScheduleList.
        /// </summary>
        private void _parser_OnSetScheduleList(List<TxStruct.ScheduleInfo> SchList)
        {
            if (OnClientSetScheduleList != null)
                OnClientSetScheduleList(this, SchList);
        }

        /// <summary>
        /// Flattens each working camera's schedules into one entry per schedule, tagged with that
        /// camera's MAC and RecNo. For example, two working cameras with three and two schedules
        /// give five entries. Unlike the work MAC list, the reply is sent even when the list is
        /// empty.
        /// </summary>
        private void _parser_OnGetScheduleList()
        {
            List<TxStruct.ScheduleInfo> lst = new List<TxStruct.ScheduleInfo>();
            for (int no = 0; no < CGlobal.Config.WorkMacList.Count; no++)
            {
                CConfig.WorkMacSettings v = CGlobal.Config.WorkMacList[no];
                if (v.IsWork)
                {
                    foreach (CConfig.ScheduleSettings cs in v.Schedules)
                    {
                        TxStruct.ScheduleInfo s = new TxStruct.ScheduleInfo();
                        s.MAC = v.mac;
                        s.RecNo = v.RecNo;
                        s.StartTime = cs.StartTime;
                        s.EndTime = cs.EndTime;
                        s.Weekly = cs.Weekly;
                        lst.Add(s);
                    }
                }
            }
            _cmd.NVR_ResponseScheduleList(lst);
            CLog.WriteLine("Response ScheduleList To {0}", _client.RemoteIP);
        }

        public event EH_Client_SetAlarmList OnClientSetAlarmList;
        
        private void _parser_OnSetAlarmList(List<TxStruct.AlarmSetting> AlarmList)
        {
            if (OnClientSetAlarmList != null)
                OnClientSetAlarmList(this, AlarmList);
        }

        /// <summary>
        /// Builds a one-entry list holding the global pre-alarm, post-alarm, keep and full-speed
        /// settings; the same values apply to every camera.
        /// </summary>
        private void _parser_OnGetAlarmList()
        {
            TxStruct.AlarmSetting s;
            s = new TxStruct.AlarmSetting();
            s.MAC = "000000000000";
            s.PreAlarm = CGlobal.Config.Basic.PreAlarm;
            s.PostAlarm = CGlobal.Config.Basic.AfterAlarm;
            s.KeepAlarm = CGlobal.Config.Basic.KeepAlarm;
            s.FullSpeed = CGlobal.Config.Basic.AlarmFullSpeed;

            List<TxStruct.AlarmSetting> lst = new List<TxStruct.AlarmSetting>();
            lst.Add(s);

            _cmd.NVR_ResponseAlarmList(lst);
            CLog.WriteLine("Response AlarmList To {0}", _client.RemoteIP);
            CLog.WriteLine("-- PreAlarm {0}", s.PreAlarm);
            CLog.WriteLine("-- PostAlarm {0}", s.PostAlarm);
            CLog.WriteLine("-- FullSpeed {0}", s.FullSpeed);
        }

        /// <summary>
        /// Replies with both the full-speed flag and the whole-course recording flag from the basic
        /// configuration.
        /// </summary>
        private void _parser_OnGetAlarmFullSpeed()
        {
            _cmd.NVR_ResponseAlarmFullSpeed(CGlobal.Config.Basic.AlarmFullSpeed, CGlobal.Config.Basic.AlarmRecordWholeCourse);
            CLog.WriteLine("Response Alarm FullSpeed = {0} To {1}", CGlobal.Config.Basic.AlarmFullSpeed, _client.RemoteIP);
            CLog.WriteLine("Response Alarm RecordWholeCourse = {0} To {1}", CGlobal.Config.Basic.AlarmRecordWholeCourse, _client.RemoteIP);
        }

        public event EH_Client_SetAlarmFullSpeed OnClientSetAlarmFullSpeed;

        /// <summary>
        /// The owner applies both flags and can confirm through CmdResponseAlarmFullSpeed.
        /// </summary>
        private void _parser_OnSetAlarmFullSpeed(bool bFullSpeed, bool bWhole)
        {
            if (OnClientSetAlarmFullSpeed != null)
                OnClientSetAlarmFullSpeed(this, bFullSpeed, bWhole);
        }

        /// <summary>
        /// Lists every configured camera that has recorded data and a 12-character MAC, with its
        /// own time range. It also tracks the earliest start and latest end over those cameras,
        /// using 0 as "not set yet". For example, ranges 1000-5000 and 800-4000 give 800-5000. With
        /// no matching camera both stay 0, and since 0 &lt;= 0 an empty list is still sent.
        /// </summary>
        private void _parser_OnGetStorageMacList()
        {
            CAdvanceTimer timer = new CAdvanceTimer();
            timer.Start();
            int StartTime = 0;
            int EndTime = 0;

            Dictionary<int, CNVRDB.ChannelStartTimeEndTime> dicTime = CNVRDB.GetChannelStartTimeEndTimeDic();
            
            List<TxStruct.StorageMacInfo> lst = new List<TxStruct.StorageMacInfo>();
            // Iterates over a snapshot list, so the loop keeps a fixed count even if the
            // configuration list changes meanwhile.
            List<CConfig.WorkMacSettings> workMacList = new List<CConfig.WorkMacSettings>(CGlobal.Config.WorkMacList);
            for (int no = 0; no < workMacList.Count; no++)
            {
                CConfig.WorkMacSettings v = workMacList[no];
                TxStruct.StorageMacInfo s = new TxStruct.StorageMacInfo();
                // Cameras without a database time range or without a 12-character MAC are skipped
                // entirely and do not affect the overall range.
                if (dicTime.ContainsKey(v.RecNo) && v.mac.Length == 12)
                {
                    s.StartTime = dicTime[v.RecNo].StartTime;
                    s.EndTime = dicTime[v.RecNo].EndTime;
                    s.MAC = v.mac;
                    s.CameraName = v.CameraName;
                    s.RecNo = v.RecNo;
                    lst.Add(s);
                    if (StartTime == 0)
                        StartTime = s.StartTime;
                    else if (s.StartTime < StartTime)
                        StartTime = s.StartTime;
                    if (EndTime == 0)
                        EndTime = s.EndTime;
                    else if (s.EndTime > EndTime)
                        EndTime = s.EndTime;
                }
            }

            // While recycling is active, the reported start is moved later by 1, 2 or 3 hours
            // depending on the span. For example, a 30-hour span gains 3 hours, a 20-hour span 2
            // hours, a 5-hour span 1 hour, and a 2-hour span none. Each shift is smaller than the
            // span that triggers it, so the start cannot pass the end.
            if (CGlobal.RecycleStartTime > 0)
            {
                int time_period = EndTime - StartTime;
                if (time_period > 24 * 3600)
                    StartTime += 3 * 3600;
                else if (time_period > 12 * 3600)
                    StartTime += 2 * 3600;
                else if (time_period > 3 * 3600)
                    StartTime += 1 * 3600;
            }

            // Guards the reply against an inverted range; a single camera whose own start is after
            // its end is the one way to get one here.
            if (StartTime <= EndTime)
            {
                _cmd.NVR_ResponseStorageMacList(StartTime, EndTime, lst);
            }
        }
        /// <summary>
        /// Sends one queued package on the socket. A non-null _SyncPlayInfo stamps the package with
        /// the latest action sequence number, so frames read under an earlier action go out tagged
        /// with the current one. Video and audio become frame messages carrying their flags and
        /// per-second ticker. A response-code package becomes a play response for its slot.
        /// Thread.Sleep(0) yields the rest of the time slice after each send.
        /// </summary>
        private void SendFrame(CNVRClientRead.Package p)
        {
            if (_SyncPlayInfo != null)
            {
                p.ActionSN = _SyncPlayInfo.ActionSN;
            }

            switch (p.type)
            {
                case CNVRClientRead.PackageType.Video:
                    _cmd.NVR_ResponseVideoFrame2(p.ShowNo, p.RecNo, p.mode, p.mac, p.Tail.IsKeyFrame, p.FrameIndex, p.Tail.UTCTime, p.buf, p.Flag, p.ActionSN, p.SecTicker, p.Reverse);
                    break;
                case CNVRClientRead.PackageType.Audio:
                    _cmd.NVR_ResponseAudioFrame2(p.ShowNo, p.RecNo, p.mode, p.mac, p.FrameIndex, p.Tail.UTCTime, p.buf, p.Flag, p.ActionSN, p.SecTicker);
                    break;
                case CNVRClientRead.PackageType.ResponseCode:
                    _cmd.NVR_PlayResponse(p.ShowNo, p.RecNo, p.ResponseCode);
                    break;
            }
            Thread.Sleep(0);
        }

        /// <summary>
        /// Applies one sync play action under _dicSyncPlayMgrLock. Open builds readers per slot.
        /// Add and Remove adjust the slot set, and ChangeShowNo renumbers slots. Forward, Export
        /// and Backward restart the merge and playback thread pair. Seek and SeekFrame answer
        /// synchronously on this thread. Pause and Stop only change Action, and Close stops the
        /// threads and disposes every reader. Speed codes update pace and the I-frame filter.
        /// </summary>
        private void _parser_OnPlayActioSync(TxStruct.SyncPlayInfo p)
        {
            _IsPlayback = true;
            int i;
            CLog.WriteLine(CLog.LogType.System, "Play Action = {0} , SN = {1}", p.Action, p.ActionSN);
            lock (_dicSyncPlayMgrLock)
            {
                switch (p.Action)
                {
                    // Setting Action to Seek also makes the loop conditions of running forward or
                    // backward threads false, so they end. SyncSeek then sends the seek result
                    // directly.
                    case CTxTcp.PlayActionCode.Play_Sync_Seek:
                        _SyncPlayInfo.Action = p.Action;
                        _SyncPlayInfo.ActionSN = p.ActionSN;
                        SyncSeek(p);
                        break;
                    case CTxTcp.PlayActionCode.Play_Sync_Forward:
                    case CTxTcp.PlayActionCode.Play_Sync_Export:
                        // Forward and Export share one path. The old thread pair is stopped before
                        // the buffers are cleared, so no stale batch survives into the new run.
                        // The merge thread is started before the playback thread so the buffers
                        // begin filling first.
                        _SyncPlayInfo.SeekTime = p.SeekTime;
                        _SyncPlayInfo.Action = p.Action;
                        _SyncPlayInfo.ActionSN = p.ActionSN;
                        _SyncPlayInfo.I_Frame_Only = p.I_Frame_Only;

                        if (_PBTheard != null && _PBTheard.IsAlive)
                        {
                            _PBTheardFlag = false;
                            _PBTheard.Abort();
                        }
                        if (_MergeDataThread != null && _MergeDataThread.IsAlive)
                        {
                            // Wakes a merge thread blocked in WaitOne before it is aborted.
                            _MergeDataEvent.Set();
                            _MergeDataThreadFlag = false;
                            _MergeDataThread.Abort();
                        }

                        _FirstBuffer.Clear();
                        _SecondBuffer.Clear();
                        _MergeDataThreadFlag = true;
                        _MergeDataThread = new Thread(new ThreadStart(Merge_Forward_Proc));
                        _MergeDataThread.Name = "Merge Data Theard : Forward";
                        _MergeDataThread.Start();

                        _PBTheardFlag = true;
                        _PBTheard = new Thread(new ThreadStart(PB_Forward_Proc));
                        _PBTheard.Name = "Playback Theard : Forward";
                        _PBTheard.Start();
                        break;
                    // Same restart as forward, but with the backward procs; the old threads are
                    // aborted without first clearing their flags, and the flags are set true again
                    // before the new threads start.
                    case CTxTcp.PlayActionCode.Play_Sync_Backward:
                        _SyncPlayInfo.SeekTime = p.SeekTime;
                        _SyncPlayInfo.Action = p.Action;
                        _SyncPlayInfo.ActionSN = p.ActionSN;
                        _SyncPlayInfo.I_Frame_Only = p.I_Frame_Only;

                        if (_PBTheard != null)
                        {
                            if (_PBTheard.IsAlive)
                                _PBTheard.Abort();
                        }
                        if (_MergeDataThread != null)
                        {
                            if (_MergeDataThread.IsAlive)
                                _MergeDataThread.Abort();
                        }
                        _FirstBuffer.Clear();
                        _SecondBuffer.Clear();
                        _MergeDataThreadFlag = true;
                        _MergeDataThread = new Thread(new ThreadStart(Merge_Backward_Proc));
                        _MergeDataThread.Name = "Merge Data Theard : Backward";
                        _MergeDataThread.Start();

                        _PBTheardFlag = true;
                        _PBTheard = new Thread(new ThreadStart(PB_Backward_Proc));
                        _PBTheard.Name = "Playback Theard : Backward";
                        _PBTheard.Start();

                        break;
                    // Only Action changes. Every thread loop tests Action, so running forward or
                    // backward threads leave their loops. A later Forward or Backward starts fresh
                    // from _SyncPlayInfo.SeekTime.
                    case CTxTcp.PlayActionCode.Play_Sync_Pause:
                    case CTxTcp.PlayActionCode.Play_Sync_Stop:
                        _SyncPlayInfo.Action = p.Action;
                        break;
                    // Each speed code maps to its enum value, and the request's I-frame-only flag
                    // is applied with it.
                    case CTxTcp.PlayActionCode.Play_Sync_Speed_1:
                        SyncChangeSpeed(TxEnum.PlaySpeed.X1, p.I_Frame_Only);
                        break;
                    case CTxTcp.PlayActionCode.Play_Sync_Speed_2:
                        SyncChangeSpeed(TxEnum.PlaySpeed.X2, p.I_Frame_Only);
                        break;
                    case CTxTcp.PlayActionCode.Play_Sync_Speed_4:
                        SyncChangeSpeed(TxEnum.PlaySpeed.X4, p.I_Frame_Only);
                        break;
                    case CTxTcp.PlayActionCode.Play_Sync_Speed_8:
                        SyncChangeSpeed(TxEnum.PlaySpeed.X8, p.I_Frame_Only);
                        break;
                    case CTxTcp.PlayActionCode.Play_Sync_Speed_16:
                        SyncChangeSpeed(TxEnum.PlaySpeed.X16, p.I_Frame_Only);
                        break;
                    case CTxTcp.PlayActionCode.Play_Sync_Speed_32:
                        SyncChangeSpeed(TxEnum.PlaySpeed.X32, p.I_Frame_Only);
                        break;
                    case CTxTcp.PlayActionCode.Play_Sync_Speed_64:
                        SyncChangeSpeed(TxEnum.PlaySpeed.X64, p.I_Frame_Only);
                        break;
                    // Records the action and its sequence number, then sends the frames found at
                    // the target directly from SyncSeekFrame.
                    case CTxTcp.PlayActionCode.Play_Sync_SeekFrame:
                        _SyncPlayInfo.ActionSN = p.ActionSN;
                        _SyncPlayInfo.Action = p.Action;
                        SyncSeekFrame(p);
                        break;
                    // Moves readers to new display slots by matching RecNo. For example, with
                    // RecNo 5 in slot 0 and RecNo 7 in slot 1, a request placing RecNo 5 in slot 1
                    // and RecNo 7 in slot 0 builds the map {0→1, 1→0}. Both readers are renamed,
                    // both old keys removed, and each is re-added under its new ShowNo. Every
                    // reader's send queue is cleared, renamed or not, and any exception is logged.
                    case CTxTcp.PlayActionCode.Play_Sync_ChangeShowNo:
                        try
                        {
                            Dictionary<int, int> dicReplaceKey = new Dictionary<int, int>();
                            foreach (TxStruct.SyncPlay play in p.PlayList)
                            {
                                foreach (CNVRClientRead reader in _dicSyncPlayMgr.Values)
                                {
                                    if (play.RecNo == reader.RecNo && play.ShowNo != reader.ShowNo)
                                    {
                                        // Adding the same old slot twice throws ArgumentException,
                                        // which ends the whole change in the catch below.
                                        dicReplaceKey.Add(reader.ShowNo, play.ShowNo);
                                        break;
                                    }
                                }
                            }
                            foreach (int nOldKey in dicReplaceKey.Keys)
                            {
                                _dicSyncPlayMgr[nOldKey].ShowNo = dicReplaceKey[nOldKey];
                            }

                            if (_dicSyncPlayMgr.Values.Count > 0)
                            {
                                CNVRClientRead[] newCNVRClientRead = new CNVRClientRead[_dicSyncPlayMgr.Values.Count];
                                // The values are copied to an array first because the dictionary
                                // is modified while the readers are re-added.
                                _dicSyncPlayMgr.Values.CopyTo(newCNVRClientRead,0);
                                foreach (int nOldKey in dicReplaceKey.Keys)
                                    _dicSyncPlayMgr.Remove(nOldKey);
                                //改變List中的Key
                                foreach (CNVRClientRead r in newCNVRClientRead)
                                {
                                    r.ClearSendQueue();

                                    if (!_dicSyncPlayMgr.ContainsKey(r.ShowNo))
                                    {
                                        _dicSyncPlayMgr.Add(r.ShowNo, r);
                                    }
                                }
                            }
                        }
                        catch (Exception ex)
                        {
                            CLog.WriteLine(CLog.LogType.Execption, "CNVRClient::_parser_OnPlayActioSync case CTxTcp.PlayActionCode.Play_Sync_ChangeShowNo: msg={0}", ex.Message);
                        }
                        break;
                    // Creates readers only for slots not already present, taking the current
                    // action and time range from _SyncPlayInfo. A running merge thread works on
                    // the reader array it copied at start, so new readers join only when Forward
                    // or Backward runs again.
                    case CTxTcp.PlayActionCode.Play_Sync_Add:
                        try
                        {
                            foreach (TxStruct.SyncPlay play in p.PlayList)
                            {
                                if (!_dicSyncPlayMgr.ContainsKey(play.ShowNo))
                                {
                                    CNVRClientRead reader = new CNVRClientRead(this);
                                    reader.PlayAction = _SyncPlayInfo.Action;
                                    reader.ShowNo = play.ShowNo;
                                    reader.RecNo = play.RecNo;
                                    reader.MAC = play.MAC;
                                    reader.StartTime = _SyncPlayInfo.StartTime;
                                    reader.EndTime = _SyncPlayInfo.EndTime;
                                    _dicSyncPlayMgr.Add(play.ShowNo, reader);
                                }
                            }
                        }
                        catch (Exception ex)
                        {
                            CLog.WriteLine(CLog.LogType.Execption, "CNVRClient::_parser_OnPlayActioSync case CTxTcp.PlayActionCode.Play_Sync_Add: msg={0}", ex.Message);
                        }
                        break;
                    // Drops the listed slots from the dictionary; a running merge thread keeps
                    // using its own copy of the reader array until it is restarted.
                    case CTxTcp.PlayActionCode.Play_Sync_Remove:
                        try
                        {
                            foreach (TxStruct.SyncPlay play in p.PlayList)
                            {
                                if (_dicSyncPlayMgr.ContainsKey(play.ShowNo))
                                {
                                    _dicSyncPlayMgr.Remove(play.ShowNo);
                                }
                            }
                        }
                        catch (Exception ex)
                        {
                            CLog.WriteLine(CLog.LogType.Execption, "CNVRClient::_parser_OnPlayActioSync case CTxTcp.PlayActionCode.Play_Sync_Remove: msg={0}", ex.Message);
                        }
                        break;
                    // An empty play list leaves everything, including _SyncPlayInfo, unchanged.
                    // Otherwise the request becomes the new play state, and each listed slot gets
                    // a fresh reader, disposing any reader already there. Slots not in the list
                    // keep their readers.
                    case CTxTcp.PlayActionCode.Play_Sync_Open:
                        
                        if (p.PlayList.Count > 0)
                        {
                            _SyncPlayInfo = p;
                            for (i = 0; i < _SyncPlayInfo.PlayList.Count; i++)
                            {
                                TxStruct.SyncPlay sp = _SyncPlayInfo.PlayList[i];
                                if (_dicSyncPlayMgr.ContainsKey(sp.ShowNo))
                                {
                                    _dicSyncPlayMgr[sp.ShowNo].Dispose();
                                    _dicSyncPlayMgr.Remove(sp.ShowNo);
                                }
                                CNVRClientRead reader = new CNVRClientRead(this);
                                reader.ActionSN = _SyncPlayInfo.ActionSN;
                                reader.PlayAction = _SyncPlayInfo.Action;
                                reader.ShowNo = sp.ShowNo;
                                reader.RecNo = sp.RecNo;
                                reader.MAC = sp.MAC;
                                reader.StartTime = _SyncPlayInfo.StartTime;
                                reader.EndTime = _SyncPlayInfo.EndTime;
                                _dicSyncPlayMgr.Add(sp.ShowNo, reader);
                            }
                        }
                        
                        break;
                    // Clears both thread flags and wakes the merge thread so both loops end on
                    // their next test. Queued batches are dropped, and every reader gets the
                    // latest sequence number, an emptied queue and is disposed. _SyncPlayInfo
                    // itself is kept.
                    case CTxTcp.PlayActionCode.Play_Sync_Close:
                        
                        _MergeDataThreadFlag = false;
                        _PBTheardFlag = false;
                        _MergeDataEvent.Set();
                        _FirstBuffer.Clear();
                        _SecondBuffer.Clear();

                        foreach (CNVRClientRead reader in _dicSyncPlayMgr.Values)
                        {
                            if (reader != null)
                            {
                                reader.ActionSN = _SyncPlayInfo.ActionSN;
                                reader.ClearSendQueue();
                                reader.Dispose();
                            }
                        }
                        _dicSyncPlayMgr.Clear();
                        break;
                }
            }
        }
        /// <summary>
        /// Batches ready to be sent, oldest first; only the playback threads take from it. Each
        /// batch is one merged list of packets covering one second of recording.
        /// </summary>
        List<List<CNVRClientRead.Package>> _FirstBuffer = new List<List<CNVRClientRead.Package>>();
        /// <summary>
        /// Batches the merge thread appends under its own lock; Swap hands them to the playback
        /// side once _FirstBuffer runs dry.
        /// </summary>
        List<List<CNVRClientRead.Package>> _SecondBuffer = new List<List<CNVRClientRead.Package>>();

        /// <summary>
        /// Exchanges the two lists only when the playback side has nothing left and the merge side
        /// has something, so no batch is ever dropped or sent twice by a swap. The merge thread
        /// adds under a lock on the same field, which keeps an add from landing in the middle of an
        /// exchange.
        /// </summary>
        private void Swap()
        {
            List<List<CNVRClientRead.Package>> sw;
            lock (_SecondBuffer)
            {
                if (_FirstBuffer.Count == 0 && _SecondBuffer.Count > 0)
                {
                    sw = _FirstBuffer;
                    _FirstBuffer = _SecondBuffer;
                    _SecondBuffer = sw;
                }
            }
        }
        
        Thread _PBTheard;
        /// <summary>
        /// Loop flag of the playback thread; Cleanup, Close and restarts clear it to end the
        /// thread.
        /// </summary>
        bool _PBTheardFlag = true;

        Thread _MergeDataThread;
        /// <summary>
        /// Loop flag of the merge thread; cleared together with a Set on _MergeDataEvent so a
        /// waiting merge thread notices.
        /// </summary>
        bool _MergeDataThreadFlag = true;
        /// <summary>
        /// Created signalled, so the first WaitOne of a new merge thread passes at once. Each Set
        /// from a playback pass releases one wait, so the merge thread builds about one new batch
        /// per pass once a batch is pending.
        /// </summary>
        AutoResetEvent _MergeDataEvent = new AutoResetEvent(true);
        
        /// <summary>
        /// Merge cursor in UTC seconds: forward merging moves it to the merged second plus 1,
        /// backward merging to the merged second minus 1, and SyncSeek resets it to the requested
        /// time.
        /// </summary>
        int _SeekTime = 0;

        /// <summary>
        /// Sends batches at playback speed. Each package goes out once elapsed timer time times the
        /// speed value reaches its SecTicker. After a batch the thread sleeps out the rest of 1000
        /// / speed timer units. For example, at speed value 4 a package with SecTicker 600 goes out
        /// when the timer reads 150 or more, and the batch is padded to 250. The integer division
        /// gives 333 at speed 3.
        /// </summary>
        private void PB_Forward_Proc()
        {
            long ticker,volcovter;
            CAdvanceTimer timer = new CAdvanceTimer();
            timer.Start();
            while (_PBTheardFlag && (_SyncPlayInfo.Action == CTxTcp.PlayActionCode.Play_Sync_Forward || _SyncPlayInfo.Action == CTxTcp.PlayActionCode.Play_Sync_Export))
            {
                if (_FirstBuffer.Count > 0)
                {
                    // Speed is read once per batch, so a speed change takes effect from the next
                    // batch.
                    volcovter = Convert.ToInt64(_PlaySpeed);
                    List<CNVRClientRead.Package> lst = _FirstBuffer[0];
                    _FirstBuffer.RemoveAt(0);
                    for (int i = 0; i < lst.Count; i++)
                    {
                        // Waits for each package's due time but gives up without sending when the
                        // flag is cleared or the action changes.
                        while (_PBTheardFlag && (_SyncPlayInfo.Action == CTxTcp.PlayActionCode.Play_Sync_Forward || _SyncPlayInfo.Action == CTxTcp.PlayActionCode.Play_Sync_Export))
                        {
                            ticker = timer.GetElapsedTime(1000) * volcovter;
                            if (lst[i].SecTicker <= ticker)
                            {
                                SendFrame(lst[i]);
                                break;
                            }
                            else
                            {
                                Thread.Sleep(1);
                            }
                        }
                    }
                    // Remaining time of the batch period; the timer restarts after the sleep so
                    // every batch starts from zero.
                    double delaytime = 1000L / volcovter - timer.GetElapsedTime(1000);
                    if (delaytime > 1)
                    {
                        Thread.Sleep((int)delaytime);
                    }
                    timer.Start();
                }
                // Signals the merge thread on every pass, idle or not, so it can build the next
                // batch.
                _MergeDataEvent.Set();
                
                // Refills from the merge side only when the send side is empty; the 1 ms sleep
                // keeps an idle loop from spinning.
                if (_FirstBuffer.Count == 0)
                {
                    Swap();
                    Thread.Sleep(1);
                }
            }
        }

        /// <summary>
        /// Builds forward batches. Setup copies the reader array and restarts each reader's forward
        /// read at the seek time. Each loop pass then drops queued batches that lie before
        /// _SeekTime, finds the smallest first-packet UTC over all readers, and takes every head
        /// batch at that second. It interleaves their packets by SecTicker, flags the result and
        /// queues it. Finally the cursor moves one second on, empty readers are refilled, and the
        /// thread waits for the sender.
        /// </summary>
        private void Merge_Forward_Proc()
        {
            _FirstBuffer.Clear();
            _SecondBuffer.Clear();
            CNVRClientRead[] readerList;
            lock (_dicSyncPlayMgr)
            {
                readerList = new CNVRClientRead[_dicSyncPlayMgr.Count];
                _dicSyncPlayMgr.Values.CopyTo(readerList,0);
            }

            foreach (CNVRClientRead r in readerList)
            {
                if (r != null)
                {
                    r.ActionSN = _SyncPlayInfo.ActionSN;
                    // The shared seek time is lowered to each reader's EndTime in turn. For
                    // example, with a seek of 5000 and readers ending at 4000 and 6000, the first
                    // reader lowers it to 4000 and the second then starts from 4000 as well.
                    if (_SyncPlayInfo.SeekTime > r.EndTime)
                    {
                        _SyncPlayInfo.SeekTime = r.EndTime;
                    }
                    r.PlayAction = _SyncPlayInfo.Action;
                    // Marks the file as not open and empties the queue, so the forward read below
                    // starts from the seek time rather than from leftovers.
                    r.IsFileOpen = false;
                    r.ClearSendQueue();
                    r.Proc_SyncPlayForward(_SyncPlayInfo.SeekTime, true,_SyncPlayInfo.I_Frame_Only);
                    // The cursor ends up at the last, possibly lowered, seek time.
                    _SeekTime = _SyncPlayInfo.SeekTime;
                }
            }

            CNVRClientRead reader;
            List<CNVRClientRead.Package> Data = new List<CNVRClientRead.Package>();
            int utc;
            List<List<CNVRClientRead.Package>> buf;
            CNVRClientRead.Package p;
            while (_MergeDataThreadFlag && (_SyncPlayInfo.Action == CTxTcp.PlayActionCode.Play_Sync_Forward || _SyncPlayInfo.Action == CTxTcp.PlayActionCode.Play_Sync_Export))
            {
                Data = new List<CNVRClientRead.Package>();
                
                // A utc of 0 means no reader has offered a second yet; if it stays 0, no batch is
                // taken this pass.
                utc = 0;
                for (int idx = 0; idx < readerList.Length; idx++)
                {
                    reader = readerList[idx];
                    if (reader != null)
                    {
                        while (true)
                        {
                            if (reader.SendBufferList.Count > 0)
                            {
                                if (reader.SendBufferList[0].Count > 0)
                                {
                                    //時間小於搜尋時間不送出
                                    if (reader.SendBufferList[0][0].Tail.UTCTime < _SeekTime && 
                                        reader.SendBufferList[0][0].Tail.UTCTime != reader.EndTime)
                                    {
                                        reader.SendBufferList.RemoveAt(0);
                                        continue;
                                    }

                                    if (utc == 0)
                                    {
                                        utc = reader.SendBufferList[0][0].Tail.UTCTime;
                                    }
                                    else if (reader.SendBufferList[0][0].Tail.UTCTime < utc)
                                    {
                                        utc = reader.SendBufferList[0][0].Tail.UTCTime;
                                    }
                                    break;
                                }
                                else
                                {
                                    // Empty batches are discarded and the next one examined.
                                    reader.SendBufferList.RemoveAt(0);
                                }
                            }
                            else
                            {
                                break;
                            }
                        }
                    }
                }
                
                // Takes the head batch of every reader whose first packet falls in the chosen
                // second; readers ahead of it keep their batches for a later pass.
                buf = new List<List<CNVRClientRead.Package>>();
                for (int idx = 0; idx < readerList.Length; idx++)
                {
                    reader = readerList[idx];
                    if (reader != null)
                    {
                        if (reader.SendBufferList.Count > 0)
                        {
                            if (reader.SendBufferList[0].Count > 0)
                            {
                                if (reader.SendBufferList[0][0].Tail.UTCTime == utc)
                                {
                                    buf.Add(reader.SendBufferList[0]);
                                    reader.SendBufferList.RemoveAt(0);
                                }
                            }
                        }
                    }
                }
                // Merges the chosen batches in 51 steps of 20 ticker units from 0 to 1000. At each
                // step every batch gives up at most its head packet, and only if that packet's
                // SecTicker is at or below the step. For example, camera A at 0 and 40 and camera
                // B at 10 come out as A0 at step 0, B10 at step 20 and A40 at step 40.
                for (int i = 0; i <= 1000; i+=20)
                {
                    for (int b = 0; b < buf.Count; b++)
                    {
                        if (buf[b].Count > 0)
                        {
                            p = buf[b][0];
                            if (buf[b][0].SecTicker <= i)
                            {

                                // Packages flagged as out of range, for play or export, are kept
                                // regardless of the I-frame-only filter.
                                if ((p.Flag & CNVRClientRead.PackageFlag.OutOfRange) == CNVRClientRead.PackageFlag.OutOfRange ||
                                    (p.Flag & CNVRClientRead.PackageFlag.AviExportOutOfRange) == CNVRClientRead.PackageFlag.AviExportOutOfRange)
                                {
                                    Data.Add(p);
                                }
                                else if (_SyncPlayInfo.I_Frame_Only)
                                {
                                    // With I-frame-only set, only video key frames pass; audio and
                                    // other video frames are consumed without being queued.
                                    if (p.Tail.IsKeyFrame==1 && p.type ==CNVRClientRead.PackageType.Video )
                                        Data.Add(p);
                                }
                                else
                                {
                                    Data.Add(p);
                                }
                                buf[b].RemoveAt(0);
                            }
                        }
                    }
                }
                buf.Clear();

                // Marks the batch boundaries for the sender. A lone package gets SendOneFrame.
                // Otherwise the first gets SendStartFrame and the last SendEndFrame, and the last
                // also gets Ack. For example, a three-package batch goes out as Start, plain, End
                // plus Ack.
                if (Data.Count > 0)
                {
                    if (Data.Count == 1)
                    {
                        Data[0].Flag |= CNVRClientRead.PackageFlag.SendOneFrame;
                    }
                    else
                    {
                        Data[0].Flag |= CNVRClientRead.PackageFlag.SendStartFrame;
                        Data[Data.Count - 1].Flag |= CNVRClientRead.PackageFlag.SendEndFrame;
                    }
                    Data[Data.Count - 1].Flag |= CNVRClientRead.PackageFlag.Ack;
                    lock (_SecondBuffer)
                    {
                        _SecondBuffer.Add(Data);
                    }
                }
                // Moves the cursor one second past the merged one; with no data this pass utc is 0
                // and the cursor becomes 1.
                _SeekTime = utc + 1;
                for (int i = 0; i < readerList.Length; i++)
                {
                    reader = readerList[i];
                    if (reader != null)
                    {
                        // A reader whose queue has run dry appends its buffered data. It then
                        // reads forward from the first-packet time of its newest batch, or from
                        // the cursor when nothing was appended.
                        if (reader.SendBufferList.Count == 0)
                        {
                            reader.AppendSendBuffer();
                            int t = _SeekTime;
                            if (reader.SendBufferList.Count > 0)
                            {
                                t = reader.SendBufferList[reader.SendBufferList.Count - 1][0].Tail.UTCTime;
                            }
                            
                            reader.Proc_SyncPlayForward(t, false, _SyncPlayInfo.I_Frame_Only);
                        }
                    }
                }
                // Waits only while a merged batch is pending, so the playback thread's Set paces
                // merging. With nothing pending it sleeps 1 ms and tries again.
                if (_SecondBuffer.Count > 0)
                {
                    _MergeDataEvent.WaitOne();
                }
                else
                {
                    Thread.Sleep(1); // nothing to merge (play has reached its end): no busy loop
                }
            }
        }

        /// <summary>
        /// Backward counterpart of PB_Forward_Proc with the same per-package timing and batch
        /// padding; its loop only runs while Action is Play_Sync_Backward.
        /// </summary>
        private void PB_Backward_Proc()
        {
            long ticker,volcovter;
            CAdvanceTimer timer = new CAdvanceTimer();
            timer.Start();

            while (_PBTheardFlag && _SyncPlayInfo.Action == CTxTcp.PlayActionCode.Play_Sync_Backward)
            {
                if (_FirstBuffer.Count > 0)
                {
                    // Speed is read once per batch, so a speed change applies from the next batch.
                    volcovter = Convert.ToInt64(_PlaySpeed);
                    List<CNVRClientRead.Package> lst = _FirstBuffer[0];
                    _FirstBuffer.RemoveAt(0);
                    for (int i = 0; i < lst.Count; i++)
                    {
                        while (_PBTheardFlag && _SyncPlayInfo.Action == CTxTcp.PlayActionCode.Play_Sync_Backward)
                        {
                            ticker = timer.GetElapsedTime(1000) * volcovter;
                            if (lst[i].SecTicker <= ticker)
                            {
                                SendFrame(lst[i]);
                                break;
                            }
                            else
                            {
                                Thread.Sleep(1);
                            }
                        }
                    }

                    double delaytime = 1000L / volcovter - timer.GetElapsedTime(1000);
                    if (delaytime > 1)
                    {
                        Thread.Sleep((int)delaytime);
                    }
                    timer.Start();
                }
               
                // Lets the merge thread build the next backward batch.
                _MergeDataEvent.Set();
                
                if (_FirstBuffer.Count == 0)
                {
                    Swap();
                    Thread.Sleep(1);
                }
            }
        }

        /// <summary>
        /// Builds backward batches the same way as the forward merge, with these differences.
        /// Readers restart only when their play action differs from the current one. Batches after
        /// the requested seek time are skipped, but their response-code packages are sent at once.
        /// The largest UTC over the readers is chosen, and the cursor steps back one second.
        /// </summary>
        private void Merge_Backward_Proc()
        {
            _FirstBuffer.Clear();
            _SecondBuffer.Clear();
            CNVRClientRead[] readerList;
            lock (_dicSyncPlayMgr)
            {
                readerList = new CNVRClientRead[_dicSyncPlayMgr.Count];
                _dicSyncPlayMgr.Values.CopyTo(readerList, 0);
            }
            foreach (CNVRClientRead r in readerList)
            {
                if (r != null)
                {
                    r.ActionSN = _SyncPlayInfo.ActionSN;
                    // A reader already in the current action keeps its queue and read position
                    // instead of being restarted.
                    if (r.PlayAction != _SyncPlayInfo.Action)
                    {
                        r.PlayAction = _SyncPlayInfo.Action;
                        r.ClearSendQueue();
                        r.Proc_SyncPlayBackward(_SyncPlayInfo.SeekTime,true,_SyncPlayInfo.I_Frame_Only);
                    }
                }
            }
            CNVRClientRead reader;
            List<CNVRClientRead.Package> Data = new List<CNVRClientRead.Package>();
            int utc,j;
            
            List<List<CNVRClientRead.Package>> buf;

            CNVRClientRead.Package p;
            while (_MergeDataThreadFlag && _SyncPlayInfo.Action == CTxTcp.PlayActionCode.Play_Sync_Backward)
            {
                Data = new List<CNVRClientRead.Package>();
                utc = 0;
                foreach (CNVRClientRead CNVRClientRead in readerList)
                {
                    if (CNVRClientRead != null)
                    {
                        while (true)
                        {
                            if (CNVRClientRead.SendBufferList.Count > 0)
                            {
                                if (CNVRClientRead.SendBufferList[0].Count > 0)
                                {
                                    //時間大於搜尋時間不送出
                                    if (CNVRClientRead.SendBufferList[0][0].Tail.UTCTime > _SyncPlayInfo.SeekTime &&
                                        CNVRClientRead.SendBufferList[0][0].Tail.UTCTime != CNVRClientRead.StartTime)
                                    {
                                        try
                                        {
                                            // Response codes inside a skipped batch are sent at
                                            // once on this thread rather than through the buffers,
                                            // so the client still receives them.
                                            for (j = 0; j < CNVRClientRead.SendBufferList[0].Count; j++)
                                            {
                                                if (CNVRClientRead.SendBufferList[0][j].type == CNVRClientRead.PackageType.ResponseCode)
                                                {
                                                    SendFrame(CNVRClientRead.SendBufferList[0][j]);
                                                }
                                            }
                                            CNVRClientRead.SendBufferList.RemoveAt(0);
                                        }
                                        catch
                                        {
                                        }

                                        continue;
                                    }

                                    if (utc == 0)
                                    {
                                        utc = CNVRClientRead.SendBufferList[0][0].Tail.UTCTime;
                                    }
                                    else if (CNVRClientRead.SendBufferList[0][0].Tail.UTCTime > utc)
                                    {
                                        utc = CNVRClientRead.SendBufferList[0][0].Tail.UTCTime;
                                    }
                                    break;
                                }
                                else
                                {
                                    CNVRClientRead.SendBufferList.RemoveAt(0);
                                }
                            }
                            else
                            {
                                break;
                            }
                        }
                    }
                }
                
                buf = new List<List<CNVRClientRead.Package>>();
                foreach (CNVRClientRead r in readerList)
                {
                    if (r != null)
                    {
                        if (r.SendBufferList.Count > 0)
                        {
                            if (r.SendBufferList[0].Count > 0)
                            {
                                if (r.SendBufferList[0][0].Tail.UTCTime == utc)
                                {
                                    buf.Add(r.SendBufferList[0]);
                                    try
                                    {
                                        r.SendBufferList.RemoveAt(0);
                                    }
                                    catch
                                    {
                                    }
                                }
                            }
                        }
                    }
                }

                for (int i = 0; i <= 1000; i+=20)
                {
                    for (int b = 0; b < buf.Count; b++)
                    {
                        if (buf[b].Count > 0)
                        {
                            if (buf[b][0].SecTicker <= i)
                            {
                                p = buf[b][0];
                                // With a single reader every package is kept and marked Reverse.
                                // With more readers only video key frames and response codes pass,
                                // so a response code still goes out in order after the key frames
                                // before it.
                                if (readerList.Length == 1)
                                {
                                    p.Reverse = true;
                                    Data.Add(p);
                                }
                                else
                                {
                                    // A response code (the end of the range) goes out in turn, after the frames before it.
                                    if (p.Tail.IsKeyFrame == 1 && p.type == CNVRClientRead.PackageType.Video || p.type == CNVRClientRead.PackageType.ResponseCode)
                                    {
                                        Data.Add(p);
                                    }
                                }
                                buf[b].RemoveAt(0);
                            }
                        }
                        // Yields after each batch is examined within a step.
                        Thread.Sleep(0);
                    }
                }
                buf.Clear();

                // Same boundary flags as the forward merge: SendOneFrame for a lone package,
                // otherwise SendStartFrame and SendEndFrame, with Ack on the last.
                if (Data.Count > 0)
                {
                    if (Data.Count == 1)
                    {
                        Data[0].Flag |= CNVRClientRead.PackageFlag.SendOneFrame;
                    }
                    else
                    {
                        Data[0].Flag |= CNVRClientRead.PackageFlag.SendStartFrame;
                        Data[Data.Count - 1].Flag |= CNVRClientRead.PackageFlag.SendEndFrame;
                    }
                    Data[Data.Count - 1].Flag |= CNVRClientRead.PackageFlag.Ack;
                    lock (_SecondBuffer)
                    {
                        _SecondBuffer.Add(Data);
                    }
                }

                // Steps the cursor back one second only when a second was found; with no data the
                // cursor stays where it was.
                if (utc > 0)
                {
                    _SeekTime = utc - 1;
                }
                for (int i = 0; i < readerList.Length; i++)
                {
                    reader = readerList[i];
                    // An empty reader appends buffered data and reads further back from the
                    // first-packet time of its newest batch, or from the cursor.
                    if (reader != null && reader.SendBufferList.Count == 0)
                    {
                        reader.AppendSendBuffer();
                        int t = _SeekTime;
                        if (reader.SendBufferList.Count > 0)
                        {
                            t = reader.SendBufferList[reader.SendBufferList.Count - 1][0].Tail.UTCTime;
                        }

                        reader.Proc_SyncPlayBackward(t, false, _SyncPlayInfo.I_Frame_Only);
                        
                    }
                }
                if (_SecondBuffer.Count > 0)
                {
                    _MergeDataEvent.WaitOne();
                }
                else
                {
                    Thread.Sleep(1); // nothing to merge (play has reached its end): no busy loop
                }
            }
            

        }

        /// <summary>
        /// Seeks every reader to a frame and sends, on the calling thread, the first queued batch
        /// of each reader that found data, all joined into one flagged run. The rest of each
        /// reader's queue is left in place. If no reader yields anything, a Seek_NoData response
        /// with slot and recorder 0 is sent instead. No Seek_OK follows a successful frame seek.
        /// Exceptions are logged.
        /// </summary>
        private void SyncSeekFrame(TxStruct.SyncPlayInfo info) 
        {
            try
            {
                List<CNVRClientRead.Package> Data = new List<CNVRClientRead.Package>();

                CNVRClientRead[] newCNVRClientRead;
                lock (_dicSyncPlayMgr) 
                {

                    newCNVRClientRead = new CNVRClientRead[_dicSyncPlayMgr.Count];
                    _dicSyncPlayMgr.Values.CopyTo(newCNVRClientRead, 0);

                }
                foreach (CNVRClientRead r in newCNVRClientRead)
                {
                    if (r != null)
                    {
                        r.ActionSN = info.ActionSN;
                        r.PlayAction = info.Action;
                        r.Proc_SyncPlaySeekFrame(info.SeekTime, info.type, info.SeekMode, info.StartTime);
                        if (r.SendBufferList.Count > 0)
                        {
                            List<CNVRClientRead.Package> lst = r.SendBufferList[0];
                            foreach (CNVRClientRead.Package p in lst)
                            {
                                Data.Add(p);
                            }
                            r.SendBufferList.RemoveAt(0);
                        }
                    }
                }
                // Flags the joined run as one frame, or as start and end; unlike merged batches it
                // carries no Ack.
                if (Data.Count > 0)
                {
                    if (Data.Count == 1)
                    {
                        Data[0].Flag |= CNVRClientRead.PackageFlag.SendOneFrame;
                    }
                    else
                    {
                        Data[0].Flag |= CNVRClientRead.PackageFlag.SendStartFrame;
                        Data[Data.Count - 1].Flag |= CNVRClientRead.PackageFlag.SendEndFrame;
                    }
                    for (int i = 0; i < Data.Count; i++)
                    {
                        SendFrame(Data[i]);
                    }
                    Data.Clear();
                }
                else
                {
                    _cmd.NVR_PlayResponse(0, 0, TxEnum.PlayResponseCode.Seek_NoData);
                }
            }
            catch (Exception ex)
            {
                CLog.WriteLine(CLog.LogType.Execption, "CNVRListerner::SyncSeekFrame {0}", ex.Message);
            } 
        }

        /// <summary>
        /// Sets the speed used by the playback threads from their next batch on. It also sets the
        /// I-frame filter, which the forward merge applies per package, and passes the speed to
        /// every reader.
        /// </summary>
        private void SyncChangeSpeed(TxEnum.PlaySpeed speed, bool IFrameOnly)
        {
            _PlaySpeed = speed;
            _SyncPlayInfo.I_Frame_Only = IFrameOnly;
            foreach (CNVRClientRead r in _dicSyncPlayMgr.Values)
            {
                if (r != null)
                {
                    r.Speed = speed;
                }
            }
        }

        /// <summary>
        /// Seeks every reader and sends one batch per reader from the earliest second that reaches
        /// the seek time, judged by each batch's last package. For example, with a seek of 1000,
        /// reader A holds batches ending at 990 and 1002 and reader B one ending at 1005. A's 990
        /// batch is dropped, 1002 is the minimum, and only A's batch is sent. Seek_OK follows; with
        /// no data Seek_NoData is sent.
        /// </summary>
        private void SyncSeek(TxStruct.SyncPlayInfo info)
        {
            try
            {
                List<CNVRClientRead.Package> Data = new List<CNVRClientRead.Package>();

                CNVRClientRead[] newCNVRClientRead;
                lock (_dicSyncPlayMgr)
                {
                    newCNVRClientRead = new CNVRClientRead[_dicSyncPlayMgr.Count];
                    _dicSyncPlayMgr.Values.CopyTo(newCNVRClientRead, 0);
                }
                // Also resets the merge cursor, so a later forward run without a fresh seek starts
                // from here.
                _SeekTime = info.SeekTime;
                foreach (CNVRClientRead r in newCNVRClientRead)
                {
                    if (r != null)
                    {
                        r.ActionSN = info.ActionSN;
                        r.PlayAction = info.Action;
                        r.Proc_SyncPlaySeek(info.SeekTime, info.type, info.SeekMode);
                    }
                }
                int utc = 0;
                foreach (CNVRClientRead r in newCNVRClientRead)
                {
                    if (r != null)
                    {
                        while (true)
                        {
                            if (r.SendBufferList.Count > 0)
                            {
                                if (r.SendBufferList[0].Count > 0)
                                {
                                    int index = r.SendBufferList[0].Count - 1;
                                    // Tests the batch's last package, so a batch that begins
                                    // before the seek time but reaches it is kept.
                                    if (r.SendBufferList[0][index].Tail.UTCTime < _SeekTime)
                                    {
                                        r.SendBufferList.RemoveAt(0);
                                        continue;
                                    }
                                    else
                                    {
                                        if (utc == 0)
                                        {
                                            utc = r.SendBufferList[0][index].Tail.UTCTime;
                                        }
                                        else if (r.SendBufferList[0][index].Tail.UTCTime < utc)
                                        {
                                            utc = r.SendBufferList[0][index].Tail.UTCTime;
                                        }
                                        break;
                                    }
                                }
                                else
                                {
                                    r.SendBufferList.RemoveAt(0);
                                }
                            }
                            else
                            {
                                break;
                            }
                        }
                    }
                }
                // Only readers whose head batch ends in the chosen second contribute; the other
                // readers keep their queues.
                foreach (CNVRClientRead r in newCNVRClientRead)
                {
                    if (r != null)
                    {
                        if (r.SendBufferList.Count > 0)
                        {
                            if (r.SendBufferList[0].Count > 0)
                            {
                                int index = r.SendBufferList[0].Count - 1;
                                if (r.SendBufferList[0][index].Tail.UTCTime == utc)
                                {
                                    foreach (CNVRClientRead.Package p in r.SendBufferList[0])
                                    {
                                        Data.Add(p);
                                    }
                                    r.SendBufferList.RemoveAt(0);
                                }
                            }
                        }
                    }
                }
                if (Data.Count > 0)
                {
                    if (Data.Count == 1)
                    {
                        Data[0].Flag |= CNVRClientRead.PackageFlag.SendOneFrame;
                    }
                    else
                    {
                        Data[0].Flag |= CNVRClientRead.PackageFlag.SendStartFrame;
                        Data[Data.Count - 1].Flag |= CNVRClientRead.PackageFlag.SendEndFrame;
                    }
                    for (int i = 0; i < Data.Count; i++)
                    {
                        SendFrame(Data[i]);
                    }
                    Data.Clear();
                    _cmd.NVR_PlayResponse(0, 0, TxEnum.PlayResponseCode.Seek_OK);
                }
                else
                {
                    _cmd.NVR_PlayResponse(0, 0, TxEnum.PlayResponseCode.Seek_NoData);
                }

            }
            catch (Exception ex)
            {
                CLog.WriteLine(CLog.LogType.Execption, "CNVRListerner::SyncSeek {0}", ex.Message);
            }
        }

        private void _parser_OnPlayAction2(TxStruct.PlayInfo info)
        {
            
        }

        /// <summary>
        /// Reports the configured mapping number as the CMS setting.
        /// </summary>
        private void _parser_OnGetCMSSettings()
        {
            _cmd.NVR_ResponseCMSSettings(CGlobal.Config.Basic.MappingNo);
        }

        public event EH_Client_SetCMSSettings OnClientSetCMSSettings;
        
        /// <summary>
        /// The owner applies the value and can reply through CmdResponseCMSSettings.
        /// </summary>
        private void _parser_OnSetCMSSettings(int Value)
        {
            if (OnClientSetCMSSettings != null)
                OnClientSetCMSSettings(this, Value);
        }

        /// <summary>
        /// Reports whether RAID is in use.
        /// </summary>
        private void _parser_OnGetIsRaid5()
        {
            _cmd.NVR_ResponseIsRaid5(CGlobal.IsRaid);
        }

        public event EH_Client_GetRaid5Status OnClientGetRaid5Status;
        
        /// <summary>
        /// The owner gathers the status and replies through CmdResponseRaid5Status.
        /// </summary>
        private void _parser_OnGetRaid5Status()
        {
            if (OnClientGetRaid5Status != null)
                OnClientGetRaid5Status(this);
        }

        public event EH_Client_BuzzerDuration OnClientBuzzerDuration;
        
        /// <summary>
        /// Passes the enable flag, duration and type to the owner, which can echo them through
        /// CmdResponseBuzzerDuration.
        /// </summary>
        private void _parser_OnBuzzerDuration(bool bEnbled, short iDuratioin, TxEnum.BuzzerDurationType type)
        {
            if (OnClientBuzzerDuration != null)
                OnClientBuzzerDuration(this, bEnbled, iDuratioin, type);
        }

        public event EH_Client_BuzzerStop OnClientBuzzerStop;
        
        /// <summary>
        /// The owner stops the buzzer; the flag is passed along unchanged.
        /// </summary>
        private void _parser_OnBuzzerStop(bool IsPlay)
        {
            if (OnClientBuzzerStop != null)
                OnClientBuzzerStop(this, IsPlay);
        }
        
        /// <summary>
        /// Replies with the current UTC time plus the configured offset, time zone and
        /// daylight-saving setting. The daylight start and end are converted from stored timestamps
        /// to DateTime. Any exception, including one from the conversion, is logged instead of
        /// thrown.
        /// </summary>
        public void CmdSysTimeResponse()
        {
            try
            {
                TxStruct.NVRSysTime p = default(TxStruct.NVRSysTime);
                p.UTCTime = DateTime.UtcNow;
                p.UTCOffset = CGlobal.Config.Basic.UTCOffset;
                p.DaylightEnabled = CGlobal.Config.Basic.DaylightEnable;
				p.TimeZoneID =  CGlobal.Config.Basic.TimeZoneID;
                p.DaylightStartTime = CNVRTime.TimeStampToDateTime(CGlobal.Config.Basic.DaylightStart);
                p.DaylightEndTime = CNVRTime.TimeStampToDateTime(CGlobal.Config.Basic.DaylightEnd);
                if (_cmd != null)
                    _cmd.PD_Response_SysTime(p);
            }
            catch (Exception ex)
            {
                CLog.WriteLine(CLog.LogType.Execption, "CNVRListener::CmdSysTimeResponse Exception! msg={0}", ex.Message);
            }
        }
        /// <summary>
        /// Like every public Cmd... method below, this sends through _cmd only when it is set and
        /// logs any exception instead of letting it reach the caller.
        /// </summary>
        public void CmdResponse_SsuFrame(byte type)
        {
            try
            {
                if (_cmd != null)
                    _cmd.PD_Response_SsuFrame(type);
            }
            catch (Exception ex)
            {
                CLog.WriteLine(CLog.LogType.Execption, "CNVRListener::CmdSysTimeResponse Exception! msg={0}", ex.Message);
            }
        }
        
        public void CmdResponseBuzzerDuration(bool bEnabled, short iDuration, TxEnum.BuzzerDurationType type)
        {
            try
            {
                if (_cmd != null)
                    _cmd.NVR_ResponseBuzzerDuration(bEnabled, iDuration, type);
            }
            catch (Exception ex)
            {
                CLog.WriteLine(CLog.LogType.Execption, "CNVRListener::CmdSysTimeResponse Exception! msg={0}", ex.Message);
            }
        }
        /// <summary>
        /// Forwards disk and camera status, the cycling flag, space unit, warning disk and the
        /// counts of recorder and player connections in one message.
        /// </summary>
        public void CmdResponse_HDD_Cam_Status(List<TxStruct.ResponseHDStatusInfo> HDList,
            List<CNVRRecord.CameraStatusInfo> CameraList, bool IsCycleing, byte SpaceUnit, int WarningHD, byte nvr_connect_num, byte nvr_player_num)
        {
            try
            {
                if (_cmd != null)
                    _cmd.NVR_Response_HDD_Cam_Status(
                        HDList,
                        CameraList, 
                        IsCycleing, 
                        SpaceUnit, 
                        WarningHD, 
                        nvr_connect_num, 
                        nvr_player_num);
            }
            catch (Exception ex)
            {
                CLog.WriteLine(CLog.LogType.Execption, "CNVRListener::CmdSysTimeResponse Exception! msg={0}", ex.Message);
            }
        }
        
        /// <summary>
        /// Sends the status bytes for one alarm type; typically the answer to an alarm status
        /// request raised through OnClientGetAlarmStatus.
        /// </summary>
        public void CmdResponse_Alarm_Status(TxEnum.NVRAlarmTypes typeid, List<byte> Status)
        {
            try
            {
                if (_cmd != null)
                    _cmd.NVR_ResponseAlarmStatus(typeid, Status);
            }
            catch (Exception ex)
            {
                CLog.WriteLine(CLog.LogType.Execption, "CNVRListener::CmdSysTimeResponse Exception! msg={0}", ex.Message);
            }
        }
        
        /// <summary>
        /// Sends a handshake message on this connection.
        /// </summary>
        public void CmdDeviceHandshaking()
        {
            try
            {
                if (_cmd != null)
                    _cmd.PD_DeviceHandshaking();
            }
            catch (Exception ex)
            {
                CLog.WriteLine(CLog.LogType.Execption, "CNVRListener::CmdSysTimeResponse Exception! msg={0}", ex.Message);
            }
        }
        
        public void CmdResponseRaid5Status(TxStruct.HighPointInfo info)
        {
            try
            {
                if (_cmd != null)
                    _cmd.NVR_ResponseRaid5Status(info);
            }
            catch (Exception ex)
            {
                CLog.WriteLine(CLog.LogType.Execption, "CNVRListener::CmdSysTimeResponse Exception! msg={0}", ex.Message);
            }
        }
        
        /// <summary>
        /// The result enum is sent as a single byte.
        /// </summary>
        public void CmdResponseRaid5Control(TxEnum.Raid5Response result)
        {
            try
            {
                if (_cmd != null)
                    _cmd.NVR_ResponseRaid5Control((byte)result);
            }
            catch (Exception ex)
            {
                CLog.WriteLine(CLog.LogType.Execption, "CNVRListener::CmdSysTimeResponse Exception! msg={0}", ex.Message);
            }
        }
        
        public void CmdResponseCMSSettings(int value)
        {
            try
            {
                if (_cmd != null)
                    _cmd.NVR_ResponseCMSSettings(value);
            }
            catch (Exception ex)
            {
                CLog.WriteLine(CLog.LogType.Execption, "CNVRListener::CmdSysTimeResponse Exception! msg={0}", ex.Message);
            }
        }
        
        public void CmdResponseCameraName(string name)
        {
            try
            {
                if (_cmd != null)
                    _cmd.PD_Response_CameraName(name);
            }
            catch (Exception ex)
            {
                CLog.WriteLine(CLog.LogType.Execption, "CNVRListener::CmdSysTimeResponse Exception! msg={0}", ex.Message);
            }
        }

        
        public void CmdResponseAlarmFullSpeed(bool bFullSpeed, bool bWhole)
        {
            try
            {
                if (_cmd != null)
                    _cmd.NVR_ResponseAlarmFullSpeed(bFullSpeed, bWhole);
            }
            catch (Exception ex)
            {
                CLog.WriteLine(CLog.LogType.Execption, "CNVRListener::CmdSysTimeResponse Exception! msg={0}", ex.Message);
            }
        }

        
        public void CmdResponseWorkMacList(List<TxStruct.RecordInfo> WorkMacList)
        {
            try
            {
                if (_cmd != null)
                    _cmd.NVR_ResponseWorkMacList(WorkMacList);
            }
            catch (Exception ex)
            {
                CLog.WriteLine(CLog.LogType.Execption, "CNVRListener::CmdSysTimeResponse Exception! msg={0}", ex.Message);
            }
        }

        
        public void CmdResponseScheduleList(List<TxStruct.ScheduleInfo> SchList)
        {
            try
            {
                if (_cmd != null)
                    _cmd.NVR_ResponseScheduleList(SchList);
            }
            catch (Exception ex)
            {
                CLog.WriteLine(CLog.LogType.Execption, "CNVRListener::CmdSysTimeResponse Exception! msg={0}", ex.Message);
            }
        }


        
        public void CmdResponseAlarmList(List<TxStruct.AlarmSetting> AlarmList)
        {
            try
            {
                if (_cmd != null)
                    _cmd.NVR_ResponseAlarmList(AlarmList);
            }
            catch (Exception ex)
            {
                CLog.WriteLine(CLog.LogType.Execption, "CNVRListener::CmdSysTimeResponse Exception! msg={0}", ex.Message);
            }
        }

        /// <summary>
        /// Sends a play response with slot 0 and recorder 0, the same pair the seek handlers use
        /// for their overall results.
        /// </summary>
        public void CmdPlayResponse(TxEnum.PlayResponseCode code) 
        {
            try
            {
                if (_cmd != null)
                    _cmd.NVR_PlayResponse(0, 0, code);
            }
            catch (Exception ex)
            {
                CLog.WriteLine(CLog.LogType.Execption, "CNVRListener::CmdSysTimeResponse Exception! msg={0}", ex.Message);
            }
        }

        /// <summary>
        /// Called after a successful login with CGlobal.MaxFileNo; it can also be called later to
        /// report a new current file.
        /// </summary>
        public void CmdResponseCurrentRecordingFile(long fileNo)
        {
            try
            {
                if (_cmd != null)
                    _cmd.NVR_ResponseCurrentRecordingFile(fileNo);
            }
            catch (Exception ex)
            {
                CLog.WriteLine(CLog.LogType.Execption, "CNVRListener::CmdResponseCurrentRecordingFile Exception! msg={0}", ex.Message);
            }
        }


        /// <summary>
        /// Forwards redundant recovery progress or results to this client.
        /// </summary>
        public void CmdResponseRedundantRecovery(TxStruct.CRecoveryFileEventArgs args)
        {
            try
            {
                if (_cmd != null)
                    _cmd.NVR_ResponseRedundantRecovery(args);
            }
            catch (Exception ex)
            {
                CLog.WriteLine(CLog.LogType.Execption, "CNVRListener::CmdResponseRedundantRecovery Exception! msg={0}", ex.Message);
            }
        }
    }
}
