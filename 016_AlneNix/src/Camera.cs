/*
 * Keeps the state of one networked video device and relays its replies as events. Camera extends
 * CTxTcp and overrides its _parser_On* and _client_OnDisconnected hooks. Most overrides store the
 * reported values in Channel and Stream objects, raise a matching event with the Camera as sender,
 * and then call the base handler. The channel count is fixed at construction from the device type,
 * and each Channel holds six Stream entries keyed by stream id. A successful login reply sends a
 * batch of queries for every channel and stream, and the handlers below write the answers into
 * those same objects.
 */
namespace AlneNix
{
    using libIVSDataStruct;
    using libTools;
    using System;
    using System.Collections.Generic;
    using System.Runtime.CompilerServices;

    /// <summary>
    /// Channel-level lookups take a stream id through TxEnum.__ChIDs to an index into _Channels,
    /// and most handlers skip the update when that index is past the array. Video and audio
    /// payloads are copied out of the raw packet buffer before subscribers see them.
    /// </summary>
    public class Camera : CTxTcp
    {
        /// <summary>
        /// The device MAC as given to the constructor. InitChannel replaces its first two
        /// characters to build each channel MAC, so it needs at least two characters.
        /// Channel.MACBytes later reads twelve hex digits with no separators from the result.
        /// </summary>
        private string _mac;
        /// <summary>
        /// Overwritten by every login reply, so a failed re-login turns this back to false.
        /// </summary>
        private bool _IsLogin;
        /// <summary>
        /// Fixed at construction. It picks the channel count in InitChannel, and the value Empty
        /// means no channels are built.
        /// </summary>
        private CTxUDPDefine.TypeIDs _TypeID;
        /// <summary>
        /// Empty until the device reports a firmware version through _parser_OnResponseFirmwareVer.
        /// </summary>
        private string _FirmwareVer;

        /// <summary>
        /// Every event here uses explicit accessors marked Synchronized, which take the instance
        /// lock so that concurrent subscribe and unsubscribe calls are serialised. The raising code
        /// reads the private delegate field directly and checks it for null first.
        /// </summary>
        public event EH_Camera_LoginResponse OnCameraLoginResponse
        {
            [MethodImpl(MethodImplOptions.Synchronized)]
            add
            {
                this.onCameraLoginResponse = (EH_Camera_LoginResponse) Delegate.Combine(this.onCameraLoginResponse, value);
            }
            [MethodImpl(MethodImplOptions.Synchronized)]
            remove
            {
                this.onCameraLoginResponse = (EH_Camera_LoginResponse) Delegate.Remove(this.onCameraLoginResponse, value);
            }
        }

        /// <summary>
        /// Raised only when the reported type byte is a defined TypeIDs value. Other replies are
        /// dropped without notice.
        /// </summary>
        public event EH_Camera_ResponseMACAddress OnResponseMACAddress
        {
            [MethodImpl(MethodImplOptions.Synchronized)]
            add
            {
                this.onResponseMACAddress = (EH_Camera_ResponseMACAddress) Delegate.Combine(this.onResponseMACAddress, value);
            }
            [MethodImpl(MethodImplOptions.Synchronized)]
            remove
            {
                this.onResponseMACAddress = (EH_Camera_ResponseMACAddress) Delegate.Remove(this.onResponseMACAddress, value);
            }
        }

        /// <summary>
        /// Raised after _Supports has been rebuilt from the same value, so handlers can already
        /// call IsSupport.
        /// </summary>
        public event EH_Camera_VerInfo OnVerInfo
        {
            [MethodImpl(MethodImplOptions.Synchronized)]
            add
            {
                this.onVerInfo = (EH_Camera_VerInfo) Delegate.Combine(this.onVerInfo, value);
            }
            [MethodImpl(MethodImplOptions.Synchronized)]
            remove
            {
                this.onVerInfo = (EH_Camera_VerInfo) Delegate.Remove(this.onVerInfo, value);
            }
        }

        public event EH_Camera_MicroBlocksResponse OnCameraMicroBlocksResponse
        {
            [MethodImpl(MethodImplOptions.Synchronized)]
            add
            {
                this.onCameraMicroBlocksResponse = (EH_Camera_MicroBlocksResponse) Delegate.Combine(this.onCameraMicroBlocksResponse, value);
            }
            [MethodImpl(MethodImplOptions.Synchronized)]
            remove
            {
                this.onCameraMicroBlocksResponse = (EH_Camera_MicroBlocksResponse) Delegate.Remove(this.onCameraMicroBlocksResponse, value);
            }
        }

        public event EH_Camera_CardReaderResponse OnCameraCardReaderResponse
        {
            [MethodImpl(MethodImplOptions.Synchronized)]
            add
            {
                this.onCameraCardReaderResponse = (EH_Camera_CardReaderResponse) Delegate.Combine(this.onCameraCardReaderResponse, value);
            }
            [MethodImpl(MethodImplOptions.Synchronized)]
            remove
            {
                this.onCameraCardReaderResponse = (EH_Camera_CardReaderResponse) Delegate.Remove(this.onCameraCardReaderResponse, value);
            }
        }

        public event EH_Camera_Alarm OnCameraAlarm
        {
            [MethodImpl(MethodImplOptions.Synchronized)]
            add
            {
                this.onCameraAlarm = (EH_Camera_Alarm) Delegate.Combine(this.onCameraAlarm, value);
            }
            [MethodImpl(MethodImplOptions.Synchronized)]
            remove
            {
                this.onCameraAlarm = (EH_Camera_Alarm) Delegate.Remove(this.onCameraAlarm, value);
            }
        }

        public event EH_Camera_IVSAlarm OnIVSAlarm
        {
            [MethodImpl(MethodImplOptions.Synchronized)]
            add
            {
                this.onIVSAlarm = (EH_Camera_IVSAlarm) Delegate.Combine(this.onIVSAlarm, value);
            }
            [MethodImpl(MethodImplOptions.Synchronized)]
            remove
            {
                this.onIVSAlarm = (EH_Camera_IVSAlarm) Delegate.Remove(this.onIVSAlarm, value);
            }
        }

        public event EH_Camera_MotionEnhancedAlarm OnMotionEnhancedAlarm
        {
            [MethodImpl(MethodImplOptions.Synchronized)]
            add
            {
                this.onMotionEnhancedAlarm = (EH_Camera_MotionEnhancedAlarm) Delegate.Combine(this.onMotionEnhancedAlarm, value);
            }
            [MethodImpl(MethodImplOptions.Synchronized)]
            remove
            {
                this.onMotionEnhancedAlarm = (EH_Camera_MotionEnhancedAlarm) Delegate.Remove(this.onMotionEnhancedAlarm, value);
            }
        }

        /// <summary>
        /// Always raised with false from _client_OnDisconnected, before the base disconnect
        /// handling runs.
        /// </summary>
        public event EH_Camera_Disconnected OnDisconnected
        {
            [MethodImpl(MethodImplOptions.Synchronized)]
            add
            {
                this.onDisconnected = (EH_Camera_Disconnected) Delegate.Combine(this.onDisconnected, value);
            }
            [MethodImpl(MethodImplOptions.Synchronized)]
            remove
            {
                this.onDisconnected = (EH_Camera_Disconnected) Delegate.Remove(this.onDisconnected, value);
            }
        }

        /// <summary>
        /// Handlers receive the channel index, not the stream id, together with the reported name.
        /// </summary>
        public event EH_Camera_ResponseCameraName OnResponseCameraName
        {
            [MethodImpl(MethodImplOptions.Synchronized)]
            add
            {
                this.onResponseCameraName = (EH_Camera_ResponseCameraName) Delegate.Combine(this.onResponseCameraName, value);
            }
            [MethodImpl(MethodImplOptions.Synchronized)]
            remove
            {
                this.onResponseCameraName = (EH_Camera_ResponseCameraName) Delegate.Remove(this.onResponseCameraName, value);
            }
        }

