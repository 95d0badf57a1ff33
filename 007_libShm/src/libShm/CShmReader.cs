/*
 * Reads one block at a time from a ring of shared-memory segments opened for reading. Each segment
 * has a status byte in a separate status area, at _statShm.dataPtr plus the segment's Index. Read
 * rotates through the segments, takes the first one the writer has marked CanRead, and hands it
 * back by resetting its status byte.
 */
using System;


namespace libShm
{
    ///<summary>
    ///Process Read Thread
    ///</summary>
    public class CShmReader : CShmBase
    {
        public CShmReader(string namePrefix, int size, int count) : base(ShmModes.SHM_READ, namePrefix, size, count)
        {
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing)
            {
                try
                {
                }
                finally
                {
                    base.Dispose(true);
                }

            }
            else
            {
                base.Dispose(false);
            }
        }

        /// <summary>
        /// Returns -1 if the status area is not mapped, or if no segment is marked CanRead after
        /// checking each of the _shmCount segments once. Otherwise it returns the segment's own
        /// Read result.
        /// </summary>
        public unsafe int Read(Byte[] buf, int start, int size)
        {
            int nRC;
            if (_statShm.dataPtr == null)
            {
                nRC = -1;
            }
            else
            {
                ShmSegment shm = null;
                // Every segment checked is moved to the back of the queue, so the next call starts
                // after the one just read. Example: with queue A,B,C and only B ready, B is read
                // and the queue becomes C,A,B.
                for (int i = 0; i < _shmCount; i++)
                {
                    shm = _queue.Dequeue();
                    _queue.Enqueue(shm);
                    unsafe
                    {
                        byte* p = (byte*)_statShm.dataPtr + shm.Index;
                        ShmStatus stat = (ShmStatus)(*p);
                        if (stat != ShmStatus.CanRead)
                            continue;
                        // The block is copied before its status byte is cleared to 0 (CanWrite).
                        // Clearing it first would let the writer refill the segment while it is
                        // still being copied.
                        nRC = shm.Read(buf, start, size, 0);
                        (*p) = 0;
                        return nRC;
                    }
                }
                nRC = -1;
            }
            return nRC;
        }

        /// <summary>
        /// Maps the given segment for reading at the configured segment size.
        /// </summary>
        protected override void OnOpenShm(ShmSegment shm)
        {
            IntPtr p = shm.OpenRead(this._shmSize);
        }
    }
}
