/*
 * Delivers audio-device activity to managed subscribers as WaveEventArgs values and holds the
 * recording side's state: two queues of header pointers, a worker thread and two signalling
 * events. RecordDone is the hand-off point: under a lock on _done_headers it queues a finished
 * header pointer and signals _RecordEvent. Close clears _running, signals the same event and joins
 * the worker thread. Dispose runs Close before closing both events, so the events outlive the
 * thread.
 */
namespace libWave;

public class WaveEventArgs : System.EventArgs
{
    /// <summary>
    /// Done is 0, so a default-initialised value reads as Done.
    /// </summary>
    public enum WaveEventResults
    {
        Failed = 1,
        Done = 0
    }

    public enum WaveEventTypes
    {
        Close = 4,
        Open = 0,
        BufferReleased = 3,
        Data = 2,
        BufferReady = 1
    }

    public WaveEventTypes EventType;

    public WaveEventResults Result;

    public byte[] Data;

    internal WaveEventArgs(WaveEventTypes type, WaveEventResults res)
    {
        EventType = type;
        Result = res;
        Data = null;
    }
}

public partial class CWaveIn : System.IDisposable
{
    public delegate void WaveInDelegate(CWaveIn sender, WaveEventArgs e);

    private WaveInDelegate _waveInEvent;

    private unsafe HWAVEIN__* _handle;

    private int _BufferCount;

    private int _BufferSize;

    private System.Collections.Generic.Queue<System.IntPtr> _free_headers;

    private System.Collections.Generic.Queue<System.IntPtr> _done_headers;

    private System.Threading.Thread _WaveInThread;

    private System.Threading.ManualResetEvent _RecordEvent;

    private bool _running;

    private System.Runtime.InteropServices.GCHandle _gchInstance;

    internal System.Threading.AutoResetEvent _DeviceEvent;

    public event WaveInDelegate WaveInEvent
    {
        // Synchronized on an instance accessor locks this object, so concurrent add and remove
        // calls cannot lose a subscriber.
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
        add { _waveInEvent = (WaveInDelegate)System.Delegate.Combine(_waveInEvent, value); }
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
        remove { _waveInEvent = (WaveInDelegate)System.Delegate.Remove(_waveInEvent, value); }
    }

    [System.Runtime.CompilerServices.SpecialName]
    protected void raise_WaveInEvent(CWaveIn value0, WaveEventArgs value1)
    {
        WaveInDelegate wIEvent = null;
        // Reading the field once into a local means a concurrent remove between the null check and
        // Invoke cannot leave a null delegate to call.
        wIEvent = this._waveInEvent;
        if (wIEvent != null)
        {
            wIEvent.Invoke(value0, value1);
        }
    }
    public unsafe CWaveIn()
    {
        _free_headers = new System.Collections.Generic.Queue<System.IntPtr>();
        _done_headers = new System.Collections.Generic.Queue<System.IntPtr>();
        _WaveInThread = null;
        _DeviceEvent = new System.Threading.AutoResetEvent(false);
        _RecordEvent = new System.Threading.ManualResetEvent(false);
        _handle = null;
    }

    public unsafe void Close()
    {
        if (!_running)
        {
            return;
        }

        _running = false;
        // _running is cleared before _RecordEvent is set, so a waiter woken by the event sees the
        // stopped flag. Join then blocks until _WaveInThread ends.
        _RecordEvent.Set();
        _WaveInThread.Join();
        _WaveInThread = null;
        _handle = null;
    }

    private void ReleaseResources()
    {
        Close();
        _DeviceEvent.Close();
        _RecordEvent.Close();
    }

    internal void RecordDone(System.IntPtr ptr)
    {
        System.Threading.Monitor.Enter(_done_headers);
        // A zero pointer is not queued, but the event is still set, so the call just wakes the
        // waiter.
        if (!ptr.Equals(System.IntPtr.Zero))
        {
            _done_headers.Enqueue(ptr);
        }

        _RecordEvent.Set();
        System.Threading.Monitor.Exit(_done_headers);
    }

    protected virtual void Dispose([System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)] bool disposing)
    {
        if (disposing)
        {
            ReleaseResources();
        }
    }

    public void Dispose()
    {
        Dispose(true);
        System.GC.SuppressFinalize(this);
    }
}
