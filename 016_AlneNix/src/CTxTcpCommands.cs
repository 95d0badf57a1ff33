/*
 * Builds every command and answer this side sends over a CTxTcp connection. Each public method
 * writes its fields big-endian into a BEMemoryStream through a lambda. The Record_Info, Alarm_Info
 * and Play_Action2 groups put a sub-code byte before their fields. Send then adds the length
 * field, cuts the result into numbered packets and hands them to the shared CTcpClient. A lock
 * keeps the sends of one instance apart, and after Release every method still builds its packets
 * but sends nothing.
 */
using System;
using System.Collections.Generic;
using System.Net;
using System.Text;
using libTools;

namespace AlneNix
{
    /// <summary>
    /// Writes the commands that CTxTcpParser reads. Each message is cut into 192-byte packets:
    /// "TLXP", 0, PDDesc, StreamID, packet number and last packet number (2 bytes each, most
    /// significant first), the checksum of bytes 12..191, then 180 data bytes. In the first packet
    /// byte 12 is 0 and bytes 13..16 hold the count of message bytes from byte 12 on; the payload
    /// starts at byte 17 and runs on in the data bytes of the next packets. Numbers are big-endian.
    /// </summary>
    public class CTxTcpCommands
    {
        /// <summary>
        /// Null once Release runs. Send copies it to a local under the lock, so a Release on
        /// another thread cannot null it between the check and the send.
        /// </summary>
        private CTcpClient _client;
        /// <summary>
        /// Held for the whole send of one message, so the packets of two messages never mix on the
        /// connection.
        /// </summary>
        private readonly object _sendLock = new object();

        public CTxTcpCommands(CTcpClient client)
        {
            _client = client;
        }

        /// <summary>
        /// Nothing is sent after this; the owner disposes the client.
        /// </summary>
        public void Release()
        {
            _client = null;
        }

        /// <summary>
        /// Builds the packets of one message and sends them in one piece, so that messages sent
        /// from several threads do not interleave.
        /// </summary>
        private void Send(CTxTcp.PDDesc desc, Action<BEMemoryStream> writePayload = null, byte strmID = 0)
        {
            byte[] msg;
            using (BEMemoryStream ms = new BEMemoryStream())
            {
                // Bytes 0..12 stay zero. Bytes 0..11 are the room the packet header takes, and
                // byte 12 is the message's leading 0. The int32 at 13 is a placeholder for the
                // count.
                ms.Position = 13;
                ms.WriteInt32(0);
                if (writePayload != null) writePayload(ms);
                // The count, written back once the payload is known, covers the bytes from 12 to
                // the end. With no payload the stream is 17 bytes long and the count is 5.
                ms.Position = 13;
                ms.WriteInt32((int)ms.Length - 12);
                msg = ms.ToArray();
            }
            // Index of the last packet, since the bytes from 12 on fill 180 per packet. Example: a
            // 175-byte payload gives 192 bytes, 180 past byte 12, so last = 179 / 180 = 0 and one
            // packet. A 176-byte payload gives 181 past byte 12, so last = 1 and the second packet
            // carries one byte.
            int last = (msg.Length - 12 - 1) / 180;
            // A new array is zeroed, so byte 4, any header byte not set below and the unused tail
            // of the last packet all stay 0.
            byte[] buf = new byte[(last + 1) * CTxTcp.PACK_LEN];
            for (int i = 0; i <= last; i++)
            {
                int p = i * CTxTcp.PACK_LEN;
                // Every packet repeats the full header, with the same descriptor and stream ID and
                // its own number.
                Array.Copy(CTxTcp.TX_START, 0, buf, p, 4);
                buf[p + 5] = (byte)desc;
                buf[p + 6] = strmID;
                buf[p + 7] = (byte)(i >> 8);
                buf[p + 8] = (byte)i;
                buf[p + 9] = (byte)(last >> 8);
                buf[p + 10] = (byte)last;
                // The message's bytes 0..11 are never copied. Packet i takes msg bytes from 12 + i
                // * 180, and the last packet takes only what is left.
                Array.Copy(msg, 12 + i * 180, buf, p + 12, Math.Min(180, msg.Length - 12 - i * 180));
                // Set after the copy, because the checksum is taken over the packet's bytes from
                // 12 on, which include the data.
                buf[p + 11] = CTxTcp.CheckSum(buf, p + 12);
            }
            lock (_sendLock)
            {
                CTcpClient client = _client;
                // Once released, the message is built and then dropped without error.
                if (client != null) client.Send(buf);
            }
        }

