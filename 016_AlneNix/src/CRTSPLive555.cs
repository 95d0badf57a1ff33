/*
 * Wraps one RTSP camera session and turns its packets into whole video frames and batched audio
 * for subscribers. Connect opens the client and subscribes to its RTSP and SDP events. The SDP
 * handler then chooses a video RTP handler by codec and records a G.711 handler for each audio
 * subsession, and the RTP handlers build H.264 or H.265 frames or hand audio packets on. RTSP
 * replies drive the login and disconnect events, with _Connected deciding which one fires.
 * _syncObj guards the frame and audio buffers against Dispose, and _rtsp_locker guards the client
 * reference shared by Connect, Disconnect and the SDP handler.
 */
namespace AlneNix
{
    using libRTSPClient;
    using System;
    using System.Collections.Generic;
    using System.Drawing;
    using System.Drawing.Imaging;
    using System.IO;
    using System.Runtime.CompilerServices;
    using System.Runtime.InteropServices;
    using System.Windows.Forms;

    /// <summary>
    /// Holds at most one CRTSPClient at a time; Disconnect or Dispose releases it, and no frame or
    /// connection event fires before Connect.
    /// </summary>
    public class CRTSPLive555 : IDisposable
    {
        public delegate void EH_AudioFrameCompleted(CRTSPLive555 sender, byte[] buf, TxEnum.RecAudioCodec AudioCodec);

        public delegate void EH_RtspDisconnected(CRTSPLive555 sender);

        public delegate void EH_RtspLogin(CRTSPLive555 sender, bool LoginOK);

        public delegate void EH_VideoFrameCompleted(CRTSPLive555 sender, byte[] buf, TxEnum.RecVideoCodec VideoCodec, bool IFrame);

        public TxStruct.CRTSPInfo rtspInfo;
        /// <summary>
        /// Null before Connect and after Disconnect; Connect, Disconnect and the SDP handler each
        /// hold _rtsp_locker while touching it.
        /// </summary>
        private CRTSPClient _rtsp;
        private object _rtsp_locker = new object();
        private int _RecNo;
        private string _mac;
        private int _videoWidth;
        private int _videoHeight;
        private decimal _frameRate = 5;
        /// <summary>
        /// Set by the first successful RTSP reply and cleared by failure or Disconnect; it decides
        /// whether a failure raises OnRtspLogin(false) or OnRtspDisconnected.
        /// </summary>
        private bool _Connected;
        private string _URL = "";
        private int _port;
        /// <summary>
        /// For H.264 these hold SPS and PPS decoded from the SDP with no start code; for H.265 they
        /// hold whole RTP payloads copied by updateH265InitData.
        /// </summary>
        private byte[] _sps;
        private byte[] _pps;
        private TxEnum.RecAudioCodec _audioCodec;
        /// <summary>
        /// Used only on the H.265 path, where a keyframe needs VPS as well as SPS and PPS.
        /// </summary>
        private byte[] _vps;
        private EH_AudioFrameCompleted _audioFrameCompleted;
        private EH_RtspDisconnected _rtspDisconnected;
        private EH_RtspLogin _rtspLogin;
        private EH_VideoFrameCompleted _videoFrameCompleted;
        /// <summary>
        /// Keyed by audio subsession id. Only the two video RTP handlers read it, so audio packets
        /// reach RTPEvent_G711 only through a subscribed video handler.
        /// </summary>
        private Dictionary<IntPtr, CRTSPClient.RTPEventDelegate> _audioRTPHandlers = new Dictionary<IntPtr, CRTSPClient.RTPEventDelegate>();
        /// <summary>
        /// Holds G.711 bytes until the next emission; Dispose sets it to null, which RTPEvent_G711
        /// checks under _syncObj.
        /// </summary>
        private MemoryStream _msAudio = new MemoryStream();
        /// <summary>
        /// Scratch buffer for keyframes and for the SPS/PPS probe in GetFramesize; Dispose sets it
        /// to null, which each user checks under _syncObj.
        /// </summary>
        private MemoryStream _msFrame = new MemoryStream();
        private bool _disposed;
        private object _syncObj = new object();
        /// <summary>
        /// Zero means no audio packet has been seen yet, so the first packet never triggers an
        /// emission.
        /// </summary>
        private uint _lastAudioTimeStamp;

