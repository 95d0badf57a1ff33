using System;
using System.Runtime.InteropServices;
using System.Threading;

namespace libWave
{
   public partial class CWaveOut
   {
      private delegate void WaveOutProc(IntPtr hwo, uint uMsg, IntPtr dwInstance, IntPtr dwParam1, IntPtr dwParam2);

      /// <summary>
      /// Called by winmm from its own thread. WOM_DONE hands a played buffer to the playback thread;
      /// WOM_OPEN and WOM_CLOSE wake whoever waits on _DeviceEvent. Static, so it outlives every device.
      /// </summary>
      private static readonly WaveOutProc _waveOutProc = WaveOutCallback;

      private static void WaveOutCallback(IntPtr hwo, uint uMsg, IntPtr dwInstance, IntPtr dwParam1, IntPtr dwParam2)
      {
         CWaveOut waveOut = (CWaveOut)GCHandle.FromIntPtr(dwInstance).Target;
         if (uMsg == 0x3BD)
            waveOut.PlayDone(dwParam1);
         else
            waveOut._DeviceEvent.Set();
      }

      /// <summary>
      /// Opens a PCM wave-out device with bufferCount buffers of bufferSize bytes for Write.
      /// Raises Open (Done or Failed), then BufferReleased for each buffer played, then Close.
      /// </summary>
      unsafe public bool Open(int deviceId, int samplesPerSec, int bitsPerSample, int channels, int bufferSize, int bufferCount)
      {
         if (_running)
            return false;
         tWAVEFORMATEX format = new tWAVEFORMATEX();
         format.wFormatTag = 1;
         format.nChannels = (ushort)channels;
         format.nSamplesPerSec = (uint)samplesPerSec;
         format.wBitsPerSample = (ushort)bitsPerSample;
         format.nBlockAlign = (ushort)(channels * bitsPerSample / 8);
         format.nAvgBytesPerSec = (uint)samplesPerSec * format.nBlockAlign;
         _gchInstance = GCHandle.Alloc(this);
         HWAVEOUT__* handle;
         // 0x30000 is CALLBACK_FUNCTION.
         if (Module1.waveOutOpen(&handle, (uint)deviceId, &format, Marshal.GetFunctionPointerForDelegate(_waveOutProc), GCHandle.ToIntPtr(_gchInstance), 0x30000) != 0)
         {
            _gchInstance.Free();
            raise_WaveOutEvent(this, new WaveEventArgs(WaveEventArgs.WaveEventTypes.Open, WaveEventArgs.WaveEventResults.Failed));
            return false;
         }
         _DeviceEvent.WaitOne();
         _handle = (IntPtr)handle;
         _BufferSize = bufferSize;
         _BufferCount = bufferCount;
         for (int i = 0; i < bufferCount; i++)
         {
            wavehdr_tag* hdr = (wavehdr_tag*)Module1.@new((uint)sizeof(wavehdr_tag));
            Module1.memset(hdr, 0, (uint)sizeof(wavehdr_tag));
            hdr->lpData = (byte*)Module1.@new((uint)bufferSize);
            Module1.memset(hdr->lpData, _zero, (uint)bufferSize);
            hdr->dwBufferLength = (uint)bufferSize;
            Module1.waveOutPrepareHeader(handle, hdr, (uint)sizeof(wavehdr_tag));
            _free_headers.Enqueue((IntPtr)hdr);
         }
         _running = true;
         _PlayEvent.Reset();
         raise_WaveOutEvent(this, new WaveEventArgs(WaveEventArgs.WaveEventTypes.Open, WaveEventArgs.WaveEventResults.Done));
         _WaveOutThread = new Thread(PlayThread);
         _WaveOutThread.IsBackground = true;
         _WaveOutThread.Start();
         return true;
      }

      /// <summary>
      /// Queues up to one buffer of data for playing; false when the device is not open or every
      /// buffer is still queued.
      /// </summary>
      unsafe public bool Write(byte[] data)
      {
         if (!_running)
            return false;
         wavehdr_tag* hdr;
         lock (_free_headers)
         {
            if (_free_headers.Count == 0)
               return false;
            hdr = (wavehdr_tag*)_free_headers.Dequeue();
         }
         int length = Math.Min(data.Length, _BufferSize);
         Marshal.Copy(data, 0, (IntPtr)hdr->lpData, length);
         hdr->dwBufferLength = (uint)length;
         Module1.waveOutWrite((HWAVEOUT__*)_handle, hdr, (uint)sizeof(wavehdr_tag));
         return true;
      }

      /// <summary>
      /// Takes each played buffer back for Write and raises BufferReleased. After Close it takes
      /// every buffer back from the device, frees them and closes it.
      /// </summary>
      unsafe private void PlayThread()
      {
         bool reset = false;
         while (true)
         {
            _PlayEvent.WaitOne();
            Monitor.Enter(_done_headers);
            _PlayEvent.Reset();
            IntPtr[] done = _done_headers.ToArray();
            _done_headers.Clear();
            Monitor.Exit(_done_headers);
            foreach (IntPtr ptr in done)
            {
               lock (_free_headers)
                  _free_headers.Enqueue(ptr);
               raise_WaveOutEvent(this, new WaveEventArgs(WaveEventArgs.WaveEventTypes.BufferReleased, WaveEventArgs.WaveEventResults.Done));
            }
            if (!_running)
            {
               if (_free_headers.Count == _BufferCount)
                  break;
               if (!reset)
               {
                  reset = true;
                  Module1.waveOutReset((HWAVEOUT__*)_handle);
                  _PlayEvent.Set();
               }
            }
         }
         while (_free_headers.Count > 0)
         {
            wavehdr_tag* hdr = (wavehdr_tag*)_free_headers.Dequeue();
            Module1.waveOutUnprepareHeader((HWAVEOUT__*)_handle, hdr, (uint)sizeof(wavehdr_tag));
            Module1.FreeWaveOutHeader(hdr);
         }
         Module1.waveOutClose((HWAVEOUT__*)_handle);
         _DeviceEvent.WaitOne();
         _gchInstance.Free();
         raise_WaveOutEvent(this, new WaveEventArgs(WaveEventArgs.WaveEventTypes.Close, WaveEventArgs.WaveEventResults.Done));
      }
   }
}