        /// <summary>
        /// Handlers get a new array that holds only the payload bytes, plus a flag that is true
        /// when the frame's marker byte is zero.
        /// </summary>
        public event EH_Camera_VideoFrameCompleted OnVideoFrameCompleted
        {
            [MethodImpl(MethodImplOptions.Synchronized)]
            add
            {
                this.onVideoFrameCompleted = (EH_Camera_VideoFrameCompleted) Delegate.Combine(this.onVideoFrameCompleted, value);
            }
            [MethodImpl(MethodImplOptions.Synchronized)]
            remove
            {
                this.onVideoFrameCompleted = (EH_Camera_VideoFrameCompleted) Delegate.Remove(this.onVideoFrameCompleted, value);
            }
        }

        public event EH_Camera_AudioFrameCompleted OnAudioFrameCompleted
        {
            [MethodImpl(MethodImplOptions.Synchronized)]
            add
            {
                this.onAudioFrameCompleted = (EH_Camera_AudioFrameCompleted) Delegate.Combine(this.onAudioFrameCompleted, value);
            }
            [MethodImpl(MethodImplOptions.Synchronized)]
            remove
            {
                this.onAudioFrameCompleted = (EH_Camera_AudioFrameCompleted) Delegate.Remove(this.onAudioFrameCompleted, value);
            }
        }

        /// <summary>
        /// Handlers receive the raw FPS and resolution bytes. The adjusted resolution is stored on
        /// the Stream.
        /// </summary>
        public event EH_Camera_RecordSetting OnCameraRecordSetting
        {
            [MethodImpl(MethodImplOptions.Synchronized)]
            add
            {
                this.onCameraRecordSetting = (EH_Camera_RecordSetting) Delegate.Combine(this.onCameraRecordSetting, value);
            }
            [MethodImpl(MethodImplOptions.Synchronized)]
            remove
            {
                this.onCameraRecordSetting = (EH_Camera_RecordSetting) Delegate.Remove(this.onCameraRecordSetting, value);
            }
        }

        /// <summary>
        /// Raised only when the stream's channel exists on this camera.
        /// </summary>
        public event EH_Camera_FrameRate OnFrameRate
        {
            [MethodImpl(MethodImplOptions.Synchronized)]
            add
            {
                this.onFrameRate = (EH_Camera_FrameRate) Delegate.Combine(this.onFrameRate, value);
            }
            [MethodImpl(MethodImplOptions.Synchronized)]
            remove
            {
                this.onFrameRate = (EH_Camera_FrameRate) Delegate.Remove(this.onFrameRate, value);
            }
        }

        /// <summary>
        /// Builds the support table and, for a known device type, the channel array. With
        /// TypeIDs.Empty, _Channels stays null.
        /// </summary>
        public Camera(string mac, CTxUDPDefine.TypeIDs TypeID)
        {
            this._FirmwareVer = string.Empty;
            // One flag per PDSupports value, all false until the first version reply arrives in
            // _parser_OnVerInfo.
            this._Supports = new bool[Enum.GetValues(typeof(TxEnum.PDSupports)).Length];
            this._mac = mac;
            this._TypeID = TypeID;
            // Empty skips channel creation entirely. Handlers that index _Channels therefore
            // depend on a real type having been given.
            if (this._TypeID != CTxUDPDefine.TypeIDs.Empty)
            {
                this.InitChannel();
            }
        }

        /// <summary>
        /// The finalizer passes false to Dispose, so only the base class decides what to release
        /// when there is no explicit dispose.
        /// </summary>
        ~Camera()
        {
            this.Dispose(false);
        }

        /// <summary>
        /// Adds nothing; it forwards to CTxTcp's disposal.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            base.Dispose(disposing);
        }

        /// <summary>
        /// Joins host and port with an underscore, for example CreateDicKey("cam", 80) gives
        /// "cam_80". The dicKey property uses the same format, so keys built from either place
        /// match.
        /// </summary>
        public static string CreateDicKey(string ip, int port)
        {
            return $"{ip}_{port}";
        }

        /// <summary>
        /// Sets the channel count from _TypeID and creates one Channel per index, each with its own
        /// derived MAC. Unknown types leave _Channels null after logging.
        /// </summary>
        private void InitChannel()
        {
            int num = 0;
            // Counts per type: Camera and VideoServer get 1, MultiPD 2, PD2835, HISI16, NVS4 and
            // RTSPProxy_4CH 4, RTSPProxy 6, NVS8_3520 8, and NVS16 16.
            switch (this._TypeID)
            {
                case CTxUDPDefine.TypeIDs.Camera:
                case CTxUDPDefine.TypeIDs.VideoServer:
                    num = 1;
                    break;

                case CTxUDPDefine.TypeIDs.MultiPD:
                    num = 2;
                    break;

                case CTxUDPDefine.TypeIDs.PD2835:
                case CTxUDPDefine.TypeIDs.HISI16:
                case CTxUDPDefine.TypeIDs.NVS4:
                case CTxUDPDefine.TypeIDs.RTSPProxy_4CH:
                    num = 4;
                    break;

                case CTxUDPDefine.TypeIDs.NVS8_3520:
                    num = 8;
                    break;

                case CTxUDPDefine.TypeIDs.NVS16:
                    num = 0x10;
                    break;

                case CTxUDPDefine.TypeIDs.RTSPProxy:
                    num = 6;
                    break;

                // An unmapped type is logged here and again below, because num stays 0.
                default:
                    CLog.WriteLine(CLog.LogType.Execption, "UnDefined TypeID : {0}", new object[] { this._TypeID });
                    num = 0;
                    break;
            }
            // Covers only the default case, since every listed type sets a positive count.
            if (num <= 0)
            {
                CLog.WriteLine(CLog.LogType.Execption, "Camera UnDefined TypeID : {0} mac:{1}", new object[] { this._TypeID, this._mac });
            }
            else
            {
                // Channel ids run from 0 to num-1. Channel's constructor builds streams only for
                // ids 0 to 15, which covers the largest count of 16.
                this._Channels = new Channel[num];
                for (int i = 0; i < this._Channels.Length; i++)
                {
                    // The channel index as two uppercase hex digits replaces the first two MAC
                    // characters. For example, with mac "0A1B2C3D4E5F", channel 1 gets
                    // "011B2C3D4E5F" and channel 10 gets "0A1B2C3D4E5F".
                    string mac = i.ToString("X2") + this._mac.Substring(2);
                    this._Channels[i] = new Channel(i, mac, num);
                }
            }
        }

        /// <summary>
        /// Passes the multicast group address and port straight to the command object. Nothing is
        /// stored here.
        /// </summary>
        public void SetIGMPJoin(string ip, int port)
        {
            this.Cmd.PD_SetIGMPJoin(ip, port);
        }

        /// <summary>
        /// Subscribers hear about the disconnect before the base class handles it.
        /// </summary>
        protected override void _client_OnDisconnected(CTcpClient sender)
        {
            if (this.onDisconnected != null)
            {
                this.onDisconnected(this, false);
            }
            base._client_OnDisconnected(sender);
        }

        /// <summary>
        /// Subscribers see the alarm first; the base handler runs afterwards.
        /// </summary>
        protected override void _parser_OnAlarm(TxStruct.AlarmInfo info)
        {
            if (this.onCameraAlarm != null)
            {
                this.onCameraAlarm(this, info);
            }
            base._parser_OnAlarm(info);
        }

