/*
 * Queues the bytes of each Write as a separate copied chunk and hands them back in order from
 * Read. A single lock on _chunks guards the queue, _offset and _length, so one thread can write
 * while another reads. Seeking, positions and SetLength throw.
 */
using System;
using System.Collections.Generic;
using System.IO;

namespace TxAudioLib
{
    /// <summary>
    /// A first-in first-out byte stream shared by a writer and a reader thread: Read takes the
    /// oldest bytes written; Flush drops all that are waiting.
    /// </summary>
    public class FifoStream : Stream
    {
        private readonly Queue<byte[]> _chunks = new Queue<byte[]>();
        private int _offset; // bytes already read from the first chunk
        /// <summary>
        /// _length holds the unread bytes across all chunks; Write raises it, Read lowers it and
        /// Flush sets it to zero.
        /// </summary>
        private long _length;

        public override bool CanRead { get { return true; } }
        public override bool CanSeek { get { return false; } }
        public override bool CanWrite { get { return true; } }
        public override long Length { get { lock (_chunks) return _length; } }
        public override long Position { get { throw new NotSupportedException(); } set { throw new NotSupportedException(); } }

        public override void Flush()
        {
            lock (_chunks)
            {
                _chunks.Clear();
                _offset = 0;
                _length = 0;
            }
        }

        public override int Read(byte[] buffer, int offset, int count)
        {
            lock (_chunks)
            {
                int read = 0;
                // Read never blocks: it returns what is queued up to count, or 0 when the queue is
                // empty. With chunks of 3 and 3 bytes, _offset 1 and count 4, it copies 2 bytes,
                // drops the first chunk, then copies 2 more, which leaves _offset 2 and _length 1.
                while (read < count && _chunks.Count > 0)
                {
                    byte[] chunk = _chunks.Peek();
                    int n = Math.Min(count - read, chunk.Length - _offset);
                    Buffer.BlockCopy(chunk, _offset, buffer, offset + read, n);
                    read += n;
                    _offset += n;
                    if (_offset == chunk.Length)
                    {
                        _chunks.Dequeue();
                        _offset = 0;
                    }
                }
                _length -= read;
                return read;
            }
        }

        public override void Write(byte[] buffer, int offset, int count)
        {
            // The copy is made before locking, so the caller may reuse its buffer and the lock
            // covers only the queue.
            byte[] chunk = new byte[count];
            Buffer.BlockCopy(buffer, offset, chunk, 0, count);
            lock (_chunks)
            {
                _chunks.Enqueue(chunk);
                _length += count;
            }
        }

        public override long Seek(long offset, SeekOrigin origin) { throw new NotSupportedException(); }
        public override void SetLength(long value) { throw new NotSupportedException(); }
    }
}
