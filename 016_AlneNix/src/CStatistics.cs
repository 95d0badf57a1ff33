using libTools;

namespace AlneNix
{
    /// <summary>
    /// Byte rates of the whole NVR: received from cameras, and written to the disks.
    /// </summary>
    public static class CStatistics
    {
        public static readonly CStatistic NetworkFlow = new CStatistic();
        public static readonly CStatistic HDDWriteFlow = new CStatistic();

        public static void NetworkFlowIncrease(long bytes)
        {
            lock (NetworkFlow) NetworkFlow.IncreaseSamples((int)bytes);
        }

        public static void HDDWriteFlowIncrease(int bytes)
        {
            lock (HDDWriteFlow) HDDWriteFlow.IncreaseSamples(bytes);
        }
    }
}
