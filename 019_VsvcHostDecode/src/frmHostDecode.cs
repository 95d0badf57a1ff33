/*
 * Runs a decode service over shared memory: a background thread waits for the client event, reads
 * a request, decodes its payload into a 24-bit BMP with the vsvc decoder, writes a reply into the
 * same shared memory and signals the host event. The constructor opens the events and the shared
 * memory, and Load sets up the decoder before starting the thread. A timer closes the form once
 * the process with the given id is gone. Closing stops the loop, wakes and joins the thread, then
 * releases the decoder and the shared memory. After Load, only the decode thread touches _io_buf,
 * _vsvcFrame and _bmpFrame.
 */
using System;
using System.Runtime.InteropServices;
using System.Windows.Forms;
using System.Threading;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using System.Diagnostics;

using libShm;
using vsvcCodec;

namespace VsvcHostDecode
{
    public partial class frmHostDecode : Form
    {
        [DllImport("user32.dll", EntryPoint = "FindWindow")]
        public static extern uint FindWindow(string ClassName, string WindowName);

        CShmVsvc _vsvc_host;
        int _shm_size = 230554;
        int _shm_count = 3;
        string _shm_name = "TX_SHM_DECODE_000000000000";
        byte[] _io_buf;

        int _process_id;

        int _curr_width=0;
        int _curr_height = 0;

        vsvcFrameData _vsvcFrame;
        bmpFrameData _bmpFrame;

        ShmEvent _event_host;
        ShmEvent _event_client;

        vsvcDecoder _decoder;
        /// <summary>
        /// Reused for every request; only FrameType is set before each Decode call.
        /// </summary>
        vsvcDecoder.FrameInfo _frameInfo=new vsvcDecoder.FrameInfo();

        Thread _decode_thread;
        bool _decode_thread_falg = true;

        Stopwatch _sw=new Stopwatch();

        byte[] _BmpBuff;

        public frmHostDecode(int size, int count, string shm_name,int id)
        {
            InitializeComponent();
            label1.Text = string.Format("{0} {1} {2}",shm_name,count,size);
            _shm_name = shm_name;
            _shm_size = size;
            _shm_count = count;

            _process_id = id;

            // The thread waits on the _client event and sets the _host event once a reply is
            // written.
            _event_host= new ShmEvent(string.Format("{0}_host", _shm_name));
            _event_client = new ShmEvent(string.Format("{0}_client", _shm_name));

            // Holds one whole request or reply, so reads and writes never exceed the shared memory
            // size.
            _io_buf = new byte[_shm_size];
            _vsvc_host = new CShmVsvc(libShm.VsvcModes.Decode_Host,_shm_name, _shm_size, _shm_count);
        }

        private void frmHostDecode_Load(object sender, EventArgs e)
        {
            vsvc_init();

            _decode_thread=new Thread(new ThreadStart(decode_proc));
            // As a background thread, it does not keep the process alive if the form's thread
            // ends.
            _decode_thread.IsBackground = true;
            _decode_thread.Start();

            timer.Enabled = true;
        }

        private void vsvc_init()
        {
            vsvcBase.Init();
            _decoder=new vsvcDecoder();
            _decoder.Open();
        }

        private void frmHost_FormClosed(object sender, FormClosedEventArgs e)
        {
            timer.Enabled = false;

            // The order matters. Setting the event releases WaitOne, so the thread makes one more
            // read/decode/write pass and then sees the flag and exits. Only after Join can the
            // decoder and shared memory be released without the thread still using them.
            _decode_thread_falg = false;
            
            _event_client.Set();
            if(_decode_thread.IsAlive)
            {
                _decode_thread.Join();
            }
         

            _decoder.Close();
            _vsvc_host.Dispose();

        }

        void decode_proc()
        {
           while(_decode_thread_falg)
            vsvc_decode();
        }