        /// <summary>
        /// value's UTF-8 bytes cut or padded with zeros to size.
        /// </summary>
        private static void WriteFixed(BEMemoryStream ms, string value, int size)
        {
            // Null writes as all zeros. The cut is made in bytes, so a multi-byte character at the
            // edge is split. Example: "ab" with size 8 gives its two bytes, then six zeros.
            byte[] b = Encoding.UTF8.GetBytes(value ?? "");
            Array.Resize(ref b, size);
            ms.Write(b, 0, size);
        }

        #region login and device requests

        /// <summary>
        /// The parser reads the name and password; the other three follow for the device.
        /// </summary>
        public void PD_Login_Request(string name, string pwd, bool mjpeg, int arg4, int arg5)
        {
            Send(CTxTcp.PDDesc.Login_Request, ms =>
            {
                // Both strings carry their own length, so they are not held to a fixed field.
                ms.WriteStringWithLength(name);
                ms.WriteStringWithLength(pwd);
                ms.WriteBoolean(mjpeg);
                // arg4 and arg5 keep only their low 8 bits.
                ms.WriteByte((byte)arg4);
                ms.WriteByte((byte)arg5);
            });
        }

        /// <summary>
        /// 0 means the login succeeded.
        /// </summary>
        public void PD_Login_Response(bool success)
        {
            // Any failure is sent as 1.
            Send(CTxTcp.PDDesc.Login_Response, ms => ms.WriteByte((byte)(success ? 0 : 1)));
        }

        /// <summary>
        /// Requests without a payload: the message is just the leading 0 and the count 5, in one
        /// packet. The camera queries put the stream in header byte 6.
        /// </summary>
        public void PD_Get_MAC_address() { Send(CTxTcp.PDDesc.Get_MAC_address); }
        public void PD_Get_FirmwareVersion() { Send(CTxTcp.PDDesc.Get_FirmwareVersion); }
        public void PD_Get_SysTime() { Send(CTxTcp.PDDesc.Get_SysTime); }
        public void PD_Get_CameraName(byte strmID) { Send(CTxTcp.PDDesc.Get_CameraName, null, strmID); }
        public void PD_Get_FrameRate(TxEnum.StreamIDs strmID) { Send(CTxTcp.PDDesc.Get_FrameRate, null, (byte)strmID); }
        public void PD_Get_Resolution(TxEnum.StreamIDs strmID) { Send(CTxTcp.PDDesc.Get_Resolution, null, (byte)strmID); }
        public void PD_DeviceHandshaking() { Send(CTxTcp.PDDesc.DeviceHandshaking); }

        /// <summary>
        /// 0 asks; the answer carries 1 and the version.
        /// </summary>
        public void PD_Version_Info() { Send(CTxTcp.PDDesc.Version_Info, ms => ms.WriteByte(0)); }

        /// <summary>
        /// 0 asks; the answer carries 1 and the channel's settings.
        /// </summary>
        public void PD_OtherChannel(TxEnum.StreamIDs strmID) { Send(CTxTcp.PDDesc.OtherChannel, ms => ms.WriteByte(0), (byte)strmID); }

