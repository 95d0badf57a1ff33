/*
 * Joins fixed-size TCP packets of a binary protocol into whole messages, decodes each message body
 * into typed values and raises a matching event for each kind. ParseResponse checks each packet's
 * checksum and builds the message in one shared MemoryStream. The first packet is kept whole and
 * each later one adds only its payload. When the last packet arrives, the joined buffer goes to
 * ParseResponse2, which routes on the descriptor byte at offset 5 to a Parser/Parse method,
 * passing the stream byte at offset 6 where needed. Several of those route again on a sub-code at
 * offset 17, read fixed offsets (mostly big-endian) and raise their event when a handler is
 * attached. All reassembly state sits in one instance field, so one parser must receive the
 * packets of one ordered stream; GetStartIndex finds the packet start marker in a raw receive
 * buffer.
 */
using libIVSDataStruct;
using libTools;
using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Text;
using static AlneNix.TxEnum;
using static AlneNix.TxStruct;

namespace AlneNix
{
    /// <summary>
    /// An instance keeps state between calls: the partly built message and the card-reader string
    /// encoding. Both carry over from one message to the next, so an instance should be fed by a
    /// single ordered source.
    /// </summary>
    public class CTxTcpParser
    {
        /// <summary>
        /// Playback audio frame record. ParserResponseAudioFrame2 refills the single _AudioFrame
        /// instance from offsets 18..56 of each message and points Data at a new copy of the
        /// payload that starts at offset 57.
        /// </summary>
        public struct AudioFrameInfo
        {
            /// <summary>
            /// Set to 0 by ParserResponseAudioFrame2 before each frame is raised; no other value is
            /// written to it in this class.
            /// </summary>
            public ushort TotalPackets;
            public byte[] Data;
            public int Time;
            public int Index;
            public int Length;
            public string mac;
            public CTxTcp.PlayActionCode Mode;
            public int ShowNo;
            public int RecNo;
            public int Flag;
            public int ActionCode;
            public int SecTick;
        }

        /// <summary>
        /// State of one message being joined. msData grows as packets arrive, CurrPacket and
        /// TotalPackets come from the latest packet header, and bufData holds the finished message
        /// once the last packet is in.
        /// </summary>
        public struct Package
        {
            public MemoryStream msData;
            public ushort TotalPackets;
            public ushort CurrPacket;
            public byte[] bufData;
        }

        public struct PackageInfo
        {
            public ushort TotalPackets;
            public byte[] Data;
        }

        /// <summary>
        /// Playback video frame record. ParserResponseVideoFrame2 refills the single _VideoFrame
        /// instance from offsets 18..58 and copies the payload from offset 59; compared with the
        /// audio record it adds the key-frame and reverse flags.
        /// </summary>
        public struct VideoFrameInfo
        {
            public ushort TotalPackets;
            public byte[] Data;
            public int Time;
            public int Index;
            public int Length;
            /// <summary>
            /// True only when byte 54 of the message equals 1; any other value reads as not a key
            /// frame.
            /// </summary>
            public bool IsKeyFrame;
            public string mac;
            public CTxTcp.PlayActionCode Mode;
            public int ShowNo;
            public int RecNo;
            public int Flag;
            public int ActionCode;
            public int SecTick;
            /// <summary>
            /// True for any non-zero byte at offset 34, false only for 0.
            /// </summary>
            public bool Reverse;
        }

        /// <summary>
        /// The one reassembly buffer used by every ParseResponse call. Packet 0 of a new message
        /// truncates it, so packets of two messages must not be interleaved.
        /// </summary>
        private Package _Package;
        /// <summary>
        /// Backing delegates for the events declared below. Each is changed under lock(this) in its
        /// event accessors and read without a lock at its raise site, where a null check skips
        /// messages nobody listens for.
        /// </summary>
        private EH_Request _onRequest;
        private EH_MicroBlocks_Response _onMicroBlocksResponse;
        private EH_CardReader_Response _onCardReaderResponse;
        private EH_CMSSettings _onCMSSettings;
        private EH_SetCameraName _onSetCameraName;
        private EH_SetSystemTime _onSetSystemTime;
        private EH_ResponseFrameRate _onResponseFrameRate;
        private EH_OtherChannel _onOtherChannel;
        private EH_IVSAlarm _onIVSAlarm;
        private EH_MotionEnhancedAlarm _onMotionEnhancedAlarm;
        private EH_Alarm _onAlarm;
        private EH_ResponseResolution _onResponseResolution;
        private EH_RecordSetting _onRecordSetting;
        private EH_VideoFrame _onVideoFrame;
        private EH_SsuFrame _onSsuFrame;
        private EH_AudioHeader _onAudioHeader;
        private EH_AudioFrame _onAudioFrame;
        private EH_AudioOutFrame _onAudioOutFrame;
        private EH_VideoHeader _onVideoHeader;
        private EH_VideoProperties _onVideoProperty;
        private EH_VerInfo _onVerInfo;
        private EH_ResponseCameraName _onResponseCameraName;
        private EH_ResponseFirmwareVer _onResponseFirmwareVer;
        private EH_LoginResponse _onLoginResponse;
        private EH_ResponseMACAddress _onResponseMACAddress;
        private EH_Login _onLoginRequest;
        private EH_ResponseInfoData_VideoNeedFilter _onVideoNeedFilter;
        private EH_GetFirstRecordTime _onGetFirstRecordTime;
        private EH_GetAlarmStatus _onGetAlarmStatus;
        private EH_SearchAlarmLogTime _onSearchAlarmLogTime;
        private EH_ResponseFilteredAlarmLog _onResponseFilteredAlarmLog;
        private EH_GetFilteredAlarmLog _onGetFilteredAlarmLog;
        private EH_ResponseFirstRecordTime _onResponseFirstRecordTime;
        private EH_ResponseAlarmLogTime _onResponseAlarmLogTime;
        private EH_GetBlockTriggerTimes _onGetBlockTriggerTimes;
        private EH_ResponseBlockTriggerTimes _onResponseBlockTriggerTimes;
        private EventHandler<CCardReaderInfo> _onTriggerCardReader;
        private EH_GetCardReaderLogInfo _onGetCardReaderLogInfo;
        private EH_GetCardReaderLogs _onGetCardReaderLogs;
        private EH_ResponseCardReaderLogInfo _onResponseCardReaderLogInfo;
        private EH_ResponseCardReaderLogs _onResponseCardReaderLogs;
        private EH_GetIsRaid5 _onGetIsRaid5;
        private EH_GetRaid5Status _onGetRaid5Status;
        private EH_GetCMSSettings _onGetCMSSettings;
        private EH_GetStorageMacList _onGetStorageMacList;
        private EH_GetAlarmFullSpeed _onGetAlarmFullSpeed;
        private EH_GetWorkMacList _onGetWorkMacList;
        private EH_GetAlarmList _onGetAlarmList;
        private EH_GetScheduleList _onGetScheduleList;
        private EH_SetShutDown _onSetShutDown;
        private EH_GetRAIDType _onGetRAIDType;
        private EH_Response_HDD_Cam_Status _onResponse_HDD_Cam_Status;
        private EH_ResponseScheduleList _onResponseScheduleList;
        private EH_ResponseWorkMacList _onResponseWorkMacList;
        private EH_ResponseStorageMacList _onResponseStorageMacList;
        private EH_BuzzerDuration _onBuzzerDuration;
        private EH_Raid5Control _onRaid5Control;
        private EH_BuzzerStop _onBuzzerStop;
        private EH_RedundantStart _onRedundantStart;
        private EH_RedundantStop _onRedundantStop;
        private EH_RedundantInfo_Response _onRedundantInfo_Response;
        private EH_RedundantInfo_Get _onRedundantInfo_Get;
        private EH_SetAlarmList _onSetAlarmList;
        private EH_ResponseRaid5Status _onResponseRaid5Status;
        private EH_SetAlarmFullSpeed _onSetAlarmFullSpeed;
        private EH_SetCMSSettings _onSetCMSSettings;
        private EH_SetWorkMacList _onSetWorkMacList;
        private EH_SetScheduleList _onSetScheduleList;
        private EH_ResponseAudioFrame _onResponseAudioFrame2;
        private EH_ResponseVideoFrame _onResponseVideoFrame;
        private EH_PlayResponse _onPlayResponse;
        private EH_PlayAction2 _onPlayAction2;
        private EH_PlayActionSync _onPlayActionSync;

        /// <summary>
        /// Encoding for card-reader strings. It starts as UTF-8 and changes when a StringEncoding
        /// card message arrives, and the choice stays in effect for all later card messages on this
        /// parser.
        /// </summary>
        private Encoding _cardStringEncoding = Encoding.UTF8;

        /// <summary>
        /// Reused for every audio response frame, so fields from the previous frame stay in place
        /// until the next parse overwrites them.
        /// </summary>
        private AudioFrameInfo _AudioFrame;

        /// <summary>
        /// Reused for every video response frame in the same way as _AudioFrame.
        /// </summary>
        private VideoFrameInfo _VideoFrame;

        public CTxTcpParser()
        {
            // default(Package) zeroes CurrPacket and TotalPackets. The stream must be created here
            // because ParseResponse writes to msData without checking it for null.
            this._Package = default(Package);
            this._Package.msData = new MemoryStream();
        }

        /// <summary>
        /// Disposes the reassembly stream. A later ParseResponse would fail on SetLength or Write
        /// with ObjectDisposedException, so call this only after the last packet has been handled.
        /// </summary>
        public void Release()
        {
            if (this._Package.msData != null)
            {
                this._Package.msData.Dispose();
            }
        }

        /// <summary>
        /// The add and remove accessors lock on the instance so that two threads subscribing at
        /// once cannot lose a delegate during the read-combine-write step. The events below follow
        /// the same pattern.
        /// </summary>
        public event EH_Request OnRequest
        {
            add { lock (this) {
                this._onRequest = (EH_Request)Delegate.Combine(this._onRequest, value);
            } }
            remove { lock (this) {
                this._onRequest = (EH_Request)Delegate.Remove(this._onRequest, value);
            } }
        }

        /// <summary>
        /// Handles one fixed-size packet beginning at buf[start]; all header offsets are relative
        /// to start. Packet 0 opens a new message, and indices 1 through TotalPackets each add 180
        /// payload bytes. When the index equals TotalPackets the whole message is dispatched.
        /// Example: TotalPackets 2 means packets 0, 1 and 2 make one message of PACK_LEN + 360
        /// bytes, while TotalPackets 0 dispatches the first packet on its own.
        /// </summary>
        public void ParseResponse(CTcpClient client, byte[] buf, int start)
        {
            // The checksum byte at +11 is compared with CTxTcp.CheckSum computed from start + 12.
            // On a mismatch the packet is logged and dropped without touching the reassembly
            // state.
            int checksum = (int)buf[start + 11];
            if (checksum != CTxTcp.CheckSum(buf, start + 12))
            {
                // The client is used only for its address in the log line, so a null client is
                // accepted and gets the shorter message.
                if (client != null)
                {
                    CLog.WriteLine(CLog.LogType.Execption, "Check Sum Error! IP={0} , DescID={1} , Start={2}", client.RemoteIP, buf[start + 5], start);
                    return;
                }
                else
                {
                    CLog.WriteLine(CLog.LogType.Execption, "Check Sum Error! DescID={0} , Start={1}", buf[start + 5], start);
                    return;
                }
            }
            else
            {
                // The two bytes are swapped before BitConverter so the index reads as big-endian
                // on a little-endian host. Example: bytes 0x00 at +7 and 0x03 at +8 give
                // CurrPacket 3.
                this._Package.CurrPacket = BitConverter.ToUInt16(new byte[]
                {
                    buf[start + 8],
                    buf[start + 7]
                }, 0);
                // Index 0 starts a new message. The total is taken from this packet, and the
                // stream is truncated, discarding any unfinished earlier message.
                if ((int)this._Package.CurrPacket == 0)
                {
                    this._Package.TotalPackets = BitConverter.ToUInt16(new byte[]
                    {
                        buf[start + 10],
                        buf[start + 9]
                    }, 0);
                    this._Package.msData.SetLength(0L);
                    // For descriptor value 17, the first packet also carries a big-endian 32-bit
                    // size at +22..+25. When that size reaches CGlobal.MAX_BITRATE_SIZE, the
                    // packet is not stored. msData stays empty, so the later packets of that
                    // message are ignored by the Length check below.
                    if (buf[start + 5] == 17)
                    {
                        uint num = BitConverter.ToUInt32(new byte[]
                        {
                            buf[start + 25],
                            buf[start + 24],
                            buf[start + 23],
                            buf[start + 22]
                        }, 0);
                        if (num < CGlobal.MAX_BITRATE_SIZE)
                        {
                            // The first packet is stored whole, header included. Offsets in the
                            // joined message therefore match the header layout: descriptor at 5,
                            // stream at 6, body from 17.
                            this._Package.msData.Write(buf, start, CTxTcp.PACK_LEN);
                        }
                        else
                        {
                            CLog.WriteLine(CLog.LogType.Error, "The tcp data is too large! TotalPackets = {0} , TotalSize={1}", this._Package.TotalPackets, num);
                            this._Package.msData.SetLength(0L);
                        }
                    }
                    else
                    {
                        this._Package.msData.Write(buf, start, CTxTcp.PACK_LEN);
                    }
                }
                else if (this._Package.msData.Length > 0L)
                {
                    // Only the 180 bytes after each continuation packet's 12-byte header are kept,
                    // so the repeated header does not end up inside the joined body.
                    this._Package.msData.Write(buf, start + 12, 180);
                }
                // The message is complete when the latest index equals the total. The Length test
                // stops a trailing packet of a refused message from dispatching an empty buffer.
                if ((int)this._Package.CurrPacket == (int)this._Package.TotalPackets && this._Package.msData.Length > 0L)
                {
                    // ToArray returns a new array. A later packet 0 that truncates msData
                    // therefore cannot change the buffer already handed to the parsers.
                    this._Package.bufData = this._Package.msData.ToArray();
                    this.ParseResponse2(this._Package.bufData);
                }
                return;
            }
        }

	    /// <summary>
	    /// Routes a joined message on its descriptor byte at offset 5. The stream byte at offset 6
	    /// must be a defined StreamIDs value, or the message is logged and dropped; an undefined
	    /// descriptor is dropped without a log. The guarded ifs act as a switch: result_SelectCase
	    /// turns true at the first match, so no later branch runs, and descriptors with no branch
	    /// simply reach the return.
	    /// </summary>
	    private void ParseResponse2(byte[] buf) {
            byte PDdesc = buf[5];
            StreamIDs StreamID = (StreamIDs)buf[6];
            if (! (Enum.IsDefined(typeof(StreamIDs), StreamID))) {
                CLog.WriteLine(CLog.LogType.Execption, "Undefine StreamID 0x{0:X}", StreamID);
                return;
            }
            if ((Enum.IsDefined(typeof(CTxTcp.PDDesc), PDdesc))) {
                bool result_SelectCase = false;
                // The four Get_ descriptors have no body to decode. The descriptor itself goes to
                // OnRequest, so a single handler can answer all four.
                if (! result_SelectCase && ((CTxTcp.PDDesc)PDdesc == CTxTcp.PDDesc.Get_CameraName) || ((CTxTcp.PDDesc)PDdesc == CTxTcp.PDDesc.Get_SysTime) || ((CTxTcp.PDDesc)PDdesc == CTxTcp.PDDesc.Get_FirmwareVersion) || ((CTxTcp.PDDesc)PDdesc == CTxTcp.PDDesc.Get_MAC_address)) {
                    result_SelectCase = true;
                    if (_onRequest != null) {
                        _onRequest((CTxTcp.PDDesc)PDdesc);
                    }
                }
                if (! result_SelectCase && ((CTxTcp.PDDesc)PDdesc == CTxTcp.PDDesc.Login_Response)) {
                    result_SelectCase = true;
                    // Login, version and name replies need only the buffer; parsers whose event
                    // carries a stream receive StreamID as well.
                    this.ParserLogin_Response(buf);
                }
                if (! result_SelectCase && ((CTxTcp.PDDesc)PDdesc == CTxTcp.PDDesc.Login_Request)) {
                    result_SelectCase = true;
                    this.ParserLogin_Request(buf);
                }
                if (! result_SelectCase && ((CTxTcp.PDDesc)PDdesc == CTxTcp.PDDesc.Response_FirmwareVer)) {
                    result_SelectCase = true;
                    this.ParserResponseFirmwareVer(buf);
                }
                if (! result_SelectCase && ((CTxTcp.PDDesc)PDdesc == CTxTcp.PDDesc.Response_CameraName)) {
                    result_SelectCase = true;
                    this.ParserResponse_CameraName(buf);
                }
                if (! result_SelectCase && ((CTxTcp.PDDesc)PDdesc == CTxTcp.PDDesc.Version_Info)) {
                    result_SelectCase = true;
                    this.ParserVersionInfo(buf);
                }
                if (! result_SelectCase && ((CTxTcp.PDDesc)PDdesc == CTxTcp.PDDesc.Response_Resolution)) {
                    result_SelectCase = true;
                    this.ParserResponseResolution(StreamID, buf);
                }
                if (! result_SelectCase && ((CTxTcp.PDDesc)PDdesc == CTxTcp.PDDesc.Response_Brightness)) {
                    result_SelectCase = true;
                    // The six picture-property descriptors share one parser. The VideoProperties
                    // argument tells the handler which property the 16-bit value at 17..18 belongs
                    // to.
                    this.ParserVideoProperties(StreamID, buf, VideoProperties.Brightness);
                }
                if (! result_SelectCase && ((CTxTcp.PDDesc)PDdesc == CTxTcp.PDDesc.Response_Contrast)) {
                    result_SelectCase = true;
                    this.ParserVideoProperties(StreamID, buf, VideoProperties.Contrast);
                }
                if (! result_SelectCase && ((CTxTcp.PDDesc)PDdesc == CTxTcp.PDDesc.Response_Satuation)) {
                    result_SelectCase = true;
                    this.ParserVideoProperties(StreamID, buf, VideoProperties.Saturation);
                }
                if (! result_SelectCase && ((CTxTcp.PDDesc)PDdesc == CTxTcp.PDDesc.Response_Sharpness)) {
                    result_SelectCase = true;
                    this.ParserVideoProperties(StreamID, buf, VideoProperties.Sharpness);
                }
                if (! result_SelectCase && ((CTxTcp.PDDesc)PDdesc == CTxTcp.PDDesc.Response_Hue)) {
                    result_SelectCase = true;
                    this.ParserVideoProperties(StreamID, buf, VideoProperties.Hue);
                }
                if (! result_SelectCase && ((CTxTcp.PDDesc)PDdesc == CTxTcp.PDDesc.Response_Gamma)) {
                    result_SelectCase = true;
                    this.ParserVideoProperties(StreamID, buf, VideoProperties.Gamma);
                }
                if (! result_SelectCase && ((CTxTcp.PDDesc)PDdesc == CTxTcp.PDDesc.Video_Header)) {
                    result_SelectCase = true;
                    this.ParserVideoHeader(StreamID, buf);
                }
                if (! result_SelectCase && ((CTxTcp.PDDesc)PDdesc == CTxTcp.PDDesc.Video_Frame)) {
                    result_SelectCase = true;
                    // The frame is not decoded here; the whole joined message, header included,
                    // goes to OnVideoFrame.
                    this.ParserVideoFrame(StreamID, buf);
                }
                if (! result_SelectCase && ((CTxTcp.PDDesc)PDdesc == CTxTcp.PDDesc.Audio_Header)) {
                    result_SelectCase = true;
                    this.ParserAudioHeader(StreamID, buf);
                }
                if (! result_SelectCase && ((CTxTcp.PDDesc)PDdesc == CTxTcp.PDDesc.Audio_Frame)) {
                    result_SelectCase = true;
                    this.ParserAudioFrame(buf);
                }
                if (! result_SelectCase && ((CTxTcp.PDDesc)PDdesc == CTxTcp.PDDesc.AudioOutFrame)) {
                    result_SelectCase = true;
                    this.ParserAudioOutFrame(buf);
                }
                if (! result_SelectCase && ((CTxTcp.PDDesc)PDdesc == CTxTcp.PDDesc.OtherChannel)) {
                    result_SelectCase = true;
                    this.ParserOtherChannel(StreamID, buf);
                }
                if (! result_SelectCase && ((CTxTcp.PDDesc)PDdesc == CTxTcp.PDDesc.Response_FrameRate)) {
                    result_SelectCase = true;
                    this.ParserResponseFrameRate(StreamID, buf);
                }
                if (! result_SelectCase && ((CTxTcp.PDDesc)PDdesc == CTxTcp.PDDesc.Set_CameraName)) {
                    result_SelectCase = true;
                    this.ParserSetCameraName(buf);
                }
                if (! result_SelectCase && ((CTxTcp.PDDesc)PDdesc == CTxTcp.PDDesc.Set_SysTime)) {
                    result_SelectCase = true;
                    this.ParserSetSysTime(buf);
                }
                if (! result_SelectCase && ((CTxTcp.PDDesc)PDdesc == CTxTcp.PDDesc.SsuFrame)) {
                    result_SelectCase = true;
                    this.ParserSsuFrame(buf);
                }
                if (! result_SelectCase && ((CTxTcp.PDDesc)PDdesc == CTxTcp.PDDesc.Info_Data)) {
                    result_SelectCase = true;
                    // Info_Data bodies hold a variable list of items, and only one item kind is
                    // reported (see ParseInfoData).
                    this.ParseInfoData(buf);
                }
                if (! result_SelectCase && ((CTxTcp.PDDesc)PDdesc == CTxTcp.PDDesc.IVS)) {
                    result_SelectCase = true;
                    this.ParseIVS(buf);
                }
                if (! result_SelectCase && ((CTxTcp.PDDesc)PDdesc == CTxTcp.PDDesc.CardReader_Info)) {
                    result_SelectCase = true;
                    this.ParseCardReaderInfo(buf);
                }
                if (! result_SelectCase && ((CTxTcp.PDDesc)PDdesc == CTxTcp.PDDesc.MicroBlocks)) {
                    result_SelectCase = true;
                    this.ParseMicroBlocks(buf);
                }
                if (! result_SelectCase && ((CTxTcp.PDDesc)PDdesc == CTxTcp.PDDesc.Response_MAC_address)) {
                    result_SelectCase = true;
                    this.ParserLogin_Response_MAC_address(buf);
                }
                if (! result_SelectCase && ((CTxTcp.PDDesc)PDdesc == CTxTcp.PDDesc.RecordSetting)) {
                    result_SelectCase = true;
                    this.ParserRecordSetting(StreamID, buf);
                }
                if (! result_SelectCase && ((CTxTcp.PDDesc)PDdesc == CTxTcp.PDDesc.Notify_SensorAlarm)) {
                    result_SelectCase = true;
                    // Notify_SensorAlarm goes to ParserAlarm, while Alarm_Info and Record_Info
                    // lead to second-level dispatchers keyed on byte 17.
                    this.ParserAlarm(buf);
                }
                if (! result_SelectCase && ((CTxTcp.PDDesc)PDdesc == CTxTcp.PDDesc.Alarm_Info)) {
                    result_SelectCase = true;
                    this.ParserAlarmInfoDesc(buf);
                }
                if (! result_SelectCase && ((CTxTcp.PDDesc)PDdesc == CTxTcp.PDDesc.Record_Info)) {
                    result_SelectCase = true;
                    this.ParserRecordInfoDesc(buf);
                }
                if (! result_SelectCase && ((CTxTcp.PDDesc)PDdesc == CTxTcp.PDDesc.Play_Action2)) {
                    result_SelectCase = true;
                    // Play_Action2 messages are routed again on byte 17 by ParserPlayActionDesc.
                    this.ParserPlayActionDesc(buf);
                }
                if (! result_SelectCase && ((CTxTcp.PDDesc)PDdesc == CTxTcp.PDDesc.CMSSetting)) {
                    result_SelectCase = true;
                    this.ParserCMSSettings(StreamID, buf);
                }
                return;
            }
        }

