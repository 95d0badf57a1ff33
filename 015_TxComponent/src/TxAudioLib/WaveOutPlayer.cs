/*
 * Plays PCM through winmm with a ring of buffers. The constructor opens the device, then allocates
 * and prepares each header with its index in dwUser and a set AutoResetEvent. It then starts
 * PlayProc, which waits on each buffer's event in ring order, calls the filler and writes the
 * buffer. OnWaveOut reads the index from a finished header and sets that buffer's event. Dispose
 * stops the thread, resets the device, and then unprepares and frees every buffer before closing
 * the device.
 */
using System;
using System.Runtime.InteropServices;
using System.Threading;

namespace TxAudioLib
{
    /// <summary>
    /// Asks the player's owner to fill one output buffer of size bytes at data.
    /// </summary>
    public delegate void BufferFillEventHandler(IntPtr data, int size);

    /// <summary>
    /// WAVEFORMATEX of a PCM format.
    /// </summary>
    [StructLayout(LayoutKind.Sequential, Pack = 2)]
    public class WaveFormat
    {
        /// <summary>
        /// Pack = 2 keeps each int right after the preceding shorts, so the class marshals to the
        /// 18-byte WAVEFORMATEX layout.
        /// </summary>
        public short wFormatTag = 1; // WAVE_FORMAT_PCM
        public short nChannels;
        public int nSamplesPerSec;
        public int nAvgBytesPerSec;
        public short nBlockAlign;
        public short wBitsPerSample;
        public short cbSize;

        /// <summary>
        /// For example, 8000 Hz, 16 bits and 1 channel give nBlockAlign 2 and nAvgBytesPerSec
        /// 16000.
        /// </summary>
        public WaveFormat(int rate, int bits, int channels)
        {
            nChannels = (short)channels;
            nSamplesPerSec = rate;
            wBitsPerSample = (short)bits;
            nBlockAlign = (short)(channels * bits / 8);
            nAvgBytesPerSec = rate * nBlockAlign;
        }
    }

    /// <summary>
    /// Plays through winmm's waveOut: bufferCount buffers of bufferSize bytes go round; a thread
    /// has the filler fill each free buffer and writes it to the device. The device reports a
    /// buffer done through its callback, which only marks the buffer free. Headers and data stay
    /// in unmanaged memory until the device is closed.
    /// </summary>
    public class WaveOutPlayer : IDisposable
    {
        private const int CALLBACK_FUNCTION = 0x30000, MM_WOM_DONE = 0x3BD;

        [StructLayout(LayoutKind.Sequential)]
        private struct WAVEHDR
        {
            public IntPtr lpData;
            public int dwBufferLength, dwBytesRecorded;
            public IntPtr dwUser;
            public int dwFlags, dwLoops;
            public IntPtr lpNext, reserved;
        }

        private delegate void WaveProc(IntPtr hdrvr, int uMsg, IntPtr dwInstance, IntPtr dwParam1, IntPtr dwParam2);

        [DllImport("winmm.dll")]
        private static extern int waveOutOpen(out IntPtr hWaveOut, int uDeviceID, WaveFormat lpFormat, WaveProc dwCallback, IntPtr dwInstance, int dwFlags);
        [DllImport("winmm.dll")]
        private static extern int waveOutPrepareHeader(IntPtr hWaveOut, IntPtr lpWaveOutHdr, int uSize);
        [DllImport("winmm.dll")]
        private static extern int waveOutUnprepareHeader(IntPtr hWaveOut, IntPtr lpWaveOutHdr, int uSize);
        [DllImport("winmm.dll")]
        private static extern int waveOutWrite(IntPtr hWaveOut, IntPtr lpWaveOutHdr, int uSize);
        [DllImport("winmm.dll")]
        private static extern int waveOutReset(IntPtr hWaveOut);
        [DllImport("winmm.dll")]
        private static extern int waveOutClose(IntPtr hWaveOut);

