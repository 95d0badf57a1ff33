/*
 * Records PCM audio from a winmm wave-in device through a static native callback and one
 * background thread. Open pins this object in a GCHandle passed as the callback's instance value,
 * opens the device, waits on _DeviceEvent, queues bufferCount native buffers, starts RecordThread
 * and only then starts the device. The callback sends message 0x3C0 with its header pointer to
 * RecordDone and turns every other message into a _DeviceEvent signal. RecordThread drains
 * _done_headers and raises Data while _running holds; once _running is false it gathers every
 * buffer, frees them and closes the device.
 */
namespace libWave;

public partial class CWaveIn
{
    private delegate void WaveInProc(System.IntPtr hwi, uint uMsg, System.IntPtr dwInstance, System.IntPtr dwParam1, System.IntPtr dwParam2);

    /// <summary>
    /// Called by winmm from its own thread. WIM_DATA hands a filled buffer to the recording thread;
    /// WIM_OPEN and WIM_CLOSE wake whoever waits on _DeviceEvent. Static, so it outlives every device.
    /// </summary>
    private static readonly WaveInProc _waveInProc = WaveInCallback;

    private static void WaveInCallback(System.IntPtr hwi, uint uMsg, System.IntPtr dwInstance, System.IntPtr dwParam1, System.IntPtr dwParam2)
    {
        // dwInstance is the GCHandle made in Open, so the handle must stay allocated until the
        // device's last message has arrived.
        CWaveIn waveIn = (CWaveIn)System.Runtime.InteropServices.GCHandle.FromIntPtr(dwInstance).Target;
        if (uMsg == 0x3C0)
        {
            waveIn.RecordDone(dwParam1);
        }
        else
        {
            // Open waits for one of these signals after waveInOpen, and RecordThread waits for one
            // after waveInClose.
            waveIn._DeviceEvent.Set();
        }
    }

    /// <summary>
    /// Opens a PCM wave-in device and starts recording into bufferCount buffers of bufferSize bytes.
    /// Raises Open (Done or Failed), then Data with each filled buffer until Close, then Close.
    /// </summary>
    public unsafe bool Open(int deviceId, int samplesPerSec, int bitsPerSample, int channels, int bufferSize, int bufferCount)
    {
        // A second Open while recording returns false without touching the device or raising an
        // event.
        if (_running)
        {
            return false;
        }

        tWAVEFORMATEX format = new tWAVEFORMATEX();
        format.wFormatTag = 1;
        format.nChannels = (ushort)channels;
        format.nSamplesPerSec = (uint)samplesPerSec;
        format.wBitsPerSample = (ushort)bitsPerSample;
        // For example, 2 channels at 16 bits give nBlockAlign 4, and 44100 samples per second then
        // give nAvgBytesPerSec 176400.
        format.nBlockAlign = (ushort)(channels * bitsPerSample / 8);
        format.nAvgBytesPerSec = (uint)samplesPerSec * format.nBlockAlign;
        _gchInstance = System.Runtime.InteropServices.GCHandle.Alloc(this);
        HWAVEIN__* handle;
        // 0x30000 is CALLBACK_FUNCTION.
        if (Module1.waveInOpen(&handle, (uint)deviceId, &format, System.Runtime.InteropServices.Marshal.GetFunctionPointerForDelegate(_waveInProc), System.Runtime.InteropServices.GCHandle.ToIntPtr(_gchInstance), 0x30000) != 0)
        {
            // On failure the pin is released and _running stays false, so Open can be tried again.
            _gchInstance.Free();
            raise_WaveInEvent(this, new WaveEventArgs(WaveEventArgs.WaveEventTypes.Open, WaveEventArgs.WaveEventResults.Failed));
            return false;
        }

        _DeviceEvent.WaitOne();
        _handle = handle;
        _BufferSize = bufferSize;
        _BufferCount = bufferCount;
        for (int i = 0; i < bufferCount; i++)
        {
            wavehdr_tag* hdr = (wavehdr_tag*)Module1.@new((uint)sizeof(wavehdr_tag));
            // Only the header is zeroed, so flags and dwBytesRecorded start at 0; the data block
            // is left as allocated.
            Module1.memset(hdr, 0, (uint)sizeof(wavehdr_tag));
            hdr->lpData = (byte*)Module1.@new((uint)bufferSize);
            hdr->dwBufferLength = (uint)bufferSize;
            Module1.waveInPrepareHeader(handle, hdr, (uint)sizeof(wavehdr_tag));
            // Every buffer goes straight to the device; while recording none waits in
            // _free_headers.
            Module1.waveInAddBuffer(handle, hdr, (uint)sizeof(wavehdr_tag));
        }

        _running = true;
        // _running is set before the thread starts, because RecordThread reads it to decide
        // whether a buffer goes back to the device.
        _RecordEvent.Reset();
        raise_WaveInEvent(this, new WaveEventArgs(WaveEventArgs.WaveEventTypes.Open, WaveEventArgs.WaveEventResults.Done));
        _WaveInThread = new System.Threading.Thread(RecordThread);
        _WaveInThread.IsBackground = true;
        _WaveInThread.Start();
        // The device starts only after Open's Done event and the thread start, so Data is never
        // raised before Done.
        Module1.waveInStart(handle);
        return true;
    }