        public string dicKey
        {
            get
            {
                // URL is empty until Connect sets it, so the key built before Connect holds only
                // the port.
                return Camera.CreateDicKey(URL, _port);
            }
        }

        public int RecNo
        {
            get
            {
                return _RecNo;
            }
            set
            {
                _RecNo = value;
            }
        }

        public string mac
        {
            get
            {
                return _mac;
            }
            set
            {
                _mac = value;
            }
        }

        public decimal frameRate
        {
            get
            {
                return _frameRate;
            }
            set
            {
                _frameRate = value;
            }
        }

        public int videoWidth
        {
            get
            {
                return _videoWidth;
            }
            set
            {
                _videoWidth = value;
            }
        }

        public int videoHeight
        {
            get
            {
                return _videoHeight;
            }
            set
            {
                _videoHeight = value;
            }
        }

        public bool Connected
        {
            get
            {
                return _Connected;
            }
            set
            {
                _Connected = value;
            }
        }

        public string URL
        {
            get
            {
                return _URL;
            }
            set
            {
                _URL = value;
            }
        }


        /// <summary>
        /// Stores identity only; nothing connects until Connect is called.
        /// </summary>
        public CRTSPLive555(string mac, int recno, int port)
        {
            this._mac = mac;
            this._RecNo = recno;
            this._port = port;
        }