        /// <summary>
        /// dir is the only payload byte, so one descriptor carries both the get and the set of the
        /// record setting.
        /// </summary>
        public void PD_RecordSetting(TxEnum.StreamIDs strmID, TxEnum.DescDirections dir)
        {
            Send(CTxTcp.PDDesc.RecordSetting, ms => ms.WriteByte((byte)dir), (byte)strmID);
        }

        public void PD_GetCMSSettings(byte strmID, TxEnum.CMSSettingsMode mode)
        {
            // Always a Get. The direction byte comes before the mode.
            Send(CTxTcp.PDDesc.CMSSetting, ms => { ms.WriteByte((byte)TxEnum.DescDirections.Get); ms.WriteByte((byte)mode); }, strmID);
        }

        /// <summary>
        /// The IPv4 group address and port to join.
        /// </summary>
        public void PD_SetIGMPJoin(string ip, int port)
        {
            // IPAddress.Parse throws on a malformed string before anything is built or sent.
            // GetAddressBytes gives 4 bytes for IPv4, and the port is cut to 16 bits.
            Send(CTxTcp.PDDesc.IGMP, ms => { ms.WriteBytes(IPAddress.Parse(ip).GetAddressBytes()); ms.WriteUInt16((ushort)port); });
        }

        public void PD_Response_CameraName(string name)
        {
            Send(CTxTcp.PDDesc.Response_CameraName, ms => ms.WriteStringWithLength(name));
        }

        public void PD_ResponseFirmwareVer(string ver)
        {
            Send(CTxTcp.PDDesc.Response_FirmwareVer, ms => ms.WriteStringWithLength(ver));
        }

        public void PD_Response_MAC_address(string mac, CTxUDPDefine.TypeIDs type)
        {
            // The device type byte follows the MAC.
            Send(CTxTcp.PDDesc.Response_MAC_address, ms => { ms.WriteMac(mac); ms.WriteByte((byte)type); });
        }

        /// <summary>
        /// Laid out as Set_SysTime: time_t, UTC offset, daylight start and end, daylight offset,
        /// daylight on, and the zone name in 32 bytes.
        /// </summary>
        public void PD_Response_SysTime(TxStruct.NVRSysTime t)
        {
            Send(CTxTcp.PDDesc.Response_SysTime, ms =>
            {
                // Each DateTime becomes UTC seconds, sent as a 32-bit number. A Local time is
                // converted first; any other kind counts as UTC.
                ms.WriteInt32((int)CNVRTime.DateTimeToTimeStamp(t.UTCTime));
                ms.WriteInt16(t.UTCOffset);
                ms.WriteInt32((int)CNVRTime.DateTimeToTimeStamp(t.DaylightStartTime));
                ms.WriteInt32((int)CNVRTime.DateTimeToTimeStamp(t.DaylightEndTime));
                ms.WriteUInt16(t.DaylightOffset);
                ms.WriteBoolean(t.DaylightEnabled);
                // The zone name fills exactly 32 bytes, cut or zero-padded.
                WriteFixed(ms, t.TimeZoneID, 32);
            });
        }

        public void PD_Response_SsuFrame(byte type)
        {
            Send(CTxTcp.PDDesc.Resopnse_Ssu_Frame, ms => ms.WriteByte(type));
        }

        #endregion

        #region settings (Record_Info)

        private void SendRecordInfo(CTxTcp.RecordInfoDesc sub, Action<BEMemoryStream> writePayload)
        {
            // Every settings message starts with its sub-code byte. writePayload is called even
            // for an empty body, so callers pass an empty lambda rather than null.
            Send(CTxTcp.PDDesc.Record_Info, ms => { ms.WriteByte((byte)sub); writePayload(ms); });
        }