        private static readonly int HdrSize = Marshal.SizeOf(typeof(WAVEHDR));
        /// <summary>
        /// The offset is measured instead of fixed, because dwUser sits at byte 12 in a 32-bit
        /// process and at byte 16 in a 64-bit one.
        /// </summary>
        private static readonly int UserOffset = (int)Marshal.OffsetOf(typeof(WAVEHDR), "dwUser");

        private IntPtr _handle;
        private readonly IntPtr[] _headers;
        private readonly AutoResetEvent[] _free;
        private readonly int _bufferSize;
        private readonly BufferFillEventHandler _filler;
        private readonly WaveProc _proc; // kept referenced while the device may call it
        private readonly Thread _thread;
        private volatile bool _stop;

        public WaveOutPlayer(int device, WaveFormat format, int bufferSize, int bufferCount, BufferFillEventHandler filler)
        {
            _bufferSize = bufferSize;
            _filler = filler;
            _proc = OnWaveOut;
            // The bound delegate carries the instance, so dwInstance is unused; a non-zero result
            // throws before any buffer is allocated.
            int err = waveOutOpen(out _handle, device, format, _proc, IntPtr.Zero, CALLBACK_FUNCTION);
            if (err != 0)
                throw new InvalidOperationException("waveOutOpen failed: " + err);
            _headers = new IntPtr[bufferCount];
            _free = new AutoResetEvent[bufferCount];
            for (int i = 0; i < bufferCount; i++)
            {
                WAVEHDR hdr = new WAVEHDR { lpData = Marshal.AllocHGlobal(bufferSize), dwBufferLength = bufferSize, dwUser = (IntPtr)i };
                _headers[i] = Marshal.AllocHGlobal(HdrSize);
                Marshal.StructureToPtr(hdr, _headers[i], false);
                waveOutPrepareHeader(_handle, _headers[i], HdrSize);
                // The events start set, so the thread fills and writes every buffer once at
                // startup before it waits on the device.
                _free[i] = new AutoResetEvent(true);
            }
            _thread = new Thread(PlayProc) { Name = "WaveOutPlayer", IsBackground = true };
            _thread.Start();
        }

        private void OnWaveOut(IntPtr hdrvr, int uMsg, IntPtr dwInstance, IntPtr dwParam1, IntPtr dwParam2)
        {
            // dwParam1 is the finished header, so the header with dwUser 2 sets _free[2]; the
            // device's other messages are ignored.
            if (uMsg == MM_WOM_DONE)
                _free[(int)Marshal.ReadIntPtr(dwParam1, UserOffset)].Set();
        }

        private void PlayProc()
        {
            // Buffers are taken in a fixed ring, 0, 1, 2, 0 for three buffers, which is the order
            // in which they were written.
            for (int i = 0; ; i = (i + 1) % _headers.Length)
            {
                _free[i].WaitOne();
                // Dispose sets every event, so a wake here may mean stop rather than a finished
                // buffer.
                if (_stop)
                    return;
                // lpData is the header's first field, so the first pointer read gives the data
                // block; dwBufferLength stays bufferSize, so the whole buffer plays each time.
                _filler(Marshal.ReadIntPtr(_headers[i]), _bufferSize);
                waveOutWrite(_handle, _headers[i], HdrSize);
            }
        }

        public void Dispose()
        {
            if (_stop)
                return;
            _stop = true;
            foreach (AutoResetEvent e in _free)
                e.Set();
            // The thread is joined before waveOutReset, so no waveOutWrite comes after the reset.
            _thread.Join();
            // waveOutReset stops playback and returns every queued buffer, so every header can
            // then be unprepared and freed.
            waveOutReset(_handle);
            foreach (IntPtr h in _headers)
            {
                waveOutUnprepareHeader(_handle, h, HdrSize);
                // The data block is freed through the pointer stored in the header, before the
                // header itself is freed.
                Marshal.FreeHGlobal(Marshal.ReadIntPtr(h));
                Marshal.FreeHGlobal(h);
            }
            waveOutClose(_handle);
            GC.KeepAlive(_proc);
        }
    }
}
