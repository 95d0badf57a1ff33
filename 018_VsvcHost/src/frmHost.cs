/*
 * Runs a helper window that encodes images handed over through named shared memory by a client
 * process and sends the encoded result back the same way. The constructor stores the channel and
 * encoder settings, opens the host and client events and the shared-memory channel. Load opens the
 * encoder and starts a background thread. That thread repeats one cycle: wait for the client
 * event, read a request into _io_buf, check it, encode, write the reply, then set the host event.
 * The timer closes the form once the parent process is gone, and FormClosed stops the thread
 * before closing the encoder and the channel.
 */
using System;
using System.Data;
using System.Text;
using System.Threading;
using System.Windows.Forms;
using vsvcCodec;
using System.Runtime.InteropServices;
using System.Diagnostics;
using libShm;

namespace VsvcHost
{
    public partial class frmHost : Form
    {
        [DllImport("user32.dll")]
        public static extern uint FindWindow(String ClassName,String WindowName);


        private CShmVsvc _vsvc_host = null;
        private byte[] _io_buf = null;
        private Int32 _process_id = 0;
        private Int32 _curr_width = 0;
        private Int32 _curr_height = 0;
        private bmpFrameData _bmpFrame = null;
        private vsvcFrameData _vsvcFrame = null;
        private ShmEvent _event_host = null;
        private ShmEvent _event_client = null;

        #region _params ...
        /// <summary>
        /// Defaults to one 320x240 frame at 3 bytes per pixel (230400) plus 100 spare bytes and a
        /// 54-byte bitmap header.
        /// </summary>
        private Int32 _shm_size = 230400 + 100 + 54; //*320x*240
        private Int32 _shm_count = 3;
        private String _shm_name = "TX_SHM_ENCEDE_000000000000";
        private UInt32 _quality = 9999;
        private UInt32 _gop = 30;
        private Int32 _width = 320;
        private Int32 _height = 240;
        #endregion

        private vsvcEncoder _encoder = null;

        private vsvcEncoder.FrameInfo _frameInfo = new vsvcEncoder.FrameInfo();

        private Thread _encode_thread = null;
        /// <summary>
        /// Checked before each cycle of encode_proc; FormClosed clears it to end the loop.
        /// </summary>
        private Boolean _encode_thread_falg = true;

        private Stopwatch _sw = new Stopwatch();