        /// <summary>
        /// Runs once per SDP media subsession: it enables reception for supported codecs and
        /// attaches the video RTP handler.
        /// </summary>
        private void _rtsp_SDPEvent(CRTSPClient sender, SDPEventArgs e)
        {
            try
            {
                CRTSPClient.RTPEventDelegate handler;
                CLog.WriteLine(CLog.LogType.System, "_rtsp_SDPEvent, url : {0}", new object[] { this.URL });
                CLog.WriteLine(CLog.LogType.System, "_rtsp_SDPEvent, MediumName : {0}, CodecName : {1}, SpropParameterSets : {2}", new object[] { e.MediumName, e.CodecName, e.SpropParameterSets });
                if (e.MediumName == "video")
                {
                    handler = null;
                    string CodecName;
                    // Padding lets names shorter than four characters pass Substring; only the
                    // first four characters are compared, so "H26" becomes "H26 " and matches
                    // neither case.
                    if ((CodecName = e.CodecName.PadRight(4).Substring(0, 4)) != null)
                    {
                        if (CodecName == "H264")
                        {
                            // Without sprop-parameter-sets in "sps,pps" form, e.Receive is not set
                            // and no handler is attached, because keyframes cannot be built
                            // without SPS and PPS.
                            if (string.IsNullOrEmpty(e.SpropParameterSets))
                            {
                                return;
                            }
                            if (!e.SpropParameterSets.Contains(","))
                            {
                                return;
                            }
                            // The first Base64 part is the SPS and the second the PPS; any further
                            // parts are ignored.
                            this._sps = Convert.FromBase64String(e.SpropParameterSets.Split(",".ToCharArray())[0]);
                            this._pps = Convert.FromBase64String(e.SpropParameterSets.Split(",".ToCharArray())[1]);
                            // Must follow the two assignments above, since GetFramesize feeds _sps
                            // and _pps to the decoder.
                            this.GetFramesize();
                            handler = new CRTSPClient.RTPEventDelegate(this._rtsp_RTPEvent);
                            e.Receive = true;
                        }
                        else if (CodecName == "H265")
                        {
                            // H.265 parameter sets arrive in-band over RTP, so nothing is read
                            // from the SDP here.
                            handler = new CRTSPClient.RTPEventDelegate(this._rtsp_RTPEvent_H265);
                            e.Receive = true;
                        }
                    }
                    if (handler != null)
                    {
                        lock (_rtsp_locker)
                        {
                            if (_rtsp == null)
                            {
                                CLog.WriteLine(CLog.LogType.Warring, "Received SDP Event, but _rtsp is NULL, URL : {0}", new object[] { this.URL });
                                return;
                            }
                            // This is the only RTPEvent subscription, and audio packets are routed
                            // through it as well.
                            this._rtsp.RTPEvent += handler;
                        }
                    }
                }

                // Codecs other than PCMU and PCMA return before e.Receive is set, so they are not
                // received.
                if (e.MediumName == "audio")
                {
                    string CodecName = e.CodecName;
                    if (CodecName == "PCMU")
                    {
                        this._audioCodec = TxEnum.RecAudioCodec.PCMU;
                    }
                    else if (CodecName == "PCMA")
                    {
                        this._audioCodec = TxEnum.RecAudioCodec.PCMA;
                    }
                    else
                    {
                        return;
                    }
                    e.Receive = true;
                    // A repeated SDP event for the same subsession adds no duplicate entry.
                    if (!this._audioRTPHandlers.ContainsKey(e.Subsession_id))
                    {
                        this._audioRTPHandlers.Add(e.Subsession_id, new CRTSPClient.RTPEventDelegate(this.RTPEvent_G711));
                    }
                }
            }
            catch (Exception ex)
            {
                // Errors go to SDPException.txt beside the executable and are not rethrown into
                // the client's callback.
                string file = (Path.Combine(Application.StartupPath, "SDPException.txt"));
                File.AppendAllText(file, string.Format("{0:yyyy-MM-dd HH:mm:ss} ex({1}) : {2}\r\n", DateTime.Now, ex.GetType().Name, ex.Message));
                File.AppendAllText(file, string.Format("{0:yyyy-MM-dd HH:mm:ss} StackTrace : {1}\r\n", DateTime.Now, ex.StackTrace));
                File.AppendAllText(file, string.Format("{0:yyyy-MM-dd HH:mm:ss} url : {1}\r\n", DateTime.Now, this.URL));
                File.AppendAllText(file, string.Format("{0:yyyy-MM-dd HH:mm:ss} _rtsp == null : {1}\r\n", DateTime.Now, (null == this._rtsp)));
                if (null == e)
                {
                    File.AppendAllText(file, string.Format("{0:yyyy-MM-dd HH:mm:ss} e is null\r\n", DateTime.Now));
                }
                else
                {
                    File.AppendAllText(file, string.Format("{0:yyyy-MM-dd HH:mm:ss} e.MediumName : {1}\r\n", DateTime.Now, e.MediumName));
                    File.AppendAllText(file, string.Format("{0:yyyy-MM-dd HH:mm:ss} e.CodecName : {1}\r\n", DateTime.Now, e.CodecName));
                    File.AppendAllText(file, string.Format("{0:yyyy-MM-dd HH:mm:ss} e.SpropParameterSets : {1}\r\n", DateTime.Now, e.SpropParameterSets));
                }
            }
        }

        public event EH_AudioFrameCompleted OnAudioFrameCompleted
        {
            [MethodImpl(MethodImplOptions.Synchronized)]
            add
            {
                this._audioFrameCompleted += value;
            }
            [MethodImpl(MethodImplOptions.Synchronized)]
            remove
            {
                this._audioFrameCompleted -= value;
            }
        }

        /// <summary>
        /// Appends each audio packet to _msAudio and emits the whole buffer once the ToTime_T value
        /// differs from the previous packet's. With packet timestamps 100, 100 and 101, the first
        /// only records 100, the second appends, and the third emits all three packets' bytes and
        /// clears the buffer.
        /// </summary>
        private void RTPEvent_G711(CRTSPClient sender, RTPEventArgs e)
        {
            byte[] buf;
            uint timestamp;
            // Copying the unmanaged payload and taking the snapshot happen under _syncObj, so a
            // concurrent Dispose cannot null _msAudio midway.
            lock (_syncObj)
            {
                if (_msAudio == null)
                {
                    return;
                }
                byte[] src = new byte[e.length];
                Marshal.Copy(e.data, src, 0, src.Length);
                _msAudio.Write(src, 0, src.Length);
                buf = _msAudio.ToArray();
            }
            timestamp = libTools.BitConverterEx.ToTime_T(DateTime.Now);
            if ((_lastAudioTimeStamp != 0) && (_lastAudioTimeStamp != timestamp))
            {
                if (_audioFrameCompleted != null)
                {
                    _audioFrameCompleted(this, buf, _audioCodec);
                }
                _msAudio.SetLength(0);
            }
            _lastAudioTimeStamp = timestamp;
        }


