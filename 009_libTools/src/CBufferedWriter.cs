/*
 * Collects bytes in a fixed-size array and passes them to a stream in chunks of that size,
 * returning any stream exception instead of throwing it. Write first tops up a partly filled
 * buffer and flushes it once full, then writes whole buffer-sized chunks straight from the
 * caller's array, then keeps the leftover tail. Dispose writes whatever is still held and closes
 * the stream unless told to leave it open.
 */
namespace libTools
{
    using System;
    using System.Windows.Forms;

    public class CBufferedWriter : IDisposable
    {

        private readonly byte[] _buffer;
        private int _length;

        private System.IO.Stream _outputStream;
        private readonly bool _leaveStreamOpen;

        private bool _disposed;

        public System.IO.Stream baseStream
        {
            get { return _outputStream; }
        }

        public CBufferedWriter(System.IO.Stream outputStream,bool leaveStreamOpen,int bufferSize)
        {

            _outputStream = outputStream;
            _leaveStreamOpen = leaveStreamOpen;

            _buffer = new byte[bufferSize];

        }

        /// <summary>
        /// Returns null on success or the exception the stream threw; writeBytes counts input bytes
        /// taken, including ones only held in the buffer. Example: bufferSize 4, 1 byte held,
        /// length 10: 3 bytes fill and flush the buffer, 4 go straight to the stream, 3 stay held,
        /// so writeBytes is 10.
        /// </summary>
        public Exception Write(byte[] buffer,int offset,int length,out int writeBytes)
        {

            writeBytes = 0;
            int remainBytes = length;
            int copyOffset = offset;

            if (_length > 0)
            {
                // バッファに空きがあればCopyして繰り上げ
                int copyBytes = Math.Min(_buffer.Length - _length , remainBytes);
                Array.Copy(buffer,copyOffset,_buffer,_length,copyBytes);
                _length += copyBytes;
                moveInfo(ref copyOffset,ref remainBytes,copyBytes);
                // A buffer still not full means all input fit in it, so nothing is written yet.
                if (_length < _buffer.Length)
                {
                    writeBytes += copyBytes;
                    return null;
                }

                try
                {
                    _outputStream.Write(_buffer,0,_length);
                }
                catch (Exception e)
                {
                    return e;
                }
                _length = 0; // バッファは空になる。
                writeBytes += copyBytes;
                
            }

            // バッファサイズ分書き込み
            while (remainBytes >= _buffer.Length)
            {
                try
                {
                    // Full chunks skip the internal copy and go directly from the caller's array.
                    _outputStream.Write(buffer, copyOffset, _buffer.Length);
                }
                catch (Exception e)
                {
                    return e;
                }
                moveInfo(ref copyOffset,ref remainBytes,_buffer.Length);
                writeBytes += _buffer.Length;
            }

            // The remainder here is always below the buffer size, so it becomes the new held
            // count; zero leaves the buffer empty.
            if ((_length = remainBytes) > 0)
            {
                Array.Copy(buffer,copyOffset,_buffer,0,remainBytes);
                writeBytes += remainBytes;
            }
            return null;

        }

        private void moveInfo(ref int start,ref int remain,int copyBytes)
        {
            start += copyBytes;
            remain -= copyBytes;
        }

        protected virtual void Dispose(bool disposing)
        {
            if (_disposed)
                return;

            if (disposing)
            {
                if (_outputStream != null)
                {
                    if (_length > 0)
                    {
                        _outputStream.Write(_buffer, 0, _length);
                        _length = 0;
                    }
                    if (!_leaveStreamOpen)
                    {
                        _outputStream.Dispose();
                    }
                    // Nulling the stream makes a second Dispose call skip the flush and close.
                    _outputStream = null;
                }
            }
        }

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        ~CBufferedWriter()
        {
            // Passing false keeps the finalizer from touching the stream.
            Dispose(false);
        }

    }


}
