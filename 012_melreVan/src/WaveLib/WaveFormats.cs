namespace WaveLib
{
    /// <summary>
    /// supported wave formats
    /// </summary>
    public enum WaveFormats
    {
        /// <summary>
        /// PCM
        /// </summary>
        Pcm = 1,

        /// <summary>
        /// Float
        /// </summary>
        Float = 3
    }
}