        public event EH_MicroBlocks_Response OnMicroBlocksResponse
        {
            add { lock (this) {
                this._onMicroBlocksResponse = (EH_MicroBlocks_Response)Delegate.Combine(this._onMicroBlocksResponse, value);
            } }
            remove { lock (this) {
                this._onMicroBlocksResponse = (EH_MicroBlocks_Response)Delegate.Remove(this._onMicroBlocksResponse, value);
            } }
        }

        /// <summary>
        /// Reads a block map from offset 17 through BEMemoryStream. The fields are a mode byte that
        /// must be 2, a channel byte, 32-bit frame width and height, one-byte block width and
        /// height, and a 32-bit count followed by that many one-byte block values.
        /// </summary>
        private void ParseMicroBlocks(byte[] buf)
        {
            using (BEMemoryStream bsp = new BEMemoryStream(buf))
            {
                bsp.Seek(17L, SeekOrigin.Begin);
                int mode = bsp.ReadByte();
                // Any mode other than 2 ends parsing before anything is built or raised.
                if (mode != 2) return;
                CMicroBlocks info = new CMicroBlocks();
                info.ch = bsp.ReadByte();
                int width = bsp.ReadInt32();
                int height = bsp.ReadInt32();
                info.frameSize = new Size(width, height);
                byte w = (byte)bsp.ReadByte();
                byte h = (byte)bsp.ReadByte();
                info.blockSize = new Size(w, h);
                int valueSize = bsp.ReadInt32();
                // The count comes from the wire. It is refused when negative or larger than the
                // whole message, which keeps a corrupt value from driving a huge allocation.
                if (valueSize < 0 || valueSize > buf.Length) return;
                byte[] values = new byte[valueSize];
                bsp.Read(values, 0, values.Length);
                info.blockValues = new List<byte>(values);
                if (this._onMicroBlocksResponse != null)
                {
                    this._onMicroBlocksResponse.Invoke(info);
                }
            };
        }

        public event EH_CardReader_Response OnCardReaderResponse
        {
            add { lock (this) {
                this._onCardReaderResponse = (EH_CardReader_Response)Delegate.Combine(this._onCardReaderResponse, value);
            } }
            remove { lock (this) {
                this._onCardReaderResponse = (EH_CardReader_Response)Delegate.Remove(this._onCardReaderResponse, value);
            } }
        }

        /// <summary>
        /// Decodes card-reader replies from offset 17: a direction byte, a sub-function byte, then
        /// a sub-function body. A StringEncoding message only changes the stored encoding. A card
        /// event carries the user name, card id, a 16-bit reader number, a status byte and a
        /// six-byte timestamp, and raises OnCardReaderResponse.
        /// </summary>
        private void ParseCardReaderInfo(byte[] buf)
        {
            using (BEMemoryStream bsp = new BEMemoryStream(buf))
            {
                // The stored encoding is set on the reader before any string is read. A
                // StringEncoding reply therefore takes effect from the next card message, not this
                // one.
                bsp.Encoding = _cardStringEncoding;

                bsp.Seek(17L, SeekOrigin.Begin);
                DescDirections dir = (DescDirections)bsp.ReadByte();
                // Only response-direction messages are handled; any other direction returns at
                // once.
                if (dir != DescDirections.Response) return;

                CardSubFunc func = (CardSubFunc)bsp.ReadByte();
                switch (func)
                {
                    case CardSubFunc.StringEncoding:
                        CardStringEncodings cse = (CardStringEncodings)bsp.ReadByte();
                        switch (cse)
                        {
                            // The UTF8 code keeps UTF-8. Every other code, including values not in
                            // the enum, switches to Encoding.Default.
                            case CardStringEncodings.UTF8:
                                _cardStringEncoding = Encoding.UTF8;
                                break;
                            default:
                                _cardStringEncoding = Encoding.Default;
                                break;
                        }
                        break;
                    case CardSubFunc.CardNumber:
                    case CardSubFunc.CardNumberAndPic:
                        CCardReaderInfo info = new CCardReaderInfo();

                        info.UserName = bsp.ReadStringAndLength();
                        info.CardId = bsp.ReadStringAndLength();
                        info.ReaderNo = bsp.ReadUInt16();
                        info.CardState = (TxEnum.CardStatus)bsp.ReadByte();
                        // For a wrong PIN or an unknown card, the user name sent in the message is
                        // replaced by a fixed marker string. Other states keep the name as sent.
                        switch (info.CardState)
                        {
                            case TxEnum.CardStatus.Invalid_PIN:
                                info.UserName = "**PASSWORD ERROR**";
                                break;
                            case TxEnum.CardStatus.Invalid_Card:
                                info.UserName = "**CARD ERROR**";
                                break;
                        }

                        byte[] bDateTime = new byte[6];
                        bsp.Read(bDateTime, 0, bDateTime.Length);
                        // The six bytes are the year counted from 2000, then month, day, hour,
                        // minute and second. An out-of-range value such as month 0 makes the
                        // DateTime constructor throw ArgumentOutOfRangeException, so no event is
                        // raised for that message.
                        info.TrigTime = new DateTime(2000 + bDateTime[0], bDateTime[1], bDateTime[2], bDateTime[3], bDateTime[4], bDateTime[5]);
                        if (this._onCardReaderResponse != null) this._onCardReaderResponse(info);

                        break;
                }
            };
        }

        public event EH_CMSSettings OnCMSSettings
        {
            add { lock (this) {
                this._onCMSSettings = (EH_CMSSettings)Delegate.Combine(this._onCMSSettings, value);
            } }
            remove { lock (this) {
                this._onCMSSettings = (EH_CMSSettings)Delegate.Remove(this._onCMSSettings, value);
            } }
        }

        /// <summary>
        /// Decodes a CMS settings reply. Byte 17 must be 2 and byte 18 a defined CMSSettingsMode,
        /// otherwise nothing is raised. Single-setting modes carry their value from 19, while
        /// All_Settings carries a list of mode/value pairs. Only the fields named in the message
        /// are set; the rest keep whatever new CMSSettings() gives them.
        /// </summary>
        private void ParserCMSSettings(StreamIDs strmID, byte[] buf)
        {
            if (buf[17] == 2)
            {
                if (Enum.IsDefined(typeof(CMSSettingsMode), buf[18]))
                {
                    CMSSettingsMode mode = (CMSSettingsMode)buf[18];
                    CMSSettings info = new CMSSettings();
                    // Flags are true only when the byte is 1, the volume is the raw byte, and
                    // MappingNo and SensorPreset are signed big-endian 16-bit values at 19..20.
                    switch (mode)
                    {
                        case CMSSettingsMode.Sensor_Installed:
                            info.Sensor_Installed = buf[19] == 1;
                            break;
                        case CMSSettingsMode.PTZ_Enabled:
                            info.PTZ_Enabled = buf[19] == 1;
                            break;
                        case CMSSettingsMode.AudioIn_Enabled:
                            info.AudioIn_Enabled = buf[19] == 1;
                            break;
                        case CMSSettingsMode.AudioOut_Enabled:
                            info.AudioOut_Enabled = buf[19] == 1;
                            break;
                        case CMSSettingsMode.DNS_Reg_Enabled:
                            info.DNS_Register_Enabled = buf[19] == 1;
                            break;
                        case CMSSettingsMode.AudioIn_Volumn:
                            info.AudioIn_Volumn = buf[19];
                            break;
                        case CMSSettingsMode.MappingNo:
                            info.MappingNo = BitConverter.ToInt16(new byte[]{buf[20], buf[19]}, 0);
                            break;
                        case CMSSettingsMode.SensorPreset:
                            info.SensorPreset = BitConverter.ToInt16(new byte[]{buf[20], buf[19]}, 0);
                            break;
                        case CMSSettingsMode.All_Settings:
                            // buf[19] items follow from offset 20, each a mode byte followed by
                            // one value byte, or by two for MappingNo and SensorPreset. Example:
                            // count 2 with [PTZ_Enabled, 1][MappingNo, 0x00, 0x05] sets
                            // PTZ_Enabled true and MappingNo 5, moving i from 20 to 22 to 25.
                            int itemCnt = buf[19];
                            int i = 20;
                            for (int j = 0; j < itemCnt; j++) {
                                CMSSettingsMode mode2 = (CMSSettingsMode)buf[i]; i++;
                                switch (mode2)
                                {
                                    case CMSSettingsMode.Sensor_Installed:
                                        info.Sensor_Installed = buf[i] == 1; i++;
                                        break;
                                    case CMSSettingsMode.PTZ_Enabled:
                                        info.PTZ_Enabled = buf[i] == 1;i++;
                                        break;
                                    case CMSSettingsMode.AudioIn_Enabled:
                                        info.AudioIn_Enabled = buf[i] == 1;i++;
                                        break;
                                    case CMSSettingsMode.AudioOut_Enabled:
                                        info.AudioOut_Enabled = buf[i] == 1;i++;
                                        break;
                                    case CMSSettingsMode.DNS_Reg_Enabled:
                                        info.DNS_Register_Enabled = buf[i] == 1;i++;
                                        break;
                                    case CMSSettingsMode.AudioIn_Volumn:
                                        info.AudioIn_Volumn = buf[i];i++;
                                        break;
                                    case CMSSettingsMode.MappingNo:
                                        info.MappingNo = BitConverter.ToInt16(new byte[] { buf[i+1], buf[i] }, 0);
                                        i+=2;
                                        break;
                                    case CMSSettingsMode.SensorPreset:
                                        info.SensorPreset = BitConverter.ToInt16(new byte[] { buf[i + 1], buf[i] }, 0);
                                        i+=2;
                                        break;
                                }
                            }
                            break;
                    }

                    // One event carries either the single setting or the merged list, tagged with
                    // the stream from offset 6.
                    if (this._onCMSSettings != null) this._onCMSSettings(strmID, info);
                }
            }
        }

        public event EH_SetCameraName OnSetCameraName
        {
            add { lock (this) {
                this._onSetCameraName = (EH_SetCameraName)Delegate.Combine(this._onSetCameraName, value);
            } }
            remove { lock (this) {
                this._onSetCameraName = (EH_SetCameraName)Delegate.Remove(this._onSetCameraName, value);
            } }
        }

        /// <summary>
        /// The name length is the byte at 17 and the UTF-8 name follows from 18. A length of 0
        /// still raises the event, with an empty name.
        /// </summary>
        private void ParserSetCameraName(byte[] buf)
        {
            string cameraName = "";
            int iNameLen = buf[17];
            if (iNameLen > 0) cameraName = Encoding.UTF8.GetString(buf, 18, iNameLen);
            if (this._onSetCameraName != null) this._onSetCameraName(cameraName);
        }

        public event EH_SetSystemTime OnSetSystemTime
        {
            add { lock (this) {
                this._onSetSystemTime = (EH_SetSystemTime)Delegate.Combine(this._onSetSystemTime, value);
            } }
            remove { lock (this) {
                this._onSetSystemTime = (EH_SetSystemTime)Delegate.Remove(this._onSetSystemTime, value);
            } }
        }

        /// <summary>
        /// Body layout: UTC timestamp 17..20, signed 16-bit UTC offset 21..22, daylight start
        /// 23..26, daylight end 27..30, daylight offset 31..32, enable byte 33, and a 32-byte
        /// time-zone name at 34..65. All multi-byte fields are big-endian.
        /// </summary>
        private void ParserSetSysTime(byte[] buf)
        {
            int start = 17;
            uint Timestamp = BitConverter.ToUInt32(new byte[]
			{
				buf[start + 3],
				buf[start + 2],
				buf[start + 1],
				buf[start]
			}, 0);
            start += 4;
            short timeZoneSet = BitConverter.ToInt16(new byte[]
			{
				buf[start + 1],
				buf[start]
			}, 0);
            start += 2;
            uint daylightTimestamp = BitConverter.ToUInt32(new byte[]
			{
				buf[start + 3],
				buf[start + 2],
				buf[start + 1],
				buf[start]
			}, 0);
            start += 4;
            uint daylightTimestamp2 = BitConverter.ToUInt32(new byte[]
			{
				buf[start + 3],
				buf[start + 2],
				buf[start + 1],
				buf[start]
			}, 0);
            start += 4;
            ushort daylightOffset = BitConverter.ToUInt16(new byte[]
			{
				buf[start + 1],
				buf[start]
			}, 0);
            start += 2;
            bool daylightEnable = buf[start] != 0;
            start++;
            byte[] nTimeZoneName = new byte[32];
            Array.Copy(buf, start, nTimeZoneName, 0, 32);
            // The fixed 32-byte name is decoded as ASCII and its NUL padding removed, so a short
            // name such as UTC comes back without trailing zero characters.
            string str2 = Encoding.ASCII.GetString(nTimeZoneName, 0, 32).Replace("\0", "");
            if (this._onSetSystemTime != null)
            {
                NVRSysTime info = default(NVRSysTime);
                // Timestamps become DateTime values through CNVRTime.TimeStampToDateTime. The
                // offsets and the enable flag are passed on as sent.
                info.UTCTime = CNVRTime.TimeStampToDateTime(Timestamp);
                info.UTCOffset = timeZoneSet;
                info.DaylightStartTime = CNVRTime.TimeStampToDateTime(daylightTimestamp);
                info.DaylightEndTime = CNVRTime.TimeStampToDateTime(daylightTimestamp2);
                info.DaylightOffset = daylightOffset;
                info.DaylightEnabled = daylightEnable;
                info.TimeZoneID = str2;
                if (this._onSetSystemTime != null)
                {
                    this._onSetSystemTime(info);
                }
            }
        }

        public event EH_ResponseFrameRate OnResponseFrameRate
        {
            add { lock (this) {
                this._onResponseFrameRate = (EH_ResponseFrameRate)Delegate.Combine(this._onResponseFrameRate, value);
            } }
            remove { lock (this) {
                this._onResponseFrameRate = (EH_ResponseFrameRate)Delegate.Remove(this._onResponseFrameRate, value);
            } }
        }

        /// <summary>
        /// The frame rate is the signed big-endian 16-bit value at 17..18, reported with the stream
        /// from offset 6.
        /// </summary>
        private void ParserResponseFrameRate(StreamIDs strmID, byte[] buf)
        {
            short frmRate = BitConverter.ToInt16(new byte[]
			{
				buf[18],
				buf[17]
			}, 0);
            if (this._onResponseFrameRate != null)
            {
                this._onResponseFrameRate(strmID, frmRate);
            }
        }

