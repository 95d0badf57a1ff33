/*
 * Pairs a writer and a reader over two named sets of shared-memory segments, so that a host
 * process and a client process exchange data in both directions. The mode picks which suffix, _bmp
 * or _rawdata, this side writes and reads. A Decode_Host writes the _bmp segments that a
 * Decode_Client reads, and it reads the _rawdata segments the client writes; the Encode pair is
 * wired the same way. Both ends are created and started in the constructor, and Dispose or the
 * finalizer releases them once.
 */
using System;

namespace libShm
{
    ///<summary>
    ///VSVC Read/Write Management
    ///</summary>
    public class CShmVsvc : IDisposable
    {
        protected bool _disposed = false;
        private VsvcModes _vsvc_mode;
        private string _prefix_write;
        private string _prefix_read;
        private int    _shmSize;
        private int    _shmCount;

        private CShmWriter _writer;
        private CShmReader _reader;        

        public CShmVsvc(VsvcModes mode, string namePrefix, int size, int count)
        {
            this._vsvc_mode = mode;
            this._shmSize = size;
            this._shmCount = count;
            switch (_vsvc_mode)
            {
                case VsvcModes.Decode_Host:
                case VsvcModes.Encode_Client:
                    // Example: namePrefix "cam" writes to "cam_bmp" and reads from "cam_rawdata".
                    _prefix_write = string.Format("{0}_bmp", namePrefix);
                    _prefix_read  = string.Format("{0}_rawdata", namePrefix);
                    break;
                case VsvcModes.Decode_Client:
                case VsvcModes.Encode_Host:
                    _prefix_write = string.Format("{0}_rawdata", namePrefix);
                    _prefix_read  = string.Format("{0}_bmp", namePrefix);
                    break;
            }                     
            // Both ends use the same segment size and count.
            _writer = new CShmWriter(_prefix_write, _shmSize, _shmCount);
            _writer.Start();
            _reader = new CShmReader(_prefix_read, _shmSize, _shmCount);
            _reader.Start();
            _disposed = false;
        }

        /// <summary>
        /// Releases both ends when Dispose was never called.
        /// </summary>
        ~CShmVsvc()
        {
            Dispose(false);
        }

        /// <summary>
        /// Returns -1 once the writer has been released; otherwise it returns the writer's result.
        /// </summary>
        public int Write(Byte[] buf, int start, int size)
        {
            if(_writer == null)
                return -1;

            return _writer.Write(buf, start, size);
        }

        /// <summary>
        /// Returns -1 once the reader has been released; otherwise it returns the reader's result.
        /// </summary>
        public int Read(Byte[] buf, int start, int size)
        {
            if(_reader == null)
                return -1;

            return _reader.Read(buf, start, size);
        }

        /// <summary>True when the other side has written a block not yet read.</summary>
        public bool CanRead { get { return _reader != null && _reader.CanRead; } }

        /// <summary>
        /// The _disposed guard makes a second call do nothing. Nulling each field makes later Write
        /// and Read calls return -1.
        /// </summary>
        protected void Cleanup(bool disposing)
        {
            if (!_disposed)
            {
                if (_writer != null)
                {
                    _writer.Release();
                    _writer = null;
                }

                if (_reader != null)
                {
                    _reader.Release();
                    _reader = null;
                }

                _disposed = true;
            }
        }

        protected virtual void Dispose(bool disposing)
        { 
            if (disposing)
            {
                Cleanup(true);
            }
            else
            {
                Cleanup(false);
            }
        }

        public void Dispose()
        {
            Dispose(true);
            // After an explicit dispose the finalizer has nothing left to release.
            GC.SuppressFinalize(this);
        }
    }
}
