using System;

namespace WaveLib
{
    /// <summary>
    /// WaveHeader flags enumeration
    /// </summary>
    [Flags]
    public enum WaveHeaderFlags
    {
        /// <summary>
        /// Done
        /// </summary>
        Done = 0x00000001,

        /// <summary>
        /// Prepared
        /// </summary>
        Prepared = 0x00000002,

        /// <summary>
        /// Begin loop
        /// </summary>
        BeginLoop = 0x00000004,

        /// <summary>
        /// End loop
        /// </summary>
        EndLoop = 0x00000008,

        /// <summary>
        /// In queue
        /// </summary>
        InQueue = 0x00000010
    }
}