        public event EH_OtherChannel OnOtherChannel
        {
            add { lock (this) {
                this._onOtherChannel = (EH_OtherChannel)Delegate.Combine(this._onOtherChannel, value);
            } }
            remove { lock (this) {
                this._onOtherChannel = (EH_OtherChannel)Delegate.Remove(this._onOtherChannel, value);
            } }
        }

        /// <summary>
        /// Describes an extra channel: a flag at 17 that must be 1, the channel id at 18, then
        /// big-endian 32-bit width 19..22, height 23..26, bit rate 27..30 and I/P interval 31..34,
        /// and an interlace byte at 35 that counts as true when non-zero.
        /// </summary>
        private void ParserOtherChannel(StreamIDs strmID, byte[] buf)
        {
            int start = 17;
            // A flag other than 1 means no channel description follows, and nothing is raised.
            if (buf[start] == 1)
            {
                start++;
                OtherChannelInfo channelInfo = default(OtherChannelInfo);
                channelInfo.ChannelID = (OtherChannelID)buf[start];
                start++;
                channelInfo.Width = BitConverter.ToInt32(new byte[]
                {
                    buf[start + 3],
                    buf[start + 2],
                    buf[start + 1],
                    buf[start]
                }, 0);
                start += 4;
                channelInfo.Height = BitConverter.ToInt32(new byte[]
                {
                    buf[start + 3],
                    buf[start + 2],
                    buf[start + 1],
                    buf[start]
                }, 0);
                start += 4;
                channelInfo.BitRate = BitConverter.ToInt32(new byte[]
			    {
				    buf[start + 3],
				    buf[start + 2],
				    buf[start + 1],
				    buf[start]
			    }, 0);
                start += 4;
                channelInfo.IPInterval = BitConverter.ToInt32(new byte[]
			    {
				    buf[start + 3],
				    buf[start + 2],
				    buf[start + 1],
				    buf[start]
			    }, 0);
                start += 4;
                channelInfo.Interlace = buf[start] > 0;
                start ++;

                if (this._onOtherChannel != null)
                {
                    this._onOtherChannel(strmID, channelInfo);
                }
            }
        }

        public event EH_IVSAlarm OnIVSAlarm
        {
            add { lock (this) {
                this._onIVSAlarm = (EH_IVSAlarm)Delegate.Combine(this._onIVSAlarm, value);
            } }
            remove { lock (this) {
                this._onIVSAlarm = (EH_IVSAlarm)Delegate.Remove(this._onIVSAlarm, value);
            } }
        }

        public event EH_MotionEnhancedAlarm OnMotionEnhancedAlarm
        {
            add { lock (this) {
                this._onMotionEnhancedAlarm = (EH_MotionEnhancedAlarm)Delegate.Combine(this._onMotionEnhancedAlarm, value);
            } }
            remove { lock (this) {
                this._onMotionEnhancedAlarm = (EH_MotionEnhancedAlarm)Delegate.Remove(this._onMotionEnhancedAlarm, value);
            } }
        }

        /// <summary>
        /// Byte 17 selects the alarm kind. The alarm object decodes itself from the buffer starting
        /// at offset 18, and any other function code is ignored.
        /// </summary>
        private void ParseIVS(byte[] buf)
        {
            switch ((TxEnum.IVSFunctionCodes)buf[17])
            {
                case TxEnum.IVSFunctionCodes.IVS_Alarm_Response:
                    {
                        CIVSAlarm eof2 = new CIVSAlarm(buf, 18);
                        if (this._onIVSAlarm != null)
                        {
                            this._onIVSAlarm(eof2);
                        }
                        break;
                    }
                case TxEnum.IVSFunctionCodes.MotionEnhanced_Alarm_Response:
                    {
                        CMotionEnhancedAlarm eof = new CMotionEnhancedAlarm(buf, 18);
                        if (this._onMotionEnhancedAlarm != null)
                        {
                            this._onMotionEnhancedAlarm(eof);
                        }
                        break;
                    }
            }
        }

        public event EH_Alarm OnAlarm
        {
            add { lock (this) {
                this._onAlarm = (EH_Alarm)Delegate.Combine(this._onAlarm, value);
            } }
            remove { lock (this) {
                this._onAlarm = (EH_Alarm)Delegate.Remove(this._onAlarm, value);
            } }
        }

        /// <summary>
        /// Decodes a sensor-alarm notice. Byte 17 must be 1, byte 18 gives the kind, byte 19 the
        /// channel, and from byte 20 come either an on/off byte or the motion rectangles.
        /// </summary>
        private void ParserAlarm(byte[] buf)
        {
            AlarmInfo info = default(AlarmInfo);
            bool bAlarm = buf[17] == 1;
            if (bAlarm)
            {
                info.ChannelID = buf[19];
                // A kind other than 1, 2 or 3 still raises OnAlarm, with Type, IsAlarmOn and
                // RectList left at their default values.
                switch (buf[18])
                {
                    case 1: // sensor
                        info.Type = TxEnum.AlarmLogType.Sensor;
                        info.IsAlarmOn = (buf[20] > 0);
                        break;
                    case 2: // motion   
                        info.Type = TxEnum.AlarmLogType.Motion;
                        // Motion counts as on when at least one of the four rectangle slots is
                        // non-zero.
                        info.RectList = this.SetMotionRec(buf);
                        info.IsAlarmOn = (info.RectList.Count > 0);
                        break;
                    case 3: // Video Loss   
                        info.Type = TxEnum.AlarmLogType.VLoss;
                        info.IsAlarmOn = (buf[20] > 0);
                        break;
                }
                if (this._onAlarm != null)
                {
                    this._onAlarm(info);
                }
            }
        }

        /// <summary>
        /// Reads four 8-byte slots at offsets 20..51, each made of signed big-endian 16-bit left,
        /// top, right and bottom values. A slot of four zeros is skipped, and the others become
        /// Rectangle(left, top, right - left, bottom - top). Example: 10, 20, 110, 70 gives a
        /// rectangle at (10, 20) of size 100 by 50.
        /// </summary>
        private List<Rectangle> SetMotionRec(byte[] buf) {
            List<Rectangle> motionRec = new List<Rectangle>();
            for (int i = 20; i < 52; i += 8)
            {
                short num2 = BitConverter.ToInt16(new byte[] { buf[i + 1], buf[i] }, 0);
                short num3 = BitConverter.ToInt16(new byte[] { buf[i + 3], buf[i + 2] }, 0);
                short num4 = BitConverter.ToInt16(new byte[] { buf[i + 5], buf[i + 4] }, 0);
                short num5 = BitConverter.ToInt16(new byte[] { buf[i + 7], buf[i + 6] }, 0);
                if (((num2 != 0) || (num3 != 0)) || ((num4 != 0) || (num5 != 0)))
                {
                    motionRec.Add(new Rectangle((int)num2, (int)num3, num4 - num2, num5 - num3));
                }
            }
            return motionRec;
        }

        public event EH_ResponseResolution OnResponseResolution
        {
            add { lock (this) {
                this._onResponseResolution = (EH_ResponseResolution)Delegate.Combine(this._onResponseResolution, value);
            } }
            remove { lock (this) {
                this._onResponseResolution = (EH_ResponseResolution)Delegate.Remove(this._onResponseResolution, value);
            } }
        }

        /// <summary>
        /// Width 17..20 and height 21..24 are big-endian 32-bit values, and the frame rate is a
        /// signed big-endian 16-bit value at 25..26; all three go out with the stream from offset
        /// 6.
        /// </summary>
        private void ParserResponseResolution(StreamIDs strmID, byte[] buf)
        {
            int start = 17;
            int width = BitConverter.ToInt32(new byte[]
			{
				buf[start + 3],
				buf[start + 2],
				buf[start + 1],
				buf[start]
			}, 0);
            start += 4;
            int height = BitConverter.ToInt32(new byte[]
			{
				buf[start + 3],
				buf[start + 2],
				buf[start + 1],
				buf[start]
			}, 0);
            start += 4;

            short frmRate = BitConverter.ToInt16(new byte[]
			{
				buf[start + 1],
				buf[start]
			}, 0);
            start += 2;
            if (this._onResponseResolution != null)
            {
                this._onResponseResolution(strmID, width, height, frmRate);
            }
        }

        public event EH_RecordSetting OnRecordSetting
        {
            add { lock (this) {
                this._onRecordSetting = (EH_RecordSetting)Delegate.Combine(this._onRecordSetting, value);
            } }
            remove { lock (this) {
                this._onRecordSetting = (EH_RecordSetting)Delegate.Remove(this._onRecordSetting, value);
            } }
        }

        /// <summary>
        /// A reply with byte 17 equal to 2 carries the frames-per-second byte at 18 and the quality
        /// byte at 19. Any other value at 17 raises nothing.
        /// </summary>
        private void ParserRecordSetting(StreamIDs strmID, byte[] buf)
        {
            if (buf[17] == 2)
            {
                int start = 18;
                byte framesPerSecond = buf[start];
                start++;
                byte quality = buf[start];
                start++;
                if (this._onRecordSetting != null)
                {
                    this._onRecordSetting(strmID, framesPerSecond, quality);
                }
            }
        }

        public event EH_VideoFrame OnVideoFrame
        {
            add { lock (this) {
                this._onVideoFrame = (EH_VideoFrame)Delegate.Combine(this._onVideoFrame, value);
            } }
            remove { lock (this) {
                this._onVideoFrame = (EH_VideoFrame)Delegate.Remove(this._onVideoFrame, value);
            } }
        }

        /// <summary>
        /// No decoding happens here; the handler receives the whole joined buffer and the stream
        /// id.
        /// </summary>
        private void ParserVideoFrame(StreamIDs strmID, byte[] buf)
        {
            if (this._onVideoFrame != null)
            {
                this._onVideoFrame(strmID, buf);
            }
        }

        public event EH_SsuFrame OnSsuFrame
        {
            add { lock (this) {
                this._onSsuFrame = (EH_SsuFrame)Delegate.Combine(this._onSsuFrame, value);
            } }
            remove { lock (this) {
                this._onSsuFrame = (EH_SsuFrame)Delegate.Remove(this._onSsuFrame, value);
            } }
        }

        /// <summary>
        /// Reads the id at 17, a signed big-endian length at 18..21 and data from 22. A negative
        /// length, or one that runs past the buffer, drops the message. Otherwise exactly that many
        /// bytes are copied out. Example: a 30-byte buffer with length 8 copies bytes 22..29, while
        /// length 9 is refused.
        /// </summary>
        private void ParserSsuFrame(byte[] buf) {
            int start = 17;
            byte id = buf[start];
            start++;
            int length = BitConverter.ToInt32(new byte[]
			{
				buf[start + 3],
				buf[start + 2],
				buf[start + 1],
				buf[start]
			}, 0);
            start += 4;

            if (length < 0 || length > buf.Length - start)
            {
                return;
            }
			byte[] frameBuf = new byte[length];
            Array.Copy(buf, start, frameBuf, 0, length);
            if (this._onSsuFrame != null)
            {
                this._onSsuFrame(id, frameBuf);
            }
        }

        public event EH_AudioHeader OnAudioHeader
        {
            add { lock (this) {
                this._onAudioHeader = (EH_AudioHeader)Delegate.Combine(this._onAudioHeader, value);
            } }
            remove { lock (this) {
                this._onAudioHeader = (EH_AudioHeader)Delegate.Remove(this._onAudioHeader, value);
            } }
        }

        /// <summary>
        /// Layout, all big-endian: FccType 17..20, FccHandler 21..24, Priority 25..26, Language
        /// 27..28, StreamId 29..32, Channels 33..34, BitsPerSample 35..36.
        /// </summary>
        private void ParserAudioHeader(StreamIDs strmID, byte[] buf)
        {
            AudioHeaderInfo info = default(AudioHeaderInfo);
            int start = 17;
            info.FccType = BitConverter.ToInt32(new byte[]
			{
				buf[start + 3],
				buf[start + 2],
				buf[start + 1],
				buf[start]
			}, 0);
            start += 4;
            info.FccHandler = BitConverter.ToInt32(new byte[]
			{
				buf[start + 3],
				buf[start + 2],
				buf[start + 1],
				buf[start]
			}, 0);
            start += 4;
            info.Priority = BitConverter.ToInt16(new byte[]
			{
				buf[start + 1],
				buf[start]
			}, 0);
            start += 2;
            info.Language = BitConverter.ToInt16(new byte[]
			{
				buf[start + 1],
				buf[start]
			}, 0);
            start += 2;
            info.StreamId = BitConverter.ToInt32(new byte[]
			{
				buf[start + 3],
				buf[start + 2],
				buf[start + 1],
				buf[start]
			}, 0);
            start += 4;
            info.Channels = BitConverter.ToInt16(new byte[]
			{
				buf[start + 1],
				buf[start]
			}, 0);
            start += 2;
            info.BitsPerSample = BitConverter.ToInt16(new byte[]
			{
				buf[start + 1],
				buf[start]
			}, 0);
            start += 2;
            if (this._onAudioHeader != null)
            {
                this._onAudioHeader(strmID, info);
            }
        }

        public event EH_AudioFrame OnAudioFrame
        {
            add { lock (this) {
                this._onAudioFrame = (EH_AudioFrame)Delegate.Combine(this._onAudioFrame, value);
            } }
            remove { lock (this) {
                this._onAudioFrame = (EH_AudioFrame)Delegate.Remove(this._onAudioFrame, value);
            } }
        }

        /// <summary>
        /// When the machine configuration disables audio input, frames are dropped before any
        /// handler sees them. Otherwise the whole message, header included, is passed on.
        /// </summary>
        private void ParserAudioFrame(byte[] buf)
        {
            if (CGlobal.ConfigMachine.DisableAudioIn)
            {
                return;
            }
            if (this._onAudioFrame != null)
            {
                this._onAudioFrame(buf);
            }
        }

        public event EH_AudioOutFrame OnAudioOutFrame
        {
            add { lock (this) {
                this._onAudioOutFrame = (EH_AudioOutFrame)Delegate.Combine(this._onAudioOutFrame, value);
            } }
            remove { lock (this) {
                this._onAudioOutFrame = (EH_AudioOutFrame)Delegate.Remove(this._onAudioOutFrame, value);
            } }
        }

        /// <summary>
        /// Public, unlike the other parsers, so a caller can pass a buffer to it directly. The
        /// length is an unsigned big-endian 16-bit value at 21..22 and the data begins at 23; bytes
        /// 17..20 are not read. A length past the buffer end drops the frame, and the unsigned type
        /// rules out negative lengths.
        /// </summary>
        public void ParserAudioOutFrame(byte[] buf)
        {
            int start = 21;
            ushort num2 = BitConverter.ToUInt16(new byte[]
			{
				buf[start + 1],
				buf[start]
			}, 0);
            start += 2;
            if (num2 > buf.Length - start)
            {
                return;
            }
            byte[] dst = new byte[num2];
            Array.Copy(buf, start, dst, 0, dst.Length);
            if (this._onAudioOutFrame != null)
            {
                this._onAudioOutFrame(dst);
            }
        }

        public event EH_VideoHeader OnVideoHeader
        {
            add { lock (this) {
                this._onVideoHeader = (EH_VideoHeader)Delegate.Combine(this._onVideoHeader, value);
            } }
            remove { lock (this) {
                this._onVideoHeader = (EH_VideoHeader)Delegate.Remove(this._onVideoHeader, value);
            } }
        }

        /// <summary>
        /// Layout, all big-endian: FccType 17, FccHandler 21, Priority 25 (16-bit), SamplePerSec 27
        /// (16-bit), Quality 29, SampleSize 33, Stream_Id 37, Width 41, Height 45, Interlace byte
        /// 49, BitCount 50 (16-bit), Compression 52, SizeImage 56..59.
        /// </summary>
        private void ParserVideoHeader(StreamIDs strmID, byte[] buf)
        {
            VideoHeaderInfo info = default(VideoHeaderInfo);
            int start = 17;
            info.FccType = BitConverter.ToInt32(new byte[]
			{
				buf[start + 3],
				buf[start + 2],
				buf[start + 1],
				buf[start]
			}, 0);
            start += 4;
            info.FccHandler = BitConverter.ToInt32(new byte[]
			{
				buf[start + 3],
				buf[start + 2],
				buf[start + 1],
				buf[start]
			}, 0);
            start += 4;
            info.Priority = BitConverter.ToInt16(new byte[]
			{
				buf[start + 1],
				buf[start]
			}, 0);
            start += 2;
            info.SamplePerSec = BitConverter.ToInt16(new byte[]
			{
				buf[start + 1],
				buf[start]
			}, 0);
            start += 2;
            info.Quality = BitConverter.ToInt32(new byte[]
			{
				buf[start + 3],
				buf[start + 2],
				buf[start + 1],
				buf[start]
			}, 0);
            start += 4;
            info.SampleSize = BitConverter.ToInt32(new byte[]
			{
				buf[start + 3],
				buf[start + 2],
				buf[start + 1],
				buf[start]
			}, 0);
            start += 4;
            info.Stream_Id = BitConverter.ToInt32(new byte[]
			{
				buf[start + 3],
				buf[start + 2],
				buf[start + 1],
				buf[start]
			}, 0);
            start += 4;
            info.Width = BitConverter.ToInt32(new byte[]
			{
				buf[start + 3],
				buf[start + 2],
				buf[start + 1],
				buf[start]
			}, 0);
            start += 4;
            info.Height = BitConverter.ToInt32(new byte[]
			{
				buf[start + 3],
				buf[start + 2],
				buf[start + 1],
				buf[start]
			}, 0);
            start += 4;
            // Any non-zero byte counts as interlaced.
            info.Interlace = buf[start] > 0;
            start ++;
            info.BitCount = BitConverter.ToInt16(new byte[]
			{
				buf[start + 1],
				buf[start]
			}, 0);
            start += 2;
            info.Compression = BitConverter.ToInt32(new byte[]
			{
				buf[start + 3],
				buf[start + 2],
				buf[start + 1],
				buf[start]
			}, 0);
            start += 4;
            info.SizeImage = BitConverter.ToInt32(new byte[]
			{
				buf[start + 3],
				buf[start + 2],
				buf[start + 1],
				buf[start]
			}, 0);
            start += 4;
            if (this._onVideoHeader != null)
            {
                this._onVideoHeader(strmID, info);
            }
        }

        public event EH_VideoProperties OnVideoProperty
        {
            add { lock (this) {
                this._onVideoProperty = (EH_VideoProperties)Delegate.Combine(this._onVideoProperty, value);
            } }
            remove { lock (this) {
                this._onVideoProperty = (EH_VideoProperties)Delegate.Remove(this._onVideoProperty, value);
            } }
        }

        /// <summary>
        /// The property value is an unsigned big-endian 16-bit number at 17..18, widened to int.
        /// Example: 0x01 0x2C gives 300.
        /// </summary>
        private void ParserVideoProperties(StreamIDs strmID, byte[] buf, VideoProperties prop)
        {
            int num2 = (int)BitConverter.ToUInt16(new byte[]
			{
				buf[18],
				buf[17]
			}, 0);
            if (this._onVideoProperty != null)
            {
                this._onVideoProperty(strmID, prop, num2);
            }
        }