        public frmHost(Int32 size, Int32 count, String shm_name, UInt32 quality, UInt32 gop, Int32 w, Int32 h, Int32 id)
        {
            InitializeComponent();
            label1.Text = String.Format("{0} {1} {2}", shm_name, count, size);

            #region _params ...
            _shm_name = shm_name;
            _shm_size = size;
            _shm_count = count;
            _quality = quality;
            _gop = gop;
            _width = w;
            _height = h;
            _process_id = id;
            // Both sides must agree on these names: for a channel named X, the client sets
            // X_client when a request is ready and waits on X_host for the reply.
            _event_host = new ShmEvent(String.Format("{0}_host", _shm_name));
            _event_client = new ShmEvent(String.Format("{0}_client", _shm_name));

            // One buffer carries both the request read in and the reply written out, so each must
            // fit in _shm_size bytes.
            _io_buf = new byte[_shm_size];
            _vsvc_host = new CShmVsvc(VsvcModes.Encode_Host,_shm_name, _shm_size, _shm_count);
            #endregion
        }
        private void frmHost_Load(object sender, EventArgs e)
        {
            vsvc_init();
            timer.Enabled = true;
            _encode_thread = new Thread(new ThreadStart(encode_proc));
            _encode_thread.IsBackground = true;
            _encode_thread.Start();
        }
        private void vsvc_init()
        {

            vsvcBase.Init();
            vsvcEncoder.EncoderInfo encinfo = vsvcEncoder.EncoderInfo.Default();
            _encoder = new vsvcEncoder();
            encinfo.quality = _quality;
            encinfo.dstWidth = _width;
            encinfo.dstHeight = _height;
            encinfo.gop = _gop;
            _encoder.Open(encinfo);
        }
        private void frmHost_FormClosed(object sender, FormClosedEventArgs e)
        {
            timer.Enabled = false;
            #region thread end
            // The thread is blocked in WaitOne, so the client event is set after clearing the
            // flag; it then runs one last cycle and leaves the loop, and Join waits for that
            // before the encoder is closed.
            _encode_thread_falg = false;
            _event_client.Set();
            if (_encode_thread.IsAlive)
            {
                _encode_thread.Join();
            }
            #endregion
            _encoder.Close();
            _vsvc_host.Dispose();

        }
        private void encode_proc()
        {
            while (_encode_thread_falg)
            {
                vsvc_encode();
            }

        }
        private void vsvc_encode()
        {
            // This result goes back to the client whenever the encoder is not called or its output
            // would not fit the reply.
            vsvcERR_E enc_result = (vsvcERR_E)(-100);

            Int32 data_len = 0;
            Int32 enc_type = 0;
            _event_client.WaitOne();
            _sw.Reset();
            _sw.Start();

            Int32 read_size;
            read_size = _vsvc_host.Read(_io_buf, 0, _shm_size);
            // 42 bytes are needed to read the height at offsets 38 to 41.
            if (0 < read_size && 42 <= _io_buf.Length)
            {
                data_len = BitConverter.ToInt32(_io_buf, 0);
                // These offsets are the width and height fields of a 54-byte bitmap header that
                // starts at offset 16, after the 16-byte request header.
                Int32 width_from_cli = BitConverter.ToInt32(_io_buf, 34);
                Int32 height_from_cli = BitConverter.ToInt32(_io_buf, 38);
                // Example: 320x240 needs 320*240*3+54 = 230454 bytes, which fits the default
                // buffer of 230554; the Int64 cast keeps large sizes from overflowing.
                Boolean frame_valid = 0 < width_from_cli && 0 < height_from_cli
                    && (Int64)width_from_cli * height_from_cli * 3 + 54 <= _io_buf.Length;
                // Frame buffers are rebuilt only when the size changes; since both sizes start at
                // 0, the first valid frame always allocates them.
                if (frame_valid && (width_from_cli != _curr_width || height_from_cli != _curr_height))
                {
                    _curr_width = width_from_cli;
                    _curr_height = height_from_cli;
                    _bmpFrame = new bmpFrameData(new Byte[_curr_width * _curr_height * 3 + 54], 0);
                    _vsvcFrame = new vsvcFrameData(new Byte[_curr_width * _curr_height * 3 + 54], 0);
                }
                // data_len counts the 16-byte header, so data_len-16 pixel bytes are copied.
                // Because of the short-circuit, _bmpFrame is not touched unless an earlier check
                // passed, and by then it has been allocated.
                frame_valid = frame_valid && 16 <= data_len && data_len <= _io_buf.Length
                    && data_len - 16 <= _bmpFrame.data.Length;

                // The header fields are read even for a frame that will not be encoded; only a
                // reply with a successful result sends them back.
                enc_type = BitConverter.ToInt32(_io_buf, 4);

                #region frameInfo init.
                _frameInfo.FrameType = (vsvcFrameType_E)enc_type;
                _frameInfo.NumOfGop = BitConverter.ToUInt32(_io_buf, 8);
                _frameInfo.SeqNum = BitConverter.ToUInt32(_io_buf, 12);
                #endregion

                if (frame_valid)
                {
                    _bmpFrame.data_len = (UInt32)(data_len-16);
                    Array.Copy(_io_buf, 16, _bmpFrame.data, 0, _bmpFrame.data_len);



                    enc_result = _encoder.Encode(
                        _bmpFrame,
                        _vsvcFrame,
                        _frameInfo);

                    // A reply needs a 60-byte header ahead of the encoded data, so output that
                    // would overrun _io_buf is reported as a failure.
                    if (enc_result == vsvcERR_E.vsvcERR_OK && (Int64)_vsvcFrame.data_len + 60 > _io_buf.Length)
                    {
                        enc_result = (vsvcERR_E)(-100);
                    }
                }

                if (enc_result == vsvcERR_E.vsvcERR_OK)
                {
                    // Reply layout: length at 0, result at 4, frame type at 8, GOP number at 12,
                    // sequence number at 16, 40 bytes of info header at 20, data from 60; hence
                    // 16+40+4 = 60.
                    data_len = (Int32)(_vsvcFrame.data_len) + 16 + 40 + 4;
                    byte[] len_bytes = BitConverter.GetBytes(data_len);
                    Array.Copy(len_bytes, 0, _io_buf, 0, len_bytes.Length);

                    enc_type = Convert.ToInt32(enc_result);
                    len_bytes = BitConverter.GetBytes(enc_type);
                    Array.Copy(len_bytes, 0, _io_buf, 4, len_bytes.Length);

                    enc_type = Convert.ToInt32(_frameInfo.FrameType);
                    len_bytes = BitConverter.GetBytes(enc_type);
                    Array.Copy(len_bytes, 0, _io_buf, 8, len_bytes.Length);


                    len_bytes = BitConverter.GetBytes(_frameInfo.NumOfGop);
                    Array.Copy(len_bytes, 0, _io_buf, 12, len_bytes.Length);

                    len_bytes = BitConverter.GetBytes(_frameInfo.SeqNum);
                    Array.Copy(len_bytes, 0, _io_buf, 16, len_bytes.Length);

                    Marshal.Copy(_vsvcFrame.bmpInfoHeader, _io_buf, 20, 40);
                    Array.Copy(_vsvcFrame.data, 0, _io_buf, 60, _vsvcFrame.data_len);
                }
                else
                {
                    // A failure reply is only the 8-byte length and result code; the rest of the
                    // buffer keeps older bytes.
                    data_len = 8;
                    byte[] len_bytes = BitConverter.GetBytes(data_len);
                    Array.Copy(len_bytes, 0, _io_buf, 0, len_bytes.Length);

                    enc_type = Convert.ToInt32(enc_result);
                    len_bytes = BitConverter.GetBytes(enc_type);
                    Array.Copy(len_bytes, 0, _io_buf, 4, len_bytes.Length);
                }

            }
            else
            {
                data_len = 8;
                byte[] len_bytes = BitConverter.GetBytes(data_len);
                Array.Copy(len_bytes, 0, _io_buf, 0, len_bytes.Length);

                enc_type = Convert.ToInt32(enc_result);
                len_bytes = BitConverter.GetBytes(enc_type);
                Array.Copy(len_bytes, 0, _io_buf, 4, len_bytes.Length);
            }

            // The whole buffer is written whatever the reply length; the client goes by the length
            // at offset 0.
            _vsvc_host.Write(_io_buf, 0, _io_buf.Length);
            // Setting the host event only after the write lets the client read a complete reply.
            _event_host.Set();

        }

        private delegate void EH_Update(String msg);
        /// <summary>
        /// Re-invokes itself on the UI thread when called from another thread, since label1 may
        /// only be changed on the thread that created it.
        /// </summary>
        private void UpdateUI(String msg)
        {
            if (InvokeRequired)
            {
                Invoke(new EH_Update(UpdateUI), msg);
                return;
            }
            label1.Text = msg;
        }

        /// <summary>
        /// Runs every 33 ms, the interval set in InitializeComponent, and checks whether the
        /// process with the id given to the constructor still exists.
        /// </summary>
        private void timer_Tick(object sender, EventArgs e)
        {
            try
            {
                // GetProcessById throws once the parent is gone, and the catch closes this helper.
                // Mono keeps handing out a process it has handed out before: HasExited tells.
                Process p = Process.GetProcessById(_process_id);
                if (p == null || p.HasExited)
                {
                    Close();
                }
            }
            catch
            {
                Close();
            }
        }

    }
}