        /// <summary>
        /// The empty lambda gives a body that holds only the sub-code.
        /// </summary>
        public void NVR_GetStorageMacList() { SendRecordInfo(CTxTcp.RecordInfoDesc.GetStorageMacList, ms => { }); }
        public void NVR_ResponseRecCamMax(int max) { SendRecordInfo(CTxTcp.RecordInfoDesc.ResponseRecCamMax, ms => ms.WriteInt32(max)); }
        public void NVR_ResponseCMSSettings(int value) { SendRecordInfo(CTxTcp.RecordInfoDesc.ResponseCMSSettings, ms => ms.WriteInt32(value)); }
        public void NVR_ResponseIsRaid5(bool isRaid) { SendRecordInfo(CTxTcp.RecordInfoDesc.ResponseIsRaid5, ms => ms.WriteBoolean(isRaid)); }
        public void NVR_ResponseRaid5Control(byte result) { SendRecordInfo(CTxTcp.RecordInfoDesc.Raid5ControlResponse, ms => ms.WriteByte(result)); }
        public void NVR_ResponseRAIDType(TxEnum.RAIDTypes type) { SendRecordInfo(CTxTcp.RecordInfoDesc.ResponseRAIDType, ms => ms.WriteByte((byte)type)); }
        public void NVR_ResponseCurrentRecordingFile(long fileNo) { SendRecordInfo(CTxTcp.RecordInfoDesc.CurrentRecordingFile, ms => ms.WriteInt64(fileNo)); }

        public void NVR_ResponseAlarmFullSpeed(bool fullSpeed, bool whole)
        {
            SendRecordInfo(CTxTcp.RecordInfoDesc.ResponseAlarmFullSpeed, ms => { ms.WriteBoolean(fullSpeed); ms.WriteBoolean(whole); });
        }

        public void NVR_ResponseBuzzerDuration(bool enabled, short duration, TxEnum.BuzzerDurationType type)
        {
            // Here the type byte comes first, before enabled and duration.
            SendRecordInfo(CTxTcp.RecordInfoDesc.BuzzerDuration, ms => { ms.WriteByte((byte)type); ms.WriteBoolean(enabled); ms.WriteInt16(duration); });
        }

        /// <summary>
        /// Laid out as SetAlarmList.
        /// </summary>
        public void NVR_ResponseAlarmList(List<TxStruct.AlarmSetting> list)
        {
            SendRecordInfo(CTxTcp.RecordInfoDesc.ResponseAlarmList, ms =>
            {
                // The count goes as 16 bits, then per alarm the MAC and three bytes: pre, post and
                // keep.
                ms.WriteInt16((short)list.Count);
                foreach (TxStruct.AlarmSetting s in list)
                {
                    ms.WriteMac(s.MAC);
                    ms.WriteBytes(s.PreAlarm, s.PostAlarm, s.KeepAlarm);
                }
            });
        }

        public void NVR_ResponseWorkMacList(List<TxStruct.RecordInfo> list)
        {
            SendRecordInfo(CTxTcp.RecordInfoDesc.ResponseWorkMacList, ms =>
            {
                // Written in two passes over the same list. The first gives each camera's
                // identity, with uid and password in 8-byte fields. The second gives MAC and RecNo
                // pairs, which the reader matches to the first block by order.
                ms.WriteInt16((short)list.Count);
                foreach (TxStruct.RecordInfo r in list)
                {
                    ms.WriteMac(r.mac);
                    WriteFixed(ms, r.uid, 8);
                    WriteFixed(ms, r.pwd, 8);
                    ms.WriteStringWithLength(r.CameraName);
                }
                foreach (TxStruct.RecordInfo r in list)
                {
                    ms.WriteMac(r.mac);
                    ms.WriteInt32(r.RecNo);
                }
            });
        }

        public void NVR_ResponseScheduleList(List<TxStruct.ScheduleInfo> list)
        {
            SendRecordInfo(CTxTcp.RecordInfoDesc.ResponseScheduleList, ms =>
            {
                ms.WriteInt16((short)list.Count);
                foreach (TxStruct.ScheduleInfo s in list)
                {
                    ms.WriteMac(s.MAC);
                    ms.WriteInt32(s.StartTime);
                    ms.WriteInt32(s.EndTime);
                    ms.WriteByte(s.Weekly);
                }
            });
        }

