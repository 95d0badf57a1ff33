/*
 * Decodes compressed frames by passing them to a separate host process and reading the decoded
 * bitmaps back through named shared memory. The constructor sizes one I/O buffer and the
 * shared-memory client, then starts the host with the channel name, buffer count, size and this
 * process's id, and then opens the host and client events. Decode packs a request into the buffer,
 * writes it, signals the client event, waits up to one second on the host event and reads the
 * reply into the same buffer. Dispose or finalization kills the host if it is still running, and
 * the host's own exit clears IsHostOpen.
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
    public class CShmVsvcDecode : IDisposable
    {
        

        /// <summary>
        /// The constructor replaces this default. The size is three bytes per pixel plus 154 bytes,
        /// so 320×240 gives 230400 + 154 = 230554.
        /// </summary>
        int _shm_size = 320 * 240 * 3 + 54 + 100;
        /// <summary>
        /// One buffer holds both the request and the reply of each Decode call, so calls on one
        /// instance must not overlap.
        /// </summary>
        Byte[] _io_buf;
        int _shm_count = 3;
        string _shm_name = "TX_SHM_Decode_000000000000";
        CShmVsvc _vsvc_client;
        bool _is_host_open;
        Stopwatch _sw = new Stopwatch();
        Process _process_host = null;
        ShmEvent _event_host;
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
        /// Only managed disposal disposes the shared-memory client. Both paths stop the host, and
        /// the flag makes repeated calls do nothing.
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
                _disposed = true;
            }
        }

        ~CShmVsvcDecode()
        {
            Dispose(false);
        }

        /// <summary>
        /// The shared-memory client exists before the host starts. The host gets the same name,
        /// count and size as arguments, so both sides use one buffer layout.
        /// </summary>
        public CShmVsvcDecode(int width, int height, String shm_name, int shm_count)
        {
            _shm_name = shm_name;
            _shm_count = shm_count;
            _shm_size = (width * height * 3 + 54 + 100);
            _io_buf = new Byte[_shm_size];
            _vsvc_client = new CShmVsvc(VsvcModes.Decode_Client, _shm_name, _shm_size, _shm_count);
            _is_host_open = open_vsvc_host();
            _event_host = new ShmEvent(string.Format("{0}_host", _shm_name));
            _event_client = new ShmEvent(string.Format("{0}_client", _shm_name));

        }

        /// <summary>
        /// If the host program is missing under Host beside the application, this shows a message
        /// box and returns false. No process starts, and IsHostOpen stays false.
        /// </summary>
        bool open_vsvc_host()
        {
            string host_path = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Host", "VsvcHostDecode.exe");
            if( ! File.Exists(host_path))
            {
                MessageBox.Show(string.Format("{0} not exist",host_path));
                return false;

            }
            ProcessStartInfo startInfo = new ProcessStartInfo(host_path);
            // Quotes inside the name are backslash-escaped so the name stays a single argument,
            // and the parent process id goes last.
            startInfo.Arguments = string.Format("\"{0}\" {1} {2} {3}",
                (_shm_name ?? string.Empty).Replace("\"", "\\\""), _shm_count, _shm_size, Process.GetCurrentProcess().Id);
         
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
        /// Runs when the host ends by itself, so close_vsvc_host only releases the finished
        /// process.
        /// </summary>
        void _process_host_Exited(object sender, EventArgs e)
        {
            _is_host_open = false;
            close_vsvc_host();
        }
        /// <summary>
        /// All exceptions are swallowed so that Dispose, the finalizer and the Exited handler can
        /// call this without throwing.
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
        /// Request: bytes 0–3 hold the total length (data length + 48), 4–7 the frame type, 8–47
        /// the 40-byte bitmap info header, and 48 onward the compressed data. Reply: 0–3 hold a
        /// length that includes its 8-byte header, 4–7 the error code, and 8 onward the decoded
        /// pixels.
        /// </summary>
        public vsvcERR_E Decode(ref bmpFrameData bmpFrame, vsvcFrameData vsvcFrame, vsvcDecoder.FrameInfo frameInfo)
        {
            UInt32 _total_len = vsvcFrame.data_len + 48;
            _sw.Reset();
            _sw.Start();
            int _write_len = (int)_total_len;
            vsvcERR_E _err_code = vsvcERR_E.vsvcERR_BADPARAM;
            int _int_val;
            Byte[] _int_bytes = BitConverter.GetBytes(_write_len);
            Array.Copy(_int_bytes, 0, (_io_buf), 0, _int_bytes.Length);

            _int_val = Convert.ToInt32(frameInfo.FrameType);
            _int_bytes = BitConverter.GetBytes(_int_val);
            Array.Copy(_int_bytes, 0, (_io_buf), 4, _int_bytes.Length);

            // Copies 40 bytes from the unmanaged header pointer, which must point to at least that
            // many readable bytes.
            System.Runtime.InteropServices.Marshal.Copy(vsvcFrame.bmpInfoHeader, _io_buf, 8, 40);
            Array.Copy(vsvcFrame.data, 0, _io_buf, 48, vsvcFrame.data_len);

            // The whole buffer is written, not only _total_len bytes.
            this._vsvc_client.Write(_io_buf, 0, _io_buf.Length);
            _event_client.Set();
            // Returns when the host signals or after one second, and the read follows in either
            // case.
            _event_host.WaitOne(1000);
            int _read_len = this._vsvc_client.Read(_io_buf, 0, _io_buf.Length);
            if (_read_len > 0)
            {
                _write_len = BitConverter.ToInt32(_io_buf, 0);
                _int_val = BitConverter.ToInt32(_io_buf, 4);
                _err_code = (vsvcERR_E)_int_val;
                
                // An OK reply becomes BADPARAM if its length is under 8, larger than the buffer,
                // or too big for bmpFrame.data. For example, a length of 230408 needs 230400 bytes
                // in data.
                if (_err_code == vsvcERR_E.vsvcERR_OK &&
                    (_write_len < 8 || _write_len > _io_buf.Length ||
                     (bmpFrame != null && bmpFrame.data != null && _write_len - 8 > bmpFrame.data.Length)))
                {
                    _err_code = vsvcERR_E.vsvcERR_BADPARAM;
                }
                if (_err_code == vsvcERR_E.vsvcERR_OK)
                {


                    // When bmpFrame is null, the payload is still copied here but then dropped.
                    Byte[] _cpy_buf = new Byte[_write_len - 8];
                    Array.Copy(_io_buf, 8, (_cpy_buf), 0, _cpy_buf.Length);
                    if (bmpFrame != null)
                    {
                        Array.Copy(_cpy_buf, (bmpFrame.data), _cpy_buf.Length);
                    }
                }
            }
            return _err_code;

        }
    }
}
