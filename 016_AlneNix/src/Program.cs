using System;
using System.Linq;
using Mono.Unix;
using Mono.Unix.Native;

namespace AlneNix
{
    /// <summary>
    /// The NVR service: starts CNVRService on config.xml in the program folder, prints the log,
    /// and stops cleanly on Ctrl+C or kill (SIGINT, SIGTERM).
    /// </summary>
    public static class Program
    {
        public static void Main(string[] args)
        {
            UnixSignal[] signals = { new UnixSignal(Signum.SIGINT), new UnixSignal(Signum.SIGTERM) };
            try
            {
                CNVRService.Start();
            }
            finally
            {
                PrintLog();
            }
            while (!signals.Any(s => s.IsSet))
            {
                UnixSignal.WaitAny(signals, 200);
                PrintLog();
            }
            CNVRService.Stop();
            PrintLog();
        }

        private static void PrintLog()
        {
            foreach (CLog.LogInfo log in CLog.ReadAll())
                Console.WriteLine("{0} {1}", log.type, log.msg);
        }
    }
}