        /// <summary>
        /// The recording range of all cameras, then each camera with its range, name and RecNo.
        /// </summary>
        public void NVR_ResponseStorageMacList(int startTime, int endTime, List<TxStruct.StorageMacInfo> list)
        {
            SendRecordInfo(CTxTcp.RecordInfoDesc.ResponseStorageMacList, ms =>
            {
                // A leading int32 0 comes before the overall start and end of recording.
                ms.WriteInt32(0);
                ms.WriteInt32(startTime);
                ms.WriteInt32(endTime);
                ms.WriteInt16((short)list.Count);
                foreach (TxStruct.StorageMacInfo s in list)
                {
                    ms.WriteMac(s.MAC);
                    ms.WriteInt32(s.RecNo);
                    ms.WriteInt32(s.StartTime);
                    ms.WriteInt32(s.EndTime);
                    // 18 zero bytes sit between each camera's range and its name.
                    ms.Write(new byte[18], 0, 18);
                    ms.WriteStringWithLength(s.CameraName);
                }
                // As in the work list, MAC and RecNo pairs follow the camera block in the same
                // order.
                foreach (TxStruct.StorageMacInfo s in list)
                {
                    ms.WriteMac(s.MAC);
                    ms.WriteInt32(s.RecNo);
                }
            });
        }

        /// <summary>
        /// Disks (sizes; those with Status Bad are listed after the cameras), cameras, whether
        /// the recycling runs, the space unit, the warning disk (none when negative), and the
        /// counts of connected NVRs and players.
        /// </summary>
        public void NVR_Response_HDD_Cam_Status(List<TxStruct.ResponseHDStatusInfo> hdList, List<CNVRRecord.CameraStatusInfo> cameraList,
            bool isCycling, byte spaceUnit, int warningHD, byte nvrConnectNum, byte nvrPlayerNum)
        {
            SendRecordInfo(CTxTcp.RecordInfoDesc.Response_HDD_Cam_Status, ms =>
            {
                // Collects indexes into hdList, not slot numbers, of the disks whose Status is
                // Bad. Example: three disks with the second Bad send a bad count of 1 and then the
                // byte 1.
                List<byte> bad = new List<byte>();
                // The disk and camera counts are single bytes.
                ms.WriteByte((byte)hdList.Count);
                for (int i = 0; i < hdList.Count; i++)
                {
                    ms.WriteInt32(hdList[i].TotalSpace);
                    ms.WriteInt32(hdList[i].AvailableSpace);
                    if (hdList[i].Status == TxEnum.HDStatus.Bad) bad.Add((byte)i);
                }
                // A 0 byte separates the disk sizes from the camera block.
                ms.WriteByte(0);
                ms.WriteByte((byte)cameraList.Count);
                foreach (CNVRRecord.CameraStatusInfo c in cameraList)
                {
                    ms.WriteMac(c.mac);
                    ms.WriteBoolean(c.Connection);
                    ms.WriteBoolean(c.Record);
                }
                ms.WriteByte((byte)bad.Count);
                ms.WriteBytes(bad.ToArray());
                ms.WriteBoolean(isCycling);
                ms.WriteByte(spaceUnit);
                // The warning disk is a flag byte, followed by the index only when warningHD is
                // not negative.
                if (warningHD < 0) ms.WriteByte(0);
                else ms.WriteBytes(1, (byte)warningHD);
                ms.WriteBytes(nvrConnectNum, nvrPlayerNum);
            });
        }

