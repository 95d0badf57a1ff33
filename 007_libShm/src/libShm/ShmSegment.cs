using System;
using System.IO;
using System.IO.MemoryMappedFiles;
using System.Runtime.InteropServices;

namespace libShm
{
    ///<summary>
    ///One named block of shared memory. Mono shares a named map only inside one process, so the
    ///block is a file-backed map under /dev/shm (else the temp folder) that every process on this
    ///machine opening the same name maps; the file goes when a side closes it.
    ///</summary>
    public unsafe class ShmSegment
    {
        private readonly string _path;
        private int _size;
        private MemoryMappedFile _map;
        private MemoryMappedViewAccessor _view;

        public int Index { get; private set; }
        public void* dataPtr { get; private set; }

        public ShmSegment(string name, int index)
        {
            _path = Path.Combine(Directory.Exists("/dev/shm") ? "/dev/shm" : Path.GetTempPath(), name);
            Index = index;
        }

        public IntPtr OpenRead(int size)
        {
            return Open(size);
        }

        public IntPtr OpenWrite(int size)
        {
            return Open(size);
        }

        private IntPtr Open(int size)
        {
            _size = size;
            _map = MemoryMappedFile.CreateFromFile(_path, FileMode.OpenOrCreate, null, size);
            _view = _map.CreateViewAccessor(0, size);
            byte* p = null;
            _view.SafeMemoryMappedViewHandle.AcquirePointer(ref p);
            dataPtr = p + _view.PointerOffset;
            return (IntPtr)dataPtr;
        }

        /// <summary>Copies up to size bytes from the segment at offset into buf; returns the count.</summary>
        public int Read(byte[] buf, int start, int size, int offset)
        {
            int n = Math.Max(0, Math.Min(size, _size - offset));
            Marshal.Copy((IntPtr)((byte*)dataPtr + offset), buf, start, n);
            return n;
        }

        /// <summary>Copies up to size bytes from buf into the segment at offset; returns the count.</summary>
        public int Write(byte[] buf, int start, int size, int offset)
        {
            int n = Math.Max(0, Math.Min(size, _size - offset));
            Marshal.Copy(buf, start, (IntPtr)((byte*)dataPtr + offset), n);
            return n;
        }

        public void Close()
        {
            if (_view == null)
                return;
            dataPtr = null;
            _view.SafeMemoryMappedViewHandle.ReleasePointer();
            _view.Dispose();
            _map.Dispose();
            _view = null;
            File.Delete(_path);
        }
    }
}
