/*
 * Encodes bitmap frames by sending them to a separate host process over named shared memory and
 * reading the encoded frames back. The constructor sizes and pins one I/O buffer and creates the
 * shared-memory client. It then starts the host with the channel settings plus the target width,
 * height, quality and GOP, and opens the host and client events. Encode writes the bitmap with its
 * frame metadata, signals the host, waits up to one second, then reads back the encoded data and
 * updated frame info. Disposal kills the host if it is still running and frees the pin.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Threading;
using System.Windows.Forms;
using libShm;
using vsvcCodec;

namespace libShmVsvc
{
    public class CShmVsvcEncode:IDisposable
    {
        

        int _shm_size = 320 * 240 * 3 + 54 + 100 ;
        Byte[] _io_buf;
        /// <summary>
        /// Pins _io_buf because Encode hands out a raw pointer into it. The pin is freed only in
        /// Dispose.
        /// </summary>
        System.Runtime.InteropServices.GCHandle _io_buf_handle;
        int _shm_count = 3;
        string _shm_name = "TX_SHM_ENCODE_000000000000";
        CShmVsvc _vsvc_client;
        bool _is_host_open;
        Stopwatch _sw = new Stopwatch();
        Process _process_host = null;
        ShmEvent _event_host ;
        ShmEvent _event_client;
        bool _disposed;
        public int ShmSize { get { return _shm_size; } }
        public bool IsHostOpen { get { return _is_host_open; } }
        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);

        }

        /// <summary>
        /// The pin is freed on both paths after the host is stopped, and the flag prevents a second
        /// Free.
        /// </summary>
        private void Dispose(bool disposing)
        {
            if (!_disposed)
            {
                if (disposing)
                {
                   
                    _vsvc_client.Dispose();
                }
                close_vsvc_host();
                if (_io_buf_handle.IsAllocated)
                {
                    _io_buf_handle.Free();
                }
                _disposed = true;
            }
        }

        ~CShmVsvcEncode()
        {
            Dispose(false);
        }

        public CShmVsvcEncode(int width, int height, String shm_name, int shm_count, vsvcEncoder.EncoderInfo info)
        {
            _shm_name = shm_name;
            _shm_count = shm_count;
            // Three bytes per pixel plus 154, matching the decode side, so 320×240 gives 230554
            // bytes.
            _shm_size = ( width * height * 3 + 54 + 100);
            _io_buf = new Byte[_shm_size];
            _io_buf_handle = System.Runtime.InteropServices.GCHandle.Alloc(_io_buf, System.Runtime.InteropServices.GCHandleType.Pinned);
            _vsvc_client = new CShmVsvc(VsvcModes.Encode_Client, _shm_name, _shm_size, _shm_count);
            _is_host_open = open_vsvc_host(info);
            _event_host = new ShmEvent(string.Format("{0}_host",  _shm_name));
            _event_client = new ShmEvent(string.Format("{0}_client", _shm_name));

        }

        /// <summary>
        /// Arguments in order: the quoted, escaped name, count, size, destination width, height,
        /// quality, GOP, then this process's id. A missing host program shows a message box and
        /// returns false without starting anything.
        /// </summary>
        bool open_vsvc_host(vsvcEncoder.EncoderInfo encode_info)
        {
            string host_path = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Host", "VsvcHost.exe");
            if ( ! File.Exists(host_path))
            {
                MessageBox.Show(string.Format("{0} not exist", host_path));
                return false;

            }
            ProcessStartInfo startInfo = new ProcessStartInfo(host_path);
            startInfo.Arguments = string.Format("\"{0}\" {1} {2} {3} {4} {5} {6} {7}",
                (_shm_name ?? string.Empty).Replace("\"", "\\\""), _shm_count, _shm_size, encode_info.dstWidth, encode_info.dstHeight, encode_info.quality, encode_info.gop, Process.GetCurrentProcess().Id);
            startInfo.WindowStyle = ProcessWindowStyle.Hidden;
            if (Environment.OSVersion.Platform == PlatformID.Unix)
            {
                // Mono runs the host: the program file goes first among the arguments.
                startInfo.Arguments = string.Format("\"{0}\" {1}", host_path, startInfo.Arguments);
                startInfo.FileName = "mono";
                startInfo.UseShellExecute = false;
            }
            _process_host = Process.Start(startInfo);
            _process_host.EnableRaisingEvents = true;
            _process_host.Exited += _process_host_Exited;
            return true;
        }

        /// <summary>
        /// Runs when the host ends by itself. It clears IsHostOpen and releases the finished
        /// process.
        /// </summary>
        void _process_host_Exited(object sender, EventArgs e)
        {
            _is_host_open = false;
            close_vsvc_host();
        }
        /// <summary>
        /// Swallows all exceptions so that Dispose, the finalizer and the Exited handler can all
        /// call it.
        /// </summary>
        void close_vsvc_host()
        {
            _is_host_open = false;
            try
            {
                if (_process_host != null)
                {
                    if (!_process_host.HasExited)
                    {
                        _process_host.Kill();
                    }
                    _process_host.Dispose();
                    _process_host = null;
                }
            }
            catch 
            {
 
            }

        }

        /// <summary>
        /// Request: bytes 0–3 hold the length (bitmap length + 16), 4–7 the frame type, 8–11
        /// NumOfGop, 12–15 SeqNum, and 16 onward the bitmap bytes. Reply: 0–3 hold the total
        /// length, 4–7 the error code, 8–11 the frame type, 12–15 NumOfGop, 16–19 SeqNum, 20–59 a
        /// 40-byte info header, and 60 onward the encoded data.
        /// </summary>
        public vsvcERR_E Encode(bmpFrameData bmpFrame, ref vsvcFrameData vsvcFrame, ref vsvcEncoder.FrameInfo frameInfo)
        {

            _sw.Reset();
            _sw.Start();
            int _write_len = (int)bmpFrame.data_len +16;
            vsvcERR_E _err_code = vsvcERR_E.vsvcERR_BADPARAM;
            Byte[] _int_bytes = BitConverter.GetBytes(_write_len);
            Array.Copy(_int_bytes, 0, ( _io_buf), 0, _int_bytes.Length);

            int _int_val = Convert.ToInt32(frameInfo.FrameType);
            _int_bytes = BitConverter.GetBytes(_int_val);
            Array.Copy(_int_bytes, 0, (_io_buf), 4, _int_bytes.Length);


            _int_bytes = BitConverter.GetBytes(frameInfo.NumOfGop);
            Array.Copy(_int_bytes, 0, (_io_buf), 8, _int_bytes.Length);

            _int_bytes = BitConverter.GetBytes(frameInfo.SeqNum);
            Array.Copy(_int_bytes, 0, (_io_buf), 12, _int_bytes.Length);
         

            Array.Copy(bmpFrame.data, 0, (_io_buf), 16, bmpFrame.data_len);
            // The whole buffer is written, not only _write_len bytes.
            this._vsvc_client.Write(_io_buf, 0, _io_buf.Length);
            _event_client.Set();
            // Returns when the host signals or after one second, and the reply is read in either
            // case.
            _event_host.WaitOne(1000);
            int _read_len = this._vsvc_client.Read(_io_buf, 0, _io_buf.Length);
            if (_read_len > 0)
            {
                _write_len = BitConverter.ToInt32(_io_buf, 0);
                _int_val = BitConverter.ToInt32(_io_buf, 4);
                _err_code = (vsvcERR_E)_int_val;
                // An OK reply becomes BADPARAM if it is shorter than the 60-byte header, longer
                // than the buffer, or carries more payload than vsvcFrame.data can hold.
                if (_err_code == vsvcERR_E.vsvcERR_OK &&
                    (_write_len < 60 || _write_len > _io_buf.Length ||
                     (vsvcFrame.data != null && _write_len - 60 > vsvcFrame.data.Length)))
                {
                    _err_code = vsvcERR_E.vsvcERR_BADPARAM;
                }
                if (_err_code == vsvcERR_E.vsvcERR_OK)
                {
                    _int_val = BitConverter.ToInt32(_io_buf, 8);
                    frameInfo.FrameType = (vsvcFrameType_E)_int_val;
                    frameInfo.NumOfGop = BitConverter.ToUInt32(_io_buf, 12);
                    frameInfo.SeqNum = BitConverter.ToUInt32(_io_buf, 16);
   
                    // This pointer refers into the pinned buffer, so it stays valid only until the
                    // next Encode overwrites the buffer or Dispose frees the pin. A caller that
                    // needs the header longer must copy its 40 bytes.
                    vsvcFrame.bmpInfoHeader = System.Runtime.InteropServices.Marshal.UnsafeAddrOfPinnedArrayElement(_io_buf, 20);
                    // For example, a reply length of 1060 gives 1000 bytes of encoded data, copied
                    // from offset 60.
                    vsvcFrame.data_len = (UInt32)(_write_len - 60);


                    Array.Copy(_io_buf, 60, (vsvcFrame.data), 0, vsvcFrame.data_len);
                }
            }
            return _err_code;

        }

      


    }
}
