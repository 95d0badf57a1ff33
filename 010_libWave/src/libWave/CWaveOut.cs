/*
 * Wraps a wave output device handle with two queues of header pointers and a worker thread that
 * waits on a manual-reset event. PlayDone adds a finished header to the done queue under a lock on
 * that queue and signals the event. Close clears the running flag, signals the same event so the
 * thread can wake, and joins it. Dispose runs Close first, then closes both wait handles.
 */
using System;
using System.Collections.Generic;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
using System.Threading;

namespace libWave
{
   public partial class CWaveOut : IDisposable
   {
      public delegate void WaveOutDelegate(CWaveOut sender, WaveEventArgs e)	;
      private WaveOutDelegate _waveOutHandlers = null;
      public event WaveOutDelegate WaveOutEvent
      {
         // Synchronized locks on the instance, so concurrent add and remove calls cannot lose a
         // handler.
         [MethodImpl(MethodImplOptions.Synchronized)]
         add
         {
            _waveOutHandlers = (WaveOutDelegate)Delegate.Combine(_waveOutHandlers, value);
         }
         [MethodImpl(MethodImplOptions.Synchronized)]
         remove
         {
            _waveOutHandlers = (WaveOutDelegate)Delegate.Remove(_waveOutHandlers, value);
         }
         
      }
      protected void raise_WaveOutEvent(CWaveOut value0, WaveEventArgs value1)
      {
         WaveOutDelegate e = null;
         // Copying to a local means a remove between the null check and the call cannot leave the
         // invoked delegate null.
         e = _waveOutHandlers;
         if (e != null)
            e(value0, value1);
      }
      unsafe private IntPtr _handle;
      private int _BufferCount;
      private int _BufferSize;
      private byte _zero;
      private Queue<IntPtr> _free_headers;
      private Queue<IntPtr> _done_headers;
      private Thread _WaveOutThread;
      private ManualResetEvent _PlayEvent;
      private bool _running;
      private GCHandle _gchInstance;
      internal AutoResetEvent _DeviceEvent;
      unsafe public CWaveOut()
      {
         _free_headers = new Queue<IntPtr>();
         _done_headers = new Queue<IntPtr>();
         _WaveOutThread = null;
         _DeviceEvent = new AutoResetEvent(false);
         _PlayEvent = new ManualResetEvent(false);
         _handle = IntPtr.Zero;
         _zero = 0;
      }

      unsafe public void Close()
      {
         // A second Close, or Dispose after Close, returns here instead of joining a null thread.
         if (!_running)
            return;
         _running = false;
         // Setting the event before Join wakes a waiting thread so it can see the cleared flag;
         // otherwise Join could block.
         _PlayEvent.Set();
         _WaveOutThread.Join();
         _WaveOutThread = null;
         _handle = IntPtr.Zero;
      }

      private void Cleanup()
      {
         // The thread is stopped before the events it waits on are closed.
         Close();
         _DeviceEvent.Close();
         _PlayEvent.Close();
      }

      unsafe internal void PlayDone(IntPtr ptr)
      {
         Monitor.Enter(_done_headers);
         // A zero pointer queues nothing but still signals the event.
         if (!ptr.Equals(IntPtr.Zero))
            _done_headers.Enqueue(ptr);
         _PlayEvent.Set();
         Monitor.Exit(_done_headers);
      }

      protected virtual void Dispose([MarshalAs(UnmanagedType.U1)] bool disposing)
      {
         if (disposing)
         {
            Cleanup();
         }
      }

      public void Dispose()
      {
         Dispose(true);
         GC.SuppressFinalize(this);
      }
   }

}