        public event EH_VerInfo OnVerInfo
        {
            add { lock (this) {
                this._onVerInfo = (EH_VerInfo)Delegate.Combine(this._onVerInfo, value);
            } }
            remove { lock (this) {
                this._onVerInfo = (EH_VerInfo)Delegate.Remove(this._onVerInfo, value);
            } }
        }

        /// <summary>
        /// When byte 17 is 1, bytes 18..21 are reversed and read as an unsigned 32-bit version.
        /// Example: 0x01 0x02 0x03 0x04 gives 0x01020304. Any other value at 17 raises nothing.
        /// </summary>
        private void ParserVersionInfo(byte[] buf)
        {
            if (buf[17] == 1)
            {
                byte[] value = new byte[4];
                Array.Copy(buf, 18, value, 0, 4);
                Array.Reverse(value);
                uint version = BitConverter.ToUInt32(value, 0);
                if (this._onVerInfo != null)
                {
                    this._onVerInfo(version);
                }
            }
        }

        public event EH_ResponseCameraName OnResponseCameraName
        {
            add { lock (this) {
                this._onResponseCameraName = (EH_ResponseCameraName)Delegate.Combine(this._onResponseCameraName, value);
            } }
            remove { lock (this) {
                this._onResponseCameraName = (EH_ResponseCameraName)Delegate.Remove(this._onResponseCameraName, value);
            } }
        }

        /// <summary>
        /// The length byte is at 17 and the UTF-8 name follows from 18. The raw stream byte at
        /// offset 6 is passed along so the handler knows which channel the name belongs to.
        /// </summary>
        private void ParserResponse_CameraName(byte[] buf)
        {
            int iNameLen = (int)buf[17];
            string cameraName = "";
            if (iNameLen > 0) cameraName = Encoding.UTF8.GetString(buf, 18, iNameLen);
            if (this._onResponseCameraName != null)
            {
                this._onResponseCameraName(buf[6], cameraName);
            }
        }

        public event EH_ResponseFirmwareVer OnResponseFirmwareVer
        {
            add { lock (this) {
                this._onResponseFirmwareVer = (EH_ResponseFirmwareVer)Delegate.Combine(this._onResponseFirmwareVer, value);
            } }
            remove { lock (this) {
                this._onResponseFirmwareVer = (EH_ResponseFirmwareVer)Delegate.Remove(this._onResponseFirmwareVer, value);
            } }
        }

        /// <summary>
        /// An ASCII string of buf[17] bytes from 18. A zero length raises nothing, unlike the
        /// camera-name parsers, which raise an empty name.
        /// </summary>
        private void ParserResponseFirmwareVer(byte[] buf)
        {
            int ver_Len = (int)buf[17];
            if (ver_Len > 0)
            {
                string ver = Encoding.ASCII.GetString(buf, 18, ver_Len);
                if (this._onResponseFirmwareVer != null)
                {
                    this._onResponseFirmwareVer(ver);
                }
            }
        }

        public event EH_LoginResponse OnLoginResponse
        {
            add { lock (this) {
                this._onLoginResponse = (EH_LoginResponse)Delegate.Combine(this._onLoginResponse, value);
            } }
            remove { lock (this) {
                this._onLoginResponse = (EH_LoginResponse)Delegate.Remove(this._onLoginResponse, value);
            } }
        }

        /// <summary>
        /// A 0 at byte 17 means the login succeeded; any non-zero code is reported as failure.
        /// </summary>
        private void ParserLogin_Response(byte[] buf)
        {
            bool loginSuccess = 0 == buf[17];
            if (this._onLoginResponse != null)
            {
                this._onLoginResponse(loginSuccess);
            }
        }

        public event EH_ResponseMACAddress OnResponseMACAddress
        {
            add { lock (this) {
                this._onResponseMACAddress = (EH_ResponseMACAddress)Delegate.Combine(this._onResponseMACAddress, value);
            } }
            remove { lock (this) {
                this._onResponseMACAddress = (EH_ResponseMACAddress)Delegate.Remove(this._onResponseMACAddress, value);
            } }
        }

        /// <summary>
        /// Bytes 17..22 become twelve upper-case hex digits with no separators; for example 00 1A
        /// 2B 3C 4D 5E gives 001A2B3C4D5E. The byte at 23 is passed alongside.
        /// </summary>
        private void ParserLogin_Response_MAC_address(byte[] buf)
        {
            int start = 17;
            string mac = buf[start].ToString("X2") + buf[start + 1].ToString("X2") + buf[start + 2].ToString("X2") + buf[start + 3].ToString("X2") + buf[start + 4].ToString("X2") + buf[start + 5].ToString("X2");
            start += 6;
            if (this._onResponseMACAddress != null)
            {
                this._onResponseMACAddress(mac, buf[start]);
            }
        }

        public event EH_Login OnLoginRequest
        {
            add { lock (this) {
                this._onLoginRequest = (EH_Login)Delegate.Combine(this._onLoginRequest, value);
            } }
            remove { lock (this) {
                this._onLoginRequest = (EH_Login)Delegate.Remove(this._onLoginRequest, value);
            } }
        }

        /// <summary>
        /// Reads a length-prefixed ASCII user name from 17, then a length-prefixed ASCII password
        /// right after it. Example: 3 at 17 puts the name at 18..20, the password length at 21 and
        /// the password from 22. A zero length leaves that string empty and skips only the length
        /// byte.
        /// </summary>
        private void ParserLogin_Request(byte[] buf)
        {
            string szUser = "";
            string szPass = "";
            int start = 17;
            int usr_Len = buf[start];
            start++;
            if (usr_Len > 0)
            {
                szUser = Encoding.ASCII.GetString(buf, start, usr_Len);
                start += usr_Len;
            }
            int pwd_Len = buf[start];
            start++;
            if (pwd_Len > 0)
            {
                szPass = Encoding.ASCII.GetString(buf, start, pwd_Len);
                start += pwd_Len;
            }
            // The third argument is fixed to false; nothing in the message sets it.
            bool bMJpeg = false;
            if (this._onLoginRequest != null)
            {
                this._onLoginRequest(szUser, szPass, bMJpeg);
            }
        }

        public event EH_ResponseInfoData_VideoNeedFilter OnVideoNeedFilter
        {
            add { lock (this) {
                this._onVideoNeedFilter = (EH_ResponseInfoData_VideoNeedFilter)Delegate.Combine(this._onVideoNeedFilter, value);
            } }
            remove { lock (this) {
                this._onVideoNeedFilter = (EH_ResponseInfoData_VideoNeedFilter)Delegate.Remove(this._onVideoNeedFilter, value);
            } }
        }

        /// <summary>
        /// Byte 17 must be 1 and byte 18 gives the item count. Items start at 19, each a code byte
        /// followed by a body whose size depends on the code. The stream position can advance only
        /// by knowing each code's size, so most cases read their body and discard it.
        /// </summary>
        private void ParseInfoData(byte[] buf)
        {
            if (buf[17] != 1)
            {
                return;
            }
            byte infoCount = buf[18];

            using (MemoryStream ms = new MemoryStream(buf, 19, buf.Length - 19))
            {
                for (byte i = 0; i < infoCount; i++)
                {
                    CTxTcp.InfoDataCodes infoCodeType = (CTxTcp.InfoDataCodes)((byte)ms.ReadByte());
                    switch (infoCodeType)
                    {
                        case CTxTcp.InfoDataCodes.CameraMode:
                        case CTxTcp.InfoDataCodes.NoiseReduction:
                        case CTxTcp.InfoDataCodes.PicLevel:
                        case CTxTcp.InfoDataCodes.BitrateMode:
                        case CTxTcp.InfoDataCodes.AutoSource:
                        case CTxTcp.InfoDataCodes.BWYDC:
                        case CTxTcp.InfoDataCodes.IRCutMode:
                        case CTxTcp.InfoDataCodes.ImageOrientation:
                        case CTxTcp.InfoDataCodes.CurSensorMode:
                        case CTxTcp.InfoDataCodes.Shutter:
                        case CTxTcp.InfoDataCodes.BacklightControl:
                        case CTxTcp.InfoDataCodes.NightShutter:
                        case CTxTcp.InfoDataCodes.FishEyeMode:
                        case CTxTcp.InfoDataCodes.LowFrameRate:
                        case CTxTcp.InfoDataCodes.CurDayNightMode:
                        case CTxTcp.InfoDataCodes.DayNightSelectMode:
                        // Each of these codes has a one-byte body.
                        case CTxTcp.InfoDataCodes.YingResponse: 
                            ms.ReadByte();
                            break;
                        // A big-endian 32-bit count follows, then 16 bytes per entry; the loop
                        // also stops at the end of the stream, so an oversized count cannot run
                        // past it.
                        case CTxTcp.InfoDataCodes.CameraMask:
                            {
                                byte[] bytes = new byte[4];
                                ms.Read(bytes, 0, bytes.Length);
                                Array.Reverse(bytes);
                                int count = BitConverter.ToInt32(bytes, 0);
                                for (int j = 0; j < count && ms.Position < ms.Length; j++)
                                {
                                    ms.Read(bytes, 0, bytes.Length);
                                    ms.Read(bytes, 0, bytes.Length);
                                    ms.Read(bytes, 0, bytes.Length);
                                    ms.Read(bytes, 0, bytes.Length);
                                }
                            }
                            break;
                        // A count byte, then five bytes per entry; for example a count of 2 skips
                        // ten more bytes.
                        case CTxTcp.InfoDataCodes.AlarmModuleAction:
                            byte alarmCount = (byte)ms.ReadByte();
                            for (int j = 0; j < alarmCount; j++)
                            {
                                ms.ReadByte();
                                ms.ReadByte();
                                ms.ReadByte();
                                ms.ReadByte();
                                ms.ReadByte();
                            }
                            break;
                        // A count byte, then 14 bytes per property; for example 3 properties skip
                        // 42 bytes.
                        case CTxTcp.InfoDataCodes.VideoPropertyInfo:
                            byte propInfoCount = (byte)ms.ReadByte();

                            int length = 14 * propInfoCount;
                            byte[] bValue = new byte[length];
                            ms.Read(bValue, 0, bValue.Length);

                            break;
                        case CTxTcp.InfoDataCodes.Led616DelayTime:
                            ms.ReadByte();
                            ms.ReadByte();
                            ms.ReadByte();
                            ms.ReadByte();
                            break;
                        // Seven bytes in all: three single bytes and two 2-byte values.
                        case CTxTcp.InfoDataCodes.IRLuxRange:
                            ms.ReadByte();
                            ms.ReadByte();
                            ms.ReadByte();
                            byte[] bLimtedLux = new byte[2];
                            byte[] bThdLux = new byte[2];
                            ms.Read(bLimtedLux, 0, 2);
                            ms.Read(bThdLux, 0, 2);
                            break;
                        // Nine bytes in all: one byte and two 4-byte values.
                        case CTxTcp.InfoDataCodes.IRSchedule:
                            {
                                ms.ReadByte();
                                byte[] bFilter = new byte[4];
                                ms.Read(bFilter, 0, 4);
                                ms.Read(bFilter, 0, 4);
                                break;
                            }
                        case CTxTcp.InfoDataCodes.CamOpSupported:
                            for (int j = 0; j < 7; j++) ms.ReadByte();
                            break;
                        // Twelve bytes in all: 1 + 4 + 1 + 2 + 4.
                        case CTxTcp.InfoDataCodes.MEConfig:
                            ms.ReadByte();
                            byte[] bMEC = new byte[4];
                            ms.Read(bMEC, 0, 4);
                            ms.ReadByte();
                            ms.Read(bMEC, 0, 2);
                            ms.ReadByte();
                            ms.ReadByte();
                            ms.ReadByte();
                            ms.ReadByte();
                            break;
                        case CTxTcp.InfoDataCodes.SensorModes:
                            {
                                byte[] bSensor = new byte[4];
                                ms.Read(bSensor, 0, 4);
                                break;
                            }
                        // The only item whose value is used. Any non-zero byte raises
                        // OnVideoNeedFilter with true, and parsing then goes on to the next item.
                        case CTxTcp.InfoDataCodes.VideoNeedFilter:
                            bool isNeedFilter = ms.ReadByte() > 0;
                            if (this._onVideoNeedFilter != null)
                            {
                                this._onVideoNeedFilter(isNeedFilter);
                            }
                            break;
                        // An unknown code has no known body length, so the items after it cannot
                        // be located. Setting i to infoCount ends the loop.
                        default:
                            i = infoCount;
                            break;
                    }
                }
            }
        }

        public event EH_GetFirstRecordTime OnGetFirstRecordTime
        {
            add { lock (this) {
                this._onGetFirstRecordTime = (EH_GetFirstRecordTime)Delegate.Combine(this._onGetFirstRecordTime, value);
            } }
            remove { lock (this) {
                this._onGetFirstRecordTime = (EH_GetFirstRecordTime)Delegate.Remove(this._onGetFirstRecordTime, value);
            } }
        }

        public event EH_GetAlarmStatus OnGetAlarmStatus
        {
            add { lock (this) {
                this._onGetAlarmStatus = (EH_GetAlarmStatus)Delegate.Combine(this._onGetAlarmStatus, value);
            } }
            remove { lock (this) {
                this._onGetAlarmStatus = (EH_GetAlarmStatus)Delegate.Remove(this._onGetAlarmStatus, value);
            } }
        }

        /// <summary>
        /// Routes Alarm_Info messages on the sub-code at 17; bodies begin at 18. Requests without
        /// parameters raise their event directly, and unknown sub-codes are ignored.
        /// </summary>
        private void ParserAlarmInfoDesc(byte[] buf)
        {
            CTxTcp.AlarmInfoDesc num = (CTxTcp.AlarmInfoDesc)buf[17];
            switch (num)
            {
                case CTxTcp.AlarmInfoDesc.SearchAlarmLogTime:
                    this.ParserSearchAlarmLogTime(buf);
                    return;

                case CTxTcp.AlarmInfoDesc.GetFirstRecordTime:
                    if (this._onGetFirstRecordTime != null)
                    {
                        this._onGetFirstRecordTime();
                    }
                    return;

                case CTxTcp.AlarmInfoDesc.GetFilteredAlarmLogByRecNo:
                    this.ParserGetFilteredAlarmLogByRecNo(buf);
                    return;

                case CTxTcp.AlarmInfoDesc.GetAlarmStatus:
                    if (this._onGetAlarmStatus != null)
                    {
                        this._onGetAlarmStatus();
                    }
                    return;

                case CTxTcp.AlarmInfoDesc.ResponseFirstRecordTime:
                    this.ParserResponseFirstRecordTime(buf);
                    return;

                case CTxTcp.AlarmInfoDesc.ResponseAlarmLogTime:
                    this.ParserResponseAlarmLogTime(buf);
                    return;

                case CTxTcp.AlarmInfoDesc.ResponseFilteredAlarmLog:
                    this.ParserResponseFilteredAlarmLog(buf);
                    return;

                case CTxTcp.AlarmInfoDesc.GetCardReaderLogInfo:
                    this.ParserGetCardReaderLogInfo(buf);
                    return;

                case CTxTcp.AlarmInfoDesc.GetCardReaderLogs:
                    this.ParserGetCardReaderLogs(buf);
                    return;

                case CTxTcp.AlarmInfoDesc.ResponseCardReaderLogInfo:
                    this.ParserResponseCardReaderLogInfo(buf);
                    return;

                case CTxTcp.AlarmInfoDesc.ResponseCardReaderLogs:
                    this.ParserResponseCardReaderLogs(buf);
                    return;

                case CTxTcp.AlarmInfoDesc.TriggerCardReader:
                    ParseTriggerCardReader(buf);
                    return;

                case CTxTcp.AlarmInfoDesc.GetBlockTriggerTimes:
                    this.ParseGetBlockTriggerTimes(buf);
                    return;

                case CTxTcp.AlarmInfoDesc.ResponseBlockTriggerTimes:
                    this.ParseResponseBlockTriggerTimes(buf);
                    return;
            }
        }

        public event EH_SearchAlarmLogTime OnSearchAlarmLogTime
        {
            add { lock (this) {
                this._onSearchAlarmLogTime = (EH_SearchAlarmLogTime)Delegate.Combine(this._onSearchAlarmLogTime, value);
            } }
            remove { lock (this) {
                this._onSearchAlarmLogTime = (EH_SearchAlarmLogTime)Delegate.Remove(this._onSearchAlarmLogTime, value);
            } }
        }

        /// <summary>
        /// A big-endian 32-bit camera count at 18 is followed by that many 32-bit camera numbers,
        /// then 32-bit log type, page index, start time and end time, then a seek-mode byte.
        /// Example: a count of 2 puts the cameras at 22..29, the log type at 30 and the seek mode
        /// at 46.
        /// </summary>
        private void ParserSearchAlarmLogTime(byte[] buf)
        {
            List<int> cams = new List<int>();
            int start = 18;
            int num = BitConverter.ToInt32(new byte[]
			{
				buf[start + 3],
				buf[start + 2],
				buf[start + 1],
				buf[start]
			}, 0);
            start += 4;
            for (int i = 0; i < num; i++)
            {
                int temp = BitConverter.ToInt32(new byte[] 
				{
					buf[start + 3],
					buf[start + 2],
					buf[start + 1],
					buf[start]
				}, 0);
                start += 4;
                cams.Add(temp);
            }
            int logType = BitConverter.ToInt32(new byte[]
			{
				buf[start + 3],
				buf[start + 2],
				buf[start + 1],
				buf[start]
			}, 0);
            start += 4;
            int pageIndex = BitConverter.ToInt32(new byte[]
			{
				buf[start + 3],
				buf[start + 2],
				buf[start + 1],
				buf[start]
			}, 0);
            start += 4;
            int startT = BitConverter.ToInt32(new byte[]
			{
				buf[start + 3],
				buf[start + 2],
				buf[start + 1],
				buf[start]
			}, 0);
            start += 4;
            int endT = BitConverter.ToInt32(new byte[]
			{
				buf[start + 3],
				buf[start + 2],
				buf[start + 1],
				buf[start]
			}, 0);
            start += 4;
            PlaySeekMode seekMode = (TxEnum.PlaySeekMode)buf[start];
            start++;
            if (this._onSearchAlarmLogTime != null)
            {
                // The log type travels as a 32-bit number and is cast to AlarmLogType only here.
                this._onSearchAlarmLogTime(cams, (TxEnum.AlarmLogType)logType, pageIndex, startT, endT, seekMode);
            }
        }

        public event EH_ResponseFilteredAlarmLog OnResponseFilteredAlarmLog
        {
            add { lock (this) {
                this._onResponseFilteredAlarmLog = (EH_ResponseFilteredAlarmLog)Delegate.Combine(this._onResponseFilteredAlarmLog, value);
            } }
            remove { lock (this) {
                this._onResponseFilteredAlarmLog = (EH_ResponseFilteredAlarmLog)Delegate.Remove(this._onResponseFilteredAlarmLog, value);
            } }
        }