        /// <summary>
        /// Cuts the audio payload out of the raw packet and raises OnAudioFrameCompleted. Any
        /// exception, such as a buffer too short to hold the length field, is logged, and the base
        /// handler is then skipped.
        /// </summary>
        protected override void _parser_OnAudioFrame(byte[] buf)
        {
            try
            {
                // This lookup needs channel 0 with stream ch_0_0. With no channels it throws, and
                // the catch below logs the error.
                Channel.Stream stream = this._Channels[0].Streams[TxEnum.StreamIDs.ch_0_0];
                // The length field starts at offset 21 (0x15).
                int index = 0x15;
                // The two bytes are swapped before conversion, so on a little-endian host buf[21]
                // is the high byte. For example, 0x01 followed by 0x40 gives length 0x0140, which
                // is 320.
                ushort num2 = BitConverter.ToUInt16(new byte[] { buf[index + 1], buf[index] }, 0);
                index += 2;
                // Continuing the example, the payload spans bytes 23 to 342, so the buffer must be
                // at least 343 bytes long. A shorter buffer is logged and no event is raised.
                if (buf.Length >= (num2 + index))
                {
                    // Copied into its own array, so subscribers can keep it after the receive
                    // buffer is reused.
                    byte[] destinationArray = new byte[num2];
                    Array.Copy(buf, index, destinationArray, 0, destinationArray.Length);
                    if (this.onAudioFrameCompleted != null)
                    {
                        this.onAudioFrameCompleted(this, destinationArray);
                    }
                }
                else
                {
                    CLog.WriteLine(CLog.LogType.Execption, "CTxCamera::_parser_OnAudioFrame Frame Size Error!");
                }
                // Runs whether or not the size check passed, as long as nothing threw.
                base._parser_OnAudioFrame(buf);
            }
            catch (Exception exception1)
            {
                CLog.WriteLine(CLog.LogType.Execption, "CTxCamera::_parser_OnAudioFrame msg = {0}", new object[] { exception1.Message });
            }
        }

        /// <summary>
        /// Forwards the card reader reply to subscribers, then calls the base handler.
        /// </summary>
        protected override void _parser_OnCardReaderResponse(TxStruct.CCardReaderInfo info)
        {
            if (this.onCameraCardReaderResponse != null)
            {
                this.onCameraCardReaderResponse(this, info);
            }
            base._parser_OnCardReaderResponse(info);
        }

        /// <summary>
        /// Stores the reported CMS settings on the channel that owns the stream.
        /// </summary>
        protected override void _parser_OnCMSSettings(TxEnum.StreamIDs StrmID, TxStruct.CMSSettings settings)
        {
            // __ChIDs maps a stream id to its channel index. Only the upper bound is checked
            // against this camera's channel count.
            int num = TxEnum.__ChIDs[StrmID];
            if (num < this._Channels.Length)
            {
                this._Channels[num].CMSSettings = settings;
            }
            base._parser_OnCMSSettings(StrmID, settings);
        }

        /// <summary>
        /// Forwards the IVS alarm object unchanged, before the base handler runs.
        /// </summary>
        protected override void _parser_OnIVSAlarm(CIVSAlarm alarm)
        {
            if (this.onIVSAlarm != null)
            {
                this.onIVSAlarm(this, alarm);
            }
            base._parser_OnIVSAlarm(alarm);
        }

        /// <summary>
        /// Records the login result and, on success, sends a round of queries for every channel and
        /// stream. After that it raises OnCameraLoginResponse and calls the base handler.
        /// </summary>
        protected override void _parser_OnLoginResponse(bool LoginOK)
        {
            this._IsLogin = LoginOK;
            // Queries go out only on success and only when channels exist. A failed login still
            // updates _IsLogin and still raises the event.
            if (LoginOK && ((this._TypeID != CTxUDPDefine.TypeIDs.Empty) && (this._Channels != null)))
            {
                // Example: a MultiPD device has 2 channels with 6 streams each. That gives 2 × 2
                // channel queries plus 12 × 4 stream queries, 52 sends in all.
                for (int i = 0; i < this._Channels.Length; i++)
                {
                    // Cmd is checked before every send. If it is null, that send is skipped, but
                    // the loops and the event still run.
                    if (this.Cmd != null)
                    {
                        // __StreamIDs[i][0] is the first stream id of channel i. It is used as the
                        // channel address for the CMS settings and name queries.
                        this.Cmd.PD_GetCMSSettings((byte) TxEnum.__StreamIDs[i][0], TxEnum.CMSSettingsMode.All_Settings);
                    }
                    if (this.Cmd != null)
                    {
                        this.Cmd.PD_Get_CameraName((byte) TxEnum.__StreamIDs[i][0]);
                    }
                    // Each of the channel's six streams is asked for its other-channel info, frame
                    // rate, resolution and record setting, in that order. The handlers below write
                    // whatever the device reports into the same Stream objects.
                    foreach (KeyValuePair<TxEnum.StreamIDs, Channel.Stream> pair in this._Channels[i].Streams)
                    {
                        if (this.Cmd != null)
                        {
                            this.Cmd.PD_OtherChannel(pair.Value.StreamID);
                        }
                        if (this.Cmd != null)
                        {
                            this.Cmd.PD_Get_FrameRate(pair.Value.StreamID);
                        }
                        if (this.Cmd != null)
                        {
                            this.Cmd.PD_Get_Resolution(pair.Value.StreamID);
                        }
                        if (this.Cmd != null)
                        {
                            this.Cmd.PD_RecordSetting(pair.Value.StreamID, 0);
                        }
                    }
                }
            }
            // Raised after the queries have been sent, so subscribers see the login result before
            // any query has been answered by this code.
            if (this.onCameraLoginResponse != null)
            {
                this.onCameraLoginResponse(this, LoginOK);
            }
            base._parser_OnLoginResponse(LoginOK);
        }

        /// <summary>
        /// Forwards the micro block reply to subscribers, then calls the base handler.
        /// </summary>
        protected override void _parser_OnMicroBlocksResponse(TxStruct.CMicroBlocks blocks)
        {
            if (this.onCameraMicroBlocksResponse != null)
            {
                this.onCameraMicroBlocksResponse(this, blocks);
            }
            base._parser_OnMicroBlocksResponse(blocks);
        }

        /// <summary>
        /// Forwards the enhanced motion alarm to subscribers, then calls the base handler.
        /// </summary>
        protected override void _parser_OnMotionEnhancedAlarm(CMotionEnhancedAlarm alarm)
        {
            if (this.onMotionEnhancedAlarm != null)
            {
                this.onMotionEnhancedAlarm(this, alarm);
            }
            base._parser_OnMotionEnhancedAlarm(alarm);
        }

        /// <summary>
        /// Copies interval, bit rate, size and interlace from the reply into the matching Stream.
        /// No event is raised.
        /// </summary>
        protected override void _parser_OnOtherChannel(TxEnum.StreamIDs strmID, TxStruct.OtherChannelInfo info)
        {
            int num = TxEnum.__ChIDs[strmID];
            if (num < this._Channels.Length)
            {
                Channel.Stream stream = this._Channels[num].Streams[strmID];
                stream.IPInterval = info.IPInterval;
                stream.BitRate = info.BitRate;
                stream.Height = info.Height;
                stream.Width = info.Width;
                stream.Interlace = info.Interlace;
            }
            base._parser_OnOtherChannel(strmID, info);
        }