        void vsvc_decode()
        {
            vsvcERR_E res = vsvcERR_E.vsvcERR_BADPARAM;

            int total_len = 0;
            int frameType = 0;
            // Blocks until the client signals that a request is in shared memory.
            _event_client.WaitOne();
             
               

                _sw.Reset();
                _sw.Start();

                int rdSize = _vsvc_host.Read(_io_buf, 0, _shm_size);

                int width = 0;
                int height = 0;
                // Header fields are taken only from a read of at least 48 bytes. Otherwise
                // total_len, width and height stay 0 and the request gets an error reply with
                // vsvcERR_BADPARAM.
                if (rdSize >= 48)
                {
                    total_len = BitConverter.ToInt32(_io_buf, 0);
                    width = BitConverter.ToInt32(_io_buf, 12);
                    height = BitConverter.ToInt32(_io_buf, 16);
                }

                if (rdSize >= 48 && frame_header_valid(total_len, width, height, rdSize))
                {
                    frameType = BitConverter.ToInt32(_io_buf, 4);
                    _frameInfo.FrameType = (vsvcFrameType_E)frameType;

                    // Output buffers are rebuilt only when the size changes. Saving a blank bitmap
                    // yields a BMP file image of that size with its headers, and this becomes the
                    // output buffer for the decoder.
                    if (width != _curr_width || height != _curr_height)
                    {
                        _curr_width = width;
                        _curr_height = height;


                        MemoryStream ms_bmp = new MemoryStream();


                        Bitmap bmp = new Bitmap(width, height, System.Drawing.Imaging.PixelFormat.Format24bppRgb);
                        bmp.Save(ms_bmp, ImageFormat.Bmp);
                        bmp.Dispose();
                        _BmpBuff = ms_bmp.ToArray();
                        ms_bmp.Dispose();


                        _bmpFrame = new bmpFrameData(_BmpBuff, _BmpBuff.Length);
                        _vsvcFrame= new vsvcFrameData(new byte[width * height * 3 + 54],0);
                    }

                    // frame_header_valid has bounded this by the size of the data array, so the
                    // copy fits.
                    _vsvcFrame.data_len = (uint)(total_len - 48);
                    Array.Copy(_io_buf, 48L, _vsvcFrame.data, 0L, _vsvcFrame.data_len);


                    // bmpInfoHeader is a raw address 8 bytes into _io_buf. Pinning stops the GC
                    // from moving the array while Decode may read through it. The finally block
                    // frees the handle even if Decode throws.
                    GCHandle ioHandle = GCHandle.Alloc(_io_buf, GCHandleType.Pinned);
                    try
                    {
                        _vsvcFrame.bmpInfoHeader = Marshal.UnsafeAddrOfPinnedArrayElement(_io_buf, 8);
                        res = _decoder.Decode(_vsvcFrame, _bmpFrame, _frameInfo);
                    }
                    finally
                    {
                        ioHandle.Free();
                    }


                    if (res == vsvcERR_E.vsvcERR_OK)
                    {
                        // Reply layout: length at 0 counts the 8-byte header plus the BMP, result
                        // code at 4, BMP from 8.
                        total_len = _bmpFrame.data.Length + 8;
                        byte[] tmp = BitConverter.GetBytes(total_len);
                        Array.Copy(tmp, 0, _io_buf, 0, tmp.Length);

                        frameType = Convert.ToInt32(res);
                        tmp = BitConverter.GetBytes(frameType);
                        Array.Copy(tmp, 0, _io_buf, 4, tmp.Length);

                        Array.Copy(_bmpFrame.data, 0, _io_buf, 8, _bmpFrame.data.Length);
                    }
                    else
                    {
                        total_len = 8;
                        byte[] tmp = BitConverter.GetBytes(total_len);
                        Array.Copy(tmp, 0, _io_buf, 0, tmp.Length);

                        frameType = Convert.ToInt32(res);
                        tmp = BitConverter.GetBytes(frameType);
                        Array.Copy(tmp, 0, _io_buf, 4, tmp.Length);
                    }
                }
                else
                {


                    total_len = 8;
                    byte[] tmp = BitConverter.GetBytes(total_len);
                    Array.Copy(tmp, 0, _io_buf, 0, tmp.Length);

                    frameType = Convert.ToInt32(res);
                    tmp = BitConverter.GetBytes(frameType);
                    Array.Copy(tmp, 0, _io_buf, 4, tmp.Length);
                }

                // The whole buffer is written every time; the client goes by the length field.
                _vsvc_host.Write(_io_buf, 0, _io_buf.Length);

                _event_host.Set();
         
        }

        private bool frame_header_valid(int total_len, int width, int height, int rdSize)
        {
            int available = Math.Min(rdSize, _io_buf.Length);
            if (total_len < 48 || total_len > available || width <= 0 || height <= 0)
                return false;
            // BMP rows are padded to 4 bytes, e.g. width 5 gives 15+3=18, masked to 16. For
            // 320x240: stride 960, 960*240+54+8=230462 fits the default 230554, and the payload
            // limit is 320*240*3+54=230454, the size of the data array.
            long stride = ((long)width * 3 + 3) & ~3L;
            if (stride * height + 54 + 8 > _io_buf.Length)
                return false;
            return total_len - 48 <= (long)width * height * 3 + 54;
        }

        /// <summary>
        /// Runs every 33 ms on the UI thread and ends the host once the process it serves is gone.
        /// </summary>
        private void timer_Tick(object sender, EventArgs e)
        {
            try
            {
                // GetProcessById throws when no process has that id. The catch then closes the
                // form. Mono keeps handing out a process it has handed out before: HasExited tells.
                Process process = Process.GetProcessById(_process_id);

                if (process == null || process.HasExited)
                {
                    this.Close();                    
                }
            }
            catch
            {
                this.Close();              
            }
        }
    }
}