        /// <summary>
        /// Current page at 18..21, a second 32-bit value at 22..25 that is passed as the event's
        /// third argument, and an entry count at 26..29; entries start at 30.
        /// </summary>
        private void ParserResponseFilteredAlarmLog(byte[] buf)
        {
            List<AlarmLogInfo> logs = new List<AlarmLogInfo>();
            int start = 18;
            int currPage = BitConverter.ToInt32(new byte[]
			{
				buf[start + 3],
				buf[start + 2],
				buf[start + 1],
				buf[start]
			}, 0);
            start += 4;
            int num = BitConverter.ToInt32(new byte[]
			{
				buf[start + 3],
				buf[start + 2],
				buf[start + 1],
				buf[start]
			}, 0);
            start += 4;
            int num2 = BitConverter.ToInt32(new byte[]
			{
				buf[start + 3],
				buf[start + 2],
				buf[start + 1],
				buf[start]
			}, 0);
            start += 4;
            // Each entry is a 6-byte MAC, a type byte, 32-bit start and end times and a
            // length-prefixed UTF-8 camera name. Example: a 5-byte name makes the entry 6 + 1 + 4
            // + 4 + 1 + 5 = 21 bytes.
            for (short i = 0; i < num2; i++)
            {
                AlarmLogInfo info = default(AlarmLogInfo);
                info.MAC = buf[start].ToString("X2") + buf[start + 1].ToString("X2") + buf[start + 2].ToString("X2") + buf[start + 3].ToString("X2") + buf[start + 4].ToString("X2") + buf[start + 5].ToString("X2");
                start += 6;
                info.Type = (TxEnum.AlarmLogType)buf[start];
                start ++;
                info.StartTime = BitConverter.ToInt32(new byte[] { buf[start + 3], buf[start + 2], buf[start + 1], buf[start] }, 0);
                start += 4;
                info.EndTime = BitConverter.ToInt32(new byte[] { buf[start + 3], buf[start + 2], buf[start + 1], buf[start] }, 0);
                start += 4;
                int cameraNameLen = buf[start];
                start += 1;
                info.CameraName = Encoding.UTF8.GetString(buf, start, cameraNameLen);
                start += cameraNameLen;
                logs.Add(info);
            }
            if (this._onResponseFilteredAlarmLog != null)
            {
                this._onResponseFilteredAlarmLog(logs, currPage, num);
            }
        }

        public event EH_GetFilteredAlarmLog OnGetFilteredAlarmLog
        {
            add { lock (this) {
                this._onGetFilteredAlarmLog = (EH_GetFilteredAlarmLog)Delegate.Combine(this._onGetFilteredAlarmLog, value);
            } }
            remove { lock (this) {
                this._onGetFilteredAlarmLog = (EH_GetFilteredAlarmLog)Delegate.Remove(this._onGetFilteredAlarmLog, value);
            } }
        }

        /// <summary>
        /// Same camera-list prefix as the alarm-log search, followed by 32-bit log type, page index
        /// and start time, two bytes for sort and order, then 32-bit starting record and number to
        /// fetch. Example: zero cameras put the sort byte at 34 and the number to fetch at 40..43.
        /// </summary>
        private void ParserGetFilteredAlarmLogByRecNo(byte[] buf)
        {
            List<int> cams = new List<int>();
            int start = 18;
            int camsCount = BitConverter.ToInt32(new byte[]
			{
				buf[start + 3],
				buf[start + 2],
				buf[start + 1],
				buf[start]
			}, 0);
            start += 4;
            for (int i = 0; i < camsCount; i++)
            {
                int temp = BitConverter.ToInt32(new byte[]
				{
					buf[start + 3],
					buf[start + 2],
					buf[start + 1],
					buf[start]
				}, 0);
                cams.Add(temp);
                start += 4;
            }

            int logType = BitConverter.ToInt32(new byte[]
			{
				buf[start + 3],
				buf[start + 2],
				buf[start + 1],
				buf[start]
			}, 0);
            start += 4;
            int pageIndex = BitConverter.ToInt32(new byte[]
			{
				buf[start + 3],
				buf[start + 2],
				buf[start + 1],
				buf[start]
			}, 0);
            start += 4;
            int startT = BitConverter.ToInt32(new byte[]
			{
				buf[start + 3],
				buf[start + 2],
				buf[start + 1],
				buf[start]
			}, 0);
            start += 4;
            byte sortType = buf[start];
            start++;
            byte orderType = buf[start];
            start++;
            int startRec = BitConverter.ToInt32(new byte[]
			{
				buf[start + 3],
				buf[start + 2],
				buf[start + 1],
				buf[start]
			}, 0);
            start += 4;
            int numToGet = BitConverter.ToInt32(new byte[]
			{
				buf[start + 3],
				buf[start + 2],
				buf[start + 1],
				buf[start]
			}, 0);
            start += 4;
            if (this._onGetFilteredAlarmLog != null)
            {
                this._onGetFilteredAlarmLog(cams, logType, pageIndex, startT, sortType, orderType, startRec, numToGet);
            }
        }

        public event EH_ResponseFirstRecordTime OnResponseFirstRecordTime
        {
            add { lock (this) {
                this._onResponseFirstRecordTime = (EH_ResponseFirstRecordTime)Delegate.Combine(this._onResponseFirstRecordTime, value);
            } }
            remove { lock (this) {
                this._onResponseFirstRecordTime = (EH_ResponseFirstRecordTime)Delegate.Remove(this._onResponseFirstRecordTime, value);
            } }
        }

        /// <summary>
        /// The reply holds a single big-endian 32-bit value at 18..21.
        /// </summary>
        private void ParserResponseFirstRecordTime(byte[] buf)
        {
            int start = 18;
            int num = BitConverter.ToInt32(new byte[]
			{
				buf[start + 3],
				buf[start + 2],
				buf[start + 1],
				buf[start]
			}, 0);
            if (this._onResponseFirstRecordTime != null)
            {
                this._onResponseFirstRecordTime(num);
            }
        }

        public event EH_ResponseAlarmLogTime OnResponseAlarmLogTime
        {
            add { lock (this) {
                this._onResponseAlarmLogTime = (EH_ResponseAlarmLogTime)Delegate.Combine(this._onResponseAlarmLogTime, value);
            } }
            remove { lock (this) {
                this._onResponseAlarmLogTime = (EH_ResponseAlarmLogTime)Delegate.Remove(this._onResponseAlarmLogTime, value);
            } }
        }

        /// <summary>
        /// Same shape as the first-record reply: one big-endian 32-bit value at 18..21.
        /// </summary>
        private void ParserResponseAlarmLogTime(byte[] buf)
        {
            int start = 18;
            int num = BitConverter.ToInt32(new byte[]
			{
				buf[start + 3],
				buf[start + 2],
				buf[start + 1],
				buf[start]
			}, 0);
            if (this._onResponseAlarmLogTime != null)
            {
                this._onResponseAlarmLogTime(num);
            }
        }

        public event EH_GetBlockTriggerTimes OnGetBlockTriggerTimes
        {
            add { lock (this) {
                this._onGetBlockTriggerTimes = (EH_GetBlockTriggerTimes)Delegate.Combine(this._onGetBlockTriggerTimes, value);
            } }
            remove { lock (this) {
                this._onGetBlockTriggerTimes = (EH_GetBlockTriggerTimes)Delegate.Remove(this._onGetBlockTriggerTimes, value);
            } }
        }

        public event EH_ResponseBlockTriggerTimes OnResponseBlockTriggerTimes
        {
            add { lock (this) {
                this._onResponseBlockTriggerTimes = (EH_ResponseBlockTriggerTimes)Delegate.Combine(this._onResponseBlockTriggerTimes, value);
            } }
            remove { lock (this) {
                this._onResponseBlockTriggerTimes = (EH_ResponseBlockTriggerTimes)Delegate.Remove(this._onResponseBlockTriggerTimes, value);
            } }
        }

        /// <summary>
        /// CBlockSearchCondition decodes its own fields from the stream positioned at 18, and the
        /// condition is passed on as is.
        /// </summary>
        private void ParseGetBlockTriggerTimes(byte[] buf)
        {
            using (BEMemoryStream bsp = new BEMemoryStream(buf))
            {
                bsp.Seek(18L, SeekOrigin.Begin);
                CBlockSearchCondition info = new CBlockSearchCondition(bsp);
                if (this._onGetBlockTriggerTimes != null) this._onGetBlockTriggerTimes(info);
            };
        }

        /// <summary>
        /// After the same search condition comes a 32-bit count and that many 32-bit results, read
        /// in order from the position the condition left.
        /// </summary>
        private void ParseResponseBlockTriggerTimes(byte[] buf)
        {
            using (BEMemoryStream bsp = new BEMemoryStream(buf))
            {
                bsp.Seek(18L, SeekOrigin.Begin);
                CBlockSearchCondition info = new CBlockSearchCondition(bsp);
                {
                    int num = bsp.ReadInt32();
                    // A negative count, or one above the message length, ends parsing before the
                    // list is built, and no event is raised.
                    if (num < 0 || num > buf.Length) return;
                    List<int> results = new List<int>();
                    for (int i = 0; i < num; i++) results.Add(bsp.ReadInt32());
                    if (this._onResponseBlockTriggerTimes != null)
                    {
                        this._onResponseBlockTriggerTimes(info, results);
                    }
                }
            };
        }


        public event EventHandler<CCardReaderInfo> OnTriggerCardReader
        {
            add { lock (this) {
                this._onTriggerCardReader = (EventHandler<CCardReaderInfo>)Delegate.Combine(this._onTriggerCardReader, value);
            } }
            remove { lock (this) {
                this._onTriggerCardReader = (EventHandler<CCardReaderInfo>)Delegate.Remove(this._onTriggerCardReader, value);
            } }
        }

        /// <summary>
        /// Decodes a card-reader trigger from 18: camera MAC, user name, card id and door name
        /// (each through ReadStringAndLength), then a time_t.
        /// </summary>
        private void ParseTriggerCardReader(byte[] buf)
        {
            CLog.WriteLine("ParseTriggerCardReader");
            // With no subscriber the body is not decoded at all; only the entry log line is
            // written.
            if (this._onTriggerCardReader == null) return;
            
            // Unlike ParseCardReaderInfo, no Encoding is assigned to this stream, so
            // _cardStringEncoding does not apply to these strings.
            using (BEMemoryStream bsp = new BEMemoryStream(buf))
            {
                bsp.Seek(18L, SeekOrigin.Begin);
                CCardReaderInfo info = new CCardReaderInfo();
                info.camMac = bsp.ReadMac(true);
                info.UserName = bsp.ReadStringAndLength();
                info.CardId = bsp.ReadStringAndLength();
                info.DoorName = bsp.ReadStringAndLength();
                info.TrigTime = bsp.ReadTimeT();
                CLog.WriteLine("OnTriggerCardReader, info = camMac = {0}, info.CardId = {1}", info.camMac, info.CardId);
                // Raised with this parser as the sender, following the EventHandler pattern,
                // unlike the other events in the class.
                this._onTriggerCardReader(this, info);
            };
        }

        public event EH_GetCardReaderLogInfo OnGetCardReaderLogInfo
        {
            add { lock (this) {
                this._onGetCardReaderLogInfo = (EH_GetCardReaderLogInfo)Delegate.Combine(this._onGetCardReaderLogInfo, value);
            } }
            remove { lock (this) {
                this._onGetCardReaderLogInfo = (EH_GetCardReaderLogInfo)Delegate.Remove(this._onGetCardReaderLogInfo, value);
            } }
        }

        public event EH_GetCardReaderLogs OnGetCardReaderLogs
        {
            add { lock (this) {
                this._onGetCardReaderLogs = (EH_GetCardReaderLogs)Delegate.Combine(this._onGetCardReaderLogs, value);
            } }
            remove { lock (this) {
                this._onGetCardReaderLogs = (EH_GetCardReaderLogs)Delegate.Remove(this._onGetCardReaderLogs, value);
            } }
        }

        public event EH_ResponseCardReaderLogInfo OnResponseCardReaderLogInfo
        {
            add { lock (this) {
                this._onResponseCardReaderLogInfo = (EH_ResponseCardReaderLogInfo)Delegate.Combine(this._onResponseCardReaderLogInfo, value);
            } }
            remove { lock (this) {
                this._onResponseCardReaderLogInfo = (EH_ResponseCardReaderLogInfo)Delegate.Remove(this._onResponseCardReaderLogInfo, value);
            } }
        }

        public event EH_ResponseCardReaderLogs OnResponseCardReaderLogs
        {
            add { lock (this) {
                this._onResponseCardReaderLogs = (EH_ResponseCardReaderLogs)Delegate.Combine(this._onResponseCardReaderLogs, value);
            } }
            remove { lock (this) {
                this._onResponseCardReaderLogs = (EH_ResponseCardReaderLogs)Delegate.Remove(this._onResponseCardReaderLogs, value);
            } }
        }

        /// <summary>
        /// The request has no parameters, so the buffer is not read.
        /// </summary>
        private void ParserGetCardReaderLogInfo(byte[] buf)
        {
            if (this._onGetCardReaderLogInfo != null)
            {
                this._onGetCardReaderLogInfo();
            }
        }

        /// <summary>
        /// Reads the query from 18: 32-bit order column, sort order, rows per page and current
        /// page; an access-time filter flag with start and end times; then two filter lists (door
        /// names, then user ids), each a flag, a 32-bit count and that many length-prefixed
        /// strings.
        /// </summary>
        private void ParserGetCardReaderLogs(byte[] buf)
        {
            CardReaderLogConditions conditions = new CardReaderLogConditions();
            using (BEMemoryStream bsp = new BEMemoryStream(buf))
            {
                bsp.Seek(18L, SeekOrigin.Begin);

                conditions.orderBy = (CardReaderLogConditions.Columns)bsp.ReadInt32();
                conditions.sortOrder = (System.Windows.Forms.SortOrder)bsp.ReadInt32();
                conditions.rowsPerPage = bsp.ReadInt32();
                conditions.currentPage = bsp.ReadInt32();

                conditions.filter_AccessTime = bsp.ReadBoolean();
                conditions.AccessTime_start = bsp.ReadTimeT();
                conditions.AccessTime_end = bsp.ReadTimeT();

                {
                    conditions.filter_DoorNames = bsp.ReadBoolean();
                    int count = bsp.ReadInt32();
                    // A count outside 0..buf.Length returns from inside the using block, so
                    // OnGetCardReaderLogs is not raised for that message. The same check guards
                    // the second list.
                    if (count < 0 || count > buf.Length) return;
                    for (int i = 0; i < count; i++)
                    {
                        conditions.DoorNames.Add(bsp.ReadStringAndLength());
                    }
                }

                {
                    conditions.filter_UIDs = bsp.ReadBoolean();
                    int count = bsp.ReadInt32();
                    if (count < 0 || count > buf.Length) return;
                    for (int i = 0; i < count; i++)
                    {
                        conditions.UIDs.Add(bsp.ReadStringAndLength());
                    }
                }

            };

            if (this._onGetCardReaderLogs != null)
            {
                this._onGetCardReaderLogs(conditions);
            }
        }

        /// <summary>
        /// Access-time start and end come first, then a counted list of door names and a counted
        /// list of user ids. A bad count in either list returns before the event.
        /// </summary>
        private void ParserResponseCardReaderLogInfo(byte[] buf)
        {
            CardReaderLogInfo info = new CardReaderLogInfo();
            using (BEMemoryStream bsp = new BEMemoryStream(buf))
            {
                bsp.Seek(18L, SeekOrigin.Begin);
                info.AccessTime_start = bsp.ReadTimeT();
                info.AccessTime_end = bsp.ReadTimeT();

                {
                    int count = bsp.ReadInt32();
                    if (count < 0 || count > buf.Length) return;
                    for (int i = 0; i < count; i++)
                    {
                        info.DoorNames.Add(bsp.ReadStringAndLength());
                    }
                }
                {
                    int count = bsp.ReadInt32();
                    if (count < 0 || count > buf.Length) return;
                    for (int i = 0; i < count; i++)
                    {
                        info.UIDs.Add(bsp.ReadStringAndLength());
                    }
                }
            }

            if (this._onResponseCardReaderLogInfo != null)
            {
                this._onResponseCardReaderLogInfo(info);
            }
        }

        /// <summary>
        /// Last page and current page come first, then a count of log rows. Each row holds a 32-bit
        /// id, a time_t, door name, camera MAC string, camera type, camera channel, user id, card
        /// number and card state.
        /// </summary>
        private void ParserResponseCardReaderLogs(byte[] buf)
        {
            CardReaderLogs results = new CardReaderLogs();
            using (BEMemoryStream bsp = new BEMemoryStream(buf))
            {
                bsp.Seek(18L, SeekOrigin.Begin);
                results.lastPage = bsp.ReadInt32();
                results.currentPage = bsp.ReadInt32();
                int logsCount = bsp.ReadInt32();
                if (logsCount < 0 || logsCount > buf.Length) return;
                for (int i = 0; i < logsCount; i++)
                {
                    CardInfoLog log = new CardInfoLog();
                    log.id = bsp.ReadInt32();
                    log.AccessTime = bsp.ReadTimeT();
                    log.DoorName = bsp.ReadStringAndLength();
                    log.CamMac = bsp.ReadStringAndLength();
                    // Camera type and card state travel as 32-bit values, but only the low byte is
                    // kept before the cast; for example 0x00000102 becomes 0x02.
                    log.CamType = (CTxUDPDefine.TypeIDs)((byte)bsp.ReadInt32());
                    log.CamCh = bsp.ReadInt32();
                    log.Uid = bsp.ReadStringAndLength();
                    log.CardNo = bsp.ReadStringAndLength();
                    log.CardState = (TxEnum.CardStatus)((byte)bsp.ReadInt32());
                    results.logs.Add(log);
                }
            }

            if (this._onResponseCardReaderLogs != null)
            {
                this._onResponseCardReaderLogs(results);
            }
        }

        public event EH_GetIsRaid5 OnGetIsRaid5
        {
            add { lock (this) {
                this._onGetIsRaid5 = (EH_GetIsRaid5)Delegate.Combine(this._onGetIsRaid5, value);
            } }
            remove { lock (this) {
                this._onGetIsRaid5 = (EH_GetIsRaid5)Delegate.Remove(this._onGetIsRaid5, value);
            } }
        }

        public event EH_GetRaid5Status OnGetRaid5Status
        {
            add { lock (this) {
                this._onGetRaid5Status = (EH_GetRaid5Status)Delegate.Combine(this._onGetRaid5Status, value);
            } }
            remove { lock (this) {
                this._onGetRaid5Status = (EH_GetRaid5Status)Delegate.Remove(this._onGetRaid5Status, value);
            } }
        }

        public event EH_GetCMSSettings OnGetCMSSettings
        {
            add { lock (this) {
                this._onGetCMSSettings = (EH_GetCMSSettings)Delegate.Combine(this._onGetCMSSettings, value);
            } }
            remove { lock (this) {
                this._onGetCMSSettings = (EH_GetCMSSettings)Delegate.Remove(this._onGetCMSSettings, value);
            } }
        }

        public event EH_GetStorageMacList OnGetStorageMacList
        {
            add { lock (this) {
                this._onGetStorageMacList = (EH_GetStorageMacList)Delegate.Combine(this._onGetStorageMacList, value);
            } }
            remove { lock (this) {
                this._onGetStorageMacList = (EH_GetStorageMacList)Delegate.Remove(this._onGetStorageMacList, value);
            } }
        }