        /// <summary>
        /// The status, then SlotCount + 1 pairs of slot and slot status, the first for slot
        /// SlotCount (its number being the count the reader takes), then slots 0 up.
        /// </summary>
        public void NVR_ResponseRaid5Status(TxStruct.HighPointInfo info)
        {
            SendRecordInfo(CTxTcp.RecordInfoDesc.ResponseRaid5Status, ms =>
            {
                // SlotStatus needs SlotCount + 1 entries, and the extra one is sent first.
                // Example: SlotCount 4 writes (4, SlotStatus[4]), then (0, SlotStatus[0]) through
                // (3, SlotStatus[3]).
                ms.WriteInt32(info.Status);
                ms.WriteBytes((byte)info.SlotCount, info.SlotStatus[info.SlotCount]);
                for (int i = 0; i < info.SlotCount; i++) ms.WriteBytes((byte)i, info.SlotStatus[i]);
            });
        }

        /// <summary>
        /// Answers RedundantInfo_Get: the working NVR's MAC and IP as asked, then this NVR's MAC
        /// and address on this connection, then per day the files (number, size).
        /// </summary>
        public void NVR_ResponseRedundantInfo(string workingMac, string workingIP, string localMac, Dictionary<long, Dictionary<long, long>> info)
        {
            CTcpClient client = _client;
            // The local address is read from the socket before the message is built. With no
            // client or no socket it is sent as an empty string.
            string localIP = (client != null && client.socket != null) ? ((IPEndPoint)client.socket.LocalEndPoint).Address.ToString() : "";
            SendRecordInfo(CTxTcp.RecordInfoDesc.RedundantInfo, ms =>
            {
                // 1 marks an answer, as the asking 0 and answering 1 do for Version_Info.
                ms.WriteByte(1);
                ms.WriteMac(workingMac);
                ms.WriteStringWithLength(workingIP);
                ms.WriteMac(localMac);
                ms.WriteStringWithLength(localIP);
                // Per day: the day key in 64 bits and its file count, then each file number and
                // size in 64 bits each.
                ms.WriteInt32(info.Count);
                foreach (KeyValuePair<long, Dictionary<long, long>> day in info)
                {
                    ms.WriteInt64(day.Key);
                    ms.WriteInt32(day.Value.Count);
                    foreach (KeyValuePair<long, long> f in day.Value)
                    {
                        ms.WriteInt64(f.Key);
                        ms.WriteInt64(f.Value);
                    }
                }
            });
        }

        public void NVR_ResponseRedundantRecovery(TxStruct.CRecoveryFileEventArgs args)
        {
            SendRecordInfo(CTxTcp.RecordInfoDesc.RedundantRecovery, ms =>
            {
                ms.WriteMac(args.local_mac);
                ms.WriteMac(args.redundant_mac);
                // Recovery progress: the total file count and the current file, then the status
                // byte.
                ms.WriteInt32(args.fileCount);
                ms.WriteInt32(args.currentFile);
                ms.WriteByte((byte)args.status);
            });
        }

        #endregion

        #region search and logs (Alarm_Info)

        private void SendAlarmInfo(CTxTcp.AlarmInfoDesc sub, Action<BEMemoryStream> writePayload)
        {
            Send(CTxTcp.PDDesc.Alarm_Info, ms => { ms.WriteByte((byte)sub); writePayload(ms); });
        }

        public void NVR_ResponseFirstRecordTime(int time) { SendAlarmInfo(CTxTcp.AlarmInfoDesc.ResponseFirstRecordTime, ms => ms.WriteInt32(time)); }
        public void NVR_ResponseAlarmTime(int time) { SendAlarmInfo(CTxTcp.AlarmInfoDesc.ResponseAlarmLogTime, ms => ms.WriteInt32(time)); }

        public void NVR_ResponseAlarmStatus(TxEnum.NVRAlarmTypes type, List<byte> status)
        {
            // One type byte and one count byte come ahead of the status bytes.
            SendAlarmInfo(CTxTcp.AlarmInfoDesc.ResponseAlarmStatus, ms => { ms.WriteBytes((byte)type, (byte)status.Count); ms.WriteBytes(status.ToArray()); });
        }