        public event EH_RtspDisconnected OnRtspDisconnected
        {
            [MethodImpl(MethodImplOptions.Synchronized)]
            add
            {
                this._rtspDisconnected += value;
            }
            [MethodImpl(MethodImplOptions.Synchronized)]
            remove
            {
                this._rtspDisconnected -= value;
            }
        }

        public event EH_RtspLogin OnRtspLogin
        {
            [MethodImpl(MethodImplOptions.Synchronized)]
            add
            {
                this._rtspLogin += value;
            }
            [MethodImpl(MethodImplOptions.Synchronized)]
            remove
            {
                this._rtspLogin -= value;
            }
        }

        /// <summary>
        /// Maps RTSP command results onto the login and disconnect events.
        /// </summary>
        private void _rtsp_RTSPEvent(CRTSPClient sender, RTSPEventArgs e)
        {
            CLog.WriteLine("_rtsp_RTSPEvent, URL = {0}, command = {1}, result_code = {2}", new object[] { this.URL, e.command, e.result_code });
            RTSPEventArgs.RTSPCommands commands = e.command;
            switch (commands)
            {
                // Command value 1 is ignored whatever its result code.
                case (RTSPEventArgs.RTSPCommands)1:
                    return;

                default:
                    // Result code 0 or 200 counts as success. OnRtspLogin(true) fires only on the
                    // change from not connected, so later successful replies raise nothing.
                    if ((e.result_code == 0) || (e.result_code == 200))
                    {
                        if (!this._Connected)
                        {
                            this._Connected = true;
                            if (_rtspLogin != null)
                            {
                                _rtspLogin(this, true);
                            }
                        }
                    }
                    else
                    {
                        this.HandleRtspFailure();
                    }
                    break;

                // Commands 5 and 6 count as failure whatever their result code.
                case (RTSPEventArgs.RTSPCommands)5:
                case (RTSPEventArgs.RTSPCommands)6:
                    this.HandleRtspFailure();
                    break;
            }
        }

        /// <summary>
        /// A failure while connected raises OnRtspDisconnected; before that it raises
        /// OnRtspLogin(false). Either way _Connected ends false, so a second failure reports a
        /// failed login, not another disconnect.
        /// </summary>
        private void HandleRtspFailure()
        {
            if (this._Connected)
            {
                if (this._rtspDisconnected != null)
                {
                    this._rtspDisconnected(this);
                }
            }
            else if (_rtspLogin != null)
            {
                _rtspLogin(this, false);
            }
            this._Connected = false;
        }