        /// <summary>
        /// Stores the recording FPS and resolution on the reporting stream. The channel index from
        /// __ChIDs is used without a length check, so StrmID must belong to a channel that exists
        /// here.
        /// </summary>
        protected override void _parser_OnRecordSetting(TxEnum.StreamIDs StrmID, byte FPS, byte Resolution)
        {
            int index = TxEnum.__ChIDs[StrmID];
            Channel.Stream stream = this._Channels[index].Streams[StrmID];
            // For an FPS of 5 or less, a report on a channel's _0 stream is also copied to that
            // channel's _2 stream. Example: ch_1_0 with FPS 3 sets RecFPS 3 on both ch_1_0 and
            // ch_1_2, while FPS 15 sets only ch_1_0. Only channels 0 to 7 are listed, so _0
            // reports from channels 8 to 15 are never copied.
            if (FPS <= 5)
            {
                switch (StrmID)
                {
                    case TxEnum.StreamIDs.ch_0_0:
                        this._Channels[index].Streams[TxEnum.StreamIDs.ch_0_2].RecFPS = FPS;
                        break;

                    case TxEnum.StreamIDs.ch_1_0:
                        this._Channels[index].Streams[TxEnum.StreamIDs.ch_1_2].RecFPS = FPS;
                        break;

                    case TxEnum.StreamIDs.ch_2_0:
                        this._Channels[index].Streams[TxEnum.StreamIDs.ch_2_2].RecFPS = FPS;
                        break;

                    case TxEnum.StreamIDs.ch_3_0:
                        this._Channels[index].Streams[TxEnum.StreamIDs.ch_3_2].RecFPS = FPS;
                        break;

                    case TxEnum.StreamIDs.ch_4_0:
                        this._Channels[index].Streams[TxEnum.StreamIDs.ch_4_2].RecFPS = FPS;
                        break;

                    case TxEnum.StreamIDs.ch_5_0:
                        this._Channels[index].Streams[TxEnum.StreamIDs.ch_5_2].RecFPS = FPS;
                        break;

                    case TxEnum.StreamIDs.ch_6_0:
                        this._Channels[index].Streams[TxEnum.StreamIDs.ch_6_2].RecFPS = FPS;
                        break;

                    case TxEnum.StreamIDs.ch_7_0:
                        this._Channels[index].Streams[TxEnum.StreamIDs.ch_7_2].RecFPS = FPS;
                        break;
                }
            }
            // The reporting stream always takes the new FPS, whatever its value.
            stream.RecFPS = FPS;
            // Bytes 0 and 1 map to D1CIF and CIF. Any other value, for example 7, is stored as
            // D1CIF.
            if (Enum.IsDefined(typeof(Channel.Stream.enumRecResolution), Resolution))
            {
                stream.RecResolution = (Channel.Stream.enumRecResolution) Resolution;
            }
            else
            {
                stream.RecResolution = Channel.Stream.enumRecResolution.D1CIF;
            }
            // The event carries the original Resolution byte, even when the stored value fell back
            // to D1CIF.
            if (this.onCameraRecordSetting != null)
            {
                this.onCameraRecordSetting(this, StrmID, FPS, Resolution);
            }
            base._parser_OnRecordSetting(StrmID, FPS, Resolution);
        }

        /// <summary>
        /// Stores the name on the owning channel and raises the event only when that channel
        /// exists. The base handler runs in either case.
        /// </summary>
        protected override void _parser_OnResponseCameraName(byte strmID, string name)
        {
            // The stream id arrives as a raw byte and is cast to StreamIDs for the channel lookup.
            int index = TxEnum.__ChIDs[(TxEnum.StreamIDs) strmID];
            if (index < this._Channels.Length)
            {
                this._Channels[index].DeviceName = name;
                if (this.onResponseCameraName != null)
                {
                    this.onResponseCameraName(this, index, name);
                }
            }
            base._parser_OnResponseCameraName(strmID, name);
        }

        /// <summary>
        /// Keeps the latest reported version for the FirmwareVer property. No event is raised.
        /// </summary>
        protected override void _parser_OnResponseFirmwareVer(string fwVer)
        {
            this._FirmwareVer = fwVer;
            base._parser_OnResponseFirmwareVer(fwVer);
        }

        /// <summary>
        /// Stores the frame rate on the stream and notifies subscribers only for channels this
        /// camera has.
        /// </summary>
        protected override void _parser_OnResponseFrameRate(TxEnum.StreamIDs StrmID, short value)
        {
            int index = TxEnum.__ChIDs[StrmID];
            if (index < this._Channels.Length)
            {
                Channel.Stream stream = this._Channels[index].Streams[StrmID];
                stream.FrameRate = value;
                if (this.onFrameRate != null)
                {
                    this.onFrameRate(this, StrmID, value);
                }
            }
            base._parser_OnResponseFrameRate(StrmID, value);
        }

        /// <summary>
        /// Raises the event only for known device types. This handler does not call the base
        /// handler.
        /// </summary>
        protected override void _parser_OnResponseMACAddress(string mac, byte type)
        {
            if (Enum.IsDefined(typeof(CTxUDPDefine.TypeIDs), type) && (this.onResponseMACAddress != null))
            {
                this.onResponseMACAddress(this, mac, type);
            }
        }

        /// <summary>
        /// Only resolution replies for a channel's _1 stream change state here. Their size becomes
        /// the motion reference size of every stream in that channel. Other stream ids, and
        /// BitCount, are passed to the base handler untouched.
        /// </summary>
        protected override void _parser_OnResponseResolution(TxEnum.StreamIDs StrmID, int Width, int Height, short BitCount)
        {
            int index = TxEnum.__ChIDs[StrmID];
            if (index < this._Channels.Length)
            {
                Channel.Stream stream = this._Channels[index].Streams[StrmID];
                // Example: 352×288 reported on ch_2_1 sets MotionRefWidth 352 and MotionRefHeight
                // 288 on all six streams of channel 2. Until such a reply arrives they stay at the
                // Stream default of 320×240.
                switch (StrmID)
                {
                    case TxEnum.StreamIDs.ch_0_1:
                    case TxEnum.StreamIDs.ch_1_1:
                    case TxEnum.StreamIDs.ch_2_1:
                    case TxEnum.StreamIDs.ch_3_1:
                    case TxEnum.StreamIDs.ch_4_1:
                    case TxEnum.StreamIDs.ch_5_1:
                    case TxEnum.StreamIDs.ch_6_1:
                    case TxEnum.StreamIDs.ch_7_1:
                    case TxEnum.StreamIDs.ch_8_1:
                    case TxEnum.StreamIDs.ch_9_1:
                    case TxEnum.StreamIDs.ch_10_1:
                    case TxEnum.StreamIDs.ch_11_1:
                    case TxEnum.StreamIDs.ch_12_1:
                    case TxEnum.StreamIDs.ch_13_1:
                    case TxEnum.StreamIDs.ch_14_1:
                    case TxEnum.StreamIDs.ch_15_1:
                        foreach (KeyValuePair<TxEnum.StreamIDs, Channel.Stream> pair in this._Channels[index].Streams)
                        {
                            pair.Value.MotionRefWidth = Width;
                            pair.Value.MotionRefHeight = Height;
                        }
                        break;
                }
            }
            base._parser_OnResponseResolution(StrmID, Width, Height, BitCount);
        }

        /// <summary>
        /// Turns the capability bit mask into one flag per PDSupports value, raises OnVerInfo, then
        /// calls the base handler.
        /// </summary>
        protected override void _parser_OnVerInfo(uint value)
        {
            Array values = Enum.GetValues(typeof(TxEnum.PDSupports));
            for (int i = 0; i < values.Length; i++)
            {
                // Each enum value is used as a bit position, and the flag goes into slot i, the
                // value's position in the enum. Example: with values 0, 1 and 2 and a mask of 5
                // (binary 101), the slots become true, false, true. IsSupport indexes by the
                // numeric value, so both agree only while the values run 0, 1, 2 and so on.
                this._Supports[i] = (value & (uint) Math.Pow(2.0, (double) ((byte) values.GetValue(i)))) != 0;
            }
            if (this.onVerInfo != null)
            {
                this.onVerInfo(this, value);
            }
            base._parser_OnVerInfo(value);
        }