        public void NVR_SearchAlarmLogTime(List<int> recNoList, TxEnum.AlarmLogType type, int startTime, int endTime, int seekTime, TxEnum.PlaySeekMode mode)
        {
            SendAlarmInfo(CTxTcp.AlarmInfoDesc.SearchAlarmLogTime, ms =>
            {
                // The RecNo list length goes as 32 bits, then the type, the search range and the
                // seek time, then one mode byte.
                ms.WriteInt32(recNoList.Count);
                foreach (int recNo in recNoList) ms.WriteInt32(recNo);
                ms.WriteInt32((int)type);
                ms.WriteInt32(startTime);
                ms.WriteInt32(endTime);
                ms.WriteInt32(seekTime);
                ms.WriteByte((byte)mode);
            });
        }

        public void NVR_ResponseFilteredAlarmLog(List<TxStruct.AlarmLogInfo> logs, int pageIndex, int maxPageIndex)
        {
            SendAlarmInfo(CTxTcp.AlarmInfoDesc.ResponseFilteredAlarmLog, ms =>
            {
                // Paging comes first: the current page, the last page, then the count of entries.
                ms.WriteInt32(pageIndex);
                ms.WriteInt32(maxPageIndex);
                ms.WriteInt32(logs.Count);
                foreach (TxStruct.AlarmLogInfo l in logs)
                {
                    ms.WriteMac(l.MAC);
                    ms.WriteByte((byte)l.Type);
                    ms.WriteInt32(l.StartTime);
                    ms.WriteInt32(l.EndTime);
                    // A null camera name is sent as an empty string.
                    ms.WriteStringWithLength(l.CameraName ?? "");
                }
            });
        }

        public void NVR_ResponseBlockTriggerTimes(TxStruct.CBlockSearchCondition condition, List<int> times)
        {
            SendAlarmInfo(CTxTcp.AlarmInfoDesc.ResponseBlockTriggerTimes, ms =>
            {
                // The search condition writes itself first, so the reader must parse it in the
                // same layout before the count of times.
                condition.WriteToDescriptor(ms);
                ms.WriteInt32(times.Count);
                foreach (int t in times) ms.WriteInt32(t);
            });
        }

        public void NVR_ResponseCardReaderLogInfo(TxStruct.CardReaderLogInfo info)
        {
            SendAlarmInfo(CTxTcp.AlarmInfoDesc.ResponseCardReaderLogInfo, ms =>
            {
                // The start and end access times go as time_t values, then two counted string
                // lists: door names, then UIDs.
                ms.WriteTimeT(info.AccessTime_start, info.AccessTime_end);
                ms.WriteInt32(info.DoorNames.Count);
                foreach (string s in info.DoorNames) ms.WriteStringWithLength(s);
                ms.WriteInt32(info.UIDs.Count);
                foreach (string s in info.UIDs) ms.WriteStringWithLength(s);
            });
        }

        public void NVR_ResponseCardReaderLogs(TxStruct.CardReaderLogs logs)
        {
            SendAlarmInfo(CTxTcp.AlarmInfoDesc.ResponseCardReaderLogs, ms =>
            {
                // Here the last page comes before the current page, unlike the filtered alarm log.
                ms.WriteInt32(logs.lastPage);
                ms.WriteInt32(logs.currentPage);
                ms.WriteInt32(logs.logs.Count);
                foreach (TxStruct.CardInfoLog l in logs.logs)
                {
                    ms.WriteInt32(l.id);
                    ms.WriteTimeT(l.AccessTime);
                    ms.WriteStringWithLength(l.DoorName);
                    ms.WriteStringWithLength(l.CamMac);
                    ms.WriteInt32((int)l.CamType);
                    ms.WriteInt32(l.CamCh);
                    ms.WriteStringWithLength(l.Uid);
                    ms.WriteStringWithLength(l.CardNo);
                    ms.WriteInt32((int)l.CardState);
                }
            });
        }

        #endregion

        #region playback (Play_Action2)

