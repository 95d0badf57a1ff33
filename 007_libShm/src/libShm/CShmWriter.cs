/*
 * Writes one block at a time into a ring of shared-memory segments opened for writing. Each
 * segment has a status byte in a separate status area, at _statShm.dataPtr plus the segment's
 * Index. Write rotates through the segments, fills the first one marked CanWrite and flags it
 * CanRead for the reading side.
 */
using System;

namespace libShm
{
    ///<summary>
    ///Process Write Thread
    ///</summary>
    public class CShmWriter : CShmBase
    {
        public CShmWriter(string namePrefix, int size, int count)
            : base(ShmModes.SHM_WRITE, namePrefix, size, count)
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
        /// Returns -1 if the status area is not mapped, or if every segment is still waiting to be
        /// read. Otherwise it returns the segment's own Write result.
        /// </summary>
        public unsafe int Write(Byte[] buf, int start, int size)
        {
            int nRC;
            if (_statShm.dataPtr == null)
            {
                nRC = -1;
            }
            else
            {
                ShmSegment shm = null;
                for (int i = 0; i < _shmCount; i++)
                {
                    // Each checked segment is re-enqueued at the back, so the search always
                    // continues round the ring.
                    shm = _queue.Dequeue();
                    _queue.Enqueue(shm);
                    unsafe
                    {
                        byte* p = (byte*)_statShm.dataPtr + shm.Index;
                        ShmStatus stat = (ShmStatus)(*p);
                        if (stat != ShmStatus.CanWrite)
                            continue;
                        // The data is written before the status byte is set to CanRead, so a
                        // reader never sees the flag on a half-filled segment.
                        nRC = shm.Write(buf, start, size, 0);
                        (*p) = (byte)ShmStatus.CanRead;
                        return nRC;
                    }
                }
                nRC = -1;
            }
            return nRC;
        }

        /// <summary>
        /// Maps the given segment for writing at the configured segment size.
        /// </summary>
        protected override void OnOpenShm(ShmSegment shm)
        {
            IntPtr p = shm.OpenWrite(this._shmSize);
        }
    }
}
