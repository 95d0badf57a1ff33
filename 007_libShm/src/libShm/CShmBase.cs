using System;
using System.Collections.Generic;

namespace libShm
{
    ///<summary>
    ///A named ring of shared-memory slots with one status byte a slot (ShmStatus), opened by
    ///Start: "prefix_stat" holds the status bytes, "prefix_0".."prefix_{count-1}" the slots.
    ///</summary>
    public abstract class CShmBase
    {
        protected ShmModes _mode;
        protected string _prefix;
        protected int _shmSize;
        protected int _shmCount;
        protected ShmSegment _statShm;
        protected Queue<ShmSegment> _queue = new Queue<ShmSegment>();

        protected CShmBase(ShmModes mode, string namePrefix, int size, int count)
        {
            _mode = mode;
            _prefix = namePrefix;
            _shmSize = size;
            _shmCount = count;
            _statShm = new ShmSegment(namePrefix + "_stat", -1);
        }

        public void Start()
        {
            // Both sides open the status bytes for writing: the writer sets CanRead, the reader 0.
            _statShm.OpenWrite(_shmCount);
            for (int i = 0; i < _shmCount; i++)
            {
                ShmSegment shm = new ShmSegment(string.Format("{0}_{1}", _prefix, i), i);
                OnOpenShm(shm);
                _queue.Enqueue(shm);
            }
        }

        public void Release()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        protected virtual void Dispose(bool disposing)
        {
            while (_queue.Count > 0)
                _queue.Dequeue().Close();
            _statShm.Close();
        }

        /// <summary>True when a slot is marked CanRead.</summary>
        public unsafe bool CanRead
        {
            get
            {
                for (int i = 0; _statShm.dataPtr != null && i < _shmCount; i++)
                    if (((byte*)_statShm.dataPtr)[i] == (byte)ShmStatus.CanRead)
                        return true;
                return false;
            }
        }

        protected abstract void OnOpenShm(ShmSegment shm);
    }
}