        /// <summary>
        /// Cuts one video payload out of the raw packet for a known channel and raises
        /// OnVideoFrameCompleted. Errors are logged by the catch, which also skips the base
        /// handler.
        /// </summary>
        protected override void _parser_OnVideoFrame(TxEnum.StreamIDs StrmID, byte[] buf)
        {
            try
            {
                int index = TxEnum.__ChIDs[StrmID];
                if (index < this._Channels.Length)
                {
                    Channel.Stream stream = this._Channels[index].Streams[StrmID];
                    // Layout read here: a marker byte at offset 21, a four-byte length at offsets
                    // 22 to 25 with the high byte first on a little-endian host, and the payload
                    // from offset 26 on.
                    int num2 = 0x15;
                    bool frameFlag = buf[num2] == 0;
                    num2++;
                    // Example: the bytes 00 00 10 00 at offsets 22 to 25 give a length of 0x1000,
                    // which is 4096.
                    uint num4 = BitConverter.ToUInt32(new byte[] { buf[num2 + 3], buf[num2 + 2], buf[num2 + 1], buf[num2] }, 0);
                    num2 += 4;
                    // A uint plus an int is evaluated as a long in C#, so a huge length cannot
                    // wrap around. For the 4096 example, the buffer must be at least 4122 bytes
                    // long.
                    if (buf.Length >= (num4 + num2))
                    {
                        byte[] destinationArray = new byte[num4];
                        Array.Copy(buf, num2, destinationArray, 0, destinationArray.Length);
                        if (this.onVideoFrameCompleted != null)
                        {
                            this.onVideoFrameCompleted(this, StrmID, destinationArray, frameFlag);
                        }
                    }
                    else
                    {
                        CLog.WriteLine(CLog.LogType.Execption, "CTxCamera::_parser_OnVideoFrame Frame Size Error!");
                    }
                }
                // Reached for out-of-range channels and for size errors too. Only an exception
                // skips it.
                base._parser_OnVideoFrame(StrmID, buf);
            }
            catch (Exception exception1)
            {
                CLog.WriteLine(CLog.LogType.Execption, "CTxCamera::_parser_OnVideoFrame msg = {0}", new object[] { exception1.Message });
            }
        }

        /// <summary>
        /// Saves the video header on the stream and copies its size and interlace into the Stream
        /// properties.
        /// </summary>
        protected override void _parser_OnVideoHeader(TxEnum.StreamIDs StrmID, TxStruct.VideoHeaderInfo info)
        {
            int index = TxEnum.__ChIDs[StrmID];
            if (index < this._Channels.Length)
            {
                Channel.Stream stream = this._Channels[index].Streams[StrmID];
                stream.VideoHeaderInfo = info;
                stream.Interlace = info.Interlace;
                stream.Height = info.Height;
                stream.Width = info.Width;
                // After the header is stored, the stream's record setting is requested again. Cmd
                // is not null-checked on this path.
                this.Cmd.PD_RecordSetting(StrmID, 0);
            }
            base._parser_OnVideoHeader(StrmID, info);
        }

        /// <summary>
        /// Stores an image adjustment value on the owning channel. VideoProperties values outside
        /// the six listed are ignored here, but still passed to the base handler.
        /// </summary>
        protected override void _parser_OnVideoProperty(TxEnum.StreamIDs StrmID, TxEnum.VideoProperties prop, int value)
        {
            int index = TxEnum.__ChIDs[StrmID];
            if (index < this._Channels.Length)
            {
                switch (prop)
                {
                    case TxEnum.VideoProperties.Brightness:
                        this._Channels[index].Brightness = value;
                        break;

                    case TxEnum.VideoProperties.Contrast:
                        this._Channels[index].Constrast = value;
                        break;

                    case TxEnum.VideoProperties.Saturation:
                        this._Channels[index].Saturation = value;
                        break;

                    case TxEnum.VideoProperties.Sharpness:
                        this._Channels[index].Sharpness = value;
                        break;

                    case TxEnum.VideoProperties.Hue:
                        this._Channels[index].Hue = value;
                        break;

                    case TxEnum.VideoProperties.Gamma:
                        this._Channels[index].Gamma = value;
                        break;
                }
            }
            base._parser_OnVideoProperty(StrmID, prop, value);
        }

        /// <summary>
        /// Kept in the public _VideoNeedFilter field, which the VideoNeedFilter property reads.
        /// </summary>
        protected override void _parser_OnVideoNeedFilter(bool value)
        {
            this._VideoNeedFilter = value;
            base._parser_OnVideoNeedFilter(value);
        }

        /// <summary>
        /// Backing delegate for OnCameraLoginResponse, which _parser_OnLoginResponse invokes.
        /// </summary>
        private EH_Camera_LoginResponse onCameraLoginResponse;


        #region Property
        /// <summary>
        /// Indexes by the enum's numeric value. Every flag reads false until _parser_OnVerInfo has
        /// run.
        /// </summary>
        public bool IsSupport(TxEnum.PDSupports item)
        {
            return this._Supports[(byte)item];
        }
        /// <summary>
        /// Backing delegate for OnResponseMACAddress.
        /// </summary>
        private EH_Camera_ResponseMACAddress onResponseMACAddress;

        /// <summary>
        /// Built from the base connection's remote endpoint each time it is read. It matches keys
        /// made by CreateDicKey for the same host and port.
        /// </summary>
        public string dicKey
        {
            get
            {
                return CreateDicKey(base.RemoteIP, base.RemotePort);
            }
        }

        public string mac
        {
            get
            {
                return this._mac;
            }
        }

        public bool IsLogin
        {
            get
            {
                return this._IsLogin;
            }
        }

        public AlneNix.CTxUDPDefine.TypeIDs TypeID
        {
            get
            {
                return this._TypeID;
            }
        }

        public string FirmwareVer
        {
            get
            {
                return this._FirmwareVer;
            }
        }

        /// <summary>
        /// Returns the live array, not a copy. It is null when the camera was created with
        /// TypeIDs.Empty or an unmapped type.
        /// </summary>
        public Channel[] Channels
        {
            get
            {
                return this._Channels;
            }
        }

        public bool VideoNeedFilter
        {
            get
            {
                return this._VideoNeedFilter;
            }
        }

        #endregion

        private EH_Camera_VerInfo onVerInfo;
        private EH_Camera_MicroBlocksResponse onCameraMicroBlocksResponse;
        private EH_Camera_CardReaderResponse onCameraCardReaderResponse;
        private EH_Camera_Alarm onCameraAlarm;
        private EH_Camera_IVSAlarm onIVSAlarm;
        private EH_Camera_MotionEnhancedAlarm onMotionEnhancedAlarm;
        private EH_Camera_Disconnected onDisconnected;
        private EH_Camera_ResponseCameraName onResponseCameraName;
        private EH_Camera_VideoFrameCompleted onVideoFrameCompleted;
        private EH_Camera_AudioFrameCompleted onAudioFrameCompleted;
        private EH_Camera_RecordSetting onCameraRecordSetting;
        private EH_Camera_FrameRate onFrameRate;
        /// <summary>
        /// Sized once by InitChannel and indexed through TxEnum.__ChIDs by the handlers above.
        /// </summary>
        private Channel[] _Channels;
        /// <summary>
        /// One flag per PDSupports value, filled by bit position in _parser_OnVerInfo.
        /// </summary>
        private bool[] _Supports;
        /// <summary>
        /// Set only by _parser_OnVideoNeedFilter here, though being public it can be written from
        /// outside as well.
        /// </summary>
        public bool _VideoNeedFilter;

        /// <summary>
        /// Holds one video input: its derived MAC, CMS settings, device name, six image adjustment
        /// values, and six Stream entries keyed by stream id.
        /// </summary>
        public class Channel
        {
            private int _RecNo;
            private string _ChannelMAC;
            private TxStruct.CMSSettings _CMSSettings;
            private string _DeviceName;
            private Dictionary<TxEnum.VideoProperties, int> _VideoProp;
            private Dictionary<TxEnum.StreamIDs, Stream> _Streams;