        private void SendPlayAction(CTxTcp.PlayActionDesc2 sub, Action<BEMemoryStream> writePayload)
        {
            Send(CTxTcp.PDDesc.Play_Action2, ms => { ms.WriteByte((byte)sub); writePayload(ms); });
        }

        public void NVR_SetPlayActionSync(CTxTcp.PlayActionCode action, TxStruct.SyncPlayInfo info)
        {
            SendPlayAction(CTxTcp.PlayActionDesc2.SetPlayActionSync, ms =>
            {
                ms.WriteBytes((byte)action, (byte)info.type);
                ms.WriteInt32(info.SeekTime);
                ms.WriteInt32(info.StartTime);
                ms.WriteInt32(info.EndTime);
                ms.WriteByte((byte)info.SeekMode);
                ms.WriteInt32(info.ActionSN);
                List<TxStruct.SyncPlay> list = info.PlayList ?? new List<TxStruct.SyncPlay>(); // play, pause, stop, speed and export name no cameras
                // One count byte, then ShowNo, RecNo and MAC per camera. The I-frame flag comes
                // last, after the list.
                ms.WriteByte((byte)list.Count);
                foreach (TxStruct.SyncPlay p in list)
                {
                    ms.WriteInt32(p.ShowNo);
                    ms.WriteInt32(p.RecNo);
                    ms.WriteMac(p.MAC);
                }
                ms.WriteBoolean(info.I_Frame_Only);
            });
        }

        public void NVR_PlayResponse(int showNo, int recNo, TxEnum.PlayResponseCode code)
        {
            SendPlayAction(CTxTcp.PlayActionDesc2.Play_Response, ms => { ms.WriteInt32(showNo); ms.WriteInt32(recNo); ms.WriteByte((byte)code); });
        }

        public void NVR_ResponseVideoFrame2(int showNo, int recNo, CTxTcp.PlayActionCode mode, string mac, byte isKeyFrame, int frameIndex, int utcTime,
            byte[] data, CNVRClientRead.PackageFlag flag, int actionSN, int secTicker, bool reverse)
        {
            SendPlayAction(CTxTcp.PlayActionDesc2.ResponseVideoFrame, ms =>
            {
                ms.WriteInt32(showNo);
                ms.WriteInt32(recNo);
                // flag and secTicker come first. The reverse byte and the mode come before the
                // MAC.
                ms.WriteInt32((int)flag);
                ms.WriteInt32(secTicker);
                ms.WriteBytes(reverse ? (byte)1 : (byte)0, (byte)mode);
                ms.WriteMac(mac);
                ms.WriteInt32(utcTime);
                ms.WriteInt32(frameIndex);
                ms.WriteInt32(actionSN);
                ms.WriteByte(isKeyFrame);
                // The frame goes with a 32-bit length. A large frame spans many packets, and all
                // of its bytes count in the length field at byte 13.
                ms.WriteInt32(data.Length);
                ms.WriteBytes(data);
            });
        }

        public void NVR_ResponseAudioFrame2(int showNo, int recNo, CTxTcp.PlayActionCode mode, string mac, int frameIndex, int utcTime,
            byte[] data, CNVRClientRead.PackageFlag flag, int actionSN, int secTicker)
        {
            // Laid out as the video frame, but with no reverse byte and no key-frame byte.
            SendPlayAction(CTxTcp.PlayActionDesc2.ResponseAudioFrame, ms =>
            {
                ms.WriteInt32(showNo);
                ms.WriteInt32(recNo);
                ms.WriteInt32((int)flag);
                ms.WriteInt32(secTicker);
                ms.WriteByte((byte)mode);
                ms.WriteMac(mac);
                ms.WriteInt32(utcTime);
                ms.WriteInt32(frameIndex);
                ms.WriteInt32(actionSN);
                ms.WriteInt32(data.Length);
                ms.WriteBytes(data);
            });
        }

        #endregion
    }
}