        /// <summary>
        /// Finds the video size by decoding an Annex-B buffer holding only SPS and PPS into a
        /// pre-sized 24-bit BMP buffer, then reading the dimensions back out of the BMP header.
        /// </summary>
        private void GetFramesize()
        {
            CH264 ch = new CH264();
            IntPtr zero = IntPtr.Zero;
            byte[] buf;
            GCHandle gch;
            lock (_syncObj)
            {
                if (_msFrame == null)
                {
                    return;
                }
                if (!ch.Open())
                {
                    return;
                }
                _msFrame.SetLength(0L);
                // SPS and PPS from the SDP carry no start code, so each gets a 00 00 00 01 prefix.
                _msFrame.Write(new byte[] { 0, 0, 0, 1 }, 0, 4);
                _msFrame.Write(_sps, 0, _sps.Length);
                _msFrame.Write(new byte[] { 0, 0, 0, 1 }, 0, 4);
                _msFrame.Write(_pps, 0, _pps.Length);
                buf = _msFrame.ToArray();
                gch = GCHandle.Alloc(buf, GCHandleType.Pinned);
                if (IntPtr.Size == 8)
                {
                    zero = new IntPtr(gch.AddrOfPinnedObject().ToInt64());
                }
                else
                {
                    zero = new IntPtr(gch.AddrOfPinnedObject().ToInt32());
                }
                // A 320x240 24-bit bitmap saved as BMP is 54 header bytes plus 320*240*3 = 230400
                // pixel bytes. Rows are 960 bytes, already a multiple of four, so there is no
                // padding.
                Bitmap img = new Bitmap(320, 240, PixelFormat.Format24bppRgb);
                MemoryStream ms = new MemoryStream();
                img.Save(ms, ImageFormat.Bmp);
                byte[] imgbuf = ms.ToArray();
                GCHandle imgGch = GCHandle.Alloc(imgbuf, GCHandleType.Pinned);

                // Byte 14 starts the BITMAPINFOHEADER and byte 54 the pixel data, given the
                // 14-byte file header and 40-byte info header of the BMP format.
                IntPtr pAllocWidth = Marshal.UnsafeAddrOfPinnedArrayElement(imgbuf, 14);
                IntPtr pAllocHeight = Marshal.UnsafeAddrOfPinnedArrayElement(imgbuf, 54);

                ms.Dispose();

                // The length passed is the pixel area, 230454 - 54 = 230400 bytes.
                ch.Decode(zero, buf.Length, pAllocWidth, pAllocHeight, imgbuf.Length - 54, 0, false, TxEnum.RecVideoCodec.H264, null);
                // After Decode, width and height are read from the info header's biWidth and
                // biHeight fields at offsets 4 and 8 from byte 14.
                this._videoWidth = Marshal.ReadInt32(pAllocWidth, 4);
                this._videoHeight = Marshal.ReadInt32(pAllocWidth, 8);
                img.Dispose();
                ch.Close();
                imgGch.Free();
                gch.Free();
            }
        }
        
        public event EH_VideoFrameCompleted OnOnVideoFrameCompleted
        {
            [MethodImpl(MethodImplOptions.Synchronized)]
            add
            {
                this._videoFrameCompleted += value;
            }
            [MethodImpl(MethodImplOptions.Synchronized)]
            remove
            {
                this._videoFrameCompleted -= value;
            }
        }