            /// <summary>
            /// Seeds the image properties and creates the six streams for channel id. For an id
            /// outside 0 to 15 the channel ends up with no streams.
            /// </summary>
            public Channel(int id, string mac, int iChNum)
            {
                this._CMSSettings = new TxStruct.CMSSettings();
                this._VideoProp = new Dictionary<TxEnum.VideoProperties, int>();
                this._Streams = new Dictionary<TxEnum.StreamIDs, Stream>();
                _ChannelMAC = mac;
               
                // All six keys are added up front because the property getters use the dictionary
                // indexer, which would throw for a missing key.
                this._VideoProp.Add(TxEnum.VideoProperties.Brightness, 0);
                this._VideoProp.Add(TxEnum.VideoProperties.Contrast, 0);
                this._VideoProp.Add(TxEnum.VideoProperties.Gamma, 0);
                this._VideoProp.Add(TxEnum.VideoProperties.Hue, 0);
                this._VideoProp.Add(TxEnum.VideoProperties.Saturation, 0);             
                this._VideoProp.Add(TxEnum.VideoProperties.Sharpness, 0);

                // Channel n always gets the streams ch_n_0 to ch_n_5. The Camera handlers depend
                // on this when they look up _0, _1 and _2 streams by id.
                switch (id)
                {
                    case 0:
                        this._Streams.Add(TxEnum.StreamIDs.ch_0_0, new Stream(TxEnum.StreamIDs.ch_0_0));
                        this._Streams.Add(TxEnum.StreamIDs.ch_0_1, new Stream(TxEnum.StreamIDs.ch_0_1));
                        this._Streams.Add(TxEnum.StreamIDs.ch_0_2, new Stream(TxEnum.StreamIDs.ch_0_2));
                        this._Streams.Add(TxEnum.StreamIDs.ch_0_3, new Stream(TxEnum.StreamIDs.ch_0_3));
                        this._Streams.Add(TxEnum.StreamIDs.ch_0_4, new Stream(TxEnum.StreamIDs.ch_0_4));
                        this._Streams.Add(TxEnum.StreamIDs.ch_0_5, new Stream(TxEnum.StreamIDs.ch_0_5));
                        return;

                    case 1:
                        this._Streams.Add(TxEnum.StreamIDs.ch_1_0, new Stream(TxEnum.StreamIDs.ch_1_0));
                        this._Streams.Add(TxEnum.StreamIDs.ch_1_1, new Stream(TxEnum.StreamIDs.ch_1_1));
                        this._Streams.Add(TxEnum.StreamIDs.ch_1_2, new Stream(TxEnum.StreamIDs.ch_1_2));
                        this._Streams.Add(TxEnum.StreamIDs.ch_1_3, new Stream(TxEnum.StreamIDs.ch_1_3));
                        this._Streams.Add(TxEnum.StreamIDs.ch_1_4, new Stream(TxEnum.StreamIDs.ch_1_4));
                        this._Streams.Add(TxEnum.StreamIDs.ch_1_5, new Stream(TxEnum.StreamIDs.ch_1_5));
                        return;

                    case 2:
                        this._Streams.Add(TxEnum.StreamIDs.ch_2_0, new Stream(TxEnum.StreamIDs.ch_2_0));
                        this._Streams.Add(TxEnum.StreamIDs.ch_2_1, new Stream(TxEnum.StreamIDs.ch_2_1));
                        this._Streams.Add(TxEnum.StreamIDs.ch_2_2, new Stream(TxEnum.StreamIDs.ch_2_2));
                        this._Streams.Add(TxEnum.StreamIDs.ch_2_3, new Stream(TxEnum.StreamIDs.ch_2_3));
                        this._Streams.Add(TxEnum.StreamIDs.ch_2_4, new Stream(TxEnum.StreamIDs.ch_2_4));
                        this._Streams.Add(TxEnum.StreamIDs.ch_2_5, new Stream(TxEnum.StreamIDs.ch_2_5));
                        return;

                    case 3:
                        this._Streams.Add(TxEnum.StreamIDs.ch_3_0, new Stream(TxEnum.StreamIDs.ch_3_0));
                        this._Streams.Add(TxEnum.StreamIDs.ch_3_1, new Stream(TxEnum.StreamIDs.ch_3_1));
                        this._Streams.Add(TxEnum.StreamIDs.ch_3_2, new Stream(TxEnum.StreamIDs.ch_3_2));
                        this._Streams.Add(TxEnum.StreamIDs.ch_3_3, new Stream(TxEnum.StreamIDs.ch_3_3));
                        this._Streams.Add(TxEnum.StreamIDs.ch_3_4, new Stream(TxEnum.StreamIDs.ch_3_4));
                        this._Streams.Add(TxEnum.StreamIDs.ch_3_5, new Stream(TxEnum.StreamIDs.ch_3_5));
                        return;

                    case 4:
                        this._Streams.Add(TxEnum.StreamIDs.ch_4_0, new Stream(TxEnum.StreamIDs.ch_4_0));
                        this._Streams.Add(TxEnum.StreamIDs.ch_4_1, new Stream(TxEnum.StreamIDs.ch_4_1));
                        this._Streams.Add(TxEnum.StreamIDs.ch_4_2, new Stream(TxEnum.StreamIDs.ch_4_2));
                        this._Streams.Add(TxEnum.StreamIDs.ch_4_3, new Stream(TxEnum.StreamIDs.ch_4_3));
                        this._Streams.Add(TxEnum.StreamIDs.ch_4_4, new Stream(TxEnum.StreamIDs.ch_4_4));
                        this._Streams.Add(TxEnum.StreamIDs.ch_4_5, new Stream(TxEnum.StreamIDs.ch_4_5));
                        return;

                    case 5:
                        this._Streams.Add(TxEnum.StreamIDs.ch_5_0, new Stream(TxEnum.StreamIDs.ch_5_0));
                        this._Streams.Add(TxEnum.StreamIDs.ch_5_1, new Stream(TxEnum.StreamIDs.ch_5_1));
                        this._Streams.Add(TxEnum.StreamIDs.ch_5_2, new Stream(TxEnum.StreamIDs.ch_5_2));
                        this._Streams.Add(TxEnum.StreamIDs.ch_5_3, new Stream(TxEnum.StreamIDs.ch_5_3));
                        this._Streams.Add(TxEnum.StreamIDs.ch_5_4, new Stream(TxEnum.StreamIDs.ch_5_4));
                        this._Streams.Add(TxEnum.StreamIDs.ch_5_5, new Stream(TxEnum.StreamIDs.ch_5_5));
                        return;

                    case 6:
                        this._Streams.Add(TxEnum.StreamIDs.ch_6_0, new Stream(TxEnum.StreamIDs.ch_6_0));
                        this._Streams.Add(TxEnum.StreamIDs.ch_6_1, new Stream(TxEnum.StreamIDs.ch_6_1));
                        this._Streams.Add(TxEnum.StreamIDs.ch_6_2, new Stream(TxEnum.StreamIDs.ch_6_2));
                        this._Streams.Add(TxEnum.StreamIDs.ch_6_3, new Stream(TxEnum.StreamIDs.ch_6_3));
                        this._Streams.Add(TxEnum.StreamIDs.ch_6_4, new Stream(TxEnum.StreamIDs.ch_6_4));
                        this._Streams.Add(TxEnum.StreamIDs.ch_6_5, new Stream(TxEnum.StreamIDs.ch_6_5));
                        return;

                    case 7:
                        this._Streams.Add(TxEnum.StreamIDs.ch_7_0, new Stream(TxEnum.StreamIDs.ch_7_0));
                        this._Streams.Add(TxEnum.StreamIDs.ch_7_1, new Stream(TxEnum.StreamIDs.ch_7_1));
                        this._Streams.Add(TxEnum.StreamIDs.ch_7_2, new Stream(TxEnum.StreamIDs.ch_7_2));
                        this._Streams.Add(TxEnum.StreamIDs.ch_7_3, new Stream(TxEnum.StreamIDs.ch_7_3));
                        this._Streams.Add(TxEnum.StreamIDs.ch_7_4, new Stream(TxEnum.StreamIDs.ch_7_4));
                        this._Streams.Add(TxEnum.StreamIDs.ch_7_5, new Stream(TxEnum.StreamIDs.ch_7_5));
                        return;

                    case 8:
                        this._Streams.Add(TxEnum.StreamIDs.ch_8_0, new Stream(TxEnum.StreamIDs.ch_8_0));
                        this._Streams.Add(TxEnum.StreamIDs.ch_8_1, new Stream(TxEnum.StreamIDs.ch_8_1));
                        this._Streams.Add(TxEnum.StreamIDs.ch_8_2, new Stream(TxEnum.StreamIDs.ch_8_2));
                        this._Streams.Add(TxEnum.StreamIDs.ch_8_3, new Stream(TxEnum.StreamIDs.ch_8_3));
                        this._Streams.Add(TxEnum.StreamIDs.ch_8_4, new Stream(TxEnum.StreamIDs.ch_8_4));
                        this._Streams.Add(TxEnum.StreamIDs.ch_8_5, new Stream(TxEnum.StreamIDs.ch_8_5));
                        return;

                    case 9:
                        this._Streams.Add(TxEnum.StreamIDs.ch_9_0, new Stream(TxEnum.StreamIDs.ch_9_0));
                        this._Streams.Add(TxEnum.StreamIDs.ch_9_1, new Stream(TxEnum.StreamIDs.ch_9_1));
                        this._Streams.Add(TxEnum.StreamIDs.ch_9_2, new Stream(TxEnum.StreamIDs.ch_9_2));
                        this._Streams.Add(TxEnum.StreamIDs.ch_9_3, new Stream(TxEnum.StreamIDs.ch_9_3));
                        this._Streams.Add(TxEnum.StreamIDs.ch_9_4, new Stream(TxEnum.StreamIDs.ch_9_4));
                        this._Streams.Add(TxEnum.StreamIDs.ch_9_5, new Stream(TxEnum.StreamIDs.ch_9_5));
                        return;

                    case 10:
                        this._Streams.Add(TxEnum.StreamIDs.ch_10_0, new Stream(TxEnum.StreamIDs.ch_10_0));
                        this._Streams.Add(TxEnum.StreamIDs.ch_10_1, new Stream(TxEnum.StreamIDs.ch_10_1));
                        this._Streams.Add(TxEnum.StreamIDs.ch_10_2, new Stream(TxEnum.StreamIDs.ch_10_2));
                        this._Streams.Add(TxEnum.StreamIDs.ch_10_3, new Stream(TxEnum.StreamIDs.ch_10_3));
                        this._Streams.Add(TxEnum.StreamIDs.ch_10_4, new Stream(TxEnum.StreamIDs.ch_10_4));
                        this._Streams.Add(TxEnum.StreamIDs.ch_10_5, new Stream(TxEnum.StreamIDs.ch_10_5));
                        return;

                    case 11:
                        this._Streams.Add(TxEnum.StreamIDs.ch_11_0, new Stream(TxEnum.StreamIDs.ch_11_0));
                        this._Streams.Add(TxEnum.StreamIDs.ch_11_1, new Stream(TxEnum.StreamIDs.ch_11_1));
                        this._Streams.Add(TxEnum.StreamIDs.ch_11_2, new Stream(TxEnum.StreamIDs.ch_11_2));
                        this._Streams.Add(TxEnum.StreamIDs.ch_11_3, new Stream(TxEnum.StreamIDs.ch_11_3));
                        this._Streams.Add(TxEnum.StreamIDs.ch_11_4, new Stream(TxEnum.StreamIDs.ch_11_4));
                        this._Streams.Add(TxEnum.StreamIDs.ch_11_5, new Stream(TxEnum.StreamIDs.ch_11_5));
                        return;

                    case 12:
                        this._Streams.Add(TxEnum.StreamIDs.ch_12_0, new Stream(TxEnum.StreamIDs.ch_12_0));
                        this._Streams.Add(TxEnum.StreamIDs.ch_12_1, new Stream(TxEnum.StreamIDs.ch_12_1));
                        this._Streams.Add(TxEnum.StreamIDs.ch_12_2, new Stream(TxEnum.StreamIDs.ch_12_2));
                        this._Streams.Add(TxEnum.StreamIDs.ch_12_3, new Stream(TxEnum.StreamIDs.ch_12_3));
                        this._Streams.Add(TxEnum.StreamIDs.ch_12_4, new Stream(TxEnum.StreamIDs.ch_12_4));
                        this._Streams.Add(TxEnum.StreamIDs.ch_12_5, new Stream(TxEnum.StreamIDs.ch_12_5));
                        return;

                    case 13:
                        this._Streams.Add(TxEnum.StreamIDs.ch_13_0, new Stream(TxEnum.StreamIDs.ch_13_0));
                        this._Streams.Add(TxEnum.StreamIDs.ch_13_1, new Stream(TxEnum.StreamIDs.ch_13_1));
                        this._Streams.Add(TxEnum.StreamIDs.ch_13_2, new Stream(TxEnum.StreamIDs.ch_13_2));
                        this._Streams.Add(TxEnum.StreamIDs.ch_13_3, new Stream(TxEnum.StreamIDs.ch_13_3));
                        this._Streams.Add(TxEnum.StreamIDs.ch_13_4, new Stream(TxEnum.StreamIDs.ch_13_4));
                        this._Streams.Add(TxEnum.StreamIDs.ch_13_5, new Stream(TxEnum.StreamIDs.ch_13_5));
                        return;

                    case 14:
                        this._Streams.Add(TxEnum.StreamIDs.ch_14_0, new Stream(TxEnum.StreamIDs.ch_14_0));
                        this._Streams.Add(TxEnum.StreamIDs.ch_14_1, new Stream(TxEnum.StreamIDs.ch_14_1));
                        this._Streams.Add(TxEnum.StreamIDs.ch_14_2, new Stream(TxEnum.StreamIDs.ch_14_2));
                        this._Streams.Add(TxEnum.StreamIDs.ch_14_3, new Stream(TxEnum.StreamIDs.ch_14_3));
                        this._Streams.Add(TxEnum.StreamIDs.ch_14_4, new Stream(TxEnum.StreamIDs.ch_14_4));
                        this._Streams.Add(TxEnum.StreamIDs.ch_14_5, new Stream(TxEnum.StreamIDs.ch_14_5));
                        return;

                    case 15:
                        this._Streams.Add(TxEnum.StreamIDs.ch_15_0, new Stream(TxEnum.StreamIDs.ch_15_0));
                        this._Streams.Add(TxEnum.StreamIDs.ch_15_1, new Stream(TxEnum.StreamIDs.ch_15_1));
                        this._Streams.Add(TxEnum.StreamIDs.ch_15_2, new Stream(TxEnum.StreamIDs.ch_15_2));
                        this._Streams.Add(TxEnum.StreamIDs.ch_15_3, new Stream(TxEnum.StreamIDs.ch_15_3));
                        this._Streams.Add(TxEnum.StreamIDs.ch_15_4, new Stream(TxEnum.StreamIDs.ch_15_4));
                        this._Streams.Add(TxEnum.StreamIDs.ch_15_5, new Stream(TxEnum.StreamIDs.ch_15_5));
                        return;
                }
            }