        public event EH_GetAlarmFullSpeed OnGetAlarmFullSpeed
        {
            add { lock (this) {
                this._onGetAlarmFullSpeed = (EH_GetAlarmFullSpeed)Delegate.Combine(this._onGetAlarmFullSpeed, value);
            } }
            remove { lock (this) {
                this._onGetAlarmFullSpeed = (EH_GetAlarmFullSpeed)Delegate.Remove(this._onGetAlarmFullSpeed, value);
            } }
        }

        public event EH_GetWorkMacList OnGetWorkMacList
        {
            add { lock (this) {
                this._onGetWorkMacList = (EH_GetWorkMacList)Delegate.Combine(this._onGetWorkMacList, value);
            } }
            remove { lock (this) {
                this._onGetWorkMacList = (EH_GetWorkMacList)Delegate.Remove(this._onGetWorkMacList, value);
            } }
        }

        public event EH_GetAlarmList OnGetAlarmList
        {
            add { lock (this) {
                this._onGetAlarmList = (EH_GetAlarmList)Delegate.Combine(this._onGetAlarmList, value);
            } }
            remove { lock (this) {
                this._onGetAlarmList = (EH_GetAlarmList)Delegate.Remove(this._onGetAlarmList, value);
            } }
        }

        public event EH_GetScheduleList OnGetScheduleList
        {
            add { lock (this) {
                this._onGetScheduleList = (EH_GetScheduleList)Delegate.Combine(this._onGetScheduleList, value);
            } }
            remove { lock (this) {
                this._onGetScheduleList = (EH_GetScheduleList)Delegate.Remove(this._onGetScheduleList, value);
            } }
        }

        public event EH_SetShutDown OnSetShutDown
        {
            add { lock (this) {
                this._onSetShutDown = (EH_SetShutDown)Delegate.Combine(this._onSetShutDown, value);
            } }
            remove { lock (this) {
                this._onSetShutDown = (EH_SetShutDown)Delegate.Remove(this._onSetShutDown, value);
            } }
        }

        public event EH_GetRAIDType OnGetRAIDType
        {
            add { lock (this) {
                this._onGetRAIDType = (EH_GetRAIDType)Delegate.Combine(this._onGetRAIDType, value);
            } }
            remove { lock (this) {
                this._onGetRAIDType = (EH_GetRAIDType)Delegate.Remove(this._onGetRAIDType, value);
            } }
        }

        /// <summary>
        /// Routes Record_Info messages on the sub-code at 17. Parameterless requests raise their
        /// event directly, the rest go to a parser that reads from 18, and unknown sub-codes are
        /// ignored.
        /// </summary>
        private void ParserRecordInfoDesc(byte[] buf)
        {
            CTxTcp.RecordInfoDesc num = (CTxTcp.RecordInfoDesc)buf[17];
            switch (num)
            {
                case CTxTcp.RecordInfoDesc.GetStorageMacList:
                    if (this._onGetStorageMacList != null)
                    {
                        this._onGetStorageMacList();
                    }
                    return;

                case CTxTcp.RecordInfoDesc.GetCMSSettings:
                    if (this._onGetCMSSettings != null)
                    {
                        this._onGetCMSSettings();
                    }
                    return;

                case CTxTcp.RecordInfoDesc.SetCMSSettings:
                    this.ParserSetCMSSettings(buf);
                    return;

                case CTxTcp.RecordInfoDesc.GetIsRaid5:
                    if (this._onGetIsRaid5 != null)
                    {
                        this._onGetIsRaid5();
                    }
                    return;

                case CTxTcp.RecordInfoDesc.GetRaid5Status:
                    if (this._onGetRaid5Status != null)
                    {
                        this._onGetRaid5Status();
                    }
                    return;

                case CTxTcp.RecordInfoDesc.Raid5Control:
                    this.ParserRaid5Control(buf);
                    return;

                case CTxTcp.RecordInfoDesc.GetAlarmFullSpeed:
                    if (this._onGetAlarmFullSpeed != null)
                    {
                        this._onGetAlarmFullSpeed();
                    }
                    return;

                case CTxTcp.RecordInfoDesc.SetAlarmFullSpeed:
                    this.ParserSetAlarmFullSpeed(buf);
                    return;

                case CTxTcp.RecordInfoDesc.GetWorkMacList:
                    if (this._onGetWorkMacList != null)
                    {
                        this._onGetWorkMacList();
                    }
                    return;

                case CTxTcp.RecordInfoDesc.GetAlarmList:
                    if (this._onGetAlarmList != null)
                    {
                        this._onGetAlarmList();
                    }
                    return;

                case CTxTcp.RecordInfoDesc.GetScheduleList:
                    if (this._onGetScheduleList != null)
                    {
                        this._onGetScheduleList();
                    }
                    return;

                case CTxTcp.RecordInfoDesc.ResponseRaid5Status:
                    this.ParserResponseRaid5Status(buf);
                    return;

                case CTxTcp.RecordInfoDesc.SetAlarmList:
                    this.ParserSetAlarmList(buf);
                    return;

                case CTxTcp.RecordInfoDesc.BuzzerDuration:
                    this.ParserBuzzerDuration(buf);
                    return;

                case CTxTcp.RecordInfoDesc.BuzzerStop:
                    this.ParserBuzzerStop(buf);
                    return;

                case CTxTcp.RecordInfoDesc.SetWorkMacList:
                    this.ParserSetWorkMacList(buf);
                    return;

                case CTxTcp.RecordInfoDesc.SetScheduleList:
                    this.ParserSetScheduleList(buf);
                    return;

                case CTxTcp.RecordInfoDesc.ResponseStorageMacList:
                    this.ParserResponseStorageMacList(buf);
                    return;

                case CTxTcp.RecordInfoDesc.ResponseWorkMacList:
                    this.ParserResponseWorkMacList(buf);
                    return;

                case CTxTcp.RecordInfoDesc.ResponseScheduleList:
                    this.ParserResponseScheduleList(buf);
                    return;

                case CTxTcp.RecordInfoDesc.Response_HDD_Cam_Status:
                    this.ParserResponse_HDD_Cam_Status(buf);
                    return;

                case CTxTcp.RecordInfoDesc.GetRAIDType:
                    if (this._onGetRAIDType != null)
                    {
                        this._onGetRAIDType();
                    }
                    return;

                case CTxTcp.RecordInfoDesc.SetShutDown:
                    if (this._onSetShutDown != null)
                    {
                        this._onSetShutDown();
                    }
                    return;

                case CTxTcp.RecordInfoDesc.RedundantStart:
                    this.ParseRedundantStart(buf);
                    return;

                case CTxTcp.RecordInfoDesc.RedundantStop:
                    if (this._onRedundantStop != null)
                    {
                        this._onRedundantStop();
                    }
                    return;

                case CTxTcp.RecordInfoDesc.RedundantInfo:
                    this.ParseRedundantInfo(buf);
                    return;
            }
        }

        public event EH_Response_HDD_Cam_Status OnResponse_HDD_Cam_Status
        {
            add { lock (this) {
                this._onResponse_HDD_Cam_Status = (EH_Response_HDD_Cam_Status)Delegate.Combine(this._onResponse_HDD_Cam_Status, value);
            } }
            remove { lock (this) {
                this._onResponse_HDD_Cam_Status = (EH_Response_HDD_Cam_Status)Delegate.Remove(this._onResponse_HDD_Cam_Status, value);
            } }
        }

        /// <summary>
        /// Reads a disk list, camera list, bad-disk list and trailing status bytes from 18 in one
        /// forward pass, so each section's position depends on the counts before it.
        /// </summary>
        private void ParserResponse_HDD_Cam_Status(byte[] buf)
        {
            List<ResponseHDStatusInfo> hdInfoList = new List<ResponseHDStatusInfo>();
            List<ResponseCameraStatusInfo> camInfoList = new List<ResponseCameraStatusInfo>();
            int start = 18;
            byte num = buf[start];
            start++;
            // The disk count is the byte at 18, and each disk is 8 bytes: big-endian 32-bit total
            // and available space. Example: 2 disks use 19..34.
            for (byte i = 0; i < num; i++)
            {
                ResponseHDStatusInfo info = default(ResponseHDStatusInfo);
                info.TotalSpace = BitConverter.ToInt32(new byte[]
				{
					buf[start + 3],
					buf[start + 2],
					buf[start + 1],
					buf[start]
				}, 0);
                start += 4;
                info.AvailableSpace = BitConverter.ToInt32(new byte[]
				{
					buf[start + 3],
					buf[start + 2],
					buf[start + 1],
					buf[start]
				}, 0);
                start += 4;
                hdInfoList.Add(info);
            }
            // One byte after the disk entries is skipped without being read, so with 2 disks the
            // camera count sits at 36.
            start++;
            byte num3 = buf[start];
            start++;
            // Each camera is 8 bytes: a 6-byte MAC, then connection and record flags that count as
            // true only when they are 1.
            for (byte j = 0; j < num3; j++)
            {
                ResponseCameraStatusInfo info2 = default(ResponseCameraStatusInfo);
                info2.mac = buf[start].ToString("X2") + buf[start + 1].ToString("X2") + buf[start + 2].ToString("X2") + buf[start + 3].ToString("X2") + buf[start + 4].ToString("X2") + buf[start + 5].ToString("X2");
                start += 6;
                info2.Connection = buf[start] == 1;
                start++;
                info2.Record = buf[start] == 1;
                start ++;
                camInfoList.Add(info2);
            }
            byte num5 = buf[start];
            start++;
            // Each byte here is a disk index. Indices inside the disk list mark that disk Bad by
            // copying the element out, changing it and storing it back. Example: with 2 disks, the
            // list [1, 5] marks disk 1 and skips 5.
            for (byte k = 0; k < num5; k++)
            {
                if (buf[start] < hdInfoList.Count)
                {
                    ResponseHDStatusInfo info3 = hdInfoList[(int)buf[start]];
                    info3.Status = HDStatus.Bad;
                    hdInfoList[(int)buf[start]] = info3;
                }
                start++;
            }
            bool flag = buf[start] == 1;
            start++;
            byte channelSearch = buf[start];
            start++;
            byte num8 = buf[start];
            start++;
            // num8 bytes are stepped over one at a time without being read.
            for (byte m = 0; m < num8; m++)
            {
                start++;
            }
            byte CamIndexByMac = buf[start];
            start++;
            byte OpenedChannelCount = buf[start];
            start++;
            if (this._onResponse_HDD_Cam_Status != null)
            {
                this._onResponse_HDD_Cam_Status(hdInfoList, camInfoList, flag, channelSearch, CamIndexByMac, OpenedChannelCount);
            }
        }

        public event EH_ResponseScheduleList OnResponseScheduleList
        {
            add { lock (this) {
                this._onResponseScheduleList = (EH_ResponseScheduleList)Delegate.Combine(this._onResponseScheduleList, value);
            } }
            remove { lock (this) {
                this._onResponseScheduleList = (EH_ResponseScheduleList)Delegate.Remove(this._onResponseScheduleList, value);
            } }
        }

        /// <summary>
        /// A signed big-endian 16-bit count at 18..19, then 15-byte entries: 6-byte MAC, 32-bit
        /// start and end times and a weekly mask byte. Example: 2 entries fill 20..49.
        /// </summary>
        private void ParserResponseScheduleList(byte[] buf)
        {
            List<ScheduleInfo> scheduleInfos = new List<ScheduleInfo>();
            int start = 18;
            short scheItems = BitConverter.ToInt16(new byte[]
			{
				buf[start + 1],
				buf[start]
			}, 0);
            start += 2;
            for (short i = 0; i < scheItems; i++)
            {
                ScheduleInfo info = default(ScheduleInfo);
                info.MAC = buf[start].ToString("X2") + buf[start + 1].ToString("X2") + buf[start + 2].ToString("X2") + buf[start + 3].ToString("X2") + buf[start + 4].ToString("X2") + buf[start + 5].ToString("X2");
                start += 6;
                info.StartTime = BitConverter.ToInt32(new byte[]
				{
					buf[start + 3],
					buf[start + 2],
					buf[start + 1],
					buf[start]
				}, 0);
                start += 4;
                info.EndTime = BitConverter.ToInt32(new byte[]
				{
					buf[start + 3],
					buf[start + 2],
					buf[start + 1],
					buf[start]
				}, 0);
                start += 4;
                info.Weekly = buf[start];
                start ++;
                scheduleInfos.Add(info);
            }
            if (this._onResponseScheduleList != null)
            {
                this._onResponseScheduleList(scheduleInfos);
            }
        }

        public event EH_ResponseWorkMacList OnResponseWorkMacList
        {
            add { lock (this) {
                this._onResponseWorkMacList = (EH_ResponseWorkMacList)Delegate.Combine(this._onResponseWorkMacList, value);
            } }
            remove { lock (this) {
                this._onResponseWorkMacList = (EH_ResponseWorkMacList)Delegate.Remove(this._onResponseWorkMacList, value);
            } }
        }

		/// <summary>
		/// A signed 16-bit camera count at 18..19 comes first. Each camera has a 6-byte MAC, an
		/// 8-byte user id, an 8-byte password and a length-prefixed UTF-8 name. An optional
		/// record-number table may follow.
		/// </summary>
		private void ParserResponseWorkMacList(byte[] buf) {
            List<RecordInfo> list = new List<RecordInfo>();
            int start = 18;
            short iCam = BitConverter.ToInt16(new byte[]
			{
				buf[start + 1],
				buf[start]
			}, 0);
            start += 2;
            for (short i = 0; i < iCam; i++)
            {
                RecordInfo info = new RecordInfo();
                info.mac = buf[start].ToString("X2") + buf[start + 1].ToString("X2") + buf[start + 2].ToString("X2") + buf[start + 3].ToString("X2") + buf[start + 4].ToString("X2") + buf[start + 5].ToString("X2");
                start += 6;
                // User id and password are fixed 8-byte fields. Trailing NUL padding is trimmed,
                // so a shorter value comes back without zeros.
                info.uid = Encoding.UTF8.GetString(buf, start, 8).Trim('\0');
                start += 8;
                info.pwd = Encoding.UTF8.GetString(buf, start, 8).Trim('\0');
                start += 8;
                int iNameLen = buf[start];
                start++;
                info.CameraName = Encoding.UTF8.GetString(buf, start, iNameLen);
                start += iNameLen;
                list.Add(info);
            }
            // The record-number table is read only when the buffer has 10 bytes per camera left
            // (6-byte MAC plus 32-bit number); 3 cameras need 30 bytes. Entries are matched to
            // cameras by MAC, so their order may differ, and MACs not in the list are ignored.
            if (buf.Length >= (start + 10 * iCam))
            {
                //RecNo
                for (int iCh = 0; iCh < iCam; iCh++)
                {
                    string mac = buf[start].ToString("X2") + buf[start + 1].ToString("X2") + buf[start + 2].ToString("X2") + buf[start + 3].ToString("X2") + buf[start + 4].ToString("X2") + buf[start + 5].ToString("X2");
                    start += 6;
                    int RecNo = BitConverter.ToInt32(new byte[] { buf[start + 3], buf[start + 2], buf[start + 1], buf[start] }, 0);
                    start += 4;
                    for (int iTmp = 0; iTmp < list.Count; iTmp++)
                    {
                        if (list[iTmp].mac == mac)
                        {
                            // Assigning through the list indexer compiles because RecordInfo is a
                            // reference type, so the object in the list is updated in place.
                            list[iTmp].RecNo = RecNo;
                            break;
                        }
                    }
                }
            }
            
            if (this._onResponseWorkMacList != null)
            {
                this._onResponseWorkMacList(list);
            }
        }

        public event EH_ResponseStorageMacList OnResponseStorageMacList
        {
            add { lock (this) {
                this._onResponseStorageMacList = (EH_ResponseStorageMacList)Delegate.Combine(this._onResponseStorageMacList, value);
            } }
            remove { lock (this) {
                this._onResponseStorageMacList = (EH_ResponseStorageMacList)Delegate.Remove(this._onResponseStorageMacList, value);
            } }
        }

        /// <summary>
        /// Big-endian 32-bit values at 18, 22 and 26 come first; the second and third are reported
        /// as period and playback speed. A 16-bit camera count at 30..31 follows, entries start at
        /// 32, and an optional record-number table comes last.
        /// </summary>
        private void ParserResponseStorageMacList(byte[] buf)
        {
            List<StorageMacInfo> list = new List<StorageMacInfo>();
            int start = 18;
            int routerNo = BitConverter.ToInt32(new byte[]
			{
				buf[start + 3],
				buf[start + 2],
				buf[start + 1],
				buf[start]
			}, 0);
            start += 4;
            int Period = BitConverter.ToInt32(new byte[]
			{
				buf[start + 3],
				buf[start + 2],
				buf[start + 1],
				buf[start]
			}, 0);
            start += 4;
            int PlaybackSpeed = BitConverter.ToInt32(new byte[]
			{
				buf[start + 3],
				buf[start + 2],
				buf[start + 1],
				buf[start]
			}, 0);
            start += 4;
            short iCam = BitConverter.ToInt16(new byte[]
			{
				buf[start + 1],
				buf[start]
			}, 0);
            start += 2;
            for (short i = 0; i < iCam; i++)
            {
                StorageMacInfo info = new StorageMacInfo();
                info.MAC = buf[start].ToString("X2") + buf[start + 1].ToString("X2") + buf[start + 2].ToString("X2") + buf[start + 3].ToString("X2") + buf[start + 4].ToString("X2") + buf[start + 5].ToString("X2");
                start += 6;
                // Four bytes after the MAC and 18 bytes after the end time are stepped over. Each
                // entry is therefore 6 + 4 + 4 + 4 + 18 + 1 + name length bytes.
                start += 4;
                info.StartTime = BitConverter.ToInt32(new byte[]
				{
					buf[start + 3],
					buf[start + 2],
					buf[start + 1],
					buf[start]
				}, 0);
                start += 4;
                info.EndTime = BitConverter.ToInt32(new byte[]
				{
					buf[start + 3],
					buf[start + 2],
					buf[start + 1],
					buf[start]
				}, 0);
                start += 4;
                start += 18;
                int iNameLen = buf[start];
                start++;
                info.CameraName = Encoding.UTF8.GetString(buf, start, iNameLen);
                start += iNameLen;
                list.Add(info);
            }

            // Unlike the work list, record numbers here are applied by position: entry i goes to
            // camera i and its MAC is stepped over, not compared.
            if (start + iCam * 10 <= buf.Length)
            {
                //RecNo
                for (short i = 0; i < iCam; i++)
                {
                    StorageMacInfo info = list[i];
                    start += 6;

                    info.RecNo = BitConverter.ToInt32(new byte[]
					{
						buf[start + 3],
						buf[start + 2],
						buf[start + 1],
						buf[start]
					}, 0);
                    start += 4;
                    list[i] = info;
                }
            }
            if (this._onResponseStorageMacList != null)
            {
                this._onResponseStorageMacList(Period, PlaybackSpeed, list);
            }
        }

        public event EH_BuzzerDuration OnBuzzerDuration
        {
            add { lock (this) {
                this._onBuzzerDuration = (EH_BuzzerDuration)Delegate.Combine(this._onBuzzerDuration, value);
            } }
            remove { lock (this) {
                this._onBuzzerDuration = (EH_BuzzerDuration)Delegate.Remove(this._onBuzzerDuration, value);
            } }
        }

