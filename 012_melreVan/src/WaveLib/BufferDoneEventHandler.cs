using System;

namespace WaveLib
{
    /// <summary>
    /// Event handler used by WaveInRecorder class.
    /// </summary>
    /// <param name="data">Pointer to data buffer to be processed by client.</param>
    /// <param name="size">Size of data buffer.</param>
    public delegate void BufferDoneEventHandler(IntPtr data, int size, bool WaveInDevOK);
}