            ~Channel()
            {
            }

            public int RecNo
            {
                get
                {
                    return this._RecNo;
                }
                set
                {
                    this._RecNo = value;
                }
            }

            /// <summary>
            /// Parses the channel MAC as six two-digit hex pairs, so "0A1B2C3D4E5F" gives 0x0A,
            /// 0x1B, 0x2C, 0x3D, 0x4E, 0x5F. A shorter or non-hex string throws.
            /// </summary>
            public byte[] MACBytes
            {
                get
                {
                    return new byte[] { Convert.ToByte(this._ChannelMAC.Substring(0, 2), 0x10), Convert.ToByte(this._ChannelMAC.Substring(2, 2), 0x10), Convert.ToByte(this._ChannelMAC.Substring(4, 2), 0x10), Convert.ToByte(this._ChannelMAC.Substring(6, 2), 0x10), Convert.ToByte(this._ChannelMAC.Substring(8, 2), 0x10), Convert.ToByte(this._ChannelMAC.Substring(10, 2), 0x10) };
                }
            }

            public string MAC
            {
                get
                {
                    return this._ChannelMAC;
                }
            }

            public Dictionary<TxEnum.StreamIDs, Stream> Streams
            {
                get
                {
                    return this._Streams;
                }
            }

            /// <summary>
            /// Like the other image properties, it reads and writes its slot in _VideoProp and
            /// starts at 0.
            /// </summary>
            public int Brightness
            {
                get
                {
                    return this._VideoProp[TxEnum.VideoProperties.Brightness];
                }
                set
                {
                    this._VideoProp[TxEnum.VideoProperties.Brightness] = value;
                }
            }

