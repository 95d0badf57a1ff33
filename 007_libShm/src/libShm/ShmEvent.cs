using System;
using System.Runtime.InteropServices;
using System.Threading;

namespace libShm
{
    ///<summary>
    ///A named auto-reset event between the codec client and its host process. On Windows it is the
    ///named EventWaitHandle; Mono shares that only inside one process, so elsewhere it is a POSIX
    ///named semaphore (libc). The side that opens a name first creates it and the second side
    ///removes the name at once, so one name serves two sides and the semaphore goes when both end.
    ///</summary>
    public class ShmEvent
    {
        [DllImport("libc", SetLastError = true)] static extern IntPtr sem_open(string name, int oflag, int mode, uint value);
        [DllImport("libc", SetLastError = true)] static extern IntPtr sem_open(string name, int oflag);
        [DllImport("libc", SetLastError = true)] static extern int sem_post(IntPtr sem);
        [DllImport("libc", SetLastError = true)] static extern int sem_wait(IntPtr sem);
        [DllImport("libc", SetLastError = true)] static extern int sem_timedwait(IntPtr sem, ref Timespec abstime);
        [DllImport("libc")] static extern int sem_getvalue(IntPtr sem, out int value);
        [DllImport("libc")] static extern int sem_close(IntPtr sem);
        [DllImport("libc")] static extern int sem_unlink(string name);

        /// <summary>struct timespec: time_t tv_sec and long tv_nsec, pointer-wide (8 bytes each on 64-bit).</summary>
        struct Timespec { public IntPtr tv_sec, tv_nsec; }

        const int O_CREAT = 0x40, O_EXCL = 0x80, EINTR = 4;
        readonly EventWaitHandle _event;
        readonly IntPtr _sem;

        public ShmEvent(string name)
        {
            if (Environment.OSVersion.Platform != PlatformID.Unix)
            {
                _event = new EventWaitHandle(false, EventResetMode.AutoReset, name);
                return;
            }
            name = "/" + name;
            _sem = sem_open(name, O_CREAT | O_EXCL, 0x180, 0); // 0600, not set
            if (_sem == IntPtr.Zero)
            {
                _sem = sem_open(name, 0);
                sem_unlink(name);
            }
            // A name whose other side never came goes when this process ends.
            AppDomain.CurrentDomain.ProcessExit += delegate { sem_unlink(name); };
        }

        /// <summary>As an event, a set one stays set once: the count goes from 0 to 1, never higher.</summary>
        public bool Set()
        {
            if (_event != null)
                return _event.Set();
            int n;
            return sem_getvalue(_sem, out n) == 0 && (n > 0 || sem_post(_sem) == 0);
        }

        public bool WaitOne()
        {
            return WaitOne(Timeout.Infinite);
        }

        public bool WaitOne(int millisecondsTimeout)
        {
            if (_event != null)
                return _event.WaitOne(millisecondsTimeout);
            long t = DateTime.UtcNow.Ticks - 621355968000000000L + millisecondsTimeout * 10000L; // since 1970, CLOCK_REALTIME
            Timespec at = new Timespec { tv_sec = (IntPtr)(t / 10000000), tv_nsec = (IntPtr)(t % 10000000 * 100) };
            int r;
            // A signal (Mono's own among them) ends a wait early: it is taken up again.
            do r = millisecondsTimeout < 0 ? sem_wait(_sem) : sem_timedwait(_sem, ref at);
            while (r != 0 && Marshal.GetLastWin32Error() == EINTR);
            return r == 0;
        }

        ~ShmEvent()
        {
            if (_sem != IntPtr.Zero)
                sem_close(_sem);
        }
    }
}
