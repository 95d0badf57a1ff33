using System;

namespace WaveLib
{
    /// <summary>
    /// Event handler used by WaveOutPlayer class.
    /// </summary>
    /// <param name="data">Pointer to data buffer to be filled.</param>
    /// <param name="size">Size of data buffer.</param>
    public delegate void BufferFillEventHandler(IntPtr data, int size, bool WaveOutDevOK);
}