            /// <summary>
            /// Backed by the Contrast key. _parser_OnVideoProperty writes this property when a
            /// Contrast value arrives.
            /// </summary>
            public int Constrast
            {
                get
                {
                    return this._VideoProp[TxEnum.VideoProperties.Contrast];
                }
                set
                {
                    this._VideoProp[TxEnum.VideoProperties.Contrast] = value;
                }
            }

            public int Hue
            {
                get
                {
                    return this._VideoProp[TxEnum.VideoProperties.Hue];
                }
                set
                {
                    this._VideoProp[TxEnum.VideoProperties.Hue] = value;
                }
            }

            public int Saturation
            {
                get
                {
                    return this._VideoProp[TxEnum.VideoProperties.Saturation];
                }
                set
                {
                    this._VideoProp[TxEnum.VideoProperties.Saturation] = value;
                }
            }

            public int Sharpness
            {
                get
                {
                    return this._VideoProp[TxEnum.VideoProperties.Sharpness];
                }
                set
                {
                    this._VideoProp[TxEnum.VideoProperties.Sharpness] = value;
                }
            }

            public int Gamma
            {
                get
                {
                    return this._VideoProp[TxEnum.VideoProperties.Gamma];
                }
                set
                {
                    this._VideoProp[TxEnum.VideoProperties.Gamma] = value;
                }
            }

            /// <summary>
            /// Starts as a fresh CMSSettings and is replaced whole by _parser_OnCMSSettings.
            /// </summary>
            public TxStruct.CMSSettings CMSSettings
            {
                get
                {
                    return this._CMSSettings;
                }
                set
                {
                    this._CMSSettings = value;
                }
            }

            /// <summary>
            /// Null until the device answers a name query through _parser_OnResponseCameraName.
            /// </summary>
            public string DeviceName
            {
                get
                {
                    return this._DeviceName;
                }
                set
                {
                    this._DeviceName = value;
                }
            }

            /// <summary>
            /// Holds one stream's reported settings: size, motion reference size, recording FPS and
            /// resolution, bit rate, interval, interlace, frame rate and the last video header.
            /// </summary>
            public class Stream
            {
                private TxEnum.StreamIDs _strmID;
                private TxStruct.VideoHeaderInfo _VideoHeaderInfo;
                private int _Width;
                private int _Height;
                private int _MotionRefWidth;
                private int _MotionRefHeight;
                private byte _RecFPS;
                private enumRecResolution _RecResolution;
                private int _BitRate;
                private int _IPInterval;
                private bool _Interlace;
                private short _FrameRate;
                private TxStruct.VideoFrameInfo _VideoFrame;
                private TxStruct.AudioFrameInfo _AudioFrame;

                /// <summary>
                /// The motion reference size starts at 320×240 and keeps that value until a _1
                /// resolution reply replaces it for the whole channel.
                /// </summary>
                public Stream(TxEnum.StreamIDs strmID)
                {
                    this._MotionRefWidth = 320;
                    this._MotionRefHeight = 240;
                    this._strmID = strmID;
                }

                /// <summary>
                /// Releases any GCHandle still held in the frame info structs, checking IsAllocated
                /// first because Free throws on a handle that is not allocated.
                /// </summary>
                ~Stream()
                {
                    if (this._VideoFrame.GCH.IsAllocated)
                    {
                        this._VideoFrame.GCH.Free();
                    }
                    if (this._AudioFrame.GCH.IsAllocated)
                    {
                        this._AudioFrame.GCH.Free();
                    }
                }

                public TxEnum.StreamIDs StreamID
                {
                    get
                    {
                        return this._strmID;
                    }
                }

                public TxStruct.VideoFrameInfo VideoFrame
                {
                    get
                    {
                        return this._VideoFrame;
                    }
                }

                public TxStruct.AudioFrameInfo AudioFrame
                {
                    get
                    {
                        return this._AudioFrame;
                    }
                }

                public TxStruct.VideoHeaderInfo VideoHeaderInfo
                {
                    get
                    {
                        return this._VideoHeaderInfo;
                    }
                    set
                    {
                        this._VideoHeaderInfo = value;
                    }
                }

               
                #region Property
                public int Width
                {
                    get
                    {
                        return this._Width;
                    }
                    set
                    {
                        this._Width = value;
                    }
                }

                public int Height
                {
                    get
                    {
                        return this._Height;
                    }
                    set
                    {
                        this._Height = value;
                    }
                }

                /// <summary>
                /// Set for all streams of a channel from the channel's _1 stream resolution.
                /// </summary>
                public int MotionRefWidth
                {
                    get
                    {
                        return this._MotionRefWidth;
                    }
                    set
                    {
                        this._MotionRefWidth = value;
                    }
                }

                public int MotionRefHeight
                {
                    get
                    {
                        return this._MotionRefHeight;
                    }
                    set
                    {
                        this._MotionRefHeight = value;
                    }
                }

                /// <summary>
                /// Can be set from the stream's own record reply or, for FPS 5 or less, copied from
                /// the channel's _0 stream.
                /// </summary>
                public byte RecFPS
                {
                    get
                    {
                        return this._RecFPS;
                    }
                    set
                    {
                        this._RecFPS = value;
                    }
                }

                /// <summary>
                /// Holds D1CIF whenever the device reports a byte outside the defined values.
                /// </summary>
                public enumRecResolution RecResolution
                {
                    get
                    {
                        return this._RecResolution;
                    }
                    set
                    {
                        this._RecResolution = value;
                    }
                }

                public int BitRate
                {
                    get
                    {
                        return this._BitRate;
                    }
                    set
                    {
                        this._BitRate = value;
                    }
                }

                public int IPInterval
                {
                    get
                    {
                        return this._IPInterval;
                    }
                    set
                    {
                        this._IPInterval = value;
                    }
                }

                public bool Interlace
                {
                    get
                    {
                        return this._Interlace;
                    }
                    set
                    {
                        this._Interlace = value;
                    }
                }

                /// <summary>
                /// Written by _parser_OnResponseFrameRate as a signed 16-bit value.
                /// </summary>
                public short FrameRate
                {
                    get
                    {
                        return this._FrameRate;
                    }
                    set
                    {
                        this._FrameRate = value;
                    }
                }
                #endregion

                /// <summary>
                /// None is -1 so that it stays apart from the valid codec value H264 at 0.
                /// </summary>
                public enum DecodeMode
                {
                    None = -1,
                    H264 = 0
                }

                /// <summary>
                /// Groups the same values a Stream keeps in its separate properties into one
                /// copyable struct.
                /// </summary>
                public struct StreamParameters
                {
                    public TxStruct.VideoHeaderInfo VHeaderInfo;
                    public int Width;
                    public int Height;
                    public int BitRate;
                    public int IPInterval;
                    public bool Interlace;
                    public int RecFPS;
                    public Camera.Channel.Stream.enumRecResolution RecResolution;
                    public int MotionRefWidth;
                    public int MotionRefHeight;
                }

                /// <summary>
                /// The values combine as bits: Big is 1, Small 2 and Rec 4, so BS is 3 (1 | 2), BR
                /// 5, SR 6 and BSR 7, all three.
                /// </summary>
                public enum VideoSelectType : byte
                {
                    Disable = 0,
                    Stream_Big = 1,
                    Stream_Small = 2,
                    Stream_BS = 3,
                    Stream_Rec = 4,
                    Stream_BR = 5,
                    Stream_SR = 6,
                    Stream_BSR = 7
                }

                /// <summary>
                /// The only values accepted by _parser_OnRecordSetting. Any other byte falls back
                /// to D1CIF.
                /// </summary>
                public enum enumRecResolution : byte
                {
                    D1CIF = 0,
                    CIF = 1
                }
            }
        }
    }
}