        /// <summary>
        /// The request type is at 18. Only Set and Response carry data: an enable byte at 19 (true
        /// only when it is 1) and a signed big-endian 16-bit duration at 20..21. Other types raise
        /// the event with false and 0.
        /// </summary>
        private void ParserBuzzerDuration(byte[] buf)
        {
            int start = 18;
            bool enable = false;
            short duration = 0;
            BuzzerDurationType type = (BuzzerDurationType)buf[start];
            start++;
            if (type == BuzzerDurationType.Set || type == BuzzerDurationType.Response)
            {
                enable = buf[start] == 1;
                start ++;
                duration = BitConverter.ToInt16(new byte[]
				{
					buf[start + 1],
					buf[start]
				}, 0);
            }
            if (this._onBuzzerDuration != null)
            {
                this._onBuzzerDuration(enable, duration, type);
            }
        }

        public event EH_Raid5Control OnRaid5Control
        {
            add { lock (this) {
                this._onRaid5Control = (EH_Raid5Control)Delegate.Combine(this._onRaid5Control, value);
            } }
            remove { lock (this) {
                this._onRaid5Control = (EH_Raid5Control)Delegate.Remove(this._onRaid5Control, value);
            } }
        }

        /// <summary>
        /// The single command byte at 18 is cast to Raid5Control and passed on.
        /// </summary>
        private void ParserRaid5Control(byte[] buf)
        {
            int start = 18;
            Raid5Control command = (Raid5Control)buf[start];
            if (this._onRaid5Control != null)
            {
                this._onRaid5Control(command);
            }
        }

        public event EH_BuzzerStop OnBuzzerStop
        {
            add { lock (this) {
                this._onBuzzerStop = (EH_BuzzerStop)Delegate.Combine(this._onBuzzerStop, value);
            } }
            remove { lock (this) {
                this._onBuzzerStop = (EH_BuzzerStop)Delegate.Remove(this._onBuzzerStop, value);
            } }
        }

        private void ParserBuzzerStop(byte[] buf)
        {
            // Only a byte value of 1 at 18 counts as stop.
            bool isStop = buf[18] == 1;
            if (this._onBuzzerStop != null)
            {
                this._onBuzzerStop(isStop);
            }
        }

        public event EH_RedundantStart OnRedundantStart
        {
            add { lock (this) {
                this._onRedundantStart = (EH_RedundantStart)Delegate.Combine(this._onRedundantStart, value);
            } }
            remove { lock (this) {
                this._onRedundantStart = (EH_RedundantStart)Delegate.Remove(this._onRedundantStart, value);
            } }
        }

        public event EH_RedundantStop OnRedundantStop
        {
            add { lock (this) {
                this._onRedundantStop = (EH_RedundantStop)Delegate.Combine(this._onRedundantStop, value);
            } }
            remove { lock (this) {
                this._onRedundantStop = (EH_RedundantStop)Delegate.Remove(this._onRedundantStop, value);
            } }
        }

        public event EH_RedundantInfo_Response OnRedundantInfo_Response
        {
            add { lock (this) {
                this._onRedundantInfo_Response = (EH_RedundantInfo_Response)Delegate.Combine(this._onRedundantInfo_Response, value);
            } }
            remove { lock (this) {
                this._onRedundantInfo_Response = (EH_RedundantInfo_Response)Delegate.Remove(this._onRedundantInfo_Response, value);
            } }
        }

        public event EH_RedundantInfo_Get OnRedundantInfo_Get
        {
            add { lock (this) {
                this._onRedundantInfo_Get = (EH_RedundantInfo_Get)Delegate.Combine(this._onRedundantInfo_Get, value);
            } }
            remove { lock (this) {
                this._onRedundantInfo_Get = (EH_RedundantInfo_Get)Delegate.Remove(this._onRedundantInfo_Get, value);
            } }
        }

        /// <summary>
        /// Bytes 18..23 form the master MAC as twelve hex digits. Bytes 24..31 are reversed and
        /// read as a signed 64-bit difference, so they are big-endian on the wire.
        /// </summary>
        private void ParseRedundantStart(byte[] buf)
        {
            string masterMac = "";
            for (int i = 18; i < 24; i++ ) 
            {
                masterMac += buf[i].ToString("X2");
            }
            byte[] bDiff = new byte[8];
            Array.Copy(buf, 24, bDiff, 0, 8);
            Array.Reverse(bDiff);
            long diff = BitConverter.ToInt64(bDiff, 0);
            if (this._onRedundantStart != null) this._onRedundantStart(masterMac, diff);
        }

        /// <summary>
        /// Reads a kind byte at 18, then the master MAC and name. Kind 0 is a request and raises
        /// OnRedundantInfo_Get. Kind 1 carries the slave MAC, name and a counted list of NTP times,
        /// each with a counted list of begin/end pairs; it is decoded only when a response handler
        /// is attached.
        /// </summary>
        private void ParseRedundantInfo(byte[] buf)
        {
            Dictionary<long, Dictionary<long, long>> slaveTimes = new Dictionary<long, Dictionary<long, long>>();
            using (BEMemoryStream bsp = new BEMemoryStream(buf))
            {
                bsp.Seek(18L, SeekOrigin.Begin);

                byte rev = (byte)bsp.ReadByte();
                string masterMac = bsp.ReadMac(true);
                string masterName = bsp.ReadStringAndLength();
                switch (rev)
                {
                    case 0: //Request
                        if (this._onRedundantInfo_Get != null) this._onRedundantInfo_Get(masterMac, masterName);
                        break;
                    case 1:
                        if (this._onRedundantInfo_Response == null) return;
                        string slaveMac = bsp.ReadMac(true);
                        string slaveName = bsp.ReadStringAndLength();
                        int count = bsp.ReadInt32();
                        // Both counts are refused when negative or above the message length, which
                        // returns before the event is raised.
                        if (count < 0 || count > buf.Length) return;
                        for (int i = 0; i < count; i ++)
                        {
                            Dictionary<long, long> beginEndTime = new Dictionary<long, long>();
                            long timeNTP = bsp.ReadInt64();
                            int count2 = bsp.ReadInt32();
                            if (count2 < 0 || count2 > buf.Length) return;
                            for (int j = 0; j < count2; j ++ )
                            {
                                long beginTime = bsp.ReadInt64();
                                long endTime = bsp.ReadInt64();
                                // A repeated begin time within one NTP entry makes Dictionary.Add
                                // throw ArgumentException out of this method, and no event is
                                // raised; a repeated NTP time across kept entries does the same at
                                // the outer Add.
                                beginEndTime.Add(beginTime, endTime);
                            }
                            if (beginEndTime.Count > 0) //过滤 2/3 NTP备份对应时间 都为0
                            {
                                slaveTimes.Add(timeNTP, beginEndTime);
                            }
                        }
                        this._onRedundantInfo_Response(slaveMac, slaveName, slaveTimes);
                        break;
                }
                
            };
        }

        public event EH_SetAlarmList OnSetAlarmList
        {
            add { lock (this) {
                this._onSetAlarmList = (EH_SetAlarmList)Delegate.Combine(this._onSetAlarmList, value);
            } }
            remove { lock (this) {
                this._onSetAlarmList = (EH_SetAlarmList)Delegate.Remove(this._onSetAlarmList, value);
            } }
        }

        /// <summary>
        /// A signed 16-bit count at 18..19, then 9-byte entries: 6-byte MAC and one byte each for
        /// pre-alarm, post-alarm and keep-alarm.
        /// </summary>
        private void ParserSetAlarmList(byte[] buf)
        {
            int start = 18;
            List<AlarmSetting> settingList = new List<AlarmSetting>();
            short iCam = BitConverter.ToInt16(new byte[]
			{
				buf[start + 1],
				buf[start]
			}, 0);
            start += 2;
            for (int i = 0; i < iCam; i++)
            {
                AlarmSetting setting = default(AlarmSetting);
                setting.MAC = buf[start].ToString("X2") + buf[start + 1].ToString("X2") + buf[start + 2].ToString("X2") + buf[start + 3].ToString("X2") + buf[start + 4].ToString("X2") + buf[start + 5].ToString("X2");
                start += 6;
                setting.PreAlarm = buf[start];
                start ++;
                setting.PostAlarm = buf[start];
                start ++;
                setting.KeepAlarm = buf[start];
                start++;
                settingList.Add(setting);
            }
            if (this._onSetAlarmList != null)
            {
                this._onSetAlarmList(settingList);
            }
        }

        public event EH_ResponseRaid5Status OnResponseRaid5Status
        {
            add { lock (this) {
                this._onResponseRaid5Status = (EH_ResponseRaid5Status)Delegate.Combine(this._onResponseRaid5Status, value);
            } }
            remove { lock (this) {
                this._onResponseRaid5Status = (EH_ResponseRaid5Status)Delegate.Remove(this._onResponseRaid5Status, value);
            } }
        }

        /// <summary>
        /// The status is a big-endian 32-bit value at 18..21 and the slot count is the byte at 22.
        /// Slot status pairs are then read from that same offset.
        /// </summary>
        private void ParserResponseRaid5Status(byte[] buf)
        {
            int start = 18;
            HighPointInfo info = default(HighPointInfo);
            info.Status = BitConverter.ToInt32(new byte[]
			{
				buf[start + 3],
				buf[start + 2],
				buf[start + 1],
				buf[start]
			}, 0);
            start += 4;
            info.SlotCount = (int)buf[start];
            if (info.SlotCount > 0)
            {
                // The array has SlotCount + 1 entries, so any index from 0 to SlotCount can be
                // stored directly.
                info.SlotStatus = new byte[info.SlotCount + 1];
                // SlotCount + 1 (index, status) byte pairs are read starting at offset 22. A pair
                // whose index exceeds SlotCount is consumed but not stored. Example: SlotCount 4
                // gives a five-entry array and reads ten bytes, 22..31.
                for (int i = 0; i <= info.SlotCount; i++)
                {
                    int index = buf[start];
                    start++;
                    if (index <= info.SlotCount)
                    {
                        info.SlotStatus[index] = buf[start];
                    }
                    start++;
                }
                // The event is raised only when SlotCount is above 0.
                if (this._onResponseRaid5Status != null)
                {
                    this._onResponseRaid5Status(info);
                }
            }
        }

        public event EH_SetAlarmFullSpeed OnSetAlarmFullSpeed
        {
            add { lock (this) {
                this._onSetAlarmFullSpeed = (EH_SetAlarmFullSpeed)Delegate.Combine(this._onSetAlarmFullSpeed, value);
            } }
            remove { lock (this) {
                this._onSetAlarmFullSpeed = (EH_SetAlarmFullSpeed)Delegate.Remove(this._onSetAlarmFullSpeed, value);
            } }
        }

        private void ParserSetAlarmFullSpeed(byte[] buf)
        {
            int start = 18;
            // Two result bytes at 18 and 19; each counts as true when it is non-zero.
            bool setAlarmToFullSpeedResult = (buf[start] == 0 ? false : true); start++;
            bool setAlarmToHDDResult = (buf[start] == 0 ? false : true); start++;
            if (this._onSetAlarmFullSpeed != null)
            {
                this._onSetAlarmFullSpeed(setAlarmToFullSpeedResult, setAlarmToHDDResult);
            }
        }

        public event EH_SetCMSSettings OnSetCMSSettings
        {
            add { lock (this) {
                this._onSetCMSSettings = (EH_SetCMSSettings)Delegate.Combine(this._onSetCMSSettings, value);
            } }
            remove { lock (this) {
                this._onSetCMSSettings = (EH_SetCMSSettings)Delegate.Remove(this._onSetCMSSettings, value);
            } }
        }

        private void ParserSetCMSSettings(byte[] buf)
        {
            int start = 18;
            // The result is one signed big-endian 32-bit value at 18..21.
            int result = BitConverter.ToInt32(new byte[]
			{
				buf[start + 3],
				buf[start + 2],
				buf[start + 1],
				buf[start]
			}, 0);
            if (this._onSetCMSSettings != null)
            {
                this._onSetCMSSettings(result);
            }
        }

        public event EH_SetWorkMacList OnSetWorkMacList
        {
            add { lock (this) {
                this._onSetWorkMacList = (EH_SetWorkMacList)Delegate.Combine(this._onSetWorkMacList, value);
            } }
            remove { lock (this) {
                this._onSetWorkMacList = (EH_SetWorkMacList)Delegate.Remove(this._onSetWorkMacList, value);
            } }
        }

		/// <summary>
		/// Builds the working camera list from a base section followed by optional sections. The
		/// optional sections are an IP section, record numbers, type ids, an SSL list and RTSP
		/// descriptors. Each later section is applied to cameras already listed, either by MAC or
		/// by position. The record-number, type, SSL and RTSP sections are read only when enough
		/// bytes remain.
		/// </summary>
		private void ParserSetWorkMacList(byte[] buf) {
            List<RecordInfo> list = new List<RecordInfo>();
            int start = 18;
            ushort iCam = BitConverter.ToUInt16(new byte[]
			{
				buf[start + 1],
				buf[start]
			}, 0);
            start += 2;
            for (int i = 0; i < iCam; i++)
            {
                RecordInfo info = new RecordInfo();
                info.mac = buf[start].ToString("X2") + buf[start + 1].ToString("X2") + buf[start + 2].ToString("X2") + buf[start + 3].ToString("X2") + buf[start + 4].ToString("X2") + buf[start + 5].ToString("X2");
                start += 6;
                info.uid = Encoding.UTF8.GetString(buf, start, 8).Trim('\0');
                start += 8;
                // An empty user id is replaced with a fixed default and logged, so the handler
                // receives a default instead of an empty value; the password below gets the same
                // treatment.
                if (info.uid == null || info.uid.Length == 0)
                {
                    info.uid = "admin";

                    CLog.WriteLine(CLog.LogType.Execption, "Camera user id is empty mac = {0}", info.mac);
                }
                info.pwd = Encoding.UTF8.GetString(buf, start, 8).Trim('\0');
                start += 8;
                if (info.pwd == null || info.pwd.Length == 0)
                {
                    info.pwd = "99999999";

                    CLog.WriteLine(CLog.LogType.Execption, "Camera password is empty mac = {0}", info.mac);
                }
                int iNameLen = buf[start];
                start += 1;
                info.CameraName = Encoding.UTF8.GetString(buf, start, iNameLen).Trim('\0');
                start += iNameLen;
                // Each listed camera is marked working and given a fixed default address and port
                // with Static false. The IP section overrides these for the cameras it names.
                info.IsWork = true;
                info.ip = "192.168.2.1";
                info.Port = 34000;
                info.Static = false;
                list.Add(info);
            }

            //IP
            int num2 = BitConverter.ToInt32(new byte[]
			{
				buf[start + 3],
				buf[start + 2],
				buf[start + 1],
				buf[start]
			}, 0);
            start += 4;
            // The IP section is a 32-bit count of entries. Each entry is a 6-byte MAC, a length
            // byte, a UTF-8 address and a big-endian 16-bit port. A matching camera gets that
            // address and port and Static true. Example: an 11-character address makes the entry 6
            // + 1 + 11 + 2 = 20 bytes.
            for (int i = 0; i < num2; i++)
            {
                string mac = buf[start].ToString("X2") + buf[start + 1].ToString("X2") + buf[start + 2].ToString("X2") + buf[start + 3].ToString("X2") + buf[start + 4].ToString("X2") + buf[start + 5].ToString("X2");
                start += 6;
                int iIPLen = Convert.ToInt32(buf[start]);
                start ++;
                string ip = Encoding.UTF8.GetString(buf, start, iIPLen).Trim('\0');
                start += iIPLen;
                ushort num = BitConverter.ToUInt16(new byte[]
				{
					buf[start + 1],
					buf[start]
				}, 0);
                start += 2;
                for (int j = 0; j < list.Count; j++)
                {
                    if (list[j].mac == mac)
                    {
                        RecordInfo temp = list[j];
                        temp.ip = ip;
                        temp.Port = num;
                        temp.Static = true;
                        list[j] = temp;
                        break;
                    }
                }
            }
            // Record numbers are read only when 10 bytes per camera remain, and are matched by MAC
            // as in the work-list reply.
            if ((start + iCam * 10) <= buf.Length)
            {
                //RecNo
                for (int iCh = 0; iCh < iCam; iCh++)
                {
                    string mac = buf[start].ToString("X2") + buf[start + 1].ToString("X2") + buf[start + 2].ToString("X2") + buf[start + 3].ToString("X2") + buf[start + 4].ToString("X2") + buf[start +5].ToString("X2");
                    start += 6;
                    int RecNo = BitConverter.ToInt32(new byte[] { buf[start + 3], buf[start + 2], buf[start + 1], buf[start] }, 0);
                    start += 4;

                    for (int iTmp = 0; iTmp < list.Count; iTmp++)
                    {
                        if (list[iTmp].mac == mac)
                        {
                            RecordInfo temp = list[iTmp];
                            temp.RecNo = RecNo;
                            list[iTmp] = temp;
                            break;
                        }
                    }
                }
            }

            // The type section has one byte per camera, applied by position. A byte that is not a
            // defined TypeIDs value leaves that camera's TypeID as it was.
            if ((start + iCam) <= buf.Length)
            {
                //获取IPC 类型
                for (int iCh = 0; iCh < iCam; iCh++)
                {
                    if (Enum.IsDefined(typeof(CTxUDPDefine.TypeIDs), buf[start]))
                    {
                        var infoTemp = list[iCh];
                        infoTemp.TypeID = (CTxUDPDefine.TypeIDs)buf[start];
                        list[iCh] = infoTemp;
                    }
                    start++;
                }
            }

            // The SSL section is a 32-bit count of 6-byte MACs. Each matching camera gets ssl set
            // to true, and unmatched MACs are ignored.
            if (start + 4 <= buf.Length)
            {
                int num = BitConverter.ToInt32(new byte[]
			    {
				    buf[start + 3],
				    buf[start + 2],
				    buf[start + 1],
				    buf[start]
			    }, 0);

                start += 4;
                for (int i = 0; i < num; i++)
                {
                    string mac = buf[start].ToString("X2") + buf[start + 1].ToString("X2") + buf[start + 2].ToString("X2") + buf[start + 3].ToString("X2") + buf[start + 4].ToString("X2") + buf[start + 5].ToString("X2");
                    start += 6;

                    for (int j = 0; j < list.Count; j++)
                    {
                        if (list[j].mac == mac)
                        {
                            RecordInfo temp = list[j];
                            temp.ssl = true;
                            list[j] = temp;
                            break;
                        }
                    }
                }
            }

            // When at least 4 bytes remain, they hold a 32-bit count of RTSP descriptors.
            // CRTSPInfo.ParseFromDescriptor reads each one from the same stream, and each is
            // attached to the first camera with the same MAC.
            if (start + 4 <= buf.Length)
            {
                using (BEMemoryStream ms = new BEMemoryStream(buf, start, buf.Length - start))
                {
                    List<CRTSPInfo> infoList = new List<CRTSPInfo>();
                    for (int iCh = 0, iCount = ms.ReadInt32(); iCh < iCount; iCh ++)
                    {
                        CRTSPInfo rtspInfo = new CRTSPInfo();
                        rtspInfo.ParseFromDescriptor(ms);
                        infoList.Add(rtspInfo);
                    }
                    foreach (CRTSPInfo rtspInfo in infoList)
                    {
                        foreach (RecordInfo recInfo in list)
                        {
                            if (recInfo.mac == rtspInfo.mac)
                            {
                                recInfo.rtspInfo = rtspInfo;
                                break;
                            }
                        }
                    }
                }
            }

            if (this._onSetWorkMacList != null)
            {
                this._onSetWorkMacList(list);
            }
        }