        /// <summary>
        /// Dispatches audio subsessions to their handler and otherwise turns H.264 payloads into
        /// frames: an IDR slice becomes a keyframe prefixed with SPS and PPS, and a non-IDR slice
        /// passes through unchanged.
        /// </summary>
        private void _rtsp_RTPEvent(CRTSPClient sender, RTPEventArgs e)
        {
            if (this._audioRTPHandlers.ContainsKey(e.Subsession_id))
            {
                this._audioRTPHandlers[e.Subsession_id](sender, e);
            }
            else
            {
                // Offset 4 holds the NAL header, which assumes each payload begins with the
                // four-byte preHeader given in Connect.
                if (e.length > 4)
                {
                    byte VideoData1 = Marshal.ReadByte(e.data, 4);
                    if ((this._sps != null) && (this._pps != null))
                    {
                        byte[] buf;
                        // nal_unit_type is the low five bits, so 0x65 gives 5 (IDR) and 0x41 gives
                        // 1 (non-IDR). Every other type, including in-band SPS or PPS, is dropped.
                        switch (VideoData1 & 0x1f)
                        {
                            case 5:
                                lock (_syncObj)
                                {
                                    if (_msFrame == null)
                                    {
                                        return;
                                    }
                                    // Produces 00 00 00 01 SPS 00 00 00 01 PPS, then the payload
                                    // with its own leading bytes, so a decoder can start at this
                                    // frame.
                                    this._msFrame.SetLength(0L);
                                    byte[] IFrame = new byte[e.length];
                                    Marshal.Copy(e.data, IFrame, 0, IFrame.Length);
                                    this._msFrame.Write(new byte[] { 0, 0, 0, 1 }, 0, 4);
                                    this._msFrame.Write(this._sps, 0, this._sps.Length);
                                    this._msFrame.Write(new byte[] { 0, 0, 0, 1 }, 0, 4);
                                    this._msFrame.Write(this._pps, 0, this._pps.Length);
                                    this._msFrame.Write(IFrame, 0, IFrame.Length);
                                    buf = this._msFrame.ToArray();
                                }
                                // Raised outside the lock, on the RTP callback thread, with a
                                // fresh array the subscriber may keep.
                                if (_videoFrameCompleted != null)
                                {
                                    _videoFrameCompleted(this, buf, TxEnum.RecVideoCodec.H264, true);
                                }
                                return;

                            case 1:
                                {
                                    buf = new byte[e.length];
                                    Marshal.Copy(e.data, buf, 0, buf.Length);
                                    if (_videoFrameCompleted != null)
                                    {
                                        _videoFrameCompleted(this, buf, TxEnum.RecVideoCodec.H264, false);
                                    }
                                }
                                return;
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Dispatches audio subsessions, stores in-band VPS, SPS and PPS, and once all three are
        /// known emits IDR_W_RADL slices as keyframes prefixed with them and TRAIL_R slices as
        /// delta frames.
        /// </summary>
        private void _rtsp_RTPEvent_H265(CRTSPClient sender, RTPEventArgs e)
        {
            if (this._audioRTPHandlers.ContainsKey(e.Subsession_id))
            {
                this._audioRTPHandlers[e.Subsession_id](sender, e);
            }
            else
            {
                if (e.length <= 4)
                {
                    return;
                }
                // The H.265 NAL type is bits 1 to 6 of the first header byte: 0x40 gives 32 and
                // 0x02 gives 1.
                byte VideoData0 = (byte)(Marshal.ReadByte(e.data, 4) >> 1 & 0x3f);

                switch ((TxEnum.H265_NALUnitTypes)VideoData0)
                {
                    case TxEnum.H265_NALUnitTypes.NAL_VPS:
                        updateH265InitData(e, ref _vps);
                        break;

                    case TxEnum.H265_NALUnitTypes.NAL_SPS:
                        updateH265InitData(e, ref _sps);
                        break;

                    case TxEnum.H265_NALUnitTypes.NAL_PPS:
                        updateH265InitData(e, ref _pps);
                        break;
                }

                // Every packet is dropped until one each of VPS, SPS and PPS has arrived. Later
                // parameter-set packets fall to the default case below and are only stored, not
                // forwarded.
                if (_vps == null)
                {
                    return;
                }
                if (_sps == null)
                {
                    return;
                }
                if (_pps == null)
                {
                    return;
                }
                bool isKeyFrame = false;
                byte[] buf = new byte[e.length];

                // Only the two listed NAL types are emitted; any other type returns here without
                // raising an event.
                switch ((TxEnum.H265_NALUnitTypes)VideoData0)
                {
                    case TxEnum.H265_NALUnitTypes.NAL_IDR_W_RADL:

                        lock (_syncObj)
                        {
                            if (_msFrame == null)
                            {
                                return;
                            }
                            this._msFrame.SetLength(0L);
                            Marshal.Copy(e.data, buf, 0, buf.Length);
                            // Stored parameter sets already carry their leading bytes as received,
                            // so they are joined with no added start codes, unlike the H.264 path.
                            this._msFrame.Write(_vps, 0, _vps.Length);
                            this._msFrame.Write(_sps, 0, _sps.Length);
                            this._msFrame.Write(_pps, 0, _pps.Length);
                            this._msFrame.Write(buf, 0, buf.Length);
                            buf = this._msFrame.ToArray();
                        }
                        isKeyFrame = true;
                        break;

                    case TxEnum.H265_NALUnitTypes.NAL_TRAIL_R:

                        Marshal.Copy(e.data, buf, 0, buf.Length);
                        isKeyFrame = false;
                        break;

                    default:
                        return;

                }
                if (_videoFrameCompleted != null)
                {
                    _videoFrameCompleted(this, buf, TxEnum.RecVideoCodec.HEVC, isKeyFrame);
                }
            }
        }

        /// <summary>
        /// Reuses the existing array when the length matches and allocates a new one otherwise. The
        /// ref parameter lets the caller's field be replaced.
        /// </summary>
        private void updateH265InitData(RTPEventArgs e, ref byte[] data)
        {
            if (data == null || data.Length != e.length)
            {
                data = new byte[e.length];
            }
            Marshal.Copy(e.data, data, 0, (int)e.length);
        }

        /// <summary>
        /// Builds the client settings, creates a new client under _rtsp_locker and opens it; a
        /// connection outcome arrives later through _rtsp_rtspEvent, not as a return value.
        /// </summary>
        public void Connect(string url, string uid, string pwd, bool keepalive, bool interleave)
        {
            CLog.WriteLine(CLog.LogType.Warring, "CRTSPLive555.Connect(), url = {0}", new object[] { url });
            _URL = url;
            CRTSPClient.CClientInfo clientinfo = new CRTSPClient.CClientInfo();
            // This prefix is the four bytes the RTP handlers skip before reading the NAL header at
            // offset 4.
            clientinfo.preHeader = new byte[] { 0, 0, 0, 1 };
            clientinfo.url = url;
            clientinfo.username = uid;
            clientinfo.password = pwd;
            clientinfo.tcpInterleaved = interleave;
            lock (_rtsp_locker)
            {
                this._rtsp = new CRTSPClient();
                // Handlers are attached before Open, so any event Open raises already has a
                // receiver.
                this._rtsp.RTSPEvent += new CRTSPClient.RTSPEventDelegate(this._rtsp_RTSPEvent);
                this._rtsp.SDPEvent += new CRTSPClient.SDPEventDelegate(this._rtsp_SDPEvent);
                this._rtsp.Open(clientinfo);
            }
        }

        /// <summary>
        /// Detaches every handler, closes and disposes the client and clears _Connected without
        /// raising OnRtspDisconnected. Calling it again only logs that _rtsp is null.
        /// </summary>
        public void Disconnect()
        {
            CLog.WriteLine(CLog.LogType.Warring, "CRTSPLive555.Disconnect(), url = {0}", new object[] { this.URL });
            lock (_rtsp_locker)
            {
                if (null == _rtsp)
                {
                    CLog.WriteLine(CLog.LogType.Warring, "_rtsp is null!");
                    return;
                }
                // A new delegate instance removes an earlier subscription because delegate
                // equality compares target and method; removing a handler that was never attached
                // does nothing.
                this._rtsp.RTPEvent -= new CRTSPClient.RTPEventDelegate(this._rtsp_RTPEvent);
                this._rtsp.RTPEvent -= new CRTSPClient.RTPEventDelegate(this._rtsp_RTPEvent_H265);
                this._rtsp.RTSPEvent -= new CRTSPClient.RTSPEventDelegate(this._rtsp_RTSPEvent);
                this._rtsp.SDPEvent -= new CRTSPClient.SDPEventDelegate(this._rtsp_SDPEvent);
                this._rtsp.Close();
                _rtsp.Dispose();
                _rtsp = null;
            }
            _Connected = false;
            CLog.WriteLine(CLog.LogType.Warring, "set _Connected to false");
        }

        public void Dispose()
        {
            this.Dispose(true);
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// The disposing path disconnects and releases both buffers, and _disposed makes repeat
        /// calls do nothing.
        /// </summary>
        private void Dispose(bool disposing)
        {
            if (!_disposed)
            {
                if (disposing)
                {
                    // Disconnect runs before the buffers are released; handlers already running
                    // then find null buffers under _syncObj and return.
                    Disconnect();

                    lock (_syncObj)
                    {
                        if (_msFrame != null)
                        {
                            this._msFrame.Dispose();
                            this._msFrame = null;
                        }

                        if (_msAudio != null)
                        {
                            this._msAudio.Dispose();
                            this._msAudio = null;
                        }
                    }
                }
                // Set on both paths, so the finalizer's Dispose(false) only marks the object and
                // releases nothing.
                _disposed = true;
            }
        }

        ~CRTSPLive555()
        {
            Dispose(false);
        }
    }
}