    /// <summary>
    /// Hands each filled buffer on as Data and gives it back to the device. After Close it takes
    /// every buffer back from the device, frees them and closes it.
    /// </summary>
    private unsafe void RecordThread()
    {
        bool reset = false;
        while (true)
        {
            _RecordEvent.WaitOne();
            System.Threading.Monitor.Enter(_done_headers);
            // The event is reset while the queue is held and before it is copied, so a set that
            // comes later survives this pass.
            _RecordEvent.Reset();
            System.IntPtr[] done = _done_headers.ToArray();
            _done_headers.Clear();
            System.Threading.Monitor.Exit(_done_headers);
            foreach (System.IntPtr ptr in done)
            {
                wavehdr_tag* hdr = (wavehdr_tag*)ptr;
                if (hdr->dwBytesRecorded > 0)
                {
                    WaveEventArgs e = new WaveEventArgs(WaveEventArgs.WaveEventTypes.Data, WaveEventArgs.WaveEventResults.Done);
                    e.Data = new byte[hdr->dwBytesRecorded];
                    // Data gets a managed copy, because the native buffer goes back to the device
                    // right afterwards.
                    System.Runtime.InteropServices.Marshal.Copy((System.IntPtr)hdr->lpData, e.Data, 0, e.Data.Length);
                    raise_WaveInEvent(this, e);
                }

                if (_running)
                {
                    Module1.waveInAddBuffer(_handle, hdr, (uint)sizeof(wavehdr_tag));
                }
                else
                {
                    _free_headers.Enqueue(ptr);
                }
            }

            if (!_running)
            {
                // Shutdown finishes only when all _BufferCount headers have come back; with 4
                // buffers, 4 entries are needed here.
                if (_free_headers.Count == _BufferCount)
                {
                    break;
                }

                if (!reset)
                {
                    reset = true;
                    // waveInReset returns every pending buffer through the callback, and the Set
                    // makes the loop count what is already back.
                    Module1.waveInReset(_handle);
                    _RecordEvent.Set();
                }
            }
        }

        while (_free_headers.Count > 0)
        {
            wavehdr_tag* hdr = (wavehdr_tag*)_free_headers.Dequeue();
            Module1.waveInUnprepareHeader(_handle, hdr, (uint)sizeof(wavehdr_tag));
            Module1.FreeWaveInHeader(hdr);
        }

        Module1.waveInClose(_handle);
        // This waits for the close message, so no later callback needs the GCHandle that is freed
        // next.
        _DeviceEvent.WaitOne();
        _gchInstance.Free();
        raise_WaveInEvent(this, new WaveEventArgs(WaveEventArgs.WaveEventTypes.Close, WaveEventArgs.WaveEventResults.Done));
    }
}