        public event EH_SetScheduleList OnSetScheduleList
        {
            add { lock (this) {
                this._onSetScheduleList = (EH_SetScheduleList)Delegate.Combine(this._onSetScheduleList, value);
            } }
            remove { lock (this) {
                this._onSetScheduleList = (EH_SetScheduleList)Delegate.Remove(this._onSetScheduleList, value);
            } }
        }

        private void ParserSetScheduleList(byte[] buf)
        {
            List<ScheduleInfo> scheduleInfos = new List<ScheduleInfo>();
            int start = 18;
            // Same layout as ParserResponseScheduleList: a 16-bit count, then 15-byte entries of
            // MAC, start time, end time and weekly mask.
            int scheItems = BitConverter.ToInt16(new byte[]
			{
				buf[start + 1],
				buf[start]
			}, 0);
            start += 2;
            for (int i = 0; i < scheItems; i++)
            {
                ScheduleInfo info = default(ScheduleInfo);
                info.MAC = buf[start].ToString("X2") + buf[start + 1].ToString("X2") + buf[start + 2].ToString("X2") + buf[start + 3].ToString("X2") + buf[start + 4].ToString("X2") + buf[start + 5].ToString("X2");
                start += 6;
                info.StartTime = BitConverter.ToInt32(new byte[]
				{
					buf[start + 3],
					buf[start + 2],
					buf[start + 1],
					buf[start]
				}, 0);
                start += 4;
                info.EndTime = BitConverter.ToInt32(new byte[]
				{
					buf[start + 3],
					buf[start + 2],
					buf[start + 1],
					buf[start]
				}, 0);
                start += 4;
                info.Weekly = buf[start];
                start ++;
                scheduleInfos.Add(info);
            }
            if (this._onSetScheduleList != null)
            {
                this._onSetScheduleList(scheduleInfos);
            }
        }

        /// <summary>
        /// Routes Play_Action2 messages on the sub-code at 17; unknown sub-codes are ignored.
        /// </summary>
        private void ParserPlayActionDesc(byte[] buf)
        {
            CTxTcp.PlayActionDesc2 num = (CTxTcp.PlayActionDesc2)buf[17];
            switch (num)
            {
                case CTxTcp.PlayActionDesc2.Play_Response:
                    this.ParserPlayResponse(buf);
                    return;

                case CTxTcp.PlayActionDesc2.SetPlayAction2:
                    this.ParserPlayAction2(buf);
                    return;

                case CTxTcp.PlayActionDesc2.SetPlayActionSync:
                    this.ParserPlayActionSync(buf);
                    return;

                case CTxTcp.PlayActionDesc2.ResponseVideoFrame:
                    this.ParserResponseVideoFrame2(buf);
                    return;

                case CTxTcp.PlayActionDesc2.ResponseAudioFrame:
                    this.ParserResponseAudioFrame2(buf);
                    return;
            }
        }

        public event EH_ResponseAudioFrame OnResponseAudioFrame2
        {
            add { lock (this) {
                this._onResponseAudioFrame2 = (EH_ResponseAudioFrame)Delegate.Combine(this._onResponseAudioFrame2, value);
            } }
            remove { lock (this) {
                this._onResponseAudioFrame2 = (EH_ResponseAudioFrame)Delegate.Remove(this._onResponseAudioFrame2, value);
            } }
        }

        /// <summary>
        /// Layout, big-endian 32-bit unless noted: ShowNo 18, RecNo 22, Flag 26, SecTick 30, mode
        /// byte 34, MAC 35..40, Time 41, Index 45, ActionCode 49, Length 53. The payload starts at
        /// 57.
        /// </summary>
        private void ParserResponseAudioFrame2(byte[] buf)
        {
            int num = 18;
            this._AudioFrame.ShowNo = BitConverter.ToInt32(new byte[]
			{
				buf[num + 3],
				buf[num + 2],
				buf[num + 1],
				buf[num]
			}, 0);
            num += 4;
            this._AudioFrame.RecNo = BitConverter.ToInt32(new byte[]
			{
				buf[num + 3],
				buf[num + 2],
				buf[num + 1],
				buf[num]
			}, 0);
            num += 4;
            this._AudioFrame.Flag = BitConverter.ToInt32(new byte[]
			{
				buf[num + 3],
				buf[num + 2],
				buf[num + 1],
				buf[num]
			}, 0);
            num += 4;
            this._AudioFrame.SecTick = BitConverter.ToInt32(new byte[]
			{
				buf[num + 3],
				buf[num + 2],
				buf[num + 1],
				buf[num]
			}, 0);
            num += 4;
            this._AudioFrame.Mode = (CTxTcp.PlayActionCode)buf[num];
            num++;
            this._AudioFrame.mac = buf[num].ToString("X2") + buf[num + 1].ToString("X2") + buf[num + 2].ToString("X2") + buf[num + 3].ToString("X2") + buf[num + 4].ToString("X2") + buf[num + 5].ToString("X2");
            num += 6;
            this._AudioFrame.Time = BitConverter.ToInt32(new byte[]
			{
				buf[num + 3],
				buf[num + 2],
				buf[num + 1],
				buf[num]
			}, 0);
            num += 4;
            this._AudioFrame.Index = BitConverter.ToInt32(new byte[]
			{
				buf[num + 3],
				buf[num + 2],
				buf[num + 1],
				buf[num]
			}, 0);
            num += 4;
            this._AudioFrame.ActionCode = BitConverter.ToInt32(new byte[]
			{
				buf[num + 3],
				buf[num + 2],
				buf[num + 1],
				buf[num]
			}, 0);
            num += 4;
            this._AudioFrame.Length = BitConverter.ToInt32(new byte[]
			{
				buf[num + 3],
				buf[num + 2],
				buf[num + 1],
				buf[num]
			}, 0);
            num += 4;
            this._AudioFrame.TotalPackets = 0;
            // The length must fit between offset 57 and the end of the buffer. Otherwise the
            // header fields of _AudioFrame are updated, but no data is copied and nothing is
            // raised.
            if (this._AudioFrame.Length >= 0 && this._AudioFrame.Length <= buf.Length - 57)
            {
                this._AudioFrame.Data = new byte[this._AudioFrame.Length];
                Array.Copy(buf, 57, this._AudioFrame.Data, 0, this._AudioFrame.Length);
                if (this._onResponseAudioFrame2 != null)
                {
                    this._onResponseAudioFrame2(this._AudioFrame);
                }
            }
        }

        public event EH_ResponseVideoFrame OnResponseVideoFrame
        {
            add { lock (this) {
                this._onResponseVideoFrame = (EH_ResponseVideoFrame)Delegate.Combine(this._onResponseVideoFrame, value);
            } }
            remove { lock (this) {
                this._onResponseVideoFrame = (EH_ResponseVideoFrame)Delegate.Remove(this._onResponseVideoFrame, value);
            } }
        }

        /// <summary>
        /// Layout, big-endian 32-bit unless noted: ShowNo 18, RecNo 22, Flag 26, SecTick 30,
        /// reverse byte 34, mode byte 35, MAC 36..41, Time 42, Index 46, ActionCode 50, key-frame
        /// byte 54, Length 55. The payload starts at 59.
        /// </summary>
        private void ParserResponseVideoFrame2(byte[] buf)
        {
            int num = 18;
            this._VideoFrame.ShowNo = BitConverter.ToInt32(new byte[]
			{
				buf[num + 3],
				buf[num + 2],
				buf[num + 1],
				buf[num]
			}, 0);
            num += 4;
            this._VideoFrame.RecNo = BitConverter.ToInt32(new byte[]
			{
				buf[num + 3],
				buf[num + 2],
				buf[num + 1],
				buf[num]
			}, 0);
            num += 4;
            this._VideoFrame.Flag = BitConverter.ToInt32(new byte[]
			{
				buf[num + 3],
				buf[num + 2],
				buf[num + 1],
				buf[num]
			}, 0);
            num += 4;
            this._VideoFrame.SecTick = BitConverter.ToInt32(new byte[]
			{
				buf[num + 3],
				buf[num + 2],
				buf[num + 1],
				buf[num]
			}, 0);
            num += 4;
            if (buf[num] == 0)
            {
                this._VideoFrame.Reverse = false;
            }
            else
            {
                this._VideoFrame.Reverse = true;
            }
            num++;
            this._VideoFrame.Mode = (CTxTcp.PlayActionCode)buf[num];
            num++;
            this._VideoFrame.mac = buf[num].ToString("X2") + buf[num + 1].ToString("X2") + buf[num + 2].ToString("X2") + buf[num + 3].ToString("X2") + buf[num + 4].ToString("X2") + buf[num + 5].ToString("X2");
            num += 6;
            this._VideoFrame.Time = BitConverter.ToInt32(new byte[]
			{
				buf[num + 3],
				buf[num + 2],
				buf[num + 1],
				buf[num]
			}, 0);
            num += 4;
            this._VideoFrame.Index = BitConverter.ToInt32(new byte[]
			{
				buf[num + 3],
				buf[num + 2],
				buf[num + 1],
				buf[num]
			}, 0);
            num += 4;
            this._VideoFrame.ActionCode = BitConverter.ToInt32(new byte[]
			{
				buf[num + 3],
				buf[num + 2],
				buf[num + 1],
				buf[num]
			}, 0);
            num += 4;
            this._VideoFrame.IsKeyFrame = buf[num] == 1;
            num++;
            this._VideoFrame.Length = BitConverter.ToInt32(new byte[]
			{
				buf[num + 3],
				buf[num + 2],
				buf[num + 1],
				buf[num]
			}, 0);
            num += 4;
            this._VideoFrame.TotalPackets = 0;
            // The same bound as for audio, with the payload at 59. A frame that does not fit
            // leaves the updated header fields in _VideoFrame but raises nothing.
            if (this._VideoFrame.Length >= 0 && this._VideoFrame.Length <= buf.Length - 59)
            {
                this._VideoFrame.Data = new byte[this._VideoFrame.Length];
                Array.Copy(buf, 59, this._VideoFrame.Data, 0, this._VideoFrame.Data.Length);
                if (this._onResponseVideoFrame != null)
                {
                    this._onResponseVideoFrame(this._VideoFrame);
                }
            }
        }

        public event EH_PlayResponse OnPlayResponse
        {
            add { lock (this) {
                this._onPlayResponse = (EH_PlayResponse)Delegate.Combine(this._onPlayResponse, value);
            } }
            remove { lock (this) {
                this._onPlayResponse = (EH_PlayResponse)Delegate.Remove(this._onPlayResponse, value);
            } }
        }

        private void ParserPlayResponse(byte[] buf)
        {
            int start = 18;
            // Action number 18..21 and requested action code 22..25 are big-endian 32-bit values,
            // and the result is the byte at 26.
            int actionNo = BitConverter.ToInt32(new byte[]
			{
				buf[start + 3],
				buf[start + 2],
				buf[start + 1],
				buf[start]
			}, 0);
            start += 4;
            int requestActionCode = BitConverter.ToInt32(new byte[]
			{
				buf[start + 3],
				buf[start + 2],
				buf[start + 1],
				buf[start]
			}, 0);
            start += 4;
            byte Result = buf[start];
            if (this._onPlayResponse != null)
            {
                this._onPlayResponse(actionNo, requestActionCode, Result);
            }
        }

        public event EH_PlayAction2 OnPlayAction2
        {
            add { lock (this) {
                this._onPlayAction2 = (EH_PlayAction2)Delegate.Combine(this._onPlayAction2, value);
            } }
            remove { lock (this) {
                this._onPlayAction2 = (EH_PlayAction2)Delegate.Remove(this._onPlayAction2, value);
            } }
        }

        /// <summary>
        /// Fields start at 18, since byte 17 holds the sub-code that chose this method. The layout
        /// is: action 18, ShowNo 19..22, RecNo 23..26, MAC 27..32, stream type 33, seek, start and
        /// end times 34..45, seek mode 46, playback way 47, and action code 48..51.
        /// </summary>
        private void ParserPlayAction2(byte[] buf)
        {
            PlayInfo info = default(PlayInfo);
            int start = 12;

            start++;
            int num2 = BitConverter.ToInt32(new byte[]
			{
				buf[start + 3],
				buf[start + 2],
				buf[start + 1],
				buf[start]
			}, 0);
            start = 17;
            start++;
            info.Action = (CTxTcp.PlayActionCode)buf[start];
            start ++;
            info.ShowNo = BitConverter.ToInt32(new byte[]
			{
				buf[start + 3],
				buf[start + 2],
				buf[start + 1],
				buf[start]
			}, 0);
            start += 4;
            info.RecNo = BitConverter.ToInt32(new byte[]
			{
				buf[start + 3],
				buf[start + 2],
				buf[start + 1],
				buf[start]
			}, 0);
            start += 4;
            info.MAC = buf[start].ToString("X2") + buf[start + 1].ToString("X2") + buf[start + 2].ToString("X2") + buf[start + 3].ToString("X2") + buf[start + 4].ToString("X2") + buf[start + 5].ToString("X2");
            start += 6;
            info.type = (TxEnum.PlayStreamType)buf[start];
            start++;
            info.SeekTime = BitConverter.ToInt32(new byte[]
			{
				buf[start + 3],
				buf[start + 2],
				buf[start + 1],
				buf[start]
			}, 0);
            start += 4;
            info.StartTime = BitConverter.ToInt32(new byte[]
			{
				buf[start + 3],
				buf[start + 2],
				buf[start + 1],
				buf[start]
			}, 0);
            start += 4;
            info.EndTime = BitConverter.ToInt32(new byte[]
			{
				buf[start + 3],
				buf[start + 2],
				buf[start + 1],
				buf[start]
			}, 0);
            start += 4;
            info.SeekMode = (TxEnum.PlaySeekMode)buf[start];
            start++;
            info.Way = (PlaybackWay)buf[start];
            start++;

            info.ActionCode = BitConverter.ToInt32(new byte[]
			{
				buf[start + 3],
				buf[start + 2],
				buf[start + 1],
				buf[start]
			}, 0);
            start += 4;
            if (this._onPlayAction2 != null)
            {
                this._onPlayAction2(info);
            }
        }

        public event EH_PlayActionSync OnPlayActionSync
        {
            add { lock (this) {
                this._onPlayActionSync = (EH_PlayActionSync)Delegate.Combine(this._onPlayActionSync, value);
            } }
            remove { lock (this) {
                this._onPlayActionSync = (EH_PlayActionSync)Delegate.Remove(this._onPlayActionSync, value);
            } }
        }

        private void ParserPlayActionSync(byte[] buf)
        {
            SyncPlayInfo info = new SyncPlayInfo();
            int start = 13;
            // The big-endian value at 13..16 plus 12 is taken as the end offset of the message
            // body. It only decides whether the optional flag after the play list is present.
            int maxPosition = BitConverter.ToInt32(new byte[]
			{
				buf[start + 3],
				buf[start + 2],
				buf[start + 1],
				buf[start]
			}, 0) + 12;
            start = 18;
            // Layout: action 18, stream type 19, then big-endian seek, start and end times 20..31,
            // seek mode 32, action serial 33..36 and item count 37; items begin at 38.
            info.Action = (CTxTcp.PlayActionCode)buf[start];
            start++;
            info.type = (TxEnum.PlayStreamType)buf[start];
            start ++;
            info.SeekTime = BitConverter.ToInt32(new byte[]
			{
				buf[start + 3],
				buf[start + 2],
				buf[start + 1],
				buf[start]
			}, 0);
            start += 4;
            info.StartTime = BitConverter.ToInt32(new byte[]
			{
				buf[start + 3],
				buf[start + 2],
				buf[start + 1],
				buf[start]
			}, 0);
            start += 4;
            info.EndTime = BitConverter.ToInt32(new byte[]
			{
				buf[start + 3],
				buf[start + 2],
				buf[start + 1],
				buf[start]
			}, 0);
            start += 4;
            info.SeekMode = (TxEnum.PlaySeekMode)buf[start];
            start++;
            info.ActionSN = BitConverter.ToInt32(new byte[]
			{
				buf[start + 3],
				buf[start + 2],
				buf[start + 1],
				buf[start]
			}, 0);
            start += 4;
            byte playItems = buf[start];
            start++;
            info.PlayList = new List<SyncPlay>();
            // Each item is 14 bytes: 32-bit ShowNo, 32-bit RecNo and a 6-byte MAC. Example: 2
            // items fill 38..65.
            for (byte i = 0; i < playItems; i++)
            {
                SyncPlay play = default(SyncPlay);
                play.ShowNo = BitConverter.ToInt32(new byte[]
				{
					buf[start + 3],
					buf[start + 2],
					buf[start + 1],
					buf[start]
				}, 0);
                start += 4;
                play.RecNo = BitConverter.ToInt32(new byte[]
				{
					buf[start + 3],
					buf[start + 2],
					buf[start + 1],
					buf[start]
				}, 0);
                start += 4;
                play.MAC = buf[start].ToString("X2") + buf[start + 1].ToString("X2") + buf[start + 2].ToString("X2") + buf[start + 3].ToString("X2") + buf[start + 4].ToString("X2") + buf[start + 5].ToString("X2");
                start += 6;
                info.PlayList.Add(play);
            }
            // The I-frame-only flag is optional. It is read only when its offset is before
            // maxPosition; otherwise it keeps the value new SyncPlayInfo() gave it. Example: with
            // two items the flag sits at 66 and is read only if maxPosition is above 66.
            if (start < maxPosition)
            {
                info.I_Frame_Only = buf[start] == 1;
            }
            start++;
            if (this._onPlayActionSync != null)
            {
                this._onPlayActionSync(info);
            }
        }

        /// <summary>
        /// Searches buffer[start..len) for the 4-byte CTxTcp.TX_START marker and returns its index,
        /// or -1 when the first marker byte never occurs. Array.IndexOf throws
        /// ArgumentOutOfRangeException when start is above len or len exceeds the buffer length.
        /// </summary>
        public int GetStartIndex(byte[] buffer, int len, int start)
        {
            int num = start;
            do
            {
                num = Array.IndexOf<byte>(buffer, CTxTcp.TX_START[0], num, len - num);
                // A full check needs four bytes, so it is done only when the match is at or before
                // len - 4. After a partial match the search resumes one byte further on.
                if ((num > -1) && (num <= (len - 4)))
                {
                    bool flag = ((buffer[num + 1] == CTxTcp.TX_START[1]) && (buffer[num + 2] == CTxTcp.TX_START[2])) && (buffer[num + 3] == CTxTcp.TX_START[3]);
                    if (flag)
                    {
                        return num;
                    }
                    num++;
                }
                else
                {
                    // IndexOf returned -1, or the first byte matched within the last three bytes
                    // before len. That last index is returned without checking the marker bytes
                    // beyond len. Example: len 100 and a first-byte match at 98 returns 98.
                    return num;
                }
            }
            while (num < len);
            return -1;
        }
    }
}
